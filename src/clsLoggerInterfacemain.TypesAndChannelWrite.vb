' Declares the data types and event signatures shared by the logger interface, together with three
' commands that configure a logger's channels over the serial port. Each command waits until
' Bus_Busy is free and claims it. It then clears res_buffer, Buff_Ready and Waiting_timeout, arms
' tmrWaitingTimeout for 3000 ms, and writes "$", the HexAddress of the logger, the command text
' and a carriage return. Next it pumps messages with Application.DoEvents until Buff_Ready or
' Waiting_timeout is set elsewhere. It returns 0 for a reply containing "OK", 1 for any other
' reply or for a protocol other than 9 or 11, 2 when the wait ended without Buff_Ready, and 3 on
' an exception.
Imports System.Timers
Imports System.IO.Ports
Partial Public Class clsLoggerInterfacemain
    Public Structure Logger_Tropos
        Dim DeviceID As Byte
        Dim SerialNumber As String
        Dim Frimware As String
        Dim ExtremeValues As Boolean
        Dim AverageTime As Long
        Dim Station As String
        Dim LoggerTime As DateTime
    End Structure
    Public Structure TPSSEN
        Dim Name As String
        Dim Type As String
        Dim Unit As String
        Dim Value As Single
        Dim OnlineTime As Date
    End Structure


    Enum LAMB
        STX = &H2
        ACK = &H6
        CR = 13
        ETB = 23
        esc = 27
        DLMIT = 124
    End Enum
    Public Delegate Sub Good_Time_For_Read_LogsEventHandler()
    Public Delegate Sub Good_Time_For_SynchEventHandler(LoggersModules As List(Of LOGGER))
    Public Delegate Sub Polling_TerminatedEventHandler(LoggersModules As List(Of LOGGER))
    Public Delegate Sub Primary_Initilization_TerminatedEventHandler(LoggersModules As List(Of LOGGER))
    Public Delegate Sub Primary_Initilization_ErrorEventHandler(ErrorCode As Long)
    Public Delegate Sub RTU_Final_File_GeneratedEventHandler(RealFile As String, StationCode As Long)

#Region "Properties"
    Public Class SEN
        Public Sensor_Name As String
        Public Sensor_Alias As String
        Public Sensor_Unit As String
        Public Sensor_Value As Single
        Public Sensor_LastUpdate As Date
    End Class
    Public Class LOGGER
        Public Logger_ID As String
        Public Logger_Protocol As Long
        Public Logger_Name As String
        Public Logger_Vendor As String
        Public Logger_Model As String
        Public Logger_SN As String
        Public Logger_ChannelNo As Byte
        Public HW_VER As String
        Public SW_VER As String
        ''' <summary>
        ''' Each LOGGER gets its own empty sensor list at construction, so sensors can be added
        ''' without a Nothing check.
        ''' </summary>
        Public Sensors As New List(Of SEN)
        Public AverageTime As Long
        Public LastUpdate As DateTime
    End Class

#End Region
    Public Function SetLoggerTotalchannel(LoggerIndex As Long, count As String) As Long
        Try
            Select Case m_ProtocolID
                Case 11, 9
                    ' Bus_Busy acts as a cooperative lock: DoEvents lets other handlers run,
                    ' including other commands that reach this same loop, and the flag is claimed
                    ' only once the previous command has released it.
                    While Bus_Busy : Application.DoEvents() : End While
                    Bus_Busy = True
                    ' Clearing the reply and both flags before the write ensures that only a reply
                    ' arriving after this command ends the wait below.
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    ' With count "8", the frame is "$", then HexAddress(LoggerIndex), then
                    ' "ZCN=8", then a carriage return.
                    SPort.Write("$" & HexAddress(LoggerIndex) & "ZCN=" & count & Chr(&HD))
                    ' These methods only read the two flags, so the loop ends only when something
                    ' else sets Buff_Ready or Waiting_timeout.
                    While Buff_Ready = False And Waiting_timeout = False : Application.DoEvents() : End While
                    tmrWaitingTimeout.Enabled = False
                    If Buff_Ready Then
                        If res_buffer.Contains("OK") Then
                            Bus_Busy = False
                            ' _01ZCN records the last answer: True on OK, False on any other
                            ' reply, and unchanged on no reply, on an exception or for another
                            ' protocol.
                            _01ZCN = True
                            Return 0
                        Else
                            _01ZCN = False
                            Bus_Busy = False
                            Return 1
                        End If
                    Else
                        Bus_Busy = False
                        Return 2
                    End If
                Case Else
                    Bus_Busy = False
                    res_buffer = ""
                    Return 1
            End Select

        Catch ex As Exception
            Bus_Busy = False
            res_buffer = ""
            Return 3
        Finally
            ' Finally runs after every Return, so Bus_Busy is always released and res_buffer
            ' cleared, and a caller cannot read the reply text after the call.
            Bus_Busy = False
            res_buffer = ""
        End Try
    End Function
    Public Function SetLoggerChannelDiscription1Sensor(LoggerIndex As Long, Discription As String) As Long
        Try
            Select Case m_ProtocolID
                Case 11, 9
                    While Bus_Busy : Application.DoEvents() : End While
                    Bus_Busy = True
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    ' This is the same exchange as SetLoggerTotalchannel; only the command text
                    ' and the flag _01A differ.
                    SPort.Write("$" & HexAddress(LoggerIndex) & "A" & Discription & Chr(&HD))
                    While Buff_Ready = False And Waiting_timeout = False : Application.DoEvents() : End While
                    tmrWaitingTimeout.Enabled = False
                    If Buff_Ready Then
                        If res_buffer.Contains("OK") Then
                            Bus_Busy = False
                            _01A = True
                            Return 0
                        Else
                            _01A = False
                            Bus_Busy = False
                            Return 1
                        End If
                    Else
                        Bus_Busy = False
                        Return 2
                    End If
                Case Else
                    Bus_Busy = False
                    res_buffer = ""
                    Return 1
            End Select

        Catch ex As Exception
            Bus_Busy = False
            res_buffer = ""
            Return 3
        Finally
            Bus_Busy = False
            res_buffer = ""
        End Try
    End Function
    Public Function deleteAllChannel(LoggerIndex As Long) As Long
        Try
            Select Case m_ProtocolID
                Case 11, 9
                    While Bus_Busy : Application.DoEvents() : End While
                    Bus_Busy = True
                    res_buffer = ""
                    Waiting_timeout = False
                    Buff_Ready = False
                    tmrWaitingTimeout.Interval = 3000
                    tmrWaitingTimeout.Enabled = True
                    ' The delete command takes no argument, only "D" after the address, and on an
                    ' OK reply _01D becomes True.
                    SPort.Write("$" & HexAddress(LoggerIndex) & "D" & Chr(&HD))
                    While Buff_Ready = False And Waiting_timeout = False : Application.DoEvents() : End While
                    tmrWaitingTimeout.Enabled = False
                    If Buff_Ready Then
                        If res_buffer.Contains("OK") Then
                            Bus_Busy = False
                            _01D = True
                            Return 0
                        Else
                            _01D = False
                            Bus_Busy = False
                            Return 1
                        End If
                    Else
                        Bus_Busy = False
                        Return 2
                    End If
                Case Else
                    Bus_Busy = False
                    res_buffer = ""
                    Return 1
            End Select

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
