''' <summary>
''' One frame of the SNAP protocol: SYNC, header bytes HDB2 and HDB1, destination (DAB1) and
''' source (SAB1) address bytes, data bytes (DB1) and a checksum.
''' </summary>
Public Class SNAP
    Public SYNC As Byte
    Public HDB2 As Byte
    Public HDB1 As Byte
    Public Check_Sum As Byte
    Public DAB1 As New List(Of Byte)
    Public SAB1 As New List(Of Byte)
    Public DB1 As New List(Of Byte)

    Public Sub Set_DAB1(ByVal Value As Byte)
        DAB1.Add(Value)
    End Sub

    Public Sub Set_SAB1(ByVal Value As Byte)
        SAB1.Add(Value)
    End Sub

    Public Sub Set_DB1(ByVal Value As Byte)
        DB1.Add(Value)
    End Sub

    ''' <summary>
    ''' The low byte of the sum of every byte but SYNC.
    ''' </summary>
    Public Sub Calculate_Check_sum()
        Dim Sum As Integer = CInt(HDB2) + HDB1
        For Each B As Byte In DAB1.Concat(SAB1).Concat(DB1)
            Sum += B
        Next
        Check_Sum = CByte(Sum And &HFF)
    End Sub
End Class
