''' <summary>
''' One channel of a Lufft module: its name, range, last value and the log bytes read for it.
''' </summary>
Public Class clsChannel_Details
    Public Channel_Name As String = ""
    Public Active As Boolean
    Public Index As Integer
    Public Min As Double
    Public Max As Double
    Public Channel_Value As Double
    Public Logs As New List(Of List(Of Byte))

    Public Sub Set_Log(ByVal Log As List(Of Byte))
        Logs.Add(Log)
    End Sub

    Public Sub Clear_Logs()
        Logs.Clear()
    End Sub
End Class
