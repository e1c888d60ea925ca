' Polls a data logger over a serial bus and writes its configuration, as part of the main form. On
' each Timer1 tick the form picks which channel grid to show from the stored protocol ID, opens
' the shared serial port, then scans and reads channels. filldatagrid then copies every sensor's
' value into DGRD and appends a fixed-width line to a daily online log. btnWrite_Click stops the
' timer and checks the entered fields and the logger version. It then sends delete, name, serial,
' channel-count, per-channel, date-time and interval commands one at a time, with one-second
' pauses between them. Port settings and paths come from registry values under regAdd, and delay
' keeps the form pumping messages during every wait.
Option Compare Text
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports System.IO.Ports
Imports System.ServiceProcess

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Creates the key under HKEY_LOCAL_MACHINE if it is absent and stores the value there. Any
    ''' failure, such as missing rights to write that hive, is swallowed, so callers get no sign
    ''' that the write did not happen.
    ''' </summary>
    Public Sub SetRegKey(ByVal KeyAddress As String, ByVal DataName As String, ByVal Value As Object)
        Try
            Dim regKey As RegistryKey
            regKey = Registry.LocalMachine
            Dim key As RegistryKey = regKey.CreateSubKey(KeyAddress)
            key.SetValue(DataName, Value)
            key.Close()
            regKey.Close()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub filldatagrid()
        Try
            ' Turns off the Windows Forms cross-thread check, so touching DGRD from a thread other
            ' than the UI thread does not throw.
            CheckForIllegalCrossThreadCalls = False
            Try

                DGRD.Rows.Clear()

            Catch ex As Exception
            End Try
            Try
                Dim totalText As String = ""

                Dim totalText2 As String = ""
                ' The folder is the registry base path, then a folder named by today's date in
                ' yyyyMMdd form, then an Online prefix. The file name appends today's date as
                ' yyyy_MM_dd and .txt, so each day gets a new file and the first poll of a day
                ' finds none.
                Dim onlinepath As String = (GetRegKey(regAdd, "SaveLogspathOnline") & "/" & Format(Now, "yyyyMMdd")) & "\Online"
                Dim onlineFilename As String = onlinepath & Format(Now, "yyyy_MM_dd") & ".txt"
                ' The header is written only when the day's file does not yet exist, so it heads
                ' the file once.
                If Not (File.Exists(onlineFilename)) Then

                    For i As Integer = 0 To BUS_Interface.dataloggers.Count - 1
                        For j As Integer = 0 To BUS_Interface.dataloggers.Item(i).Sensors.Count - 1
                            ' Pads each name to a 25-character column; a longer name is kept whole.
                            totalText += BUS_Interface.dataloggers.Item(i).Sensors.Item(j).Sensor_Name.ToString.PadRight(25)
                        Next
                    Next

                    ' Date and Time each fill 25 characters, matching the data lines: there a
                    ' 10-character date gets 15 spaces and an 8-character time gets 17.
                    WriteOnline("Date                     Time                     " & totalText)
                End If
                Try

                    For i As Integer = 0 To BUS_Interface.dataloggers.Count - 1


                        For j As Integer = 0 To BUS_Interface.dataloggers.Item(i).Sensors.Count - 1
                            ' Rows.Add returns the new row's index, which is used to fill its four
                            ' named cells. Every row gets the same timestamp, the time of this
                            ' pass.
                            Dim row As Integer = DGRD.Rows.Add()
                            DGRD.Rows(row).Cells("ChannelName").Value = BUS_Interface.dataloggers.Item(i).Sensors.Item(j).Sensor_Name
                            DGRD.Rows(row).Cells("SensorValue").Value = BUS_Interface.dataloggers.Item(i).Sensors.Item(j).Sensor_Value
                            DGRD.Rows(row).Cells("MeasurementUnit").Value = BUS_Interface.dataloggers.Item(i).Sensors.Item(j).Sensor_Unit
                            DGRD.Rows(row).Cells("LastValueUpdatedDateTime").Value = Now.ToString("yyyy/MM/dd HH:mm:ss")
                            ' Pads each value to 25 characters so it sits under its name in the
                            ' header. A value longer than 25 characters gives Space a negative
                            ' count, which throws. The outer Catch then ends the pass, and no data
                            ' line is written.
                            totalText2 += BUS_Interface.dataloggers.Item(i).Sensors.Item(j).Sensor_Value & Space(25 - (BUS_Interface.dataloggers.Item(i).Sensors.Item(j).Sensor_Value.ToString.Length))
                        Next
                    Next

                    ' One line a poll, with every logger's values under the header's names.
                    WriteOnline(Now.ToString("yyyy/MM/dd") & Space(15) & Now.ToString("HH:mm:ss") & Space(17) & totalText2)
                Catch ex As System.NullReferenceException
                End Try
            Catch ex As Exception
            End Try
            Try
                ' The timestamps are fixed-width and year-first, so comparing them as text orders
                ' them by time. If the first row was updated two or more minutes ago, the grid
                ' text turns red. With no rows, Rows(0) throws and the colour is left as it was.
                If (DGRD.Rows(0).Cells("LastValueUpdatedDateTime").Value <= Now.AddMinutes(-2).ToString("yyyy/MM/dd HH:mm:ss")) Then
                    DGRD.ForeColor = Color.Red
                Else
                    DGRD.ForeColor = Color.Black
                End If
            Catch ex As Exception

            End Try
        Catch ex As System.Threading.ThreadInterruptedException
        End Try
    End Sub

    Public Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick

        ' The timer stays stopped for the whole poll, so a slow scan, whose delays pump messages,
        ' cannot start a second tick on top of this one.
        Timer1.Enabled = False
        CheckForIllegalCrossThreadCalls = False
        ' Protocol 9 uses the DL400 channel grid and every other protocol uses DGWDiscription.
        ' btnWrite_Click reads whichever grid matches the same setting.
        If (GetRegKey(regAdd, "ProtocolID") = "9") Then
            DGWDiscription.Visible = False
            DataGridViewDL400.Visible = True
        Else
            DataGridViewDL400.Visible = False
            DGWDiscription.Visible = True
        End If
        Try
            ' Checked before this tick's refresh, so the colour reflects the values left by the
            ' previous poll.
            If (DGRD.Rows(0).Cells("LastValueUpdatedDateTime").Value <= Now.AddMinutes(-2).ToString("yyyy/MM/dd HH:mm:ss")) Then
                DGRD.ForeColor = Color.Red
            Else
                DGRD.ForeColor = Color.Black
            End If
        Catch ex As Exception

        End Try
        Try
            BUS_Interface.SPort.Open()
        Catch ex As System.Exception
            ' Only a missing port aborts the tick, and the timer is re-enabled first so polling
            ' retries later. Any other open error, such as a port that is already open, falls
            ' through and the scan goes ahead.
            If (ex.Message.Contains(" does not exist")) Then
                WriteLogs("this comport does not exist" + ex.Message)
                Timer1.Enabled = True
                Exit Sub
            End If
        End Try
        lblstatus.Text = "Wait for scan..."
        Try
            BUS_Interface.Scan_BUS()
        Catch ex As Exception

        End Try


        ' One-second pauses between scan, read and display give the bus time to answer, while
        ' delay keeps pumping messages.
        delay(1000)

        Try

            BUS_Interface.ReadChannels()
            delay(1000)
        Catch ex As Exception
            WriteLogs("read channel error:" + ex.Message)

        End Try
        Try

            filldatagrid()

        Catch ex As Exception

        End Try
        Try
            Dim logcount As Integer = 0
            logcount = BUS_Interface.GetUnreadLogCount(1)
            ' The count is divided by three and rounded. For example 7 gives 2.33 and the label
            ' shows 2, while 8 gives 2.67 and shows 3.
            LabelLogCount.Text = "There is " & Math.Round(logcount / 3) & " unread log(s)."
            WriteLogs("logcount= " & logcount)
        Catch ex As Exception

        End Try
        lblstatus.Text = ""

        SaveLogAuto()

    End Sub


    ''' <summary>
    ''' Walks every installed service and returns the first one whose ServiceName matches. Under
    ''' Option Compare Text the match ignores case. Returns Nothing when no service matches.
    ''' </summary>
    Public Function FindService(ByVal servicename As String) As ServiceController
        For Each srv As ServiceController In ServiceController.GetServices
            If ((srv.ServiceName = servicename)) Then
                Return srv
            End If
        Next
        Return Nothing
    End Function

    Private Sub btnWrite_Click(sender As System.Object, e As System.EventArgs) Handles btnWrite.Click
        ' Polling stops and both buttons are disabled while the write runs. Every early exit below
        ' re-enables the buttons.
        Timer1.Enabled = False
        txtStatus.Text = ""
        btnRead.Enabled = False
        btnWrite.Enabled = False
        If txtName.Text = "" Or txtserial.Text = "" Or txttotalchannel.Text = "" Then
            MsgBox("Please fill all Fields.")
            btnRead.Enabled = True
            btnWrite.Enabled = True
            Exit Sub
        End If
        ' Only a serial shorter than six characters is rejected; longer ones pass.
        If txtserial.Text.Length < 6 Then
            MsgBox("Seial number must be 6 characters.")
            btnRead.Enabled = True
            btnWrite.Enabled = True
            Exit Sub
        End If
        ' When synchronising, the picker is set to the PC's current time, and that is the value
        ' SetDateTime sends later.
        If (CheckBoxsynchdatetime.Checked = True) Then
            DateTimePickerSynch.Value = Now
        End If
        Try
            BUS_Interface.SPort.PortName = GetRegKey(regAdd, "COMPort")
            BUS_Interface.SPort.BaudRate = GetRegKey(regAdd, "BaudRate")
            BUS_Interface.SPort.DataBits = GetRegKey(regAdd, "Databits")
            Try
                BUS_Interface.SPort.RtsEnable = CType(GetRegKey(regAdd, "RTSENABLED"), Boolean)
            Catch ex As Exception
            End Try
            ' Option Compare Text makes these cases ignore case, so N and n both give no parity.
            ' An unrecognised letter leaves the port's parity as it was.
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

            ' The string converts to the StopBits value 1, which is one stop bit.
            BUS_Interface.SPort.StopBits = "1"

        Catch ex As Exception
        End Try
        If (GetRegKey(regAdd, "COMPort") <> "") Then
            Try
                ' For protocols 6, 71, 72 and 73 the port is not opened here, yet the opened
                ' message is still shown.
                If (GetRegKey(regAdd, "ProtocolID") <> "6" And GetRegKey(regAdd, "ProtocolID") <> "71" And GetRegKey(regAdd, "ProtocolID") <> "72" And GetRegKey(regAdd, "ProtocolID") <> "73") Then
                    BUS_Interface.SPort.Open()
                End If

                Me.txtStatus.AppendText("Port has been opened in " & GetRegKey(regAdd, "COMPort") & vbNewLine)

            Catch ex As Exception
                ' A port that is already open counts as success; any other error stops the write.
                If ex.Message Like "*port is already open*" Then

                Else
                    txtStatus.SelectionColor = Color.Red
                    Me.txtStatus.AppendText("Port can not been opened In  " & GetRegKey(regAdd, "COMPort") & vbNewLine)
                    txtStatus.SelectionColor = txtStatus.ForeColor
                    btnRead.Enabled = True
                    btnWrite.Enabled = True
                    Exit Sub
                End If
            End Try
            If (GetRegKey(regAdd, "ProtocolID") = "9") Then
                ' The entered total must equal the grid's row count minus one, so a grid reporting
                ' 5 rows accepts a total of 4. A non-numeric total fails IsNumeric and is rejected
                ' before CInt runs.
                If IsNumeric(txttotalchannel.Text) AndAlso DataGridViewDL400.Rows.Count - 1 = CInt(txttotalchannel.Text) Then

                Else
                    MsgBox("Total channel counts is not match to defined channels.")
                    btnRead.Enabled = True
                    btnWrite.Enabled = True
                    Exit Sub
                End If
            Else
                If IsNumeric(txttotalchannel.Text) AndAlso DGWDiscription.Rows.Count - 1 = CInt(txttotalchannel.Text) Then

                Else
                    MsgBox("Total channel counts is not match to defined channels.")
                    btnRead.Enabled = True
                    btnWrite.Enabled = True
                    Exit Sub
                End If
            End If
            Try
                ' The version is read from the logger at the address in txtadress, which every
                ' later command also targets.
                Dim loggerVersion As String = BUS_Interface.ReadLoggerVersion(txtadress.Text)
                loggerVersion = Replace(loggerVersion, vbNewLine, "")
                loggerVersion = Replace(loggerVersion, vbCr, "")
                ' Compares only the last four characters of both versions as numbers. If either is
                ' not numeric, CInt throws and the write is refused as for a mismatch.
                Dim vv = CInt(Strings.Right(loggerVersion, 4))
                Dim txttext As String = Replace(txtLoggerversion.Text, vbCr, "")
                txttext = Strings.Right(txttext, 4)
                If (CInt(txttext) = vv) Then
                Else
                    MsgBox("Logger Version is not supported.")
                    btnRead.Enabled = True
                    btnWrite.Enabled = True
                    Exit Sub
                End If
            Catch ex As Exception
                MsgBox("Logger Version is not supported.")
                btnRead.Enabled = True
                btnWrite.Enabled = True
                Exit Sub
            End Try

            delay(1000)

            Try
                ' Each command follows the same pattern: clear its flag, send the command, then
                ' read the flag. The status line reports success only if the flag is True when the
                ' call returns.
                _01D = False
                BUS_Interface.deleteAllChannel(txtadress.Text)
                If _01D = True Then
                    Me.txtStatus.AppendText("Delete All Channel's config" & vbNewLine)
                Else
                    Me.txtStatus.AppendText("Delete All Channel's config error" & vbNewLine)
                End If
            Catch ex As Exception
            End Try
            delay(1000)

            Try
                _01L = False
                ' The name and the total channel count are trimmed before sending, but the serial
                ' goes as typed.
                BUS_Interface.SetLoggerName(txtadress.Text, Trim(txtName.Text))
                If _01L = True Then
                    Me.txtStatus.AppendText("Write logger name." & vbNewLine)
                Else
                    Me.txtStatus.AppendText("Write logger name error." & vbNewLine)
                End If
                _01K = False
                delay(1000)
                BUS_Interface.SetLoggerSerial(txtadress.Text, txtserial.Text)
                If _01K = True Then
                    Me.txtStatus.AppendText("Write logger serial number." & vbNewLine)
                Else
                    Me.txtStatus.AppendText("Write logger serial number error." & vbNewLine)
                End If
                _01ZCN = False
                delay(1000)
                BUS_Interface.SetLoggerTotalchannel(txtadress.Text, Trim(txttotalchannel.Text))
                If _01ZCN = True Then
                    Me.txtStatus.AppendText("Write total Channel." & vbNewLine)
                Else
                    Me.txtStatus.AppendText("Write total Channel error." & vbNewLine)
                End If
            Catch ex As Exception

            End Try

            If (GetRegKey(regAdd, "ProtocolID") = "9") Then
                Try
                    ' Sends one command per channel, indexed from 0 to the entered total minus
                    ' one. The count check above makes the grid hold that many rows.
                    For CC = 0 To CInt(txttotalchannel.Text) - 1

                        ' CC becomes a two-digit hex prefix, such as 0A for channel 10. Past 255
                        ' the conversion to Byte throws, and the Catch ends the loop.
                        Dim hexadd = HexAddress(CC)
                        Dim foundrow As Integer = 0
                        ' Counts the rows from 0 through CC whose name equals this row's, this row
                        ' included, so foundrow - 1 is the zero-based occurrence of the name. For
                        ' names A, B, A, the third row gets 1.
                        For index = 0 To CC

                            If (DataGridViewDL400.Rows(index).Cells(1).Value = DataGridViewDL400.Rows(CC).Cells(1).Value) Then
                                foundrow = foundrow + 1
                            End If
                        Next
                        ' After the address, name ID and unit ID, the DL400 form joins columns 3
                        ' to 8 with pipes.
                        Dim textdt As String = hexadd + PTN_NAME_to_ID(DataGridViewDL400.Rows(CC).Cells(1).Value, foundrow - 1).ToString + PTN_Unit_to_ID(DataGridViewDL400.Rows(CC).Cells(2).Value) + DataGridViewDL400.Rows(CC).Cells(3).Value + "|" + DataGridViewDL400.Rows(CC).Cells(4).Value + "|" + DataGridViewDL400.Rows(CC).Cells(5).Value + "|" + DataGridViewDL400.Rows(CC).Cells(6).Value + "|" + DataGridViewDL400.Rows(CC).Cells(7).Value + "|" + DataGridViewDL400.Rows(CC).Cells(8).Value

                        _01A = False
                        delay(1000)
                        BUS_Interface.SetLoggerChannelDiscription1Sensor(txtadress.Text, textdt)
                        If _01A = True Then
                            Me.txtStatus.AppendText("Write Config " & textdt & vbNewLine)
                        Else
                            Me.txtStatus.AppendText("Write Config error " & textdt & vbNewLine)
                        End If

                        ' Refresh repaints at once, so each channel's result appears as soon as it
                        ' is written.
                        Me.txtStatus.ScrollToCaret()
                        txtStatus.Refresh()
                    Next


                Catch ex As Exception
                End Try
            Else
                Try
                    For CC = 0 To CInt(txttotalchannel.Text) - 1

                        Dim hexadd = HexAddress(CC)
                        Dim foundrow As Integer = 0
                        For index = 0 To CC

                            If (DGWDiscription.Rows(index).Cells(1).Value = DGWDiscription.Rows(CC).Cells(1).Value) Then
                                foundrow = foundrow + 1
                            End If
                        Next
                        ' Here only columns 3 to 5 are sent, separated by spaces instead of pipes.
                        Dim textdt As String = hexadd + PTN_NAME_to_ID(DGWDiscription.Rows(CC).Cells(1).Value, foundrow - 1).ToString + PTN_Unit_to_ID(DGWDiscription.Rows(CC).Cells(2).Value) + DGWDiscription.Rows(CC).Cells(3).Value + " " + DGWDiscription.Rows(CC).Cells(4).Value + " " + DGWDiscription.Rows(CC).Cells(5).Value

                        _01A = False
                        delay(1000)
                        BUS_Interface.SetLoggerChannelDiscription1Sensor(txtadress.Text, textdt)
                        If _01A = True Then
                            Me.txtStatus.AppendText("Write Config " & textdt & vbNewLine)
                        Else
                            Me.txtStatus.AppendText("Write Config error " & textdt & vbNewLine)
                        End If

                        Me.txtStatus.ScrollToCaret()
                        txtStatus.Refresh()
                    Next


                Catch ex As Exception
                End Try
            End If


            Try

                _01G = False
                delay(1000)
                BUS_Interface.SetDateTime(txtadress.Text, DateTimePickerSynch.Value)
                If _01G = True Then
                    Me.txtStatus.AppendText("Set Date Time " & vbNewLine)
                Else
                    Me.txtStatus.AppendText("Set Date Time error" & vbNewLine)
                End If
                Me.txtStatus.ScrollToCaret()
                txtStatus.Refresh()

            Catch ex As Exception
            End Try
            Try
                _01Y = False
                delay(1000)
                ' The chosen interval and the scan text box value go together in one command.
                BUS_Interface.SetInterval(txtadress.Text, cboInterval.SelectedItem, txtscan.Text)

                If _01Y = True Then
                    Me.txtStatus.AppendText("Write interval= " & cboInterval.SelectedItem & vbNewLine)
                Else
                    Me.txtStatus.AppendText("Write interval error= " & cboInterval.SelectedItem & vbNewLine)
                End If
                Me.txtStatus.ScrollToCaret()
                txtStatus.Refresh()
                ' Protocol 9 loggers are not sent the reset command.
                If (GetRegKey(regAdd, "ProtocolID") <> "9") Then
                    _01ZWD = False
                    BUS_Interface.RESETLOGGER(txtadress.Text)

                    If _01ZWD = True Then
                        Me.txtStatus.AppendText("RESET LOGGER" & vbNewLine)
                    Else
                        Me.txtStatus.AppendText("RESET LOGGER error " & vbNewLine)
                    End If
                End If


                Me.txtStatus.ScrollToCaret()
                txtStatus.Refresh()
                txtStatus.SelectionColor = Color.Green
                Me.txtStatus.AppendText("Write to logger finished. " & vbNewLine)
                Me.txtStatus.ScrollToCaret()
                txtStatus.Refresh()
                txtStatus.SelectionColor = txtStatus.ForeColor
                ' Waits seven seconds before the buttons below are re-enabled.
                delay(7000)
            Catch ex As Exception

            End Try
        End If
        ' Also reached when no COM port is configured, in which case nothing is sent.
        btnRead.Enabled = True
        btnWrite.Enabled = True

    End Sub
    ''' <summary>
    ''' Waits about ms milliseconds by busy-looping on the clock. A tick is 100 nanoseconds, so 1000
    ''' ms is 10,000,000 ticks. DoEvents runs on each pass, so the form keeps painting and can
    ''' handle other events, such as clicks, during the wait, while the loop keeps the CPU busy.
    ''' </summary>
    Public Sub delay(ByVal ms As Long)
        Dim SNow As Long = Now.Ticks
        While Now.Ticks - SNow < ms * Math.Pow(10, 4)
            Application.DoEvents()
        End While
    End Sub

    ''' <summary>
    ''' Hex gives uppercase digits without padding, so values below 16 get a leading zero: 5 gives
    ''' 05 and 200 gives C8. A Byte never exceeds FF, so the result is always two characters.
    ''' </summary>
    Public Function HexAddress(ByVal add As Byte) As String
        If add < 16 Then
            Return "0" & Hex(add)
        Else
            Return Hex(add)
        End If
    End Function

End Class
