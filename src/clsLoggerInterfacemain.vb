' Declares the shared state for one part of a partial logger-interface class: public events for
' other code to handle, buffers and counters, four stream writers that each pair with a temporary
' and a final file path, and a registry key path. Two properties expose the module count and
' protocol ID through plain backing fields.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading

Partial Public Class clsLoggerInterfacemain


    Public AverageValue As Integer


    Public Event RTU_Final_File_Generated As RTU_Final_File_GeneratedEventHandler
    Dim m_Unread_Logs As Integer


    ''' <summary>
    ''' ** Logger list 
    ''' </summary>
    ''' <remarks> Logger id ,logger Type
    ''' 7AM  or tahman
    ''' </remarks>

    Public Read_LogDate As Date
    Public WithEvents OpenFileDialog1 As OpenFileDialog
    Dim Visala_Rec_Status As Long
    Dim strPartoCommand As String
    Dim VChannels() As String
    Dim read_chan_counter As Long
    ''' <summary>
    ''' Holds the same key text as the public regAdd constant below; this copy is private to the
    ''' class.
    ''' </summary>
    Const RegPath As String = "Software\Lordabex\AWS\Config"
    Dim m_mod_count As Long
    Dim m_ProtocolID As Long
    Dim s_buffer As String
    Dim s_bytes() As Byte
    ''' <summary>
    ''' Declared without New, so it is Nothing until some code assigns a list.
    ''' </summary>
    Dim _ChannelActive As List(Of Boolean)
    Dim res_buffer As String
    'auto sampling variables

    Dim Buff_Ready As Boolean

    Dim idel_counter As Long
    Dim Waiting_timeout As Boolean
    Dim chan_busy As Boolean


    Dim old_date_time_header As String
    Dim WXT520_Last_Datetime As Date
    ''' <summary>
    ''' A Byte, so it can only hold 0 to 255.
    ''' </summary>
    Dim Logger_Count As Byte
    Dim RecivedSnap As List(Of SNAP)

    Public Event Primary_Initilization_Terminated As Primary_Initilization_TerminatedEventHandler

    Public Event Polling_Terminated As Polling_TerminatedEventHandler
    Public Event Good_Time_For_Read_Logs As Good_Time_For_Read_LogsEventHandler
    Public Event Good_Time_For_Synch As Good_Time_For_SynchEventHandler
    Public Event Primary_Initilization_Error As Primary_Initilization_ErrorEventHandler

    ''' <summary>
    ''' srLogs, srLogsAVG, srLogsMIN and srLogsMAx match the m_Temp_File/m_Real_File, avg, min and
    ''' max path pairs declared below.
    ''' </summary>
    Dim srLogs As StreamWriter
    Dim srLogsAVG As StreamWriter
    Dim srLogsMIN As StreamWriter
    Dim srLogsMAx As StreamWriter
    Dim m_Temp_File As String
    Dim m_Real_File As String

    Dim m_Temp_Fileavg As String
    Dim m_Real_Fileavg As String
    Dim m_Temp_Filemin As String
    Dim m_Real_Filemin As String
    Dim m_Temp_Filemax As String
    Dim m_Real_Filemax As String


    Public TroposSensorList As List(Of TPSSEN)
    Public Tropos As Logger_Tropos
    Public Const regAdd As String = "Software\Lordabex\AWS\Config"

    Dim m_datafolder As String


    ''' <summary>
    ''' Stores any Long unchanged, including zero or negative values, with no validation.
    ''' </summary>
    Public Property Module_Count() As Long
        Get
            Return m_mod_count
        End Get
        Set(ByVal value As Long)
            m_mod_count = value
        End Set
    End Property

    ''' <summary>
    ''' Plain pass-through to m_ProtocolID; no range check is applied.
    ''' </summary>
    Public Property ProtocolID() As Long
        Get
            Return m_ProtocolID
        End Get
        Set(ByVal value As Long)
            m_ProtocolID = value
        End Set
    End Property

End Class
