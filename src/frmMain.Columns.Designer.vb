Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents DataGridViewComboBoxColumn1 As DataGridViewComboBoxColumn
    Friend WithEvents DataGridViewComboBoxColumn2 As DataGridViewComboBoxColumn
    Friend WithEvents DataGridViewComboBoxColumn3 As DataGridViewComboBoxColumn
    Friend WithEvents DataGridViewComboBoxColumn4 As DataGridViewComboBoxColumn
    Friend WithEvents Formula As DataGridViewTextBoxColumn
    Friend WithEvents OutputType As DataGridViewTextBoxColumn
    Friend WithEvents OutputID As DataGridViewTextBoxColumn
    Friend WithEvents OutputFormula As DataGridViewTextBoxColumn
    Friend WithEvents ChannelStatus As DataGridViewTextBoxColumn

    Private Structure SYSTEMTIME
        Public year As Short
        Public month As Short
        Public dayOfWeek As Short
        Public day As Short
        Public hour As Short
        Public minute As Short
        Public second As Short
        Public milliseconds As Short
    End Structure
End Class
