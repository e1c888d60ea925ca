' Handles text arriving on the serial port SPort and drives a log download whose state is kept in
' the string field status. Outside the download states, text is appended to s_buffer until a
' terminator arrives. It is then handed over through res_buffer, with Buff_Ready set and Bus_Busy
' cleared for the code waiting on a reply. During a download, blocks end in EOB/EOD (protocols 11,
' 111, 1) or END (protocol 9), and each line is split on "|" with its fields written to the
' average, minimum and maximum writers. When the download completes, the temp files are closed,
' turned into final files and announced through RTU_Final_File_Generated. Timers provide a reply
' timeout, periodic sampling, a polling path into the same handler and an idle count, and the
' remaining functions format addresses and turn hex single-precision fields into decimal text.
Option Compare Text
Imports System.IO
Imports System.Threading
Imports System.Timers


Partial Public Class clsLoggerInterfacemain
    '=================================================================

    Private Sub SPort_DataReceived(sender As Object, e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SPort.DataReceived
        Dim i As Integer = 0
        ' Any arrival restarts the count that tmrIdelCounter_Tick raises, so idel_counter measures
        ' timer ticks since data last came in.
        idel_counter = 0
        ' Only protocol IDs 11, 111, 1 and 9 are handled; for any other ID nothing is read, so the
        ' bytes stay in the port's input buffer.
        Select Case ProtocolID
            Case 11, 111, 1
                ' ReadExisting may return only part of a reply, so text piles up in s_buffer
                ' across events until one of the checks below accepts it.
                s_buffer &= SPort.ReadExisting
                ' Generic replies: outside the three download states, a CR, LF-CR pair, ACK, SI or
                ' NAK (Chr(21)) completes a reply. The parentheses group the Ors, so the status
                ' tests apply to every terminator. In the CONNECTED state this branch never fires,
                ' and text keeps piling up unless it contains AT+CPOWD.
                If (s_buffer.Contains(vbCr) Or
                    s_buffer.Contains(vbLf & vbCr) Or
                    s_buffer.Contains(Chr(6)) Or s_buffer.Contains(Chr(15)) Or s_buffer.Contains(Chr(21))) _
                    And status <> "WaitFor01ZResponse" And
                    status <> "WaitFor01ZOKResponse" And status <> "CONNECTED" Then

                    ' SI and LF are removed; CR and ACK are kept, since the set commands look for
                    ' ACK. Buff_Ready tells the reader that res_buffer holds a complete reply.
                    s_buffer = s_buffer.Replace(Chr(15), "")
                    s_buffer = s_buffer.Replace(vbLf, "")
                    res_buffer = s_buffer
                    s_buffer = ""
                    Bus_Busy = False
                    Buff_Ready = True
                Else
                    ' A downloaded block is complete only when its EOB or EOD marker is followed
                    ' by CRLF; EOD marks the last block and EOB that more remain. LF is not
                    ' stripped on this path, so the CRLF is still there to match.
                    If (status = "WaitFor01ZResponse" And (s_buffer.Contains("EOB" & vbCrLf) Or s_buffer.Contains("EOD" & vbCrLf))) Then
                        Dim str_Port_Bufffer As String
                        res_buffer = s_buffer
                        s_buffer = ""
                        ' The block arrived in time, so the pending reply timeout is cancelled
                        ' before parsing starts.
                        Waiting_timeout = False
                        tmrWaitingTimeout.Enabled = False
                        WriteLogs("Buffer" & vbCrLf & res_buffer)
                        str_Port_Bufffer = ""
                        Try
                            Dim bool_diag_en As Boolean = False
                            Dim st_Port_Diag As String
                            st_Port_Diag = ""
                            st_Port_Diag = st_Port_Diag & " " & "str_Port_Bufffer " & " is " & " " & res_buffer & vbCrLf
                            st_Port_Diag = st_Port_Diag & " " & "call" & " " & "DeleteGarbageChars" & vbCrLf
                            ' The cleaned text is also kept in str_Port_Bufffer, because
                            ' res_buffer is emptied after the split and the EOD/EOB test after the
                            ' loop still needs it.
                            res_buffer = DeleteGarbageChars(res_buffer)
                            str_Port_Bufffer = res_buffer
                            st_Port_Diag = st_Port_Diag & " " & "end" & " " & "DeleteGarbageChars" & vbCrLf
                            Dim StrRecived() As String
                            ' Each CRLF-separated line is one record. For "A=1|B=2" & vbCrLf &
                            ' "EOB" & vbCrLf, the split gives "A=1|B=2", "EOB" and a trailing
                            ' empty string. The marker line is skipped but the empty one is not,
                            ' so m_Bloack_Counter rises by two.
                            StrRecived = Split(res_buffer, vbCrLf)
                            res_buffer = ""
                            Try
                                For i = 0 To StrRecived.Length - 1
                                    '''''''''''''''''''''''''''''''''''''''''''''''''''''
                                    Try
                                        ' Lines that consist only of a marker carry no data and
                                        ' are neither counted nor written.
                                        If StrRecived(i) <> "EOB" And StrRecived(i) <> "EOD" Then
                                            Try
                                                ' Progress is taken before the counter is bumped:
                                                ' with 3 lines counted and m_Unread_Logs of 12, it
                                                ' is 25. The Try keeps a failed computation from
                                                ' stopping the line.
                                                m_Data_Persent = (m_Bloack_Counter / m_Unread_Logs) * 100
                                            Catch ex As Exception

                                            End Try
                                            m_Bloack_Counter += 1
                                            ' A marker glued to the end of a data line is cut off
                                            ' so it doesn't reach the output files.
                                            StrRecived(i) = StrRecived(i).Replace("EOB", "")
                                            StrRecived(i) = StrRecived(i).Replace("EOD", "")
                                            Dim DayLogStrx() As String

                                            ' Each "|" field is routed by the tag it contains:
                                            ' "=1" goes to the average writer, "=2" to minimum and
                                            ' "=3" to maximum. The tests are independent, so a
                                            ' field holding two tags is written to both files, and
                                            ' a field such as "X=13" counts as "=1".
                                            DayLogStrx = Split(StrRecived(i), "|")
                                            For j As Integer = 0 To DayLogStrx.Length - 1
                                                ' Empty fields, from doubled or trailing "|", are
                                                ' skipped.
                                                If DayLogStrx(j).Length > 0 Then
                                                    Dim strmin As String = ""
                                                    Dim strmax As String = ""
                                                    Dim StrAvG As String = ""
                                                    If DayLogStrx(j).Contains("=1") Then '//avrage
                                                        StrAvG = Replace(DayLogStrx(j), "|", "")
                                                        StrAvG = Replace(DayLogStrx(j), vbCrLf, "")
                                                        srLogsAVG.Write(StrAvG & vbCrLf)
                                                    End If
                                                    If DayLogStrx(j).Contains("=2") Then '//Min
                                                        strmin = Replace(DayLogStrx(j), "|", "")
                                                        strmin = Replace(strmin, vbCrLf, "")
                                                        srLogsMIN.Write(strmin & vbCrLf)
                                                    End If
                                                    If DayLogStrx(j).Contains("=3") Then '//Max
                                                        strmax = Replace(DayLogStrx(j), "|", "")
                                                        strmax = Replace(strmax, vbCrLf, "")
                                                        srLogsMAx.Write(strmax & vbCrLf)
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Catch ex As Exception
                                        ' A failing line is logged, and the loop moves on to the
                                        ' next one.
                                        WriteLogs("jalbetec eob error1" & ex.Message)
                                    End Try
                                Next
                            Catch ex As Exception
                                WriteLogs("jalbetec eob error2" & ex.Message)
                            End Try
                            ' Completion is judged on the whole cleaned block. EOD forces progress
                            ' to 100, which the ACK branch reads to decide whether to finish; EOB
                            ' leaves the progress that the line count produced.
                            If str_Port_Bufffer.Contains("EOD" & vbCrLf) Then
                                m_Data_Persent = 100
                                isfinish = True
                            ElseIf str_Port_Bufffer.Contains("EOB" & vbCrLf) Then
                                WriteLogs("Lordabex-" & ">there are still some unread logs. ")
                            End If
                            ' Every parsed block is acknowledged. The status changes before the
                            ' write so that the device's ACK, which arrives in a later event, is
                            ' matched by the next branch.
                            status = "WaitFor01ZOKResponse"
                            WriteLogs("sending $01ZEOK")
                            SPort.Write("$01ZEOK" & vbCrLf)
                        Catch ex As Exception
                            WriteLogs("error " & ex.Message)
                        End Try


                    ElseIf status = "WaitFor01ZOKResponse" And s_buffer.Contains(Chr(6)) Then
                        res_buffer = s_buffer
                        s_buffer = ""
                        WriteLogs("Lordabex->WaitFor01ZOKResponse with MINMAXAVG")
                        Try
                            tmrWaitingTimeout.Enabled = False
                            Waiting_timeout = False
                            ' This still points at the previous average path; it is set again once
                            ' a new final average path has been built.
                            m_Real_FileShow = m_Real_Fileavg
                            ' The download ends only when progress is exactly 100, reached through
                            ' EOD or when the count ratio hits 100; any other value asks for the
                            ' next block.
                            If m_Data_Persent = 100 Then
                                status = "CONNECTED"
                                ' Each writer is closed in its own Try so one failure doesn't keep
                                ' the others open. Closing flushes them, so the FileInfo lengths
                                ' below count everything written.
                                Try
                                    srLogs.Close()
                                    srLogs.Dispose()
                                Catch ex As Exception

                                End Try
                                Try
                                    srLogsAVG.Close()

                                Catch ex As Exception

                                End Try
                                Try
                                    srLogsMIN.Close()

                                Catch ex As Exception

                                End Try
                                Try
                                    srLogsMAx.Close()
                                Catch ex As Exception

                                End Try
                                Dim myfileInfo As System.IO.FileInfo
                                myfileInfo = New System.IO.FileInfo(m_Temp_File)

                                ' Length is read after the writers are closed, so it is current.
                                ' An empty temp file is deleted with no event. A missing file
                                ' makes Length throw; the outer Catch logs it, and the remaining
                                ' files are skipped.
                                If myfileInfo.Length > 0 Then
                                    Try
                                        ' The final name drops every "temp" in the path,
                                        ' case-sensitively: "C:\Logs\tempA.txt" becomes
                                        ' "C:\Logs\A.txt".
                                        m_Real_File = m_Temp_File.Replace("temp", "")
                                        Temp2RealValue(m_Temp_File, m_Real_File)
                                        ' Subscribers get the final path plus a registry value
                                        ' read through GetRegKey. A failure in Temp2RealValue or
                                        ' in a handler is swallowed, and the next file is still
                                        ' processed.
                                        RaiseEvent RTU_Final_File_Generated(m_Real_File, GetRegKey("Software\Lordabex\AWS\Config", "WMOCode"))
                                    Catch ex As Exception

                                    End Try
                                Else
                                    File.Delete(m_Temp_File)
                                End If

                                ' The same finalize-or-delete step repeats for the average,
                                ' maximum and minimum temp files, and each one is announced
                                ' separately.
                                Dim myAvCllectorInfo As System.IO.FileInfo
                                myAvCllectorInfo = New System.IO.FileInfo(m_Temp_Fileavg)

                                If myAvCllectorInfo.Length > 0 Then
                                    Try
                                        m_Real_Fileavg = m_Temp_Fileavg.Replace("temp", "")
                                        Temp2RealValue(m_Temp_Fileavg, m_Real_Fileavg)
                                        RaiseEvent RTU_Final_File_Generated(m_Real_Fileavg, GetRegKey("Software\Lordabex\AWS\Config", "WMOCode"))
                                    Catch ex As Exception

                                    End Try
                                Else
                                    File.Delete(m_Temp_Fileavg)
                                End If

                                Dim myAvCllectorMinfo As System.IO.FileInfo
                                myAvCllectorMinfo = New System.IO.FileInfo(m_Temp_Filemax)

                                If myAvCllectorMinfo.Length > 0 Then
                                    Try
                                        m_Real_Filemax = m_Temp_Filemax.Replace("temp", "")
                                        Temp2RealValue(m_Temp_Filemax, m_Real_Filemax)
                                        RaiseEvent RTU_Final_File_Generated(m_Real_Filemax, GetRegKey("Software\Lordabex\AWS\Config", "WMOCode"))
                                    Catch ex As Exception

                                    End Try
                                Else
                                    File.Delete(m_Temp_Filemax)
                                End If

                                Dim myAvCllectorMaxinfo As System.IO.FileInfo
                                myAvCllectorMaxinfo = New System.IO.FileInfo(m_Temp_Filemin)

                                If myAvCllectorMaxinfo.Length > 0 Then
                                    Try
                                        m_Real_Filemin = m_Temp_Filemin.Replace("temp", "")
                                        Temp2RealValue(m_Temp_Filemin, m_Real_Filemin)
                                        RaiseEvent RTU_Final_File_Generated(m_Real_Filemin, GetRegKey("Software\Lordabex\AWS\Config", "WMOCode"))
                                    Catch ex As Exception

                                    End Try
                                Else
                                    File.Delete(m_Temp_Filemin)
                                End If
                                ' The bus is released here and again in Finally, and isfinish
                                ' tells the caller that the download is over.
                                Bus_Busy = False
                                Buff_Ready = True
                                s_buffer = ""
                                isfinish = True
                                m_Real_FileShow = m_Real_Fileavg
                            Else
                                m_Real_FileShow = m_Real_Fileavg
                                ' More blocks remain: a 30,000 ms timeout is re-armed so that a
                                ' silent device has its bus freed by tmrWaitingTimeout_Tick, the
                                ' state moves back to waiting for a block, and the next block is
                                ' requested.
                                tmrWaitingTimeout.Interval = 30000
                                tmrWaitingTimeout.Enabled = True
                                status = "WaitFor01ZResponse"
                                WriteLogs("sending $01ZE24")
                                SPort.Write("$01ZE24" & vbCrLf)
                            End If
                        Catch ex As Exception
                            WriteLogs("Lordabex->WaitFor01ZOKResponse error:" & ex.Message)
                        Finally
                            ' Finally frees the bus even if the steps above threw, so the caller
                            ' waiting on Buff_Ready does not hang.
                            Bus_Busy = False
                            Buff_Ready = True
                        End Try
                    ElseIf s_buffer.Contains("AT+CPOWD") Then
                        WriteLogs("lordabex-> AT+CPOWD=1 ")
                        status = "DISCONNECTING"
                        s_buffer = ""
                        res_buffer = ""
                        Bus_Busy = False
                        Buff_Ready = True
                    Else

                    End If
                End If

            ' Protocol 9 uses END as its completion marker, and this handler sends nothing back to
            ' the device on this path.
            Case 9   'metadata and data
                '------------------------------------------------------------lordabex_logger protocol
                s_buffer &= SPort.ReadExisting
                ' The same generic-reply rule as above applies, with fewer terminators (CR, ACK or
                ' SI), and the download state is WaitFor01ZEDTResponse.
                If (s_buffer.Contains(vbCr) Or
                  s_buffer.Contains(Chr(6)) Or s_buffer.Contains(Chr(15))) And
                    status <> "WaitFor01ZEDTResponse" And
                   status <> "WaitFor01ZOKResponse" And status <> "CONNECTED" Then

                    s_buffer = s_buffer.Replace(Chr(15), "")
                    s_buffer = s_buffer.Replace(vbLf, "")
                    res_buffer = s_buffer
                    s_buffer = ""
                    Bus_Busy = False
                    Buff_Ready = True
                Else
                    ' END anywhere in the buffer completes the download; no CRLF is required after
                    ' it.
                    If (status = "WaitFor01ZEDTResponse" And s_buffer.Contains("END")) Then
                        Dim str_Port_Bufffer As String
                        res_buffer = s_buffer
                        s_buffer = ""
                        Waiting_timeout = False
                        tmrWaitingTimeout.Enabled = False
                        WriteLogs("Buffer==" & res_buffer)
                        str_Port_Bufffer = ""
                        Try
                            Dim bool_diag_en As Boolean = False
                            Dim st_Port_Diag As String
                            st_Port_Diag = ""
                            st_Port_Diag = st_Port_Diag & " " & "str_Port_Bufffer " & " is " & " " & res_buffer & vbCrLf
                            st_Port_Diag = st_Port_Diag & " " & "call" & " " & "DeleteGarbageChars" & vbCrLf
                            res_buffer = DeleteGarbageChars(res_buffer)
                            str_Port_Bufffer = res_buffer
                            st_Port_Diag = st_Port_Diag & " " & "end" & " " & "DeleteGarbageChars" & vbCrLf
                            Dim StrRecived() As String
                            StrRecived = Split(res_buffer, vbCrLf)
                            res_buffer = ""
                            Try
                                For i = 0 To StrRecived.Length - 1
                                    '''''''''''''''''''''''''''''''''''''''''''''''''''''
                                    Try
                                        ' A line that is exactly END is skipped; other lines are
                                        ' counted and routed as in the block protocol.
                                        If StrRecived(i) = "END" Then
                                        Else
                                            Try
                                                m_Data_Persent = (m_Bloack_Counter / m_Unread_Logs) * 100
                                            Catch ex As Exception

                                            End Try
                                            m_Bloack_Counter += 1
                                            ' Only END is treated as a marker here, so EOB or EOD
                                            ' text stays in the line.
                                            StrRecived(i) = StrRecived(i).Replace("END", "")
                                            Dim DayLogStrx() As String

                                            DayLogStrx = Split(StrRecived(i), "|")
                                            For j As Integer = 0 To DayLogStrx.Length - 1
                                                If DayLogStrx(j).Length > 0 Then
                                                    Dim strmin As String = ""
                                                    Dim strmax As String = ""
                                                    Dim StrAvG As String = ""
                                                    If DayLogStrx(j).Contains("=1") Then '//avrage
                                                        StrAvG = Replace(DayLogStrx(j), "|", "")
                                                        StrAvG = Replace(DayLogStrx(j), vbCrLf, "")
                                                        srLogsAVG.Write(StrAvG & vbCrLf)
                                                    End If
                                                    If DayLogStrx(j).Contains("=2") Then '//Min
                                                        strmin = Replace(DayLogStrx(j), "|", "")
                                                        strmin = Replace(strmin, vbCrLf, "")
                                                        srLogsMIN.Write(strmin & vbCrLf)
                                                    End If
                                                    If DayLogStrx(j).Contains("=3") Then '//Max
                                                        strmax = Replace(DayLogStrx(j), "|", "")
                                                        strmax = Replace(strmax, vbCrLf, "")
                                                        srLogsMAx.Write(strmax & vbCrLf)
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Catch ex As Exception
                                        WriteLogs("jalbetec END error1" & ex.Message)
                                    End Try
                                Next
                            Catch ex As Exception
                                WriteLogs("jalbetec END error2" & ex.Message)
                            End Try
                            ' Entering this branch required END in the raw buffer; this test runs
                            ' on the cleaned copy and sets progress to 100.
                            If str_Port_Bufffer.Contains("END") Then
                                m_Data_Persent = 100
                                isfinish = True
                            End If
                        Catch ex As Exception
                            WriteLogs("error " & ex.Message)
                        End Try

                        ' Finalizing runs in its own Try, right after parsing and with no ACK
                        ' round, so it is still attempted when parsing threw.
                        Try
                            tmrWaitingTimeout.Enabled = False
                            Waiting_timeout = False
                            ' If progress is below 100, nothing is requested. Status stays
                            ' WaitFor01ZEDTResponse with the timeout already off, so only new data
                            ' containing END moves it on.
                            If m_Data_Persent = 100 Then
                                status = "CONNECTED"
                                Try
                                    srLogs.Close()
                                    srLogs.Dispose()
                                Catch ex As Exception

                                End Try
                                Try
                                    srLogsAVG.Close()

                                Catch ex As Exception

                                End Try
                                Try
                                    srLogsMIN.Close()

                                Catch ex As Exception

                                End Try
                                Try
                                    srLogsMAx.Close()
                                Catch ex As Exception

                                End Try
                                Dim myfileInfo As System.IO.FileInfo
                                myfileInfo = New System.IO.FileInfo(m_Temp_File)

                                If myfileInfo.Length > 0 Then
                                    Try
                                        m_Real_File = m_Temp_File.Replace("temp", "")
                                        Temp2RealValue(m_Temp_File, m_Real_File)
                                        RaiseEvent RTU_Final_File_Generated(m_Real_File, GetRegKey("Software\Lordabex\AWS\Config", "WMOCode"))
                                    Catch ex As Exception

                                    End Try
                                Else
                                    File.Delete(m_Temp_File)
                                End If

                                Dim myAvCllectorInfo As System.IO.FileInfo
                                myAvCllectorInfo = New System.IO.FileInfo(m_Temp_Fileavg)

                                If myAvCllectorInfo.Length > 0 Then
                                    Try
                                        m_Real_Fileavg = m_Temp_Fileavg.Replace("temp", "")
                                        Temp2RealValue(m_Temp_Fileavg, m_Real_Fileavg)
                                        RaiseEvent RTU_Final_File_Generated(m_Real_Fileavg, GetRegKey("Software\Lordabex\AWS\Config", "WMOCode"))
                                    Catch ex As Exception

                                    End Try
                                Else
                                    File.Delete(m_Temp_Fileavg)
                                End If

                                Dim myAvCllectorMinfo As System.IO.FileInfo
                                myAvCllectorMinfo = New System.IO.FileInfo(m_Temp_Filemax)

                                If myAvCllectorMinfo.Length > 0 Then
                                    Try
                                        m_Real_Filemax = m_Temp_Filemax.Replace("temp", "")
                                        Temp2RealValue(m_Temp_Filemax, m_Real_Filemax)
                                        RaiseEvent RTU_Final_File_Generated(m_Real_Filemax, GetRegKey("Software\Lordabex\AWS\Config", "WMOCode"))
                                    Catch ex As Exception

                                    End Try
                                Else
                                    File.Delete(m_Temp_Filemax)
                                End If

                                Dim myAvCllectorMaxinfo As System.IO.FileInfo
                                myAvCllectorMaxinfo = New System.IO.FileInfo(m_Temp_Filemin)

                                If myAvCllectorMaxinfo.Length > 0 Then
                                    Try
                                        m_Real_Filemin = m_Temp_Filemin.Replace("temp", "")
                                        Temp2RealValue(m_Temp_Filemin, m_Real_Filemin)
                                        RaiseEvent RTU_Final_File_Generated(m_Real_Filemin, GetRegKey("Software\Lordabex\AWS\Config", "WMOCode"))
                                    Catch ex As Exception

                                    End Try
                                Else
                                    File.Delete(m_Temp_Filemin)
                                End If
                                Bus_Busy = False
                                Buff_Ready = True
                                s_buffer = ""
                                isfinish = True
                                m_Real_FileShow = m_Real_Fileavg
                                ' Protocol 9 starts the main window's finishing timer; the block
                                ' protocol does not. This runs on the port's thread, whose default
                                ' instance would be another, hidden frmMain.
                                CType(Application.OpenForms("frmMain"), frmMain).tmrFinishreadLog.Enabled = True
                            Else

                            End If
                        Catch ex As Exception
                            WriteLogs("Lordabex->WaitFor01ZOKResponse error:" & ex.Message)
                        Finally
                            Bus_Busy = False
                            Buff_Ready = True
                        End Try
                    ElseIf s_buffer.Contains("AT+CPOWD") Then
                        WriteLogs("lordabex-> AT+CPOWD=1 ")
                        status = "DISCONNECTING"
                        s_buffer = ""
                        res_buffer = ""
                        Bus_Busy = False
                        Buff_Ready = True
                    Else

                    End If
                End If

        End Select
    End Sub

#Region "Timer Section"
    ''' <summary>
    ''' Busy-waits while pumping the message loop so the UI keeps responding. A tick is 100 ns, so
    ''' the wait is ms * 10^4 ticks; 250 ms waits 2,500,000 ticks. DoEvents lets other handlers,
    ''' including re-entrant ones, run during the wait.
    ''' </summary>
    Public Sub delay_ms(ByVal ms As Long)
        Dim StartTicks As Long = Now.Ticks
        Do Until (Now.Ticks - StartTicks) >=
            (ms * 10 ^ 4)
            Application.DoEvents()
        Loop
    End Sub

    ''' <summary>
    ''' Returns two-digit uppercase hex: 10 gives "0A", 200 gives "C8".
    ''' </summary>
    Public Function HexAddress(ByVal add As Byte) As String
        If add < 16 Then
            Return "0" & Hex(add)
        Else
            Return Hex(add)
        End If
    End Function
    ''' <summary>
    ''' Returns two-digit decimal text: 7 gives "07", 42 gives "42". The Byte is converted to text
    ''' implicitly.
    ''' </summary>
    Public Function _00Address(ByVal add As Byte) As String
        If add < 10 Then
            Return "0" & add
        Else
            Return add
        End If
    End Function

    ''' <summary>
    ''' Interval goes to a System.Timers.Timer, so it is in milliseconds. Turning sampling off keeps
    ''' the old interval, and m_auto_sample mirrors whether the timer runs.
    ''' </summary>
    Public Sub AutoSampeling(ByVal Auto As Boolean, ByVal Interval As Long)
        If Auto Then
            SamplingTimer.Interval = Interval
            SamplingTimer.Enabled = True
            m_auto_sample = True
        Else
            SamplingTimer.Enabled = False
            m_auto_sample = False
        End If
    End Sub
    ''' <summary>
    ''' Uses whatever interval the timer already has.
    ''' </summary>
    Public Sub AutoSampeling(ByVal Auto As Boolean)
        If Auto Then
            SamplingTimer.Enabled = True
            m_auto_sample = True
        Else
            SamplingTimer.Enabled = False
            m_auto_sample = False
        End If
    End Sub

    ''' <summary>
    ''' Each elapse reads the channels. System.Timers.Timer raises Elapsed on a thread-pool thread,
    ''' not the UI thread.
    ''' </summary>
    Public Sub SamplingTimer_Tick() Handles SamplingTimer.Elapsed
        ReadChannels()
    End Sub

    Public Sub tmrWaitingTimeout_Tick() Handles tmrWaitingTimeout.Elapsed
        ' Disabling itself makes the timeout fire once per arming. A log download that gets no
        ' answer in time gives the bus back, since no reply will release it.
        tmrWaitingTimeout.Enabled = False
        Waiting_timeout = True
        If status = "WaitFor01ZResponse" Or status = "WaitFor01ZEDTResponse" Then Bus_Busy = False
    End Sub

    ''' <summary>
    ''' Polls the port and calls the same handler directly when bytes are waiting, passing Nothing
    ''' as the event args, which the handler never reads. Errors are ignored, and Start re-arms the
    ''' timer after every poll.
    ''' </summary>
    Private Sub tmrMonoReceive_Elapsed() Handles tmrMonoReceive.Elapsed
        Try
            If SPort.IsOpen AndAlso SPort.BytesToRead > 0 Then SPort_DataReceived(SPort, Nothing)
        Catch ex As Exception
        End Try
        tmrMonoReceive.Start()
    End Sub

    ''' <summary>
    ''' Counts elapses since the last received data, because SPort_DataReceived resets the counter.
    ''' </summary>
    Public Sub tmrIdelCounter_Tick() Handles tmrIdelCounter.Elapsed
        idel_counter += 1
    End Sub


#End Region


    ''' <summary>
    ''' Each ";"-separated field is read as the hex bits of a single, rounded to two places and
    ''' joined with trailing commas. The loop stops at Count - 2, so the text after the last ";" is
    ''' dropped: "41200000;3F800000;" gives "10,1,". Any exception returns an empty string.
    ''' </summary>
    Public Function Convert_Hex_log_to_Dec(ByVal strHex As String) As String
        Dim decValue As Long
        Dim StrDeclog() As String
        Dim tmpstr As String = ""
        Dim StrResault As String = ""
        Try
            StrDeclog = Split(strHex, ";", -1, CompareMethod.Binary)
            For decValue = 0 To StrDeclog.Count - 2
                tmpstr = CType(Math.Round(HexStringToSingle(StrDeclog(decValue)), 2), String)
                StrResault = StrResault & tmpstr & ","
            Next
            Return StrResault
        Catch ex As Exception
            Convert_Hex_log_to_Dec = ""
        End Try

    End Function
    ''' <summary>
    ''' Takes the part before the first "|", splits it on ";" and drops the last field; fields that
    ''' are not numeric become 99999. "12;ab;7;|x" gives "12,99999,7,". Any exception returns an
    ''' empty string.
    ''' </summary>
    Public Function Convert_Dec_2_25_DEC(ByVal strHex As String) As String
        Dim decValue As Long
        Dim StrDeclog() As String, str24() As String
        Dim tmpstr As String = ""
        Dim StrResault As String = ""
        Try

            str24 = Split(strHex, "|", -1, CompareMethod.Binary)

            StrDeclog = Split(str24(0), ";", -1, CompareMethod.Binary)
            For decValue = 0 To StrDeclog.Count - 2
                tmpstr = StrDeclog(decValue)
                If IsNumeric(tmpstr) Then
                    StrResault = StrResault & tmpstr & ","
                Else
                    StrResault = StrResault & "99999" & ","
                End If
            Next
            Return StrResault
        Catch ex As Exception
            Convert_Dec_2_25_DEC = ""
        End Try

    End Function

    ''' <summary>
    ''' Builds a bit string by passing each character's code to HexNibleToBin, then reads it as an
    ''' IEEE 754 single: bit 1 is the sign, bits 2-9 the exponent with bias 127, and bits 10-32 the
    ''' fraction. For 41200000, the exponent field is 130, giving 3, and the fraction is .25, so the
    ''' result is 1.25 * 2^3 = 10.
    ''' </summary>
    Public Function HexStringToSingle(ByVal strHex As String) As Single
        Dim u As String = "" : For i As Long = 1 To Len(strHex) : u = u & HexNibleToBin(Asc(Mid(strHex, i, 1))) : Next
        Dim mySign As Long : If CDbl(Mid(u, 1, 1)) = 0 Then mySign = 1 Else mySign = -1
        Dim myExp As String = Mid(u, 2, 8)
        Dim myFrac As String = Mid(u, 10, 23)
        Dim decExp As Long = ByteBinToUnsignedDec(myExp) - 127
        Dim decFrac As Single = 1 + FracByteBinToUnsignedDec(myFrac)
        ' An all-zero exponent is the subnormal case. A zero fraction returns 0, dropping the sign
        ' of -0; otherwise the value is fraction * 2^-126 with no implied 1. An exponent field of
        ' 255 takes the normal path.
        If decExp = -127 Then
            If decFrac = 1.0 Then Return 0 Else Return mySign * (2 ^ (decExp + 1)) * (decFrac - 1)
        Else
            Return mySign * (2 ^ decExp) * decFrac
        End If
    End Function


End Class
