''' <summary>
''' Turns a raw byte dump of recorded logs into scaled samples and then into fixed-width text rows,
''' all inside the constructor. It first drops two bytes at index 143 and every 128 bytes after
''' that. It then scans the remaining bytes for record headers, reading each record's start time,
''' sample interval, sample count and samples. Finally it expands each sample into a timestamped
''' row. Get_Logs returns those rows, and Clear_Logs empties them without touching the parsed
''' records.
''' </summary>
Public Class clsLog_Details
    Private Logs As List(Of Log)
    Private Log_Bytes As List(Of Byte)
    Private _Log_List As List(Of String)
    Public Structure Log
        Dim LogDate As Date
        Dim RecordingRate As Integer
        Dim LogQuantity As Integer
        Dim Data As List(Of Single)
    End Structure
    Public Sub New(inpArray As List(Of Byte), Min As Single, Max As Single)
        Logs = New List(Of Log)
        Log_Bytes = New List(Of Byte)
        ' Mask marks the next index to drop, and B drops the byte after it too, so indexes 143 and
        ' 144 go, then 271 and 272, and so on.
        Dim Mask As Integer = &H8F
        Dim B As Boolean = False
        For index = 0 To inpArray.Count - 1
            If index = Mask Then
                Mask += &H80
                B = True
            Else
                If B Then
                    B = False
                Else
                    Log_Bytes.Add(inpArray(index))
                End If
            End If
        Next
        Dim tmpString As String = ""
        ' A header is 255 or 254, then 255, then byte 50 as the first year character; stopping
        ' four short of the end keeps index+2 in range.
        For index = 17 To Log_Bytes.Count - 4
            If Log_Bytes(index) = 255 Or Log_Bytes(index) = 254 Then
                If Log_Bytes(index + 1) = 255 Then
                    ' A record needs its 24 header bytes; a header cut off at the end of the
                    ' buffer is not read.
                    If Log_Bytes(index + 2) = 50 And index + 23 < Log_Bytes.Count Then
                        Dim L As Log = Nothing
                        ' The date fields are ASCII digits from +2 to +15; out-of-range values
                        ' make the DateTime constructor throw, and nothing here catches it.
                        Dim Year As Integer = Val(Chr(Log_Bytes(index + 2)) & Chr(Log_Bytes(index + 3)) & Chr(Log_Bytes(index + 4)) & Chr(Log_Bytes(index + 5)))
                        Dim Month As Byte = Val(Chr(Log_Bytes(index + 6)) & Chr(Log_Bytes(index + 7)))
                        Dim Day As Byte = Val(Chr(Log_Bytes(index + 8)) & Chr(Log_Bytes(index + 9)))
                        Dim Hour As Byte = Val(Chr(Log_Bytes(index + 10)) & Chr(Log_Bytes(index + 11)))
                        Dim Minute As Byte = Val(Chr(Log_Bytes(index + 12)) & Chr(Log_Bytes(index + 13)))
                        Dim Sec As Byte = Val(Chr(Log_Bytes(index + 14)) & Chr(Log_Bytes(index + 15)))
                        L.LogDate = New DateTime(Year, Month, Day, Hour, Minute, Sec)
                        Dim tmpBytes As New List(Of Byte)
                        ' The interval (+18 to +21) and the sample count (+22, +23) are unsigned
                        ' and read in the machine's byte order.
                        tmpBytes.Add(Log_Bytes(index + 18))
                        tmpBytes.Add(Log_Bytes(index + 19))
                        tmpBytes.Add(Log_Bytes(index + 20))
                        tmpBytes.Add(Log_Bytes(index + 21))
                        L.RecordingRate = CUInt(BitConverter.ToUInt32(tmpBytes.ToArray, 0))
                        tmpBytes = New List(Of Byte)
                        tmpBytes.Add(Log_Bytes(index + 22))
                        tmpBytes.Add(Log_Bytes(index + 23))
                        L.LogQuantity = CUInt(BitConverter.ToUInt16(tmpBytes.ToArray, 0))
                        L.Data = New List(Of Single)
                        ' Samples start at +32, so bytes +16, +17 and +24 to +31 are not read.
                        Dim Inddex2 = index + 32
                        ' A record whose samples run past the buffer (a truncated transfer) is
                        ' dropped; the records before it are kept.
                        If Inddex2 + 2 * L.LogQuantity > Log_Bytes.Count Then Exit For
                        For index2 = 1 To L.LogQuantity
                            tmpBytes = New List(Of Byte)
                            tmpBytes.Add(Log_Bytes(Inddex2))
                            tmpBytes.Add(Log_Bytes(Inddex2 + 1))
                            ' Raw values map linearly onto Min..Max with 0xFFF0 as full scale:
                            ' with Min 0, Max 100 and raw 32760, the result is 32760*100/65520 =
                            ' 50.
                            L.Data.Add(BitConverter.ToUInt16(tmpBytes.ToArray, 0) * (Max - Min) / &HFFF0 + Min)
                            Inddex2 += 2
                        Next
                        Logs.Add(L)
                        ' Resuming the scan right after the last sample keeps sample bytes from
                        ' being read as headers.
                        index = Inddex2 - 1
                    End If
                End If
            End If
        Next
        _Log_List = New List(Of String)
        Dim tmpDate As DateTime
        For Each cLog As Log In Logs
            tmpDate = cLog.LogDate
            For Each cdata As Single In cLog.Data
                Dim tmpString2 As String = tmpDate.ToString("yyyy/MM/dd") & Space(15) & tmpDate.ToString("HH:mm:ss") & Space(17) & cdata.ToString & Space(25 - cdata.ToString.Length)
                _Log_List.Add(tmpString2)
                ' Each sample's timestamp is the previous one plus RecordingRate milliseconds.
                tmpDate = tmpDate.AddMilliseconds(cLog.RecordingRate)
            Next
        Next
    End Sub
    Public Sub Clear_Logs()
        _Log_List = New List(Of String)
    End Sub
    Public ReadOnly Property Get_Logs As List(Of String)
        Get
            Return _Log_List
        End Get
    End Property

End Class
