' Moves data between the logger and files, and manages the form state around those moves. A tab
' click pauses or resumes Timer1. The manual log read opens the bus port, reads each unread log,
' and hands the lines to createCSVfile; createCSVfileAuto appends lines to one file per day. The
' config export builds a semicolon-separated text from the form fields and channel grid. The
' import parses that text back by field position, so both sides must keep the same field order.
' Option Compare Text makes every "=" and Like string comparison here case-insensitive;
' String.Contains stays case-sensitive.
Option Compare Text

Imports System.Globalization
Imports System.IO


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shows the settings form modally, so this form waits until it is closed.
    ''' </summary>
    Private Sub SettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SettingsToolStripMenuItem.Click
        frmSettings.ShowDialog()
    End Sub

    ''' <summary>
    ''' Timer1 is paused on the config tab and the read-only tab and runs on every other tab. status
    ''' is cleared except on the read-only tab. Any exception, for example when no tab is selected,
    ''' is ignored.
    ''' </summary>
    Private Sub TabControl1_Click(sender As Object, e As EventArgs) Handles TabControl1.Click
        Try
            Dim m As String = TabControl1.SelectedTab.Text
            If m = "Logger Config" Then
                Timer1.Enabled = False
                status = ""
            ElseIf m = "Only Read log" Then
                Timer1.Enabled = False
                Exit Sub
            Else
                status = ""
                Timer1.Enabled = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Refused when ProtocolID is "9". When automatic saving is on, the user must confirm, and the
    ''' SaveLogsAuto key is then set to False so automatic reading stops. The read and clear buttons
    ''' and Timer1 stay off until the read ends, whether it succeeds or fails.
    ''' </summary>
    Private Sub btnreadlog_Click(sender As Object, e As EventArgs) Handles btnreadlog.Click
        tblSensors_Main_Ref = New DataTable
        If (GetRegKey(regAdd, "ProtocolID") = "9") Then
            MsgBox("this feature is not active for Raspberry,please use 'Only read log' tab.")
        Else
            If (GetRegKey(regAdd, "SaveLogsAuto") = True) Then
                Dim answer As MsgBoxResult = MsgBox("If you want to read logs manually it can destroy the automatic reading logs.Do you want to continue?", MsgBoxStyle.YesNo)
                If answer = MsgBoxResult.No Then Exit Sub
                SetRegKey(regAdd, "SaveLogsAuto", False)
            End If
            ' This is a shared static setting, so it turns off the cross-thread control check for
            ' every form in the process.
            Control.CheckForIllegalCrossThreadCalls = False
            Dim lineread() As String
            btnreadlog.Enabled = False
            btnclearlogs.Enabled = False
            txtReadlogStatus.Text = ""
            Timer1.Enabled = False
            ' A failed open is ignored, for example when the port is already open, and reading
            ' carries on.
            Try
                BUS_Interface.SPort.Open()
            Catch ex As Exception

            End Try
            Try
                BUS_Interface.Scan_BUS()
            Catch ex As Exception
            End Try
            Dim count As Integer
            Try
                ' The shown figure is count divided by 3 and rounded, but the loop below tries
                ' count reads. For example, count 7 shows "There is 2 Unread Log(s)" and makes 7
                ' read attempts.
                count = BUS_Interface.GetUnreadLogCount(1)

                txtReadlogStatus.AppendText("There is " & Math.Round(count / 3) & " Unread Log(s)." & vbNewLine)
                txtReadlogStatus.AppendText("Reading log(s):0" & vbNewLine)

                txtReadlogStatus.ScrollToCaret()
                txtReadlogStatus.Refresh()

                ' The header is Date and Time, then each sensor name of every logger in bus order,
                ' ending with a comma. For example, sensors T1 and H1 give "Date,Time,T1,H1,".
                sensorsHeader = ""
                sensorsHeader = "Date" & "," & "Time" & ","

            Catch ex As Exception

            End Try
            Try
                Dim j As Integer
                Dim readloopcount As Integer
                With BUS_Interface
                    For i As Integer = 0 To .dataloggers.Count - 1
                        For j = 0 To .dataloggers.Item(i).Sensors.Count - 1
                            sensorsHeader = sensorsHeader & .dataloggers.Item(i).Sensors.Item(j).Sensor_Name & ","
                        Next
                    Next
                End With
                ' Index 0 holds the header. The array grows by one each pass, so read i lands at
                ' index i+1. A skipped read leaves that slot Nothing, and createCSVfile drops it.
                ReDim Preserve lineread(0)
                lineread(0) = sensorsHeader

                readloopcount = 0
                Dim readlogs As Integer = 0
                ' DoEvents lets the form handle a cancel click between reads. IsCanceled is reset
                ' so the next run does not stop at once, and the lines read before cancelling are
                ' still saved.
                For i As Integer = 0 To count - 1
                    Application.DoEvents()
                    If IsCanceled = True Then
                        IsCanceled = False
                        Exit For
                    End If
                    ReDim Preserve lineread(i + 1)
                    ' Only element 0 of the result is used, as the CSV line.
                    Dim readresult() As String = BUS_Interface.Read_a_log
                    ' A read that gives no result is skipped; the logs read so far are saved.
                    If readresult IsNot Nothing AndAlso (readresult(0) <> "" And readresult(0) <> Nothing) Then
                        Application.DoEvents()
                        lineread(i + 1) = readresult(0)
                        readlogs += 1
                        readloopcount = readlogs

                        ' The status text is rewritten rather than appended, so the box keeps two
                        ' lines with a running count.
                        Me.txtReadlogStatus.Text = "There is " & Math.Round(count / 3) & " Unread Log(s)." & vbNewLine & "Reading log(s):" & readloopcount & vbNewLine
                        Me.txtReadlogStatus.ScrollToCaret()
                        Me.txtReadlogStatus.Refresh()
                    End If
                Next

                txtReadlogStatus.AppendText(readloopcount & " AVG Log(s) has been read." & vbNewLine)
                txtReadlogStatus.ScrollToCaret()
                txtReadlogStatus.Refresh()
                ' A file is written whenever count is above zero, even if every read was skipped;
                ' such a file holds only the header.
                If count > 0 Then createCSVfile(lineread)

            Catch ex As Exception
                ' Any failure, including one from createCSVfile, is reported here. The buttons and
                ' Timer1 are restored below in either case.
                txtReadlogStatus.AppendText("Reading logs error: " & ex.Message & vbNewLine)
            End Try
            btnreadlog.Enabled = True
            btnclearlogs.Enabled = True
            Timer1.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' The file goes in the chosen folder, or in the application folder when the picker is
    ''' cancelled and SelectedPath is empty. The name ends in a 14-digit timestamp down to the
    ''' second, so each save makes a new file.
    ''' </summary>
    Private Sub createCSVfile(ByVal log() As String)
        FolderBrowserDialog1.ShowDialog()
        Dim iPath As String
        iPath = FolderBrowserDialog1.SelectedPath
        Dim ffilepath As String = iPath
        If ffilepath = "" Or ffilepath = Nothing Then
            ffilepath = My.Application.Info.DirectoryPath & "\LordabexLogger" & Now.ToString("yyyyMMddHHmmss") & ".csv"
        Else
            ffilepath = iPath & "\LordabexLogger" & Now.ToString("yyyyMMddHHmmss") & ".csv"

        End If
        ' The writer is opened outside the Try with append False, which overwrites. An open
        ' failure therefore reaches the caller's catch and shows as a reading error.
        Dim mylog As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(ffilepath, False)
        Try
            Dim count As Integer
            For count = 0 To log.Count - 1
                ' In VB a string compared to Nothing also matches "", so both empty and Nothing
                ' entries are skipped. Each line ends with CRLF.
                If log(count) <> Nothing Then mylog.Write(log(count).ToString & vbNewLine)
            Next
            mylog.Close()
            mylog.Dispose()

            ' The dialog is pointed at the saved file. Because FileName was just set to that path,
            ' the Notepad branch below is the one normally taken.
            OpenFileDialog1.Filter = "CSV Documents (*.CSV)|*.CSV|All Files (*.*)|*.*"
            OpenFileDialog1.FilterIndex = 0
            Try
                OpenFileDialog1.InitialDirectory = ffilepath
                OpenFileDialog1.FileName = ffilepath
            Catch ex As Exception

            End Try

            txtReadlogStatus.AppendText("Saved in " & ffilepath)
            txtReadlogStatus.ScrollToCaret()
            txtReadlogStatus.Refresh()

            Try
                If (OpenFileDialog1.FileName <> "") Then
                    ' The saved CSV opens in Notepad. If the start fails, the method ends quietly.
                    System.Diagnostics.Process.Start("notepad.exe", ffilepath)
                Else
                    MsgBox("Please select CSV file")
                    Exit Sub
                End If

            Catch ex As Exception
                Exit Sub
            End Try


        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Used for automatic saving. The folder comes from the SaveLogsAutopath key, or the
    ''' application folder when that key is empty. The name carries only the LogDatetime day
    ''' (yyyyMMdd), so all logs of one day collect in one file. No header is written, and no dialog
    ''' or Notepad is shown.
    ''' </summary>
    Private Sub createCSVfileAuto(ByVal log() As String)
        Dim ffilepath As String = GetRegKey(regAdd, "SaveLogsAutopath")
        If ffilepath = "" Or ffilepath = Nothing Then
            ffilepath = My.Application.Info.DirectoryPath
        End If
        ffilepath = ffilepath & "\LordabexLogger" & LogDatetime.ToString("yyyyMMdd") & ".csv"
        ' Opened in append mode, so each call adds to the day's file. An open failure reaches the
        ' caller, because the writer is created outside the Try.
        Dim mylog As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(ffilepath, True)
        Try
            Dim count As Integer
            For count = 0 To log.Count - 1
                If log(count) <> Nothing Then mylog.Write(log(count).ToString & vbNewLine)
            Next
            mylog.Close()
            mylog.Dispose()

            OpenFileDialog1.Filter = "CSV Documents (*.CSV)|*.CSV|All Files (*.*)|*.*"
            OpenFileDialog1.FilterIndex = 0
            Try
                OpenFileDialog1.InitialDirectory = ffilepath
                OpenFileDialog1.FileName = ffilepath
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The four config buttons are disabled first and re-enabled on every exit path: both
    ''' validation exits and the normal end.
    ''' </summary>
    Private Sub btnSaveconfig_Click(sender As Object, e As EventArgs) Handles btnSaveconfig.Click
        btnRead.Enabled = False
        btnWrite.Enabled = False
        btnImportConfig.Enabled = False
        btnSaveconfig.Enabled = False
        If (txtName.Text = "" Or txtserial.Text = "" Or txttotalchannel.Text = "") Then
            MsgBox("Please fill all Fields.")
            btnRead.Enabled = True
            btnWrite.Enabled = True
            btnImportConfig.Enabled = True
            btnSaveconfig.Enabled = True
            Exit Sub
        End If
        ' The grid's row count less one must equal the typed channel count. For example, 4
        ' channels need 5 grid rows, counting the blank entry row at the end.
        If (IsNumeric(txttotalchannel.Text) AndAlso Me.DGWDiscription.Rows.Count - 1 = CInt(txttotalchannel.Text)) Then
        Else
            MsgBox("Total channels counts is not match to defined channels.")
            btnRead.Enabled = True
            btnWrite.Enabled = True
            btnImportConfig.Enabled = True
            btnSaveconfig.Enabled = True
            Exit Sub
        End If
        Dim strlog As String = ""
        ' A marker header line comes first, then nine KEY=value lines, each ending in ";" and
        ' CRLF. The import finds the marker and reads these keys by position 1 to 9, not by key
        ' name, so their order must not change.
        strlog += "PTNDL222 CFGFILE " & softwareversion & ";" & vbNewLine
        strlog += "ADDRESS=" & txtadress.Text & ";" & vbNewLine
        strlog += "VENDOR=" & txtvendor.Text & ";" & vbNewLine
        strlog += "MODEL=" & txtModel.Text & ";" & vbNewLine
        strlog += "VERSION=" & txtLoggerversion.Text & ";" & vbNewLine
        strlog += "LOGGERNAME=" & txtName.Text & ";" & vbNewLine
        strlog += "SERIALNUMBER=" & txtserial.Text & ";" & vbNewLine
        strlog += "CHANNELNUMBER=" & txttotalchannel.Text & ";" & vbNewLine
        strlog += "SCAN=" & txtscan.Text & ";" & vbNewLine
        strlog += "INTERVAL=" & cboInterval.SelectedItem & ";" & vbNewLine
        Try
            ' The occurrence index is the number of rows up to and including this one that have
            ' the same sensor name, minus one. For example, rows Temp, Hum, Temp give indices 0, 0
            ' and 1.
            For index As Integer = 0 To CInt(txttotalchannel.Text) - 1
                Dim id As String = HexAddress(DGWDiscription.Rows(index).Cells(0).Value)
                Dim count As Integer = 0
                For j As Integer = 0 To index
                    If DGWDiscription.Rows(j).Cells(1).Value = DGWDiscription.Rows(index).Cells(1).Value Then
                        count += 1
                    End If
                Next
                ' The import takes characters 1-2 as the hex address, 3-4 as the sensor ID, 5-6 as
                ' the unit ID and 7 as the resolution. It then splits on spaces for the low and
                ' high alarms, so these pieces must keep those widths and separators.
                Dim templine As String = id + PTN_NAME_to_ID(DGWDiscription.Rows(index).Cells(1).Value, count - 1).ToString + PTN_Unit_to_ID(DGWDiscription.Rows(index).Cells(2).Value) + DGWDiscription.Rows(index).Cells(3).Value + " " + DGWDiscription.Rows(index).Cells(4).Value + " " + DGWDiscription.Rows(index).Cells(5).Value
                strlog = strlog & templine & ";" & vbNewLine
            Next
        Catch ex As Exception
        End Try
        ' The success text is set before WriteConfig, so a write failure replaces it with the
        ' failure message.
        txtStatus.Text = "Export to config file successfully " & vbNewLine
        WriteConfig(strlog)
        txtStatus.SelectionColor = txtStatus.ForeColor
        txtStatus.ScrollToCaret()
        txtStatus.Refresh()
        btnRead.Enabled = True
        btnWrite.Enabled = True
        btnImportConfig.Enabled = True
        btnSaveconfig.Enabled = True
    End Sub

    ''' <summary>
    ''' The text is written only when the save dialog returns OK. It overwrites any existing file,
    ''' and an error is reported in txtStatus rather than thrown.
    ''' </summary>
    Public Sub WriteConfig(ByVal log As String)
        SaveFileDialog1.Filter = "cfg document|*.cfg"
        SaveFileDialog1.Title = "Save a config File"
        Dim ffilepath As String = ""
        If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ffilepath = SaveFileDialog1.FileName
            If (ffilepath IsNot Nothing) Then
                Try
                    Try
                        Using objWriter As New System.IO.StreamWriter(ffilepath, False)
                            objWriter.Write(log)
                        End Using
                    Catch ex As Exception
                        txtStatus.Text = "Export to config file failed: " & ex.Message & vbNewLine
                    End Try
                Finally

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' The steps run in order: pick a file, open the port, read and check the text, fill the key
    ''' fields by position, then rebuild the channel grid. Lines containing "!" are dropped before
    ''' parsing.
    ''' </summary>
    Private Sub btnImportConfig_Click(sender As Object, e As EventArgs) Handles btnImportConfig.Click
        txtStatus.Text = ""
        btnRead.Enabled = False
        btnWrite.Enabled = False
        btnImportConfig.Enabled = False
        btnSaveconfig.Enabled = False
        Dim ffilepath As String = ""
        OpenFileDialog1.Filter = "cfg Documents (*.cfg)|*.cfg|All Files (*.*)|*.*"
        OpenFileDialog1.FilterIndex = 0
        ' The dialog result is not read. Only an empty FileName below is treated as no selection.
        OpenFileDialog1.ShowDialog()
        Dim objFileStream As FileStream
        Dim objStreamReader As StreamReader
        Dim singlesensor() As String
        ' The field where the channel lines start: 10 after the nine key fields, 5 in the older
        ' layout.
        Dim firstChannel As Integer = 10
        Try
            If (OpenFileDialog1.FileName <> "") Then
                ffilepath = OpenFileDialog1.FileName
            Else
                MsgBox("Please select config file.")
                btnRead.Enabled = True
                btnWrite.Enabled = True
                btnImportConfig.Enabled = True
                btnSaveconfig.Enabled = True
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox("Please select config file.")
            Exit Sub
        End Try

        Try
            ' The port is opened only for protocols other than 6, 71, 72 and 73.
            If GetRegKey(regAdd, "ProtocolID") <> "6" And GetRegKey(regAdd, "ProtocolID") <> "71" And GetRegKey(regAdd, "ProtocolID") <> "72" And GetRegKey(regAdd, "ProtocolID") <> "73" Then
                BUS_Interface.SPort.Open()
            End If

            txtStatus.ForeColor = Color.Black
            txtStatus.AppendText("Port has been opened in   " & GetRegKey(regAdd, "COMPort") & vbNewLine)


        Catch ex As Exception
            ' With Option Compare Text, Like ignores case. An already-open port lets the import
            ' continue without the "opened" line; any other error ends it.
            If ex.Message Like "*port is already open*" Then
            Else
                txtStatus.SelectionColor = Color.Red
                txtStatus.AppendText("Port can not open in  " & GetRegKey(regAdd, "COMPort") & vbNewLine)
                txtStatus.SelectionColor = txtStatus.ForeColor
                btnRead.Enabled = True
                btnWrite.Enabled = True
                btnImportConfig.Enabled = True
                btnSaveconfig.Enabled = True
                Exit Sub
            End If
        End Try
        ffilepath = OpenFileDialog1.FileName
        If ffilepath.Length < 4 Then
            Exit Sub
        Else
            Try
                txtStatus.AppendText("Reading file " & ffilepath & " start" & vbNewLine)

                ' FileShare.Read lets other readers open the file at the same time.
                objFileStream = New FileStream(ffilepath, FileMode.Open, FileAccess.Read, FileShare.Read)
                objStreamReader = New StreamReader(objFileStream)

            Catch ex As Exception
                txtStatus.AppendText("Config file can not be opened: " & ex.Message & vbNewLine)
                btnRead.Enabled = True
                btnWrite.Enabled = True
                btnImportConfig.Enabled = True
                btnSaveconfig.Enabled = True
                Exit Sub
            End Try
        End If
        Dim myresponse As String = ""
        Dim myresponseline As String = ""
        Try
            myresponse = objStreamReader.ReadToEnd
            objStreamReader.Close()
            ' String.Contains is case-sensitive, so the marker must match exactly.
            If myresponse.Contains("PTNDL222 CFGFILE") Then

            Else
                MsgBox("File is not in Config format.")
                btnRead.Enabled = True
                btnWrite.Enabled = True
                btnSaveconfig.Enabled = True
                btnImportConfig.Enabled = True
                Exit Sub
            End If
            Dim myresponsearray() As String
            ' Lines are split on CRLF, and any line with "!" is dropped whole. A file with LF-only
            ' endings arrives as a single element; removing vbLf still leaves its ";"-separated
            ' fields intact.
            myresponsearray = Split(myresponse, vbNewLine)
            For i As Integer = 0 To myresponsearray.Count - 1
                If myresponsearray(i).Contains("!") Then
                    Continue For
                End If
                myresponseline = myresponseline & myresponsearray(i).Replace(vbLf, "")
            Next
            ' Field 0 is the header. Each key field is "KEY=value", and only the text between the
            ' first and second "=" is taken as the value.
            singlesensor = Split(myresponseline, ";")
            ' The older layout puts Version in field 0, then name, serial, channel count and
            ' interval in fields 1 to 4, with channels from field 5. An information message is
            ' shown before the fields are filled.
            If singlesensor(0).Contains("Version") Then
                firstChannel = 5
                MsgBox("ورژن فایل کانفیگ قدیمی می باشد ممکن است بعضی باکس ها پر نشوند", MsgBoxStyle.Information)
                Dim tmparray() As String
                tmparray = Split(singlesensor(0), "=")
                txtLoggerversion.Text = tmparray(1)

                Dim array1() As String
                array1 = Split(singlesensor(1), "=")
                Dim array2() As String
                array2 = Split(singlesensor(2), "=")
                txtName.Text = array1(1)
                txtserial.Text = array2(1)
                txtStatus.AppendText("Read Logger Name and Serial from config file." & vbNewLine)

                Dim array3() As String
                array3 = Split(singlesensor(3), "=")
                txttotalchannel.Text = array3(1)
                txtStatus.AppendText("Read total channel number from config file." & vbNewLine)

                Dim array5() As String
                array5 = Split(singlesensor(4), "=")
                cboInterval.SelectedItem = array5(1).ToString

                txtStatus.AppendText("Read interval from config file" & vbNewLine)
            Else

                ' The current layout follows the export order: address, vendor, model, version,
                ' name, serial, channel count, scan and interval in fields 1 to 9.
                Dim array1() As String
                array1 = Split(singlesensor(1), "=")
                txtadress.Text = array1(1)

                Dim array2() As String
                array2 = Split(singlesensor(2), "=")
                txtvendor.Text = array2(1)

                Dim array3() As String
                array3 = Split(singlesensor(3), "=")
                txtModel.Text = array3(1)

                Dim array4() As String
                array4 = Split(singlesensor(4), "=")
                txtLoggerversion.Text = array4(1)

                Dim array5() As String
                array5 = Split(singlesensor(5), "=")
                Dim array6() As String
                array6 = Split(singlesensor(6), "=")
                txtName.Text = array5(1)
                txtserial.Text = array6(1)
                txtStatus.AppendText("Read Logger Name and Serial from config file." & vbNewLine)

                Dim array7() As String
                array7 = Split(singlesensor(7), "=")
                txttotalchannel.Text = array7(1)

                Dim array8() As String
                array8 = Split(singlesensor(8), "=")
                txtscan.Text = array8(1)
                txtStatus.AppendText("Read total channel number from config file." & vbNewLine)

                Dim array9() As String
                array9 = Split(singlesensor(9), "=")
                cboInterval.SelectedItem = array9(1).ToString

                txtStatus.AppendText("Read interval from config file" & vbNewLine)
            End If

        Catch ex As Exception

        End Try
        Try
            ' The grid must be empty here, because the loop below finds each new row by the index
            ' i-firstChannel.
            DGWDiscription.Rows.Clear()
        Catch ex As Exception

        End Try
        Try
            Dim channelnbr As String
            ' Channel lines start at firstChannel. The final field is the empty text after the
            ' last ";". Example: header, 9 keys and 3 channels give fields 0 to 13, and rows come
            ' from fields 10 to 12.
            For i As Integer = firstChannel To singlesensor.Count - 2
                DGWDiscription.Rows.Add()
                channelnbr = singlesensor(i)
                channelnbr = Replace(channelnbr, vbLf, "")
                channelnbr = Replace(channelnbr, vbCr, "")
                ' Two hex characters are parsed with Val and shown as decimal with at least two
                ' digits. For example, "0A" gives "10" and "05" gives "05".
                Dim id As String = Val("&h" + Mid(channelnbr, 1, 2)).ToString("00")
                Dim sensorname As String = Mid(channelnbr, 3, 2)
                Dim unit As String = Mid(channelnbr, 5, 2)
                Dim resolution As String = Mid(channelnbr, 7, 1)
                Dim spltarr() As String
                ' Element 0 holds the IDs and resolution; elements 1 and 2 are the low and high
                ' alarms. A line with fewer than two spaces throws here, and the loop ends with
                ' the rows already filled.
                spltarr = Split(channelnbr, " ")
                Dim alarm_low As String = spltarr(1)
                Dim alarm_top As String = spltarr(2)
                ' Row i-firstChannel is the row just added, because the grid was cleared before
                ' this loop.
                DGWDiscription.Rows.Item(i - firstChannel).Cells(1).Value = PTN_ID_to_Name(Val("&h" + sensorname))
                DGWDiscription.Rows.Item(i - firstChannel).Cells(2).Value = PTN_ID_to_Unit(Val("&h" + unit))
                DGWDiscription.Rows.Item(i - firstChannel).Cells(3).Value = resolution
                DGWDiscription.Rows.Item(i - firstChannel).Cells(4).Value = alarm_low
                DGWDiscription.Rows.Item(i - firstChannel).Cells(5).Value = alarm_top
                DGWDiscription.Rows.Item(i - firstChannel).Cells(0).Value = id
                txtStatus.AppendText("Read Channel Number" & id & ": " & channelnbr & vbNewLine)
                txtStatus.ScrollToCaret()
                txtStatus.Refresh()
            Next
        Catch ex As Exception

        End Try
        ' This message is shown even when parsing stopped early, because the catches above let the
        ' method continue.
        txtStatus.SelectionColor = Color.Green
        txtStatus.AppendText("Read from config file successfully " & vbNewLine)
        txtStatus.SelectionColor = txtStatus.ForeColor
        txtStatus.ScrollToCaret()
        txtStatus.Refresh()
        btnRead.Enabled = True
        btnWrite.Enabled = True
        btnImportConfig.Enabled = True
        btnSaveconfig.Enabled = True
    End Sub

End Class
