' Reads a data logger's configuration over a serial link into the form, and clears the logs stored
' on it. The Read button applies port settings from the registry key regAdd to
' BUS_Interface.SPort, opens the port and reads the logger version. It then calls readingproccess,
' which fills the name, serial, channel count, version, channel table, clock and interval controls
' one request at a time, with delay(1000) between most requests. The registry ProtocolID decides
' whether the port is opened and which channel grid is filled. Option Compare Text makes every
' string Select Case, <> and Like in this file ignore case.
Option Compare Text

Imports System.IO.Ports

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Registry subkey that every GetRegKey call here reads from, for COMPort, BaudRate, Databits,
    ''' RTSENABLED, Parity and ProtocolID.
    ''' </summary>
    Public Const regAdd As String = "Software\Lordabex\AWS\Config"

    ''' <summary>
    ''' Read and Write stay disabled while the read runs, and each exit path below turns them back
    ''' on before leaving.
    ''' </summary>
    Private Sub btnRead_Click(sender As Object, e As EventArgs) Handles btnRead.Click


        Timer1.Enabled = False 'disable timer1 if is active
        txtStatus.Text = ""
        btnRead.Enabled = False
        btnWrite.Enabled = False

        ' Settings are applied in order inside one Try, so a bad value such as a non-numeric
        ' BaudRate silently skips every setting after it, including ProtocolID and StopBits.
        Try
            BUS_Interface.SPort.PortName = GetRegKey(regAdd, "COMPort")
            BUS_Interface.SPort.BaudRate = GetRegKey(regAdd, "BaudRate")
            BUS_Interface.SPort.DataBits = GetRegKey(regAdd, "Databits")
            Try
                ' Has its own Try, so a missing or non-Boolean RTSENABLED value leaves RtsEnable
                ' as it was and the remaining settings are still applied.
                BUS_Interface.SPort.RtsEnable = GetRegKey(regAdd, "RTSENABLED")
            Catch ex As Exception

            End Try

            ' Because of Option Compare Text, "N" matches the same as "n"; any other letter leaves
            ' Parity unchanged.
            Select Case GetRegKey(regAdd, "Parity")
                Case Is = "n" : BUS_Interface.SPort.Parity = IO.Ports.Parity.None
                Case Is = "m" : BUS_Interface.SPort.Parity = IO.Ports.Parity.Mark
                Case Is = "s" : BUS_Interface.SPort.Parity = IO.Ports.Parity.Space
                Case Is = "o" : BUS_Interface.SPort.Parity = IO.Ports.Parity.Odd
                Case Is = "e" : BUS_Interface.SPort.Parity = IO.Ports.Parity.Even
            End Select
            BUS_Interface.ProtocolID = GetRegKey(regAdd, "ProtocolID")
            ' The string "1" converts to the StopBits value 1, which is StopBits.One.
            BUS_Interface.SPort.StopBits = "1"
        Catch ex As Exception

        End Try


        ' An empty COMPort value ends the read here with a red status line.
        If GetRegKey(regAdd, "COMPort") <> "" Then
            Try
                ' The checks read the registry again rather than BUS_Interface.ProtocolID; for IDs
                ' 6, 71, 72 and 73 the port is not opened here, but the status line below is
                ' appended in every case.
                If GetRegKey(regAdd, "ProtocolID") <> "6" And GetRegKey(regAdd, "ProtocolID") <> "71" And GetRegKey(regAdd, "ProtocolID") <> "72" And GetRegKey(regAdd, "ProtocolID") <> "73" Then
                    BUS_Interface.SPort.Open()
                End If
                txtStatus.ForeColor = Color.Black
                txtStatus.AppendText("Port has been opened in   " & GetRegKey(regAdd, "COMPort") & vbCrLf)

            Catch ex As Exception
                ' An "already open" error counts as success, so the read goes on with the existing
                ' connection; any other open error ends the read.
                If ex.Message Like "*port is already open*" Then
                Else
                    txtStatus.SelectionColor = Color.Red
                    txtStatus.AppendText("Port can not been opened in  " & GetRegKey(regAdd, "COMPort") & vbCrLf)
                    txtStatus.SelectionColor = txtStatus.ForeColor
                    btnRead.Enabled = True
                    btnWrite.Enabled = True
                    Exit Sub
                End If
            End Try
        Else
            txtStatus.SelectionColor = Color.Red
            txtStatus.AppendText("There is not any ComPort" & vbCrLf)
            txtStatus.SelectionColor = txtStatus.ForeColor

            btnRead.Enabled = True
            btnWrite.Enabled = True
            Exit Sub
        End If




        Dim CFGVersion As String
        CFGVersion = ""
        Try
            CFGVersion = BUS_Interface.ReadLoggerVersion(1)

            ' Same pause that readingproccess places between its requests.
            delay(1000)
            ' The version is characters 25 to 28 of the reply, once CR and LF are removed as in
            ' readingproccess. Mid returns "" when the reply is shorter than 25 characters.
            CFGVersion = Replace(Replace(CFGVersion, vbLf, ""), vbCr, "")
            CFGVersion = Mid(CFGVersion, 25, 4)

        Catch ex As Exception

        End Try

        Try

            ' The string is converted to a number for this comparison; an empty or non-numeric
            ' version makes the conversion throw, so the catch shows the message box and
            ' readingproccess is not called.
            If CFGVersion >= 6 Then
                ' Version 6 and above get a CFGEXIST request before the read; an exception from it
                ' also lands in the message box catch.
                BUS_Interface.CFGEXIST(1)

                readingproccess()
            Else

                readingproccess()


            End If
            txtStatus.SelectionColor = Color.Green
            txtStatus.AppendText("Read from logger finished " & vbCrLf)
            txtStatus.SelectionColor = txtStatus.ForeColor
            txtStatus.ScrollToCaret()
            txtStatus.Refresh()
        Catch ex As Exception
            MsgBox("کانفیگ وجود ندارد")
        End Try


        btnRead.Enabled = True
        btnWrite.Enabled = True


    End Sub

    ''' <summary>
    ''' Each request sits in its own Try, so a failed read leaves its control unchanged and the
    ''' later reads still run.
    ''' </summary>
    Private Sub readingproccess()
        Dim Sitename As String
        Dim serialnumber As String
        Dim Loggername As String
        Try

            ' The info reply holds the logger name in characters 1 to 20 and the serial number in
            ' characters 21 to 26; both are trimmed for display.
            Sitename = BUS_Interface.ReadInfo(1)
            If Sitename <> "" Or Sitename <> Nothing Then
                serialnumber = Mid(Sitename, 21, 6)
                Loggername = Mid(Sitename, 1, 20)

                txtName.Text = Trim(Loggername)
                txtserial.Text = Trim(serialnumber)
                txtStatus.AppendText("Read Logger Name and Serial Number." & vbCrLf)
            Else
                MsgBox("There is no config in Logger.")

                ' With no info reply nothing else is read, so all other fields keep their previous
                ' values.
                Exit Sub
            End If

        Catch ex As Exception

        End Try
        delay(1000)
        Try

            txttotalchannel.Text = BUS_Interface.ReadTotalChannel(1)
            txtStatus.AppendText("Read total channel number." & vbCrLf)

        Catch ex As Exception

        End Try
        delay(1000)

        Dim Version As String


        Try


            Version = BUS_Interface.ReadLoggerVersion(1)
            Version = Version.Replace(vbLf, "")
            Version = Version.Replace(vbCr, "")
            ' Same reply layout that btnRead_Click slices: vendor in characters 1 to 10, model in
            ' 11 to 18, version in 25 to 28.
            txtLoggerversion.Text = Mid(Version, 25, 4)
            txtvendor.Text = Mid(Version, 1, 10)
            txtModel.Text = Mid(Version, 11, 8)
            txtStatus.AppendText("Read Logger Version." & vbCrLf)


        Catch ex As Exception

        End Try

        Try
            DGWDiscription.Rows.Clear()

        Catch ex As Exception

        End Try
        Try
            DataGridViewDL400.Rows.Clear()
        Catch ex As Exception

        End Try
        ' The Try is outside each loop, so one bad channel reply stops the rest of the table. A
        ' failed count read leaves the box empty, so the table stays empty.
        If GetRegKey(regAdd, "ProtocolID") = "9" Then
            Try
                ' The count comes from the text box filled above; a count of "0" gives the range 0
                ' To -1, so no rows are added.
                For I As Integer = 0 To CInt(txttotalchannel.Text) - 1
                    DataGridViewDL400.Rows.Add()

                    ' The two-digit channel index is put in front of the reply, so characters 1
                    ' and 2 are the channel number and the reply's own fields start at character
                    ' 3.
                    Dim PTNChanneldescription As String = I.ToString("00") + BUS_Interface.ReadChannelDiscription(1, I)
                    PTNChanneldescription = Replace(PTNChanneldescription, vbLf, "")
                    PTNChanneldescription = Replace(PTNChanneldescription, vbCr, "")

                    Dim Channelno, ID, Unit, interval, order, calibration As String

                    Channelno = Mid(PTNChanneldescription, 1, 2)
                    ID = Mid(PTNChanneldescription, 3, 2)
                    Unit = Mid(PTNChanneldescription, 5, 2)
                    interval = Mid(PTNChanneldescription, 7, 1)
                    order = Mid(PTNChanneldescription, 9, 4)
                    calibration = Mid(PTNChanneldescription, 14, 4)
                    ' ID and unit are hex text. For example, ID "22" gives Val("&h22") = 34, and
                    ' 34 Mod 32 = 2 gives "Temperature".
                    DataGridViewDL400.Rows(I).Cells(1).Value = PTN_ID_to_Name(Val("&h" + ID))
                    DataGridViewDL400.Rows(I).Cells(2).Value = PTN_ID_to_Unit(Val("&h" + Unit))
                    DataGridViewDL400.Rows(I).Cells(3).Value = interval
                    DataGridViewDL400.Rows(I).Cells(0).Value = Channelno
                    ' The reply must hold at least six "|"-separated parts, because parts 1 to 5
                    ' fill cells 4 to 8.
                    Dim MDiscriptions() As String = Split(PTNChanneldescription, "|")

                    DataGridViewDL400.Rows(I).Cells(4).Value = MDiscriptions(1)
                    DataGridViewDL400.Rows(I).Cells(5).Value = MDiscriptions(2)
                    DataGridViewDL400.Rows(I).Cells(6).Value = MDiscriptions(3)
                    DataGridViewDL400.Rows(I).Cells(7).Value = MDiscriptions(4)
                    DataGridViewDL400.Rows(I).Cells(8).Value = MDiscriptions(5)

                    txtStatus.AppendText("Read Channel Number" + Channelno + ": " + PTNChanneldescription + vbCrLf)
                    txtStatus.ScrollToCaret()
                    txtStatus.Refresh()

                Next
            Catch ex As Exception

            End Try
        Else
            Try
                For I As Integer = 0 To CInt(txttotalchannel.Text) - 1
                    DGWDiscription.Rows.Add()


                    Dim Totaloutput As String = I.ToString("00") + BUS_Interface.ReadChannelDiscription(1, I)
                    Totaloutput = Replace(Totaloutput, vbLf, "")
                    Totaloutput = Replace(Totaloutput, vbCr, "")


                    Dim Channelno, ID, Unit, interval, order, calibration As String

                    ' Fixed slices: ID at 3 and 4, unit at 5 and 6, interval at 7, order at 9 to
                    ' 12 and calibration at 14 to 17, so characters 8 and 13 are skipped.
                    Channelno = Mid(Totaloutput, 1, 2)
                    ID = Mid(Totaloutput, 3, 2)
                    Unit = Mid(Totaloutput, 5, 2)
                    interval = Mid(Totaloutput, 7, 1)
                    order = Mid(Totaloutput, 9, 4)
                    calibration = Mid(Totaloutput, 14, 4)
                    DGWDiscription.Rows(I).Cells(1).Value = PTN_ID_to_Name(Val("&h" + ID))
                    DGWDiscription.Rows(I).Cells(2).Value = PTN_ID_to_Unit(Val("&h" + Unit))
                    DGWDiscription.Rows(I).Cells(3).Value = interval
                    DGWDiscription.Rows(I).Cells(4).Value = order
                    DGWDiscription.Rows(I).Cells(5).Value = calibration
                    DGWDiscription.Rows(I).Cells(0).Value = Channelno
                    txtStatus.AppendText("Read Channel Number" + Channelno + ": " + Totaloutput + vbCrLf)
                    txtStatus.ScrollToCaret()
                    txtStatus.Refresh()

                Next
            Catch ex As Exception

            End Try

        End If

        ' If GetDateTime throws, [Date] keeps the Date default, which is below a DateTimePicker's
        ' minimum, so the assignment below throws into the outer catch and no date line is
        ' written.
        Dim [Date] As Date
        Try
            delay(1000)
            Try
                [Date] = BUS_Interface.GetDateTime(1)
            Catch ex As Exception
                ' Only string conversion failures are reported in the status box; other errors
                ' from this call are not shown.
                If ex.Message.Contains("Conversion from string") Then
                    txtStatus.AppendText("Read Date Time:" & ex.Message & vbCrLf)
                End If
            End Try
            DateTimePickerSynch.Value = [Date]
            txtStatus.AppendText("Read Date Time:" & [Date] & vbCrLf)
        Catch ex As Exception

        End Try
        Try
            delay(1000)
            Dim strInterval As String = BUS_Interface.GetInterval(1)
            Dim stritem() As String
            ' The reply is split on ";" so that the first part selects the interval item and the
            ' second part fills the scan box; a reply with no ";" throws at stritem(1) after the
            ' combo has already been set.
            stritem = Split(strInterval, ";")
            cboInterval.SelectedItem = stritem(0).ToString
            txtscan.Text = stritem(1).ToString
            txtStatus.AppendText("Read Interval" & vbCrLf)
            txtStatus.ScrollToCaret()
            txtStatus.Refresh()

        Catch ex As Exception

        End Try
    End Sub


    Private Sub btnclearlogs_Click(sender As Object, e As EventArgs) Handles btnclearlogs.Click
        Dim MSGans As MsgBoxResult


        ' This is a shared property, so it turns off cross-thread checks for every control in the
        ' process, not only this form.
        Control.CheckForIllegalCrossThreadCalls = False
        Try
            ' The registry string is compared numerically with 9; if the value can't be converted,
            ' the catch lets the clear continue.
            If GetRegKey(regAdd, "ProtocolID") = 9 Then
                MsgBox("this feature is not active for Raspberry.")
                Exit Sub
            End If
        Catch ex As Exception

        End Try

        ' Only a No answer cancels; closing the box is not handled apart from that.
        MSGans = MsgBox("Are you sure deleting logs?", vbYesNo)


        If MSGans = vbNo Then Exit Sub


        btnreadlog.Enabled = False
        btnclearlogs.Enabled = False
        btncancel.Enabled = False


        Try
            ' Errors from opening, including an already open port, are ignored, and the bus scan
            ' and clear are still attempted.
            BUS_Interface.SPort.Open()

        Catch ex As Exception

        End Try

        Try
            BUS_Interface.Scan_BUS()

        Catch ex As Exception

        End Try
        ' This call has no Try, so if it throws, the handler ends with the three buttons still
        ' disabled.
        BUS_Interface.Clear_PartoLogs(1)

        txtReadlogStatus.Text = "Logs have been cleared." & vbCrLf

        btncancel.Enabled = True
        btnreadlog.Enabled = True
        btnclearlogs.Enabled = True


    End Sub
    ''' <summary>
    ''' Builds a code from the sensor name's base number (1 to 18) plus counter * 32. For example,
    ''' "Temperature" with counter 1 gives HexAddress(34), and PTN_ID_to_Name maps 34 back through
    ''' 34 Mod 32 = 2. An unknown name returns "00".
    ''' </summary>
    Function PTN_NAME_to_ID(Name As String, counter As Integer)
        Select Case Name

            Case Is = "Precipitation" : Return HexAddress(1 + counter * 32)
            Case Is = "Temperature" : Return HexAddress(2 + counter * 32)
            Case Is = "Humidity" : Return HexAddress(3 + counter * 32)
            Case Is = "Wind direction" : Return HexAddress(4 + counter * 32)
            Case Is = "Wind speed" : Return HexAddress(5 + counter * 32)
            Case Is = "Air Pressure" : Return HexAddress(6 + counter * 32)
            Case Is = "Radiation" : Return HexAddress(7 + counter * 32)
            Case Is = "Evaporation" : Return HexAddress(8 + counter * 32)
            Case Is = "Soil Temp" : Return HexAddress(9 + counter * 32)
            Case Is = "Soil Moisture" : Return HexAddress(10 + counter * 32)
            Case Is = "Snow Level" : Return HexAddress(11 + counter * 32)
            Case Is = "Water Level" : Return HexAddress(12 + counter * 32)
            Case Is = "Surface Temp" : Return HexAddress(13 + counter * 32)
            Case Is = "Battery Voltage" : Return HexAddress(14 + counter * 32)
            Case Is = "Latitude" : Return HexAddress(15 + counter * 32)
            Case Is = "Longitude" : Return HexAddress(16 + counter * 32)
            Case Is = "Altitude" : Return HexAddress(17 + counter * 32)
            Case Is = "Radiation RSG" : Return HexAddress(18 + counter * 32)

            Case Else : Return "00"

        End Select


    End Function
    ''' <summary>
    ''' Maps a unit label to a two-digit hex code from 01 to 0F; matching ignores case, and any
    ''' other label returns "00".
    ''' </summary>
    Function PTN_Unit_to_ID(ID As String)
        Select Case ID

            Case Is = "Celcius(C)" : Return "01"
            Case Is = "Percent(%)" : Return "02"
            Case Is = "Mili meter(mm)" : Return "03"
            Case Is = "Meter per second(m/s)" : Return "04"
            Case Is = "Degree(D)" : Return "05"
            Case Is = "Hecto Pascal(hPa)" : Return "06"
            Case Is = "Knot(Kt)" : Return "07"
            Case Is = "Centi Meter(cm)" : Return "08"
            Case Is = "Meter(m)" : Return "09"
            Case Is = "Watt. Per Sqr. Meter(W/M2)" : Return "0A"
            Case Is = "Salinity(PSU)" : Return "0B"
            Case Is = "Second(S)" : Return "0C"
            Case Is = "Minute(M)" : Return "0D"
            Case Is = "Hour(H)" : Return "0E"
            Case Is = "Voltage(V)" : Return "0F"

            Case Else : Return "00"

        End Select


    End Function

    Private Sub txtName_TextChanged(sender As Object, e As EventArgs) Handles txtName.TextChanged

    End Sub
    ''' <summary>
    ''' Only the remainder modulo 32 is used, so the counter part of a code made by PTN_NAME_to_ID
    ''' is ignored; remainders 0 and 19 to 31 give "Unknown".
    ''' </summary>
    Function PTN_ID_to_Name(ID As Integer) As String
        Select Case ID Mod 32

            Case Is = 1 : Return "Precipitation"
            Case Is = 2 : Return "Temperature"
            Case Is = 3 : Return "Humidity"
            Case Is = 4 : Return "Wind direction"
            Case Is = 5 : Return "Wind speed"
            Case Is = 6 : Return "Air Pressure"
            Case Is = 7 : Return "Radiation"
            Case Is = 8 : Return "Evaporation"
            Case Is = 9 : Return "Soil Temp"
            Case Is = 10 : Return "Soil Moisture"
            Case Is = 11 : Return "Snow Level"
            Case Is = 12 : Return "Water Level"
            Case Is = 13 : Return "Surface Temp"
            Case Is = 14 : Return "Battery Voltage"
            Case Is = 15 : Return "Latitude"
            Case Is = 16 : Return "Longitude"
            Case Is = 17 : Return "Altitude"
            Case Is = 18 : Return "Radiation RSG"

            Case Else : Return "Unknown"

        End Select
    End Function

    Private Sub btncancel_Click(sender As Object, e As EventArgs) Handles btncancel.Click
        ' Only sets the shared IsCanceled flag; this handler stops nothing by itself.
        IsCanceled = True
    End Sub
End Class
