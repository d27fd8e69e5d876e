''' <summary>
''' The self-closing result box of QC Check and of the check when a drawing closes.
''' </summary>
Public Class frmClosing
    Inherits Form

    Public lblMessage As New Label
    Public picBox As New PictureBox

    Public Sub New()
        Size = New Size(500, 180)
        StartPosition = FormStartPosition.CenterScreen
        TopMost = True
        lblMessage.Dock = DockStyle.Fill
        picBox.Dock = DockStyle.Left
        picBox.Width = 48
        picBox.SizeMode = PictureBoxSizeMode.CenterImage
        Controls.Add(lblMessage)
        Controls.Add(picBox)
    End Sub
End Class
