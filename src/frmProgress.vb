''' <summary>
''' Progress of a batch or project scan; Cancel sets cancelScan, which ProcessFiles reads between files.
''' </summary>
Public Class frmProgress
    Inherits Form

    Public progBar As New ProgressBar
    Public lblCurrentFilename As New Label
    Public lblFileOfNumber As New Label
    ''' <summary>
    ''' Nothing here sets it back to False, so a form reused for another scan would stop at once
    ''' unless the caller clears it.
    ''' </summary>
    Public cancelScan As Boolean = False

    Public Sub New()
        Text = "QC Scan Progress"
        Size = New Size(500, 170)
        progBar.SetBounds(10, 10, 460, 23)
        ' Anchored left and right, so the bar widens with the form.
        progBar.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
        lblCurrentFilename.Location = New Point(10, 45)
        ' AutoSize lets long paths widen the label instead of being cut off at a fixed width.
        lblCurrentFilename.AutoSize = True
        lblFileOfNumber.Location = New Point(10, 70)
        lblFileOfNumber.AutoSize = True
        Dim btnCancel As New Button With {.Text = "Cancel", .Location = New Point(10, 95)}
        AddHandler btnCancel.Click, Sub() cancelScan = True
        Controls.AddRange({progBar, lblCurrentFilename, lblFileOfNumber, btnCancel})
    End Sub
End Class
