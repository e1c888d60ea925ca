' Polls data loggers over the serial port and stores each sensor's reading, choosing the command
' scheme from m_ProtocolID. A poll disables SamplingTimer, waits for Bus_Busy to clear, marks the
' bus busy, then sends commands. After each command it spins on Buff_Ready and Waiting_timeout,
' which change outside this method while Application.DoEvents runs. Replies arrive in res_buffer,
' either as one pipe-separated reply for all sensors of the first logger or as one reply per
' channel. Afterwards it raises Polling_Terminated only if no error was flagged, then
' Good_Time_For_Read_Logs and Good_Time_For_Synch, and finally frees the bus and restores the
' sampling timer when m_auto_sample is set.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Timers
Imports System.IO.Ports

Partial Public Class clsLoggerInterfacemain
    Public Sub ReadChannels()
        Dim Res_arr() As String
        Dim Err_t As Boolean
        Dim ErrLab As String

        ErrLab = ""
        Err_t = False
        Dim tCurr As Long = 0
        ' The protocol ID is read once, so one branch handles the whole call.
        Dim pid As Long = m_ProtocolID
        Select Case pid
            Case 1, 11, 111
                ' Sampling is paused for the length of the poll; the Finally block turns it back
                ' on only when m_auto_sample is set.
                SamplingTimer.Enabled = False
                ' Waits, while still pumping UI and timer events, until any poll already in
                ' progress clears Bus_Busy; only then is the bus taken.
                While Bus_Busy : Application.DoEvents() : End While
                read_chan_counter += 1
                Bus_Busy = True
                WriteLogs(" PARTO-ADV-CMD:[" & GetRegKey("Software\Lordabex\AWS\Config", "PARTO-ADV-CMD") & "] ,ProtocolID=" & ProtocolID)
                Try
                    ' Under Option Strict Off the registry string is converted to Boolean. A value
                    ' that cannot convert throws, and the outer Catch ends the poll with the bus
                    ' released. AndAlso reads it only for protocol 11.
                    If (ProtocolID = 11 AndAlso GetRegKey("Software\Lordabex\AWS\Config", "PARTO-ADV-CMD")) Or ProtocolID = 9 Then
                        ' Each exchange starts with an empty buffer and both flags cleared, so a
                        ' stale reply or an earlier timeout cannot end the wait at once.
                        res_buffer = ""
                        Waiting_timeout = False
                        Buff_Ready = False
                        tmrWaitingTimeout.Interval = 1000
                        tmrWaitingTimeout.Enabled = True

                        SPort.Write("$01ZRT" & vbCr)

                        ' Ends when a reply is ready or the 1000 ms timeout fires; if both are
                        ' set, Buff_Ready decides the outcome below.
                        While Not Buff_Ready And Not Waiting_timeout : Application.DoEvents() : End While
                        tmrWaitingTimeout.Enabled = False
                        If Buff_Ready Then
                            Try
                                Res_arr = Split(res_buffer, "|", -1, CompareMethod.Text)
                                WriteLogs("zrt" & res_buffer)

                                ' The reply ends with a separator, so it splits into one more
                                ' piece than there are sensors. For example, "12.5|abc|7|" gives
                                ' four pieces; with three sensors the values become 12.5, 99999
                                ' and 7. Any other count flags an error and stores nothing.
                                If dataloggers(0).Sensors.Count = Res_arr.Count - 1 Then
                                    For I = 0 To Res_arr.Count - 2
                                        If IsNumeric(Trim(Res_arr(I))) Then
                                            dataloggers(0).Sensors(I).Sensor_Value = Val(Trim(Res_arr(I)))
                                        Else
                                            dataloggers(0).Sensors(I).Sensor_Value = 99999
                                        End If
                                    Next
                                Else 'Error Sensor Table

                                    Err_t = True

                                End If
                            Catch ex As Exception
                                Err_t = True
                            End Try
                        Else
                            ' No reply within the timeout counts as an error, so
                            ' Polling_Terminated is not raised.
                            Err_t = True
                        End If
                        res_buffer = ""
                    Else '*************************************
                        For I = 0 To Logger_Count - 1
                            delay_ms(50)


                            ' Each channel is a separate request and reply with its own timeout
                            ' and a fresh buffer.
                            For j = 0 To dataloggers(I).Logger_ChannelNo - 1

                                res_buffer = ""
                                Waiting_timeout = False
                                Buff_Ready = False
                                ' Protocol 1 allows 3000 ms per reply; the others allow 1000 ms.
                                If m_ProtocolID = 1 Then
                                    tmrWaitingTimeout.Interval = 3000
                                Else
                                    tmrWaitingTimeout.Interval = 1000
                                End If

                                tmrWaitingTimeout.Enabled = True
                                ' Option Compare Text makes this vendor match case-insensitive.
                                ' Gantner loggers and protocol 111 number channels from 1, others
                                ' from 0, so channel j = 0 is sent as HexAddress(1) or
                                ' HexAddress(0).
                                If (dataloggers(I).Logger_Vendor = "Gantner") Or m_ProtocolID = 111 Then
                                    SPort.Write("$" & HexAddress(I + 1) & "R" & HexAddress(j + 1) & vbCr)
                                Else
                                    SPort.Write("$" & HexAddress(I + 1) & "R" & HexAddress(j) & vbCr)
                                End If
                                While Not Buff_Ready And Not Waiting_timeout : Application.DoEvents() : End While
                                tmrWaitingTimeout.Enabled = False
                                WriteLogs(dataloggers(I).Sensors(j).Sensor_Name & ":[" & res_buffer & "]")
                                If Buff_Ready Then
                                    Try
                                        ' The first character of the reply is skipped before
                                        ' parsing; a reply such as ">+12.5" stores 12.5.
                                        ' Non-numeric text stores 99999.
                                        If IsNumeric(Trim(Mid(res_buffer, 2))) Then
                                            dataloggers(I).Sensors(j).Sensor_Value = Val(Trim(Mid(res_buffer, 2)))
                                        Else
                                            dataloggers(I).Sensors(j).Sensor_Value = 99999
                                        End If
                                    Catch ex As Exception
                                        ' A parse failure stores -99999 and leaves only this
                                        ' logger's channel loop; Err_t stays False, so the next
                                        ' logger is still polled and Polling_Terminated is still
                                        ' raised.
                                        dataloggers(I).Sensors(j).Sensor_Value = -99999
                                        Exit For
                                    End Try

                                Else
                                    ' A timeout sets Err_t, which also stops the remaining loggers
                                    ' at the check after this loop.
                                    Err_t = True
                                    Exit For
                                End If
                                res_buffer = ""
                            Next
                            If Err_t Then Exit For
                        Next
                        '*************************************
                    End If
                    If Not Err_t Then
                        RaiseEvent Polling_Terminated(dataloggers)

                    Else


                    End If

                    ' The bus is released before the follow-up events so their handlers can use
                    ' it; a handler waiting on Bus_Busy would otherwise never continue.
                    Bus_Busy = False
                    ' Exceptions from each handler are swallowed so one failing subscriber does
                    ' not stop the other event from being raised.
                    Try
                        RaiseEvent Good_Time_For_Read_Logs()
                    Catch ex As Exception

                    End Try
                    Try
                        RaiseEvent Good_Time_For_Synch(dataloggers)
                    Catch ex As Exception

                    End Try
                Catch ex As Exception
                    WriteLogs("ReadChannels error:" & ex.Message)
                Finally
                    ' Runs on the error path too, including registry or serial failures caught
                    ' above, so the bus is released and sampling resumes either way.
                    Bus_Busy = False
                    If m_auto_sample Then SamplingTimer.Enabled = True
                End Try

            ' Protocol 9 repeats the same sequence with an empty per-channel branch: when the
            ' condition below is false no sensor is read, yet Err_t stays False and the events are
            ' still raised. Errors caught in this branch are not logged.
            Case 9

                SamplingTimer.Enabled = False
                While Bus_Busy : Application.DoEvents() : End While
                read_chan_counter += 1
                Bus_Busy = True
                WriteLogs(" PARTO-ADV-CMD:[" & GetRegKey("Software\Lordabex\AWS\Config", "PARTO-ADV-CMD") & "] ,ProtocolID=" & ProtocolID)
                Try
                    If (ProtocolID = 11 AndAlso GetRegKey("Software\Lordabex\AWS\Config", "PARTO-ADV-CMD")) Or ProtocolID = 9 Then
                        res_buffer = ""
                        Waiting_timeout = False
                        Buff_Ready = False
                        tmrWaitingTimeout.Interval = 1000
                        tmrWaitingTimeout.Enabled = True

                        SPort.Write("$01ZRT" & vbCr)

                        While Not Buff_Ready And Not Waiting_timeout : Application.DoEvents() : End While
                        tmrWaitingTimeout.Enabled = False
                        If Buff_Ready Then
                            Try
                                Res_arr = Split(res_buffer, "|", -1, CompareMethod.Text)
                                WriteLogs("zrt=>" & res_buffer)

                                If dataloggers(0).Sensors.Count = Res_arr.Count - 1 Then
                                    For I = 0 To Res_arr.Count - 2
                                        If IsNumeric(Trim(Res_arr(I))) Then
                                            dataloggers(0).Sensors(I).Sensor_Value = Val(Trim(Res_arr(I)))
                                        Else
                                            dataloggers(0).Sensors(I).Sensor_Value = 99999
                                        End If
                                    Next
                                Else 'Error Sensor Table

                                    Err_t = True

                                End If
                            Catch ex As Exception
                                Err_t = True
                            End Try
                        Else
                            Err_t = True
                        End If
                        res_buffer = ""
                    Else '*************************************

                        '*************************************
                    End If
                    If Not Err_t Then
                        RaiseEvent Polling_Terminated(dataloggers)

                    Else


                    End If

                    Bus_Busy = False
                    Try
                        RaiseEvent Good_Time_For_Read_Logs()
                    Catch ex As Exception

                    End Try
                    Try
                        RaiseEvent Good_Time_For_Synch(dataloggers)
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                Finally
                    Bus_Busy = False
                    If m_auto_sample Then SamplingTimer.Enabled = True
                End Try

            ' Any other protocol ID skips the bus, the timers and all events.
            Case Else

        End Select


        read_chan_counter -= 1
    End Sub

End Class
