''' <summary>
''' Shown while a model is scanned; Cancel sets mycancel, which the scan reads between elements.
''' </summary>
Public Class frmLayerLoading
    Inherits Form

    Public Label1 As New Label
    Public mycancel As Boolean = False

    Public Sub New()
        Text = "QC Scanning"
        Size = New Size(400, 120)
        Label1.SetBounds(10, 10, 370, 23)
        Dim btnCancel As New Button With {.Text = "Cancel", .Location = New Point(10, 40)}
        AddHandler btnCancel.Click, Sub() mycancel = True
        Controls.AddRange({Label1, btnCancel})
    End Sub
End Class
