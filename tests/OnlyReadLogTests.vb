Imports System.IO

''' <summary>The Only Read log tab: block download (protocol 11) and reading from a date (protocol 9).</summary>
Public Class OnlyReadLogTests
    Inherits UiTest

    Private Function Finished(Main As frmMain) As Boolean
        Return Main.txtstatusREad.Text.Contains("All AVG Log(s) has been read.")
    End Function

    ''' <summary>
    ''' The function takes the file of the given kind, in folder 40754, whose name sorts last.
    ''' </summary>
    Private Function Lines(Kind As String) As String()
        Dim Folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "40754")
        Return File.ReadAllLines(Directory.GetFiles(Folder, "40754" & Kind & "_*.txt").Max())
    End Function

    <Fact>
    Public Sub ReadLogsDownloadsEveryUnreadRecordInBlocks()
        StandIn(11)
        Using D As New Dialogs
            Dim Main = OpenTab(2)
            Main.btnReadlogs.PerformClick()
            Assert.True(WaitFor(Function() Finished(Main), 60))
            ' The extra wait lets a second finish message appear if one would. Splitting on the
            ' message and asserting one piece after the first proves it occurs exactly once.
            WaitFor(Function() False, 2)
            Assert.Single(Main.txtstatusREad.Text.Split({"All AVG Log(s) has been read."}, StringSplitOptions.None).Skip(1))
            ' The saved path joins the base directory, with its trailing "/" removed, to
            ' "\40754\".
            Assert.Contains("File has been saved in " & AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "\40754\", Main.txtstatusREad.Text)
            ' The AVG and MAX temp files hold 30 records each, and every MIN line starts with
            ' "=2".
            Assert.Equal(30, Lines("tempAVG").Length)
            Assert.All(Lines("tempMIN"), Sub(L) Assert.StartsWith("=2", L))
            Assert.Equal(30, Lines("tempMAX").Length)
            Dim Avg = Lines("AVG")
            Assert.StartsWith("40754", Avg(0))
            Assert.StartsWith("DATE" & Space(21) & "Time", Avg(1))
            ' The final file has 32 lines: the station line, the header (DATE padded to 25
            ' characters, then Time), and 30 rows.
            Assert.Equal(32, Avg.Length)
            Assert.Empty(D.Texts)
        End Using
        CloseMain()
        status = "" ' as a change of tab leaves it
        ' A fresh bus must find 0 unread records left at address 1. Its port is closed and its
        ' timer disposed so that nothing lingers into later tests.
        Dim B = Bus()
        Assert.Equal(0L, B.GetUnreadLogCount(1))
        B.SPort.Close()
        B.tmrMonoReceive.Dispose()
    End Sub

    <Fact>
    Public Sub ReadLogsWithoutAWmoCodeSendsNothing()
        StandIn(11)
        Using D As New Dialogs
            Dim Main = OpenTab(2)
            ' With the WMO code emptied, Read logs must stop at a dialog and send nothing.
            Main.txtwmocode.Text = ""
            Main.btnReadlogs.PerformClick()
            Assert.Equal({"Please enter WMOCode."}, D.Texts)
            Assert.DoesNotContain("$01", File.ReadAllText("/tmp/welrelix/logger.log"))
        End Using
    End Sub

    <Fact>
    Public Sub ReadLogsFromADateDownloadsOnlyTheRecordsFromThatDate()
        StandIn(9)
        Dim From = Now.AddHours(-2)
        Using D As New Dialogs
            Dim Main = OpenTab(2)
            Ctl(Main, "txtdt").Text = From.ToString("yyyy/MM/dd HH:mm:ss")
            Ctl(Main, "btnReadEDT").PerformClick()
            Assert.True(WaitFor(Function() Finished(Main), 30))
            Assert.Contains("File has been saved in " & AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "\40754\40754AVG_", Main.txtstatusREad.Text)
            ' In a record such as "=1" followed by twelve digits, Substring(2, 12) takes the
            ' twelve digits, which are read as yyMMddHHmmss.
            Dim Stamps = Lines("tempAVG").Select(Function(L) Date.ParseExact(L.Substring(2, 12), "yyMMddHHmmss", Nothing)).ToArray()
            ' Two hours of records must give 11 to 13 stamps, which allows one record either side
            ' of the window's edges. Every stamp must be at or after From, less one second.
            Assert.InRange(Stamps.Length, 11, 13)
            Assert.All(Stamps, Sub(S) Assert.True(S >= From.AddSeconds(-1)))
            ' The AVG file adds the station line and the header to the records.
            Assert.Equal(Stamps.Length + 2, Lines("AVG").Length)
            Assert.Empty(D.Texts)
            ' Text that is not a date must be refused with its own dialog.
            Ctl(Main, "txtdt").Text = "not a date"
            Ctl(Main, "btnReadEDT").PerformClick()
            Assert.Equal({"Date time format is not valid"}, D.Texts)
        End Using
    End Sub
End Class
