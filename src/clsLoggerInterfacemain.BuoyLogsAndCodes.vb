' Turns instrument text files found in a directory into fixed-width rows, a date column and a time
' column followed by value columns 25 characters wide, which are appended to the caller's list,
' and also holds code-to-name tables and serial request routines. The three directory readers
' share one path: list the directory, read each matching file whole, split it on CRLF, shift each
' timestamp by the MIN-TUNE config minutes and count the rows they add. ReadLastLogFrom avoids
' rereading by keeping only lines newer than LastReadout, while the other two readers rename each
' file they read. The serial routines share the fields Buff_Ready, Waiting_timeout,
' tmrWaitingTimeout and Bus_Busy and busy-wait on DoEvents, so one request must finish before the
' next one starts. Option Compare Text makes the = and Like string comparisons in this file ignore
' letter case.
Option Compare Text
Imports System.IO.Ports
Imports System.Threading
Imports System.Timers
Imports System.Text
Imports System.ServiceProcess
Imports System.Data.OleDb
Partial Public Class clsLoggerInterfacemain

    ''' <summary>
    ''' Read the Last Log from Datawell Files in Directory and Insert the 
    ''' </summary>
    ''' <param name="DatawellPath"></param>
    ''' <param name="ChannelName"></param>
    ''' <param name="LastReadout"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadLastLogFrom(DatawellPath As String, ChannelName As String, LastReadout As Date, ByVal Logs As List(Of String))
        ' Reads every file in DatawellPath whose path contains the extension picked for
        ' ChannelName, turns each line newer than LastReadout into a row and appends it to Logs.
        ' The list is the caller's own object, so rows added before a later failure stay in it.
        ' Returns the number of rows added, or 0 if the outer handler is reached.
        Dim CNT As Long
        Dim WaveFile As String()
        Dim LogLine As String
        Dim TempLogs As String()
        Dim LineFields As String()
        Dim sr As System.IO.StreamReader
        Dim ContentsToRead As String, LogTime As Date
        Dim CIndx As Long, SNo As Integer, SensorAg As Integer, CName As String, Fext As String
        ' Any other channel name leaves Fext unset. In a non-empty directory the Contains call
        ' then throws, and the method returns 0 without reading anything.
        Select Case ChannelName.ToUpper
            Case "T_SEA"
                CName = ChannelName.ToUpper()
                Fext = ".HIS"
            Case "T_AV"
                CName = ChannelName.ToUpper()
                Fext = ".HIW"
            Case "LATITUDE"
                CName = ChannelName.ToUpper()
                Fext = "GPS.TXT"
        End Select
        ''Create the Log file from D-CODE Format to PARSIAN Format
        '' "T_SEA.HIS", ".HIW"
        Try
            ' GetFiles lists only the top level of the directory, in no guaranteed order. A
            ' missing directory throws to the outer handler.
            WaveFile = IO.Directory.GetFiles(DatawellPath)
            For CNT = 0 To WaveFile.Count - 1
                ' This is a substring test on the whole upper-cased path, not a check on the
                ' file's extension alone.
                If WaveFile(CNT).ToUpper.Contains(Fext) Then
                    ' A file that cannot be read is skipped; a bad line skips only that line.
                    Try
                        sr = New System.IO.StreamReader(WaveFile(CNT))
                        ContentsToRead = sr.ReadToEnd()
                        sr.Close()
                        ' A file that uses bare LF line breaks splits into a single piece. Because
                        ' the loop stops at Count - 2, such a file contributes nothing.
                        TempLogs = Split(ContentsToRead, vbCrLf)
                        ' Stopping at Count - 2 drops the last piece. That piece is either the
                        ' empty text after a trailing line break or an unterminated final line.
                        For SNo = 0 To TempLogs.Count - 2
                            Try
                            LogLine = TempLogs(SNo)
                            If (Fext = "GPS.TXT") Then
                                ' Each pair of spaces becomes one, so columns separated by two
                                ' spaces split into single fields. A run of three spaces becomes
                                ' two and still leaves an empty field.
                                LogLine = LogLine.Replace("  ", " ")
                                LineFields = Split(LogLine, " ")
                            Else
                                LineFields = Split(LogLine, ",")
                            End If

                            ' The first 19 characters must hold a date and time that CDate accepts
                            ' once the T becomes a space, such as the form yyyy-MM-ddTHH:mm:ss. A
                            ' shorter line or text that does not parse throws, and the per-line
                            ' handler drops the line.
                            LogTime = CDate(LogLine.Substring(0, 19).Replace("T", " "))

                            Dim DeviationInMinutes As Long
                            Try
                                ' MIN-TUNE is read again for each line. If the call or the
                                ' conversion to Long throws, the shift is zero minutes.
                                DeviationInMinutes = CA.GetConfigItem("Software\Lordabex\AWS\Config", "MIN-TUNE")
                            Catch ex As Exception
                                DeviationInMinutes = 0
                            End Try

                            ' The shift is applied before the comparison. With MIN-TUNE at 30, a
                            ' line stamped 10:00 counts as 10:30 and is kept only if LastReadout
                            ' is earlier than 10:30.
                            LogTime = LogTime.AddMinutes(DeviationInMinutes)
                            If LogTime > LastReadout Then
                                ' Spaces in a custom format string are copied literally, so the
                                ' date takes 10 + 15 characters and the time 8 + 17, giving two
                                ' 25-character columns. In these formats "/" is the culture's date
                                ' separator.
                                LogLine = LogTime.ToString("yyyy/MM/dd" & Space(15)) + LogTime.ToString("HH:mm:ss" & Space(17))
                                ' One 25-character slot is written for each sensor of the first
                                ' datalogger, in the order of that logger's sensor list.
                                For SensorAg = 0 To dataloggers(0).Sensors.Count - 1
                                    If dataloggers(0).Sensors(SensorAg).Sensor_Name.ToUpper() = CName Then
                                        If (Fext = ".HIS") Then
                                            ' Val reads the leading number of the field and CStr
                                            ' prints it back, so "12.50" becomes "12.5" plus 21
                                            ' spaces. A printed value longer than 25 characters
                                            ' makes Space throw, and so does a missing field
                                            ' index; either way the whole line is dropped.
                                            LogLine += CStr(Val(LineFields(17))) + Space(25 - Len(Val(LineFields(17)).ToString))
                                            LogLine += CStr(Val(LineFields(2))) + Space(25 - Len(Val(LineFields(2)).ToString))
                                            ' The matched sensor gets two columns, so the counter
                                            ' is advanced to let the second value fill the next
                                            ' sensor's slot.
                                            SensorAg = SensorAg + 1
                                        ElseIf (Fext = ".HIW") Then
                                            ' Fields 9 and 8 are emitted in that order, the
                                            ' reverse of their order in the line.
                                            LogLine += CStr(Val(LineFields(9))) + Space(25 - Len(Val(LineFields(9)).ToString))
                                            LogLine += CStr(Val(LineFields(8))) + Space(25 - Len(Val(LineFields(8)).ToString))
                                            SensorAg = SensorAg + 1
                                        ElseIf (Fext = "GPS.TXT") Then
                                            ' For GPS text the fields come from the space-split
                                            ' line, fields 2 and 3 in order.
                                            LogLine += CStr(Val(LineFields(2))) + Space(25 - Len(Val(LineFields(2)).ToString))
                                            LogLine += CStr(Val(LineFields(3))) + Space(25 - Len(Val(LineFields(3)).ToString))
                                            SensorAg = SensorAg + 1
                                        End If
                                    Else
                                        ' A sensor with a different name keeps its slot as 25
                                        ' blanks, so later columns stay aligned.
                                        LogLine += Space(25)
                                    End If
                                Next
                                ' CIndx counts the rows from all matching files and is the value
                                ' returned.
                                CIndx += 1
                                Logs.Add(LogLine)
                            End If
                            Catch ex As Exception
                            End Try
                        Next
                    Catch ex As Exception
                    End Try
                End If
            Next
            Return CIndx
        Catch ex As Exception

        End Try
        ' Only reached when the outer Try fails. Rows already added to Logs are kept but not
        ' counted.
        Return 0
    End Function

    ''' <summary>
    ''' Read the Last Log from OCEANOR Files in Directory and Insert the 
    ''' </summary>
    ''' <param name="OceanorPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OCEANOR_ReadLastLogFrom(OceanorPath As String, ByVal Logs As List(Of String))
        ' Reads each file in OceanorPath named OCEANOR- plus twelve characters plus .TXT, writes
        ' every data line as a row with WriteLogs, appends it to Logs and renames the file
        ' afterwards. Unlike ReadLastLogFrom, there is no time filter; only the rename keeps lines
        ' from being read twice. Returns the rows added, or 0 if listing the directory fails.
        Dim CNT As Long
        Dim ReadCount As Long
        Dim WaveFile As String()
        Dim LogLine As String, OceanorLineTime As String
        Dim TempLogs As String()
        Dim sr As System.IO.StreamReader
        Dim ContentsToRead As String, LogTime As Date

        ''Create the Log file from D-CODE Format to PARSIAN Format
        Try
            WaveFile = IO.Directory.GetFiles(OceanorPath)
            For CNT = 0 To WaveFile.Count - 1
                ' Each ? matches exactly one character, so the part between "OCEANOR-" and ".TXT"
                ' must be twelve characters long.
                If (WaveFile(CNT).ToUpper Like "*OCEANOR-????????????.TXT") Then
                    Try
                        sr = New System.IO.StreamReader(WaveFile(CNT))
                        ContentsToRead = sr.ReadToEnd()
                        sr.Close()

                        TempLogs = Split(ContentsToRead, vbCrLf)
                        ' Starting at index 8 skips the first eight lines of every file.
                        For SensorAg = 8 To TempLogs.Count - 1
                            LogLine = TempLogs(SensorAg)
                            ' The empty piece after the final line break is no reading.
                            If LogLine = "" Then Continue For
                            Try
                                ' The first 20 characters, trimmed, are the timestamp. If they do
                                ' not parse, the row is still written with the 1900/01/01
                                ' placeholder time instead of being dropped.
                                LogTime = CDate(Trim(LogLine.Substring(0, 20)))
                                Dim DeviationInMinutes As Long
                                Try
                                    DeviationInMinutes = CA.GetConfigItem("Software\Lordabex\AWS\Config", "MIN-TUNE")
                                Catch ex As Exception
                                    DeviationInMinutes = 0
                                End Try

                                LogTime = LogTime.AddMinutes(DeviationInMinutes)
                            Catch ex As Exception
                                LogTime = CDate("1900/01/01 00:00:00")
                            End Try

                            Try
                                OceanorLineTime = LogTime.ToString("yyyy/MM/dd" & Space(15)) + LogTime.ToString("HH:mm:ss" & Space(17))
                                ' If the line is shorter than 20 characters, Substring throws. The
                                ' row keeps the timestamp already built, and the value fields are
                                ' then cut from the whole line.
                                LogLine = LogLine.Substring(20)
                            Catch ex As Exception
                            End Try
                            ' next 14 line copied from datawell!
                            Try
                                Dim ValueAsFloat As Single
                                ' The rest of the line is cut into 12-character fields, and
                                ' LogLine.Count is its character count. With 30 characters left,
                                ' offsets 0 and 12 give values; offset 24 has only 6 characters,
                                ' so Substring throws and the column becomes 20 spaces plus 99999,
                                ' still 25 wide.
                                For OID = 0 To LogLine.Count - 1 Step 12
                                    Try
                                        ' Val reads the number at the start of the trimmed field.
                                        ' A blank field gives 0, not 99999.
                                        ValueAsFloat = CSng(Val(Trim(LogLine.Substring(OID, 12))))
                                        OceanorLineTime += ValueAsFloat.ToString + Space(25 - ValueAsFloat.ToString.Length)
                                    Catch ex As Exception
                                        OceanorLineTime += (Space(20) + "99999")
                                    End Try
                                Next
                            Catch ex As Exception
                            End Try
                            Try
                                ' The configured LAT and LONG close each row as two more 25-wide
                                ' columns. If either call throws, the row goes out without them,
                                ' or with LAT only.
                                OceanorLineTime += CA.GetConfigItem("Software\Lordabex\AWS\Config", "LAT").ToString + Space(25 - CA.GetConfigItem("Software\Lordabex\AWS\Config", "LAT").ToString.Length)
                                OceanorLineTime += CA.GetConfigItem("Software\Lordabex\AWS\Config", "LONG").ToString + Space(25 - CA.GetConfigItem("Software\Lordabex\AWS\Config", "LONG").ToString.Length)
                            Catch ex As Exception
                            End Try
                            WriteLogs(OceanorLineTime)
                            Logs.Add(OceanorLineTime)


                            ' ReadCount counts every non-empty line from the ninth on, including
                            ' lines stamped with the placeholder time.
                            ReadCount += 1
                        Next
                        ' Only a file read to its end is renamed. The new name no longer ends in
                        ' ".TXT", so the file is not read again; if Rename fails it is silently
                        ' read again next call.
                        Try
                            Rename(WaveFile(CNT), WaveFile(CNT).ToUpper.Replace(".TXT", ".READ"))
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception
                    End Try
                End If

            Next
            Return ReadCount
        Catch ex As Exception
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Read the Last Log from AANDERAA Files in Directory and Insert the 
    ''' But You cannot believe the Length of Each Line ahahaha
    ''' </summary>
    ''' <param name="AANDERAAPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AANDERAA_ReadLastLogFrom(AANDERAAPath As String, ByVal Logs As List(Of String))
        ' Reads each DATA.AEL file in AANDERAAPath, whose columns are separated by runs of spaces
        ' of varying length. Each line becomes a row that is passed to WriteLogs and appended to
        ' Logs, and the file is then renamed with a time stamp. Returns the rows added, or 0 if
        ' listing the directory fails.
        Dim CNT As Long
        Dim ReadCount As Long
        Dim Files As String()

        Dim AanderaaLineTime As String
        Dim TempLogs As String(), TempLogs2 As String()

        Dim sr As System.IO.StreamReader
        Dim ContentsToRead As String, LogTime As Date
        Try
            Files = IO.Directory.GetFiles(AANDERAAPath)  ' list all Reports Files
            For CNT = 0 To Files.Count - 1
                ' The file name must be exactly DATA.AEL after a backslash, in any letter case.
                If (Files(CNT).ToUpper Like "*\DATA.AEL") Then
                    Try
                        sr = New System.IO.StreamReader(Files(CNT))
                        ContentsToRead = sr.ReadToEnd()
                        sr.Close()

                        TempLogs = Split(ContentsToRead, vbCrLf)
                        ' As in ReadLastLogFrom, the last CRLF piece is skipped.
                        For LogCount = 0 To TempLogs.Count - 2
                            AanderaaLineTime = ""
                            TempLogs2 = Split(TempLogs(LogCount), " ")
                            ' Non-empty pieces are joined with single spaces plus a trailing
                            ' space. So "A  B   C" becomes "A B C ", which splits again into A, B,
                            ' C and one empty piece at the end.
                            For IthCol = 0 To TempLogs2.Count - 1
                                If Trim(TempLogs2(IthCol)) <> "" Then AanderaaLineTime += Trim(TempLogs2(IthCol)) + " "
                            Next

                            TempLogs2 = Split(AanderaaLineTime, " ")

                            Try
                                ' Column 0 is the date and column 1 the time. An empty line, a
                                ' line with a single column, or a pair that does not parse gets
                                ' the 1900/01/01 placeholder time.
                                LogTime = CDate(Trim(TempLogs2(0)) + " " + Trim(TempLogs2(1)))

                                Dim DeviationInMinutes As Long
                                Try
                                    DeviationInMinutes = CA.GetConfigItem("Software\Lordabex\AWS\Config", "MIN-TUNE")
                                Catch ex As Exception
                                    DeviationInMinutes = 0
                                End Try

                                LogTime = LogTime.AddMinutes(DeviationInMinutes)
                            Catch ex As Exception
                                LogTime = CDate("1900/01/01 00:00:00")
                            End Try

                            AanderaaLineTime = LogTime.ToString("yyyy/MM/dd" & Space(15)) + LogTime.ToString("HH:mm:ss" & Space(17))
                            ' next 14 line copied from datawell!
                            Dim ValueAsFloat As Single
                            ' Value columns run from index 2 to Count - 2, which leaves out the
                            ' empty piece made by the trailing space; for "A B C " the loop runs
                            ' once, for C. A value that prints longer than 25 characters becomes
                            ' 20 spaces plus 99999.
                            For OID = 2 To TempLogs2.Count - 2
                                Try
                                    ValueAsFloat = CSng(Val(Trim(TempLogs2(OID))))
                                    AanderaaLineTime += ValueAsFloat.ToString + Space(25 - ValueAsFloat.ToString.Length)
                                Catch ex As Exception
                                    AanderaaLineTime += (Space(20) + "99999")
                                End Try
                            Next
                            ' These config reads have no handler of their own. If one throws, the
                            ' file's handler ends the loop: rows already added stay, and the rest
                            ' of the file is not read.
                            AanderaaLineTime += CA.GetConfigItem("Software\Lordabex\AWS\Config", "LAT").ToString + Space(25 - CA.GetConfigItem("Software\Lordabex\AWS\Config", "LAT").ToString.Length)
                            AanderaaLineTime += CA.GetConfigItem("Software\Lordabex\AWS\Config", "LONG").ToString + Space(25 - CA.GetConfigItem("Software\Lordabex\AWS\Config", "LONG").ToString.Length)

                            WriteLogs(AanderaaLineTime)
                            Logs.Add(AanderaaLineTime)

                            ' ReadCount includes lines that got the placeholder time.
                            ReadCount += 1
                        Next
                    Catch ex As Exception
                    End Try
                End If
                Try
                    ' The rename sits outside the read handler, so DATA.AEL gets the current
                    ' yyyyMMddHHmmss stamp in its name even when reading failed. The next call
                    ' then finds no DATA.AEL until a new one is written.
                    Rename(Files(CNT), Files(CNT).ToUpper.Replace("DATA.AEL", "DATA_" & Now.ToString("yyyyMMddHHmmss") & ".AEL"))
                Catch ex As Exception
                End Try

            Next
            Return ReadCount
        Catch ex As Exception
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Convert each character of the string to its ASCII code,
    ''' each code padded to four places
    ''' </summary>
    ''' <param name="strin"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AsciiString(strin As String) As String
        ' Each character becomes its Asc code left-aligned in four columns, so "AB" gives "65  66
        ' ". An empty input gives an empty string.
        AsciiString = ""
        For Each c As Char In strin
            AsciiString += Asc(c).ToString.Trim + StrDup(4 - Asc(c).ToString.Trim.Length, " ")
        Next
    End Function
    ''' <summary>
    ''' Get the length value of a field type code
    ''' </summary>
    ''' <param name="Code"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_Length(ByVal Code As Byte) As Integer
        'RDT_FIELD_TYPE_UINT8 = 0x00,					0x20
        'RDT_FIELD_TYPE_INT8 = 0x01,					0x21
        'RDT_FIELD_TYPE_UINT16 = 0x02,					0x22
        'RDT_FIELD_TYPE_INT16 = 0x03,					0x23
        'RDT_FIELD_TYPE_UINT32 = 0x04,					0x24
        'RDT_FIELD_TYPE_INT32 = 0x05,					0x25
        'RDT_FIELD_TYPE_UINT64 = 0x06,					0x26
        'RDT_FIELD_TYPE_INT64 = 0x07,					0x27
        'RDT_FIELD_TYPE_FLOAT32 = 0x08,					0x28
        'RDT_FIELD_TYPE_FLOAT64 = 0x09,					0x29
        'RDT_FIELD_TYPE_PACKED_DDHHMMSS = 0x0A,			0x2A
        'RDT_FIELD_TYPE_PACKED_MMYY = 0x0B,				0x2B
        'RDT_FIELD_TYPE_PACKED_MMYYHHMMSS = 0x0C,		0x2C
        'RDT_FIELD_TYPE_PACKED_MMDDYYHHMMSS = 0x0D,		0x2D
        'RDT_FIELD_TYPE_HIGHCHANCE_TWO_DIGITS = 0x0E,	0x2E
        'RDT_FIELD_TYPE_PACKED_DEG_MIN = 0x0F,			0x2F
        'RDT_FIELD_TYPE_BIT0 = 0x10,		0
        'RDT_FIELD_TYPE_BIT1 = 0x11,		1
        'RDT_FIELD_TYPE_BIT2 = 0x12,		2
        'RDT_FIELD_TYPE_BIT3 = 0x13,		3
        'RDT_FIELD_TYPE_BIT4 = 0x14,		4
        'RDT_FIELD_TYPE_BIT5 = 0x15,		5
        'RDT_FIELD_TYPE_BIT6 = 0x16,		6
        'RDT_FIELD_TYPE_BIT7 = 0x17,		7
        'RDT_FIELD_TYPE_BIT8 = 0x18,		8
        'RDT_FIELD_TYPE_BIT9 = 0x19,		16
        'RDT_FIELD_TYPE_BIT10 = 0x1A,		32
        'RDT_FIELD_TYPE_BIT11 = 0x1B,		64
        'RDT_FIELD_TYPE_BIT12 = 0x1C,		128
        'RDT_FIELD_TYPE_STRING = 0x1D,		256
        'RDT_FIELD_TYPE_RTDPACKET = 0x1E,	512
        'RDT_FIELD_TYPE_STANDARD = 0x1F		1024
        ' ___________________________________________________________________________________
        Select Case Code
            ' Only codes &H20 to &H2E are listed: &H20 to &H28 return 0 to 8, and &H29 to &H2E
            ' return 16, 32, 64, 128, 256 and 512. Every other byte, including &H00 to &H1F and
            ' &H2F, returns 1024.
            Case &H20
                Return 0
            Case &H21
                Return 1
            Case &H22
                Return 2
            Case &H23
                Return 3
            Case &H24
                Return 4
            Case &H25
                Return 5
            Case &H26
                Return 6
            Case &H27
                Return 7
            Case &H28
                Return 8
            Case &H29
                Return 16
            Case &H2A
                Return 32
            Case &H2B
                Return 64
            Case &H2C
                Return 128
            Case &H2D
                Return 256
            Case &H2E
                Return 512
            Case Else
                Return 1024
        End Select
    End Function

    ''' <summary>
    ''' build the wake-up sequence for the Tropos logger
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WakeUp_Tropos() As List(Of Byte)
        Dim TropArr As New List(Of Byte)
        ' New Byte(7) has upper bound 7, so the list holds eight zero bytes. A new list is built
        ' on each call.
        TropArr.AddRange(New Byte(7) {})
        Return TropArr
    End Function

    ''' <summary>
    ''' try to Get the Requested Log from the datalogger's data series
    ''' </summary>
    ''' <param name="inpDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_a_Log_by_Set_Pointer(ByVal inpDate As DateTime) As Long
        ' Clearing Buff_Ready first keeps a reply left from an earlier request from counting as
        ' the answer to this one.
        Buff_Ready = False
        Try
            Dim tmpArr As List(Of Byte)
            Dim cnt2 As Integer = 0
            Do
                tmpArr = New List(Of Byte)
                ' The body is seconds, minutes, hours, day and month, then the year as high and
                ' low byte, then command byte &H11. For year 2000 the year bytes are 7 and 208,
                ' since 7 × 256 + 208 = 2000.
                tmpArr.Add(CByte(Val(inpDate.ToString("ss"))))
                tmpArr.Add(CByte(Val(inpDate.ToString("mm"))))
                tmpArr.Add(CByte(Val(inpDate.ToString("HH"))))
                tmpArr.Add(CByte(Val(inpDate.ToString("dd"))))
                tmpArr.Add(CByte(Val(inpDate.ToString("MM"))))
                tmpArr.Add(CByte(Val(inpDate.ToString("yyyy")) \ 256))
                tmpArr.Add(CByte(Val(inpDate.ToString("yyyy")) Mod 256))
                tmpArr.Add(&H11)

                TempSendArray = New List(Of Byte)
                ' The body is passed through Encoder with 0 as the second argument, and the result
                ' is what goes to the port.
                TempSendArray.AddRange(Encoder(tmpArr.ToArray, 0).ToArray)
                CommandType = 0
                ' Each attempt restarts tmrWaitingTimeout at 1000 ms and resets Waiting_timeout
                ' and LastIndex before writing, so every wait begins from the same state.
                tmrWaitingTimeout.Interval = 1000
                Waiting_timeout = False
                LastIndex = 0
                tmrWaitingTimeout.Enabled = True
                SPort.Write(TempSendArray.ToArray, 0, TempSendArray.Count)
                ' This wait ends only when Buff_Ready or Waiting_timeout becomes true while
                ' DoEvents runs. If neither is ever set, the call does not return.
                While ((Waiting_timeout = False) And (Buff_Ready = False))
                    Application.DoEvents()
                End While
                If Buff_Ready Then Exit Do
                ' Because the check comes after the increment, Loop While cnt2 <= 9 allows ten
                ' attempts. Each failed attempt, the last included, is followed by a 3-second
                ' sleep.
                Thread.Sleep(3000)
                cnt2 += 1
            Loop While cnt2 <= 9
            ' Failure is thrown and caught locally, so the caller sees only -1. Success returns 0
            ' and clears Buff_Ready again for the next request.
            If Not Buff_Ready Then
                Throw New Exception("Can not set pointer.")
            Else
                Buff_Ready = False
                Return 0
            End If
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Sends the single command byte &amp;H12, encoded, timed and retried as in
    ''' Get_a_Log_by_Set_Pointer. Returns 0 when a reply is flagged and -1 otherwise; the exception
    ''' text never reaches the caller.
    ''' </summary>
    Public Function Get_Next_Log() As Long
        Buff_Ready = False
        Try
            Dim tmpArr As List(Of Byte)
            Dim cnt2 As Integer = 0
            Do
                ' The console color is set on each attempt and stays yellow after the method
                ' returns.
                Console.ForegroundColor = ConsoleColor.Yellow
                tmpArr = New List(Of Byte)

                tmpArr.Add(&H12)
                TempSendArray = New List(Of Byte)
                TempSendArray.AddRange(Encoder(tmpArr.ToArray, 0).ToArray)
                CommandType = 0
                tmrWaitingTimeout.Interval = 1000
                Waiting_timeout = False
                LastIndex = 0
                tmrWaitingTimeout.Enabled = True
                SPort.Write(TempSendArray.ToArray, 0, TempSendArray.Count)
                While ((Waiting_timeout = False) And (Buff_Ready = False))
                    Application.DoEvents()
                End While
                If Buff_Ready Then Exit Do
                Thread.Sleep(3000)
                cnt2 += 1
            Loop While cnt2 <= 9
            If Not Buff_Ready Then
                Throw New Exception("Can not set pointer.")
            Else
                Buff_Ready = False
                Return 0
            End If
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns English month names for 1 to 12 and an empty string for any other value, including
    ''' 0.
    ''' </summary>
    Public Function MonthNameByNo(ByVal mm As Byte) As String  ' from 1 to 12
        Select Case mm
            Case 1
                Return "January"
            Case 2
                Return "February"
            Case 3
                Return "March"
            Case 4
                Return "April"
            Case 5
                Return "May"
            Case 6
                Return "June"
            Case 7
                Return "July"
            Case 8
                Return "August"
            Case 9
                Return "September"
            Case 10
                Return "October"
            Case 11
                Return "November"
            Case 12
                Return "December"
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Read The Nesa's SensorID by 50 modular
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Nesa_ID_to_Name(ByVal ID As Integer) As String
        ' Only the remainder of ID divided by 50 selects the name, so 3, 53 and 103 all give
        ' "Global radiation". Remainders 0 and 41 to 49 give "Unknown". A negative ID leaves a
        ' negative remainder, which CByte cannot hold, so OverflowException reaches the caller.
        Select Case CByte(ID Mod 50)
            Case 1
                Return "Temperature"
            Case 2
                Return "Humidity"
            Case 3
                Return "Global radiation"
            Case 4
                Return "Wind direction"
            Case 5
                Return "Evaporation"
            Case 6
                Return "Hydrometric Level"
            Case 7
                Return "Phreatic Level"
            Case 8
                Return "Battery Voltage"
            Case 9
                Return "Wind speed"
            Case 10
                Return "Precipitation"
            Case 11
                Return "Net solar radiation"
            Case 12
                Return "Snow Depth"
            Case 13
                Return "Pressure"
            Case 14
                Return "Voltage"
            Case 15
                Return "Evapotranspiration"
            Case 16
                Return "Leaf Soaking"
            Case 17
                Return "pH"
            Case 18
                Return "Conductivity"
            Case 19
                Return "Counter (digital)"
            Case 20
                Return "Crack Gauge"
            Case 21
                Return "Slope Gauge Degrees"
            Case 22
                Return "Load Cell"
            Case 23
                Return "Redox"
            Case 24
                Return "Oxygen released"
            Case 25
                Return "Turbidity"
            Case 26
                Return "Strain Gauge"
            Case 27
                Return "Linear displacement"
            Case 28
                Return "Frequency"
            Case 29
                Return "CH4"
            Case 30
                Return "THC"
            Case 31
                Return "NMHC"
            Case 32
                Return "Current"
            Case 33
                Return "Capacity"
            Case 34
                Return "CO"
            Case 35
                Return "NO"
            Case 36
                Return "NOX"
            Case 37
                Return "NO2"
            Case 38
                Return "O3"
            Case 39
                Return "SO2"
            Case 40
                Return "Energy"
        End Select
        Return "Unknown"
    End Function
    ''' <summary>
    ''' Agreagate type SUM / AVG / ETC
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Nesa_Ag_Type(ByVal ID As Integer) As Integer
        ' Uses the same reduction by 50 as Nesa_ID_to_Name, so both tables key on the same code.
        ' Results are 2 or 1, or 7 for code 10 only, and any unlisted code returns 1. A negative
        ' ID throws here as well.
        Select Case CByte(ID Mod 50)
            Case 1
                Return 2
            Case 2
                Return 2
            Case 3
                Return 2
            Case 4
                Return 2
            Case 5
                Return 2
            Case 6
                Return 2
            Case 7
                Return 2
            Case 8
                Return 1
            Case 9
                Return 2
            Case 10
                Return 7
            Case 11
                Return 2
            Case 12
                Return 1
            Case 13
                Return 2
            Case 14
                Return 1
            Case 15
                Return 1
            Case 16
                Return 2
            Case 17
                Return 2
            Case 18
                Return 2
            Case 19
                Return 1
            Case 20
                Return 1
            Case 21
                Return 1
            Case 22
                Return 1
            Case 23
                Return 1
            Case 24
                Return 1
            Case 25
                Return 1
            Case 26
                Return 1
            Case 27
                Return 1
            Case 28
                Return 2
            Case 29
                Return 2
            Case 30
                Return 2
            Case 31
                Return 2
            Case 32
                Return 1
            Case 33
                Return 2
            Case 34
                Return 1
            Case 35
                Return 1
            Case 36
                Return 1
            Case 37
                Return 1
            Case 38
                Return 1
            Case 39
                Return 1
            Case 40
                Return 1
        End Select
        Return 1
    End Function
    ''' <summary>
    ''' to control transmitter VAISALLA over the serial port
    ''' </summary>
    ''' <param name="Strin"></param>
    ''' <remarks></remarks>
    Public Sub vaisala_write(ByVal Strin As String)
        ' Characters are written one at a time, with delay_ms(500) after each, the last one
        ' included. An empty string writes nothing.
        For cnt = 0 To Strin.Length - 1
            SPort.Write(Strin.Substring(cnt, 1))
            delay_ms(500)
        Next
    End Sub
    ''' <summary>
    ''' get sensor name for prtoneger transmitter
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PTN_ID_to_Name(ByVal ID As Integer) As String
        ' Reduces ID by 32, not 50, so 33 gives "Precipitation". Remainders 0 and 19 to 31 give
        ' "Unknown".
        Select Case CByte(ID Mod 32)
            Case 1
                Return "Precipitation"
            Case 2
                Return "Temperature"
            Case 3
                Return "Humidity"
            Case 4
                Return "Wind direction"
            Case 5
                Return "Wind speed"
            Case 6
                Return "Air Pressure"
            Case 7
                Return "Radiation"
            Case 8
                Return "Evaporation"
            Case 9
                Return "Soil Temp"
            Case 10
                Return "Soil Moisture"
            Case 11
                Return "Snow Level"
            Case 12
                Return "Water Level"
            Case 13
                Return "Surface Temp"
            Case 14
                Return "Battery Voltage"
            Case 15
                Return "Latitude"
            Case 16
                Return "Longitude"
            Case 17
                Return "Altitude"
            Case 18
                Return "Radiation RSG"
        End Select
        Return "Unknown"
    End Function
    ''' <summary>
    ''' get sensor's unit based on code typically, mostly
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PTN_ID_to_Unit(ByVal ID As Integer) As String
        ' This table reduces ID by 50 while PTN_ID_to_Name reduces by 32, and its codes follow
        ' their own numbering. So ID 40 gives "Evaporation" from the name table but "-" here.
        Select Case CByte(ID Mod 50)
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
        End Select
        Return "-"
    End Function
    ''' <summary>
    ''' Read SDI Information from Single Black Box
    ''' </summary>
    ''' <param name="LoggerIndex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadInfo(ByVal LoggerIndex As Long) As String
        Try
            ' Only the two SDI protocol versions send anything; for every other protocol the
            ' method returns an empty string at once.
            Select Case m_ProtocolID
                Case emLoggerProtocol.Vision.L_T_S_I.SDI_0183_V1_1_0, emLoggerProtocol.Vision.L_T_S_I.SDI_0183_V1_2_0
                    ' Waits for Bus_Busy to clear and then claims it. The Finally block clears it
                    ' again, so the flag is released on every exit, exceptions included.
                    While Bus_Busy
                        Application.DoEvents()
                    End While
                    Bus_Busy = True
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False
                    ' The reply here gets three seconds, against one second in the log requests.
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    ' The request is "$", the text HexAddress gives for the logger index, "S" and
                    ' a carriage return. An index above 255 makes CByte throw, and the handler
                    ' returns an empty string.
                    SPort.Write("$" & HexAddress(CByte(LoggerIndex)) & "S" & vbCr)
                    While ((Buff_Ready = False) And (Waiting_timeout = False))
                        Application.DoEvents()
                    End While
                    ' The timer is switched off whatever ended the wait.
                    tmrWaitingTimeout.Enabled = False
                    If Buff_Ready Then
                        ' A reply counts only if it contains "=". Every "=" is removed and the
                        ' rest is returned; replies without one give the same result as a timeout.
                        If res_buffer.Contains("=") Then
                            res_buffer = res_buffer.Replace("=", "")
                            Bus_Busy = False
                            Return res_buffer
                        Else
                            Bus_Busy = False
                            Return ""
                        End If
                    Else
                        Bus_Busy = False
                        Return ""
                    End If
            End Select
            Bus_Busy = False
            Return ""
        Catch ex As Exception
            Bus_Busy = False
            Return ""
        Finally
            Bus_Busy = False
        End Try
    End Function


End Class
