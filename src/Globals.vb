''' <summary>
''' State that frmMain and clsLoggerInterfacemain share: the block-download status, the
''' header of the CSV files, and one flag per "$01" command set to True when the logger accepts it.
''' </summary>
Public Module Globals
    Public status As String = ""
    Public isfinish As Boolean = False
    Public m_Real_FileShow As String = ""
    Public sensorsHeader As String = ""
    Public LogDatetime As Date
    Public _01A, _01D, _01G, _01K, _01L, _01V, _01Y, _01ZCN, _01ZWD As Boolean
End Module

''' <summary>
''' Protocol numbers as the registry's ProtocolID stores them.
''' </summary>
Public Enum ProtocolID As Long
    Parto = 11
End Enum

Namespace emLoggerProtocol.Vision
    Public Enum L_T_S_I As Long
        SDI_0183_V1_2_0 = 9
        SDI_0183_V1_1_0 = 11
    End Enum
End Namespace

Public Enum OperationMode
    Off
    [On]
End Enum

Public Enum Communicationtype
    None
End Enum
