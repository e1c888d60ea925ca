' Talks to data loggers over a serial port and turns downloaded logs into text and CSV files. The
' query and setter methods all follow one handshake: wait until Bus_Busy is clear, claim it, reset
' res_buffer, Buff_Ready and Waiting_timeout, arm tmrWaitingTimeout, write a "$"-prefixed command,
' then pump messages until a reply is flagged ready or the timer runs out. Queries return the
' reply with its '=' removed, and setters return a status code. Read_All_Logs prepares timestamped
' temp files and starts a bulk download, leaving the bus claimed. GeneratetheodorLogs converts a
' raw file into a table of 25-character columns and sends "=1" records to a CSV through
' createCSVfileAutoRaspberry.
Option Compare Text

Imports System.IO.Ports
Imports Microsoft.VisualBasic.FileIO
Imports System.IO

Partial Public Class clsLoggerInterfacemain


    ''' <summary>
    ''' Asks the logger with the given index for its configuration and returns the reply text
    ''' without '=' characters. It returns "" when the protocol is not handled, when there is no
    ''' reply, or when the reply holds no '='.
    ''' </summary>
    Public Function CFGEXIST(ByVal LoggerIndex As Long) As String
        Try
            ' Only protocol IDs 9 and 11 speak this command set. Any other ID returns "" without
            ' writing to the port.
            Select Case m_ProtocolID
                Case 9, 11
                Case Else
                    Bus_Busy = False
                    Return ""
            End Select

            ' Waits for any other exchange to release the bus. DoEvents keeps window messages
            ' flowing while it waits.
            While Bus_Busy : Application.DoEvents() : End While
            Bus_Busy = True

            ' Clears the shared reply state before the command goes out, so a reply or timeout
            ' left from an earlier exchange cannot be taken as this one's.
            res_buffer = ""
            Waiting_timeout = False
            Buff_Ready = False
            tmrWaitingTimeout.Interval = 3000
            tmrWaitingTimeout.Enabled = True
            ' The command frame is "$", then the address text from HexAddress, then the command,
            ' then a carriage return.
            SPort.Write("$" & HexAddress(LoggerIndex) & "ZCFG?" & vbCr)
            ' Leaves the loop as soon as either flag turns True. Both flags are set outside this
            ' method: Buff_Ready when a reply is ready, and Waiting_timeout when the timer runs
            ' out after 3000 ms.
            While ((Not Buff_Ready) And (Not Waiting_timeout))
                Application.DoEvents()
            End While
            ' Stops the timer now that the exchange is over, so it does not keep running into the
            ' next call.
            tmrWaitingTimeout.Enabled = False
            If Buff_Ready Then
                ' A reply only counts if it contains '='. Every '=' is removed, so a reply "=ABC"
                ' comes back as "ABC".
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
        Catch ex As Exception
            Bus_Busy = False
            Return ""
        Finally
            ' Runs on every path, including exceptions, so the bus is always released when this
            ' method returns.
            Bus_Busy = False
        End Try
    End Function
    ''' <summary>
    ''' Asks for the logger's channel total with "ZCN?". It returns the reply without '=', or "" on
    ''' an unsupported protocol, a timeout or a reply lacking '='.
    ''' </summary>
    Public Function ReadTotalChannel(ByVal LoggerIndex As Long) As String
        Try
            Select Case m_ProtocolID
                Case 9, 11
                Case Else
                    Bus_Busy = False
                    Return ""
            End Select

            While Bus_Busy : Application.DoEvents() : End While
            Bus_Busy = True

            res_buffer = ""
            Waiting_timeout = False
            Buff_Ready = False
            tmrWaitingTimeout.Interval = 3000
            tmrWaitingTimeout.Enabled = True
            SPort.Write("$" & HexAddress(LoggerIndex) & "ZCN?" & vbCr)
            While ((Not Buff_Ready) And (Not Waiting_timeout))
                Application.DoEvents()
            End While
            ' Pauses with delay_ms(1000) after the reply or the timeout, before the timer is
            ' stopped and the reply is checked.
            delay_ms(1000)
            tmrWaitingTimeout.Enabled = False
            If Buff_Ready Then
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
        Catch ex As Exception
            Bus_Busy = False
            Return ""
        Finally
            Bus_Busy = False
        End Try
    End Function
    ''' <summary>
    ''' Reads the logger's version with the "V" command. _01V records whether a valid reply came
    ''' back.
    ''' </summary>
    Public Function ReadLoggerVersion(ByVal LoggerIndex As Long) As String
        Try
            Select Case m_ProtocolID
                Case 9, 11
                Case Else
                    ' _01V becomes False for every outcome except a reply containing '='. An
                    ' exception leaves _01V unchanged.
                    _01V = False
                    Bus_Busy = False
                    Return ""
            End Select

            While Bus_Busy : Application.DoEvents() : End While
            Bus_Busy = True

            res_buffer = ""
            Waiting_timeout = False
            Buff_Ready = False
            tmrWaitingTimeout.Interval = 3000
            tmrWaitingTimeout.Enabled = True
            SPort.Write("$" & HexAddress(LoggerIndex) & "V" & vbCr)
            While ((Not Buff_Ready) And (Not Waiting_timeout))
                Application.DoEvents()
            End While
            tmrWaitingTimeout.Enabled = False
            If Buff_Ready Then
                If res_buffer.Contains("=") Then
                    res_buffer = res_buffer.Replace("=", "")
                    Bus_Busy = False
                    _01V = True
                    Return res_buffer
                Else
                    _01V = False

                    Bus_Busy = False
                    Return ""
                End If
            Else
                _01V = False

                Bus_Busy = False
                Return ""
            End If
        Catch ex As Exception
            Bus_Busy = False
            Return ""
        Finally
            Bus_Busy = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the folder that holds the running application, which is the base for the temp and
    ''' data folders.
    ''' </summary>
    Public Function GetReceiveFolder() As String
        Return My.Application.Info.DirectoryPath
    End Function
    ''' <summary>
    ''' Starts a bulk log download for protocol 11 only. Any other protocol exits early and the
    ''' caller gets Nothing. On success the method returns Nothing too, with the four temp writers
    ''' open and the bus still claimed.
    ''' </summary>
    Public Function Read_All_Logs(ByVal logcountt As Integer) As String()
        m_Unread_Logs = logcountt

        Dim reg As Microsoft.Win32.RegistryKey
        Dim date1 As String = ""
        Dim time1 As String = ""
        Dim temps1 As String = ""
        Dim baudrate As Long = 0
        Dim Count As Long = 0
        Dim dumyArrayOfStrings() As String

        Dim fileStringList As New List(Of String)
        reg = Microsoft.Win32.Registry.LocalMachine
        Select Case m_ProtocolID
            Case 11
            Case Else
                Exit Function
        End Select
        ' Turns off SamplingTimer before the download. This method does not turn it back on.
        SamplingTimer.Enabled = False

        While Bus_Busy : Application.DoEvents() : End While
        Bus_Busy = True

        ' With no loggers configured, the bus is released and the result is a one-element array
        ' holding "".
        If Logger_Count <= 0 Then
            Bus_Busy = False

            ReDim Preserve dumyArrayOfStrings(0)
            dumyArrayOfStrings(0) = ""
            Return dumyArrayOfStrings

        End If
        res_buffer = ""
        Waiting_timeout = False
        Buff_Ready = False
        tmrWaitingTimeout.Interval = 3000
        tmrWaitingTimeout.Enabled = True
        'check folder path configured in registry
        Try
            'create folder path configured in registry
            m_datafolder = GetReceiveFolder() & "\" & GetRegKey("Software\Lordabex\AWS\Config", "WMOCode") & "\"
            ' Collapses doubled separators. A WMOCode value ending in "\", such as "X\", gives
            ' "...\X\\", which becomes "...\X\".
            m_datafolder = m_datafolder.Replace("\\", "\")
            If Not System.IO.Directory.Exists(m_datafolder) Then
                System.IO.Directory.CreateDirectory(m_datafolder)
            End If
            'define temp files path
            m_Temp_File = GetReceiveFolder() & "\" & GetRegKey("Software\Lordabex\AWS\Config", "WMOCode") & "\" & GetRegKey("Software\Lordabex\AWS\Config", "WMOCode") & "temp_" & Format(Now(), "yyyyMMdd_HHmm") & "00.txt"
            ' The temp file name is the WMOCode folder, WMOCode again, "temp_", the current time
            ' as yyyyMMdd_HHmm, and a literal "00.txt". Names therefore change once a minute, and
            ' the seconds are always 00.
            m_Temp_File = m_Temp_File.Replace("\\", "\")

            Dim lastStationDumpCloseDateAvg As Long = 0
            Try
                ' The AVG, MAX and MIN files use the same minute stamp as the main temp file. If
                ' building these paths fails, the error is logged and the old paths are kept.
                m_Temp_Fileavg = GetReceiveFolder() & "\" & GetRegKey("Software\Lordabex\AWS\Config", "WMOCode") & "\" & GetRegKey("Software\Lordabex\AWS\Config", "WMOCode") & "tempAVG_" & Format(Now(), "yyyyMMdd_HHmm") & "00.txt"
                m_Temp_Fileavg = m_Temp_Fileavg.Replace("\\", "\")
                m_Temp_Filemax = GetReceiveFolder() & "\" & GetRegKey("Software\Lordabex\AWS\Config", "WMOCode") & "\" & GetRegKey("Software\Lordabex\AWS\Config", "WMOCode") & "tempMAX_" & Format(Now(), "yyyyMMdd_HHmm") & "00.txt"
                m_Temp_Filemax = m_Temp_Filemax.Replace("\\", "\")
                m_Temp_Filemin = GetReceiveFolder() & "\" & GetRegKey("Software\Lordabex\AWS\Config", "WMOCode") & "\" & GetRegKey("Software\Lordabex\AWS\Config", "WMOCode") & "tempMIN_" & Format(Now(), "yyyyMMdd_HHmm") & "00.txt"
                m_Temp_Filemin = m_Temp_Filemin.Replace("\\", "\")

            Catch ex As Exception
                WriteLogs("GetLogs error for temps:" & ex.Message)
            End Try
        Catch ex As Exception
            WriteLogs("GetLogs error 00:" & ex.Message)
        End Try

        'open file
        Try
            ' The four writers are kept in fields and are not closed here. Opening a path that
            ' already exists replaces that file.
            srLogs = New System.IO.StreamWriter(m_Temp_File)
            srLogsAVG = New System.IO.StreamWriter(m_Temp_Fileavg)
            srLogsMAx = New System.IO.StreamWriter(m_Temp_Filemax)
            srLogsMIN = New System.IO.StreamWriter(m_Temp_Filemin)
        Catch ex As Exception
            ' Without its files the download is not started.
            WriteLogs("GetLogs error for files:" & ex.Message)
            ' The bus is released only on this failure path. The caller gets Nothing.
            Bus_Busy = False
            Exit Function
        End Try

        ' status is set before the command is written, so it is already in place when the logger
        ' answers.
        status = "WaitFor01ZResponse"
        WriteLogs("sending $01ZE24")
        ' Unlike the other commands, this frame uses a fixed "01" address and ends with CR LF.
        SPort.Write("$01ZE24" & vbCrLf)
        ' Bus_Busy is still True when this method returns. The timeout stays armed: a logger that
        ' does not answer releases the bus (tmrWaitingTimeout_Tick); each block stops it.

    End Function
    Public Function DeleteGarbageChars(ByVal strIn As String) As String
        Dim strOut As String = strIn
        Try
            ' Returns the text from the first '=' on, the '=' kept, since the record tags (=1, =2,
            ' =3) begin with it. For "01=ABC", pos is 2, and Mid from position 3 gives "=ABC". With
            ' no '=', pos is -1, Mid gets start 0 and throws, so the input comes back unchanged.
            Dim pos As Long = strIn.IndexOf("=")
            ' The length strIn.Length - pos covers everything from the '=' to the end. For
            ' "01=ABC", 6 - 2 = 4 characters are taken.
            strOut = Mid(strIn, pos + 1, strIn.Length - pos)
            Return (strOut)
        Catch ex As Exception
        End Try
        Return strOut
    End Function

    ''' <summary>
    ''' Runs GeneratetheodorLogs on a new thread. Join blocks the caller until the conversion
    ''' finishes. Nothing is returned explicitly, so the result is always 0.
    ''' </summary>
    Public Function Temp2RealValue(ByVal HexFullFileName As String, ByVal FileName As String) As Long
        Dim t1 As System.Threading.Thread
        t1 = New System.Threading.Thread(Sub()
                                             GeneratetheodorLogs(HexFullFileName, FileName)
                                         End Sub)
        t1.Start()
        t1.Join()

    End Function

    ''' <summary>
    ''' Reads the whole file, opened shared for reading, and splits it on CR LF. A file with fewer
    ''' than three lines makes arr_(2) throw, which is logged as "ReadLogs err2*". If the third line
    ''' is empty, the method jumps to leave_. Otherwise the only action is a log entry when the path
    ''' contains "MIN" or "MAX".
    ''' </summary>
    Public Overloads Function ReadLogs(ByVal RealFile As String, ByVal StationCode As String, ByRef errorlog As String)
        Try
            Dim sw As New FileStream(RealFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim sr As New StreamReader(sw)
            Dim s_ As String = ""
            s_ = sr.ReadToEnd
            sr.Close()
            Dim arr_() As String = Split(s_, vbCrLf)
            If arr_(2) = "" Then GoTo leave_
            Dim date1 As String = Format(System.DateTime.Now, "yyyy/MM/dd")
            Dim time1 As String = Format(System.DateTime.Now, "HH:mm")
            Dim temps1 As String = ""
            ' String.Contains ignores Option Compare Text, so this test is case-sensitive.
            If RealFile.Contains("MIN") Or RealFile.Contains("MAX") Then
                WriteLogs("RealFile.Contains(MIN or MAX)=" & RealFile)
            Else
            End If

leave_:

        Catch ex As Exception
            WriteLogs("ReadLogs err2*:" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Converts a raw log file into a fixed-width table written to FileName. Every column is padded
    ''' to 25 characters. The header holds the station codes and sensor names, and each data line
    ''' becomes one row.
    ''' </summary>
    Public Sub GeneratetheodorLogs(ByVal HexFullFileName As String, FileName As String)
        Dim InStream_ As FileStream = Nothing
        Try
            Dim line As String
            m_TempfileCreat = True

            ' FileShare.None locks the raw file for the whole conversion. FileMode.Create on the
            ' output replaces any earlier file.
            InStream_ = New FileStream(HexFullFileName, FileMode.Open, FileAccess.Read, FileShare.None)
            Dim OutStream_ As New FileStream(FileName, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
            Dim inFile_ As New StreamReader(InStream_)
            Dim outFile_ As New StreamWriter(OutStream_)
            Try
                Dim sensorsFullName As String
                Dim logArray As String()

                Dim StationCode As String
                Dim WMOCode As String
                'Write header lines
                Dim vendorStr As String = GetRegKey("Software\Lordabex\AWS\Config", "Vendor")
                Try
                    WMOCode = GetRegKey("Software\Lordabex\AWS\Config", "WMOCode")
                    StationCode = GetRegKey("Software\Lordabex\AWS\Config", "IKAOID")
                Catch ex As Exception

                End Try
                Dim split_ As Boolean = False
                Try

                    ' Space throws on a negative count. A code longer than 25 characters, or a
                    ' registry read that failed and left WMOCode as Nothing, therefore skips this
                    ' header line through the empty Catch.
                    outFile_.WriteLine(WMOCode.ToString & Space(25 - WMOCode.ToString.Length) & StationCode & Space(25 - StationCode.Length) & vendorStr & Space(25 - vendorStr.Length))

                Catch ex As Exception
                End Try

                Dim sensorsHeader_ = ""
                ' sensorsHeader is a comma-separated list. Each name becomes one 25-character
                ' column after the DATE and Time columns.
                Dim dummy_ As String() = Split(sensorsHeader, ",", , vbTextCompare)
                For i As Integer = 0 To dummy_.Count - 1
                    ' A sensor name longer than 25 characters is kept whole.
                    sensorsHeader_ += dummy_(i).PadRight(25)

                Next
                outFile_.Write("DATE" & Space(25 - "DATE".Length) & "Time" & Space(25 - "Time".Length) & sensorsHeader_)
                Try

                Catch ex As Exception

                End Try
                outFile_.WriteLine("")

                Dim h_ar() As String
                While Not inFile_.EndOfStream
                    line = inFile_.ReadLine
                    ' Stray CR and LF characters are stripped so that length checks and splitting
                    ' see only the record text.
                    line = line.Replace(vbLf, "")
                    line = line.Replace(vbCr, "")
                    ' The CSV copy receives the line before its tags are removed, because
                    ' createCSVfileAutoRaspberry removes the "=1" tag itself.
                    If line.Contains("=1") Then
                        ReDim Preserve h_ar(0)
                        h_ar(0) = line
                        createCSVfileAutoRaspberry(h_ar)
                    End If

                    line = line.Replace("=1", "")
                    line = line.Replace("=2", "")
                    line = line.Replace("=3", "")
                    ' The length becomes a string and is compared numerically with 17. Only lines
                    ' longer than 17 characters after tag removal become rows.
                    If Trim(line.Length) > 17 Then

                        sensorsFullName = line
                        ' A line whose first character has code 0 is skipped.
                        If Asc(Mid(line, 1, 1)) = 0 Then

                        Else
                            If sensorsFullName <> "" Then

                                '************************
                                'DATE
                                logArray = Split(sensorsFullName, ";")
                                ' Characters 1–6 of the first ';' field become "20" plus three
                                ' two-character groups joined by '/'. That is 10 characters plus
                                ' 15 spaces. The next write builds the time the same way from
                                ' characters 7–12: 8 characters plus 17 spaces.
                                outFile_.Write("20" + Mid(logArray(0), 1, 2) & "/" & Mid(logArray(0), 3, 2) & "/" & Mid(logArray(0), 5, 2) + Space(25 - Len(CStr(20) + Mid(logArray(0), 1, 2) & "/" & Mid(logArray(0), 3, 2) & "/" & Mid(logArray(0), 5, 2))))
                                '************************
                                outFile_.Write(Mid(logArray(0), 7, 2) & ":" & Mid(logArray(0), 9, 2) & ":" & Mid(logArray(0), 11, 2) + Space(25 - Len(Mid(logArray(0), 7, 2) & ":" & Mid(logArray(0), 9, 2) & ":" & Mid(logArray(0), 11, 2))))
                                '************************
                                'SENSORS
                                Dim i As Long
                                ' Writes fields 1 through UBound - 1, so the last field is not
                                ' written. For "T;1.26;1.25;" the loop covers i = 1 and i = 2.
                                ' Math.Round rounds half to even, so the values written are 1.3
                                ' and 1.2. Val turns text that is not a number into 0.
                                For i = 1 To UBound(logArray) - 1
                                    sensorsFullName = logArray(i)
                                    outFile_.Write(Math.Round(Val(logArray(i)), 1) & Space(25 - Len(Trim(CStr(Math.Round(Val(logArray(i)), 1))))))
                                Next
                                outFile_.WriteLine("")
                                ' DoEvents runs after each row during long conversions.
                                System.Windows.Forms.Application.DoEvents()
                            End If
                        End If
                    End If

                End While
            Catch ex As Exception
                ' A failure part-way through is logged. Rows already written are kept, because the
                ' writer is still flushed and closed below.
                WriteLogs("GeneratetheodorLogs error:" & ex.Message)
            End Try
            outFile_.Flush()
            outFile_.Close()
            OutStream_.Dispose()
            InStream_.Dispose()
            inFile_.Close()
            inFile_.Dispose()

        Catch ex As Exception
            ' An output file that cannot be made must not leave the raw file locked.
            If InStream_ IsNot Nothing Then InStream_.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Appends the given records as rows to a per-station CSV file. Each row holds a date, a time,
    ''' and the remaining fields separated by commas.
    ''' </summary>
    Private Sub createCSVfileAutoRaspberry(ByVal log As String())
        Dim ci As New System.Globalization.CultureInfo("en-US")

        Dim saveFileAutoPath As String = GetRegKey("Software\Lordabex\AWS\Config", "SaveLogsAutopath")
        ' When the SaveLogsAutopath registry value is unset or empty, files go to the application
        ' folder.
        If saveFileAutoPath = "" Or saveFileAutoPath = Nothing Then
            saveFileAutoPath = My.Application.Info.DirectoryPath
        End If

        ' Characters 3–8 of the first record name the file. Records that share those characters
        ' append to the same CSV.
        Dim stName As String = Mid(log(0), 3, 6)

        Dim fname As String = saveFileAutoPath & "\LordabexLogger" & stName & ".csv"
        ' Opened in append mode, so rows build up across calls.
        Dim sw As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(fname, True)

        Try
            Dim cellHeaderChar As Integer = -1
            Dim cellsHeaderValue As String = ""
            Dim logSplit_() As String

            For i = 0 To log.Count - 1
                If log(i) = Nothing Then Continue For

                log(i) = log(i).Replace("=1", "")
                ' Turns ';' into ',' so the fields become CSV columns. Each row is then built from
                ' log(0): the first field becomes "20yy/MM/dd" and "hh:mm:ss" columns, and every
                ' other field is followed by a comma, so each row ends with a trailing comma.
                log(i) = log(i).Replace(";", ",")
                logSplit_ = log(0).Split(",")
                cellsHeaderValue = "20" + Mid(logSplit_(0), 1, 2) & "/" & Mid(logSplit_(0), 3, 2) & "/" & Mid(logSplit_(0), 5, 2)
                cellsHeaderValue = cellsHeaderValue & "," + Mid(logSplit_(0), 7, 2) & ":" & Mid(logSplit_(0), 9, 2) & ":" & Mid(logSplit_(0), 11, 2) & ","
                Dim vv = ""
                vv = cellsHeaderValue
                For iii = 1 To logSplit_.Count - 1
                    vv += logSplit_(iii) & ","
                Next
                sw.Write(vv & vbCrLf)

            Next
            sw.Close()
            sw.Dispose()

            ' Points OpenFileDialog1 at the CSV just written.
            Me.OpenFileDialog1.Filter = "CSV Documents (*.CSV)|*.CSV|All Files (*.*)|*.*"
            Me.OpenFileDialog1.FilterIndex = 0
            Try
                OpenFileDialog1.InitialDirectory = fname
                OpenFileDialog1.FileName = fname
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Reads the description of one channel with the "B" command and the channel address. It
    ''' returns the reply without '=', or "" on an unsupported protocol, a timeout or a reply
    ''' lacking '='.
    ''' </summary>
    Public Function ReadChannelDiscription(ByVal LoggerIndex As Long, address As Long) As String
        Try
            Select Case m_ProtocolID
                Case 9, 11
                Case Else
                    Bus_Busy = False
                    Return ""
            End Select

            While Bus_Busy : Application.DoEvents() : End While
            Bus_Busy = True

            res_buffer = ""
            Waiting_timeout = False
            Buff_Ready = False
            ' The timeout here is 1000 ms, and it starts before the delay_ms(2000) pause that
            ' comes ahead of the wait loop.
            tmrWaitingTimeout.Interval = 1000
            tmrWaitingTimeout.Enabled = True
            SPort.Write("$" & HexAddress(LoggerIndex) & "B" & HexAddress(address) & vbCr)
            delay_ms(2000)
            While ((Not Buff_Ready) And (Not Waiting_timeout))
                Application.DoEvents()
            End While
            tmrWaitingTimeout.Enabled = False
            If Buff_Ready Then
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
        Catch ex As Exception
            Bus_Busy = False
            Return ""
        Finally
            Bus_Busy = False
        End Try
    End Function
    ''' <summary>
    ''' Sends the "L" command with the new name. The result is 0 when the reply contains "OK", 1 for
    ''' any other reply or an unsupported protocol, 2 when no reply arrives before the 3000 ms
    ''' timeout, and 3 on an exception. _01L is set True only for result 0 and False only for result
    ''' 1.
    ''' </summary>
    Public Function SetLoggerName(ByVal LoggerIndex As Long, Name As String) As Long

        'Set the name of the selected logger
        Try
            Select Case m_ProtocolID
                Case 9, 11
                Case Else
                    Bus_Busy = False
                    res_buffer = ""
                    Return 1
            End Select

            While Bus_Busy : Application.DoEvents() : End While
            Bus_Busy = True

            res_buffer = ""
            Waiting_timeout = False
            Buff_Ready = False
            tmrWaitingTimeout.Interval = 3000
            tmrWaitingTimeout.Enabled = True
            SPort.Write("$" & HexAddress(LoggerIndex) & "L" & Name & vbCr)
            While ((Not Buff_Ready) And (Not Waiting_timeout))
                Application.DoEvents()
            End While

            tmrWaitingTimeout.Enabled = False
            If Buff_Ready Then
                If res_buffer.Contains("OK") Then
                    Bus_Busy = False
                    _01L = True
                    Return 0
                Else
                    _01L = False

                    Bus_Busy = False
                    Return 1
                End If
            Else
                Bus_Busy = False

                Return 2

            End If
        Catch ex As Exception
            Bus_Busy = False
            res_buffer = ""
            Return 3
        Finally
            Bus_Busy = False
            ' res_buffer is cleared on every exit, so the reply text is not kept after the call.
            res_buffer = ""
        End Try
    End Function

    ''' <summary>
    ''' Sends the "K" command with the serial number. It uses the same result codes as
    ''' SetLoggerName: 0 for "OK", 1 for another reply or an unsupported protocol, 2 for a timeout,
    ''' and 3 for an exception. _01K is set True only for result 0 and False only for result 1.
    ''' </summary>
    Public Function SetLoggerSerial(ByVal LoggerIndex As Long, serial As String) As Long
        Try
            Select Case m_ProtocolID
                Case 9, 11
                Case Else
                    Bus_Busy = False
                    res_buffer = ""
                    Return 1
            End Select

            While Bus_Busy : Application.DoEvents() : End While
            Bus_Busy = True

            res_buffer = ""
            Waiting_timeout = False
            Buff_Ready = False
            tmrWaitingTimeout.Interval = 3000
            tmrWaitingTimeout.Enabled = True
            SPort.Write("$" & HexAddress(LoggerIndex) & "K" & serial & vbCr)
            While ((Not Buff_Ready) And (Not Waiting_timeout))
                Application.DoEvents()
            End While

            tmrWaitingTimeout.Enabled = False
            If Buff_Ready Then
                If res_buffer.Contains("OK") Then
                    Bus_Busy = False
                    _01K = True
                    Return 0
                Else
                    _01K = False

                    Bus_Busy = False
                    Return 1
                End If
            Else
                Bus_Busy = False

                Return 2

            End If
        Catch ex As Exception
            Bus_Busy = False
            res_buffer = ""
            Return 3
        Finally
            Bus_Busy = False
            res_buffer = ""
        End Try
    End Function
End Class
