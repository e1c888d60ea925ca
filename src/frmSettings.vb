' Loads and saves serial-link and logger settings as values under one HKEY_LOCAL_MACHINE key, and
' reaches the registry only through GetRegKey and SetRegKey. On load, each control is filled from
' its stored value, with a fallback default. Saving writes the values back, turns the parity and
' protocol texts into a letter and an ID number, and switches controls on the main form by that
' ID. The vendor box drives the protocol box: a vendor change rebuilds the protocol list and
' reselects the stored ID, so the vendor must be set before the protocol. Option Compare Text
' makes every = and Select Case string test in this file ignore case, so a stored "N" still
' matches "n".
Option Compare Text

Imports Microsoft.Win32

Public Class frmSettings
    ''' <summary>
    ''' Set only by the browse buttons. While it is empty, saving skips its registry value, so the
    ''' path already stored stays.
    ''' </summary>
    Public pathAuto As String = ""
    Public pathOnline As String = ""
    ''' <summary>
    ''' Subkey under HKEY_LOCAL_MACHINE that holds every value this form reads or writes.
    ''' </summary>
    Public Const regAdd As String = "Software\Lordabex\AWS\Config"
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Turns off cross-thread checking for every control in the process, not only for this
        ' form.
        Control.CheckForIllegalCrossThreadCalls = False
        Close()
    End Sub
    ''' <summary>
    ''' Restores the default link settings on the form only; nothing reaches the registry until the
    ''' save button.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Try
            cmbHandshake.SelectedItem = "NONE"
        Catch ex As Exception
        End Try
        cmbParity.Text = "None"
        cmbDatabit.Text = "8"
        cmbBitPer.Text = "9600"
        Try
            ' SelectedIndex = 0 throws when no serial port was listed, and the Try keeps the
            ' remaining defaults applied.
            cmbConnectUsing.SelectedIndex = 0
        Catch ex As Exception
        End Try

        Try
            cmbRTS.SelectedIndex = 0
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Saves every setting, then switches main-form controls for the chosen protocol. SetRegKey
    ''' catches its own errors, so one value that fails does not stop the later writes.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Control.CheckForIllegalCrossThreadCalls = False
        Try
            ' A selection left empty (for example no COM port found) makes SetValue fail;
            ' SetRegKey tells the user and the later writes go on.
            SetRegKey(regAdd, "COMPort", cmbConnectUsing.SelectedItem)
            SetRegKey(regAdd, "BaudRate", cmbBitPer.SelectedItem)
            SetRegKey(regAdd, "Databits", cmbDatabit.SelectedItem)
            SetRegKey(regAdd, "RTSENABLED", cmbRTS.SelectedItem)
            SetRegKey(regAdd, "HANDSHAKING", cmbHandshake.SelectedItem)
            ' Check states are passed as Boolean objects; on load, CBool turns the stored value
            ' back into a check state.
            SetRegKey(regAdd, "SaveOnlineInFie", CheckBox1.Checked)
            SetRegKey(regAdd, "SaveLogsAuto", CheckBoxAutoSave.Checked)
            If pathAuto <> "" Then
                SetRegKey(regAdd, "SaveLogsAutopath", pathAuto)
            End If
            If pathOnline <> "" Then
                SetRegKey(regAdd, "SaveLogspathOnline", pathOnline)
            End If
            ' Parity is stored as one letter and mapped back on load, for example "Odd" is saved
            ' as "o" and loads again as "Odd".
            Select Case cmbParity.SelectedItem
                Case "None"
                    SetRegKey(regAdd, "Parity", "n")
                Case "Mark"
                    SetRegKey(regAdd, "Parity", "m")
                Case "Space"
                    SetRegKey(regAdd, "Parity", "s")
                Case "Odd"
                    SetRegKey(regAdd, "Parity", "o")
                Case "Even"
                    SetRegKey(regAdd, "Parity", "e")
            End Select
        Catch ex As Exception

        End Try
        Try
            SetRegKey(regAdd, "Vendor", cmbVendor.Text)
        Catch ex As Exception
        End Try
        Try
            ' PID starts empty, so an item with no case here, such as "NoVendor", makes CLng("")
            ' throw and the Catch leaves the stored ProtocolID unchanged. For example, "44 Vaisala
            ' DXS" sets PID to "44" and CLng stores 44.
            Dim PID As String = ""

            Select Case cmbProtocolID.SelectedItem
                Case "1 Theodor Fredrich"
                    PID = 1
                Case "11 LordabexDL222"
                    PID = 11
                Case "9 LordabexDL400"
                    PID = 9

                Case "111 Theodor Fredrich1022"
                    PID = 111
                Case "2 Thies DL14"
                    PID = 2
                Case "21 Thies DL16"
                    PID = 21
                Case "3 LAMBRECHT"
                    PID = 3
                Case "31 LAMBRECHT CPUII"
                    PID = 31
                Case "32 TROPOS 100"
                    PID = 32
                Case "4 Vaisala"
                    PID = 4
                Case "5 Lufft"
                    PID = 5
                Case "6 Degrean Xaria"
                    PID = 6
                Case "44 Vaisala DXS"
                    PID = 44
                Case "71 Buoy_DataWell"
                    PID = 71

                Case "72 Buoy_AAnderAA"
                    PID = 72
                Case "73 Buoy_oceanor"
                    PID = 73
                Case "45 Vaisala WXT520"
                    PID = 45
                Case "8 NESA TMFxx"
                    PID = 8
            End Select
            SetRegKey(regAdd, "ProtocolID", CLng(PID))


        Catch ex As Exception
        End Try

        Try
            ' Reads the ID back instead of using PID, so a write that failed above still acts on
            ' the old stored value. ID 9 disables log reading and enables the EDT read, the date
            ' box and the Now button; any other ID does the reverse. With nothing stored, ""
            ' cannot be turned into a number for the compare with 9, so this throws and the
            ' buttons stay as they were.
            If GetRegKey(regAdd, "ProtocolID") = 9 Then
                frmMain.btnReadlogs.Enabled = False
                frmMain.btnReadEDT.Enabled = True
                frmMain.txtdt.Enabled = True
                frmMain.btnNow.Enabled = True



            Else

                frmMain.btnReadEDT.Enabled = False
                frmMain.txtdt.Enabled = False
                frmMain.btnNow.Enabled = False
                frmMain.btnReadlogs.Enabled = True
            End If
        Catch ex As Exception

        End Try
        ' Compared as text here, so a missing ID gives "" against "9", which is false, and the
        ' description grid is shown; ID 9 shows the DL400 grid instead.
        If GetRegKey(regAdd, "ProtocolID") = "9" Then
            frmMain.DGWDiscription.Visible = False
            frmMain.DataGridViewDL400.Visible = True

        Else
            frmMain.DataGridViewDL400.Visible = False
            frmMain.DGWDiscription.Visible = True
        End If
        MsgBox("If you change anything please reopen the program. ")
        Me.Close()

    End Sub

    ''' <summary>
    ''' Fills every control from the registry. GetRegKey returns "" for anything missing, and an
    ''' empty SelectedItem compares equal to "", so each If falls back to a default when nothing
    ''' ended up selected.
    ''' </summary>
    Private Sub frmSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Control.CheckForIllegalCrossThreadCalls = False
        Try
            cmbHandshake.SelectedItem = GetRegKey(regAdd, "HANDSHAKING")
            If cmbHandshake.SelectedItem = "" Then cmbHandshake.SelectedItem = "NONE"
        Catch ex As Exception
            cmbHandshake.SelectedItem = "NONE"
        End Try
        Try
            cmbRTS.SelectedItem = GetRegKey(regAdd, "RTSENABLED")
            ' When nothing is selected, RTS falls back by index to the second entry, but the Catch
            ' picks it by the text "True".
            If cmbRTS.SelectedItem = "" Then cmbRTS.SelectedIndex = 1
        Catch ex As Exception
            cmbRTS.SelectedItem = "True"
        End Try

        Try
            ' The port list is rebuilt from the ports present now, so a stored port that is gone
            ' leaves no selection.
            cmbConnectUsing.Items.Clear()
            For I As Integer = 0 To My.Computer.Ports.SerialPortNames.Count - 1
                cmbConnectUsing.Items.Add(My.Computer.Ports.SerialPortNames.Item(I))
            Next
            cmbConnectUsing.SelectedItem = GetRegKey(regAdd, "COMPort")

        Catch ex As Exception
            cmbConnectUsing.SelectedIndex = 0
        End Try

        Try
            cmbBitPer.SelectedItem = GetRegKey(regAdd, "BaudRate")
            ' Nothing stored yet gives 9600, 8 data bits and no parity.
            If cmbBitPer.SelectedItem = "" Then cmbBitPer.SelectedItem = "9600"
        Catch ex As Exception
            cmbBitPer.SelectedItem = "9600"
        End Try

        Try
            cmbDatabit.SelectedItem = GetRegKey(regAdd, "Databits")
            If cmbDatabit.SelectedItem = "" Then cmbDatabit.SelectedItem = "8"
        Catch ex As Exception
            cmbDatabit.SelectedItem = "8"
        End Try

        Try
            Select Case GetRegKey(regAdd, "Parity")
                Case "n"
                    cmbParity.SelectedItem = "None"
                Case "m"
                    cmbParity.SelectedItem = "Mark"
                Case "s"
                    cmbParity.SelectedItem = "Space"
                Case "o"
                    cmbParity.SelectedItem = "Odd"
                Case "e"
                    cmbParity.SelectedItem = "Even"
            End Select
            If cmbParity.SelectedItem = "" Then cmbParity.SelectedItem = "None"
        Catch ex As Exception
            cmbParity.SelectedItem = "None"
        End Try

        Try
            ' CBool("") throws when the value was never saved, and the box then keeps its designer
            ' state.
            CheckBox1.Checked = CBool(GetRegKey(regAdd, "SaveOnlineInFie"))

        Catch ex As Exception
        End Try

        Try
            ' Setting Text on a DropDownList selects the matching vendor and raises
            ' SelectedIndexChanged, which rebuilds the protocol list. This must run before the
            ' ProtocolID step, because "9 LordabexDL400" only exists once the Lordabex list is
            ' built.
            cmbVendor.Text = CStr(GetRegKey(regAdd, "Vendor"))
            CheckBoxAutoSave.Checked = CBool(GetRegKey(regAdd, "SaveLogsAuto"))
        Catch ex As Exception
        End Try
        Try
            ' Select Case compares the stored value with Integer cases, so a stored "9" matches 9
            ' after conversion. A missing value ("") cannot convert and throws, and the Catch
            ' selects the vendor's first protocol.
            Select Case GetRegKey(regAdd, "ProtocolID")
                Case 1
                    cmbProtocolID.SelectedItem = "1 Theodor Fredrich"
                Case 9
                    cmbProtocolID.SelectedItem = "9 LordabexDL400"

                Case 11
                    cmbProtocolID.SelectedItem = "11 LordabexDL222"
                Case 111
                    cmbProtocolID.SelectedItem = "111 Theodor Fredrich1022"


                Case 2
                    cmbProtocolID.SelectedItem = "2 Thies DL14"
                Case 21
                    cmbProtocolID.SelectedItem = "21 Thies DL16"

                Case 3
                    cmbProtocolID.SelectedItem = "3 LAMBRECHT"
                Case 31
                    cmbProtocolID.SelectedItem = "31 LAMBRECHT CPUII"
                Case 32
                    cmbProtocolID.SelectedItem = "32 TROPOS 100"
                Case 4
                    cmbProtocolID.SelectedItem = "4 Vaisala"

                Case 5
                    cmbProtocolID.SelectedItem = "5 Lufft"
                Case 6
                    cmbProtocolID.SelectedItem = "6 Degrean Xaria"
                Case 44
                    cmbProtocolID.SelectedItem = "44 Vaisala DXS"
                Case 71
                    cmbProtocolID.SelectedItem = "71 Buoy_DataWell"

                Case 72
                    cmbProtocolID.SelectedItem = "72 Buoy_AAnderAA"
                Case 73
                    cmbProtocolID.SelectedItem = "73 Buoy_oceanor"
                Case 45
                    cmbProtocolID.SelectedItem = "45 Vaisala WXT520"
                Case 8
                    cmbProtocolID.SelectedItem = "8 NESA TMFxx"
            End Select

        Catch ex As Exception
            cmbProtocolID.SelectedIndex = 0
        End Try
        Try
            ' Only fills the text boxes. pathAuto and pathOnline stay empty, so saving without
            ' browsing keeps the stored paths as they are.
            txtLogPath.Text = GetRegKey(regAdd, "SaveLogsAutopath")
            txtOnlinePath.Text = GetRegKey(regAdd, "SaveLogspathOnline")
        Catch ex As Exception
        End Try
    End Sub



    ''' <summary>
    ''' Writes under HKLM usually need elevated rights. A value that cannot be stored is named to
    ''' the user.
    ''' </summary>
    Public Sub SetRegKey(ByVal KeyAddress As String, ByVal DataName As String, ByVal Value As Object)
        ' CreateSubKey opens the key, or creates it with all its missing parents, so the first
        ' save builds the whole path. Failures such as missing rights or a value of Nothing end in
        ' one message box per value.
        Try
            Dim AppKey As RegistryKey
            AppKey = Registry.LocalMachine
            Using k As RegistryKey = AppKey.CreateSubKey(KeyAddress)
                k.SetValue(DataName, Value)
            End Using
            AppKey.Close()
        Catch ex As Exception
            MsgBox(DataName & " could not be saved: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Never returns Nothing. A missing value becomes "", and a missing key makes OpenSubKey return
    ''' Nothing, so GetValue throws and the Catch returns "". The callers' checks against "" depend
    ''' on this.
    ''' </summary>
    Public Function GetRegKey(ByVal KeyAddress As String, ByVal DataName As String) As Object
        Try

            Dim AppReg, AppKey As RegistryKey
            AppReg = Registry.LocalMachine
            AppKey = AppReg.OpenSubKey(KeyAddress)
            Dim Data As Object = AppKey.GetValue(DataName)
            If Data Is Nothing Then Data = ""
            AppKey.Close()
            AppReg.Close()
            Return Data
        Catch
            Return ""
        End Try
    End Function

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click

        ' The dialog result is not checked: whatever SelectedPath holds afterwards goes to the box
        ' and to pathAuto, and an empty path is skipped at save.
        FolderBrowserDialog1.ShowDialog()
        txtLogPath.Text = FolderBrowserDialog1.SelectedPath

        pathAuto = txtLogPath.Text


    End Sub

    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        ' Same as the log-path browse but for the online path; both use FolderBrowserDialog1, so
        ' its last SelectedPath carries over between them.
        FolderBrowserDialog1.ShowDialog()
        txtOnlinePath.Text = FolderBrowserDialog1.SelectedPath
        pathOnline = txtOnlinePath.Text

    End Sub

    ''' <summary>
    ''' Rebuilds the protocol list for the chosen vendor, then reselects the stored ID when it is
    ''' among the new items. It also runs during load, through the vendor Text set there.
    ''' </summary>
    Private Sub cmbVendor_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbVendor.SelectedIndexChanged
        Try
            cmbProtocolID.Items.Clear()
        Catch ex As Exception

        End Try
        If cmbVendor.SelectedItem = "Lordabex" Then

            cmbProtocolID.Items.Add("11 LordabexDL222")
            cmbProtocolID.Items.Add("9 LordabexDL400")
        ElseIf cmbVendor.SelectedItem = "Theodor Friedrichs" Or cmbVendor.SelectedItem = "Friedrichs" Then
            cmbProtocolID.Items.Add("1 Theodor Fredrich")
            cmbProtocolID.Items.Add("111 Theodor Fredrich1022")

        ElseIf cmbVendor.SelectedItem = "Thies_CLIMA" Then
            cmbProtocolID.Items.Add("2 Thies DL14")
            cmbProtocolID.Items.Add("21 Thies DL16")
        ElseIf cmbVendor.SelectedItem = "LAMBRECHT" Then
            cmbProtocolID.Items.Add("3 LAMBRECHT")
            cmbProtocolID.Items.Add("31 LAMBRECHT CPUII")
            cmbProtocolID.Items.Add("32 TROPOS 100")
        ElseIf cmbVendor.SelectedItem = "Vaisala" Then
            cmbProtocolID.Items.Add("4 Vaisala")
            cmbProtocolID.Items.Add("44 Vaisala DXS")
            cmbProtocolID.Items.Add("45 Vaisala WXT520")
        ElseIf cmbVendor.SelectedItem = "Gantner" Then
            cmbProtocolID.Items.Add("1 Theodor Fredrich")
        ElseIf cmbVendor.SelectedItem = "NoVendor" Then
            ' The save handler has no ID case for this item, so saving with it selected leaves
            ' ProtocolID unchanged.
            cmbProtocolID.Items.Add("NoVendor")

        ElseIf cmbVendor.SelectedItem = "Lufft" Then
            cmbProtocolID.Items.Add("5 Lufft")
        ElseIf cmbVendor.SelectedItem = "Degreane" Then
            cmbProtocolID.Items.Add("6 Degrean Xaria")

        ElseIf cmbVendor.SelectedItem = "DataWell" Then
            cmbProtocolID.Items.Add("71 Buoy_DataWell")
        ElseIf cmbVendor.SelectedItem = "AAnderAA" Then
            cmbProtocolID.Items.Add("72 Buoy_AAnderAA")
        ElseIf cmbVendor.SelectedItem = "oceanor" Then
            cmbProtocolID.Items.Add("73 Buoy_oceanor")
        ElseIf cmbVendor.SelectedItem = "NESA" Then
            cmbProtocolID.Items.Add("8 NESA TMFxx")

        End If
        Try
            ' Same ID-to-text mapping as in Load. When nothing is stored, the Integer compare
            ' throws and the first protocol of the new list is selected.
            Select Case GetRegKey(regAdd, "ProtocolID")
                Case 1
                    cmbProtocolID.SelectedItem = "1 Theodor Fredrich"
                Case 11
                    cmbProtocolID.SelectedItem = "11 LordabexDL222"
                Case 9
                    cmbProtocolID.SelectedItem = "9 LordabexDL400"
                Case 111
                    cmbProtocolID.SelectedItem = "111 Theodor Fredrich1022"
                Case 2
                    cmbProtocolID.SelectedItem = "2 Thies DL14"
                Case 21
                    cmbProtocolID.SelectedItem = "21 Thies DL16"
                Case 3
                    cmbProtocolID.SelectedItem = "3 LAMBRECHT"
                Case 31
                    cmbProtocolID.SelectedItem = "31 LAMBRECHT CPUII"
                Case 32
                    cmbProtocolID.SelectedItem = "32 TROPOS 100"
                Case 4
                    cmbProtocolID.SelectedItem = "4 Vaisala"
                Case 5
                    cmbProtocolID.SelectedItem = "5 Lufft"
                Case 6
                    cmbProtocolID.SelectedItem = "6 Degrean Xaria"
                Case 44
                    cmbProtocolID.SelectedItem = "44 Vaisala DXS"
                Case 71
                    cmbProtocolID.SelectedItem = "71 Buoy_DataWell"
                Case 72
                    cmbProtocolID.SelectedItem = "72 Buoy_AAnderAA"
                Case 73
                    cmbProtocolID.SelectedItem = "73 Buoy_oceanor"
                Case 45
                    cmbProtocolID.SelectedItem = "45 Vaisala WXT520"
                Case 8
                    cmbProtocolID.SelectedItem = "8 NESA TMFxx"
            End Select
        Catch ex As Exception
            cmbProtocolID.SelectedIndex = 0
        End Try
    End Sub
End Class
