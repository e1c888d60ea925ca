' Handles the end of a bus polling cycle: each polled sensor value is written into a DataTable of
' the station's sensors, the table row each sensor landed in is recorded, and the table is saved
' to the database. The same file holds a manual log read by date, a few UI handlers and the file
' loggers. Polling_Terminated walks each logger module and its sensors in order and calls
' Fill_Sensor_in_Table per sensor. It fills the form-level Correspondence array in that same flat
' order, and then updates and inserts into tblFRCs only if that loop raised no exception.
' WriteLogs and WriteOnline take turns through the shared busy_logfile flag, and Option Compare
' Text makes this file's = and <> string comparisons case-insensitive.
Option Compare Text

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'for ref class to driver module to inform ending of polling

    Public Sub Polling_Terminated(loggerModules As List(Of clsLoggerInterfacemain.LOGGER)) Handles BUS_Interface.Polling_Terminated

        'i=index of modules   j=index of modules sensors
        Dim i, j, Sensor_Scan_Err As Long
        ' For protocols other than 71, 72 and 73, one timestamp taken at the start of processing
        ' is written to every sensor row, so all rows of a poll share the same time.
        Dim LastUpdatedDateTime As Date
        ' Row index returned by Fill_Sensor_in_Table. It is later reused to hold the count
        ' returned by the tblFRCs insert.
        Dim sensor_index As Long

        Dim isError As Boolean = False
        ' Flat position in Correspondence across all modules. With two modules of 3 and 2 sensors,
        ' the second module's first sensor goes to slot 3.
        Dim indexC As Long = 0

        ' Set to 330 when the fill loop throws. Any nonzero value blocks both the second sensors
        ' update and the tblFRCs insert.
        Dim error_occured As Long = 0


        ' Correspondence holds one entry for each polled sensor.
        ReDim Correspondence(0 To loggerModules.Sum(Function(m) m.Sensors.Count) - 1)

        ' Turns off the interface's automatic sampling before the polled values are processed.
        BUS_Interface.AutoSampeling(False)


        Try
            ' A fresh table per poll, so rows and values from the previous poll are not carried
            ' over.
            tblSensors_Main_Ref = New DataTable
        Catch ex As Exception
            WriteLogs("Polling_Terminated has been triggered err111=" & ex.Message & txtwmocode.Text)
        End Try

        Try
            ' Reloads the sensor rows of the station given by the trimmed WMO code. If this fails,
            ' the table stays empty, and each Fill_Sensor_in_Table call then returns -2.
            DatabaseLayer.GetSensors_Of_Station(tblSensors_Main_Ref, Trim(txtwmocode.Text), False)
        Catch ex As Exception
            WriteLogs("Polling_Terminated has been triggered err=" & ex.Message & txtwmocode.Text)
        End Try

        Try


            WriteLogs("Polling_Terminated has been triggered")
            Sensor_Scan_Err = 0
            LastUpdatedDateTime = Now()

            WriteLogs("==================Real Channels================================")
            Dim total_real_sesnors As Integer = 0

            Try


                ' Modules and sensors are visited in list order, which must match the order
                ' Correspondence was sized from above.
                For i = 0 To loggerModules.Count - 1


                    total_real_sesnors += loggerModules(i).Sensors.Count

                    For j = 0 To loggerModules(i).Sensors.Count - 1

                        'fill in sensors to adatatable
                        If BUS_Interface.ProtocolID = 71 Or BUS_Interface.ProtocolID = 72 Or BUS_Interface.ProtocolID = 73 Then
                            ' Protocols 71 to 73 pass the value rounded to 4 places and the
                            ' sensor's own LastUpdate time. Fill_Sensor_in_Table rounds again to 2
                            ' places except for latitude and longitude, so 12.34567 becomes
                            ' 12.3457 here and 12.35 in the row.
                            sensor_index = Fill_Sensor_in_Table(tblSensors_Main_Ref, loggerModules(i).Sensors(j).Sensor_Name, Math.Round(loggerModules(i).Sensors(j).Sensor_Value, 4), loggerModules(i).Sensors(j).Sensor_LastUpdate)
                        Else
                            sensor_index = Fill_Sensor_in_Table(tblSensors_Main_Ref, loggerModules(i).Sensors(j).Sensor_Name, loggerModules(i).Sensors(j).Sensor_Value, LastUpdatedDateTime)
                        End If

                        ' Negative results mean no usable row: -1 for no match or an exception
                        ' inside the fill, -2 for an empty table. Both are recorded as &HFF in
                        ' Correspondence.
                        If sensor_index >= 0 Then
                            ' CByte throws OverflowException for row indexes above 255. That lands
                            ' in the catch that sets error 330, which skips both the second update
                            ' and the tblFRCs insert.
                            Correspondence(indexC) = CByte(sensor_index)
                            WriteLogs("[" & loggerModules(i).Sensors(j).Sensor_Name & "]: " & Math.Round(loggerModules(i).Sensors(j).Sensor_Value, 4) & ":OK")
                        Else
                            Correspondence(indexC) = &HFF
                            WriteLogs("[" & loggerModules(i).Sensors(j).Sensor_Name & "]: " & Math.Round(loggerModules(i).Sensors(j).Sensor_Value, 4) & ":Has Error:" & sensor_index)
                        End If

                        indexC += 1
                    Next
                Next
                'update sensors table
                Try
                    ' First save of the table, done while still inside the loop's Try. If it
                    ' throws, the failure is only logged here and does not set error_occured.
                    DatabaseLayer.Update_Value_Of_Sensors(tblSensors_Main_Ref)
                    WriteLogs("Values has been updated for only real channel.")
                Catch ex As Exception
                    WriteLogs("Error in Values updating for only real channel: " & ex.Message)
                End Try

            Catch ex As Exception
                error_occured = 330
                WriteLogs("Polling_Terminated after i,j loop: " + ex.Message)
            End Try
            'insert sensors to FRCs_DT table
            If BUS_Interface.ProtocolID = 71 Or BUS_Interface.ProtocolID = 72 Or BUS_Interface.ProtocolID = 73 Then
                ' The tblFRCs timestamp comes from the first sensor of the first datalogger. If
                ' either list is empty, the indexing throws, the outer catch logs a general error,
                ' and the insert is skipped.
                LastUpdatedDateTime = BUS_Interface.dataloggers(0).Sensors(0).Sensor_LastUpdate
            Else
                LastUpdatedDateTime = Now()
            End If

            Try
                WriteLogs("Total Real Sensor:" & total_real_sesnors)
                ' Saves the table a second time, but only if the fill loop finished without an
                ' exception and at least one sensor was polled.
                If error_occured = 0 Then
                    If total_real_sesnors > 0 Then
                        DatabaseLayer.Update_Value_Of_Sensors(tblSensors_Main_Ref)
                        WriteLogs("Values has been updated for real and virtual channel.")

                    Else
                        WriteLogs("There is no sensor to update.")

                    End If
                Else
                    WriteLogs("An Error occured in updating values error_occured:" & error_occured)
                End If

            Catch ex As Exception
                WriteLogs("An Error occured in updating values: " + ex.Message)
            End Try

            If error_occured = 0 Then
                Try
                    ' Inserts the table's values with the chosen timestamp under the trimmed WMO
                    ' code. If the call throws, sensor_index still holds the last row index from
                    ' the loop, and that is what gets logged.
                    sensor_index = DatabaseLayer.Insert_Value_of_Sensors_to_tblFRCs(tblSensors_Main_Ref, LastUpdatedDateTime, Trim(txtwmocode.Text))
                    WriteLogs("Values has been inserted into tblFRcs:" + sensor_index.ToString)
                Catch ex As Exception
                    WriteLogs("An Error occured in inserting values into tblFRCs:" + sensor_index.ToString + vbCrLf + ex.Message)

                End Try
            Else
                WriteLogs("An Error occured in inserting values into tblFRCs error_occured:" & error_occured)
            End If

            WriteLogs("===============================================================")

        Catch ex As Exception
            WriteLogs("General Error: " + ex.Message)
        Finally
        End Try


    End Sub

    ''' <summary>
    ''' Writes one polled value into every non-virtual, non-manual, non-PresentWeather row whose
    ''' ChannelName equals ChannelName ignoring case. The search does not stop at the first hit, so
    ''' with duplicate names every such row is updated and the index of the last one is returned. It
    ''' returns -1 when nothing matches or on an exception, and -2 when the table has no rows.
    ''' </summary>
    Function Fill_Sensor_in_Table(tblSensors As DataTable, ChannelName As String, ChannelValue As Single, LastUpdatedDateTime As Date) As Long
        ' This function updates the value of the matching row of the sensors table
        Static isWindSpd_Dir_Zero As Boolean
        Dim response_str As String = ""
        Dim msg_str As String = ""
        Dim i As Long
        Dim isMatched As Boolean = False
        Dim indexOfmatch As Integer = -1

        Try
            If tblSensors.Rows.Count <= 0 Then
                WriteLogs("There is no row(s) in tblSensors_Main_Ref!")
                Return -2
            End If

            For i = 0 To tblSensors.Rows.Count - 1
                With tblSensors.Rows(i)
                    If (.Item("SensorTypeName").ToString.ToUpper <> "VIRTUAL" And .Item("SensorTypeName").ToString.ToUpper <> "MANUAL INPUT" And .Item("SensorTypeName").ToString.ToUpper <> "PresentWeather") And (.Item("ChannelName").ToString.ToUpper = ChannelName.ToUpper) Then
                        isMatched = True
                        indexOfmatch = i
                        ' Treated as wind speed when the name contains WIND plus SP or VEL.
                        ' Contains compares ordinally, so the ToUpper calls are what make this
                        ' case-insensitive.
                        If .Item("ChannelName").ToString.ToUpper.Contains("WIND") And (.Item("ChannelName").ToString.ToUpper.Contains("SP") Or .Item("ChannelName").ToString.ToUpper.Contains("VEL")) And ChannelValue <= 0 Then
                            isWindSpd_Dir_Zero = True
                            WriteLogs("Wind Speed is zero.")
                        End If

                        ' With calm wind, direction is written as 0 whatever the reading, and the
                        ' flag is cleared so only one direction row is affected. With speed 0 and
                        ' direction 0 the row gets 0, while direction 0 with speed 3.2 gets 360.
                        If isWindSpd_Dir_Zero And .Item("ChannelName").ToString.ToUpper.Contains("WIND") And .Item("ChannelName").ToString.ToUpper.Contains("DIR") Then
                            .Item("SensorValue") = 0
                            isWindSpd_Dir_Zero = False
                            WriteLogs("Wind direction should be zero too.")
                        ElseIf .Item("ChannelName").ToString.ToUpper.Contains("WIND") And .Item("ChannelName").ToString.ToUpper.Contains("DIR") Then
                            ' A new reading of 0 is written as 360. Any other reading is written
                            ' rounded to 2 places.
                            If ChannelValue = 0 Then
                                .Item("SensorValue") = 360
                            Else
                                .Item("SensorValue") = Math.Round(ChannelValue, 2)
                            End If

                        ElseIf (.Item("ChannelName").ToString.ToUpper.Contains("LATITUDE") Or .Item("ChannelName").ToString.ToUpper.Contains("LONGITUDE")) Then
                            .Item("SensorValue") = Math.Round(ChannelValue, 4)
                        Else
                            .Item("SensorValue") = Math.Round(ChannelValue, 2)
                        End If
                        ' The timestamp is set on every matched row, including the wind rows
                        ' overridden above.
                        .Item("LastValueUpdatedDateTime") = LastUpdatedDateTime
                    End If

                End With
            Next

            If isMatched = False Then
                WriteLogs("There is no matched item with " + ChannelName)
            End If

            Return indexOfmatch

        Catch ex As Exception
            WriteLogs("Fill_Sensor_in_Table: " + ex.Message)
            Return -1

        End Try

    End Function
    Private Sub btnCancelread_Click(sender As Object, e As EventArgs) Handles btnCancelread.Click
        ' Only sets the form-level IsCanceled flag. Nothing else happens in this handler.
        IsCanceled = True
    End Sub
    ''' <summary>
    ''' Handling DataError keeps the DataGridView from showing its default error dialog for bad cell
    ''' values in these columns.
    ''' </summary>
    Private Sub DGWDiscription_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles DGWDiscription.DataError

        Try

            If (DGWDiscription.Columns(e.ColumnIndex).Name = "clmSensorName") Then


            ElseIf (DGWDiscription.Columns(e.ColumnIndex).Name = "clmSensorUnit") Then


            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Same handling as DGWDiscription_DataError, applied to the DL400 grid shown for protocol 9.
    ''' </summary>
    Private Sub DataGridViewDL400_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles DataGridViewDL400.DataError

        Try

            If (DataGridViewDL400.Columns(e.ColumnIndex).Name = "clmSensorName") Then


            ElseIf (DataGridViewDL400.Columns(e.ColumnIndex).Name = "clmSensorUnit") Then


            End If
        Catch ex As Exception

        End Try

    End Sub
    Private Sub DGRD_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DGRD.CellContentClick

    End Sub

    Private Sub btnNow_Click(sender As Object, e As EventArgs) Handles btnNow.Click
        ' Writes the current time in the format that btnReadEDT_Click later converts back with
        ' CDate.
        txtdt.Text = Now().ToString("yyyy/MM/dd HH:mm:ss")
    End Sub

    ''' <summary>
    ''' Requests the stored logs from a given date and time, for ProtocolID 9 only. It checks the
    ''' inputs, may turn off automatic log saving, scans the bus, builds a comma-separated header of
    ''' sensor names, calls Read_Log_DT, and starts tmrFinishreadLog if isfinish has become True.
    ''' </summary>
    Private Sub btnReadEDT_Click(sender As Object, e As EventArgs) Handles btnReadEDT.Click
        Dim keysArray() As String

        If GetRegKey(regAdd, "ProtocolID") <> "9" Then
            MsgBox("this feature is active for Raspberry,please use 'Read logs' button.")
            Return

        End If
        If txtdt.Text = "" Then
            MsgBox("Please enter Date time.")
            Return
        End If

        ' isfinish and status are cleared before the input checks. isfinish has to be set True
        ' again during the read or the 5-second wait for the finish timer to start.
        isfinish = False
        status = ""
        If txtwmocode.Text = "" Then
            MsgBox("Please enter WMOCode.")
            Return
        End If
        Try
            Dim uu As Date = CDate(txtdt.Text)

        Catch ex As Exception
            ' Only a conversion error whose message contains this text stops the read here. Any
            ' other exception falls through, and the later CDate fails inside the silent catch.
            If ex.Message.Contains("to type 'Date' is not valid") Then
                MsgBox("Date time format is not valid")
                Return
            End If

        End Try
        tblSensors_Main_Ref = New DataTable

        If (GetRegKey(regAdd, "SaveLogsAuto") = True) Then

            Dim res As MsgBoxResult = MsgBox("If you want to read logs manually it can destroy the automatic reading logs.Do you want to continue?", MsgBoxStyle.YesNo)
            If res = MsgBoxResult.No Then
                Return

            End If

            ' Turns automatic log saving off in the registry once the user agrees, so manual and
            ' automatic reads do not run together.
            SetRegKey(regAdd, "SaveLogsAuto", False)
        End If


        ' Turns off the cross-thread check, so controls can be touched from threads other than the
        ' UI thread.
        CheckForIllegalCrossThreadCalls = False
        btnreadlog.Enabled = False
        btnclearlogs.Enabled = False
        txtReadlogStatus.Text = ""
        ' Timer1 is stopped for the manual read and is not re-enabled in this method.
        Timer1.Enabled = False


        Try
            BUS_Interface.SPort.Open()
        Catch ex As Exception

        End Try
        Try
            BUS_Interface.Scan_BUS()
        Catch ex As Exception
        End Try

        delay(1000)


        Try

            ' tblSensors_Main_Ref was just replaced with an empty table, so this sizes
            ' Correspondence from 0 to -1, which gives an empty array.
            ReDim Correspondence(0 To tblSensors_Main_Ref.Rows.Count - 1)

        Catch ex As Exception

        End Try
        sensorsHeader = ""

        Try
            With BUS_Interface
                For i As Integer = 0 To .dataloggers.Count - 1
                    For j As Integer = 0 To .dataloggers(i).Sensors.Count - 1
                        ' Each sensor name is followed by a comma, so the header ends with a
                        ' trailing comma.
                        sensorsHeader += .dataloggers(i).Sensors(j).Sensor_Name & ","
                    Next

                Next
            End With
            ReDim Preserve keysArray(0)
            keysArray(0) = sensorsHeader
            Try

                Dim error_occured As Integer = 0
                Dim result As Integer = 0
                txtstatusREad.AppendText("Reading Log(s) ..." + vbCrLf)

                txtstatusREad.ScrollToCaret()
                txtstatusREad.Refresh()
                Dim dtVar As Date = CDate(txtdt.Text)
                ' The date is sent as a twelve-digit string of two-digit year, month, day, hour,
                ' minute and second.
                Dim results() As String = BUS_Interface.Read_Log_DT(dtVar.ToString("yyMMddHHmmss"))
                delay(5000)


                If isfinish = True Then
                    ' Only starts the finish timer. The buttons below are re-enabled whether or
                    ' not the read finished.
                    tmrFinishreadLog.Enabled = True
                End If


            Catch ex As Exception

            End Try

        Catch ex As Exception

        End Try

        btnreadlog.Enabled = True
        btnclearlogs.Enabled = True

    End Sub

    Private Sub CheckBoxsynchdatetime_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxsynchdatetime.CheckedChanged
        ' When syncing to the PC clock is chosen, the picker is locked and set to the current
        ' time.
        If CheckBoxsynchdatetime.Checked = True Then
            DateTimePickerSynch.Enabled = False
            DateTimePickerSynch.Value = Now()
        Else
            DateTimePickerSynch.Enabled = True
        End If
    End Sub

    Private Sub TabControl1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TabControl1.SelectedIndexChanged
        ' ProtocolID 9 uses the DL400 grid, and any other protocol uses the description grid. Only
        ' one of the two is visible at a time.
        If GetRegKey(regAdd, "ProtocolID") = "9" Then
            DGWDiscription.Visible = False
            DataGridViewDL400.Visible = True

        Else

            DataGridViewDL400.Visible = False
            DGWDiscription.Visible = True

        End If
    End Sub

    Private Sub frmMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' Closes the serial port first, then End ends the whole process, not just this form.
            BUS_Interface.SPort.Close()
        Catch ex As Exception

        End Try

        Try
            End


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Appends a timestamped line to a daily file in a folder named yyyyMMdd under the application
    ''' directory. If that fails, the exception message goes to an error file in the same folder.
    ''' The Finally clears busy_logfile in both cases.
    ''' </summary>
    Sub WriteLogs(log As String)
        Dim objWriter As IO.StreamWriter
        Dim dirname As String = ""

        ' Waits while WriteLogs or WriteOnline holds the shared busy_logfile flag, with DoEvents
        ' keeping the UI responsive during the wait.
        While busy_logfile
            Application.DoEvents()
        End While
        busy_logfile = True
        dirname = Format(Now, "yyyyMMdd")

        Try
            If Not IO.Directory.Exists(My.Application.Info.DirectoryPath & "/" & dirname) Then

                IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "/" & dirname)
            End If

            objWriter = New IO.StreamWriter(My.Application.Info.DirectoryPath & "/" & dirname & "\JalbetecLoggerConfigurator" & Format(Now, "yyyy_MM_dd") & ".txt", True)
            objWriter.WriteLine(Format(Now, "yyyy/MM/dd HH:mm:ss") & ":" & log)
            objWriter.Close()
        Catch ex As Exception
            Try
                objWriter = New IO.StreamWriter(My.Application.Info.DirectoryPath & "/" & dirname & "\JalbetecLoggerConfiguratorLog_Error_" & Format(Now, "yyyy_MM_dd") & ".txt", True)
                objWriter.WriteLine(Format(Now, "yyyy/MM/dd HH:mm:ss") & ":" & "JalbetecLoggerConfigurator: " & ex.Message, "Error_Log")
                objWriter.Close()
            Catch exx As Exception

            End Try


        Finally
            busy_logfile = False
        End Try


    End Sub


    ''' <summary>
    ''' Runs only when the registry value SaveOnlineInFie is True. It appends the raw line, with no
    ''' timestamp, to a daily Online file under the folder named in the SaveLogspathOnline registry
    ''' value. It uses the same busy_logfile handshake as WriteLogs, so the two writers never write
    ''' at the same time.
    ''' </summary>
    Sub WriteOnline(log As String)
        Try


            If GetRegKey(regAdd, "SaveOnlineInFie") = True Then
                Dim objWriter As IO.StreamWriter
                Dim dirname As String = ""

                While busy_logfile
                    Application.DoEvents()
                End While
                busy_logfile = True
                dirname = Format(Now, "yyyyMMdd")

                Try
                    If Not IO.Directory.Exists(CStr(GetRegKey(regAdd, "SaveLogspathOnline") & "/" & dirname)) Then

                        IO.Directory.CreateDirectory(CStr(GetRegKey(regAdd, "SaveLogspathOnline") & "/" & dirname))
                    End If

                    objWriter = New IO.StreamWriter(CStr(GetRegKey(regAdd, "SaveLogspathOnline") & "/" & dirname & "\Online" & Format(Now, "yyyy_MM_dd") & ".txt"), True)
                    objWriter.WriteLine(log)
                    objWriter.Close()
                Catch ex As Exception
                    Try
                        objWriter = New IO.StreamWriter(CStr(GetRegKey(regAdd, "SaveLogspathOnline") & "/" & dirname & "\online_Error_" & Format(Now, "yyyy_MM_dd") & ".txt"), True)
                        objWriter.WriteLine("JalbetecLoggerConfigurator: " & ex.Message, "Error_Log")
                        objWriter.Close()
                    Catch exx As Exception

                    End Try

                Finally
                    busy_logfile = False
                End Try


            End If

        Catch ex As Exception

        End Try


    End Sub
    Private Sub txtName_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtName.KeyPress
        ' Accepts characters from a to z, digits 0 to 9 and backspace, ChrW(8). Any other key has
        ' its character overwritten, so it is not taken as typed.
        If ((e.KeyChar <= "z" And e.KeyChar >= "a") Or e.KeyChar = ChrW(8) Or (e.KeyChar <= "9" And e.KeyChar >= "0")) Then

        Else
            e.KeyChar = ""
        End If
    End Sub

    Private Sub frmMain_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        End
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Standard designer cleanup: the component list is disposed only on an explicit
            ' dispose, and the base class always runs in the Finally.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
