' Appends one sensor channel row to the main form's description grid from the chosen channel,
' unit, zeroing, factor and offset, then closes. On closing, it writes the grid's row count minus
' one into the main form's total-channel box.
Imports WelreLix
Namespace Global.Galridex
Public Class frmAddChannel

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    Private Sub frmAddChannel_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Both combo boxes start on their first item, so SelectedItem already has a value when
        ' Button2 is clicked.
        Me.cmbchannel.SelectedIndex = 0
        Me.cmbunit.SelectedIndex = 0
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Try
            ' The count includes the placeholder row, so a count of 33 means 32 channels already
            ' exist and no more can be added.
            If frmMain.DGWDiscription.Rows.Count > 32 Then
                MsgBox("Channel number can not be more than 32!", MsgBoxStyle.Information)
                Me.Close()
                Exit Sub
            End If

        Catch ex As Exception

        End Try
        Try
            ' The values go into the row just added, which stands above the new-row placeholder.
            Dim row As Integer = frmMain.DGWDiscription.Rows.Add()
            frmMain.DGWDiscription.Rows(row).Cells("clmSensorName").Value = Me.cmbchannel.SelectedItem
            frmMain.DGWDiscription.Rows(row).Cells("clmsensorUnit").Value = Me.cmbunit.SelectedItem
            frmMain.DGWDiscription.Rows(row).Cells("clmZeroing").Value = Me.TextBoxzero.Text
            frmMain.DGWDiscription.Rows(row).Cells("clmFactor").Value = Me.TextBoxfactor.Text
            frmMain.DGWDiscription.Rows(row).Cells("clmOffset").Value = Me.TextBoxOffset.Text
        Catch ex As Exception

        End Try
        Me.Close()
    End Sub

    Private Sub frmAddChannel_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed
        Try
            ' Subtracting one leaves out the placeholder row; this runs however the form closes,
            ' including through Button1 and the limit message.
            frmMain.TabPage1.Controls("txttotalchannel").Text = frmMain.DGWDiscription.Rows.Count - 1
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
