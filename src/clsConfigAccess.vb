Imports Microsoft.Win32

''' <summary>
''' Reads and writes values under HKEY_LOCAL_MACHINE, the same key that GetRegKey and SetRegKey use.
''' A missing key or value reads as Nothing.
''' </summary>
Public Class clsConfigAccess
    Public Function GetConfigItem(ByVal Path As String, ByVal Item As String) As Object
        Try
            Using Key As RegistryKey = Registry.LocalMachine.OpenSubKey(Path)
                If Key Is Nothing Then Return Nothing
                Return Key.GetValue(Item)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub SetConfigItem(ByVal Path As String, ByVal Item As String, ByVal Value As Object)
        Try
            Using Key As RegistryKey = Registry.LocalMachine.CreateSubKey(Path)
                Key.SetValue(Item, Value)
            End Using
        Catch ex As Exception
        End Try
    End Sub
End Class
