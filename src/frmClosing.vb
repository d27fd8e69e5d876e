''' <summary>
''' The self-closing result box of QC Check and of the check when a drawing closes.
''' </summary>
Public Class frmClosing
    Inherits Form

    Public lblMessage As New Label
    Public picBox As New PictureBox
    Private painted As Boolean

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
        AddHandler lblMessage.Paint, Sub() painted = True
    End Sub

    ''' <summary>
    ''' Once shown, waits (a second at most) until the message has painted: its caller sleeps while
    ''' the box shows, and then nothing pumps messages.
    ''' </summary>
    Public Overrides Sub Refresh()
        MyBase.Refresh()
        Dim giveUp As Date = Date.Now.AddSeconds(1)
        Do While Visible AndAlso Not painted AndAlso Date.Now < giveUp
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub
End Class
