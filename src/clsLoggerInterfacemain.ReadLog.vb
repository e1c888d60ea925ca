' Reads the newest records from the data source that m_ProtocolID selects, and returns them as
' fixed-width text lines, or as a one-element array holding "" when nothing new was read. Every
' branch stops SamplingTimer, waits with DoEvents until the shared Bus_Busy flag clears, and then
' claims it. On the way out it releases the flag and restarts the timer only when m_auto_sample is
' set. Most serial branches reset res_buffer, Buff_Ready and Waiting_timeout, start
' tmrWaitingTimeout, write a command to SPort and spin until either flag turns True. File and
' registry branches keep a last-readout pointer so that the next call resumes after the last
' record handled.
Option Compare Text
Imports Microsoft.Win32
Imports WelreLix.clsLoggerInterfacemain
Partial Public Class clsLoggerInterfacemain
    ''' <summary>
    ''' Each return path gives back an array with at least one element, and an element 0 of ""
    ''' stands for no new data. Most lines share one layout: a date padded to 25 columns, a time
    ''' padded to 25 columns, then one 25-column field per value.
    ''' </summary>
    Public Function Read_a_log() As String()
        ' cc0 serves as the logger index in protocols 1, 111 and 11 and as a plain loop counter in
        ' other branches. Branches that read it before assigning it see 0.
        Dim cc0 As Long
        Dim result_str() As String
        Dim Total_logs As Long
        Dim data_section As Boolean
        Dim r As RegistryKey = Registry.LocalMachine
        Dim m As RegistryKey
        Dim main_logs() As String
        Dim S_array() As String
        Dim chunks() As String
        Dim l0, l2, l3 As Long
        Dim str1 As String = ""
        Dim str2 As String = ""
        Dim str3 As String = ""
        ' Holds the record count parsed from an "N" reply in the serial branches, or from field 6
        ' of the first reply in protocol 3. Protocol 11 is the only branch that uses it
        ' afterwards, to choose how the other loggers are read.
        Dim Last_NoOfLogs As Long = 0
        ' Used only by protocols 1 and 111, where it is the index of the next element of
        ' result_str to fill.
        Dim log_counter As Long = 0
        Dim GDP_GPS_logs As New List(Of String)
        ' A protocol ID with no matching Case skips the Select entirely and reaches the shared
        ' empty result at the end of the function.
        Select Case m_ProtocolID
            ' Protocol 45 sends nothing on the bus and formats the values already held in
            ' dataloggers(0).Sensors. The bus is still claimed so that those values are not polled
            ' while they are being read.
            Case 45
                ' Stopping SamplingTimer first keeps its tick from starting another exchange while
                ' this one waits. DoEvents lets queued events run meanwhile, and that is how
                ' Bus_Busy can clear while this loop spins on the same thread.
                SamplingTimer.Enabled = False
                Do While Bus_Busy = True
                    Application.DoEvents()
                Loop
                Bus_Busy = True
                Try
                    ' At most one record per five-minute mark is built. The minute must be a
                    ' multiple of 5, and more than 60 seconds must have passed since
                    ' WXT520_Last_Datetime. For example, a call at 10:05:20 after one at 10:00:10
                    ' has a gap of 310 s and produces a record, while a second call at 10:05:40
                    ' has a gap of 20 s and returns "". Because VB's And does not short-circuit,
                    ' both tests are evaluated each time.
                    If Val(Now.ToString("mm")) Mod 5 = 0 And DateDiff(DateInterval.Second, WXT520_Last_Datetime, Now) > 60 Then
                        ' The timestamp is stored before any value is formatted, so a failure
                        ' while formatting still uses up this five-minute slot.
                        WXT520_Last_Datetime = Now
                        Dim result_collector As String
                        ' "yyyy/MM/dd" is 10 characters, and 15 spaces bring it to 25. "HH:mm:ss"
                        ' is 8 characters, and 17 spaces bring it to 25. Every column in the line
                        ' is therefore 25 wide.
                        result_collector = Now.ToString("yyyy/MM/dd") + Space(15) + Now.ToString("HH:mm:ss") + Space(17)
                        Dim l1 As Long
                        For l1 = 0 To dataloggers(0).Sensors.Count - 1
                            ' Each value is padded to 25 columns, so "12.5" is followed by 21
                            ' spaces. A value longer than 25 characters gives Space a negative
                            ' count, which throws, and the Catch then returns "" for the whole
                            ' call.
                            result_collector = result_collector + CStr(dataloggers(0).Sensors(l1).Sensor_Value) + Space(25 - dataloggers(0).Sensors(l1).Sensor_Value.ToString.Length)
                        Next
                        ' result_str is still Nothing here, and ReDim Preserve on Nothing simply
                        ' creates a one-element array.
                        ReDim Preserve result_str(0)
                        result_str(0) = result_collector
                        Return result_str
                    Else
                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    End If
                Catch ex As Exception
                    ReDim Preserve result_str(0)
                    result_str(0) = ""
                    Return result_str
                Finally
                    Bus_Busy = False
                    If m_auto_sample Then SamplingTimer.Enabled = True
                End Try
            Case 71
                SamplingTimer.Enabled = False
                Do While Bus_Busy = True
                    Application.DoEvents()
                Loop
                Bus_Busy = True
                str1 = ""
                Try

                    Dim log_collection As New List(Of String)
                    Dim base_folder As String
                    ' The folder is the configured BUOY-DATAFOLDER value plus the current
                    ' four-digit year, a backslash, the name MonthNameByNo returns for the current
                    ' month, and a final backslash. The configured value is joined directly, so it
                    ' must already end with a separator.
                    base_folder = CA.GetConfigItem("Software\Lordabex\AWS\Config", "BUOY-DATAFOLDER") & Now.ToString("yyyy") & "\" & MonthNameByNo(Val(Now.ToString("MM"))) & "\"
                    Dim T_SEA_logs As Long = 0
                    Dim T_AV_logs As Long = 0
                    Dim GPS_logs As Long = 0
                    Try
                        ' Three channels are read in turn into one shared log_collection, and each
                        ' read starts from its own stored pointer and returns how many lines it
                        ' added. After a successful read, the last entry of the collection is that
                        ' channel's newest line, and its date and time become the channel's new
                        ' pointer.
                        T_SEA_logs = ReadLastLogFrom(base_folder, "T_SEA", CA.GetConfigItem("Software\Lordabex\AWS\Config", "HIS-LASTREADOUT"), log_collection)
                        If T_SEA_logs > 0 Then
                            ' The first 25 columns hold the date and the next 25 hold the time, so
                            ' a line such as "yyyy/MM/dd" plus 15 spaces plus "HH:mm:ss" plus 17
                            ' spaces becomes the pointer "yyyy/MM/dd HH:mm:ss". A line shorter
                            ' than 50 characters makes Substring throw, and the empty Catch then
                            ' skips the save while keeping the count.
                            str1 = Trim((log_collection(log_collection.Count - 1)).Substring(0, 25)) + " " + Trim((log_collection(log_collection.Count - 1)).Substring(25, 25))
                            CA.SetConfigItem("Software\Lordabex\AWS\Config", "HIS-LASTREADOUT", str1)
                        End If
                    Catch ex As Exception

                    End Try

                    Try
                        T_AV_logs = ReadLastLogFrom(base_folder, "T_AV", CA.GetConfigItem("Software\Lordabex\AWS\Config", "HIW-LASTREADOUT"), log_collection)
                        If T_AV_logs > 0 Then
                            str1 = Trim((log_collection(log_collection.Count - 1)).Substring(0, 25)) + " " + Trim((log_collection(log_collection.Count - 1)).Substring(25, 25))
                            CA.SetConfigItem("Software\Lordabex\AWS\Config", "HIW-LASTREADOUT", str1)
                        End If
                    Catch ex As Exception

                    End Try

                    Try
                        GPS_logs = ReadLastLogFrom(base_folder, "LATITUDE", CA.GetConfigItem("Software\Lordabex\AWS\Config", "GPS-LASTREADOUT"), log_collection)
                        If GPS_logs > 0 Then
                            str1 = Trim((log_collection(log_collection.Count - 1)).Substring(0, 25)) + " " + Trim((log_collection(log_collection.Count - 1)).Substring(25, 25))
                            CA.SetConfigItem("Software\Lordabex\AWS\Config", "GPS-LASTREADOUT", str1)
                        End If
                    Catch ex As Exception

                    End Try
                    ' The three counts are summed, and the first Total_logs entries of the
                    ' collection are copied in order. If the collection holds fewer entries than
                    ' that sum, the inner Catch leaves the extra slots as Nothing.
                    Total_logs = T_SEA_logs + T_AV_logs + GPS_logs
                    If Total_logs > 0 Then
                        ReDim Preserve result_str(Total_logs - 1)
                        Dim l1 As Long
                        For l1 = 0 To Total_logs - 1
                            Try
                                result_str(l1) = log_collection(l1)
                                ' Each returned line is also passed to WriteLogs, one call per
                                ' record.
                                WriteLogs(log_collection(l1))
                            Catch ex As Exception

                            End Try
                        Next
                        Return result_str
                    Else
                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    End If
                Catch ex As Exception
                    ReDim Preserve result_str(0)
                    result_str(0) = ""
                    Return result_str
                Finally
                    Bus_Busy = False
                    If m_auto_sample Then SamplingTimer.Enabled = True
                End Try

            Case 72 'AADERAA sensor
                SamplingTimer.Enabled = False
                Do While Bus_Busy = True
                    Application.DoEvents()
                Loop
                Bus_Busy = True
                str1 = ""
                Try

                    Dim log_collection As New List(Of String)
                    Dim base_folder As String
                    ' Unlike protocol 71, the folder is the configured path on its own, with no
                    ' year or month added, and no pointer is read or saved here.
                    ' AANDERAA_ReadLastLogFrom decides which files to use and fills
                    ' log_collection.
                    base_folder = CA.GetConfigItem("Software\Lordabex\AWS\Config", "BUOY-DATAFOLDER")
                    Total_logs = 0
                    Try
                        ' A failure inside the reader is swallowed, so Total_logs stays 0 and the
                        ' call returns "".
                        Total_logs = AANDERAA_ReadLastLogFrom(base_folder, log_collection)
                    Catch ex As Exception

                    End Try
                    If Total_logs > 0 Then
                        ReDim Preserve result_str(Total_logs - 1)
                        Dim l1 As Long
                        For l1 = 0 To Total_logs - 1
                            Try
                                ' These lines are returned without being passed to WriteLogs.
                                result_str(l1) = log_collection(l1)
                            Catch ex As Exception

                            End Try
                        Next
                        Return result_str
                    Else
                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    End If
                Catch ex As Exception
                    ReDim Preserve result_str(0)
                    result_str(0) = ""
                    Return result_str
                Finally
                    Bus_Busy = False
                    If m_auto_sample Then SamplingTimer.Enabled = True
                End Try

            Case 73   'Oceanor CT sensor
                SamplingTimer.Enabled = False
                Do While Bus_Busy = True
                    Application.DoEvents()
                Loop
                Bus_Busy = True
                str1 = ""
                Try

                    Dim log_collection As New List(Of String)
                    Dim base_folder As String
                    base_folder = CA.GetConfigItem("Software\Lordabex\AWS\Config", "BUOY-DATAFOLDER")
                    Total_logs = 0
                    Try
                        ' Same flow as protocol 72, with OCEANOR_ReadLastLogFrom filling the
                        ' collection from the configured folder.
                        Total_logs = OCEANOR_ReadLastLogFrom(base_folder, log_collection)
                    Catch ex As Exception

                    End Try
                    If Total_logs > 0 Then
                        ReDim Preserve result_str(Total_logs - 1)
                        Dim l1 As Long
                        For l1 = 0 To Total_logs - 1
                            Try
                                result_str(l1) = log_collection(l1)
                            Catch ex As Exception

                            End Try
                        Next
                        Return result_str
                    Else
                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    End If
                Catch ex As Exception
                    ReDim Preserve result_str(0)
                    result_str(0) = ""
                    Return result_str
                Finally
                    Bus_Busy = False
                    If m_auto_sample Then SamplingTimer.Enabled = True
                End Try


            Case 6    'Gantner
                SamplingTimer.Enabled = False
                Do While Bus_Busy = True
                    Application.DoEvents()
                Loop
                Bus_Busy = True
                Dim l1 As Long
                Try
                    ' Check_Gdp_Folder_For_LOGS fills GDP_GPS_logs with comma-separated lines
                    ' found under the configured GDP_OBSV_PATH and returns how many it added. Each
                    ' of those lines becomes one output element.
                    Total_logs = Check_Gdp_Folder_For_LOGS(CA.GetConfigItem("Software\Lordabex\AWS\Config", "GDP_OBSV_PATH"), GDP_GPS_logs)
                    If Total_logs > 0 Then
                        ReDim Preserve result_str(Total_logs - 1)
                        For l1 = 0 To Total_logs - 1
                            Dim rec() As String
                            Try
                                rec = Split(GDP_GPS_logs(l1), ",", , CompareMethod.Binary)
                                ' Field 0 is a compact 14-digit stamp in the form yyyyMMddHHmmss.
                                ' Characters 0-3 give the year, 4-5 the month, 6-7 the day, 8-9
                                ' the hour, 10-11 the minute and 12-13 the second.
                                str1 = rec(0).Substring(0, 4) + "/" + rec(0).Substring(4, 2) + "/" + rec(0).Substring(6, 2)
                                str1 = str1 + Space(15)
                                str1 = str1 + rec(0).Substring(8, 2) + ":" + rec(0).Substring(10, 2) + ":" + rec(0).Substring(12, 2)
                                str1 = str1 + Space(17)
                                str2 = ""
                                For l2 = 1 To rec.Count - 1
                                    ' Numeric fields are trimmed and padded to 25 columns. Any
                                    ' other field becomes "99999" plus 20 spaces, which keeps the
                                    ' column at 25 characters so later columns stay aligned.
                                    If IsNumeric(rec(l2)) Then
                                        str2 = str2 + Trim(rec(l2)).ToString + Space(25 - Trim(rec(l2)).ToString.Length)
                                    Else
                                        str2 = str2 + "99999" + Space(20)
                                    End If

                                Next
                            Catch ex As Exception

                            End Try
                            ' This assignment sits outside the per-record Try, so a record that
                            ' fails part way still gets an element holding whatever str1 and str2
                            ' contained at that point.
                            result_str(l1) = str1 + str2
                            WriteLogs(result_str(l1))
                        Next
                        Return result_str
                    Else
                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    End If
                Catch ex As Exception
                    ReDim Preserve result_str(0)
                    result_str(0) = ""
                    Return result_str
                Finally
                    Bus_Busy = False
                    If m_auto_sample Then SamplingTimer.Enabled = True
                End Try
            Case 8    'Nesa AG
                SamplingTimer.Enabled = False
                Do While Bus_Busy = True
                    Application.DoEvents()
                Loop
                Bus_Busy = True
                Try
                    ' With no loggers configured the branch returns at once. Finally still runs
                    ' after this Return and clears Bus_Busy again.
                    If Logger_Count <= 0 Then
                        Bus_Busy = False
                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    End If
                    ' Waits one second before the first command is written to SPort.
                    delay_ms(1000)
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    ' The "N" request asks for a count. Its reply only decides whether the header
                    ' line below is written.
                    SPort.Write("$01N" + Chr(13))
                    Do While Buff_Ready = False And Waiting_timeout = False
                        Application.DoEvents()
                    Loop
                    tmrWaitingTimeout.Enabled = False
                    If Buff_Ready Then
                        Try
                            Last_NoOfLogs = Val(res_buffer)
                            Dim log_header As String
                            ' "Date" plus 21 spaces and "Time" plus 21 spaces each fill 25
                            ' columns, followed by each sensor name padded to 25. A sensor whose
                            ' name cannot be read is skipped, and the later names shift left.
                            log_header = "Date" + Space(21) + "Time" + Space(21)
                            Dim l1 As Integer
                            For l1 = 0 To dataloggers(0).Logger_ChannelNo - 1
                                Try
                                    log_header = log_header + dataloggers(0).Sensors(l1).Sensor_Name + Space(25 - dataloggers(0).Sensors(l1).Sensor_Name.Length)
                                Catch ex As Exception

                                End Try
                            Next
                            WriteLogs(log_header)
                        Catch ex As Exception

                        End Try
                    Else

                    End If


                    delay_ms(500)
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False
                    tmrWaitingTimeout.Interval = 3000
                    ' Setting Enabled to False and then True restarts the timer's countdown, so
                    ' the "E" reply gets a fresh 3000 ms.
                    tmrWaitingTimeout.Enabled = False
                    tmrWaitingTimeout.Enabled = True
                    ' cc0 has not been assigned in this branch, so it is still 0 and the address
                    ' is HexAddress(1), the same logger that answered the "N" request.
                    SPort.Write("$" + HexAddress(cc0 + 1) + "E" + Chr(13))
                    Do While Buff_Ready = False And Waiting_timeout = False
                        Application.DoEvents()
                    Loop
                    tmrWaitingTimeout.Enabled = False
                    If Buff_Ready Then
                        Try
                            ' VB array bounds are inclusive, so Logger_ChannelNo + 1 slots are
                            ' created. Only indexes 0 to Logger_ChannelNo − 1 are filled and used.
                            Dim channel_values(dataloggers(0).Logger_ChannelNo) As String
                            Dim channel_counter As Integer
                            channel_counter = 0

                            Dim E_DATA() As String
                            E_DATA = Split(res_buffer, ",", , CompareMethod.Text)
                            ' The reply is split on commas. Fields 7, 6 and 5 are joined in that
                            ' order to form the date, and fields 2, 3 and 4 form the time. A reply
                            ' with fewer than eight fields throws here, and the outer Catch leaves
                            ' result_str as Nothing.
                            str1 = E_DATA(7) + "/" + E_DATA(6) + "/" + E_DATA(5) + Space(15) + E_DATA(2) + ":" + E_DATA(3) + ":" + E_DATA(4) + Space(17)

                            Dim cc1 As Integer
                            For cc1 = 0 To dataloggers(0).Logger_ChannelNo - 1

                                ' A channel keeps "-999999" when no group in the reply carries
                                ' both its ID and its expected type.
                                channel_values(channel_counter) = "-999999"

                                ' From index 8 onward the reply is read as groups of three fields:
                                ' an ID, a type and a value. l2 steps through 8, 11, 14 and so on,
                                ' up to E_DATA.Count − 4.
                                For l2 = 8 To E_DATA.Count - 4 Step 3
                                    Dim ref_to_ID_code As Integer
                                    ' The channel ID is the numeric value of the last four
                                    ' characters of Sensor_Name. A name shorter than four
                                    ' characters makes Substring throw, and the record is lost
                                    ' through the outer Catch.
                                    ref_to_ID_code = Val(dataloggers(0).Sensors(cc1).Sensor_Name.Substring(dataloggers(0).Sensors(cc1).Sensor_Name.Length - 4))
                                    ' With Option Strict off, comparing a reply field to the
                                    ' integer ID converts the field to a number, so a field such
                                    ' as "0012" matches ID 12. The type field must also equal the
                                    ' value that Nesa_Ag_Type returns for that ID.
                                    If E_DATA(l2) = ref_to_ID_code And Nesa_Ag_Type(ref_to_ID_code) = E_DATA(l2 + 1) Then
                                        channel_values(channel_counter) = E_DATA(l2 + 2)
                                        Exit For
                                    End If

                                Next
                                channel_counter = channel_counter + 1
                            Next

                            ' The count read earlier is not used to size the result. Setting it to
                            ' 0 sends the single formatted record to element 0.
                            Last_NoOfLogs = 0

                            ReDim Preserve result_str(Last_NoOfLogs)
                            Try
                                str2 = ""

                                Try
                                    For cc0 = 0 To dataloggers(0).Logger_ChannelNo - 1
                                        str2 = str2 + channel_values(cc0) + Space(25 - channel_values(cc0).Length)
                                    Next
                                Catch ex As Exception

                                End Try
                                result_str(Last_NoOfLogs) = str1 + str2
                            Catch ex As Exception

                            End Try
                        Catch ex As Exception

                        End Try
                    Else

                    End If

                    ' Reached when no record was formatted, either because no reply came or
                    ' because parsing failed. The Nothing check turns that into the usual single
                    ' "".
                    If result_str Is Nothing OrElse result_str.Count = 0 Then
                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    Else
                        Return result_str
                    End If
                Catch ex As Exception
                    ReDim Preserve result_str(0)
                    result_str(0) = ""
                    Return result_str
                Finally
                    Bus_Busy = False
                    If m_auto_sample Then SamplingTimer.Enabled = True
                End Try
            ' Each configured logger is handled in turn, with one second between them. Loggers of
            ' other vendors get an "N" request followed by an "E" request, and each good reply
            ' adds its own element. A logger whose vendor matches is polled channel by channel
            ' instead, but only after an earlier logger has produced a record.
            Case 1, 111
                SamplingTimer.Enabled = False
                Do While Bus_Busy = True
                    Application.DoEvents()
                Loop
                Bus_Busy = True
                Try
                    If Logger_Count <= 0 Then
                        Bus_Busy = False

                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    End If
                    For cc0 = 0 To Logger_Count - 1
                        delay_ms(1000)
                        ' Option Compare Text at the top of the file makes this comparison
                        ' case-insensitive. String.Contains, used on the replies elsewhere in this
                        ' method, is not affected by that option and stays case-sensitive.
                        If dataloggers(cc0).Logger_Vendor <> "Gantner" Then
                            res_buffer = ""
                            Waiting_timeout = False
                            Buff_Ready = False
                            tmrWaitingTimeout.Interval = 3000
                            tmrWaitingTimeout.Enabled = True
                            SPort.Write("$" + HexAddress(cc0 + 1) + "N" + Chr(13))
                            Do While Buff_Ready = False And Waiting_timeout = False
                                Application.DoEvents()
                            Loop
                            tmrWaitingTimeout.Enabled = False
                            If Buff_Ready Then

                                Try
                                    ' The "=" and the carriage return are removed before Val,
                                    ' which reads leading digits only. For example, "=12" followed
                                    ' by a CR becomes 12.
                                    res_buffer = res_buffer.Replace("=", "")
                                    res_buffer = res_buffer.Replace(vbCr, "")
                                    Last_NoOfLogs = Val(res_buffer)

                                Catch ex As Exception

                                End Try
                            Else

                            End If

                            res_buffer = ""
                            Waiting_timeout = False
                            Buff_Ready = False
                            tmrWaitingTimeout.Interval = 3000
                            tmrWaitingTimeout.Enabled = False
                            tmrWaitingTimeout.Enabled = True
                            SPort.Write("$" + HexAddress(cc0 + 1) + "E" + Chr(13))
                            Do While Buff_Ready = False And Waiting_timeout = False
                                Application.DoEvents()
                            Loop
                            tmrWaitingTimeout.Enabled = False
                            If Buff_Ready Then
                                Try
                                    ' Only a reply containing "=1" is formatted. All three nested
                                    ' checks end at the exit_ label, so any other reply leaves
                                    ' log_counter unchanged and adds no element.
                                    If Not res_buffer.Contains("=1") Then
                                        If Not res_buffer.Contains("=01") Then
                                            GoTo exit_
                                        ElseIf Not res_buffer.Contains("=02") Then
                                            GoTo exit_
                                        ElseIf Not res_buffer.Contains("=03") Then
                                            GoTo exit_
                                        End If
exit_:
                                    Else
                                        ' Mid is 1-based. Characters 3-8 supply the yy, MM and dd
                                        ' parts after a "20" prefix, and characters 9-14 supply
                                        ' hh, mm and ss. Character 15 is skipped, and the values
                                        ' start at character 16.
                                        str1 = "20" + Mid(res_buffer, 3, 2) + "/" + Mid(res_buffer, 5, 2) + "/" + Mid(res_buffer, 7, 2) + Space(15) + Mid(res_buffer, 9, 2) + ":" + Mid(res_buffer, 11, 2) + ":" + Mid(res_buffer, 13, 2) + Space(17)

                                        str3 = Convert_Hex_log_to_Dec(Mid(res_buffer, 16))
                                        ReDim Preserve result_str(log_counter)
                                        str2 = str3

                                        Dim l1 As Long = 0
                                        Try
                                            Dim ch As Long
                                            Try
                                                ' Leading padding is 25 columns for each channel of
                                                ' the previous logger, so logger 1 after a logger
                                                ' with 4 channels starts its values 100 columns
                                                ' later. IIf evaluates both arguments, so for cc0 =
                                                ' 0 the lookup of index −1 throws and the Catch sets
                                                ' 0.
                                                ch = IIf(cc0 > 0, 25 * dataloggers(cc0 - 1).Logger_ChannelNo, 0)

                                            Catch ex As Exception
                                                ch = 0
                                            End Try
                                            Try
                                                ' Trailing padding applies only to the first logger
                                                ' when there is more than one, and it reserves 25
                                                ' columns per channel of the next logger. Because
                                                ' IIf evaluates both arguments, the lookup at cc0 +
                                                ' 1 also runs for the last logger, throws there, and
                                                ' the Catch sets 0.
                                                l1 = IIf(cc0 = 0 And dataloggers.Count > 1, 25 * dataloggers(cc0 + 1).Logger_ChannelNo, 0)

                                            Catch ex As Exception
                                                l1 = 0
                                            End Try
                                            ' Each logger's record is a separate element with the
                                            ' same header. The padding lets lines from different
                                            ' loggers share column positions.
                                            result_str(log_counter) = str1 + Space(ch) + str2 + Space(l1)

                                        Catch ex As Exception

                                        End Try
                                        log_counter = log_counter + 1
                                    End If
                                Catch ex As Exception

                                End Try
                            Else

                            End If
                        Else

                            ' Only runs once some earlier logger in this call produced a record.
                            ' Each channel is then read with an "R" request carrying the channel's
                            ' address.
                            If log_counter > 0 Then
                                str2 = ""
                                For l0 = 0 To dataloggers(cc0).Logger_ChannelNo - 1
                                    res_buffer = ""
                                    Waiting_timeout = False
                                    Buff_Ready = False
                                    tmrWaitingTimeout.Interval = 3000
                                    tmrWaitingTimeout.Enabled = True
                                    SPort.Write("$" + HexAddress(cc0 + 1) + "R" + HexAddress(l0 + 1) + Chr(13))
                                    Do While Buff_Ready = False And Waiting_timeout = False
                                        Application.DoEvents()
                                    Loop
                                    tmrWaitingTimeout.Enabled = False
                                    If Buff_Ready Then
                                        ' Mid(res_buffer, 2) drops the first character of the
                                        ' reply, and Val keeps the leading number. For example, a
                                        ' reply "x12.50" yields "12.5". A channel that times out
                                        ' adds no column, so later channels shift left by 25.
                                        str3 = Val(Trim(Mid(res_buffer, 2)))
                                        str2 = str2 + str3 + Space(25 - str3.Length)
                                    End If

                                Next
                                ReDim Preserve result_str(log_counter)

                                Dim p As Long = IIf(cc0 > 0, 25 * dataloggers(cc0).Logger_ChannelNo, 0)
                                ' This line is stamped with the host's current time, not a time
                                ' taken from the logger. It is indented by 25 columns per channel
                                ' of the previous logger only.
                                result_str(log_counter) = Now.ToString("yyyy/MM/dd") + Space(15) + Now.ToString("HH:mm:ss") + Space(17) + Space(IIf(cc0 > 0, 25 * dataloggers(cc0 - 1).Logger_ChannelNo, 0)) + str2
                                log_counter = log_counter + 1

                            End If

                        End If


                    Next

                    If result_str Is Nothing OrElse result_str.Count = 0 Then
                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    Else
                        Return result_str
                    End If
                Catch ex As Exception
                    ReDim Preserve result_str(0)
                    result_str(0) = ""
                    Return result_str
                Finally
                    Bus_Busy = False
                    If m_auto_sample Then SamplingTimer.Enabled = True
                End Try
            ' Only the first logger is asked for a count and its newest record. The other loggers'
            ' values are then appended to that record, so the call returns a single element.
            Case 11
                SamplingTimer.Enabled = False
                Do While Bus_Busy = True
                    Application.DoEvents()
                Loop
                Bus_Busy = True
                Try
                    If Logger_Count <= 0 Then
                        Bus_Busy = False

                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    End If
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False
                    ' The count request waits 1000 ms, shorter than the 3000 ms used for the
                    ' record request below. With no reply to either request, the call returns ""
                    ' at once.
                    tmrWaitingTimeout.Interval = 1000
                    tmrWaitingTimeout.Enabled = True
                    SPort.Write("$" + HexAddress(1) + "N" + Chr(13))
                    Do While Buff_Ready = False And Waiting_timeout = False
                        Application.DoEvents()
                    Loop
                    tmrWaitingTimeout.Enabled = False
                    If Buff_Ready Then
                        res_buffer = res_buffer.Replace("=", "")
                        res_buffer = res_buffer.Replace(vbCr, "")
                        Last_NoOfLogs = Val(res_buffer)
                    Else
                        Bus_Busy = False
                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    End If
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    SPort.Write("$" + HexAddress(1) + "E" + Chr(13))
                    Do While Buff_Ready = False And Waiting_timeout = False
                        Application.DoEvents()
                    Loop
                    tmrWaitingTimeout.Enabled = False
                    If Buff_Ready Then

                        ' The record reply must contain "=1", "=2" or "=3"; otherwise the call
                        ' returns "" without reading the other loggers.
                        If Not res_buffer.Contains("=1") And Not res_buffer.Contains("=2") And Not res_buffer.Contains("=3") Then
                            Bus_Busy = False
                            ReDim Preserve result_str(0)
                            result_str(0) = ""
                            Return result_str
                        Else
                            ' With SW_VER 6 or above, only an "=1" reply is formatted, and the
                            ' date, time and values are joined with commas instead of fixed-width
                            ' padding. For an "=2" or "=3" reply, str1 and str2 stay empty. Below
                            ' version 6 the usual padded layout is used.
                            If CInt(dataloggers(0).SW_VER) >= 6 Then
                                If res_buffer.Contains("=1") Then

                                    ' The logged text starts with the character code of the
                                    ' reply's first character in brackets, followed by the raw
                                    ' reply.
                                    WriteLogs("$01E:[" + CStr(Asc(res_buffer.Substring(0, 1))) + "]" + res_buffer)
                                    str1 = "20" + Mid(res_buffer, 3, 2) + "/" + Mid(res_buffer, 5, 2) + "/" + Mid(res_buffer, 7, 2) + "," + Mid(res_buffer, 9, 2) + ":" + Mid(res_buffer, 11, 2) + ":" + Mid(res_buffer, 13, 2) + ","
                                    ' LogDatetime gets only the date part, so its time of day is
                                    ' midnight.
                                    LogDatetime = CDate("20" + Mid(res_buffer, 3, 2) + "/" + Mid(res_buffer, 5, 2) + "/" + Mid(res_buffer, 7, 2))
                                    str3 = Convert_Dec_2_25_DEC(Mid(res_buffer, 16))
                                    str2 = str3

                                End If
                            Else
                                str1 = "20" + Mid(res_buffer, 3, 2) + "/" + Mid(res_buffer, 5, 2) + "/" + Mid(res_buffer, 7, 2) + Space(15) + Mid(res_buffer, 9, 2) + ":" + Mid(res_buffer, 11, 2) + ":" + Mid(res_buffer, 13, 2) + Space(17)
                                LogDatetime = CDate("20" + Mid(res_buffer, 3, 2) + "/" + Mid(res_buffer, 5, 2) + "/" + Mid(res_buffer, 7, 2))
                                str3 = Convert_Dec_2_25_DEC(Mid(res_buffer, 16))
                                str2 = str3
                            End If

                        End If
                    Else
                    End If

                    ' The remaining loggers start at index 1. A logger of the vendor compared
                    ' here, when the first logger reported exactly one record, is read channel by
                    ' channel. Any other logger gets an "E" request whose values are appended
                    ' directly.
                    For cc0 = 1 To Logger_Count - 1

                        If dataloggers(cc0).Logger_Vendor = "Gantner" And Last_NoOfLogs = 1 Then

                            For l0 = 0 To dataloggers(cc0).Logger_ChannelNo - 1
                                res_buffer = ""
                                Waiting_timeout = False
                                Buff_Ready = False
                                tmrWaitingTimeout.Interval = 3000
                                tmrWaitingTimeout.Enabled = True
                                SPort.Write("$" + HexAddress(cc0 + 1) + "R" + HexAddress(l0 + 1) + Chr(13))
                                Do While Buff_Ready = False And Waiting_timeout = False
                                    Application.DoEvents()
                                Loop
                                tmrWaitingTimeout.Enabled = False
                                If Buff_Ready Then
                                    str3 = Val(Trim(Mid(res_buffer, 2)))
                                    str2 = str2 + str3 + Space(25 - str3.Length)
                                End If
                            Next
                        Else

                            res_buffer = ""
                            Waiting_timeout = False
                            Buff_Ready = False
                            tmrWaitingTimeout.Interval = 3000
                            tmrWaitingTimeout.Enabled = True
                            SPort.Write("$" + HexAddress(cc0 + 1) + "E" + Chr(13))
                            Do While Buff_Ready = False And Waiting_timeout = False
                                Application.DoEvents()
                            Loop
                            tmrWaitingTimeout.Enabled = False
                            If Buff_Ready Then
                                ' An "E" reply without "=1" from any later logger discards
                                ' everything gathered so far, including the first logger's record,
                                ' and returns "".
                                If Not res_buffer.Contains("=1") Then
                                    Bus_Busy = False
                                    ReDim Preserve result_str(0)
                                    result_str(0) = ""
                                    Return result_str
                                End If
                                str3 = Convert_Dec_2_25_DEC(Mid(res_buffer, 16))
                                str2 = str2 + str3
                            End If

                        End If


                    Next
                    ' The first logger's header plus every appended value form the single returned
                    ' element. A timeout on any later logger only leaves its columns out.
                    ReDim Preserve result_str(0)
                    result_str(0) = str1 + str2
                    Return result_str
                Catch ex As Exception

                    ReDim Preserve result_str(0)
                    result_str(0) = ""
                    Return result_str
                Finally
                    Bus_Busy = False
                    If m_auto_sample Then SamplingTimer.Enabled = True
                End Try
            ' Protocols 2 and 21 send a single STX "ds" request carrying the pointer from
            ' GetNextDateTimePointerForThies, followed by ETX, then parse a multi-line text reply.
            ' The overall wait can last up to 300000 ms.
            Case 2, 21
                Dim log_date As Date
                Dim last_readout As String = ""
                SamplingTimer.Enabled = False
                Do While Bus_Busy = True
                    Application.DoEvents()
                Loop
                Bus_Busy = True
                res_buffer = ""
                Waiting_timeout = False
                Buff_Ready = False
                ' Besides the two usual flags, the wait also ends once idel_counter reaches 20.
                ' The counter is reset here and tmrIdelCounter runs with a 1000 ms interval.
                idel_counter = 0
                tmrIdelCounter.Interval = 1000
                tmrIdelCounter.Enabled = True
                tmrWaitingTimeout.Interval = 300000
                tmrWaitingTimeout.Enabled = True
                Try
                    ' A failed write returns straight away. The bus and timer are restored by hand
                    ' here because this Try has no Finally.
                    SPort.Write(Chr(2) + "ds" + GetNextDateTimePointerForThies() + Chr(3))
                Catch ex As Exception
                    str2 = ""
                    ReDim Preserve result_str(0)
                    result_str(0) = ""
                    Bus_Busy = False
                    If m_auto_sample Then SamplingTimer.Enabled = True
                    Return result_str
                End Try
                Do While Buff_Ready = False And Waiting_timeout = False And idel_counter < 20
                    Application.DoEvents()
                Loop
                tmrWaitingTimeout.Enabled = False
                tmrIdelCounter.Enabled = False
                If Buff_Ready Then
                    Try
                        ' Element 0 starts as "" so that a reply with no usable data line still
                        ' returns one element.
                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        WriteLogs(res_buffer)
                        ' Lines are parsed only between a line containing "Data" and the next line
                        ' containing "END". Inside that section, a line must be non-blank and
                        ' longer than 5 characters.
                        main_logs = Split(res_buffer, vbCrLf, , CompareMethod.Binary)
                        Dim rec_count As Long = 0
                        Dim l1 As Long
                        Dim line_str As String
                        Dim part_str As String
                        For l1 = 0 To main_logs.Count - 1
                            If main_logs(l1).Contains("Data") Then
                                data_section = True
                            ElseIf main_logs(l1).Contains("END") Then
                                data_section = False
                            ElseIf Trim(main_logs(l1)) <> "" And main_logs(l1).Length > 5 And data_section Then
                                line_str = main_logs(l1)
                                ' Runs of spaces are collapsed to single separators by replacing
                                ' 5, then 4, 3 and 2 spaces in turn. For example, 7 spaces become
                                ' 1 + 2 = 3 after the first pass, and then 1 after the pass for
                                ' three spaces.
                                line_str = line_str.Replace("     ", " ")
                                line_str = line_str.Replace("    ", " ")
                                line_str = line_str.Replace("   ", " ")
                                line_str = line_str.Replace("  ", " ")
                                S_array = Split(line_str, " ", , CompareMethod.Binary)
                                Try
                                    ' The second-to-last token is the date, with day at characters
                                    ' 1-2, month at 4-5 and year at 7-8. A 7-character token gets
                                    ' a leading "0" so those positions still line up, and the year
                                    ' is prefixed with "20".
                                    part_str = Trim(S_array(S_array.Count - 2))
                                    If part_str.Length < 8 Then part_str = "0" + part_str
                                    log_date = CDate("20" + Mid(part_str, 7, 2) + "/" + Mid(part_str, 4, 2) + "/" + Mid(part_str, 1, 2))
                                    ' A record dated more than a day past the host clock stops
                                    ' parsing, and any lines after it are ignored.
                                    If log_date > Now.AddDays(1) Then
                                        Exit For
                                    End If
                                    part_str = Trim(S_array(S_array.Count - 1))
                                    If part_str.Length < 5 Then part_str = "0" + part_str
                                    ' A "24:00" time is rewritten as "00:00" of the following day,
                                    ' so the end of day D is reported as the start of day D + 1.
                                    If part_str.Substring(0, 5) = "24:00" Then
                                        part_str = part_str.Replace("24:00", "00:00")
                                        log_date = log_date.AddDays(1)
                                    End If
                                    str2 = Format(log_date, "yyyy/MM/dd") + Space(15)
                                    last_readout = Format(log_date, "yyyy/MM/dd")
                                    ' The time column holds the token as received, padded to 25
                                    ' columns. last_readout records the same date and time for the
                                    ' pointer saved below.
                                    str2 = str2 + part_str + Space(25 - part_str.Length)
                                    last_readout = last_readout + " " + part_str
                                    ' The value tokens are indexes 1 to Count − 3. Token 0 and the
                                    ' trailing date and time tokens are left out.
                                    For l2 = 1 To S_array.Count - 3
                                        Try
                                            part_str = Trim(S_array(l2))
                                            If IsNumeric(part_str) Then
                                                ' Val normalises each number, so "012.50" is written
                                                ' as "12.5". Text, or a failure, becomes "99999"
                                                ' plus 20 spaces.
                                                str2 = str2 + CStr(Val(Trim(part_str))) + Space(25 - Val(Trim(part_str)).ToString.Length)
                                            Else
                                                str2 = str2 + "99999" + Space(20)
                                            End If
                                        Catch ex As Exception
                                            str2 = str2 + "99999" + Space(20)
                                        End Try
                                    Next
                                    ReDim Preserve result_str(rec_count)
                                    result_str(rec_count) = str2
                                    rec_count = rec_count + 1
                                Catch ex As Exception

                                End Try
                            End If
                        Next
                        Try
                            Dim last_date As Date
                            ' The date and time of the last parsed line are saved as LastReadOut
                            ' under HKLM. With no parsed line, last_readout is "", CDate throws,
                            ' and nothing is saved.
                            last_date = CDate(last_readout)
                            m = r.OpenSubKey("Software\Lordabex\AWS\Config", True)
                            ' No pointer is saved when the last record carries the year tested
                            ' here while the host clock shows a different year.
                            If last_date.Year = 2020 And Not Now.Year = 2020 Then
                            Else
                                m.SetValue("LastReadOut", last_readout)
                            End If
                            m.Close()
                        Catch ex As Exception

                        End Try
                        ' Finally also runs after this Return. It releases the bus again, restarts
                        ' sampling and clears res_buffer.
                        Bus_Busy = False
                        Return result_str
                    Catch ex As Exception
                        str2 = ""
                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    Finally
                        Bus_Busy = False
                        If m_auto_sample Then SamplingTimer.Enabled = True
                        res_buffer = ""
                    End Try
                End If
                ' Reached only when no complete reply arrived. After cleanup, control falls
                ' through to the shared "" return at the end of the function.
                res_buffer = ""
                idel_counter = 0
                Bus_Busy = False
                If m_auto_sample Then SamplingTimer.Enabled = True
            Case 3
                Dim vvstep As Integer
                SamplingTimer.Enabled = False
                Do While Bus_Busy = True
                    Application.DoEvents()
                Loop
                Bus_Busy = True
                Try
                    If Logger_Count <= 0 Then
                        Bus_Busy = False
                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    End If
                    Waiting_timeout = False
                    Buff_Ready = False
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    res_buffer = ""
                    ' Both requests are STX, "01", ESC, a command letter and CR. In the reply to
                    ' "H", field 6 of the pipe-separated text is the record count, and a count of
                    ' 0 or less returns "".
                    SPort.Write(Chr(2) + "01" + Chr(27) + "H" + Chr(13))
                    Do While Buff_Ready = False And Waiting_timeout = False
                        Application.DoEvents()
                    Loop
                    tmrWaitingTimeout.Enabled = False
                    If Buff_Ready Then
                        main_logs = Split(res_buffer, "|", , CompareMethod.Binary)
                        Last_NoOfLogs = Val(main_logs(6))
                        If Last_NoOfLogs <= 0 Then
                            Bus_Busy = False
                            ReDim Preserve result_str(0)
                            result_str(0) = ""
                            Return result_str
                        End If
                    Else
                        Bus_Busy = False
                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    End If
                    Waiting_timeout = False
                    Buff_Ready = False
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    res_buffer = ""
                    SPort.Write(Chr(2) + "01" + Chr(27) + "M" + Chr(13))
                    Do While Buff_Ready = False And Waiting_timeout = False
                        Application.DoEvents()
                    Loop
                    tmrWaitingTimeout.Enabled = False
                    If Buff_Ready Then
                        ' The reply's characters 4-5, 6-7 and 8-9 are placed in reverse order
                        ' after "20" to form the date. Characters 12-17 form the time.
                        str1 = "20" + Mid(res_buffer, 8, 2) + "/" + Mid(res_buffer, 6, 2) + "/" + Mid(res_buffer, 4, 2) + Space(15) + Mid(res_buffer, 12, 2) + ":" + Mid(res_buffer, 14, 2) + ":" + Mid(res_buffer, 16, 2) + Space(17)
                        str2 = ""
                        main_logs = Split(res_buffer, "|", , CompareMethod.Binary)
                        ' When HASEXTREMEVALUE is set, every sensor takes three reply fields, and
                        ' only the first of each three is kept.
                        If CA.GetConfigItem("Software\Lordabex\AWS\Config", "HASEXTREMEVALUE") Then
                            vvstep = 3
                        Else
                            vvstep = 1
                        End If
                        ' The sensor count must equal (fields − 2) \ vvstep, or the call returns
                        ' "". For example, 4 sensors with extremes need 14 fields, since (14 − 2)
                        ' \ 3 = 4, and cc0 then takes 3, 6, 9 and 12. Without extremes they need 6
                        ' fields, and cc0 takes 1 to 4.
                        If dataloggers(0).Sensors.Count = (main_logs.Count - 2) \ vvstep Then
                            For cc0 = vvstep To main_logs.Count - 2 Step vvstep
                                str2 = str2 + Trim(main_logs(cc0)) + Space(25 - Trim(main_logs(cc0)).Length)
                            Next
                            ReDim Preserve result_str(0)
                            result_str(0) = str1 + str2
                            Return result_str
                        End If
                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    End If
                    ReDim Preserve result_str(0)
                    result_str(0) = ""
                    Return result_str
                Catch ex As Exception
                    ReDim Preserve result_str(0)
                    result_str(0) = ""
                    Return result_str
                Finally
                    Bus_Busy = False
                    If m_auto_sample Then SamplingTimer.Enabled = True
                End Try
            Case 44
                SamplingTimer.Enabled = False
                Do While Bus_Busy = True
                    Application.DoEvents()
                Loop
                Bus_Busy = True
                Try
                    If Logger_Count <= 0 Then
                        Bus_Busy = False
                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    End If
                    Waiting_timeout = False
                    Buff_Ready = False
                    tmrWaitingTimeout.Interval = 15000
                    tmrWaitingTimeout.Enabled = True
                    res_buffer = ""
                    ' The "HIST" reply may take up to 15000 ms. Lines containing "HIST", "#" or
                    ' ">" are skipped, as are empty ones. The first remaining line is the header,
                    ' and all later lines are joined into values_str.
                    SPort.Write("HIST" + vbCrLf)
                    Do While Buff_Ready = False And Waiting_timeout = False
                        Application.DoEvents()
                    Loop
                    tmrWaitingTimeout.Enabled = False
                    If Buff_Ready Then
                        Dim values_str As String = ""
                        Dim value_str As String = ""
                        Dim value_sng As Single = 0
                        Dim header_str As String = ""
                        Dim header_date As Date
                        main_logs = Split(res_buffer, vbCrLf, , CompareMethod.Text)
                        For cc0 = 0 To main_logs.Count - 1
                            If Not main_logs(cc0).Contains("HIST") And Not main_logs(cc0).Contains("#") And Not main_logs(cc0).Contains(">") And main_logs(cc0) <> "" Then
                                If header_str = "" Then
                                    header_str = main_logs(cc0)
                                Else
                                    values_str = values_str + main_logs(cc0)
                                End If
                            End If
                        Next
                        S_array = Split(header_str, ",", , CompareMethod.Text)
                        Try
                            ' The first comma field of the header must parse as a date and time;
                            ' otherwise the call returns "".
                            header_date = CDate(S_array(0))
                            str1 = header_date.ToString("yyyy/MM/dd") + Space(15) + header_date.ToString("HH:mm:ss") + Space(17)
                            ' A header equal to the previous call's old_date_time_header means the
                            ' same record again, so "" is returned and nothing is written.
                            If str1 = old_date_time_header Then
                                ReDim Preserve result_str(0)
                                result_str(0) = ""
                                Return result_str
                            End If
                            old_date_time_header = str1
                        Catch ex As Exception
                            ReDim Preserve result_str(0)
                            result_str(0) = ""
                            Return result_str
                        End Try
                        chunks = Split(values_str, ";", , CompareMethod.Text)
                        For cc0 = 0 To chunks.Count - 1
                            If Not chunks(cc0).Contains("=") And chunks(cc0) <> "" Then
                                ' Chunks containing "=" and empty ones are skipped. The first two
                                ' characters of the others are dropped, so "A 12.5" gives 12.5, and
                                ' an unparsable value becomes 99999.
                                value_str = Trim(chunks(cc0).Substring(2))
                                Try
                                    value_sng = CSng(value_str)
                                Catch ex As Exception
                                    value_sng = 99999
                                End Try
                                ' Values are written in Single's default string form and padded to
                                ' 25 columns.
                                str2 = str2 + value_sng.ToString + Space(25 - value_sng.ToString.Length)
                            End If
                        Next
                        WriteLogs(str1 + str2)
                        ReDim Preserve result_str(0)
                        result_str(0) = str1 + str2
                        Return result_str
                    End If
                    ReDim Preserve result_str(0)
                    result_str(0) = ""
                    Return result_str
                Catch ex As Exception
                    ReDim Preserve result_str(0)
                    result_str(0) = ""
                    Return result_str
                Finally
                    Bus_Busy = False
                    If m_auto_sample Then SamplingTimer.Enabled = True
                End Try
            Case 4
                Dim res2 As Long = 0
                Dim p1 As Long = 0
                SamplingTimer.Enabled = False
                Do While Bus_Busy = True
                    Application.DoEvents()
                Loop
                Bus_Busy = True
                Try
                    If Logger_Count <= 0 Then
                        Bus_Busy = False

                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    End If
                    ' Minute \ 10 gives 0 to 5, and 0 is mapped to 6. For example, 10:37 gives 3
                    ' and 10:05 gives 6. Old_LogID changes only after a successful read, so each
                    ' ten-minute slot is returned at most once, while a failed slot is tried again
                    ' on the next call.
                    p1 = Now.Minute \ 10
                    If p1 = 0 Then p1 = 6
                    If p1 = Old_LogID Then

                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    End If
                    Waiting_timeout = False
                    Visala_Rec_Status = 0
                    Buff_Ready = False
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    res_buffer = ""
                    ' The request goes through vaisala_write rather than SPort.Write, and it names
                    ' the report selected by p1.
                    vaisala_write("rep MetMan_" + p1.ToString() + Chr(13) + Chr(10))

                    Do While Buff_Ready = False And Waiting_timeout = False
                        Application.DoEvents()
                    Loop
                    tmrWaitingTimeout.Enabled = False
                    If Buff_Ready Then
                        WriteLogs(res_buffer)
                        str2 = ""
                        If res_buffer.Contains("rep MetMan_") Then
                            main_logs = Split(res_buffer, vbCrLf, , CompareMethod.Binary)
                            Dim l1 As Long
                            For l1 = 0 To main_logs.Count - 1
                                If main_logs(l1).Length > 20 Then
                                    res2 = l1
                                    Exit For
                                End If
                            Next
                            Dim flag As Boolean = False

                            Try
                                chunks = Split(main_logs(res2), ";", , CompareMethod.Binary)
                                ' The upper bound VChannels.Count + 2 gives three leading slots,
                                ' for chunks 0 to 2, plus one slot per configured channel.
                                ReDim S_array(VChannels.Count - 1 + 2 + 1)

                                S_array(0) = chunks(0)
                                S_array(1) = chunks(1)
                                S_array(2) = chunks(2)
                                Try
                                    For l1 = 0 To VChannels.Count - 1
                                        flag = False
                                        For l2 = 3 To chunks.Count - 1
                                            Try
                                                ' From chunk 3 onward, each chunk is "name:value"
                                                ' and is placed in the slot of the channel whose
                                                ' name matches the text before the colon. If a name
                                                ' appears twice, the later chunk wins. A channel
                                                ' with no match is marked "NA".
                                                Dim ch As String() = Split(chunks(l2), ":", , CompareMethod.Binary)
                                                If VChannels(l1) = ch(0) Then
                                                    S_array(l1 + 3) = chunks(l2)
                                                    flag = True
                                                End If

                                            Catch ex As Exception

                                            End Try
                                        Next
                                        If flag = False Then
                                            S_array(l1 + 3) = "NA"
                                        End If
                                    Next
                                Catch ex As Exception

                                End Try
                                Dim log_str1 As String
                                log_str1 = ""
                                For l1 = 0 To S_array.Count - 1
                                    log_str1 = log_str1 + S_array(l1) + "|"
                                Next
                                ' Characters 3-8 of slot 1 give yy, MM and dd, and characters 3-8
                                ' of slot 2 give hh, mm and ss.
                                str1 = "20" + Mid(S_array(1), 3, 2) + "/" + Mid(S_array(1), 5, 2) + "/" + Mid(S_array(1), 7, 2) + Space(15) + Mid(S_array(2), 3, 2) + ":" + Mid(S_array(2), 5, 2) + ":" + Mid(S_array(2), 7, 2) + Space(17)
                                ' "NA" channels are left out entirely rather than given a
                                ' placeholder, so a missing channel shifts the later columns left
                                ' by 25.
                                For l1 = 3 To S_array.Count - 1
                                    If S_array(l1) <> "NA" Then
                                        chunks = Split(S_array(l1), ":", , CompareMethod.Binary)
                                        str2 = str2 + Trim(chunks(1)) + Space(25 - Trim(chunks(1)).Length)
                                    End If
                                Next
                            Catch ex As Exception

                            End Try

                        Else
                            Bus_Busy = False
                            ReDim Preserve result_str(0)
                            result_str(0) = ""
                            Return result_str
                        End If
                    Else
                        Bus_Busy = False
                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    End If
                    Waiting_timeout = False
                    Buff_Ready = False
                    ReDim Preserve result_str(0)
                    result_str(0) = str1 + str2
                    Old_LogID = p1
                    Return result_str
                Catch ex As Exception

                    ReDim Preserve result_str(0)
                    result_str(0) = ""
                    Return result_str
                Finally
                    Bus_Busy = False
                    If m_auto_sample Then SamplingTimer.Enabled = True
                End Try
            Case 31
                Dim last_logtime As String = ""
                Dim uom1 As Double
                Dim ReadFromDate As Date
                Dim l1 As Byte
                l1 = dataloggers(0).Sensors.Count
                SamplingTimer.Enabled = False
                Do While Bus_Busy = True
                    Application.DoEvents()
                Loop
                ' read_chan_counter goes up once per call of this branch, before the bus is
                ' claimed.
                read_chan_counter += 1
                Bus_Busy = True
                Try

                    Try
                        last_logtime = CA.GetConfigItem("Software\Lordabex\AWS\Config", "LASTREADOUT")
                    Catch ex As Exception

                    End Try

                    ' LASTREADOUT is the pointer to resume from. When it is empty or cannot be
                    ' read, reading starts from midnight today on the host clock.
                    If Trim(last_logtime) <> "" Then
                        ReadFromDate = last_logtime
                    Else
                        ReadFromDate = Format(Now, "yyyy/MM/dd") + " 00:00"
                    End If

                Catch ex As Exception
                    ReadFromDate = Format(Now, "yyyy/MM/dd") + " 00:00"
                End Try
                Try
                    If IsConnected() Then
                        Dim Second_Request As New List(Of Byte)
                        Dim tm1 As UInt32
                        ' This is the number of seconds between 1970-01-01 and ReadFromDate, and Abs
                        ' makes it positive. ReadFromDate is counted as if it were UTC. For example,
                        ' 2021/01/01 00:00 gives 1609459200.
                        tm1 = Math.Abs(DateDiff(DateInterval.Second, ReadFromDate, New DateTime(1970, 1, 1)))
                        ' BitConverter writes the seconds in machine byte order, and Reverse turns
                        ' that around, so on a little-endian host the most significant byte goes
                        ' first. The &H11 byte follows the four time bytes.
                        Second_Request.AddRange(BitConverter.GetBytes(tm1).Reverse())
                        Second_Request.Add(&H11)
                        Waiting_timeout = False
                        tmrWaitingTimeout.Interval = 2000
                        Buff_Ready = False
                        tmrWaitingTimeout.Enabled = True
                        ' Encoder is called twice with the same input, once for the bytes and once
                        ' for their length. LastIndex is reset to 0 right after the write.
                        SPort.Write(Encoder(Second_Request.ToArray(), 0), 0, Encoder(Second_Request.ToArray(), 0).Length)
                        LastIndex = 0
                        Do Until Waiting_timeout = True Or Buff_Ready = True
                            Application.DoEvents()
                        Loop
                        If Buff_Ready Then
                            Dim dec1 As SNAP
                            dec1 = Decoder(s_bytes)
                            _DeviceID = dec1.SAB1(1)
                            Dim datetime_byte As New List(Of Byte)
                            ' The first four payload bytes are read back as a UInt32 in machine
                            ' order, without the reversal applied to the request, and then added
                            ' as seconds to 1970-01-01.
                            If dec1.DB1.Count > 2 Then
                                For l2 = 0 To 3
                                    datetime_byte.Add(dec1.DB1(l2))
                                Next
                                tm1 = BitConverter.ToUInt32(datetime_byte.ToArray(), 0)
                                Dim dt1 As New Date(1970, 1, 1, 0, 0, 0)
                                dt1 = dt1.AddSeconds(tm1)
                                last_logtime = dt1.ToString("yyyy/MM/dd               HH:mm:ss") + Space(17)
                                datetime_byte.Clear()
                                ' A payload longer than 20 + 8 × sensors is taken to carry three
                                ' values per sensor, so l1 is tripled. l1 is a Byte, so more than
                                ' 85 sensors overflow here, and the outer Catch returns "".
                                If dec1.DB1.Count > 20 + (8 * l1) Then l1 = l1 * 3
                                Dim vv As Integer = 1
                                Dim ccounter As Integer = 1
                                Dim vvstep As Integer
                                If CA.GetConfigItem("Software\Lordabex\AWS\Config", "HASEXTREMEVALUE") Then
                                    vvstep = 3
                                Else
                                    vvstep = 1
                                End If
                                ' Starting at byte 4, the payload is read in groups of 8 bytes,
                                ' one value per group. The eighth byte of each group completes the
                                ' group and triggers the conversion.
                                For l2 = 4 To l1 * 8 + 3
                                    If ccounter Mod 8 = 0 Then
                                        datetime_byte.Add(dec1.DB1(l2))

                                        ' Step 1 copies the eight bytes in their original order.
                                        ' Step 2 swaps the two 4-byte halves, so b0 to b7 become
                                        ' b4 b5 b6 b7 b0 b1 b2 b3 before being read as a Double
                                        ' and rounded to 2 decimals.
                                        Dim datetime_byte_step1 As New List(Of Byte)
                                        Dim i As Byte = 0
                                        For l3 = 4 To 7
                                            datetime_byte_step1.Add(datetime_byte.Item(i))
                                            i += 1

                                        Next
                                        For l3 = 0 To 3
                                            datetime_byte_step1.Add(datetime_byte.Item(i))
                                            i += 1
                                        Next
                                        Dim datetime_byte_step2 As New List(Of Byte)
                                        For l3 = 4 To 7
                                            datetime_byte_step2.Add(datetime_byte_step1.Item(l3))
                                        Next
                                        For l3 = 0 To 3
                                            datetime_byte_step2.Add(datetime_byte_step1.Item(l3))
                                        Next
                                        uom1 = BitConverter.ToDouble(datetime_byte_step2.ToArray(), 0)
                                        uom1 = Math.Round(uom1, 2)
                                        ' With vvstep 3, only values 1, 4, 7 and so on are kept,
                                        ' the first of each three. With vvstep 1, every value is
                                        ' kept.
                                        If vvstep = 1 Or vv Mod vvstep = 1 Then
                                            str2 = str2 + uom1.ToString + Space(25 - uom1.ToString.Length)
                                        End If
                                        datetime_byte.Clear()
                                        vv += 1
                                    Else
                                        datetime_byte.Add(dec1.DB1(l2))
                                    End If

                                    ccounter += 1

                                Next
                                Try
                                    ' The record's own timestamp, advanced by AverageTime / 60
                                    ' minutes, becomes the next LastReadOut. For example, an
                                    ' AverageTime of 600 moves the pointer 10 minutes past the
                                    ' record returned.
                                    str1 = Trim(Replace(last_logtime, Space(15), " "))
                                    ReadFromDate = CDate(str1)
                                    ReadFromDate = ReadFromDate.AddMinutes(dataloggers(0).AverageTime / 60)
                                    str1 = ReadFromDate.ToString("yyyy/MM/dd HH:mm:ss")
                                    m = r.OpenSubKey("Software\Lordabex\AWS\Config", True)
                                    m.SetValue("LastReadOut", str1)
                                    m.Close()
                                Catch ex As Exception

                                End Try
                                ReDim Preserve result_str(0)
                                result_str(0) = CStr(last_logtime + str2)
                                Waiting_timeout = False
                                Buff_Ready = False
                                Return result_str
                            End If

                            ' The reply carried 2 bytes of data or fewer. last_logtime still holds
                            ' the stored pointer, or "" if it could not be read, and the call
                            ' returns "".
                            ReDim Preserve result_str(0)

                            Try
                                str1 = Trim(Replace(last_logtime, Space(15), " "))
                                ReadFromDate = CDate(str1)
                                ReadFromDate = ReadFromDate.AddMinutes(dataloggers(0).AverageTime / 60)
                                ' The pointer is advanced by one interval only if a second
                                ' interval would still fall before the host clock. With a
                                ' 10-minute interval and a pointer of 10:00, 10:10 is saved only
                                ' once it is past 10:20, so an empty slot is skipped without
                                ' running ahead of the logger.
                                If ReadFromDate.AddMinutes(dataloggers(0).AverageTime / 60) < Now Then
                                    str1 = ReadFromDate.ToString("yyyy/MM/dd HH:mm:ss")
                                    m = r.OpenSubKey("Software\Lordabex\AWS\Config", True)
                                    m.SetValue("LastReadOut", str1)
                                    m.Close()
                                End If
                            Catch ex As Exception

                            End Try
                            result_str(0) = ""
                            Return result_str
                        End If

                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    End If

                    ReDim Preserve result_str(0)
                    result_str(0) = ""
                    Return result_str
                Catch ex As Exception

                    ReDim Preserve result_str(0)
                    result_str(0) = ""
                    Return result_str
                Finally
                    Bus_Busy = False
                    If m_auto_sample Then SamplingTimer.Enabled = True
                End Try
            Case 32
                Dim l1 As Byte
                l1 = dataloggers(0).Sensors.Count
                Dim ii As Long = 0

                SamplingTimer.Enabled = False
                Do While Bus_Busy = True
                    Application.DoEvents()
                Loop
                read_chan_counter += 1
                Bus_Busy = True
                Try
                    Dim last_logtime As String
                    Dim ReadFromDate As Date
                    Try
                        last_logtime = CA.GetConfigItem("Software\Lordabex\AWS\Config", "LASTREADOUT")
                        If Trim(last_logtime) <> "" Then
                            ReadFromDate = last_logtime
                        Else
                            ReadFromDate = Format(Now, "yyyy/MM/dd") + " 00:00"
                        End If
                    Catch ex As Exception
                        ReadFromDate = Format(Now, "yyyy/MM/dd") + " 00:00"
                    End Try
                    Buff_Ready = False
                    Dim SlotTime As Date = ReadFromDate
                    ' The logger is positioned one AverageValue interval plus 17 seconds before
                    ' the stored pointer, and the loop runs only when that call returns 0. Slots
                    ' are then read while SlotTime is more than one interval before the host
                    ' clock.
                    If Get_a_Log_by_Set_Pointer(SlotTime.AddMinutes(-1 * AverageValue).AddSeconds(-17)) = 0 Then
                        Do While SlotTime < Now.AddMinutes(-1 * AverageValue)
                            If Get_Next_Log() = 0 Then
                                If RecivedSnap(0).DB1.Count > 5 Then
                                    Dim datetime_byte As New List(Of Byte)
                                    datetime_byte = New List(Of Byte)
                                    ' Bytes 4-5 hold minutes since midnight as a little-endian
                                    ' Int16, so 605 gives 10:05. The year is byte 0 plus byte 1 ×
                                    ' 256, the month is byte 2 and the day is byte 3.
                                    datetime_byte.Add(RecivedSnap(0).DB1(4))
                                    datetime_byte.Add(RecivedSnap(0).DB1(5))
                                    Dim tmi As Integer
                                    tmi = BitConverter.ToInt16(datetime_byte.ToArray(), 0)
                                    Dim RecordDate As New Date(RecivedSnap(0).DB1(0) + RecivedSnap(0).DB1(1) * 256, RecivedSnap(0).DB1(2), RecivedSnap(0).DB1(3), tmi \ 60, tmi Mod 60, 0)
                                    Dim single_value As Single = 0
                                    last_logtime = RecordDate.ToString("yyyy/MM/dd") + Space(15) + RecordDate.ToString("HH:mm:ss") + Space(17)
                                    str2 = ""
                                    Dim i As Long
                                    For i = 0 To TroposSensorList.Count - 1
                                        datetime_byte = New List(Of Byte)
                                        Dim j As Long
                                        ' Each sensor in TroposSensorList has a 4-byte Single at
                                        ' offset 6 + 4 × index. For example, the sensor at index 2
                                        ' is read from bytes 14 to 17.
                                        For j = 6 + i * 4 To 6 + i * 4 + 3
                                            datetime_byte.Add(RecivedSnap(0).DB1(j))
                                        Next

                                        single_value = BitConverter.ToSingle(datetime_byte.ToArray(), 0)
                                        str2 = str2 + single_value.ToString + Space(25 - single_value.ToString.Length)
                                    Next
                                    ' SlotTime is reset to the record's own time, so the next slot is
                                    ' counted from the data rather than from the stored pointer.
                                    SlotTime = CDate(last_logtime)
                                    WriteLogs(last_logtime + str2)
                                    ReDim Preserve result_str(ii)
                                    result_str(ii) = last_logtime + str2
                                    ii += 1
                                Else

                                End If
                            End If
                            ' SlotTime advances on every pass, even when no record came back. A failed
                            ' read therefore moves on instead of asking for the same slot again.
                            SlotTime = SlotTime.AddMinutes(AverageValue)
                        Loop
                    End If
                    ' SlotTime has already been moved one interval past the last slot handled, and
                    ' that value is saved as the new LastReadOut. Nothing is saved when no record
                    ' came back.
                    If ii > 0 Then
                        Try
                            str1 = SlotTime.ToString("yyyy/MM/dd HH:mm:ss")

                            m = r.OpenSubKey("Software\Lordabex\AWS\Config", True)
                            m.SetValue("LastReadOut", str1)
                            m.Close()
                        Catch ex As Exception

                        End Try
                        Return result_str
                    Else

                        ReDim Preserve result_str(0)
                        result_str(0) = ""
                        Return result_str
                    End If
                Catch ex As Exception

                    ReDim Preserve result_str(0)
                    result_str(0) = ""
                    Return result_str
                Finally
                    Bus_Busy = False
                    If m_auto_sample Then SamplingTimer.Enabled = True
                End Try
        End Select
        ' Reached by protocol IDs with no Case and by protocols 2 and 21 when no reply arrived.
        ReDim Preserve result_str(0)
        result_str(0) = ""
        Return result_str
    End Function
End Class
