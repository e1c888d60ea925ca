' Sets up the main form at startup and reads stored logs from data loggers on a serial bus, either
' on request or automatically into daily CSV files. The load handler fixes date formats, stops two
' Windows services, configures and conditionally opens the serial port from registry values, and
' starts Timer1. The automatic save routines restart Timer1 when they finish, and the manual read
' stops it. Each read path builds the shared sensorsHeader field from the sensor names in
' BUS_Interface.dataloggers. Correspondence is sized to the rows of tblSensors_Main_Ref, which the
' initialization event fills from the database by WMO code.
Option Compare Text

Imports System.IO
Imports System.IO.Ports
Imports System.ServiceProcess
Imports System.Threading

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Order matters here: the culture is fixed before any registry string is converted to a date,
    ''' and the port is configured before the conditional Open. Most steps sit in their own Try
    ''' blocks, so a missing key or service does not stop the form from loading.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            ' Change culture information seperators to common format '
            Dim cultureInfo As New Globalization.CultureInfo("en-US")
            ' Custom patterns give year-first dates (yyyy/MM/dd) and 24-hour times whatever the
            ' machine's regional settings are. Implicit string-to-Date conversions, such as
            ' reading LastReadOutRaspberry, parse with these patterns.
            Dim dateTime As New Globalization.DateTimeFormatInfo()
            dateTime.DateSeparator = "/"
            dateTime.LongDatePattern = "yyyy/MMMM/dd"
            dateTime.ShortDatePattern = "yyyy/MM/dd"

            dateTime.LongTimePattern = "HH:mm:ss"
            dateTime.ShortTimePattern = "HH:mm"

            cultureInfo.DateTimeFormat = dateTime
            Application.CurrentCulture = cultureInfo
            Thread.CurrentThread.CurrentCulture = cultureInfo
        Catch ex As Exception

        End Try
        tmrFinishreadLog.Interval = 1000
        DatabaseLayer = New clsDataBase(GetRegKey(regAdd, "ICSDBConnectionString"))

        ' Turns off the WinForms check that throws when a control is used from a thread other than
        ' its creator, so labels and text boxes can be updated from code run by BUS_Interface
        ' events.
        CheckForIllegalCrossThreadCalls = False

        txtStatus.SelectionStart = txtStatus.TextLength

        SetRegKey(regAdd, "PARTO-ADV-CMD", "True")

        Timer1.Interval = 3000

        Try
            txtwmocode.Text = GetRegKey(regAdd, "WMOCode")
        Catch ex As Exception

        End Try
        ' Each service is stopped only if it is found and running. Refresh reloads the cached
        ' Status after the stop request.
        Try
            Dim service1 As ServiceController
            service1 = FindService("WatchDogService")
            If service1 IsNot Nothing Then
                If (service1.Status = ServiceControllerStatus.Running) Then
                    service1.Stop()
                    service1.Refresh()
                End If
            End If
        Catch ex As Exception

        End Try

        Try
            Dim service2 As ServiceController
            service2 = FindService("AWS Main Service")
            If service2 IsNot Nothing Then
                If (service2.Status = ServiceControllerStatus.Running) Then
                    service2.Stop()
                    service2.Refresh()
                End If
            End If
        Catch ex As Exception

        End Try

        Try
            ' Baud rate and data bits are converted implicitly from registry strings. A
            ' non-numeric value throws and skips the rest of this block, including parity and
            ' ProtocolID.
            BUS_Interface.SPort.PortName = GetRegKey(regAdd, "COMPort")
            BUS_Interface.SPort.BaudRate = (GetRegKey(regAdd, "BaudRate"))
            BUS_Interface.SPort.DataBits = (GetRegKey(regAdd, "Databits"))
            Try
                ' RTS has its own Try, so a missing or non-Boolean value leaves RtsEnable
                ' unchanged without skipping the remaining settings.
                BUS_Interface.SPort.RtsEnable = GetRegKey(regAdd, "RTSENABLED")
            Catch ex As Exception

            End Try

            ' Under Option Compare Text the match ignores case, so "N" and "n" both select no
            ' parity. Any other letter leaves Parity at its current value.
            Select Case GetRegKey(regAdd, "Parity")
                Case "n"
                    BUS_Interface.SPort.Parity = Parity.None
                Case "m"
                    BUS_Interface.SPort.Parity = Parity.Mark
                Case "s"
                    BUS_Interface.SPort.Parity = Parity.Space
                Case "o"
                    BUS_Interface.SPort.Parity = Parity.Odd
                Case "e"
                    BUS_Interface.SPort.Parity = Parity.Even
            End Select

            BUS_Interface.ProtocolID = GetRegKey(regAdd, "ProtocolID")

            ' The string "1" is converted to the StopBits enum value One.
            BUS_Interface.SPort.StopBits = ("1")

        Catch ex As Exception

        End Try
        Try
            ' All four registry reads run because And does not short-circuit. For protocols 6, 71,
            ' 72 and 73 the port stays closed here, and an open failure is the only load error
            ' shown to the user.
            If (GetRegKey(regAdd, "ProtocolID") <> "6" And GetRegKey(regAdd, "ProtocolID") <> "71" And GetRegKey(regAdd, "ProtocolID") <> "72" And GetRegKey(regAdd, "ProtocolID") <> "73") Then
                BUS_Interface.SPort.Open()
            End If
        Catch ex As Exception

            MsgBox("SPort.Open" + ex.Message)
        End Try

        ' ProtocolID 9, the Raspberry path in btnReadlogs_Click, shows the date-based read
        ' controls and hides the count-based log buttons. Every other protocol does the reverse.
        If GetRegKey(regAdd, "ProtocolID") <> "9" Then
            btnReadEDT.Visible = False
            txtdt.Visible = False
            btnNow.Visible = False
        Else
            btnCancelread.Visible = False
            btnReadlogs.Visible = False
            btnreadlog.Visible = False
            btncancel.Visible = False
            btnclearlogs.Visible = False
        End If
        ' Started last, once the port and controls are set, and ticks every 3 seconds.
        Timer1.Enabled = True
    End Sub
    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        frmSystem.ShowDialog()
    End Sub

    ''' <summary>
    ''' Only the remainder of ID Mod 50 picks the unit, so 7 and 57 both give Knot(Kt), because 57
    ''' Mod 50 = 7. Remainders 0 and 16 to 49 return "-".
    ''' </summary>
    Public Function PTN_ID_to_Unit(ByVal ID As Integer) As String

        Select Case CByte(ID Mod (50))

            Case 1
                Return "Celcius(C)"
            Case 2
                Return "Percent(%)"
            Case 3
                Return "Mili meter(mm)"
            Case 4
                Return "Meter per second(m/s)"
            Case 5
                Return "Degree(D)"
            Case 6
                Return "Hecto Pascal(hPa)"
            Case 7
                Return "Knot(Kt)"
            Case 8
                Return "Centi Meter(cm)"
            Case 9
                Return "Meter(m)"
            Case 10
                Return "Watt. Per Sqr. Meter(W/M2)"
            Case 11
                Return "Salinity(PSU)"
            Case 12
                Return "Second(S)"
            Case 13
                Return "Minute(M)"
            Case 14
                Return "Hour(H)"
            Case 15
                Return "Voltage(V)"
            Case Else
                Return "-"
        End Select
    End Function

    ''' <summary>
    ''' Counterpart of SaveLogAuto for the Raspberry path. It asks BUS_Interface for logs since the
    ''' date stored in LastReadOutRaspberry, waits five seconds, and starts the finish timer only if
    ''' isfinish is true by then.
    ''' </summary>
    Private Sub SaveLogAutoRaspberry()
        Try
            Dim Sensors_SN_List As String()
            Dim ReadDate As Date

            CheckForIllegalCrossThreadCalls = False

            lblstatus.Text = ""


            ' The registry string is converted to Boolean. A value other than True or False
            ' throws, the outer Try swallows it, and nothing is read.
            If GetRegKey(regAdd, "SaveLogsAuto") = True Then
                Try
                    ' Sized to the sensor table's row count. If the table is not filled yet, the
                    ' error is swallowed and the old array is kept.
                    ReDim Correspondence(tblSensors_Main_Ref.Rows.Count - 1)
                Catch ex As Exception


                End Try


                ' Sensor names are joined in datalogger order, each followed by a comma, so
                ' sensors A and B give "A,B,". Unlike the other paths, no Date,Time prefix is
                ' added.
                sensorsHeader = ""
                With BUS_Interface
                    For i = 0 To .dataloggers.Count - 1
                        For j = 0 To .dataloggers.Item(i).Sensors.Count - 1
                            sensorsHeader = sensorsHeader + .dataloggers.Item(i).Sensors.Item(j).Sensor_Name + ","
                        Next
                    Next
                End With

                ReDim Preserve Sensors_SN_List(0)
                Sensors_SN_List(0) = sensorsHeader

                Try
                    Dim rowInKeyType As Integer = 0
                    Dim failed As Integer = 0
                    lblstatus.Text = "Reading Logs...It may not update."

                    ReadDate = GetRegKey(regAdd, "LastReadOutRaspberry")
                    lblstatus.ForeColor = Color.Red
                    ' The start date is sent as a 12-digit yyMMddHHmmss string.
                    Dim readLogs As String() = BUS_Interface.Read_Log_DT(ReadDate.ToString("yyMMddHHmmss"))
                    Delay(5000)

                    If isfinish Then
                        tmrFinishreadLog.Enabled = True

                    End If

                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception

        End Try
        ' Runs however the routine ended, so Timer1 is always running again afterwards.
        lblstatus.Text = ""
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Appends each unread log as a row of the daily CSV file and writes the sensor header first
    ''' when the file does not exist. It first tests the file with an append-mode open. If another
    ''' program holds the file, the whole save is skipped until it is closed.
    ''' </summary>
    Private Sub SaveLogAuto()

        Try
            Dim Sensors_SN_List As String()
            Dim countd As Integer

            Dim sFilePath As String
            Dim sfilepath2 As String
            Try
                sFilePath = GetRegKey(regAdd, "SaveLogsAutopath")
                If sFilePath = "" Or sFilePath = Nothing Then
                    sFilePath = My.Application.Info.DirectoryPath
                End If
                ' The file name is LordabexLogger followed by LogDatetime as yyyyMMdd, giving one
                ' file per day of LogDatetime.
                sfilepath2 = sFilePath & "\" & "LordabexLogger" & LogDatetime.ToString("yyyyMMdd") & ".csv"
                Dim MyFile As StreamWriter

                MyFile = My.Computer.FileSystem.OpenTextFileWriter(sfilepath2, True)
                ' Reached only when the open succeeds. Errors other than a sharing error leave
                ' ExcellIsOpen at its previous value.
                ExcellIsOpen = False 'This value will be changed if excell file is open.
                MyFile.Close()
                MyFile.Dispose()

            Catch ex As Exception
                If ex.Message.Contains("The process cannot access the file") Then
                    ExcellIsOpen = True
                    MsgBox("The excell file is open ,please close it to continue saving logs.")
                End If
            End Try

            CheckForIllegalCrossThreadCalls = False

            lblstatus.Text = ""

            If GetRegKey(regAdd, "SaveLogsAuto") = True Then
                If Not ExcellIsOpen Then

                    Try

                        sensorsHeader = ""
                        ' The loop below calls Read_a_log this many times, using the count without
                        ' dividing it.
                        countd = BUS_Interface.GetUnreadLogCount(1)

                        ReDim Preserve Sensors_SN_List(0)
                        sensorsHeader = "Date,Time,"
                    Catch ex As Exception

                    End Try
                    Try
                        With BUS_Interface
                            For i = 0 To .dataloggers.Count - 1
                                WriteLogs(".dataloggers.Item(i).Sensors.Count" & .dataloggers.Item(i).Sensors.Count)
                                For j = 0 To .dataloggers.Item(i).Sensors.Count - 1
                                    sensorsHeader = sensorsHeader + .dataloggers.Item(i).Sensors.Item(j).Sensor_Name + ","
                                    WriteLogs("sensorsHeader" + sensorsHeader)
                                Next
                            Next
                        End With

                        sFilePath = GetRegKey(regAdd, "SaveLogsAutopath")
                        If sFilePath = "" Or sFilePath = Nothing Then
                            sFilePath = My.Application.Info.DirectoryPath
                        End If
                        Dim rowInKeyType As Integer = 0
                        Dim failed As Integer = 0
                        lblstatus.Text = "Reading Logs...It may not update."
                        For ip = 0 To countd - 1
                            ' DoEvents lets the form handle clicks during the loop, which is how
                            ' IsCanceled can become true mid-read. The flag is reset so the next
                            ' run is not cancelled.
                            System.Windows.Forms.Application.DoEvents()
                            lblstatus.ForeColor = Color.Red
                            If IsCanceled Then
                                IsCanceled = False
                                Exit For
                            End If
                            Dim Read_a_log_temp As String() = BUS_Interface.Read_a_log
                            WriteLogs("Read_a_log_temp=" & Read_a_log_temp(0))
                            ' Under VB string comparison, Nothing equals an empty string, so both
                            ' checks skip null or empty first fields without counting a row.
                            If Not Read_a_log_temp(0) = "" And Not Read_a_log_temp(0) = Nothing Then
                                Dim logFilePath As String
                                logFilePath = sFilePath & "\" & "LordabexLogger" & LogDatetime.ToString("yyyyMMdd") & ".csv"
                                WriteLogs("Read_a_log_temp=" & Read_a_log_temp(0))
                                ' If the file exists, the row is appended as returned. Otherwise
                                ' the array is grown to two entries, with the header in slot 0 and
                                ' the row in slot 1, so createCSVfileAuto writes the header before
                                ' the data.
                                If File.Exists(logFilePath) Then
                                    ReDim Preserve Sensors_SN_List(ip)
                                    createCSVfileAuto(Read_a_log_temp)

                                    rowInKeyType += 1
                                    failed = rowInKeyType

                                Else
                                    ReDim Preserve Sensors_SN_List(ip)
                                    Sensors_SN_List(0) = sensorsHeader

                                    ReDim Preserve Sensors_SN_List(ip + 1)
                                    Sensors_SN_List(ip + 1) = Read_a_log_temp(0)
                                    ReDim Preserve Read_a_log_temp(1)
                                    Read_a_log_temp(1) = Read_a_log_temp(0)
                                    Read_a_log_temp(0) = sensorsHeader

                                    createCSVfileAuto(Read_a_log_temp)
                                    rowInKeyType += 1
                                    failed = rowInKeyType

                                End If
                            End If
                        Next

                    Catch ex As Exception

                        ' Any error ends the loop. A sharing error also marks the file as open, so
                        ' later runs skip saving until it is closed.
                        WriteLogs("Auto read log error=" & ex.Message)
                        If ex.Message.Contains("The process cannot access the file") Then
                            ExcellIsOpen = True
                            MsgBox("The excell file is open ,please close it to continue saving logs.")
                        End If

                    End Try
                End If
            End If
        Catch ex As Exception

        End Try
        lblstatus.Text = ""
        Timer1.Enabled = True

    End Sub

    ''' <summary>
    ''' Manual read for non-Raspberry protocols. It needs a WMO code, can switch off automatic
    ''' saving, stops Timer1, opens the port, scans the bus and starts reading every unread log.
    ''' </summary>
    Private Sub btnReadlogs_Click(sender As Object, e As EventArgs) Handles btnReadlogs.Click
        isfinish = False
        Dim Sensors_SN_List As String()

        If GetRegKey(regAdd, "ProtocolID") = "9" Then
            MsgBox("this feature is not active for Raspberry,please use 'Read log from' button.")
            Exit Sub
        End If

        status = ""
        If txtwmocode.Text = "" Then
            MsgBox("Please enter WMOCode.")
            Exit Sub
        End If
        Try
            DatabaseLayer = New clsDataBase(GetRegKey(regAdd, "ICSDBConnectionString"))
        Catch ex As Exception

        End Try

        Try
            WriteLogs("Opening DB Connection...")
            DatabaseLayer.Connection_Open()
            WriteLogs("DB Connection has been opend.")
        Catch ex As Exception
            WriteLogs("DatabaseLayer.Connection_Open(): " & ex.Message)
        End Try


        ' Choosing Yes writes False to SaveLogsAuto, so automatic saving stays off after this read
        ' until it is turned on again.
        If GetRegKey(regAdd, "SaveLogsAuto") = True Then
            Dim answer As MsgBoxResult
            answer = MsgBox("If you want to read logs manually it can destroy the automatic reading logs.Do you want to continue?", MsgBoxStyle.YesNo)
            If answer = MsgBoxResult.No Then
                Exit Sub
            Else
                SetRegKey(regAdd, "SaveLogsAuto", False)
            End If
        End If
        ' This handler does not re-enable Timer1.
        Timer1.Enabled = False
        CheckForIllegalCrossThreadCalls = False
        Try
            ' Errors are ignored, including the one raised when load has already opened the port.
            BUS_Interface.SPort.Open()

        Catch ex As Exception

        End Try
        Try

            BUS_Interface.Module_Count = GetRegKey(regAdd, "Module_Count")
            WriteLogs("BUS_Interface.Module_Count:" & BUS_Interface.Module_Count)
            BUS_Interface.ProtocolID = GetRegKey(regAdd, "ProtocolID")
        Catch ex As Exception

        End Try


        Try
            BUS_Interface.Scan_BUS()
        Catch ex As Exception

        End Try

        Try
            ReDim Correspondence(tblSensors_Main_Ref.Rows.Count - 1)
        Catch ex As Exception


        End Try
        Try
            logcount = BUS_Interface.GetUnreadLogCount(1)
            ' The device count is divided by 3 to get the number of logs, so 30 gives 10. A result
            ' of 0 skips the reading step entirely.
            logcount = logcount / 3
            txtstatusREad.AppendText("There is " & logcount & " Unread Log(s)." & vbNewLine)
            txtstatusREad.AppendText("Reading ..." & vbNewLine)

            txtstatusREad.ScrollToCaret()
            txtstatusREad.Refresh()

            sensorsHeader = "Date,Time,"
        Catch ex As Exception

        End Try
        Try
            If logcount <> 0 Then
                With BUS_Interface
                    For i = 0 To .dataloggers.Count - 1
                        For j = 0 To .dataloggers.Item(i).Sensors.Count - 1
                            sensorsHeader = sensorsHeader + .dataloggers.Item(i).Sensors.Item(j).Sensor_Name + ","
                        Next
                    Next
                End With

                ReDim Preserve Sensors_SN_List(0)
                Sensors_SN_List(0) = sensorsHeader

                Dim rowInKeyType As Integer = 0
                Dim failed As Integer = 0

                ' Started before Read_All_Logs, so the finish timer is already ticking while the
                ' read runs.
                tmrFinishreadLog.Enabled = True
                Dim allLogs As String() = BUS_Interface.Read_All_Logs(logcount)
            End If

        Catch ex As Exception

        End Try

        ' Reached even when no logs were read or the read failed.
        btnreadlog.Enabled = True
        btnclearlogs.Enabled = True
    End Sub

    ''' <summary>
    ''' Handles BUS_Interface's Primary_Initilization_Terminated event. It loads this station's
    ''' sensors, matched by the trimmed WMO code, into tblSensors_Main_Ref, logs each datalogger's
    ''' identity and channel count, and gives Correspondence one slot per sensor row.
    ''' </summary>
    Public Sub Primary_Initilization_Terminated() Handles BUS_Interface.Primary_Initilization_Terminated
        Try
            Dim Channel_HEX_Num As Long = 0

            DatabaseLayer.GetSensors_Of_Station(tblSensors_Main_Ref, Trim(txtwmocode.Text), False)
            WriteLogs("Primary Initilization has been terminated.")

            For i = 0 To BUS_Interface.dataloggers.Count - 1
                WriteLogs("====================================================")
                WriteLogs("Module Name:" & BUS_Interface.dataloggers.Item(i).Logger_Name)
                WriteLogs("Module Vendor:" & BUS_Interface.dataloggers.Item(i).Logger_Vendor)
                WriteLogs("Module Serial Number:" & BUS_Interface.dataloggers.Item(i).Logger_SN)
                WriteLogs("Hardware:" & BUS_Interface.dataloggers.Item(i).HW_VER)
                WriteLogs("Software:" & BUS_Interface.dataloggers.Item(i).SW_VER)
                WriteLogs("Channel Number:" & BUS_Interface.dataloggers.Item(i).Logger_ChannelNo)
                ' Channel counts are added as plain numbers, so loggers with 8 and 4 channels log
                ' a total of 12.
                Channel_HEX_Num = Channel_HEX_Num + BUS_Interface.dataloggers.Item(i).Logger_ChannelNo
            Next

            WriteLogs("====================================================")
            WriteLogs("Total Channel(s):" & Channel_HEX_Num.ToString)
            ' An empty sensor table gives ReDim Correspondence(-1), which makes a zero-length
            ' array.
            ReDim Correspondence(tblSensors_Main_Ref.Rows.Count - 1)

        Catch ex As Exception
            WriteLogs("Primary Initilization error: " & ex.Message)
        End Try
    End Sub


End Class
