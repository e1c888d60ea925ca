Imports System.IO

''' <summary>The Station View tab against the logger stand-in (protocol 11).</summary>
Public Class StationViewTests
    Inherits UiTest

    ''' <summary>A CSV row of the logs: date, time and the four channels' values.</summary>
    Public Const CsvRow As String = "^20\d\d/\d\d/\d\d,\d\d:\d\d:\d\d,(-?\d+(\.\d+)?,){4}$"

    Private Function NewFolder() As String
        ' Guid format N gives 32 hex digits with no hyphens, so each test gets its own empty
        ' folder under the temp path and never sees another run's files.
        Dim Folder = Path.Combine(Path.GetTempPath(), "station" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    Private Function GridRows(Main As frmMain) As String()
        ' Each grid row becomes "ChannelName MeasurementUnit", so the test can compare channel
        ' order across loggers as one string array.
        Return Main.DGRD.Rows.Cast(Of DataGridViewRow).Select(Function(R) CStr(R.Cells("ChannelName").Value & " " & R.Cells("MeasurementUnit").Value)).ToArray()
    End Function

    Private Function Values(Main As frmMain) As String
        ' Joins every SensorValue cell with spaces; comparing two such strings shows whether a
        ' later poll changed any reading.
        Return String.Join(" ", Main.DGRD.Rows.Cast(Of DataGridViewRow).Select(Function(R) R.Cells("SensorValue").Value))
    End Function

    <Fact>
    Public Sub EachPollShowsEveryChannelOfEveryLoggerAndWritesTheOnlineFile()
        ' Protocol 11 with two loggers, so each poll should fill the grid with two sets of four
        ' channels.
        StandIn(11, 2)
        Dim Online = NewFolder()
        SetSetting("SaveOnlineInFie", "True", "SaveLogspathOnline", Online)
        Using D As New Dialogs
            Dim Main = MainForm()
            ' The unread-count label is written once a poll completes; WaitFor pumps messages so
            ' Timer1 can fire meanwhile.
            Assert.True(WaitFor(Function() Main.LabelLogCount.Text.StartsWith("There is"), 60))
            Dim Channels = {"Temperature Celcius(C)", "Humidity Percent(%)", "Wind speed Meter per second(m/s)", "Air Pressure Hecto Pascal(hPa)"}
            ' Channels repeated twice: logger one's four rows, then logger two's, in the same
            ' order.
            Assert.Equal(Channels.Concat(Channels).ToArray(), GridRows(Main))
            ' A value of zero or of magnitude 99999 fails the test, so every shown reading must be
            ' something other than those values.
            Assert.DoesNotContain(Main.DGRD.Rows.Cast(Of DataGridViewRow), Function(R) CSng(R.Cells("SensorValue").Value) = 0 OrElse Math.Abs(CSng(R.Cells("SensorValue").Value)) = 99999)
            Assert.Equal("There is 30 unread log(s).", Main.LabelLogCount.Text)
            Dim First = Values(Main)
            ' The online file sits in a yyyyMMdd subfolder and is named Online plus the date with
            ' underscores, e.g. Online2024_03_05.txt.
            Dim OnlineFile = Path.Combine(Online, Now.ToString("yyyyMMdd"), "Online" & Now.ToString("yyyy_MM_dd") & ".txt")
            ' At least three lines means the header plus two data lines, so a second poll has run
            ' and the grid values should differ from First.
            Assert.True(WaitFor(Function() File.ReadAllLines(OnlineFile).Length >= 3, 60))
            Assert.NotEqual(First, Values(Main))
            Dim Lines = File.ReadAllLines(OnlineFile)
            ' The header pads each column name to 25 characters: "Date" plus 21 spaces, then
            ' "Time" plus 21 spaces.
            Assert.StartsWith("Date" & Space(21) & "Time" & Space(21) & "Temperature" & Space(14) & "Humidity", Lines(0))
            ' Past the date and time columns, a data line holds eight values: four channels for
            ' each of the two loggers.
            Assert.Equal(8, Lines(1).Substring(51).Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Length)
            Assert.Empty(D.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub ReadLogsWritesTheUnreadRecordsToACsvFileAndCancelStopsIt()
        StandIn(11)
        Dim Folder = NewFolder()
        Using D As New Dialogs
            ' Every modal form is accepted with its OK button; here that is the folder browser,
            ' whose SelectedPath is preset below.
            D.OnForm = Sub(F) Dialogs.Descendants(F).OfType(Of Button)().First(Function(B) B.Text = "OK").PerformClick()
            Dim Main = MainForm()
            Main.Timer1.Enabled = False
            Main.FolderBrowserDialog1.SelectedPath = Folder
            ' A WinForms timer ticks only while messages are pumped, so this cancel fires during
            ' the read only if the read itself pumps messages.
            Dim Cancel As New Timer With {.Interval = 10}
            AddHandler Cancel.Tick, Sub()
                                        ' Cancelling once the status reports the second log leaves
                                        ' the first file holding a partial read; stopping the
                                        ' timer keeps it from clicking again.
                                        If Main.txtReadlogStatus.Text.Contains("Reading log(s):2") Then Main.btncancel.PerformClick() : Cancel.Stop()
                                    End Sub
            Cancel.Start()
            Main.btnreadlog.PerformClick()
            Threading.Thread.Sleep(1100)
            ' The second read takes the records left unread after the cancel and writes them to a
            ' second file.
            Main.btnreadlog.PerformClick()
            ' Sorting by name puts the cancelled run's file first.
            Dim Files = Directory.GetFiles(Folder, "LordabexLogger*.csv").OrderBy(Function(F) F).ToArray()
            Assert.Equal(2, Files.Length)
            Dim Cancelled = File.ReadAllLines(Files(0)), Rest = File.ReadAllLines(Files(1))
            Assert.Equal("Date,Time,Temperature,Humidity,Wind speed,Air Pressure,", Cancelled(0))
            Assert.Equal(Cancelled(0), Rest(0))
            Assert.InRange(Cancelled.Length - 1, 1, 3)
            ' The headers are subtracted: both files' records together are the 30 unread records,
            ' with nothing lost or read twice.
            Assert.Equal(30, Cancelled.Length + Rest.Length - 2)
            Assert.All(Cancelled.Skip(1).Concat(Rest.Skip(1)), Sub(L) Assert.Matches(CsvRow, L))
            Assert.Equal(0L, Main.BUS_Interface.GetUnreadLogCount(1))
            Assert.Empty(D.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub AutomaticSavingAppendsTheNewRecordsToTheDaysFile()
        StandIn(11)
        Dim Folder = NewFolder()
        SetSetting("SaveLogsAuto", "True", "SaveLogsAutopath", Folder)
        Using D As New Dialogs
            Dim Main = MainForm()
            ' The thirty records span some hours, so shortly after midnight they fill two day files.
            Dim DayFiles = Function() Directory.GetFiles(Folder, "LordabexLogger2*.csv")
            ' Counts records across all day files, leaving out each file's header line.
            Dim Rows = Function() DayFiles().Sum(Function(F) File.ReadAllLines(F).Length - 1)
            Assert.True(WaitFor(Function() Rows() = 30, 60))
            Assert.Contains(Path.Combine(Folder, "LordabexLogger" & Now.ToString("yyyyMMdd") & ".csv"), DayFiles())
            Assert.All(DayFiles(), Sub(F) Assert.Equal("Date,Time,Temperature,Humidity,Wind speed,Air Pressure,", File.ReadAllLines(F)(0)))
            Assert.True(WaitFor(Function() Main.LabelLogCount.Text = "There is 0 unread log(s).", 60))
            ' Checked again after the count reaches zero, so later polls append nothing twice.
            Assert.Equal(30, Rows())
            Assert.Empty(D.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub ClearLogsEmptiesTheLoggersStoreOnlyAfterYes()
        StandIn(11)
        ' The queued answers go to the message boxes in order: the first clear is refused, the
        ' second accepted.
        Using D As New Dialogs(DialogResult.No, DialogResult.Yes)
            Dim Main = MainForm()
            Main.Timer1.Enabled = False
            Main.btnclearlogs.PerformClick()
            ' A fresh scan, with the timer off, refreshes the bus before its unread count is read
            ' directly.
            Main.BUS_Interface.Scan_BUS()
            Assert.Equal(90L, Main.BUS_Interface.GetUnreadLogCount(1))
            Main.btnclearlogs.PerformClick()
            Assert.Equal("Logs have been cleared." & vbCrLf, Main.txtReadlogStatus.Text)
            Assert.Equal(0L, Main.BUS_Interface.GetUnreadLogCount(1))
            Assert.Equal({"Are you sure deleting logs?", "Are you sure deleting logs?"}, D.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub ReadLogsIsRefusedOnceProtocol9IsSet()
        StandIn(11)
        Using D As New Dialogs
            Dim Main = MainForm()
            Main.Timer1.Enabled = False
            ' The protocol changes in the registry after the form has loaded; the read button
            ' still consults the setting when clicked.
            SetSetting("ProtocolID", "9")
            Main.btnreadlog.PerformClick()
            Assert.Equal({"this feature is not active for Raspberry,please use 'Only read log' tab."}, D.Texts)
        End Using
    End Sub
End Class

''' <summary>The rules under the station view: Scan_BUS's module count and Read_a_log's records.</summary>
Public Class BusRuleTests
    Inherits UiTest

    <Theory>
    <InlineData(11, 1, 1, "Terminated 1")>
    <InlineData(11, 1, 2, "Error 3")>
    <InlineData(9, 1, 1, "Terminated 1")>
    <InlineData(9, 2, 2, "Terminated 2")>
    Public Sub ScanEndsWellOnlyWhenTheLoggersFoundMatchModuleCount(Protocol As Integer, Loggers As Integer, ModuleCount As Integer, Expected As String)
        StandIn(Protocol, Loggers)
        Dim B = Bus()
        B.ProtocolID = Protocol
        Dim Outcome As String = ""
        ' Outcome keeps whichever event fired last, for example "Terminated 2" when two loggers
        ' are found under protocol 9.
        AddHandler B.Primary_Initilization_Terminated, Sub(L) Outcome = "Terminated " & L.Count
        AddHandler B.Primary_Initilization_Error, Sub(E) Outcome = "Error " & E
        B.Module_Count = ModuleCount
        B.Scan_BUS()
        B.SPort.Close()
        B.tmrMonoReceive.Dispose()
        Assert.Equal(Expected, Outcome)
    End Sub

    <Fact>
    Public Sub Protocol9PollsWithoutTheAdvancedCommandSettingAndCountsNoUnreadLogs()
        StandIn(9)
        SetSetting("PARTO-ADV-CMD", "")
        Dim B = Bus()
        B.ProtocolID = 9
        Dim Polled = False
        AddHandler B.Polling_Terminated, Sub(L) Polled = True
        B.Scan_BUS()
        ' Polled is asserted right after this call, so Polling_Terminated has to be raised before
        ' ReadChannels returns.
        B.ReadChannels()
        Dim Unread = B.GetUnreadLogCount(1)
        B.SPort.Close()
        B.tmrMonoReceive.Dispose()
        Assert.True(Polled)
        Assert.Equal(0L, Unread)
    End Sub

    <Fact>
    Public Sub ReadALogTurnsAnAverageRecordIntoACsvRowAndSkipsMinimumAndMaximum()
        StandIn(11)
        Dim B = Bus()
        B.Scan_BUS()
        Dim Rows = Enumerable.Range(1, 3).Select(Function(I) B.Read_a_log()(0)).ToArray()
        B.SPort.Close()
        B.tmrMonoReceive.Dispose()
        Assert.Matches(StationViewTests.CsvRow, Rows(0))
        ' The row's date must equal the shared LogDatetime, which UiTest resets before each test.
        Assert.Equal(Date.ParseExact(Rows(0).Substring(0, 10), "yyyy/MM/dd", Nothing), LogDatetime)
        ' The minimum and maximum records yield empty strings, not CSV rows.
        Assert.Equal({"", ""}, Rows.Skip(1).ToArray())
    End Sub
End Class

''' <summary>The log and online files under the station view.</summary>
Public Class LogFileRuleTests
    ''' <summary>
    ''' Not a UiTest: the form is its own instance, disposed by Using, not the default instance.
    ''' </summary>
    <Fact>
    Public Sub AnOnlineFolderThatCannotBeMadeDoesNotStopTheLog()
        ' GetTempFileName creates a file, so a folder cannot be made at that path.
        Dim NotAFolder = Path.GetTempFileName()
        SetSetting("SaveOnlineInFie", "True", "SaveLogspathOnline", NotAFolder)
        Using Main As New frmMain
            Main.BUS_Interface.tmrMonoReceive.Dispose()
            Main.WriteOnline("line")
            ' Running WriteLogs on a pool thread with a 5000 ms limit turns a hang after the
            ' failed online write into a failed assertion.
            Assert.True(Threading.Tasks.Task.Run(Sub() Main.WriteLogs("after")).Wait(5000))
        End Using
    End Sub
End Class
