' Builds and parses serial command frames for several logger protocols and reads values and sensor
' lists from data files in folders. The TROPOS coder turns byte buffers into SNAP frames and back,
' using an additive checksum. The Lufft coder appends a 16-bit byte sum to a command. Each bus
' command resets the shared flags Buff_Ready, Waiting_timeout and LastIndex, sets CommandType,
' starts tmrWaitingTimeout and writes to SPort. It then spins on Application.DoEvents until code
' elsewhere in the class sets one of the two flags, and afterwards reads TempRecive or res_buffer.
' Option Compare Text makes = and Like case-insensitive, but String.Contains and String.Replace
' stay case-sensitive.
Option Compare Text

Imports System.IO
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Timers

Partial Public Class clsLoggerInterfacemain




    ''' <summary>
    ''' Splits a buffer into SNAP frames. Example: 54 A0 h d1 d2 s1 s2 x y c 54 A0 … becomes TemInp2
    ''' = h d1 d2 s1 s2 x y c 54 A0 …, where the next SYNC is found at i=8. That gives
    ''' FravmeTerminatorIndex 6, so y and then x go to Set_DB1, c is skipped, and the loop restarts
    ''' on 54 A0 ….
    ''' </summary>
    Public Function TROPOS_Decoder(Inp As Byte()) As List(Of SNAP)
        Dim rst As New List(Of SNAP)
        Try
            Dim FravmeTerminatorIndex As Integer

            ' Each pass peels one frame off the front of Inp, and the loop continues only
            ' while the rest starts with SYNC &H54 and HDB2 &HA0. Because of And, both Inp(0)
            ' and Inp(1) are read, so input shorter than two bytes throws and the Catch
            ' returns the frames decoded so far.
            Do While (Inp(0) = &H54 And Inp(1) = &HA0)

                ' TemInp2 is the frame without SYNC and HDB2. Indices 0 to 4 are the header bytes,
                ' and data starts at index 5.
                Dim TemInp2(0 To Inp.Length - 3) As Byte
                Array.ConstrainedCopy(Inp, 2, TemInp2, 0, Inp.Length - 2)
                Dim Tempsnap As New SNAP
                With Tempsnap
                    .SYNC = &H54
                    .HDB2 = &HA0

                    .HDB1 = TemInp2(0)
                    .Set_DAB1(TemInp2(1))
                    .Set_DAB1(TemInp2(2))
                    .Set_SAB1(TemInp2(3))
                    .Set_SAB1(TemInp2(4))

                    FravmeTerminatorIndex = 0
                    ' The search starts at 5 so header bytes are never taken for a SYNC, and it
                    ' stops at Length-2 so that i+1 stays in range. A match always gives i ≥ 5, so
                    ' the index is at least 3, and 0 can only mean no further frame was found.
                    For i As Integer = 5 To TemInp2.Length - 2
                        ' The next frame may have HDB2 A0, A1 or A2. The Do condition only
                        ' continues on A0, so a remainder starting with 54 A1 or 54 A2 ends
                        ' decoding.
                        If (TemInp2(i) = &H54 And (TemInp2(i + 1) = &HA0 Or TemInp2(i + 1) = &HA1 Or TemInp2(i + 1) = &HA2)) Then
                            FravmeTerminatorIndex = i - 2
                            Exit For
                        End If
                    Next

                    If (FravmeTerminatorIndex <> 0) Then

                        ' Data bytes are passed last to first. The byte just before the next SYNC
                        ' (i-1) is excluded. If the index is below 5, the body never runs and the
                        ' frame carries no data.
                        For i As Integer = FravmeTerminatorIndex To 5 Step -1
                            .Set_DB1(TemInp2(i))
                        Next

                        .Calculate_Check_sum()
                        rst.Add(Tempsnap)
                        ' The new Inp holds TemInp2 from the next SYNC onward:
                        ' Length-FravmeTerminatorIndex-2 bytes. ReDim rebinds only the ByVal
                        ' parameter, so the caller's array is not changed.
                        ReDim Inp(0 To TemInp2.Length - FravmeTerminatorIndex - 3)
                        For i As Integer = FravmeTerminatorIndex + 2 To TemInp2.Length - 1
                            Inp(i - (FravmeTerminatorIndex + 2)) = TemInp2(i)
                        Next
                    Else

                        ' In the last frame the final byte is skipped, like byte i-1 above.
                        For i As Integer = TemInp2.Length - 2 To 5 Step -1
                            .Set_DB1(TemInp2(i))
                        Next

                        .Calculate_Check_sum()
                        rst.Add(Tempsnap)
                        ' Three zero bytes make Inp(0) differ from &H54, which ends the loop.
                        ReDim Inp(0 To 2)
                    End If
                End With
            Loop
            Return rst
        Catch ex As Exception
            ' A truncated frame (fewer than five bytes after SYNC and HDB2) lands here; the
            ' frames before it are kept.
            Return rst
        End Try

    End Function

    ''' <summary>
    ''' Builds SYNC, HDB2, a length code, sub-address 0, the device ID, two 255 sub-address bytes,
    ''' the data and a one-byte checksum.
    ''' </summary>
    Public Function TROPOS_Encoder(Data As Byte(), Optional ActRequest As Byte = 0) As Byte()
        Dim rst As New List(Of Byte)
        rst.Add(&H54) 'SYNC
        ' &HA0 + ActRequest is an Integer. Any ActRequest above 95 exceeds 255 and raises
        ' OverflowException when it is added as a Byte.
        rst.Add(&HA0 + ActRequest) 'HDB2 = A0
        ' Lengths 0 to 8 map to &H20 + length, and 16 to 512 map to &H29 to &H2E. Any other
        ' length, such as 10, gets &H2F, yet all its bytes are still appended.
        Select Case Data.Length
            Case 0
                rst.Add(&H20)
            Case 1
                rst.Add(&H21)
            Case 2
                rst.Add(&H22)
            Case 3
                rst.Add(&H23)
            Case 4
                rst.Add(&H24)
            Case 5
                rst.Add(&H25)
            Case 6
                rst.Add(&H26)
            Case 7
                rst.Add(&H27)
            Case 8
                rst.Add(&H28)
            Case 16
                rst.Add(&H29)
            Case 32
                rst.Add(&H2A)
            Case 64
                rst.Add(&H2B)
            Case 128
                rst.Add(&H2C)
            Case 256
                rst.Add(&H2D)
            Case 512
                rst.Add(&H2E)
            Case Else
                rst.Add(&H2F)

        End Select

        rst.Add(0) 'Destination Sub-Address

        rst.Add(Tropos.DeviceID)

        rst.Add(255) 'Source Sub-Address
        rst.Add(255) 'Source Sub-Address


        For Each b As Byte In Data
            rst.Add(b)
        Next
        Dim CheckSum As Integer = 0
        For Each b As Byte In rst
            CheckSum += b
        Next
        ' Removing SYNC makes the checksum the sum of every byte from HDB2 onward.
        CheckSum -= &H54

        Dim HexCheckSum As String = CheckSum.ToString("X").Trim
        ' Keeping the last two hex digits is the sum modulo 256, so 0x1A3 gives "1A3" and then
        ' 0xA3. HDB2 alone is at least 0xA0, so the hex string always has two or more digits.
        CheckSum = Val("&H" & HexCheckSum.Substring(HexCheckSum.Length - 2))
        rst.Add(CheckSum)

        Return rst.ToArray
    End Function
    ''' <summary>
    ''' Fixed request with length code &amp;H21 and the single data byte &amp;H18. The constant
    ''' bytes sum to 0x2D7, so the checksum is (0xD7 + DeviceID) mod 256; for example, DeviceID 1
    ''' gives D8.
    ''' </summary>
    Public Function TROPOS_Encoder() As Byte()


        Dim rst As New List(Of Byte)
        rst.Add(&H54) 'SYNC
        rst.Add(&HA0) 'HDB2 = A0

        rst.Add(&H21) '=33


        rst.Add(0) 'Destination Sub-Address

        rst.Add(Tropos.DeviceID)

        rst.Add(255) 'Source Sub-Address
        rst.Add(255) 'Source Sub-Address


        rst.Add(&H18) '24

        Dim CheckSum As Integer = 0
        For Each b As Byte In rst
            CheckSum += b
        Next
        CheckSum -= &H54

        Dim HexCheckSum As String = CheckSum.ToString("X").Trim
        CheckSum = Val("&H" & HexCheckSum.Substring(HexCheckSum.Length - 2))
        rst.Add(CheckSum)

        Return rst.ToArray
    End Function
    ''' <summary>
    ''' Sends the string one character per Write call instead of as a single write.
    ''' </summary>
    Public Sub SPort_Write(strIn As String)


        For i As Int64 = 0 To strIn.Length - 1
            SPort.Write(strIn.Substring(i, 1))
        Next
    End Sub

    ''' <summary>
    ''' The result becomes 1 as soon as the file opens, even when no "O=" line exists. In that case
    ''' strValue keeps the caller's value, while an empty folder or an exception sets it to "".
    ''' </summary>
    Function Check_Gdp_Folder_For_LastValue_In_Lastfile(ByVal Gdp_Folder As String, ByRef strValue As String) As Int64

        'function returns 1 if the last file of the folder was opened, otherwise 0
        'and returns the value of its first "O=" line

        Dim Gdp_FileName As String = "" ' name of file in dir to read
        Dim F_index As System.Int64 = 0 'file index in directory



        'The file, we will try open and read.
        Dim sRead As StreamReader
        Dim strline As String
        Dim strname As String()
        Check_Gdp_Folder_For_LastValue_In_Lastfile = 0
        Gdp_FileName = ""
        F_index = 0
        Try
            'now select file in directory
            strname = Directory.GetFiles(Gdp_Folder)
            If strname.Count > 0 Then
                ' Takes the final entry in the order Directory.GetFiles returns.
                Gdp_FileName = strname.Last

                'now open file
                sRead = New System.IO.StreamReader(Gdp_FileName)
                Check_Gdp_Folder_For_LastValue_In_Lastfile = 1
                Do While sRead.EndOfStream = False

                    strline = sRead.ReadLine()

                    If strline.Contains("O=") Then

                        ' Replace removes every "O=" in the line, not only a leading one.
                        strline = strline.Replace("O=", "")

                        strValue = strline

                        Exit Do

                    End If

                Loop
            Else
                strValue = ""
            End If

        Catch ex As Exception
            strValue = ""
        Finally
            ' sRead is Nothing when no file was opened. The NullReferenceException from Close is
            ' swallowed here.
            Try

                sRead.Close()
            Catch ex As Exception

            End Try

        End Try

    End Function

    ''' <summary>
    ''' Mirrors the "O=" reader for the first "D=" line. One difference is that an empty folder
    ''' leaves strHeader unchanged.
    ''' </summary>
    Function Check_Gdp_Folder(ByVal Gdp_Folder As String,
               ByRef strHeader As String) As Int64

        'function returns 1 if the last file of the folder was opened, otherwise 0
        'and returns the value of its first "D=" line

        Dim Gdp_FileName As String = "" ' name of file in dir to read
        Dim F_index As System.Int64 = 0 'file index in directory



        'The file, we will try open and read.
        Dim sRead As StreamReader
        Dim strline As String

        Dim strname As String()
        Check_Gdp_Folder = 0
        Gdp_FileName = ""
        F_index = 0
        Try

            'now select file in directory
            strname = Directory.GetFiles(Gdp_Folder)
            If strname.Count > 0 Then
                Gdp_FileName = strname.Last

                'now open file
                sRead = New System.IO.StreamReader(Gdp_FileName)
                Check_Gdp_Folder = 1
                Do While sRead.EndOfStream = False

                    strline = sRead.ReadLine()

                    If strline.Contains("D=") Then

                        strline = strline.Replace("D=", "")

                        strHeader = strline

                        Exit Do

                    End If

                Loop
            End If
        Catch ex As Exception
            strHeader = ""
        Finally
            Try
                sRead.Close()
            Catch ex As Exception

            End Try

        End Try

    End Function


    ''' <summary>
    ''' Appends to Logs without clearing it, so the count covers only lines added in this call.
    ''' Files are read in GetFiles order.
    ''' </summary>
    Function Check_Gdp_Folder_For_LOGS(ByVal Gdp_Folder As String, ByRef Logs As List(Of String)) As Int64

        'function returns the number of "O=" lines read from the files of the folder
        'and deletes each file after reading it

        Dim Gdp_FileName As String = "" ' name of file in dir to read
        Dim F_index As System.Int64 = 0 'file index in directory



        'The file, we will try open and read.
        Dim sRead As StreamReader
        Dim strline As String

        Dim strname As String()
        Check_Gdp_Folder_For_LOGS = 0
        Gdp_FileName = ""
        F_index = 0
        Try

            strname = Directory.GetFiles(Gdp_Folder)
            If strname.Count > 0 Then
                For Each s As String In strname
                    ' A failure while reading one file skips the rest of that file and leaves it
                    ' undeleted, because Kill is never reached.
                    Try
                        sRead = New System.IO.StreamReader(s)

                        Do While sRead.EndOfStream = False

                            strline = sRead.ReadLine()

                            If strline.Contains("O=") Then

                                strline = strline.Replace("O=", "")
                                Logs.Add(strline)
                                Check_Gdp_Folder_For_LOGS += 1

                            End If

                        Loop
                        ' The reader must be closed before Kill, or the open file could not be
                        ' deleted.
                        sRead.Close()
                        Try
                            ' If deletion fails, the file stays in the folder and its lines are
                            ' read again on the next call.
                            Kill(s)
                        Catch ex As Exception

                        End Try


                    Catch ex As Exception

                    End Try

                Next
            End If
        Catch ex As Exception

        Finally


        End Try

    End Function


    ''' <summary>
    ''' Example: ?E with LoggerID 1 is 3F 45 01 00 00 00. Its sum is 0x85, so 85 00 is appended.
    ''' </summary>
    Public Function Lufft_Encoder(Data As Byte()) As Byte()


        Dim rst As New List(Of Byte)

        For Each b As Byte In Data
            rst.Add(b)
        Next
        ' With VB's default overflow checking, a sum above 65535 (more than 257 bytes of 0xFF)
        ' raises OverflowException.
        Dim CheckSum As UInt16 = 0
        For Each b As Byte In rst
            CheckSum += b
        Next

        ' The sum goes out in the machine's byte order, which is low byte first on little-endian
        ' hardware.
        rst.AddRange(BitConverter.GetBytes(CheckSum))
        Return rst.ToArray
    End Function
    ''' <summary>
    ''' &amp;S sums to 38+83 = 121, so the frame is 26 53 79 00 on little-endian hardware.
    ''' </summary>
    Public Function Lufft_Encoder() As Byte()


        Dim rst As New List(Of Byte)
        rst.Add(Convert.ToByte(38)) 'START CODE &
        rst.Add(Convert.ToByte(83)) 'START CODE S



        Dim CheckSum As UInt16 = 0
        For Each b As Byte In rst
            CheckSum += b
        Next

        rst.AddRange(BitConverter.GetBytes(CheckSum))
        Return rst.ToArray
    End Function
    Function ReadConfiguration(LoggerID As Integer) As String
        Dim rst As String = ""
        Dim Temp As New List(Of Byte)

        Temp.Add(Convert.ToByte(Asc("?")))
        Temp.Add(Convert.ToByte(Asc("E")))

        ' The Integer ID contributes four bytes.
        Temp.AddRange(BitConverter.GetBytes(LoggerID))

        ' Flags are reset before the timer starts and the write happens, so an earlier reply or
        ' timeout cannot end this wait.
        Buff_Ready = False
        Waiting_timeout = False
        LastIndex = 0
        CommandType = 1
        tmrWaitingTimeout.Interval = 10000
        tmrWaitingTimeout.Enabled = True

        Dim b As Byte() = Lufft_Encoder(Temp.ToArray)
        Thread.Sleep(200)
        ' A lone "+" is sent unframed, after a 200 ms pause, ahead of the framed request.
        SPort.Write("+")
        SPort.Write(b, 0, b.Count)

        ' This loop ends only when other code in the class sets Buff_Ready or Waiting_timeout.
        Do While Waiting_timeout = False And Buff_Ready = False
            Application.DoEvents()
        Loop


        Return rst

    End Function
#Region " LOgger 1 "
    ''' <summary>
    ''' Requests the log of each named channel of every module and stores the reply bytes with
    ''' Set_Log. Returns 0 on success and 1 on any exception.
    ''' </summary>
    Function Read_Logs(FromDate As DateTime) As Byte
        SamplingTimer.Enabled = False
        ' The bus is awaited and taken before Try, so the Finally release only follows a take that
        ' actually happened.
        Do While Bus_Busy = True
            Application.DoEvents()

        Loop
        Bus_Busy = True
        Try
            Read_LogDate = FromDate
            For Each Lufft As clsModule_Details In Lufft_Module_List
                Dim b As Byte()
                Dim Temp As List(Of Byte)
                For ChannelNo As Integer = 1 To 2

                    If Lufft.Channels(ChannelNo - 1).Channel_Name.Length > 0 Then
                        'Clear Log Buffer
                        Dim LoggerID As Integer

                        LoggerID = Lufft.ID


                        Buff_Ready = False
                        Waiting_timeout = False
                        LastIndex = 0
                        tmrWaitingTimeout.Interval = 10000
                        tmrWaitingTimeout.Enabled = True

                        CommandType = 4
                        Temp = New List(Of Byte)

                        Temp.Add(Convert.ToByte(Asc("?")))
                        ' Asc("0") + ChannelNo gives '1' or '2' as the command letter.
                        Temp.Add(Convert.ToByte(Asc("0") + ChannelNo))
                        Temp.AddRange(BitConverter.GetBytes(LoggerID))
                        b = Lufft_Encoder(Temp.ToArray)
                        SPort.Write(b, 0, b.Count)
                        Do While Waiting_timeout = False And Buff_Ready = False
                            Application.DoEvents()
                        Loop
                        If (Buff_Ready) Then
                            Dim TempR As New List(Of Byte)
                            ' Only the first LastIndex bytes of TempRecive belong to this reply.
                            For i As Integer = 0 To LastIndex - 1
                                TempR.Add(TempRecive(i))
                            Next


                            Lufft.Channels(ChannelNo - 1).Set_Log(TempR)
                        End If
                        tmrWaitingTimeout.Enabled = False
                        ' A 200 ms gap separates consecutive requests on the bus.
                        Thread.Sleep(200)

                    End If
                Next
            Next


            Return 0
        Catch ex As Exception
            Return 1
        Finally
            ' Sampling resumes only when auto sampling is on, whatever the outcome.
            If (m_auto_sample = True) Then

                SamplingTimer.Enabled = True
            End If

            Bus_Busy = False
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Assumes every module has at least two channels; fewer raises an exception to the caller.
    ''' </summary>
    Public Sub Clear_Logs()
        For Each LF As clsModule_Details In Lufft_Module_List
            LF.Channels(0).Clear_Logs()

            LF.Channels(1).Clear_Logs()

        Next
    End Sub
    ''' <summary>
    ''' Returns 0 when the reply contains ACK, 2 on timeout and 3 on an exception. It returns 1 for
    ''' a reply without ACK or for any protocol other than Parto.
    ''' </summary>
    Function Clear_PartoLogs(LoggerIndex As Long) As Long
        Dim BusTaken As Boolean = False
        Try

            Select Case m_ProtocolID
                Case WelreLix.ProtocolID.Parto
                    Do While Bus_Busy = True
                        Application.DoEvents()
                    Loop

                    Bus_Busy = True
                    BusTaken = True

                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    ' Sends a text command: "$", the hex address from HexAddress, "C", then
                    ' carriage return.
                    SPort.Write("$" & HexAddress(LoggerIndex) & "C" & vbCr)

                    'wait until the answer is in res_buffer or timeout reached
                    Do While Buff_Ready = False And Waiting_timeout = False

                        Application.DoEvents()
                    Loop

                    tmrWaitingTimeout.Enabled = False
                    If Buff_Ready Then

                        ' Chr(&H6) is the ASCII ACK control character.
                        If (res_buffer.Contains(Chr(&H6))) Then

                            Bus_Busy = False
                            Return 0
                        Else

                            Bus_Busy = False
                            Return 1
                        End If
                    Else

                        Bus_Busy = False
                        Return 2
                    End If


                Case Else
                    ' The bus was not taken here, so it is left to whoever holds it.
                    Return 1


            End Select
        Catch ex As Exception
            Bus_Busy = False
            res_buffer = ""
            Return 3
        Finally
            ' Once the bus is taken, Finally runs on every path, so the bus is released and
            ' res_buffer is empty by the time the caller sees the result.
            If BusTaken Then
                Bus_Busy = False
                res_buffer = ""
            End If

        End Try

    End Function

    ''' <summary>
    ''' Polls each module with ?N plus its ID and scales the raw reply words into channel values.
    ''' Returns 0 on success and 1 on an exception.
    ''' </summary>
    Function Get_Live_Values() As Byte
        Try
            Dim b As Byte()

            Dim Temp As List(Of Byte)

            ' Each module gets its own 10 s wait.
            tmrWaitingTimeout.Interval = 10000

            For Each Lufft As clsModule_Details In Lufft_Module_List

                Dim LoggerID As Integer

                LoggerID = Lufft.ID


                Buff_Ready = False
                Waiting_timeout = False
                LastIndex = 0

                CommandType = 3
                Temp = New List(Of Byte)

                Temp.Add(Convert.ToByte(Asc("?")))
                Temp.Add(Convert.ToByte(Asc("N")))
                Temp.AddRange(BitConverter.GetBytes(LoggerID))

                b = Lufft_Encoder(Temp.ToArray)
                ' Channels_Active is a bit mask: 1 for a named first channel and 2 for a named
                ' second one, so both give 3.
                Channels_Active = 0
                If Lufft.Channels(0).Channel_Name.Trim.Length > 0 Then
                    Channels_Active += 1
                End If

                If Lufft.Channels(1).Channel_Name.Trim.Length > 0 Then
                    Channels_Active += 2
                End If
                ' The timer starts right before the write, so each module gets its full 10 s.
                tmrWaitingTimeout.Enabled = True
                SPort.Write(b, 0, b.Count)

                Do While Waiting_timeout = False And Buff_Ready = False
                    Application.DoEvents()
                Loop
                tmrWaitingTimeout.Enabled = False
                If Buff_Ready Then
                    'Decode LoggerData from received data
                    For Each Channel As clsChannel_Details In Lufft.Channels



                        If Channel.Active = True Then
                            Select Case Channel.Index
                                Case 0

                                    Dim ByteC As New List(Of Byte)
                                    ByteC.Add(TempRecive(7))
                                    ByteC.Add(TempRecive(8))


                                    ' Raw 0 maps to Min and 0xFFF0 maps to Max. For example,
                                    ' 0x7FF8 with Min 0 and Max 100 gives 32760*100/65520 = 50.
                                    ' The / operator divides in floating point.
                                    Channel.Channel_Value = ((BitConverter.ToUInt16(ByteC.ToArray, 0) * (Channel.Max - Channel.Min)) / &HFFF0) + Channel.Min

                                Case 1

                                    Dim ByteLastdata As New List(Of Byte)


                                    ByteLastdata = New List(Of Byte)
                                    ' The second channel is read from reply bytes 9 and 10.
                                    ByteLastdata.Add(TempRecive(9))
                                    ByteLastdata.Add(TempRecive(10))
                                    Channel.Channel_Value = ((BitConverter.ToUInt16(ByteLastdata.ToArray, 0) * (Channel.Max - Channel.Min)) / &HFFF0) + Channel.Min


                                Case Else
                                    ' 99999 marks an active channel whose Index is neither 0 nor
                                    ' 1.
                                    Channel.Channel_Value = 99999

                            End Select
                        End If

                    Next

                End If

            Next

            Return 0
        Catch ex As Exception
            Return 1
        End Try

    End Function

    ''' <summary>
    ''' Sends &amp;T and six time bytes. Returns 0 if a reply arrives, 2 on timeout and 1 on an
    ''' exception, such as a bad conversion.
    ''' </summary>
    Function Time_Sync(SelectedDate As DateTime) As Byte
        Try


            Dim Temp As New List(Of Byte)
            Temp.Add(Convert.ToByte(Asc("&")))
            Temp.Add(Convert.ToByte(Asc("T")))
            ' Each two-digit field is stored as its decimal value, not BCD, so "09" becomes byte
            ' 9; HH is 24-hour.
            Temp.Add(CByte(SelectedDate.ToString("yy")))
            Temp.Add(CByte(SelectedDate.ToString("MM")))
            Temp.Add(CByte(SelectedDate.ToString("dd")))
            Temp.Add(CByte(SelectedDate.ToString("HH")))
            Temp.Add(CByte(SelectedDate.ToString("mm")))
            Temp.Add(CByte(SelectedDate.ToString("ss")))

            Buff_Ready = False
            Waiting_timeout = False
            LastIndex = 0
            tmrWaitingTimeout.Interval = 10000
            CommandType = 2
            tmrWaitingTimeout.Enabled = True


            Dim b As Byte() = Lufft_Encoder(Temp.ToArray)
            SPort.Write(b, 0, b.Count)

            Do While Waiting_timeout = False And Buff_Ready = False
                Application.DoEvents()
            Loop
            If Buff_Ready = True Then


                Return 0
            Else
                Return 2

            End If

        Catch ex As Exception
            Return 1
        End Try

    End Function

    ''' <summary>
    ''' Appends two sensor names per matching file without clearing Sensors. Duplicate matches add
    ''' duplicates, and the return value includes earlier entries.
    ''' </summary>
    Function ParamDetector(DatawellPath As String, ByRef Sensors As List(Of SEN)) As Int64
        Try
            Dim Fn() As String
            Fn = Directory.GetFiles(DatawellPath)
            For i As Integer = 0 To Fn.Count - 1
                ' A path matches when it contains the current year-month followed by .HIS, .HIW or
                ' " GPS.TXT", after upper-casing.
                If Fn(i).ToUpper.Contains(Now.ToString("yyyy-MM") & ".HIS") Then
                    Dim S As New SEN
                    S.Sensor_Name = "T_Sea"
                    Sensors.Add(S)
                    S = New SEN
                    S.Sensor_Name = "Wave_Direction"
                    Sensors.Add(S)
                ElseIf Fn(i).ToUpper.Contains(Now.ToString("yyyy-MM") & ".HIW") Then

                    Dim S As New SEN
                    S.Sensor_Name = "T_AV"
                    Sensors.Add(S)
                    S = New SEN
                    S.Sensor_Name = "H_AV"
                    Sensors.Add(S)
                ElseIf Fn(i).ToUpper.Contains(Now.ToString("yyyy-MM") & " GPS.TXT") Then
                    Dim S As New SEN
                    S.Sensor_Name = "Latitude"
                    Sensors.Add(S)
                    S = New SEN
                    S.Sensor_Name = "Longitude"
                    Sensors.Add(S)
                End If
            Next

        Catch ex As Exception
            Return -1
        End Try
        Return Sensors.Count
    End Function
    ''' <summary>
    ''' Rebuilds Sensors from the column names in the first matching file. Returns -700 for a bad
    ''' header width and -1 on any exception.
    ''' </summary>
    Function OCEANOR_ParamDetector(OceanorPath As String, ByRef Sensors As List(Of SEN)) As Int64


        Dim Fn() As String
        Dim ReadLine As String
        Dim StringTrmmer As String

        Dim sRead As StreamReader
        Dim AllText As String = ""
        Dim AllLines As String() = New String(0) {}

        Try
            Try
                ' An exception here is swallowed; if Sensors is Nothing, the later Add fails and
                ' the method returns -1.
                Sensors.Clear()
            Catch ex As Exception

            End Try

            Fn = Directory.GetFiles(OceanorPath)
            For i As Int64 = 0 To Fn.Count - 1
                ' Requires exactly twelve characters between OCEANOR- and .TXT.
                If Fn(i).ToUpper Like "*OCEANOR-????????????.TXT" Then
                    sRead = New System.IO.StreamReader(Fn(i))
                    AllText = sRead.ReadToEnd
                    sRead.Close()

                    AllLines = Split(AllText, vbCrLf)
                    ' The sixth line holds the names. A file with fewer lines raises an exception,
                    ' which returns -1.
                    ReadLine = AllLines(5)

                    StringTrmmer = ReadLine.Substring(20)
                    ' After the first 20 characters, each 12-character field is one name, so 36
                    ' characters give three sensors. A line of exactly 20 characters returns -700.
                    If StringTrmmer.Length Mod 12 = 0 And StringTrmmer.Length > 0 Then
                        For k As Int64 = 0 To StringTrmmer.Length - 1 Step 12
                            Dim S As New SEN
                            S.Sensor_Name = Trim(StringTrmmer.Substring(k, 12))
                            Sensors.Add(S)
                        Next
                    Else
                        Return -700
                    End If
                    ' Only the first matching file in GetFiles order is used.
                    Exit For
                End If
            Next
            ' Position names are added only when at least one column was found.
            If Sensors.Count > 0 Then

                Dim S0 As New SEN
                S0.Sensor_Name = "LATITUDE"
                Sensors.Add(S0)

                Dim S1 As New SEN
                S1.Sensor_Name = "LONGITUDE"
                Sensors.Add(S1)


            End If

        Catch ex As Exception
            Return -1
        End Try
        Return Sensors.Count
    End Function
    ''' <summary>
    ''' Takes sensor names from the configured channel guide, but only if their count fits the first
    ''' data line of DATA.AEL. Returns -2 on a mismatch and 0 when no such file exists.
    ''' </summary>
    Function AANDERAA_ParamDetector(AANDERAAPath As String, ByRef Sensors As List(Of SEN)) As Int64


        Dim Fn() As String
        Dim ReadLine() As String
        Dim Header() As String
        Dim StringTrmmer As String
        Dim Str_Carriers As String = ""

        Dim sRead As StreamReader
        Dim AllText As String = ""
        Dim AllLines As String()

        Try
            Try
                Sensors.Clear()
            Catch ex As Exception

            End Try
            Fn = Directory.GetFiles(AANDERAAPath)
            For i As Int64 = 0 To Fn.Count - 1
                ' Matches a file named DATA.AEL directly in a folder path.
                If Fn(i).ToUpper Like "*\DATA.AEL" Then
                    sRead = New System.IO.StreamReader(Fn(i))
                    AllText = sRead.ReadToEnd
                    sRead.Close()

                    AllLines = Split(AllText, vbCrLf)
                    If AllLines.Count > 0 Then
                        ReadLine = Split(AllLines(0), " ")

                        StringTrmmer = ""
                        ReadLine = Split(AllLines(0), " ")
                        ' Rebuilds the line with single spaces and a trailing one. The later Split
                        ' therefore yields the tokens plus one empty element.
                        For s As Integer = 0 To ReadLine.Count - 1 Step 1
                            If Trim(ReadLine(s)) <> "" Then
                                StringTrmmer = StringTrmmer & Trim(ReadLine(s)) & " "
                            End If
                        Next
                        ReadLine = Split(StringTrmmer, " ")

                        ' The comma-and-semicolon guide string comes from CA.GetConfigItem under
                        ' that key.
                        Str_Carriers = CA.GetConfigItem("Software\Lordabex\AWS\Config", "AANDERAA-CHANNELS-GUIDE")

                        ' Replace is case-sensitive, so both spellings of the prefix are removed.
                        Str_Carriers = Str_Carriers.Replace("Channels:", "")
                        Str_Carriers = Str_Carriers.Replace("CHANNELS:", "")

                        Header = Split(Str_Carriers, ";")
                        ' ReadLine.Count is the token count plus 1, so the line needs two more
                        ' tokens than there are names. For example, four numbers match
                        ' "Channels:Temp;Cond".
                        If ReadLine.Count - 3 = Header.Count Then
                            For k As Int64 = 0 To Header.Count - 1
                                Dim S As New SEN
                                S.Sensor_Name = Trim(Header(k))
                                WriteLogs(S.Sensor_Name)
                                Sensors.Add(S)
                            Next
                        Else
                            Return -2
                        End If

                    End If
                    Exit For
                End If
            Next
            ' LATITUDE and LONGITUDE are added only after real channels, and each name is also
            ' logged.
            If Sensors.Count > 0 Then
                Dim S0 As New SEN
                S0.Sensor_Name = "LATITUDE"
                WriteLogs(S0.Sensor_Name)
                Sensors.Add(S0)
                Dim S1 As New SEN
                S1.Sensor_Name = "LONGITUDE"
                WriteLogs(S1.Sensor_Name)
                Sensors.Add(S1)
            End If
            Return Sensors.Count
        Catch ex As Exception
            Return -1
        End Try

    End Function


End Class
