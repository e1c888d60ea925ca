Imports System.IO

''' <summary>Start-up, Settings, About and Export Config, through the main window's own handlers.</summary>
Public Class StartupTests
    Inherits UiTest

    ''' <summary>
    ''' Start writes the baseline settings plus any extra key/value pairs. The port named here
    ''' cannot be opened, so start-up shows a dialog that begins with "SPort.Open".
    ''' </summary>
    Private Sub Start(ParamArray Extra() As String)
        Settings({"WMOCode", "40754", "ProtocolID", "11", "COMPort", "/dev/ttyNONE", "BaudRate", "9600",
                  "Databits", "8", "Parity", "e", "RTSENABLED", "True"}.Concat(Extra).ToArray())
    End Sub

    <Fact>
    Public Sub StartUpLoadsSettingsAndShowsTheThreeTabs()
        Start()
        Using D As New Dialogs
            Dim Main = MainForm()
            ' Start-up's port dialog comes from a later step, so the test waits for it before
            ' checking.
            WaitFor(Function() D.Texts.Count > 0, 5)
            Assert.Equal("40754", Main.txtwmocode.Text)
            Assert.Equal(11L, Main.BUS_Interface.ProtocolID)
            Assert.Equal({"Station View", "Logger Config", "Only Read log"}, Main.TabControl1.TabPages.Cast(Of TabPage).Select(Function(T) T.Text).ToArray())
            Assert.StartsWith("SPort.Open", D.Texts.Single())
            ' Start-up must store "True" under PARTO-ADV-CMD.
            Assert.Equal("True", Setting("PARTO-ADV-CMD"))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsShowsTheSavedPortSettingsAndWritesTheChosenOnes()
        Start("Vendor", "Lordabex", "SaveLogsAuto", "False")
        Dim Shown As String = ""
        Using D As New Dialogs
            ' OnForm runs when the settings form is shown. It records the values shown, changes
            ' baud rate, parity and protocol, and saves with Button2.
            D.OnForm = Sub(F)
                           Dim S = DirectCast(F, frmSettings)
                           Shown = S.cmbBitPer.SelectedItem & " " & S.cmbParity.SelectedItem & " " & S.cmbDatabit.SelectedItem & " " & S.cmbProtocolID.SelectedItem
                           S.cmbBitPer.SelectedItem = "19200"
                           S.cmbParity.SelectedItem = "Odd"
                           S.cmbProtocolID.SelectedItem = "9 LordabexDL400"
                           S.Button2.PerformClick()
                       End Sub
            Dim Main = MainForm()
            Main.SettingsToolStripMenuItem.PerformClick()
            ' The stored parity "e" is shown as "Even", and the protocol number 11 is shown with
            ' its name. The choice "Odd" is stored as "o", and "9" plus its name is stored as "9".
            Assert.Equal("9600 Even 8 11 LordabexDL222", Shown)
            Assert.Equal("19200", Setting("BaudRate"))
            Assert.Equal("o", Setting("Parity"))
            Assert.Equal("9", Setting("ProtocolID"))
            ' Switching to protocol 9 must enable reading from a date.
            Assert.True(Ctl(Main, "btnReadEDT").Enabled)
            Assert.Contains("If you change anything please reopen the program. ", D.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsOffers9600Baud8BitsNoParityAtFirstAndNamesWhatCannotBeSaved()
        Settings("WMOCode", "40754", "Vendor", "Lordabex", "ProtocolID", "11")
        ' Clearing the form instance makes the settings form be built anew, as it is when the
        ' program starts.
        Global.WelreLix.My.MyProject.Forms.frmSettings = Nothing ' as the program starts
        Dim Shown As String = ""
        Using D As New Dialogs
            D.OnForm = Sub(F)
                           Dim S = DirectCast(F, frmSettings)
                           Shown = S.cmbBitPer.SelectedItem & " " & S.cmbDatabit.SelectedItem & " " & S.cmbParity.SelectedItem
                           ' With no connection chosen, the port cannot be saved. The dialog must
                           ' name COMPort, while the defaults 9600, 8 and "n" are still written.
                           S.cmbConnectUsing.SelectedIndex = -1
                           S.Button2.PerformClick()
                       End Sub
            MainForm().SettingsToolStripMenuItem.PerformClick()
            Assert.Equal("9600 8 None", Shown)
            Assert.Equal({"9600", "8", "n"}, {Setting("BaudRate"), Setting("Databits"), Setting("Parity")})
            Assert.Contains(D.Texts, Function(T) T.StartsWith("COMPort could not be saved"))
        End Using
    End Sub

    <Fact>
    Public Sub AboutOpensTheAboutBox()
        Start()
        Dim Title As String = Nothing
        Using D As New Dialogs
            D.OnForm = Sub(F)
                           ' The title is read before OK closes the form.
                           Title = DirectCast(F, frmSystem).lblTitle.Text
                           DirectCast(F, frmSystem).btnOK.PerformClick()
                       End Sub
            MainForm().AboutToolStripMenuItem.PerformClick()
            Assert.Equal("Galridex V2.6", Title)
        End Using
    End Sub

    <Fact>
    Public Sub ExportConfigWritesTheTabAsACfgFile()
        Start()
        ' The local Path hides IO.Path, so IO.Path is written out in full here.
        Dim Path = IO.Path.Combine(IO.Path.GetTempPath(), "export" & Guid.NewGuid().ToString("N") & ".cfg")
        Using D As New Dialogs
            D.OnForm = Sub(F) Dialogs.ChooseFile(F, Path)
            Dim Main = MainForm()
            ' The test waits for the start-up port dialog before working on the tab.
            WaitFor(Function() D.Texts.Count > 0, 5)
            Main.Timer1.Enabled = False
            Main.TabControl1.SelectedIndex = 1
            Ctl(Main, "txtName").Text = "AWS-STATION-01"
            Ctl(Main, "txtserial").Text = "123456"
            Ctl(Main, "txttotalchannel").Text = "2"
            Main.DGWDiscription.Rows.Add("01", "Temperature", "Celcius(C)", "0", "1.00", "0001")
            Main.DGWDiscription.Rows.Add("02", "Humidity", "Percent(%)", "1", "2.00", "0000")
            ' A total that is not a number must be refused with a dialog. The button must be
            ' re-enabled and no file written.
            Ctl(Main, "txttotalchannel").Text = "two"
            Main.btnSaveconfig.PerformClick()
            Assert.Equal("Total channels counts is not match to defined channels.", D.Texts.Last())
            Assert.True(Main.btnSaveconfig.Enabled)
            Assert.False(File.Exists(Path))
            Ctl(Main, "txttotalchannel").Text = "2"
            Main.btnSaveconfig.PerformClick()
            Dim Lines = File.ReadAllLines(Path)
            Assert.Equal("PTNDL222 CFGFILE 2.4;", Lines(0))
            Assert.Equal("LOGGERNAME=AWS-STATION-01;", Lines(5))
            Assert.Equal("CHANNELNUMBER=2;", Lines(7))
            ' Channel lines start after the ten header lines. Each begins with the channel number
            ' and ends with a digit that follows the row's fourth cell, 0 or 1, followed by the
            ' factor and the offset as entered.
            Assert.Equal({"0102010 1.00 0001;", "0203021 2.00 0000;"}, Lines.Skip(10).ToArray())
        End Using
    End Sub
End Class
