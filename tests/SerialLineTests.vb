Imports System.Diagnostics
Imports System.IO
Imports System.Threading.Tasks

''' <summary>
''' The reply assembly of SPort_DataReceived: a peer on a pty pair of the test's own answers a
''' command in pieces, and the bus call gives what the whole reply means.
''' </summary>
Public Class SerialLineTests
    Private Function Exchange(Protocol As Integer, Call_ As Func(Of clsLoggerInterfacemain, Object), ParamArray Pieces() As String) As Object
        Dim Here = "/tmp/welrelix/test-a", There = "/tmp/welrelix/test-b"
        File.Delete(Here)
        File.Delete(There)
        Using Socat = Process.Start(New ProcessStartInfo("socat", $"pty,raw,echo=0,link={Here} pty,raw,echo=0,link={There}") With {.UseShellExecute = False})
            Try
                WaitFor(Function() File.Exists(Here) AndAlso File.Exists(There), 5)
                Dim Bus As New clsLoggerInterfacemain With {.ProtocolID = Protocol}
                Bus.SPort.PortName = Here
                Bus.SPort.Open()
                Using Peer As New FileStream(There, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
                    Dim Answer = Task.Run(Sub()
                                              Dim B(63) As Byte
                                              Peer.Read(B, 0, B.Length)
                                              For Each Piece In Pieces
                                                  Dim Bytes = Text.Encoding.ASCII.GetBytes(Piece)
                                                  Peer.Write(Bytes, 0, Bytes.Length)
                                                  Peer.Flush()
                                                  Threading.Thread.Sleep(150)
                                              Next
                                          End Sub)
                    Dim Result = Call_(Bus)
                    Answer.Wait(5000)
                    Bus.SPort.Close()
                    Return Result
                End Using
            Finally
                Socat.Kill()
            End Try
        End Using
    End Function

    <Theory>
    <InlineData(11)>
    <InlineData(9)>
    Public Sub AReplySplitOverSeveralReadsIsJoinedUpToItsCarriageReturn(Protocol As Integer)
        Assert.Equal("12" & vbCr, Exchange(Protocol, Function(B) B.ReadTotalChannel(1), "=", "1", "2" & vbCr))
    End Sub

    <Fact>
    Public Sub AnAckEndsTheReplyAndIsSeenByTheSetCommands()
        Assert.Equal(0L, Exchange(11, Function(B) B.SetDateTime(1, Now), ChrW(6)))
        Assert.Equal(0L, Exchange(9, Function(B) B.SetInterval(1, "10", "10"), ChrW(6)))
    End Sub

    <Fact>
    Public Sub AReplyWithoutItsTerminatorTimesOut()
        Assert.Equal(2L, Exchange(11, Function(B) B.SetLoggerName(1, "X"), "OK"))
    End Sub
End Class
