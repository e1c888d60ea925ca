' Drives a serial bus of addressed loggers. Each public method waits for the shared Bus_Busy flag
' to clear and sets it, empties res_buffer, resets Buff_Ready and Waiting_timeout, starts
' tmrWaitingTimeout at 3000 ms and writes a "$"-prefixed command ending in a carriage return
' through SPort. It then spins until Buff_Ready or Waiting_timeout turns true and stops the timer.
' GetInterval and SetInterval convert between minutes and a five-digit seconds field through two
' private helpers, while Scan_BUS builds LOGGER and SEN objects in dataloggers and reports through
' the Primary_Initilization events. Option Compare Text makes the = and <> string tests
' case-insensitive, but String.Contains and String.Replace stay case-sensitive.
Option Compare Text
Imports System.IO.Ports
Imports System.Threading
Imports System.Timers
Imports Microsoft.Win32


Partial Public Class clsLoggerInterfacemain

    ''' <summary>
    ''' Only protocol 11 is handled. It sends N and expects "=" followed by a number, so "=42" gives
    ''' 42. No reply, a reply without "=" and any other protocol give 0.
    ''' </summary>
    Public Function GetUnreadLogCount( _
    ByVal LoggerIndex As Long) As Long

        ' The Finally below clears Bus_Busy on every way out, including the Return statements and
        ' a caught exception.
        Try
            Select Case m_ProtocolID

                Case Is = 11

                    ' Waits for any other exchange to give the bus back; nothing in this loop
                    ' changes Bus_Busy, so it relies on other code running during DoEvents.
                    While Bus_Busy
                        Application.DoEvents()
                    End While
                    Bus_Busy = True
                    ' Resetting the buffer and both flags before writing keeps leftover state from
                    ' an earlier exchange from ending this wait at once.
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False

                    ' The timeout is started before the write, so the 3000 ms cover both sending
                    ' and the reply.
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    SPort.Write("$" & HexAddress(LoggerIndex) & "N" & vbCr)

                    While Not Buff_Ready And Not Waiting_timeout
                        Application.DoEvents()
                    End While
                    tmrWaitingTimeout.Enabled = False

                    If Buff_Ready = True Then
                        ' With "=" removed, CLng must parse what is left; a reply such as "=4x"
                        ' makes CLng throw, and the Catch returns 0, the same as no reply.
                        If res_buffer.Contains("=") Then
                            res_buffer = res_buffer.Replace("=", "")
                            Bus_Busy = False
                            Return CLng(res_buffer)
                        Else
                            Bus_Busy = False
                            Return 0
                        End If
                    Else
                        Bus_Busy = False
                        Return 0
                    End If
                ' Any other protocol falls through this empty branch to the Return 0 after the
                ' Select.
                Case Else


            End Select
            Bus_Busy = False
            Return 0
        Catch ex As Exception
            Bus_Busy = False
            Return 0
        Finally
            Bus_Busy = False
        End Try
    End Function

    ''' <summary>
    ''' Reads the logging interval with the X command, handling protocols 9 and 11 in the same way.
    ''' The reply must contain a carriage return, which is stripped together with any "=" before
    ''' convertXtoMinute turns it into minutes followed by ";" and a two-character field. A timeout,
    ''' a reply without a carriage return, another protocol or a conversion error all give an empty
    ''' string.
    ''' </summary>
    Public Function GetInterval( _
    ByVal LoggerIndex As Long) As String
        Try
            Select Case m_ProtocolID

                Case Is = 9
                    While Bus_Busy
                        Application.DoEvents()
                    End While
                    Bus_Busy = True
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False

                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    SPort.Write("$" & HexAddress(LoggerIndex) & "X" & vbCr)

                    While Not Buff_Ready And Not Waiting_timeout
                        Application.DoEvents()
                    End While
                    tmrWaitingTimeout.Enabled = False

                    If Buff_Ready = True Then
                        ' The carriage return is the completeness test here; a reply that set
                        ' Buff_Ready without one is rejected.
                        If res_buffer.Contains(vbCr) Then
                            res_buffer = res_buffer.Replace(vbCr, "")
                            res_buffer = res_buffer.Replace("=", "")
                            Bus_Busy = False
                            Return convertXtoMinute(res_buffer)
                        Else
                            Bus_Busy = False
                            Return ""

                        End If
                    Else
                        Bus_Busy = False
                        Return ""

                    End If
                ' Same exchange as the protocol 9 case above; keep the two alike when changing
                ' either.
                Case Is = 11
                    While Bus_Busy
                        Application.DoEvents()
                    End While
                    Bus_Busy = True
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False

                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    SPort.Write("$" & HexAddress(LoggerIndex) & "X" & vbCr)

                    While Not Buff_Ready And Not Waiting_timeout
                        Application.DoEvents()
                    End While
                    tmrWaitingTimeout.Enabled = False

                    If Buff_Ready = True Then
                        If res_buffer.Contains(vbCr) Then
                            res_buffer = res_buffer.Replace(vbCr, "")
                            res_buffer = res_buffer.Replace("=", "")
                            Bus_Busy = False
                            Return convertXtoMinute(res_buffer)
                        Else
                            Bus_Busy = False
                            Return ""

                        End If
                    Else
                        Bus_Busy = False
                        Return ""

                    End If

                Case Else
                    Bus_Busy = False
                    Return ""
            End Select
        Catch ex As Exception
            Bus_Busy = False
            Return ""

        Finally
            Bus_Busy = False
        End Try

    End Function


    ''' <summary>
    ''' Writes scan and interval in one Y command for protocols 9 and 11: the scan value goes
    ''' through _00Address and the interval, in minutes, through convertMinutetoY. Returns 0 when
    ''' the reply holds the ASCII ACK character Chr(6), 1 when a reply lacks it or the protocol is
    ''' unsupported, 2 on timeout and 3 when an exception is caught. _01Y records the outcome only
    ''' for 0 and 1.
    ''' </summary>
    Public Function SetInterval( _
    ByVal LoggerIndex As Long, _
    ByVal interval As String, ByVal scan As String) As Long
        Try
            Select Case m_ProtocolID

                Case Is = 9, 11

                    While Bus_Busy
                        Application.DoEvents()
                    End While
                    Bus_Busy = True
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False

                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    ' The command text is built before the write, so a non-numeric interval makes
                    ' convertMinutetoY throw here after Bus_Busy is set; the Catch then gives 3
                    ' and the Finally frees the bus.
                    SPort.Write("$" & HexAddress(LoggerIndex) & "Y" & _00Address(scan) & convertMinutetoY(interval) & vbCr)

                    While Not Buff_Ready And Not Waiting_timeout
                        Application.DoEvents()
                    End While
                    tmrWaitingTimeout.Enabled = False

                    If Buff_Ready = True Then
                        If res_buffer.Contains(Chr(6)) Then
                            Bus_Busy = False
                            _01Y = True
                            ' Assigning to the function name sets the result without leaving, so
                            ' the Finally still runs and empties res_buffer afterwards.
                            SetInterval = 0
                        Else
                            Bus_Busy = False
                            _01Y = False
                            SetInterval = 1
                        End If
                    Else
                        Bus_Busy = False
                        SetInterval = 2
                    End If


                ' Other protocols send nothing and report 1, the same code as a reply without ACK.
                Case Else
                    Bus_Busy = False
                    res_buffer = ""
                    SetInterval = 1

            End Select
        Catch ex As Exception
            Bus_Busy = False
            res_buffer = ""
            SetInterval = 3


        Finally
            Bus_Busy = False
            res_buffer = ""
        End Try
    End Function
    ''' <summary>
    ''' Reads characters 3 to 7 as seconds and characters 1 and 2 as a separate field, returning
    ''' minutes, then ";", then that field. For "0100600", 600 s gives "10;01"; for "0100150" it
    ''' gives 2.5 minutes, written by CStr with the current culture's decimal separator. A seconds
    ''' part that is short or not numeric makes CDbl throw, and the caller's Catch turns that into
    ''' an empty result.
    ''' </summary>
    Private Function convertXtoMinute(ByVal interval As String) As String
        Return CStr(CDbl(Mid(interval, 3, 5)) / 60) & ";" & Mid(interval, 1, 2)
    End Function
    ''' <summary>
    ''' Turns minutes into whole seconds padded to at least five digits: "10" gives 600 and "00600",
    ''' and "2.5" gives 150 and "00150". The format rounds fractions, so "0.01" gives 0.6 and
    ''' "00001". The pattern sets only a minimum width, so 2000 minutes gives the six digits
    ''' "120000".
    ''' </summary>
    Private Function convertMinutetoY(ByVal interval As String) As String
        Return (CDbl(interval) * 60).ToString("00000")
    End Function
    ''' <summary>
    ''' Sends ZWD, under protocol 11 only, and returns the whole raw reply when it contains "OK",
    ''' also setting _01ZWD. A reply without "OK" clears _01ZWD and gives an empty string. A
    ''' timeout, another protocol or an exception also gives an empty string but leaves _01ZWD as it
    ''' was.
    ''' </summary>
    Public Function RESETLOGGER( _
    ByVal LoggerIndex As Long) As String

        Try
            Select Case m_ProtocolID

                Case Is = 11

                    While Bus_Busy
                        Application.DoEvents()
                    End While

                    Bus_Busy = True
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False

                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    SPort.Write("$" & HexAddress(LoggerIndex) & "ZWD" & vbCr)

                    While Not Buff_Ready And Not Waiting_timeout
                        Application.DoEvents()
                    End While
                    tmrWaitingTimeout.Enabled = False

                    If Buff_Ready = True Then
                        If res_buffer.Contains("OK") Then
                            _01ZWD = True
                            Bus_Busy = False
                            Return res_buffer
                        Else
                            _01ZWD = False
                            Bus_Busy = False
                            Return ""
                        End If

                    Else
                        Bus_Busy = False
                        Return ""
                    End If

                Case Else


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
    ''' <summary>
    ''' Rebuilds dataloggers by polling addresses in order: S gives name, serial number and channel
    ''' count, V gives vendor, model and versions, then for each channel B gives the sensor name and
    ''' R its current value. Protocols 1, 11 and 111 try addresses 1 to 256 and stop at the first
    ''' that does not answer S; protocol 9 tries only 1 and 2. Primary_Initilization_Terminated is
    ''' raised only when Logger_Count equals m_mod_count. A channel whose B or R exchange gets no
    ''' bytes at all ends the scan at once with error code 1 or 2. Other protocols do nothing.
    ''' </summary>
    Public Sub Scan_BUS()
        Dim k, i As Integer
        Dim sensor As SEN

        Dim new_logger As LOGGER
        Dim ddd() As String
        ' ErrorCode starts at 0 and is only set on failures, so a count mismatch after a run
        ' through every address is reported with code 0.
        Dim ErrorCode As Long


        Try
        Select Case m_ProtocolID
            Case Is = 1, Is = 11, Is = 111
                While Bus_Busy
                    Application.DoEvents()
                End While
                Bus_Busy = True
                ' The list is emptied before the first command, so after an early stop it holds
                ' only the loggers finished so far.
                dataloggers.Clear()
                ' The address sent is k + 1, so addresses 1 through 256 are polled.
                For k = 0 To &HFF
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    SPort.Write("$" & HexAddress(k + 1) & "S" & vbCr)
                    delay_ms(1000)

                    While Not Buff_Ready And Not Waiting_timeout
                        Application.DoEvents()
                    End While
                    tmrWaitingTimeout.Enabled = False

                    If Buff_Ready = True Then
                        new_logger = New LOGGER
                        new_logger.Logger_ID = HexAddress(k + 1)
                        new_logger.Logger_Protocol = m_ProtocolID
                        ' The S reply is read by fixed columns, counting its first character as 1:
                        ' name in 2 to 21, serial number in 22 to 27 and the channel count as two
                        ' hex digits in 28 and 29, so "0C" there gives Val("&H0C") = 12 channels.
                        new_logger.Logger_Name = Trim(Mid(res_buffer, 2, 20))
                        new_logger.Logger_SN = Trim(Mid(res_buffer, 22, 6))
                        new_logger.Logger_ChannelNo = Val("&H" & Trim(Mid(res_buffer, 28, 2)))

                        res_buffer = ""
                        Waiting_timeout = False
                        Buff_Ready = False
                        tmrWaitingTimeout.Interval = 3000
                        tmrWaitingTimeout.Enabled = True
                        SPort.Write("$" & HexAddress(k + 1) & "V" & vbCr)
                        While Not Buff_Ready And Not Waiting_timeout
                            Application.DoEvents()
                        End While
                        tmrWaitingTimeout.Enabled = False
                        If Buff_Ready = True Then
                            ' Mid(res_buffer, 2) drops the reply's first character before the text
                            ' is split on spaces into ddd.
                            ddd = Split(Mid(res_buffer, 2), " ")
                            ' Three layouts are told apart by marker text. With this first marker,
                            ' vendor and model are the first two words, and the third word holds
                            ' the hardware version in its first five characters and the software
                            ' version in the next five. With the second marker, all fields sit at
                            ' fixed columns of the first word. Otherwise the vendor and model
                            ' share the first word and the versions come from the second. A reply
                            ' with too few words throws on the ddd index.
                            If res_buffer.Contains("Gantner") Then
                                new_logger.Logger_Vendor = ddd(0)
                                new_logger.Logger_Model = ddd(1)
                                new_logger.HW_VER = Trim(Mid(ddd(2), 1, 5))
                                new_logger.SW_VER = Trim(Mid(ddd(2), 6, 5))
                            ElseIf res_buffer.Contains("Lordabex") Then
                                new_logger.Logger_Vendor = Mid(ddd(0), 1, 10)
                                new_logger.Logger_Model = Mid(ddd(0), 11, 8)
                                new_logger.HW_VER = Trim(Mid(ddd(0), 19, 5))
                                new_logger.SW_VER = Trim(Mid(ddd(0), 24, 5))
                            Else
                                new_logger.Logger_Vendor = Mid(ddd(0), 1, 10)
                                new_logger.Logger_Model = Mid(ddd(0), 11)
                                new_logger.HW_VER = Trim(Mid(ddd(1), 1, 5))
                                new_logger.SW_VER = Trim(Mid(ddd(1), 6, 5))

                            End If
                            ' A logger reporting zero channels is never added to dataloggers,
                            ' since the Add sits inside this test.
                            If new_logger.Logger_ChannelNo > 0 Then


                                For i = 0 To new_logger.Logger_ChannelNo - 1
                                    res_buffer = ""
                                    Waiting_timeout = False
                                    Buff_Ready = False
                                    tmrWaitingTimeout.Interval = 3000
                                    tmrWaitingTimeout.Enabled = True
                                    'this section is added to avoid over lay
                                    If new_logger.Logger_Vendor = "Gantner" Or
                                     m_ProtocolID = 111 Then
                                        ' The first channel, i = 0, is sent as HexAddress(1) on
                                        ' this path and as HexAddress(0) on the other. The test
                                        ' compares the whole stored vendor word, not the Contains
                                        ' check used when parsing V.
                                        SPort.Write("$" & HexAddress(k + 1) & "B" & HexAddress(i + 1) & vbCr)

                                    Else
                                        SPort.Write("$" & HexAddress(k + 1) & "B" & HexAddress(i) & vbCr)

                                    End If

                                    While Not Buff_Ready And Not Waiting_timeout
                                        Application.DoEvents()
                                    End While
                                    tmrWaitingTimeout.Enabled = False

                                    ' Each B reply is logged, complete or not, before it is
                                    ' checked.
                                    WriteLogs("$" & HexAddress(k + 1) & "B:[" & res_buffer & "]")
                                    If Buff_Ready = True Then
                                        sensor = New SEN()
                                        ' Val reads the leading number of SW_VER, so "6.02" counts
                                        ' as above 5, while an empty version gives 0 and takes the
                                        ' text-name path.
                                        If Val(new_logger.SW_VER) > 5 Then
                                            ' Above version 5, the reply carries two-character hex
                                            ' codes at 0-based offsets 1 and 3, mapped by
                                            ' PTN_ID_to_Name and PTN_ID_to_Unit; a reply shorter
                                            ' than five characters makes Substring throw.
                                            sensor.Sensor_Name = PTN_ID_to_Name(Val("&h" & Trim(res_buffer.Substring(1, 2))))
                                            sensor.Sensor_Unit = PTN_ID_to_Unit(Val("&h" & Trim(res_buffer.Substring(3, 2))))

                                        Else
                                            ' At version 5 or below, the name is the text in
                                            ' columns 3 to 22, and no unit is set.
                                            sensor.Sensor_Name = Trim(Mid(res_buffer, 3, 20))
                                        End If
                                    Else
                                        ' After a timeout, any bytes that did reach res_buffer are
                                        ' still used for the name; only an empty buffer aborts.
                                        If res_buffer <> "" Then

                                            sensor = New SEN()
                                            sensor.Sensor_Name = Trim(Mid(res_buffer, 3, 20))
                                        Else
                                            ' Code 1 means a B request got no bytes: the logger
                                            ' being built is dropped, the bus is released and no
                                            ' Terminated event follows.
                                            Bus_Busy = False
                                            ErrorCode = 1
                                            RaiseEvent Primary_Initilization_Error(ErrorCode)

                                            Exit Sub
                                        End If


                                    End If

                                    res_buffer = ""
                                    Waiting_timeout = False
                                    Buff_Ready = False
                                    tmrWaitingTimeout.Interval = 3000
                                    tmrWaitingTimeout.Enabled = True
                                    If new_logger.Logger_Vendor = "Gantner" Or
                                       m_ProtocolID = 111 Then
                                        SPort.Write("$" & HexAddress(k + 1) & "R" & HexAddress(i + 1) & vbCr)

                                    Else
                                        SPort.Write("$" & HexAddress(k + 1) & "R" & HexAddress(i) & vbCr)
                                    End If
                                    While Not Buff_Ready And Not Waiting_timeout
                                        Application.DoEvents()
                                    End While
                                    tmrWaitingTimeout.Enabled = False
                                    WriteLogs("$" & HexAddress(k + 1) & "R:[" & res_buffer & "]")

                                    If Buff_Ready = True Then
                                        Try
                                            ' The value is columns 2 to 21 of the R reply; if
                                            ' storing that text in Sensor_Value throws, -99999 is
                                            ' stored instead and the channel is still added.
                                            sensor.Sensor_Value = Trim(Mid(res_buffer, 2, 20))

                                        Catch ex As Exception
                                            sensor.Sensor_Value = -99999

                                        End Try
                                        new_logger.Sensors.Add(sensor)

                                    Else
                                        ' After a timeout it pauses 300 ms and then takes any
                                        ' partial reply the same way; only an empty buffer aborts
                                        ' with code 2.
                                        delay_ms(300)
                                        If res_buffer <> "" Then

                                            Try
                                                sensor.Sensor_Value = Trim(Mid(res_buffer, 2, 20))

                                            Catch ex As Exception
                                                sensor.Sensor_Value = -99999

                                            End Try
                                            new_logger.Sensors.Add(sensor)

                                        Else
                                            Bus_Busy = False
                                            ErrorCode = 2
                                            RaiseEvent Primary_Initilization_Error(ErrorCode)

                                            Exit Sub
                                        End If

                                    End If
                                    res_buffer = ""
                                Next i
                                ' A logger joins the list only after every one of its channels was
                                ' read.
                                dataloggers.Add(new_logger)

                            End If
                        Else
                            ' A silent V leaves the logger out and sets Logger_Count to k, but
                            ' unlike a silent S the loop goes on to the next address.
                            Logger_Count = k


                        End If
                    Else
                        Try
                            Logger_Count = k
                        Catch ex As Exception

                        End Try

                        ' Code 3 marks a stop at a silent address: with addresses 1 to 3 answering
                        ' and 4 silent, k is 3 here.
                        ErrorCode = 3
                        Exit For
                    End If
                Next k
                Bus_Busy = False
                ' On a mismatch, the error event carries the last ErrorCode, which is 3 after a
                ' silent address.
                If Not Logger_Count = m_mod_count Then
                    RaiseEvent Primary_Initilization_Error(ErrorCode)

                Else
                    RaiseEvent Primary_Initilization_Terminated(dataloggers)

                End If


            ' Runs the same sequence for addresses 1 and 2 only, adding WriteLogs traces and
            ' pauses: 500 ms after V, 500 ms after B on the zero-based path, 200 ms after R and
            ' 300 ms before using a partial B reply.
            Case Is = 9
                While Bus_Busy
                    Application.DoEvents()
                End While
                Bus_Busy = True
                dataloggers.Clear()
                ' Both addresses answering count as two loggers.
                Logger_Count = 2
                For k = 0 To 1
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    SPort.Write("$" & HexAddress(k + 1) & "S" & vbCr)
                    delay_ms(1000)

                    While Not Buff_Ready And Not Waiting_timeout
                        Application.DoEvents()
                    End While
                    tmrWaitingTimeout.Enabled = False
                    WriteLogs("$" & HexAddress(k + 1) & "S:[" & res_buffer & "]")
                    If Buff_Ready = True Then
                        new_logger = New LOGGER
                        new_logger.Logger_ID = HexAddress(k + 1)
                        new_logger.Logger_Protocol = m_ProtocolID
                        new_logger.Logger_Name = Trim(Mid(res_buffer, 2, 20))
                        new_logger.Logger_SN = Trim(Mid(res_buffer, 22, 6))
                        new_logger.Logger_ChannelNo = Val("&H" & Trim(Mid(res_buffer, 28, 2)))

                        res_buffer = ""
                        Waiting_timeout = False
                        Buff_Ready = False
                        tmrWaitingTimeout.Interval = 3000
                        tmrWaitingTimeout.Enabled = True
                        SPort.Write("$" & HexAddress(k + 1) & "V" & vbCr)
                        delay_ms(500)
                        While Not Buff_Ready And Not Waiting_timeout
                            Application.DoEvents()
                        End While
                        tmrWaitingTimeout.Enabled = False
                        WriteLogs("$" & HexAddress(k + 1) & "V:[" & res_buffer & "]")
                        If Buff_Ready = True Then
                            ddd = Split(Mid(res_buffer, 2), " ")
                            If res_buffer.Contains("Gantner") Then
                                new_logger.Logger_Vendor = ddd(0)
                                new_logger.Logger_Model = ddd(1)
                                new_logger.HW_VER = Trim(Mid(ddd(2), 1, 5))
                                new_logger.SW_VER = Trim(Mid(ddd(2), 6, 5))
                            ElseIf res_buffer.Contains("Lordabex") Then
                                new_logger.Logger_Vendor = Mid(ddd(0), 1, 10)
                                new_logger.Logger_Model = Mid(ddd(0), 11, 8)
                                new_logger.HW_VER = Trim(Mid(ddd(0), 19, 5))
                                new_logger.SW_VER = Trim(Mid(ddd(0), 24, 5))
                            Else
                                new_logger.Logger_Vendor = Mid(ddd(0), 1, 10)
                                new_logger.Logger_Model = Mid(ddd(0), 11)
                                new_logger.HW_VER = Trim(Mid(ddd(1), 1, 5))
                                new_logger.SW_VER = Trim(Mid(ddd(1), 6, 5))

                            End If
                            If new_logger.Logger_ChannelNo > 0 Then


                                For i = 0 To new_logger.Logger_ChannelNo - 1
                                    res_buffer = ""
                                    Waiting_timeout = False
                                    Buff_Ready = False
                                    tmrWaitingTimeout.Interval = 3000
                                    tmrWaitingTimeout.Enabled = True
                                    'this section is added to avoid over lay
                                    If new_logger.Logger_Vendor = "Gantner" Or
                                     m_ProtocolID = 111 Then
                                        SPort.Write("$" & HexAddress(k + 1) & "B" & HexAddress(i + 1) & vbCr)

                                    Else
                                        SPort.Write("$" & HexAddress(k + 1) & "B" & HexAddress(i) & vbCr)
                                        delay_ms(500)
                                    End If

                                    While Not Buff_Ready And Not Waiting_timeout
                                        Application.DoEvents()
                                    End While
                                    tmrWaitingTimeout.Enabled = False
                                    ' The B and R trace lines tag the channel with HexAddress(i),
                                    ' whichever channel address was actually sent.
                                    WriteLogs("$" & HexAddress(k + 1) & "B" & (HexAddress(i)) & ":[" & res_buffer & "]")
                                    If Buff_Ready = True Then
                                        sensor = New SEN()
                                        If Val(new_logger.SW_VER) > 5 Then
                                            sensor.Sensor_Name = PTN_ID_to_Name(Val("&h" & Trim(res_buffer.Substring(1, 2))))
                                            sensor.Sensor_Unit = PTN_ID_to_Unit(Val("&h" & Trim(res_buffer.Substring(3, 2))))

                                        Else
                                            sensor.Sensor_Name = Trim(Mid(res_buffer, 3, 20))
                                        End If
                                    Else
                                        delay_ms(300)
                                        If res_buffer <> "" Then

                                            sensor = New SEN()
                                            sensor.Sensor_Name = Trim(Mid(res_buffer, 3, 20))
                                        Else
                                            Bus_Busy = False
                                            ErrorCode = 1
                                            RaiseEvent Primary_Initilization_Error(ErrorCode)

                                            Exit Sub
                                        End If


                                    End If

                                    res_buffer = ""
                                    Waiting_timeout = False
                                    Buff_Ready = False
                                    tmrWaitingTimeout.Interval = 3000
                                    tmrWaitingTimeout.Enabled = True
                                    If new_logger.Logger_Vendor = "Gantner" Or
                                       m_ProtocolID = 111 Then
                                        SPort.Write("$" & HexAddress(k + 1) & "R" & HexAddress(i + 1) & vbCr)

                                    Else
                                        SPort.Write("$" & HexAddress(k + 1) & "R" & HexAddress(i) & vbCr)
                                    End If
                                    delay_ms(200)
                                    While Not Buff_Ready And Not Waiting_timeout
                                        Application.DoEvents()
                                    End While
                                    tmrWaitingTimeout.Enabled = False
                                    WriteLogs("$" & HexAddress(k + 1) & "R" & HexAddress(i) & ":[" & res_buffer & "]")

                                    If Buff_Ready = True Then
                                        Try
                                            sensor.Sensor_Value = Trim(Mid(res_buffer, 2, 20))

                                        Catch ex As Exception
                                            sensor.Sensor_Value = -99999

                                        End Try
                                        new_logger.Sensors.Add(sensor)

                                    Else
                                        delay_ms(300)
                                        If res_buffer <> "" Then

                                            Try
                                                sensor.Sensor_Value = Trim(Mid(res_buffer, 2, 20))

                                            Catch ex As Exception
                                                sensor.Sensor_Value = -99999

                                            End Try
                                            new_logger.Sensors.Add(sensor)

                                        Else

                                            Bus_Busy = False
                                            ErrorCode = 2
                                            RaiseEvent Primary_Initilization_Error(ErrorCode)

                                            Exit Sub
                                        End If

                                    End If
                                    res_buffer = ""
                                Next i
                                dataloggers.Add(new_logger)

                            End If
                        Else
                            ' As for protocols 1, 11 and 111, Logger_Count is k, the number of
                            ' addresses before this one. m_mod_count is compared against it.
                            Logger_Count = k


                        End If
                    Else
                        Try
                            ' As above, the count stored is the number of answering addresses, k.
                            Logger_Count = k

                        Catch ex As Exception

                        End Try

                        ErrorCode = 3
                        Exit For
                    End If
                Next k
                Bus_Busy = False
                ' When both addresses answer S, Logger_Count keeps the preset 2 unless a silent V
                ' set it to k, so success then needs m_mod_count to be 2.
                If Not Logger_Count = m_mod_count Then
                    RaiseEvent Primary_Initilization_Error(ErrorCode)

                Else
                    RaiseEvent Primary_Initilization_Terminated(dataloggers)

                End If

        End Select
        Catch ex As Exception
            ' A reply too short for the parsing above throws; the bus is given back first.
            Bus_Busy = False
            ' Rethrows the same exception with its stack trace, and no Primary_Initilization event
            ' is raised for it.
            Throw
        End Try


    End Sub
End Class
