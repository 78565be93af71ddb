''' <summary>
''' A panel that holds one grid, given to its callers as dgvData.
''' </summary>
Public Class FinIntegrateADUser_DataGridView_Ext
    Inherits UserControl

    Public ReadOnly dgvData As New DataGridView

    Public Sub New()
        dgvData.Dock = DockStyle.Fill
        Controls.Add(dgvData)
    End Sub
End Class
