''' <summary>
''' The QC Quick grid: one row per element in error, in the columns BuildDataGridView fills.
''' </summary>
Public Class frmDataGridView
    Inherits Form

    Public DataGridView1 As New DataGridView
    Public lblCritical As New Label
    Public lblStatus As New Label
    Public LabelRulename As New Label
    Public txtModelDetected As New TextBox
    Public errorEntities As Integer
    Public totalEntities As Integer
    Public activefilename As String
    Public rulefilename As String
    Public qcyear As String

    Public Sub New()
        Size = New Size(1000, 500)
        DataGridView1.Dock = DockStyle.Fill
        DataGridView1.AllowUserToAddRows = False
        DataGridView1.ReadOnly = True
        For Each header As String In {"Model", "Element Type", "Level", "Color", "Weight", "Line Style", "Element ID", "File", "Feature Definition"}
            ' The column name is the header with its spaces removed, e.g. "Element Type" becomes
            ' "ElementType". Code that reaches cells by column name must use that form.
            DataGridView1.Columns.Add(header.Replace(" ", ""), header)
        Next
        txtModelDetected.Text = "3D model detected: its rows are shaded"
        txtModelDetected.ReadOnly = True
        txtModelDetected.BackColor = Color.FromArgb(255, 192, 128)
        Controls.Add(DataGridView1)
        ' Added after the Fill grid, so these dock first. From the top down the order is
        ' lblCritical, lblStatus, LabelRulename, txtModelDetected, and the grid fills what is
        ' left.
        For Each ctl As Control In {txtModelDetected, LabelRulename, lblStatus, lblCritical}
            ctl.Dock = DockStyle.Top
            Controls.Add(ctl)
        Next
    End Sub
End Class
