' Reads and sets the real-time clock of a data logger over the serial port SPort, with one branch
' per value of m_ProtocolID, each using its own request framing and reply parsing. Every exchange
' follows the same pattern: wait until the shared Bus_Busy flag is clear, then claim it. Next,
' clear Buff_Ready, Waiting_timeout and the reply storage (res_buffer, or LastIndex for the binary
' protocols), arm tmrWaitingTimeout and write the request. Finally, spin on Application.DoEvents
' until Buff_Ready or Waiting_timeout becomes true. Nothing inside these loops sets either flag,
' so the reply and the timeout must come from event handlers that DoEvents lets run. SetDateTime
' for protocol 32 calls GetDateTime to read the clock back, so the two methods share the same
' flags and buffers.
Option Explicit On
#Region "Default import"
Imports System.Data.SqlClient
Imports System.Data.SqlClient.SqlConnection
Imports System.IO.Ports
Imports System.Threading.Thread
Imports System.Threading
Imports System.Data.DataTable
Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports System.Text
#End Region

Partial Public Class clsLoggerInterfacemain

#Region "Get Data"

    ''' <summary>
    ''' Returns the logger clock as text in year/month/day hour:minute:second order with a
    ''' four-digit year, or "" on an unknown protocol, a timeout, a malformed reply or any
    ''' exception. LoggerIndex is used only by protocols 1, 9, 11 and 111 to build the address; the
    ''' other branches ignore it.
    ''' </summary>
    Public Function GetDateTime(LoggerIndex As Long) As String
        Try
            Select Case m_ProtocolID
                Case 8
                    ' Spinning on DoEvents instead of blocking lets the reply and timer events of
                    ' another exchange finish first, so two requests never share res_buffer or the
                    ' flags.
                    While Bus_Busy
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    Bus_Busy = True
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False
                    ' A 3000 ms window; when the timer fires, Waiting_timeout ends the wait with
                    ' no reply.
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    ' Protocol 8 always sends to address "01", whatever LoggerIndex is.
                    SPort.Write("$01H" & vbCr)
                    ' Leaves the loop on the first of the two flags, so a reply that arrives
                    ' before the timer fires wins.
                    While Not (Buff_Ready Or Waiting_timeout)
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    tmrWaitingTimeout.Enabled = False
                    If (Buff_Ready) Then
                        ' A reply of six characters or fewer is treated as a failure, because the
                        ' slicing below needs at least the yyMMdd part.
                        If res_buffer.Length > 6 Then
                            Bus_Busy = False
                            ' The reply is read as yyMMddHHmmss. For example, "240315123045"
                            ' becomes "2024/03/15 12:30:45". Mid returns shorter text past the end
                            ' instead of throwing.
                            Return "20" & Mid(res_buffer, 1, 2) & "/" & Mid(res_buffer, 3, 2) & "/" & Mid(res_buffer, 5, 2) & " " & Mid(res_buffer, 7, 2) & ":" & Mid(res_buffer, 9, 2) & ":" & Mid(res_buffer, 11, 2)
                        Else
                            Bus_Busy = False
                            Return ""
                        End If
                    Else
                        Bus_Busy = False
                        Return ""
                    End If
                Case 1, 9, 11, 111
                    While Bus_Busy
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    Bus_Busy = True
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    ' The address comes from HexAddress(LoggerIndex), so these protocols can reach
                    ' more than one logger on the line.
                    SPort.Write("$" & HexAddress(LoggerIndex) & "H" & vbCr)
                    While Not (Buff_Ready Or Waiting_timeout)
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    tmrWaitingTimeout.Enabled = False
                    If (Buff_Ready) Then
                        ' An "=" in the reply marks it as valid. Every "=" is removed before
                        ' slicing, so "=240315123045" yields "2024/03/15 12:30:45".
                        If res_buffer.Contains("=") Then
                            res_buffer = res_buffer.Replace("=", "")
                            Bus_Busy = False

                            Return "20" & Mid(res_buffer, 1, 2) & "/" & Mid(res_buffer, 3, 2) & "/" & Mid(res_buffer, 5, 2) & " " & Mid(res_buffer, 7, 2) & ":" & Mid(res_buffer, 9, 2) & ":" & Mid(res_buffer, 11, 2)
                        Else
                            Bus_Busy = False
                            Return ""
                        End If
                    Else
                        Bus_Busy = False
                        Return ""
                    End If
                Case 2 'SBL-2
                    Dim i As Long = 0
                    Dim j As Long = 0
                    While Bus_Busy
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    Bus_Busy = True
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    ' The SBL-2 request is STX, "MM", ETX. The reply is a multi-line text report,
                    ' not a fixed-width field.
                    SPort.Write(Chr(&H2) & "MM" & Chr(&H3))
                    While Not (Buff_Ready Or Waiting_timeout)
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    tmrWaitingTimeout.Enabled = False
                    If (Buff_Ready) Then
                        Try
                            ' The report is split into lines on CR LF so its sections can be found
                            ' by index.
                            Dim STemp() As String = Strings.Split(res_buffer, vbCrLf)
                            ' Stops at the first line containing "Instantaneous". The date and
                            ' time are expected two and three lines below it.
                            While Not STemp(i).Contains("Instantaneous") And i < STemp.Count
                                i += 1
                            End While
                            While Not STemp(j).Contains("END") And j < STemp.Count
                                j += 1
                            End While
                            Bus_Busy = False

                            ' The date line is expected as "Date:" followed by a day/month/year
                            ' with two-digit fields. A one-digit day is left-padded, so "Date:
                            ' 5/03/24" trims to "5/03/24", becomes "05/03/24" and yields
                            ' "2024/03/05".
                            Dim ST1 = STemp(i + 2).Replace("Date:", "").Trim
                            If ST1.Length < 8 Then ST1 = "0" & ST1
                            ' Offsets 0, 3 and 6 pick the day, month and year, skipping the
                            ' separators, and the output is reordered to year/month/day.
                            Dim tempdate As String = "20" & ST1.Substring(6, 2) & "/" & ST1.Substring(3, 2) & "/" & ST1.Substring(0, 2)

                            ' The time line is used as-is after padding, so "9:15:00" becomes
                            ' "09:15:00". It is not checked for format.
                            Dim ST2 = STemp(i + 3).Replace("Time:", "").Trim
                            If ST2.Length < 8 Then ST2 = "0" & ST2
                            res_buffer = ""

                            Return tempdate & " " & ST2
                        Catch ex As Exception
                            res_buffer = ""
                            Return ""
                        Finally
                            Bus_Busy = False
                            res_buffer = ""
                        End Try
                    Else
                        Bus_Busy = False
                        res_buffer = ""
                        Return ""
                    End If

                Case 3 'KPA V+
                    While Bus_Busy
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    Bus_Busy = True
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    ' The KPA V+ read request: STX, "01", ESC, "A", CR.
                    SPort.Write(Chr(&H2) & "01" & Chr(&H1B) & "A" & vbCr)
                    While Not (Buff_Ready Or Waiting_timeout)
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    tmrWaitingTimeout.Enabled = False
                    If (Buff_Ready) Then
                        ' The reply counts as complete only if it contains a CR. Otherwise "" is
                        ' returned.
                        If res_buffer.Contains(vbCr) Then
                            ' Takes 14 characters starting after the first two, which throws if
                            ' the reply is shorter. The outer Catch turns that into "".
                            res_buffer = res_buffer.Substring(2, 14)
                            Bus_Busy = False

                            ' The 14 characters are laid out as day, month, year, two skipped
                            ' characters, hour, minute and second. For example, "15032405123045"
                            ' becomes "2024/03/15 12:30:45".
                            Return "20" & Mid(res_buffer, 5, 2) & "/" & Mid(res_buffer, 3, 2) & "/" & Mid(res_buffer, 1, 2) & " " & Mid(res_buffer, 9, 2) & ":" & Mid(res_buffer, 11, 2) & ":" & Mid(res_buffer, 13, 2)
                        Else
                            Bus_Busy = False
                            Return ""
                        End If

                    Else
                        Bus_Busy = False
                        Return ""
                    End If
                Case 31
                    While Bus_Busy
                        Application.DoEvents()
                    End While
                    Bus_Busy = True

                    Try

                        ' When IsConnected reports no connection, nothing is sent and "" is
                        ' returned.
                        If IsConnected() Then
                            'select first logger
                            Dim TempBuf As New List(Of Byte)
                            'send command
                            TempBuf.Add(14)
                            ' Command byte 14 asks for the clock. LastIndex is cleared so the
                            ' reply is collected from the start.
                            LastIndex = 0
                            Waiting_timeout = False
                            tmrWaitingTimeout.Interval = 2000
                            Buff_Ready = False
                            tmrWaitingTimeout.Enabled = True
                            ' Encoder frames the one-byte command with a second argument of 0
                            ' before it is written as raw bytes.
                            SPort.Write(Encoder(TempBuf.ToArray, 0), 0, Encoder(TempBuf.ToArray, 0).Length)
                            While Not (Waiting_timeout Or Buff_Ready)
                                Application.DoEvents()
                            End While
                            If Buff_Ready Then
                                Dim CommandNo As Byte = 0
                                ' The raw reply in s_bytes is decoded into a SNAP, whose SAB1 and
                                ' DB1 arrays hold the fields read below.
                                Dim RecSnap As SNAP = Decoder(s_bytes)

                                ' The device ID is refreshed from every successful read, so
                                ' _DeviceID follows the logger that answered last.
                                _DeviceID = RecSnap.SAB1(1)
                                Dim tempList As New List(Of Byte)
                                Dim temp As UInteger = 0
                                tempList.Clear()
                                For i = 0 To 3
                                    tempList.Add(RecSnap.DB1(i))
                                Next
                                ' The first four DB1 bytes form one UInt32 in the host byte order,
                                ' read as seconds since 1970-01-01 00:00:00.
                                temp = BitConverter.ToUInt32(tempList.ToArray, 0)
                                Dim dt As New DateTime(1970, 1, 1, 0, 0, 0)
                                ' For example, 86400 seconds gives "1970/01/02 00:00:00". The
                                ' format string forces the "/" and ":" separators.
                                dt = dt.AddSeconds(temp)
                                Bus_Busy = False
                                Return dt.ToString("yyyy/MM/dd HH:mm:ss")
                            Else
                                ' With no reply, LastIndex is cleared again and "" is returned.
                                ' The Finally below frees the bus.
                                LastIndex = 0
                                Return ""
                            End If
                        Else
                            LastIndex = 0
                            Return ""
                        End If

                    Catch ex As Exception
                        Return ""
                    Finally
                        Bus_Busy = False
                    End Try
                Case 32

                    While Bus_Busy
                        Application.DoEvents()
                    End While
                    Bus_Busy = True

                    Try
                        ' Up to ten attempts. The first one that raises Buff_Ready ends the loop
                        ' early.
                        For RetryCount = 0 To 9
                            Console.ForegroundColor = ConsoleColor.Yellow
                            TempConverter = New List(Of Byte)
                            TempConverter.Add(14)
                            TempSendArray = New List(Of Byte)
                            TempSendArray.AddRange(Encoder(TempConverter.ToArray, 0).ToArray)
                            CommandType = 0
                            ' Each attempt waits only 1000 ms, shorter than the 3000 ms used by
                            ' the text protocols.
                            tmrWaitingTimeout.Interval = 1000
                            Waiting_timeout = False
                            Buff_Ready = False
                            LastIndex = 0
                            tmrWaitingTimeout.Enabled = True
                            SPort.Write(TempSendArray.ToArray, 0, TempSendArray.Count)
                            While Not (Waiting_timeout Or Buff_Ready)
                                Application.DoEvents()
                            End While
                            If Buff_Ready = True Then
                                Exit For
                            Else
                                ' Thread.Sleep blocks the calling thread between failed attempts,
                                ' so ten failures take about 10 × (1 + 3) = 40 seconds before
                                ' giving up.
                                Thread.Sleep(3000)
                            End If
                        Next
                        If Buff_Ready = True Then
                            Dim TempList As New List(Of Byte)
                            ' Reads the first entry of RecivedSnap rather than s_bytes. The year
                            ' is two bytes with the low byte first, followed by month, day, hour,
                            ' minute and second. For example, DB1 = 232, 7, 3, 15, 12, 30, 45
                            ' gives 232 + 7 × 256 = 2024, that is "2024/03/15 12:30:45". Assigning
                            ' to the function name sets the value returned when the Select ends.
                            GetDateTime = New DateTime(RecivedSnap.Item(0).DB1(0) + (RecivedSnap.Item(0).DB1(1) * 256), RecivedSnap.Item(0).DB1(2), RecivedSnap.Item(0).DB1(3), RecivedSnap.Item(0).DB1(4), RecivedSnap.Item(0).DB1(5), RecivedSnap.Item(0).DB1(6)).ToString("yyyy/MM/dd HH:mm:ss")
                        Else
                            ' After ten unanswered attempts this exception is caught just below
                            ' and turned into "".
                            Throw New Exception("Can not get Date/Time.")
                        End If
                        Buff_Ready = False
                    Catch ex As Exception
                        Return ""
                    Finally
                        Bus_Busy = False
                    End Try

                ' An unrecognised m_ProtocolID is not an error; it simply yields "".
                Case Else
                    Bus_Busy = False
                    Return ""
            End Select
        Catch ex As Exception
            Bus_Busy = False
            Return ""
        Finally
            ' Guarantees that the bus flag is released on every exit, including the Return
            ' statements inside the branches.
            Bus_Busy = False
        End Try
    End Function

#End Region

#Region "Set Data"

    ''' <summary>
    ''' Sets DateTime of Logger
    ''' </summary>
    ''' <param name="LoggerIndex">Index of logger.</param>
    ''' <param name="dtDateTime">DateTime to set of Logger</param>
    ''' <returns>Returns Long : 0 means success, 1 means failed, 2 means no response, 3 means exception; other values identify the step that failed.</returns>
    Public Function SetDateTime(LoggerIndex As Long, dtDateTime As DateTime) As Long
        ' The result codes differ by protocol: 0 is success in every branch. Protocols 8, 1, 9, 11
        ' and 111 return 1 for a rejected reply and 2 for no reply. SBL-2 returns 1 to 5 for the
        ' step whose reply lacked its keyword, 2 for no reply and 6 for an exception. KPA returns
        ' 4 to 12 when building the command fails. Protocols 31 and 32 return 4 on an exception,
        ' and 32 also returns 11 or 12 after read-back. An unknown protocol returns 1, and an
        ' escaped exception returns 3.
        Dim DI, MM, YY, hh, mi, ss, ssss As String
        Try
            Select Case m_ProtocolID
                Case 8
                    ' For example, 2024-03-15 12:30:45 becomes "240315123045", the same layout
                    ' GetDateTime parses for this protocol.
                    DI = Format(dtDateTime, "yyMMddHHmmss")
                    While Bus_Busy
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    Bus_Busy = True
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    ' The set command is "$01G" plus the twelve digits and a CR, always to address
                    ' 01.
                    SPort.Write("$01G" & DI & vbCr)
                    While Not (Buff_Ready Or Waiting_timeout)
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    tmrWaitingTimeout.Enabled = False
                    If (Buff_Ready) Then
                        ' Success is judged by an ACK control character (0x06) anywhere in the
                        ' reply.
                        If res_buffer.Contains(Chr(&H6)) Then
                            Bus_Busy = False
                            Return 0
                        Else
                            Bus_Busy = False
                            Return 1
                        End If
                    Else
                        Bus_Busy = False
                        ' Code 2 means the timer ended the wait before any reply was flagged.
                        Return 2
                    End If
                Case 1, 9, 11, 111
                    DI = Format(dtDateTime, "yyMMddHHmmss")
                    While Bus_Busy
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    Bus_Busy = True
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    ' The same G command as protocol 8, but addressed through
                    ' HexAddress(LoggerIndex).
                    SPort.Write("$" & HexAddress(LoggerIndex) & "G" & DI & vbCr)
                    While Not (Buff_Ready Or Waiting_timeout)
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    tmrWaitingTimeout.Enabled = False
                    If (Buff_Ready) Then
                        If res_buffer.Contains(Chr(&H6)) Then
                            Bus_Busy = False
                            ' _01G records whether the last G command was acknowledged. It is left
                            ' unchanged when no reply arrives.
                            _01G = True
                            Return 0
                        Else
                            Bus_Busy = False
                            _01G = False
                            Return 1
                        End If
                    Else
                        Bus_Busy = False
                        Return 2
                    End If
                Case 2 'SBL2
                    Dim i As Long = 0
                    Dim j As Long = 0
                    While Bus_Busy
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    Bus_Busy = True
                    Try
                        res_buffer = ""
                        Waiting_timeout = False
                        Buff_Ready = False
                        tmrWaitingTimeout.Interval = 3000
                        tmrWaitingTimeout.Enabled = True
                        ' The year is sent as its last two digits; for example, 2024 becomes "24".
                        YY = dtDateTime.Year.ToString.Substring(2, 2)
                        ' SBL-2 sets its clock field by field. Each command is STX, a two-letter
                        ' code and two digits, then ETX: DJ for the year, DM month, DT day, ZH
                        ' hour and ZM minute.
                        SPort.Write(Chr(&H2) & "DJ" & YY & Chr(&H3))

                        While Not (Buff_Ready Or Waiting_timeout)
                            System.Windows.Forms.Application.DoEvents()
                        End While
                        tmrWaitingTimeout.Enabled = False
                        ' A step without a reply ends the setting with "no response".
                        If Not Buff_Ready Then Return 2
                        If (Buff_Ready) Then
                            ' Each step's reply must name the field it set. Here a reply without
                            ' "Year" returns 1 before the month is sent.
                            If Not res_buffer.Contains("Year") Then
                                Bus_Busy = False
                                res_buffer = ""
                                Return 1
                            End If
                        End If
                        res_buffer = ""
                        Waiting_timeout = False
                        Buff_Ready = False
                        tmrWaitingTimeout.Interval = 3000
                        tmrWaitingTimeout.Enabled = True
                        ' Format with "0#" pads to two digits, so March becomes "03".
                        MM = Format(Val(dtDateTime.Month), "0#")
                        SPort.Write(Chr(&H2) & "DM" & MM & Chr(&H3))
                        While Not (Buff_Ready Or Waiting_timeout)
                            System.Windows.Forms.Application.DoEvents()
                        End While
                        tmrWaitingTimeout.Enabled = False
                        If Not Buff_Ready Then Return 2
                        If (Buff_Ready) Then
                            If Not res_buffer.Contains("Month") Then
                                Bus_Busy = False
                                res_buffer = ""
                                ' A reply without "Month" returns 2, the same code used when no
                                ' reply arrives.
                                Return 2
                            End If
                        End If
                        res_buffer = ""
                        Waiting_timeout = False
                        Buff_Ready = False
                        tmrWaitingTimeout.Interval = 3000
                        tmrWaitingTimeout.Enabled = True
                        DI = Format(Val(dtDateTime.Day), "0#")
                        ' The day is padded the same way; for example, 5 becomes "05".
                        SPort.Write(Chr(&H2) & "DT" & DI & Chr(&H3))
                        While Not (Buff_Ready Or Waiting_timeout)
                            System.Windows.Forms.Application.DoEvents()
                        End While
                        tmrWaitingTimeout.Enabled = False
                        If Not Buff_Ready Then Return 2
                        If (Buff_Ready) Then
                            If Not res_buffer.Contains("Day") Then
                                Bus_Busy = False
                                res_buffer = ""
                                ' A reply without "Day" returns 3.
                                Return 3
                            End If

                        End If
                        res_buffer = ""
                        Waiting_timeout = False
                        Buff_Ready = False
                        tmrWaitingTimeout.Interval = 3000
                        tmrWaitingTimeout.Enabled = True
                        hh = Format(Val(dtDateTime.Hour), "0#")
                        ' The hour is sent in 24-hour form, because DateTime.Hour ranges from 0 to
                        ' 23.
                        SPort.Write(Chr(&H2) & "ZH" & hh & Chr(&H3))
                        While Not (Buff_Ready Or Waiting_timeout)
                            System.Windows.Forms.Application.DoEvents()
                        End While
                        tmrWaitingTimeout.Enabled = False
                        If Not Buff_Ready Then Return 2
                        If (Buff_Ready) Then
                            If Not res_buffer.Contains("Hour") Then
                                Bus_Busy = False
                                res_buffer = ""
                                ' A reply without "Hour" returns 4.
                                Return 4
                            End If
                        End If

                        res_buffer = ""
                        Waiting_timeout = False
                        Buff_Ready = False
                        tmrWaitingTimeout.Interval = 3000
                        tmrWaitingTimeout.Enabled = True
                        mi = Format(Val(dtDateTime.Minute), "0#")
                        ' The minute is the last field sent. No seconds command exists in this
                        ' sequence.
                        SPort.Write(Chr(&H2) & "ZM" & mi & Chr(&H3))
                        While Not (Buff_Ready Or Waiting_timeout)
                            System.Windows.Forms.Application.DoEvents()
                        End While
                        tmrWaitingTimeout.Enabled = False
                        If Not Buff_Ready Then Return 2
                        If (Buff_Ready) Then
                            If Not res_buffer.Contains("Minute") Then
                                Bus_Busy = False
                                res_buffer = ""
                                ' A reply without "Minute" returns 5.
                                Return 5
                            End If
                        End If
                        res_buffer = ""
                        ' All five steps were confirmed. The Finally below clears the bus flag and
                        ' the buffer.
                        Return 0
                    Catch ex As Exception
                        res_buffer = ""
                        ' Any exception during the sequence, such as a failed write, returns 6.
                        Return 6
                    Finally
                        Bus_Busy = False
                        res_buffer = ""
                    End Try
                Case 3
                    Dim DW As String
                    Dim TempCommand As String
                    Dim RetVal As Long = 0
                    ' RetVal is raised after each field is built, so if building the command
                    ' throws, the returned code shows how far it got: 4 before the day, up to 11
                    ' before the command is joined.
                    RetVal = 4 'error in setDatetime
                    While Bus_Busy
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    Bus_Busy = True

                    Try
                        DI = Format(Val(dtDateTime.Day), "0#")
                        RetVal = 5 'error in setDatetime
                        MM = Format(Val(dtDateTime.Month), "0#")
                        RetVal = 6 'error in setDatetime
                        YY = dtDateTime.Year.ToString.Substring(2, 2)
                        RetVal = 7 'error in setDatetime
                        ' Hour, minute and second are cut from one "HHmmss" string at offsets 1, 3
                        ' and 5.
                        hh = Mid(Format(dtDateTime, "HHmmss"), 1, 2)
                        RetVal = 8 'error in setDatetime
                        mi = Mid(Format(dtDateTime, "HHmmss"), 3, 2)
                        RetVal = 9 'error in setDatetime
                        ss = Mid(Format(dtDateTime, "HHmmss"), 5, 2)
                        RetVal = 10 'error in setDatetime
                        ssss = "00"
                        DW = Format(Val(dtDateTime.DayOfWeek), "0#")
                        RetVal = 11 'error in setDatetime
                        ' The command runs from fine to coarse: "J", a fixed "00", then second,
                        ' minute, hour, the day-of-week digits DW, day, month and two-digit year.
                        ' For 2024-03-15 12:30:45 this gives "J00453012", then DW, then "150324".
                        TempCommand = "J" & ssss & ss & mi & hh & DW & DI & MM & YY
                        RetVal = 12 'error in setDatetime
                    Catch ex As Exception
                        Bus_Busy = False
                        ' Only the building step is guarded here. Failures during the exchange
                        ' below fall to the outer Catch and return 3.
                        Return RetVal
                    End Try

                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    ' The frame is STX, "01", ESC, the command, ETB, then CheckSumGen computed
                    ' over everything up to and including ETB, and finally CR.
                    SPort.Write(Chr(&H2) & "01" & Chr(&H1B) & TempCommand & Chr(&H17) & CheckSumGen(Chr(&H2) & "01" & Chr(&H1B) & TempCommand & Chr(&H17)) & vbCr)
                    While Not (Buff_Ready Or Waiting_timeout)
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    tmrWaitingTimeout.Enabled = False
                    If (Buff_Ready) Then
                        ' Only a reply containing STX, ACK and CR in sequence counts as
                        ' acceptance.
                        If res_buffer.Contains(Chr(&H2) & Chr(&H6) & vbCr) Then
                            Bus_Busy = False
                            res_buffer = ""
                            Return 0
                        Else
                            Bus_Busy = False
                            res_buffer = ""
                            Return 1
                        End If
                    Else
                        Bus_Busy = False
                        res_buffer = ""
                        Return 2
                    End If
                Case 31
                    Try
                        ' Without a connection nothing is written and 2 is returned, the same code
                        ' as no response.
                        If IsConnected() Then
                            Dim dt As DateTime
                            Dim Attempts As Integer = 0
                            ' Each pass writes the time and then reads it back. The loop repeats
                            ' while the read-back differs by more than 5 seconds, up to ten
                            ' passes.
                            Do
                                Attempts += 1
                                Dim TempBuf As New List(Of Byte)
                                Dim TempSnap As SNAP
                                ' The time is sent as seconds between dtDateTime and 1970-01-01.
                                ' For example, 1970-01-02 00:00:00 gives 86400.
                                Dim TempNow As UInteger = Math.Abs(DateDiff(DateInterval.Second, dtDateTime, New DateTime(1970, 1, 1, 0, 0, 0)))
                                ' GetBytes gives the host order, which is little-endian on common
                                ' hardware. Reversing it sends the most significant byte first, so
                                ' 86400 goes out as 00 01 51 80.
                                TempBuf.AddRange(BitConverter.GetBytes(TempNow).Reverse)
                                ' Command byte 13 follows the four time bytes in the payload
                                ' passed to Encoder.
                                TempBuf.Add(13)
                                Waiting_timeout = False
                                tmrWaitingTimeout.Interval = 2000
                                Buff_Ready = False
                                tmrWaitingTimeout.Enabled = True
                                SPort.Write(Encoder(TempBuf.ToArray, 0), 0, Encoder(TempBuf.ToArray, 0).Length)
                                LastIndex = 0
                                While Not (Waiting_timeout Or Buff_Ready)
                                    Application.DoEvents()
                                End While
                                If Buff_Ready = True Then
                                    ' The reply to the set command is used only to refresh
                                    ' _DeviceID. Its content does not decide success.
                                    TempSnap = Decoder(s_bytes)
                                    _DeviceID = TempSnap.SAB1(1)
                                End If
                                TempBuf = New List(Of Byte)
                                ' Command 14 reads the clock back, decoded exactly as GetDateTime
                                ' does for protocol 31.
                                TempBuf.Add(14)
                                Waiting_timeout = False
                                tmrWaitingTimeout.Interval = 2000
                                Buff_Ready = False
                                tmrWaitingTimeout.Enabled = True
                                SPort.Write(Encoder(TempBuf.ToArray, 0), 0, Encoder(TempBuf.ToArray, 0).Length)
                                LastIndex = 0
                                While Not (Waiting_timeout Or Buff_Ready)
                                    Application.DoEvents()
                                End While
                                If Buff_Ready Then
                                    Dim AnsSnap As SNAP = Decoder(s_bytes)
                                    _DeviceID = AnsSnap.SAB1(1)
                                    Dim tempList As New List(Of Byte)
                                    Dim temp As UInteger = 0
                                    tempList.Clear()
                                    For i = 0 To 3
                                        tempList.Add(AnsSnap.DB1(i))
                                    Next
                                    ' For example, 86400 read back gives 1970-01-02 00:00:00,
                                    ' which is compared with dtDateTime in the loop condition.
                                    temp = BitConverter.ToUInt32(tempList.ToArray, 0)
                                    dt = New DateTime(1970, 1, 1, 0, 0, 0)
                                    dt = dt.AddSeconds(temp)
                                Else
                                    ' A missing read-back reply aborts all remaining passes. The
                                    ' Catch below turns it into 4.
                                    Throw New Exception("User Define :4")
                                End If
                            Loop While CInt(Math.Abs(DateDiff(DateInterval.Second, dtDateTime, dt))) > 5 And Attempts < 10
                            ' A logger that answers but does not take the time fails after ten tries.
                            If CInt(Math.Abs(DateDiff(DateInterval.Second, dtDateTime, dt))) > 5 Then Return 1
                            ' Reached only when the read-back is within 5 seconds of the requested
                            ' time.
                            Bus_Busy = False
                            LastIndex = 0
                            Return 0
                        Else
                            Bus_Busy = False
                            LastIndex = 0
                            Return 2
                        End If
                    Catch ex As Exception
                        ' Any exception, including the missing read-back, returns 4. The Finally
                        ' below frees the bus and clears LastIndex.
                        Return 4
                    Finally
                        Bus_Busy = False
                        LastIndex = 0
                    End Try
                Case 32
                    Try
                        Buff_Ready = False
                        ' Up to ten sends, each with a 1000 ms wait and a 3 s pause after a miss.
                        For RetryCount = 0 To 9
                            Console.ForegroundColor = ConsoleColor.Yellow
                            TempConverter = New List(Of Byte)
                            Dim tempseconds = Convert.ToUInt32(Math.Abs(DateDiff(DateInterval.Second, dtDateTime, New DateTime(1970, 1, 1, 0, 0, 0))))
                            ' The payload order is second, minute, hour, day, month, year high
                            ' byte, year low byte, then command 13. Each value goes through Val
                            ' and is narrowed to a byte.
                            TempConverter.Add(Val(dtDateTime.ToString("ss")))
                            TempConverter.Add(Val(dtDateTime.ToString("mm")))
                            TempConverter.Add(Val(dtDateTime.ToString("HH")))
                            TempConverter.Add(Val(dtDateTime.ToString("dd")))
                            TempConverter.Add(Val(dtDateTime.ToString("MM")))
                            ' The year is split into two bytes with the high byte sent first. For
                            ' example, 2024 gives 2024 \ 256 = 7, then 2024 Mod 256 = 232.
                            TempConverter.Add(Val(dtDateTime.ToString("yyyy")) \ 256)
                            TempConverter.Add(Val(dtDateTime.ToString("yyyy")) Mod 256)
                            TempConverter.Add(13)
                            TempSendArray = New List(Of Byte)
                            TempSendArray.AddRange(Encoder(TempConverter.ToArray, 0).ToArray)
                            CommandType = 0
                            LastIndex = 0
                            ' Unlike the read, which uses RecivedSnap, this branch does not look
                            ' at the reply content. Only the arrival of Buff_Ready matters.
                            tmrWaitingTimeout.Interval = 1000
                            Waiting_timeout = False
                            LastIndex = 0
                            tmrWaitingTimeout.Enabled = True
                            SPort.Write(TempSendArray.ToArray, 0, TempSendArray.Count)
                            While Not (Waiting_timeout Or Buff_Ready)
                                Application.DoEvents()
                            End While
                            If Buff_Ready = True Then
                                Exit For
                            Else
                                ' Blocks the calling thread for 3 s before the next attempt.
                                Thread.Sleep(3000)
                            End If
                        Next
                        If Buff_Ready = True Then
                            Dim TempList As New List(Of Byte)
                            Try
                                ' The text from GetDateTime is converted to a DateTime. If the
                                ' read-back fails, GetDateTime returns "", the conversion throws,
                                ' and the inner Catch returns 12.
                                Dim GetBackDateTime As DateTime = GetDateTime(0)
                                ' The setting is accepted only when the read-back time is within 5
                                ' seconds of the requested time. Otherwise 11 (&HB) is returned.
                                If Math.Abs(DateDiff(DateInterval.Second, GetBackDateTime, dtDateTime)) <= 5 Then
                                    'OK
                                    Buff_Ready = False
                                    Return 0
                                Else
                                    'NOT OK
                                    Buff_Ready = False
                                    Return &HB
                                End If
                            Catch ex As Exception
                                Buff_Ready = False
                                ' 12 means the set command was answered but the clock could not be
                                ' read back or parsed.
                                Return 12
                            End Try
                        Else
                            ' No reply after ten attempts. The exception is caught just below and
                            ' returns 4.
                            Throw New Exception("Can not get Date/Time.")
                        End If
                    Catch ex As Exception
                        Return 4
                    Finally
                        Bus_Busy = False
                        LastIndex = 0
                    End Try
                Case Else
                    Bus_Busy = False
                    res_buffer = ""
                    ' An unrecognised m_ProtocolID returns 1, the same code as a rejected command.
                    Return 1
            End Select
        Catch ex As Exception
            Bus_Busy = False
            res_buffer = ""
            ' 3 is returned only for exceptions not caught inside a branch, for example a failed
            ' write in protocols 8, 1, 9, 11, 111 or 3.
            Return 3
        Finally
            ' Releases the bus and clears res_buffer on every exit. The branches for protocols 31
            ' and 32 never set Bus_Busy themselves.
            Bus_Busy = False
            res_buffer = ""
        End Try
    End Function


#End Region

End Class
