Imports System.Diagnostics
Imports System.Reflection
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: the registry key the program reads, the main window as the program's start
''' makes it (the default instance), and a watcher that answers the program's modal dialogs.
''' </summary>
Public Module Ui
    Public Const RegAdd As String = "Software\Lordabex\AWS\Config"

    Public Const Port As String = "/dev/ttyUSB90"

    ''' <summary>
    ''' (Re)starts the logger stand-in the README's way (stubs/start), which also writes the
    ''' settings that point the program at it.
    ''' </summary>
    Public Sub StandIn(Protocol As Integer, Optional Loggers As Integer = 1)
        Dim Script = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "start"))
        Dim Info As New ProcessStartInfo("bash", $"""{Script}"" {Protocol} {Loggers}") With {.UseShellExecute = False}
        Using P = Process.Start(Info)
            P.WaitForExit()
            If P.ExitCode <> 0 Then Throw New Exception("stubs/start failed")
        End Using
        Threading.Thread.Sleep(500)
    End Sub

    ''' <summary>A bus of the program's own on the stand-in's port, with no window.</summary>
    Public Function Bus() As clsLoggerInterfacemain
        Dim B As New clsLoggerInterfacemain With {.ProtocolID = 11}
        B.SPort.PortName = Port
        B.SPort.Open()
        Return B
    End Function

    ''' <summary>Sets single values, keeping the others.</summary>
    Public Sub SetSetting(ParamArray NameValues() As String)
        Using Key = Registry.LocalMachine.CreateSubKey(RegAdd)
            For I As Integer = 0 To NameValues.Length - 1 Step 2
                Key.SetValue(NameValues(I), NameValues(I + 1))
            Next
        End Using
    End Sub

    ''' <summary>A control that the form keeps private, late bound.</summary>
    Public Function Ctl(F As Form, Name As String) As Object
        Return F.Controls.Find(Name, True).Single()
    End Function

    ''' <summary>Starts from an empty settings key holding only the given values.</summary>
    Public Sub Settings(ParamArray NameValues() As String)
        Registry.LocalMachine.DeleteSubKeyTree(RegAdd, False)
        Dim Key = Registry.LocalMachine.CreateSubKey(RegAdd)
        For I As Integer = 0 To NameValues.Length - 1 Step 2
            Key.SetValue(NameValues(I), NameValues(I + 1))
        Next
        Key.Close()
    End Sub

    Public Function Setting(Name As String) As String
        Using Key = Registry.LocalMachine.OpenSubKey(RegAdd)
            Return CStr(Key.GetValue(Name))
        End Using
    End Function

    ''' <summary>The main form's default instance, made and loaded as the program's start does.</summary>
    Public Function MainForm() As frmMain
        Dim Main As frmMain = Global.WelreLix.My.MyProject.Forms.frmMain
        Main.Show()
        Application.DoEvents()
        Return Main
    End Function

    ''' <summary>The main window on one of its tabs, polling off as that tab's click leaves it.</summary>
    Public Function OpenTab(Index As Integer) As frmMain
        Dim Main = MainForm()
        Main.Timer1.Enabled = False
        Main.TabControl1.SelectedIndex = Index
        Return Main
    End Function

    Public Sub CloseMain()
        Dim Main As frmMain = Global.WelreLix.My.MyProject.Forms.frmMain
        Main.Timer1.Enabled = False
        Main.BUS_Interface.SPort.Close()
        Main.BUS_Interface.tmrMonoReceive.Dispose()
        Main.Dispose()
        Global.WelreLix.My.MyProject.Forms.frmMain = Nothing
    End Sub

    ''' <summary>Pumps the message loop until the condition holds or the seconds run out.</summary>
    Public Function WaitFor(Condition As Func(Of Boolean), Seconds As Double) As Boolean
        Dim Until As Date = Now.AddSeconds(Seconds)
        Do Until Condition()
            If Now > Until Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return True
    End Function
End Module

''' <summary>Closes the main window after each test, passed or failed.</summary>
Public MustInherit Class UiTest
    Implements IDisposable

    ''' <summary>The shared state as the program's start leaves it.</summary>
    Public Sub New()
        status = ""
        isfinish = False
        LogDatetime = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseMain()
    End Sub
End Class

''' <summary>
''' Answers the modal dialogs that open while it lives: message boxes are recorded and answered
''' from Answers (OK when empty); any other modal form is handed to OnForm.
''' </summary>
Public Class Dialogs
    Implements IDisposable
    Public ReadOnly Texts As New List(Of String)
    Public ReadOnly Answers As New Queue(Of DialogResult)
    Public OnForm As Action(Of Form)
    Private ReadOnly Seen As New HashSet(Of Form)
    Private WithEvents Watch As New Timer With {.Interval = 50, .Enabled = True}

    Public Sub New(ParamArray Answers() As DialogResult)
        For Each A In Answers
            Me.Answers.Enqueue(A)
        Next
    End Sub

    Private Sub Watch_Tick(sender As Object, e As EventArgs) Handles Watch.Tick
        For Each F As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Seen.Contains(F) OrElse Not F.Visible Then Continue For
            If F.GetType().Name = "MessageBoxForm" Then
                Seen.Add(F)
                Texts.Add(CStr(F.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(F)))
                F.DialogResult = If(Answers.Count > 0, Answers.Dequeue(), DialogResult.OK)
            ElseIf F.Modal AndAlso OnForm IsNot Nothing Then
                Seen.Add(F)
                ' A file dialog opens again as the same form.
                AddHandler F.VisibleChanged, Sub() If Not F.Visible Then Seen.Remove(F)
                Dim Handler = OnForm
                F.BeginInvoke(Sub() Handler(F))
            End If
        Next
    End Sub

    ''' <summary>Types a path into an open or save file dialog and presses its accept button.</summary>
    Public Shared Sub ChooseFile(F As Form, Path As String)
        Dim All = Descendants(F)
        Dim Name = All.OfType(Of ComboBox)().First(Function(C) C.DropDownStyle = ComboBoxStyle.DropDown)
        Name.Text = Path
        All.OfType(Of Button)().First(Function(B) B.Text.Contains("Save") OrElse B.Text.Contains("Open")).PerformClick()
    End Sub

    Public Shared Function Descendants(C As Control) As List(Of Control)
        Dim All As New List(Of Control)
        For Each Child As Control In C.Controls
            All.Add(Child)
            All.AddRange(Descendants(Child))
        Next
        Return All
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Watch.Dispose()
    End Sub
End Class
