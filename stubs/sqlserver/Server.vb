' A stand-in for the station's SQL Server (a server, not rebuilt): it listens on a loopback port
' and speaks the part of TDS that SqlClient uses for the program's three stored procedures
' (PRELOGIN without encryption, LOGIN7, RPC requests, result sets, return status, DONE). It runs
' them over its own tables, loaded from station.txt beside it, and writes the tables back to a
' file a person can read after a try. Any other call gets a SQL error.
' Usage: mono SqlServerStandIn.exe <port> <data file> <tables out>
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class Sensor
    Public JoinID As Integer
    Public WMOCode As String
    Public Ext As Boolean
    Public SensorTypeName, ChannelName, SensorAliasName As String
    Public SensorValue As Double
    Public LastValueUpdatedDateTime As Date
End Class

Module Server
    Dim Sensors As New List(Of Sensor)
    Dim FRCs As New List(Of String)
    Dim TablesOut As String

    Sub Main(Args() As String)
        For Each Line In File.ReadAllLines(Args(1)).Where(Function(L) L.Trim() <> "" AndAlso Not L.StartsWith("#"))
            Dim F = Line.Split("|"c)
            Sensors.Add(New Sensor With {.JoinID = CInt(F(0)), .WMOCode = F(1), .Ext = CBool(F(2)), .SensorTypeName = F(3), .ChannelName = F(4),
                        .SensorAliasName = F(5), .SensorValue = Double.Parse(F(6), CultureInfo.InvariantCulture),
                        .LastValueUpdatedDateTime = Date.ParseExact(F(7), "yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture)})
        Next
        TablesOut = Args(2)
        Save()
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(Args(0)))
        Listener.Start()
        Do
            Dim Client = Listener.AcceptTcpClient()
            Dim Serve As New Threading.Thread(Sub() Session(Client)) With {.IsBackground = True}
            Serve.Start()
        Loop
    End Sub

    Sub Save()
        SyncLock Sensors
            Dim Text As New StringBuilder("Sensors: JoinSensorType_LoggerModuleID | WMOCode | Ext | SensorTypeName | ChannelName | SensorAliasName | SensorValue | LastValueUpdatedDateTime" & vbLf)
            For Each S In Sensors
                Text.AppendLine(String.Join(" | ", S.JoinID, S.WMOCode, S.Ext, S.SensorTypeName, S.ChannelName, S.SensorAliasName, S.SensorValue.ToString(CultureInfo.InvariantCulture), S.LastValueUpdatedDateTime.ToString("yyyy/MM/dd HH:mm:ss")))
            Next
            Text.AppendLine("FRCs: WMOCode | Fk_JoinSensorType_LoggerModuleID | Value | MonthNum | FRCDateTime")
            FRCs.ForEach(Sub(F) Text.AppendLine(F))
            File.WriteAllText(TablesOut, Text.ToString())
        End SyncLock
    End Sub

    ' ---- packets: type, status, length (big-endian, header included), spid, packet id, window
    Function ReadMessage(S As Stream, ByRef Type As Byte) As Byte()
        Dim Body As New MemoryStream
        Do
            Dim Header = ReadExactly(S, 8)
            If Header Is Nothing Then Return Nothing
            Type = Header(0)
            Body.Write(ReadExactly(S, (Header(2) * 256 + Header(3)) - 8), 0, (Header(2) * 256 + Header(3)) - 8)
            If (Header(1) And 1) = 1 Then Return Body.ToArray()
        Loop
    End Function

    Function ReadExactly(S As Stream, Count As Integer) As Byte()
        Dim B(Count - 1) As Byte
        Dim Got = 0
        Do While Got < Count
            Dim N = S.Read(B, Got, Count - Got)
            If N = 0 Then Return Nothing
            Got += N
        Loop
        Return B
    End Function

    Sub Send(S As Stream, Type As Byte, Body As Byte())
        Dim Length = Body.Length + 8
        S.Write({Type, 1, CByte(Length >> 8), CByte(Length And 255), 0, 0, 1, 0}, 0, 8)
        S.Write(Body, 0, Body.Length)
        S.Flush()
    End Sub

    Sub Session(Client As TcpClient)
        Try
            Using S = Client.GetStream()
                Do
                    Dim Type As Byte
                    Dim Body = ReadMessage(S, Type)
                    If Body Is Nothing Then Exit Do
                    Select Case Type
                        Case &H12 ' PRELOGIN: version, no encryption, no instance, no MARS
                            ' Each PRELOGIN gets this same fixed reply whatever the client's
                            ' message asks for, whereas SQL Server builds its answer from its own
                            ' settings and the client's request.
                            Send(S, 4, {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 12, 0, 0, 0, 0, 0, 2, 0, 0})
                        Case &H10 ' LOGIN7
                            ' The LOGIN7 body is never read, so any user, password or database is
                            ' accepted; SQL Server checks them and fails the login with an error
                            ' when they do not match.
                            Dim T As New Tokens
                            T.LoginAck()
                            T.EnvChange(1, "station", "master")
                            T.Collation()
                            T.EnvChange(4, "4096", "4096")
                            T.Done(&HFD, 0, 0)
                            Send(S, 4, T.ToArray())
                        Case 3 ' RPC
                            Send(S, 4, Rpc(Body))
                        Case Else
                            ' Every other message type gets an error here, including SQL batches
                            ' and attention signals; SQL Server would run the batch, or
                            ' acknowledge the attention with a DONE token.
                            Dim T As New Tokens
                            T.SqlError("This server runs only its stored procedures.")
                            T.Done(&HFD, 2, 0)
                            Send(S, 4, T.ToArray())
                    End Select
                Loop
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        Finally
            Client.Close()
        End Try
    End Sub

    ' ---- RPC: ALL_HEADERS, procedure name, option flags, then parameters
    Function Rpc(Body As Byte()) As Byte()
        Dim R As New BinaryReader(New MemoryStream(Body), Encoding.Unicode)
        R.ReadBytes(R.ReadInt32() - 4)
        Dim NameLength = R.ReadUInt16()
        Dim Name = Encoding.Unicode.GetString(R.ReadBytes(NameLength * 2))
        R.ReadUInt16()
        Dim P As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Do While R.BaseStream.Position < R.BaseStream.Length
            Dim ParamName = Encoding.Unicode.GetString(R.ReadBytes(R.ReadByte() * 2))
            R.ReadByte()
            P(ParamName) = ReadValue(R)
        Loop
        Console.WriteLine(Name & " " & String.Join(", ", P.Select(Function(KV) KV.Key & "=" & Convert.ToString(KV.Value, CultureInfo.InvariantCulture))))
        Dim T As New Tokens
        Select Case Name
            Case "usp_GetSensorsOfStation_ByMainExt"
                Dim Rows As List(Of Sensor)
                SyncLock Sensors
                    Rows = Sensors.Where(Function(X) X.WMOCode = CStr(P("@WMOCode")) AndAlso X.Ext = CBool(P("@Ext"))).ToList()
                End SyncLock
                T.SensorRows(Rows)
                T.Done(&HFF, &H10, Rows.Count)
            Case "usp_UpdateValueOfSensorsByJoinSensorType_LoggerModuleID"
                Dim Count = 0
                SyncLock Sensors
                    For Each X In Sensors.Where(Function(Y) Y.JoinID = CInt(P("@JoinSensorType_LoggerModuleID")))
                        X.SensorValue = CDbl(P("@SensorValue"))
                        X.LastValueUpdatedDateTime = CDate(P("@LastValueUpdatedDateTime"))
                        Count += 1
                    Next
                End SyncLock
                Save()
                T.Done(&HFF, &H10, Count)
            Case "usp_tblFRCs_Insert_For_Station"
                SyncLock Sensors
                    FRCs.Add(String.Join(" | ", P("@WMOCode"), P("@Fk_JoinSensorType_LoggerModuleID"), Convert.ToString(P("@Value"), CultureInfo.InvariantCulture), P("@MonthNum"), CDate(P("@FRCDateTime")).ToString("yyyy/MM/dd HH:mm:ss")))
                End SyncLock
                Save()
                T.Done(&HFF, &H10, 1)
            Case Else
                T.SqlError("Could not find stored procedure '" & Name & "'.", 2812)
                T.Done(&HFE, 2, 0)
                Return T.ToArray()
        End Select
        T.ReturnStatus(0)
        T.Done(&HFE, 0, 0)
        Return T.ToArray()
    End Function

    ''' <summary>One parameter value after its TYPE_INFO, for the types SqlClient sends here.</summary>
    Function ReadValue(R As BinaryReader) As Object
        Dim Type = R.ReadByte()
        Select Case Type
            Case &HE7, &HA7, &HEF, &HAF ' n/var/char: max length, collation, then a 2-byte length
                R.ReadUInt16()
                R.ReadBytes(5)
                Dim Length = R.ReadUInt16()
                If Length = &HFFFF Then Return Nothing
                Dim Data = R.ReadBytes(Length)
                Return If(Type = &HE7 OrElse Type = &HEF, Encoding.Unicode.GetString(Data), Encoding.ASCII.GetString(Data))
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN: max length, then a 1-byte length
                R.ReadByte()
                Dim Length = R.ReadByte()
                If Length = 0 Then Return Nothing
                Dim Data = R.ReadBytes(Length)
                Select Case Type
                    Case &H26 : Return If(Length = 8, BitConverter.ToInt64(Data, 0), If(Length = 4, BitConverter.ToInt32(Data, 0), If(Length = 2, BitConverter.ToInt16(Data, 0), Data(0))))
                    Case &H68 : Return Data(0) <> 0
                    Case &H6D : Return If(Length = 8, BitConverter.ToDouble(Data, 0), BitConverter.ToSingle(Data, 0))
                    Case Else : Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(Data, 0)).AddMilliseconds(BitConverter.ToUInt32(Data, 4) * 10 / 3.0)
                End Select
        End Select
        ' A parameter of any other type throws, and the catch in Session then closes the
        ' connection without a reply, whereas SQL Server accepts all of its data types.
        Throw New NotSupportedException("parameter type " & Type)
    End Function
End Module

''' <summary>Builds the tokens of a reply.</summary>
Public Class Tokens
    ReadOnly M As New MemoryStream
    ReadOnly W As New BinaryWriter(M, Encoding.Unicode)

    Public Function ToArray() As Byte()
        Return M.ToArray()
    End Function

    Sub BVarChar(S As String)
        W.Write(CByte(S.Length))
        W.Write(Encoding.Unicode.GetBytes(S))
    End Sub

    Sub UsVarChar(S As String)
        W.Write(CUShort(S.Length))
        W.Write(Encoding.Unicode.GetBytes(S))
    End Sub

    Public Sub LoginAck()
        Dim Name = "WelreLix stand-in"
        W.Write(CByte(&HAD))
        W.Write(CUShort(1 + 4 + 1 + Name.Length * 2 + 4))
        W.Write(CByte(1))
        W.Write(New Byte() {&H74, 0, 0, 4})
        BVarChar(Name)
        W.Write(New Byte() {12, 0, 0, 0})
    End Sub

    Public Sub EnvChange(Type As Byte, NewValue As String, OldValue As String)
        W.Write(CByte(&HE3))
        W.Write(CUShort(3 + 2 * (NewValue.Length + OldValue.Length)))
        W.Write(Type)
        BVarChar(NewValue)
        BVarChar(OldValue)
    End Sub

    Public Sub Collation()
        W.Write(CByte(&HE3))
        W.Write(CUShort(8))
        W.Write(CByte(7))
        W.Write(CByte(5))
        W.Write(New Byte() {9, 4, &HD0, 0, &H34})
        W.Write(CByte(0))
    End Sub

    Public Sub Done(Token As Byte, Status As UShort, Count As Long)
        W.Write(Token)
        W.Write(Status)
        W.Write(CUShort(0))
        W.Write(Count)
    End Sub

    Public Sub ReturnStatus(Value As Integer)
        W.Write(CByte(&H79))
        W.Write(Value)
    End Sub

    Public Sub SqlError(Message As String, Optional Number As Integer = 50000)
        Dim Server = "stand-in"
        W.Write(CByte(&HAA))
        W.Write(CUShort(4 + 1 + 1 + 2 + Message.Length * 2 + 1 + Server.Length * 2 + 1 + 4))
        W.Write(Number)
        W.Write(CByte(1))
        W.Write(CByte(16))
        UsVarChar(Message)
        BVarChar(Server)
        BVarChar("")
        W.Write(0)
    End Sub

    Sub Column(Type As Byte, Name As String, Optional Length As Integer = 0)
        W.Write(0)
        W.Write(CUShort(1))
        W.Write(Type)
        If Type = &HE7 Then
            W.Write(CUShort(Length))
            W.Write(New Byte() {9, 4, &HD0, 0, &H34})
        Else
            W.Write(CByte(Length))
        End If
        BVarChar(Name)
    End Sub

    Sub NVarChar(S As String)
        W.Write(CUShort(S.Length * 2))
        W.Write(Encoding.Unicode.GetBytes(S))
    End Sub

    Public Sub SensorRows(Rows As List(Of Sensor))
        W.Write(CByte(&H81))
        W.Write(CUShort(6))
        Column(&H26, "JoinSensorType_LoggerModuleID", 4)
        Column(&HE7, "SensorTypeName", 200)
        Column(&HE7, "ChannelName", 200)
        Column(&HE7, "SensorAliasName", 200)
        Column(&H6D, "SensorValue", 8)
        Column(&H6F, "LastValueUpdatedDateTime", 8)
        For Each S In Rows
            W.Write(CByte(&HD1))
            W.Write(CByte(4)) : W.Write(S.JoinID)
            NVarChar(S.SensorTypeName)
            NVarChar(S.ChannelName)
            NVarChar(S.SensorAliasName)
            W.Write(CByte(8)) : W.Write(S.SensorValue)
            Dim Since = S.LastValueUpdatedDateTime - New Date(1900, 1, 1)
            W.Write(CByte(8)) : W.Write(CInt(Math.Floor(Since.TotalDays))) : W.Write(CUInt(Math.Round((Since.TotalMilliseconds - Math.Floor(Since.TotalDays) * 86400000.0) * 0.3)))
        Next
    End Sub
End Class
