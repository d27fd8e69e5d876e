''' <summary>
''' The QC Legacy grid: one row per element on an inactive (legacy) level.
''' </summary>
Public Class frmTranslationGridView
    Inherits Form

    Public DataGridView1 As New DataGridView
    Public lblCritical As New Label
    Public lblStatus As New Label
    Public errorEntities As Integer
    Public totalEntities As Integer
    Public activefilename As String
    Public rulefilename As String
    Public qcyear As String

    Public Sub New()
        Size = New Size(800, 500)
        DataGridView1.Dock = DockStyle.Fill
        DataGridView1.AllowUserToAddRows = False
        DataGridView1.ReadOnly = True
        For Each header As String In {"Model", "Element Type", "Level", "Element ID", "File"}
            ' Column names drop the spaces, e.g. "Element ID" becomes "ElementID"; code that
            ' indexes cells by name must use them.
            DataGridView1.Columns.Add(header.Replace(" ", ""), header)
        Next
        ' Docked Top keeps this height, giving the status text room for more than one line.
        lblStatus.Height = 40
        Controls.Add(DataGridView1)
        ' Added after the Fill grid, so they dock first: lblCritical at the very top, lblStatus
        ' below it, and the grid takes the rest.
        For Each ctl As Control In {lblStatus, lblCritical}
            ctl.Dock = DockStyle.Top
            Controls.Add(ctl)
        Next
    End Sub
End Class
