''' <summary>
''' Asks for a project folder; selectedFolder holds it after OK and stays empty on Cancel.
''' </summary>
Public Class frmSelectProject
    Inherits Form

    Public txtFolder As New TextBox
    Public selectedFolder As String = ""

    Public Sub New()
        Text = "QC Project: select the project folder"
        Size = New Size(520, 130)
        txtFolder.SetBounds(10, 10, 480, 23)
        Dim btnOK As New Button With {.Text = "OK", .Location = New Point(10, 45)}
        Dim btnCancel As New Button With {.Text = "Cancel", .Location = New Point(95, 45), .DialogResult = DialogResult.Cancel}
        ' OK has no DialogResult of its own. This handler copies the text before setting
        ' DialogResult, which closes a modal form. selectedFolder is therefore set only through OK
        ' or Enter (AcceptButton), and Cancel leaves it "".
        AddHandler btnOK.Click, Sub()
                                    selectedFolder = txtFolder.Text
                                    DialogResult = DialogResult.OK
                                End Sub
        AcceptButton = btnOK
        CancelButton = btnCancel
        Controls.AddRange({txtFolder, btnOK, btnCancel})
    End Sub
End Class
