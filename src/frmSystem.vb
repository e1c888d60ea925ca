''' <summary>
''' The About box: the program's name and version as the main window's title gives them.
''' </summary>
Public Class frmSystem
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblTitle As New Label
    Friend WithEvents btnOK As New Button

    Public Sub New()
        lblTitle.AutoSize = True
        lblTitle.Location = New Point(24, 24)
        lblTitle.Font = New Font("Microsoft Sans Serif", 12.0!, FontStyle.Bold)
        btnOK.Text = "OK"
        ' Setting DialogResult makes a click on OK close the form when it is shown with
        ' ShowDialog, and the AcceptButton set below lets Enter do the same.
        btnOK.DialogResult = DialogResult.OK
        btnOK.Location = New Point(24, 70)
        Controls.Add(lblTitle)
        Controls.Add(btnOK)
        AcceptButton = btnOK
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(280, 110)
        Text = "About"
    End Sub

    Private Sub frmSystem_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The title is read at Load rather than in the constructor, so the box shows the main
        ' window's Text as it is when the box is loaded.
        lblTitle.Text = frmMain.Text
    End Sub
End Class
