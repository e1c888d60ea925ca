Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks

''' <summary>
''' The receive side of clsLoggerInterfacemain: a peer on a pty pair of the test's own answers each
''' command with the pieces the test gives, and the bus call gives what the whole reply means.
''' </summary>
Public Class SerialLineTests
    ''' <summary>
    ''' Exchange uses socat to link two ptys. The bus opens one end and a background task reads the
    ''' other. The task gathers text until a carriage return, strips line feeds, and writes each
    ''' piece of Answer's reply as a separate write. It then runs Call_, stops the task, and closes
    ''' the bus's port and timer. The Finally block always kills socat.
    ''' </summary>
    Private Function Exchange(Protocol As Integer, Call_ As Func(Of clsLoggerInterfacemain, Object), Answer As Func(Of String, String())) As Object
        Dim Here = "/tmp/welrelix/test-a", There = "/tmp/welrelix/test-b"
        status = "" ' as the window leaves it before each job
        ' Deleting the old links means the WaitFor below only succeeds once socat has made new
        ' ones.
        File.Delete(Here)
        File.Delete(There)
        Using Socat = Process.Start(New ProcessStartInfo("socat", $"pty,raw,echo=0,link={Here} pty,raw,echo=0,link={There}") With {.UseShellExecute = False})
            Try
                WaitFor(Function() File.Exists(Here) AndAlso File.Exists(There), 5)
                Dim Bus As New clsLoggerInterfacemain With {.ProtocolID = Protocol}
                Bus.SPort.PortName = Here
                Bus.SPort.Open()
                ' A buffer size of 1 keeps the peer's writes from sitting in a FileStream buffer,
                ' so each piece reaches the bus when it is flushed.
                Using Peer As New FileStream(There, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1), Done As New CancellationTokenSource
                    Dim Answering = Task.Run(Sub()
                                                 Dim Pending = ""
                                                 Dim B(255) As Byte
                                                 Do Until Done.IsCancellationRequested
                                                     Dim Count = Peer.Read(B, 0, B.Length)
                                                     Pending &= Text.Encoding.ASCII.GetString(B, 0, Count)
                                                     ' Several commands can arrive in one read, so each
                                                     ' complete one is answered in turn and any partial
                                                     ' text stays in Pending.
                                                     Do While Pending.Contains(vbCr)
                                                         Dim Command = Pending.Substring(0, Pending.IndexOf(vbCr)).Trim(ChrW(10))
                                                         Pending = Pending.Substring(Pending.IndexOf(vbCr) + 1)
                                                         ' If Answer returns Nothing, the command gets no
                                                         ' reply at all.
                                                         For Each Piece In If(Answer(Command), {})
                                                             Dim Bytes = Text.Encoding.ASCII.GetBytes(Piece)
                                                             Peer.Write(Bytes, 0, Bytes.Length)
                                                             Peer.Flush()
                                                             ' The pause makes each piece arrive as its own read
                                                             ' on the bus side.
                                                             Thread.Sleep(150)
                                                         Next
                                                     Loop
                                                 Loop
                                             End Sub)
                    Dim Result = Call_(Bus)
                    Done.Cancel()
                    Bus.SPort.Close()
                    Bus.tmrMonoReceive.Dispose()
                    Return Result
                End Using
            Finally
                Socat.Kill()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' This overload gives the same pieces to every command.
    ''' </summary>
    Private Function Exchange(Protocol As Integer, Call_ As Func(Of clsLoggerInterfacemain, Object), ParamArray Pieces() As String) As Object
        Return Exchange(Protocol, Call_, Function(Command) Pieces)
    End Function

    <Theory>
    <InlineData(11)>
    <InlineData(9)>
    Public Sub AReplySplitOverSeveralReadsIsJoinedUpToItsCarriageReturn(Protocol As Integer)
        ' The pieces "=", "1" and "2" with a carriage return arrive in three reads. The bus must
        ' join them into "12" plus the carriage return, without the "=".
        Assert.Equal("12" & vbCr, Exchange(Protocol, Function(B) B.ReadTotalChannel(1), "=", "1", "2" & vbCr))
    End Sub

    <Fact>
    Public Sub AnAckEndsTheReplyAndIsSeenByTheSetCommands()
        ' A lone ACK (character 6) is a complete reply, and both set commands must then return 0.
        Assert.Equal(0L, Exchange(11, Function(B) B.SetDateTime(1, Now), ChrW(6)))
        Assert.Equal(0L, Exchange(9, Function(B) B.SetInterval(1, "10", "10"), ChrW(6)))
    End Sub

    <Fact>
    Public Sub AReplyWithoutItsTerminatorTimesOut()
        ' "OK" never ends with the expected terminator, so the call must give 2.
        Assert.Equal(2L, Exchange(11, Function(B) B.SetLoggerName(1, "X"), "OK"))
    End Sub

    <Fact>
    Public Sub ABlockDownloadJoinsSplitBlocksUpToEodAndRoutesEachRecordToItsFile()
        SetSetting("WMOCode", "99999")
        ' Each $01ZE24 request dequeues the next block. The first block is split across three
        ' pieces, with "EOD" broken into "EO" and "B". Within a block, records are separated by
        ' "|", and the digit after "=" decides the file: 1 goes to AVG, 2 to MIN and 3 to MAX.
        Dim Blocks As New Queue(Of String())({
            New String() {"=1240101001000;1.5;|=2240101001000;1.0;|", "=3240101001000;2.0;" & vbCrLf & "EO", "B" & vbCrLf},
            New String() {"=1240101002000;2.5;|=2240101002000;2.0;|=3240101002000;3.0;" & vbCrLf & "EOD" & vbCrLf}})
        Dim Avg = CStr(Exchange(11, Function(B)
                                        B.Module_Count = 1
                                        B.Scan_BUS()
                                        B.Read_All_Logs(2)
                                        ' isfinish and m_Real_FileShow are shared state; the test
                                        ' waits until the download is finished and the final
                                        ' file's path has been set.
                                        WaitFor(Function() isfinish AndAlso m_Real_FileShow <> "", 10)
                                        Return m_Real_FileShow
                                    End Function,
                                Function(Command)
                                    ' $01S and $01V answer the scan, and $01ZEOK gets an ACK. Any
                                    ' other command gets no reply.
                                    Select Case Command
                                        Case "$01S" : Return {"=STATION             12345600" & vbCr}
                                        Case "$01V" : Return {"=Lordabex01DL222-XX01.0006.01" & vbCr}
                                        Case "$01ZE24" : Return Blocks.Dequeue()
                                        Case "$01ZEOK" : Return {ChrW(6)}
                                    End Select
                                    Return Nothing
                                End Function))
        ' Each temp file's path comes from the final path by changing "AVG_" to the kind's prefix
        ' and backslashes to slashes.
        Dim Temp = Function(Kind As String) File.ReadAllLines(Avg.Replace("AVG_", "temp" & Kind & "_").Replace("\", "/"))
        Assert.Equal({"=1240101001000;1.5;", "=1240101002000;2.5;"}, Temp("AVG"))
        Assert.Equal({"=2240101001000;1.0;", "=2240101002000;2.0;"}, Temp("MIN"))
        Assert.Equal({"=3240101001000;2.0;", "=3240101002000;3.0;"}, Temp("MAX"))
        Assert.True(File.Exists(Avg.Replace("\", "/")))
    End Sub

    ''' <summary>
    ''' Sent collects every command that Station answers. xUnit makes a new class instance for each
    ''' test, so the list starts empty each time.
    ''' </summary>
    Private ReadOnly Sent As New List(Of String)

    ''' <summary>
    ''' Answers a scan as one logger without channels, and the channel count with 12; keeps every
    ''' command in Sent.
    ''' </summary>
    Private Function Station(Command As String) As String()
        Sent.Add(Command)
        Select Case Command
            Case "$01S" : Return {"=STATION             12345600" & vbCr}
            Case "$01V" : Return {"=Lordabex01DL222-XX01.0006.01" & vbCr}
            Case "$01ZCN?" : Return {"=12" & vbCr}
        End Select
        Return Nothing
    End Function

    ''' <summary>A bus command on its own thread, so that one that never ends fails the test.</summary>
    Private Function WithinSeconds(Seconds As Integer, Call_ As Func(Of String)) As String
        ' If the call has not finished in time, a marker string is returned instead, so the
        ' equality assertion fails rather than the test hanging.
        Dim Running = Task.Run(Call_)
        Return If(Running.Wait(Seconds * 1000), Running.Result, "still waiting for the bus")
    End Function

    <Theory>
    <InlineData(9)>
    <InlineData(11)>
    Public Sub ADownloadThatGetsNoAnswerGivesTheBusBack(Protocol As Integer)
        ' Each protocol gets its own WMO code, so the two cases write to different folders.
        SetSetting("WMOCode", "9999" & Protocol)
        Assert.Equal("12" & vbCr, Exchange(Protocol, Function(B)
                                                          B.Module_Count = 1
                                                          B.Scan_BUS()
                                                          ' The download request gets no answer. After the
                                                          ' wait, the channel count query must still get "12"
                                                          ' back, which shows the bus has been freed.
                                                          If Protocol = 9 Then B.Read_Log_DT("240101000000") Else B.Read_All_Logs(2)
                                                          WaitFor(Function() False, 4)
                                                          status = "" ' as the window leaves it before the next job
                                                          Return WithinSeconds(10, Function() B.ReadTotalChannel(1))
                                                      End Function, AddressOf Station))
        ' The download command must really have been sent: the DT form with the start time for
        ' protocol 9, and $01ZE24 for protocol 11.
        Assert.Contains(If(Protocol = 9, "$01ZEDT240101000000", "$01ZE24"), Sent)
    End Sub

    <Fact>
    Public Sub ADownloadWhoseFilesCannotBeMadeIsNotStarted()
        SetSetting("WMOCode", "88888")
        Dim NotAFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "88888")
        If Directory.Exists(NotAFolder) Then Directory.Delete(NotAFolder, True)
        ' A file with the folder's name stops the folder from being made. The download must then
        ' never send $01ZE24, and the bus must stay free for the next query.
        File.WriteAllText(NotAFolder, "")
        Try
            Assert.Equal("12" & vbCr, Exchange(11, Function(B)
                                                       B.Module_Count = 1
                                                       B.Scan_BUS()
                                                       B.Read_All_Logs(2)
                                                       Return WithinSeconds(10, Function() B.ReadTotalChannel(1))
                                                   End Function, AddressOf Station))
            Assert.DoesNotContain("$01ZE24", Sent)
        Finally
            File.Delete(NotAFolder)
        End Try
    End Sub

    <Fact>
    Public Sub TheFinalFileHasTheStationLineTheHeaderAndOneFixedWidthRowARecord()
        SetSetting("WMOCode", "40754", "IKAOID", "OIII", "Vendor", "Lordabex")
        ' The trailing comma leaves an empty last header field, which gives the final empty
        ' column.
        sensorsHeader = "Date,Time,Temperature,Humidity,"
        Dim Temp = Path.GetTempFileName(), Real = Path.GetTempFileName()
        File.WriteAllLines(Temp, {"=1240102030405;12.345;45;", "=1240102031405;13;46.06;"})
        Dim Bus As New clsLoggerInterfacemain
        Bus.tmrMonoReceive.Dispose()
        ' Temp2RealValue writes three kinds of line. The first is the WMO code, IKAOID and Vendor,
        ' each padded to 25. The second is DATE and Time, then the header fields. Then comes one
        ' row per record, with the stamp split into a yyyy/MM/dd column and an HH:mm:ss column.
        ' Values are rounded to one decimal: 12.345 becomes 12.3 and 46.06 becomes 46.1, while 45
        ' and 13 stay as they are.
        Bus.Temp2RealValue(Temp, Real)
        Dim Column = Function(S As String) S.PadRight(25)
        Assert.Equal({Column("40754") & Column("OIII") & Column("Lordabex"),
                      Column("DATE") & Column("Time") & Column("Date") & Column("Time") & Column("Temperature") & Column("Humidity") & Column(""),
                      Column("2024/01/02") & Column("03:04:05") & Column("12.3") & Column("45"),
                      Column("2024/01/02") & Column("03:14:05") & Column("13") & Column("46.1")}, File.ReadAllLines(Real))
    End Sub
End Class
