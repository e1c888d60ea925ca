' A stand-in for the data loggers on the serial line (a device, not rebuilt): it opens one end of
' a pseudo-terminal pair and answers the "$" + address + command + CR commands of protocols 11
' and 9 as one or more loggers at addresses 01, 02, ... Each logger keeps its own state (name,
' serial, channel lines, clock, interval, log store) and every answer is computed from it: the
' readings are a function of the logger's clock, and each logging interval adds an average,
' minimum and maximum record set to the store.
' Usage: mono LoggerStandIn.exe <pty> [protocol 11|9] [loggers]
Imports System.Globalization
Imports System.IO
Imports System.Text

Public Class Logger
    Public Name As String
    Public Serial As String
    Public Lines As New List(Of String)
    Public ClockOffset As TimeSpan = TimeSpan.Zero
    Public IntervalSeconds As Integer = 600
    Public Scan As Integer = 10
    Public Model As String
    ' The log store: one record each ("=1" average, "=2" minimum, "=3" maximum) with its time and
    ' whether it was handed out; the records of the last block sent; the time of the last set.
    Public Records As New List(Of LogRecord)
    Public Sent As New List(Of LogRecord)
    Public LastLogged As Date

    Public ReadOnly Property Clock As Date
        Get
            Return Date.Now + ClockOffset
        End Get
    End Property

    Public Sub New(Address As Integer, Protocol As Integer)
        Name = "AWS-STATION-" & Address.ToString("00")
        Serial = (123455 + Address).ToString()
        Model = If(Protocol = 9, "DL400-XX", "DL222-XX")
        ' Temperature, humidity, wind speed and air pressure, with the ids of the PTN tables.
        For Each IdUnit In {"0201", "0302", "0504", "0606"}
            Lines.Add(If(Protocol = 9, IdUnit & "0|X*1+0|AVG|01|X|1", IdUnit & "0 1.00 0.00"))
        Next
        ' Some record sets are already stored when the logger starts.
        LastLogged = Clock.AddSeconds(-30 * IntervalSeconds)
    End Sub

    ''' <summary>A channel's reading at a time: a slow wave around a level that suits its sensor.</summary>
    Public Function Reading(Channel As Integer, At As Date) As Double
        Dim Id = If(Lines(Channel).Length >= 2, Convert.ToInt32(Lines(Channel).Substring(0, 2), 16) Mod 32, 0)
        Dim Level, Swing As Double
        Select Case Id
            Case 2 : Level = 20 : Swing = 5
            Case 3 : Level = 50 : Swing = 20
            Case 4 : Level = 180 : Swing = 170
            Case 5 : Level = 5 : Swing = 4
            Case 6 : Level = 1013 : Swing = 5
            Case Else : Level = 10 : Swing = 5
        End Select
        Return Math.Round(Level + Swing * Math.Sin(2 * Math.PI * ((At - Date.Today).TotalSeconds / 347 + Channel / 7.0)), 2)
    End Function

    ''' <summary>One value a channel, each followed by the separator.</summary>
    Private Function Values(Value As Func(Of Integer, Double), Separator As String) As String
        Return String.Concat(Enumerable.Range(0, Lines.Count).Select(Function(C) Value(C).ToString("0.00", CultureInfo.InvariantCulture) & Separator))
    End Function

    ''' <summary>Stores an average, minimum and maximum record set for each interval that has ended.</summary>
    Public Sub Log()
        If Clock < LastLogged OrElse (Clock - LastLogged).TotalSeconds > 100 * IntervalSeconds Then LastLogged = Clock
        Do While (Clock - LastLogged).TotalSeconds >= IntervalSeconds
            Dim Start = LastLogged
            Dim Samples = Enumerable.Range(1, 10).Select(Function(K) Start.AddSeconds(IntervalSeconds * K / 10.0)).ToList()
            Dim Ends = Start.AddSeconds(IntervalSeconds)
            Records.Add(New LogRecord(1, Ends, Values(Function(C) Math.Round(Samples.Average(Function(T) Reading(C, T)), 2), ";")))
            Records.Add(New LogRecord(2, Ends, Values(Function(C) Samples.Min(Function(T) Reading(C, T)), ";")))
            Records.Add(New LogRecord(3, Ends, Values(Function(C) Samples.Max(Function(T) Reading(C, T)), ";")))
            LastLogged = Ends
        Loop
    End Sub

    ''' <summary>Record sets as lines ("=1...;|=2...;|=3...;" + CRLF), marked as sent.</summary>
    Private Function SetLines(Chosen As IEnumerable(Of LogRecord)) As String
        Sent = Chosen.ToList()
        Return String.Concat(Sent.GroupBy(Function(R) R.Stamp).Select(Function(G) String.Join("|", G.Select(Function(R) R.Text)) & vbCrLf))
    End Function

    ''' <summary>The answer to one command (address already taken off), or Nothing for none.</summary>
    Public Function Answer(Command As String) As String
        Const ACK As String = ChrW(6)
        Log()
        Select Case True
            Case Command = "S"
                Return "=" & Name.PadRight(20).Substring(0, 20) & Serial.PadRight(6).Substring(0, 6) & Lines.Count.ToString("X2") & vbCr
            Case Command = "V"
                Return "=Lordabex01" & Model & "01.0006.01" & vbCr
            Case Command = "ZCFG?"
                Return "=" & If(Lines.Count > 0, "1", "0") & vbCr
            Case Command = "ZCN?"
                Return "=" & Lines.Count & vbCr
            Case Command.StartsWith("ZCN=")
                Dim Count = CInt(Command.Substring(4))
                Do While Lines.Count > Count : Lines.RemoveAt(Lines.Count - 1) : Loop
                Do While Lines.Count < Count : Lines.Add("") : Loop
                Return "OK" & vbCr
            Case Command.StartsWith("B")
                Dim Index = Convert.ToInt32(Command.Substring(1, 2), 16)
                Return "=" & If(Index < Lines.Count, Lines(Index), "") & vbCr
            Case Command.StartsWith("A")
                Dim Index = Convert.ToInt32(Command.Substring(1, 2), 16)
                Do While Lines.Count <= Index : Lines.Add("") : Loop
                Lines(Index) = Command.Substring(3)
                Return "OK" & vbCr
            Case Command = "D"
                Lines.Clear()
                Return "OK" & vbCr
            Case Command.StartsWith("L")
                Name = Command.Substring(1)
                Return "OK" & vbCr
            Case Command.StartsWith("K")
                Serial = Command.Substring(1)
                Return "OK" & vbCr
            Case Command = "H"
                Return "=" & Clock.ToString("yyMMddHHmmss") & vbCr
            Case Command.StartsWith("G")
                ClockOffset = Date.ParseExact(Command.Substring(1), "yyMMddHHmmss", Nothing) - Date.Now
                LastLogged = Clock
                Return ACK
            Case Command = "X"
                Return "=" & Scan.ToString("00") & IntervalSeconds.ToString("00000") & vbCr
            Case Command.StartsWith("Y")
                Scan = CInt(Command.Substring(1, 2))
                IntervalSeconds = CInt(Command.Substring(3))
                Return ACK
            Case Command = "ZWD"
                Return "OK" & vbCr
            Case Command.StartsWith("R")
                Return "=" & Reading(Convert.ToInt32(Command.Substring(1, 2), 16), Clock).ToString("0.00", CultureInfo.InvariantCulture) & vbCr
            Case Command = "ZRT"
                Return Values(Function(C) Reading(C, Clock), "|") & vbCr
            Case Command = "N"
                Return "=" & Records.Where(Function(R) Not R.Read).Count() & vbCr
            Case Command = "E"
                Dim Next_ = Records.FirstOrDefault(Function(R) Not R.Read)
                If Next_ Is Nothing Then Return "=" & vbCr
                Next_.Read = True
                Return Next_.Text & vbCr
            Case Command = "C"
                Records.Clear()
                Return ACK
            Case Command = "ZE24"
                ' A block of at most eight unread record sets (24 records), then EOB while more
                ' are left, or EOD after the last.
                Dim Unread = Records.Where(Function(R) Not R.Read).ToList()
                Dim UnreadStamps = Unread.Select(Function(R) R.Stamp).Distinct().ToList()
                Dim Stamps = UnreadStamps.Take(8).ToList()
                Return SetLines(Unread.Where(Function(R) Stamps.Contains(R.Stamp))) & If(Stamps.Count < UnreadStamps.Count, "EOB", "EOD") & vbCrLf
            Case Command = "ZEOK"
                Sent.ForEach(Sub(R) R.Read = True)
                Sent.Clear()
                Return ACK
            Case Command.StartsWith("ZEDT")
                ' Every record set stored at or after the date, handed out at once, then END.
                Dim From = Date.ParseExact(Command.Substring(4), "yyMMddHHmmss", Nothing)
                Dim Lines = SetLines(Records.Where(Function(R) R.Stamp >= From))
                Sent.ForEach(Sub(R) R.Read = True)
                Return Lines & "END" & vbCrLf
        End Select
        Return Nothing
    End Function
End Class

Public Class LogRecord
    Public Stamp As Date
    Public Text As String
    Public Read As Boolean

    Public Sub New(Kind As Integer, Stamp As Date, Values As String)
        Me.Stamp = Stamp
        Text = "=" & Kind & Stamp.ToString("yyMMddHHmmss") & ";" & Values
    End Sub
End Class

Module Program
    Public Loggers As New Dictionary(Of Integer, Logger)

    Sub Main(Args() As String)
        Dim Protocol = If(Args.Length > 1, CInt(Args(1)), 11)
        For Address = 1 To If(Args.Length > 2, CInt(Args(2)), 1)
            Loggers(Address) = New Logger(Address, Protocol)
        Next
        Using Port As New FileStream(Args(0), FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
            Dim Pending As New StringBuilder
            Dim Buffer(255) As Byte
            Do
                Dim Count = Port.Read(Buffer, 0, Buffer.Length)
                If Count = 0 Then Threading.Thread.Sleep(20) : Continue Do
                Pending.Append(Encoding.ASCII.GetString(Buffer, 0, Count))
                Dim Text = Pending.ToString()
                Dim Ending = Text.IndexOf(vbCr)
                Do While Ending >= 0
                    Dim Reply = Handle(Text.Substring(0, Ending).Trim(ChrW(10)))
                    If Reply IsNot Nothing Then
                        Dim Bytes = Encoding.ASCII.GetBytes(Reply)
                        Port.Write(Bytes, 0, Bytes.Length)
                        Port.Flush()
                    End If
                    Text = Text.Substring(Ending + 1)
                    Ending = Text.IndexOf(vbCr)
                Loop
                Pending.Clear().Append(Text)
            Loop
        End Using
    End Sub

    ''' <summary>Answers "$aa&lt;command&gt;" for a logger at address aa; silence for any other.</summary>
    Function Handle(Line As String) As String
        Dim Start = Line.LastIndexOf("$")
        If Start < 0 OrElse Line.Length < Start + 3 Then Return Nothing
        Dim Address As Integer
        If Not Integer.TryParse(Line.Substring(Start + 1, 2), NumberStyles.HexNumber, Nothing, Address) Then Return Nothing
        If Not Loggers.ContainsKey(Address) Then Return Nothing
        Console.WriteLine("<- " & Line)
        Return Loggers(Address).Answer(Line.Substring(Start + 3))
    End Function
End Module
