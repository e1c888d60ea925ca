Namespace My
    ' The start: frmMain is the main form and so also the default instance that the other forms reach.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.WelreLix.frmMain
        End Sub
    End Class
End Namespace
