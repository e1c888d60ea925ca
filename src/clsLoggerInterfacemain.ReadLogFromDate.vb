' Starts a logger download of records from a given date-time over the serial port, for the logger
' protocol. It stops automatic sampling, waits for and claims the shared bus, and resets the
' response buffer and flags. It then arms a three-second timeout and opens four timestamped temp
' files (plain, AVG, MAX, MIN) under a per-station folder. Last, it sends the request, leaving the
' reply and the temp writers to the code that handles incoming data and the timeout.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading

Partial Public Class clsLoggerInterfacemain

    Public Function Read_Log_DT(ByVal dt As String) As String()
        Dim Result() As String
        Dim RegKey As Microsoft.Win32.RegistryKey

        Dim Command_Buffer As String
        Dim Command_Error As String
        Dim Command_Log_Component As String
        Dim Spent_Energy As Long
        Dim Bytes_Read As Long
        Dim tst As List(Of String)
        RegKey = Microsoft.Win32.Registry.LocalMachine
        Command_Buffer = ""
        Command_Error = ""
        Command_Log_Component = ""
        Spent_Energy = 0
        Bytes_Read = 0
        tst = New List(Of String)
        ' Only protocol ID 9 is handled; any other ID skips the whole body.
        Select Case m_ProtocolID
            Case 9             'LOGGER Protocoli
                ' The timer is stopped before the wait so that no new sampling cycle can try to
                ' take the bus while this read is queued.
                SamplingTimer.Enabled = False
                ' DoEvents keeps the message loop running, so whatever holds the bus can finish
                ' and clear Bus_Busy; without it this loop would never end.
                Do While Bus_Busy = True
                    System.Windows.Forms.Application.DoEvents()
                Loop
                Bus_Busy = True


                Try
                    ' With no loggers configured, the bus is released, sampling goes on as before
                    ' and a single empty string is returned.
                    If Logger_Count <= 0 Then
                        Bus_Busy = False
                        If m_auto_sample Then SamplingTimer.Enabled = True

                        ReDim Preserve Result(0)
                        Result(0) = ""
                        Return Result
                    End If


                    ' The reply buffer, timeout counter and ready flag are cleared so that
                    ' leftovers from a previous exchange are not read as this reply.
                    res_buffer = ""
                    Waiting_timeout = 0
                    Buff_Ready = 0
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    Try
                        ' The station folder is the receive folder plus the registry WMOCode
                        ' value. Replace collapses doubled separators, so a receive folder ending
                        ' in "\" still yields a single "\" before the code.
                        m_datafolder = (GetReceiveFolder() & "\" & GetRegKey("Software\Lordabex\AWS\Config", "WMOCode") & "\").Replace("\\", "\")
                        If Not (System.IO.Directory.Exists(m_datafolder)) Then

                            System.IO.Directory.CreateDirectory(m_datafolder)
                        End If
                        ' The name is the code, then "temp_", then the current time to the minute,
                        ' with the seconds fixed as "00".
                        m_Temp_File = (GetReceiveFolder() & "\" & GetRegKey("Software\Lordabex\AWS\Config", "WMOCode") & "\" & GetRegKey("Software\Lordabex\AWS\Config", "WMOCode") & "temp_" & Format(Now, "yyyyMMdd_HHmm") & "00" & ".txt").Replace("\\", "\")

                        Dim st As Long
                        st = 0


                        ' If building these names fails, the AVG, MAX and MIN fields keep whatever
                        ' paths they held before.
                        Try
                            m_Temp_Fileavg = (GetReceiveFolder() & "\" & GetRegKey("Software\Lordabex\AWS\Config", "WMOCode") & "\" & GetRegKey("Software\Lordabex\AWS\Config", "WMOCode") & "tempAVG_" & Format(Now, "yyyyMMdd_HHmm") & "00" & ".txt").Replace("\\", "\")

                            m_Temp_Filemax = (GetReceiveFolder() & "\" & GetRegKey("Software\Lordabex\AWS\Config", "WMOCode") & "\" & GetRegKey("Software\Lordabex\AWS\Config", "WMOCode") & "tempMAX_" & Format(Now, "yyyyMMdd_HHmm") & "00" & ".txt").Replace("\\", "\")

                            m_Temp_Filemin = (GetReceiveFolder() & "\" & GetRegKey("Software\Lordabex\AWS\Config", "WMOCode") & "\" & GetRegKey("Software\Lordabex\AWS\Config", "WMOCode") & "tempMIN_" & Format(Now, "yyyyMMdd_HHmm") & "00" & ".txt").Replace("\\", "\")

                        Catch ex As Exception
                            WriteLogs("GetLogs error for temps:" & ex.Message)
                        End Try



                    Catch ex As Exception
                        WriteLogs("GetLogs error 00:" & ex.Message)
                    End Try



                    Try
                        ' A file that already exists under one of these names is overwritten, not
                        ' appended to.
                        srLogs = New StreamWriter(m_Temp_File)
                        srLogsAVG = New StreamWriter(m_Temp_Fileavg)
                        srLogsMAx = New StreamWriter(m_Temp_Filemax)
                        srLogsMIN = New StreamWriter(m_Temp_Filemin)
                    Catch ex As Exception
                        ' Without its files the read is not started.
                        WriteLogs("GetLogs error for files:" & ex.Message)
                        Bus_Busy = False
                        Return Nothing
                    End Try

                    ' The status records that the answer to the ZEDT request is the one now
                    ' awaited.
                    status = "WaitFor01ZEDTResponse"
                    WriteLogs("sending $01ZEDT" & dt)
                    ' dt is sent exactly as given, between the command prefix and CR/LF.
                    ' The timeout stays armed: a logger that does not answer releases the bus.
                    SPort.Write("$01ZEDT" & dt & vbCrLf)

                Catch ex As Exception
                Finally

                End Try

        End Select
    End Function
End Class
