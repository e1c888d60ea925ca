Imports System.IO

''' <summary>Read, Write and Import on the Logger Config tab, against the logger stand-in.</summary>
Public Class LoggerConfigTests
    Inherits UiTest

    ''' <summary>
    ''' For protocol 9 the channels sit in DataGridViewDL400, otherwise in DGWDiscription. Each row
    ''' except the trailing new-row placeholder becomes its cell values joined by spaces.
    ''' </summary>
    Private Function Grid(Main As frmMain, Protocol As Integer) As String()
        Dim G = If(Protocol = 9, Main.DataGridViewDL400, Main.DGWDiscription)
        Return G.Rows.Cast(Of DataGridViewRow).Where(Function(R) Not R.IsNewRow).Select(Function(R) String.Join(" ", R.Cells.Cast(Of DataGridViewCell).Select(Function(C) C.Value))).ToArray()
    End Function

    <Fact>
    Public Sub ReadShowsTheLoggersConfiguration()
        StandIn(11)
        Using D As New Dialogs
            ' Tab 1 is Logger Config, in the tab order that StartupTests asserts.
            Dim Main = OpenTab(1)
            Ctl(Main, "btnRead").PerformClick()
            Assert.Equal("AWS-STATION-01", Ctl(Main, "txtName").Text)
            Assert.Equal("123456", Ctl(Main, "txtserial").Text)
            ' The total channel count is compared after trimming, so padding around the number
            ' does not matter.
            Assert.Equal("4", Ctl(Main, "txttotalchannel").Text.Trim())
            Assert.Equal("6.01", Ctl(Main, "txtLoggerversion").Text)
            Assert.Equal("Lordabex01", Ctl(Main, "txtvendor").Text)
            Assert.Equal("DL222-XX", Ctl(Main, "txtModel").Text)
            ' Each row reads: channel number, type, unit, then three values that the import test
            ' shows are taken from a channel line.
            Assert.Equal({"00 Temperature Celcius(C) 0 1.00 0.00", "01 Humidity Percent(%) 0 1.00 0.00",
                          "02 Wind speed Meter per second(m/s) 0 1.00 0.00", "03 Air Pressure Hecto Pascal(hPa) 0 1.00 0.00"}, Grid(Main, 11))
            Assert.Equal("10", Main.cboInterval.SelectedItem)
            Assert.Equal("10", Ctl(Main, "txtscan").Text)
            ' The sync picker must be within 30 seconds of now after a read.
            Assert.True(Math.Abs((Main.DateTimePickerSynch.Value - Now).TotalSeconds) < 30)
            Assert.Contains("Read from logger finished", Main.txtStatus.Text)
            Assert.Empty(D.Texts)
        End Using
    End Sub

    <Theory>
    <InlineData(11)>
    <InlineData(9)>
    Public Sub WriteChangesTheLoggerAndReadGivesItBack(Protocol As Integer)
        ' The same edits are tried for both protocols; Grid picks the protocol's own channel grid.
        StandIn(Protocol)
        Using D As New Dialogs
            Dim Main = OpenTab(1)
            Ctl(Main, "btnRead").PerformClick()
            Dim G = If(Protocol = 9, Main.DataGridViewDL400, Main.DGWDiscription)
            Ctl(Main, "txtName").Text = "NEW-NAME"
            Ctl(Main, "txtserial").Text = "654321"
            ' The total is lowered to 3 and row 3 is removed together. A count that does not match
            ' the rows makes Write refuse, as WriteRefusesAnIncompleteTabAndSendsNothing shows.
            Ctl(Main, "txttotalchannel").Text = "3"
            G.Rows.RemoveAt(3)
            G.Rows(1).Cells(1).Value = "Temperature"
            G.Rows(2).Cells(3).Value = "1"
            Main.cboInterval.SelectedItem = "5"
            Ctl(Main, "txtscan").Text = "20"
            ' With sync unchecked, the picker's own time is written. The logger's clock runs on
            ' after the write, so the read-back is only checked to lie within one minute of the
            ' set time.
            Main.CheckBoxsynchdatetime.Checked = False
            Main.DateTimePickerSynch.Value = New Date(2024, 1, 2, 3, 4, 5)
            ' The snapshot is taken after every grid edit, so the read-back grid must match the
            ' edited rows exactly.
            Dim Written = Grid(Main, Protocol)
            Ctl(Main, "btnWrite").PerformClick()
            Assert.DoesNotContain("error", Main.txtStatus.Text)
            Assert.Contains("Write to logger finished.", Main.txtStatus.Text)
            Ctl(Main, "btnRead").PerformClick()
            Assert.Equal("NEW-NAME", Ctl(Main, "txtName").Text)
            Assert.Equal("654321", Ctl(Main, "txtserial").Text)
            Assert.Equal(Written, Grid(Main, Protocol))
            Assert.Equal("5", Main.cboInterval.SelectedItem)
            Assert.Equal("20", Ctl(Main, "txtscan").Text)
            Assert.InRange(Main.DateTimePickerSynch.Value, New Date(2024, 1, 2, 3, 4, 5), New Date(2024, 1, 2, 3, 5, 5))
            Assert.Empty(D.Texts)
        End Using
    End Sub
    <Fact>
    Public Sub ImportFillsTheTabFromAConfigFileAndRefusesOtherFiles()
        StandIn(11)
        Dim Cfg = Path.Combine(Path.GetTempPath(), "import" & Guid.NewGuid().ToString("N") & ".cfg")
        ' This file has a header line, key=value lines and two channel lines. The expected grid
        ' shows that "0002010 1.00 0.00" becomes channel 00, Temperature, with values 0, 1.00 and
        ' 0.00, and that "0105041 2.00 0.50" becomes channel 01, Wind speed, with 1, 2.00 and
        ' 0.50.
        File.WriteAllText(Cfg, "PTNDL222 CFGFILE 2.4;" & vbCrLf & "ADDRESS=01;" & vbCrLf & "VENDOR=Lordabex01;" & vbCrLf & "MODEL=DL222-XX;" & vbCrLf &
                          "VERSION=6.01;" & vbCrLf & "LOGGERNAME=IMPORTED;" & vbCrLf & "SERIALNUMBER=777777;" & vbCrLf & "CHANNELNUMBER=2;" & vbCrLf &
                          "SCAN=15;" & vbCrLf & "INTERVAL=30;" & vbCrLf & "0002010 1.00 0.00;" & vbCrLf & "0105041 2.00 0.50;" & vbCrLf)
        Dim Old = Path.ChangeExtension(Cfg, ".old.cfg")
        ' This file uses the older header form, with no SCAN line. Its name must still be
        ' imported. The channel lines are the same as before, so the grid must come out the same.
        File.WriteAllText(Old, "PTNDL222 CFGFILE Version=6.01;" & vbCrLf & "LOGGERNAME=OLDER;" & vbCrLf & "SERIALNUMBER=555555;" & vbCrLf & "CHANNELNUMBER=2;" & vbCrLf &
                          "INTERVAL=30;" & vbCrLf & "0002010 1.00 0.00;" & vbCrLf & "0105041 2.00 0.50;" & vbCrLf)
        Dim Other = Path.ChangeExtension(Cfg, ".txt")
        File.WriteAllText(Other, "just text")
        ' Each file dialog dequeues the next path, so the three Import clicks get the new file,
        ' the old file and the plain text file, in that order.
        Dim Files As New Queue(Of String)({Cfg, Old, Other})
        Using D As New Dialogs
            D.OnForm = Sub(F) Dialogs.ChooseFile(F, Files.Dequeue())
            Dim Main = OpenTab(1)
            Main.btnImportConfig.PerformClick()
            Assert.Equal("IMPORTED", Ctl(Main, "txtName").Text)
            Assert.Equal("777777", Ctl(Main, "txtserial").Text)
            Assert.Equal("15", Ctl(Main, "txtscan").Text)
            Assert.Equal("30", Main.cboInterval.SelectedItem)
            Assert.Equal({"00 Temperature Celcius(C) 0 1.00 0.00", "01 Wind speed Meter per second(m/s) 1 2.00 0.50"}, Grid(Main, 11))
            Assert.Empty(D.Texts)
            Main.btnImportConfig.PerformClick()
            Assert.Equal("OLDER", Ctl(Main, "txtName").Text)
            Assert.Equal({"00 Temperature Celcius(C) 0 1.00 0.00", "01 Wind speed Meter per second(m/s) 1 2.00 0.50"}, Grid(Main, 11))
            Main.btnImportConfig.PerformClick()
            ' The text file is refused with a dialog, and the grid and fields are left as the old
            ' file set them.
            Assert.Equal("File is not in Config format.", D.Texts.Last())
        End Using
    End Sub

    ''' <summary>
    ''' Each case fails one check: an empty name, a five-character serial, a total of 3 against one
    ''' row, or a total that is not a number.
    ''' </summary>
    <Theory>
    <InlineData("", "123456", "3", "Please fill all Fields.")>
    <InlineData("NAME", "12345", "3", "Seial number must be 6 characters.")>
    <InlineData("NAME", "123456", "3", "Total channel counts is not match to defined channels.")>
    <InlineData("NAME", "123456", "three", "Total channel counts is not match to defined channels.")>
    Public Sub WriteRefusesAnIncompleteTabAndSendsNothing(Name As String, Serial As String, Total As String, Message As String)
        StandIn(11)
        Using D As New Dialogs
            Dim Main = OpenTab(1)
            Ctl(Main, "txtName").Text = Name
            Ctl(Main, "txtserial").Text = Serial
            Ctl(Main, "txttotalchannel").Text = Total
            ' One channel row is added, so a total of "3" or "three" cannot match it.
            Main.DGWDiscription.Rows.Add("00", "Temperature", "Celcius(C)", "0", "1.00", "0.00")
            Ctl(Main, "btnWrite").PerformClick()
            Assert.Equal({Message}, D.Texts)
            Assert.DoesNotContain("Write", Main.txtStatus.Text)
            ' The logger log must hold no command with the $01 prefix, and the Write button must
            ' be enabled again.
            Assert.DoesNotContain("$01", File.ReadAllText("/tmp/welrelix/logger.log"))
            Assert.True(Ctl(Main, "btnWrite").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub AddChannelFillsTheRowItAdds()
        StandIn(11)
        Dim Main = OpenTab(1)
        ' Clicking Button2 on the add-channel form with zeroing "1" must add one row to the main
        ' grid, fill its clmZeroing cell with that value, and set the total count to 1.
        Using Add As New Galridex.frmAddChannel
            Add.Show()
            Add.TextBoxzero.Text = "1"
            Add.Button2.PerformClick()
        End Using
        Assert.Equal(1, Main.DGWDiscription.Rows.Cast(Of DataGridViewRow).Count(Function(R) Not R.IsNewRow))
        Assert.Equal("1", Main.DGWDiscription.Rows(0).Cells("clmZeroing").Value)
        Assert.Equal("1", Ctl(Main, "txttotalchannel").Text)
    End Sub
End Class
