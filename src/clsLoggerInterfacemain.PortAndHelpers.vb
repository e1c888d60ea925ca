' Provides the helpers a data-logger configurator uses around its serial link: it builds and
' parses framed byte messages, checks that a device answers, converts hex digits, bit strings and
' date/time values into device formats, and writes logs. IsConnected sends the frame from the
' parameterless Encoder and waits for a reply. It then stores the source address from the decoded
' reply in _DeviceID, which every frame built afterwards carries. Both WriteLogs overloads share
' the busy_logfile flag so that only one of them appends to a log file at a time. Settings such as
' logging paths, switches and the last read-out time come from CA or from GetRegKey.
Option Compare Text
Option Explicit On
Imports System.IO.Ports
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Microsoft.Win32
Partial Public Class clsLoggerInterfacemain
    Public CommandType As Byte = &H0
    ''' <summary>
    ''' The upper bound is 1024000, so the buffer holds 1,024,001 bytes.
    ''' </summary>
    Public TempRecive(1024000) As Byte
    Public TempSendArray As New List(Of Byte)
    Public TempConverter As New List(Of Byte)

    Public DataLoggreIDs As New List(Of Integer)
    Public DalaLoggerTypes As New List(Of String)

    Public WithEvents SPort As New IO.Ports.SerialPort
    Public WithEvents SamplingTimer As New System.Timers.Timer
    Public WithEvents tmrWaitingTimeout As New System.Timers.Timer
    Public WithEvents tmrIdelCounter As New System.Timers.Timer
    ' Mono never raises SPort.DataReceived, so there this timer hands the waiting bytes to its handler.
    Public WithEvents tmrMonoReceive As New System.Timers.Timer(5) With {.AutoReset = False, .Enabled = Type.GetType("Mono.Runtime") IsNot Nothing}

    Public Lufft_Module_List As New List(Of clsModule_Details)
    Public Channels_Active As Byte = 0

    ''' <summary>
    ''' Supplies every configuration value read here: the last read-out time, the logging switches,
    ''' the logging path and the WMO code.
    ''' </summary>
    Dim CA As New clsConfigAccess

    ''' <summary>
    ''' Used as a lock by both WriteLogs overloads: each waits while it is set, sets it, and clears
    ''' it in a Finally block.
    ''' </summary>
    Dim busy_logfile As Boolean = False
    Dim last_readout_log As String = ""

    ''' <summary>
    ''' Takes the character code of one hex digit ('0'-'9', 'A'-'F' or 'a'-'f') and returns its
    ''' 4-bit binary text; for example &amp;H41 ('A') and &amp;H61 ('a') both give "1010". Any other
    ''' code returns "".
    ''' </summary>
    Public Function HexNibleToBin(ByVal intHex As Integer) As String

        Dim RetBinStr As String = ""
        intHex = intHex



        If intHex = &H30 Then
            RetBinStr = "0000"
        ElseIf intHex = &H31 Then
            RetBinStr = "0001"
        ElseIf intHex = &H32 Then
            RetBinStr = "0010"
        ElseIf intHex = &H33 Then
            RetBinStr = "0011"
        ElseIf intHex = &H34 Then
            RetBinStr = "0100"
        ElseIf intHex = &H35 Then
            RetBinStr = "0101"
        ElseIf intHex = &H36 Then
            RetBinStr = "0110"
        ElseIf intHex = &H37 Then
            RetBinStr = "0111"
        ElseIf intHex = &H38 Then
            RetBinStr = "1000"
        ElseIf intHex = &H39 Then
            RetBinStr = "1001"
        ElseIf intHex = &H41 Then
            RetBinStr = "1010"
        ElseIf intHex = &H42 Then
            RetBinStr = "1011"
        ElseIf intHex = &H43 Then
            RetBinStr = "1100"
        ElseIf intHex = &H44 Then
            RetBinStr = "1101"
        ElseIf intHex = &H45 Then
            RetBinStr = "1110"
        ElseIf intHex = &H46 Then
            RetBinStr = "1111"
        ElseIf intHex = &H61 Then
            RetBinStr = "1010"
        ElseIf intHex = &H62 Then
            RetBinStr = "1011"
        ElseIf intHex = &H63 Then
            RetBinStr = "1100"
        ElseIf intHex = &H64 Then
            RetBinStr = "1101"
        ElseIf intHex = &H65 Then
            RetBinStr = "1110"
        ElseIf intHex = &H66 Then
            RetBinStr = "1111"
        End If

        Return RetBinStr
    End Function

    ''' <summary>
    ''' Reads the first eight characters as bits, most significant first, with weights 128 down to
    ''' 1; "00000101" gives 5. A missing or non-digit character counts as 0 through Val, so a short
    ''' string acts as if padded with zeros on the right.
    ''' </summary>
    Public Function ByteBinToUnsignedDec(ByVal strBits As String) As Byte

        Dim I, tmp As Byte

        Dim strBitsLocal As String = strBits

        ByteBinToUnsignedDec = 0
        tmp = &H80
        For I = 1 To 8
            ByteBinToUnsignedDec = CByte(ByteBinToUnsignedDec + tmp * Val(Mid(strBitsLocal, I, 1)))
            tmp = tmp / 2
        Next I
    End Function

    ''' <summary>
    ''' Treats up to 23 characters as fraction bits with weights 0.5, 0.25, 0.125 and so on, so "1"
    ''' gives 0.5, "01" gives 0.25 and the result stays below 1.
    ''' </summary>
    Public Function FracByteBinToUnsignedDec(ByVal strFracBin As String) As Single

        Dim I As Byte
        Dim tmp As Single

        FracByteBinToUnsignedDec = 0
        tmp = 0.5
        For I = 1 To 23
            FracByteBinToUnsignedDec = FracByteBinToUnsignedDec + tmp * Val(Mid(strFracBin, I, 1))
            tmp = tmp / 2
        Next I
    End Function


    ''' <summary>
    ''' Expects DateString as "yyyy/MM/dd" and TimeString as "HH:mm", and turns each field into
    ''' Chr(28 + value). The output order is day, month, two-digit year, hour, minute, whatever the
    ''' variable names say. For example, a minute of 30 becomes Chr(58) and a day of 15 becomes
    ''' Chr(43).
    ''' </summary>
    Public Function ConvDateTimeToThiesCoding(ByVal DateString As String, ByVal TimeString As String) As String
        Dim UnitDigit As Long
        Dim TensDigit As Long
        Dim HundredDigit As Long
        Dim MonthDigit As Long
        Dim YearDigit As Long
        Dim RetStr As String

        UnitDigit = 28 + Val(Mid(TimeString, 4, 2))
        TensDigit = 28 + Val(Mid(TimeString, 1, 2))
        HundredDigit = 28 + Val(Mid(DateString, 3, 2))
        MonthDigit = 28 + Val(Mid(DateString, 6, 2))
        YearDigit = 28 + Val(Mid(DateString, 9, 2))

        RetStr = Chr(YearDigit) + Chr(MonthDigit) + Chr(HundredDigit) + Chr(TensDigit) + Chr(UnitDigit)
        Return RetStr
    End Function

    ''' <summary>
    ''' Converts the stored LASTREADOUT text to a DateTime by implicit conversion. An empty value, a
    ''' read error or text that can't be parsed falls back to midnight of the current day.
    ''' </summary>
    Public Function GetLastReadOutRecordFromThies() As DateTime
        Dim LastToDate As String = ""
        Dim LastToDateTme As DateTime
        Try
            LastToDate = CA.GetConfigItem("Software\Lordabex\AWS\Config", "LASTREADOUT")
            If Trim(LastToDate) <> "" Then

                LastToDateTme = LastToDate
            Else

                LastToDateTme = Format(Now, "yyyy/MM/dd") + " " + "00:00"
            End If
        Catch ex As Exception
            LastToDateTme = Format(Now, "yyyy/MM/dd") + " " + "00:00"
        End Try
        Return LastToDateTme
    End Function

    Public Function GetNextDateTimePointerForThies() As String
        Dim LastToDate As DateTime


        Try
            LastToDate = GetLastReadOutRecordFromThies()
        Catch ex As Exception
        End Try

        Try
            ' Moves one minute past the last record, so 23:59 rolls over to 00:00 of the next day
            ' before encoding.
            LastToDate = LastToDate.AddMinutes(1)
        Catch ex As Exception
        End Try

        Return ConvDateTimeToThiesCoding(Format(LastToDate, "yyyy/MM/dd"), Format(LastToDate, "HH:mm"))
    End Function

    Public Sub WriteLogs(ByVal log As String)

        Dim strPath As String = ""

        ' Waits, while still pumping UI messages, until the other logging call releases the file.
        While busy_logfile
            Application.DoEvents()
        End While
        busy_logfile = True

        strPath = Format(Now(), "yyyyMMdd")

        Try
            If Not System.IO.Directory.Exists(My.Application.Info.DirectoryPath & "/" & strPath) Then
                System.IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "/" & strPath)
            End If

            Try
                ' Appends to a per-day file inside a per-day folder under the application
                ' directory. If the write fails, the error message goes to a separate error file
                ' for that day.
                Dim objWriter As New System.IO.StreamWriter(My.Application.Info.DirectoryPath & "/" & strPath & "\" & "JalbetecLoggerConfigurator" & Format(Now(), "yyyy_MM_dd") & ".txt", True)
                objWriter.WriteLine(Format(Now(), "yyyy/MM/dd HH:mm:ss") & ":" & log)
                objWriter.Close()
            Catch ex As Exception
                Try
                    Dim objWriter As New System.IO.StreamWriter(My.Application.Info.DirectoryPath & "/" & strPath & "\" & "JalbetecLoggerConfiguratorLog_Error_" & Format(Now(), "yyyy_MM_dd") & ".txt", True)
                    objWriter.WriteLine(Format(Now(), "yyyy/MM/dd HH:mm:ss") & ":" & "JalbetecLoggerConfigurator: " & ex.Message, "Error_Log")
                    objWriter.Close()
                Catch ex2 As Exception
                End Try
            End Try
        Finally
            busy_logfile = False
        End Try
    End Sub

    Public Sub usp_tblLogs_Insert(ByVal WMOcode As String, ByVal ComponentName As String, ByVal LogSubjectName As String, ByVal strDateTime As String, ByVal LogTypeName As String, ByVal Description As String)
        Try
            ' The insert runs only when EVENTLOGMAINSERVICE is true. Any failure, including
            ' reading the setting, is swallowed, so logging never stops the caller.
            If CA.GetConfigItem("Software\Lordabex\AWS\Config", "EVENTLOGMAINSERVICE") = True Then
                Try
                    Dim cmd As New SqlCommand
                    ' Using closes the connection on a failed call too.
                    Using Con As New SqlConnection

                    Con.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "OBSDBConnectionString")
                    cmd.Connection = Con
                    ' Fully qualified because the class field CommandType (a Byte) would otherwise
                    ' be picked instead of the enum.
                    cmd.CommandType = Data.CommandType.StoredProcedure
                    ' A timeout of 0 lets the stored procedure run with no time limit.
                    cmd.CommandTimeout = 0
                    Con.Open()
                    cmd.CommandText = "usp_tblLogs_Insert"
                    cmd.Parameters.AddWithValue("@WMOCode", WMOcode)
                    cmd.Parameters.AddWithValue("@DateTime", strDateTime)
                    cmd.Parameters.AddWithValue("@ComponentName", ComponentName)
                    cmd.Parameters.AddWithValue("@LogSubjectName", LogSubjectName)
                    cmd.Parameters.AddWithValue("@LogTypeName", LogTypeName)
                    cmd.Parameters.AddWithValue("@Description", Description)

                    cmd.ExecuteNonQuery()

                    Con.Close()
                    End Using
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads under HKEY_LOCAL_MACHINE and returns the raw registry object, so callers receive
    ''' whatever type the value is stored as.
    ''' </summary>
    Public Function GetRegKey(ByVal KeyAddress As String, ByVal DataName As String) As Object
        Try
            Dim RegKey As RegistryKey
            Dim BaseRegKey As RegistryKey
            Dim ret As Object

            BaseRegKey = Registry.LocalMachine
            ' Opens the key for reading, which needs no write access under HKLM. A missing key or
            ' value, or any error, returns "".
            RegKey = BaseRegKey.OpenSubKey(KeyAddress)
            ret = RegKey.GetValue(DataName)
            If (ret Is Nothing) Then
                ret = ""
            End If
            RegKey.Close()
            BaseRegKey.Close()
            Return ret
        Catch ex As Exception
            Return ""
        End Try
    End Function


    Public Sub WriteLogs(ByVal log As String, ByVal ShowDatetime As Boolean, ByVal LOGTYPENAME As String)

        Dim strPath As String = ""
        ' When MAINLoggingEnabled is false, no file is written, but the database insert after the
        ' block is still attempted.
        If CA.GetConfigItem("Software\Lordabex\AWS\Config", "MAINLoggingEnabled") = True Then

            While busy_logfile
                Application.DoEvents()
            End While
            busy_logfile = True

            strPath = Format(Now(), "yyyyMMdd")

            Try
                ' LoggingPath is joined directly to the yyyyMMdd folder name, so it must end with
                ' a path separator.
                If Not System.IO.Directory.Exists(CA.GetConfigItem("Software\Lordabex\AWS\Config", "LoggingPath") & strPath) Then
                    System.IO.Directory.CreateDirectory(CA.GetConfigItem("Software\Lordabex\AWS\Config", "LoggingPath") & strPath)
                End If
                Try
                    Dim objWriter As New System.IO.StreamWriter(CA.GetConfigItem("Software\Lordabex\AWS\Config", "LoggingPath") & strPath & "\" & "LordabexLoggerConfgurator_Port_" & Format(Now(), "yyyy_MM_dd") & ".txt", True)
                    If ShowDatetime Then
                        objWriter.WriteLine(Format(Now(), "yyyy/MM/dd HH:mm:ss") & ":" & log)
                    Else
                        ' Without a timestamp the text is written with no line break, so several
                        ' calls can build one line.
                        objWriter.Write(log)
                    End If
                    objWriter.Close()
                Catch ex As Exception
                    Try
                        Dim objWriter As New System.IO.StreamWriter(CA.GetConfigItem("Software\Lordabex\AWS\Config", "LoggingPath") & strPath & "\" & "LordabexLoggerConfgurator_Port_Log_Error_" & Format(Now(), "yyyy_MM_dd") & ".txt", True)
                        If ShowDatetime Then
                            objWriter.WriteLine(Format(Now(), "yyyy/MM/dd HH:mm:ss") & ":" & "LordabexLoggerConfgurator_Port: " & ex.Message, "Error_Log")
                        Else
                            objWriter.WriteLine(ex.Message)
                        End If
                        objWriter.Close()
                    Catch ex2 As Exception

                    End Try
                End Try

            Finally
                busy_logfile = False
            End Try
        End If
        Try
            ' Runs whether file logging is on or off; usp_tblLogs_Insert itself decides from
            ' EVENTLOGMAINSERVICE whether anything is stored.
            usp_tblLogs_Insert(CA.GetConfigItem("Software\Lordabex\AWS\Config", "WMOCode"), "LordabexLoggerConfgurator", "LordabexLoggerConfgurator_Port", Now.ToString("yyyy/MM/dd HH:mm:ss"), LOGTYPENAME, log)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Maps a sensor ID given as hex text to a measurement name and returns "???" for unknown IDs.
    ''' Option Compare Text makes the match case-insensitive, so "ce" finds the "CE" case.
    ''' </summary>
    Public Function SensorID2Name(ByVal SID As String) As String
        Select Case SID
            Case "92", "93", "94", "99"
                Return "Temperature"
            Case "10", "11", "12", "14", "16", "17", "18", "19", "1C", "1F", "25", "CE", "E1", "15", "3B"
                Return "Wind Speed"
            Case "27", "28", "29", "2A", "2B", "2C", "CF", "E0"
                Return "Wind Direction"
            Case "30", "31", "32", "36"
                Return "Precipitation"
            Case "80", "83"
                Return "Rel. Humidity"
            Case "40", "41", "42", "48"
                Return "Radiation"
            Case "A0", "A1", "A2", "A3", "A4", "A5", "A6", "A7", "A8", "A9", "AA", "AB", "AC", "AD", "AE", "B6", "B7", "AF"
                Return "Air Pressure"
            Case "61", "64"
                Return "Battery Volt."
            Case "62", "65"
                Return "Battery Curr."
            Case "35", "37", "38"
                Return "Evaporation"
            Case "9A"
                Return "Dry Bulb"
            Case "9B"
                Return "Wet Bulb"
            Case "87"
                Return "Soil Moisture"
            Case "FC"
                Return "Visibility"
            Case Else
                Return "???"
        End Select
    End Function

    ''' <summary>
    ''' XORs the character codes of the whole string and formats the result in decimal with at least
    ''' three digits: "AB" gives 65 Xor 66 = 3, so "003". An empty string gives "000".
    ''' </summary>
    Public Function CheckSumGen(ByVal strIn As String) As String
        Dim I As Long
        Dim CheckSum As Long
        Dim MaxLen As Long

        CheckSum = 0
        MaxLen = Len(strIn)
        For I = 1 To MaxLen
            CheckSum = CheckSum Xor Asc(Mid(strIn, I, 1))
        Next I
        CheckSumGen = Format(CheckSum, "00#")
    End Function

    ''' <summary>
    ''' Sends one character at a time with a 300 ms pause after each, so a 10-character string
    ''' blocks the caller for about 3 seconds.
    ''' </summary>
    Public Sub write_slow(ByVal strIn As String)
        Dim I As Long
        Dim intLenStrIn As Long
        intLenStrIn = Len(strIn)
        For I = 1 To intLenStrIn
            SPort.Write(Mid(strIn, I, 1))
            delay_ms(300)
        Next I

    End Sub

    ''' <summary>
    ''' Finds the last digit character and returns everything up to it, so "12.5mm" gives "12.5". A
    ''' string with no digit, or an empty string, leaves k at 0 and returns "".
    ''' </summary>
    Public Function Get_Numeric_Part(ByVal strIn As String) As String
        Dim I As Long
        Dim k As Long
        Dim intLenStrIn As Long

        intLenStrIn = strIn.Length
        For I = intLenStrIn To 1 Step -1
            If IsNumeric(Mid(strIn, I, 1)) Then
                k = I
                Exit For
            End If
        Next I
        Return Mid(strIn, 1, k)

    End Function

    ''' <summary>
    ''' Set from the reply in IsConnected and placed as the address byte in each frame that both
    ''' Encoder overloads build.
    ''' </summary>
    Private _DeviceID As Byte = 0

    Private Old_LogID As Long = -1
    ''' <summary>
    ''' Makes up to three attempts, each with a 4-second timeout, so an absent device blocks for
    ''' about 12 seconds. Each attempt clears Buff_Ready, Waiting_timeout and LastIndex before
    ''' sending, then pumps UI messages until one of the two flags is set.
    ''' </summary>
    Public Function IsConnected() As Boolean
        Dim Cnt As Byte
        For Cnt = 1 To 3
            Threading.Thread.Sleep(50)
            Waiting_timeout = False

            tmrWaitingTimeout.Interval = 4000
            Buff_Ready = False
            LastIndex = 0
            tmrWaitingTimeout.Enabled = True
            SPort.Write(Encoder, 0, Encoder.Length)
            While ((Waiting_timeout = False) And (Buff_Ready = False))
                Application.DoEvents()
            End While
            If Buff_Ready Then
                ' The reply's source address becomes the device ID for later frames.
                Dim Snp As SNAP = Decoder(s_bytes)
                _DeviceID = Snp.SAB1(1)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Splits a frame by byte position: 0 sync, 1-2 header, 3-4 destination, 5-6 source, last byte
    ''' checksum. The bytes in between are passed to Set_DB1 from the end backward. It needs at
    ''' least eight bytes; with exactly eight the data loop does not run.
    ''' </summary>
    Public Function Decoder(ByVal Inp() As Byte) As SNAP
        Dim Snp As New SNAP
        Snp.SYNC = Inp(0)
        Snp.HDB2 = Inp(1)
        Snp.HDB1 = Inp(2)
        Snp.Set_DAB1(Inp(3))
        Snp.Set_DAB1(Inp(4))
        Snp.Set_SAB1(Inp(5))
        Snp.Set_SAB1(Inp(6))
        For I As Integer = Inp.Length - 2 To 7 Step -1
            Snp.Set_DB1(Inp(I))
        Next
        Snp.Check_Sum = Inp(Inp.Length - 1)
        Return Snp
    End Function

    ''' <summary>
    ''' Builds sync &amp;H54, then &amp;HA0 + ActRequest, then a length byte: &amp;H20 + n for 0 to
    ''' 8 bytes, &amp;H29 to &amp;H2E for 16 to 512, and &amp;H2F for any other length. Next come
    ''' &amp;H00, _DeviceID, &amp;HFF &amp;HFF and the data. An ActRequest above &amp;H5F makes
    ''' CByte overflow.
    ''' </summary>
    Public Function Encoder(ByVal Data() As Byte, Optional ByVal ActRequest As Byte = 0) As Byte()
        Dim Frame As New List(Of Byte)
        Frame.Add(&H54)
        Frame.Add(CByte(&HA0 + ActRequest))
        Select Case Data.Length
            Case 0
                Frame.Add(&H20)
            Case 1
                Frame.Add(&H21)
            Case 2
                Frame.Add(&H22)
            Case 3
                Frame.Add(&H23)
            Case 4
                Frame.Add(&H24)
            Case 5
                Frame.Add(&H25)
            Case 6
                Frame.Add(&H26)
            Case 7
                Frame.Add(&H27)
            Case 8
                Frame.Add(&H28)
            Case 16
                Frame.Add(&H29)
            Case 32
                Frame.Add(&H2A)
            Case 64
                Frame.Add(&H2B)
            Case 128
                Frame.Add(&H2C)
            Case 256
                Frame.Add(&H2D)
            Case 512
                Frame.Add(&H2E)
            Case Else
                Frame.Add(&H2F)
        End Select
        Frame.Add(&H0)
        Frame.Add(_DeviceID)
        Frame.Add(&HFF)
        Frame.Add(&HFF)
        Dim Sum As Integer
        Dim HexSum As String
        For Each DataByte As Byte In Data
            Frame.Add(DataByte)
        Next
        Sum = 0
        For Each FrameByte As Byte In Frame
            Sum = Sum + FrameByte
        Next
        ' The checksum covers every byte except the sync byte. Those bytes always add up to at
        ' least &H2BE, so the hex text has enough digits for the two-digit substring.
        Sum = Sum - &H54
        HexSum = Sum.ToString("X").Trim
        ' Keeping the last two hex digits is the sum modulo 256.
        Sum = CInt(Val("&H" + HexSum.Substring(HexSum.Length - 2)))
        Frame.Add(CByte(Sum))
        Return Frame.ToArray
    End Function

    ''' <summary>
    ''' Builds the fixed probe frame, a header announcing one data byte followed by &amp;H18. With
    ''' _DeviceID 0 the sum after the sync byte is &amp;H2D7, so the checksum byte is &amp;HD7.
    ''' </summary>
    Public Function Encoder() As Byte()
        Dim Frame As New List(Of Byte)
        Frame.Add(&H54)
        Frame.Add(&HA0)
        Frame.Add(&H21)
        Frame.Add(&H0)
        Frame.Add(_DeviceID)
        Frame.Add(&HFF)
        Frame.Add(&HFF)
        Frame.Add(&H18)
        Dim Sum As Integer = 0
        Dim HexSum As String
        For Each FrameByte As Byte In Frame
            Sum = Sum + FrameByte
        Next
        Sum = Sum - &H54
        HexSum = Sum.ToString("X").Trim
        Sum = CInt(Val("&H" + HexSum.Substring(HexSum.Length - 2)))
        Frame.Add(CByte(Sum))
        Return Frame.ToArray
    End Function

#Region "Data Loggers Command"
    ''' <summary>
    ''' Reset to 0 by IsConnected before each probe is sent.
    ''' </summary>
    Dim LastIndex As Integer = 0

    Public dataloggers As New List(Of LOGGER)

    Dim m_auto_sample As Boolean = False

    Dim blnTimeout As Boolean = False
    Dim Bus_Busy As Boolean = False

    Dim m_Data_Persent As Byte = 0
    Dim m_Bloack_Counter As Long = 0

    Public m_TempfileCreat As Boolean = False

#End Region


End Class
