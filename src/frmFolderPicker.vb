''' <summary>
''' QC Batch's choices: the folder, the design files to process, the report name and whether the
''' report is detailed. Enter in the folder box lists that folder's files.
''' </summary>
Public Class frmFolderPicker
    Inherits Form

    Public txtFolder As New TextBox
    Public lbFiles As New ListBox
    Public lbFilesToProcess As New ListBox
    Public txtReportName As New TextBox
    Public cbDetailedReport As New CheckBox

    Public Sub New()
        Size = New Size(720, 420)
        txtFolder.SetBounds(10, 10, 680, 23)
        lbFiles.SetBounds(10, 40, 290, 260)
        ' Shift and Ctrl selection let the Add and Remove handlers move several files at once.
        lbFiles.SelectionMode = SelectionMode.MultiExtended
        lbFilesToProcess.SetBounds(400, 40, 290, 260)
        lbFilesToProcess.SelectionMode = SelectionMode.MultiExtended
        Dim btnAdd As New Button With {.Text = "Add >", .Location = New Point(310, 120)}
        Dim btnRemove As New Button With {.Text = "< Remove", .Location = New Point(310, 160)}
        Dim lblReport As New Label With {.Text = "Report name:", .Location = New Point(10, 313), .AutoSize = True}
        txtReportName.SetBounds(100, 310, 300, 23)
        cbDetailedReport.Text = "Detailed report"
        cbDetailedReport.SetBounds(420, 310, 150, 23)
        ' With ShowDialog, this DialogResult closes the form and returns OK to the caller, who
        ' then reads lbFilesToProcess, txtReportName and cbDetailedReport.
        Dim btnOK As New Button With {.Text = "OK", .Location = New Point(10, 345), .DialogResult = DialogResult.OK}
        Dim btnCancel As New Button With {.Text = "Cancel", .Location = New Point(95, 345), .DialogResult = DialogResult.Cancel}
        AddHandler btnAdd.Click, Sub()
                                     For Each item As String In lbFiles.SelectedItems
                                         ' Items.Contains compares by value, so a path already
                                         ' chosen is not added twice. This lets the user re-add
                                         ' after switching folders without duplicates.
                                         If Not lbFilesToProcess.Items.Contains(item) Then lbFilesToProcess.Items.Add(item)
                                     Next
                                 End Sub
        AddHandler btnRemove.Click, Sub()
                                        ' The selection is copied to a list first, because
                                        ' removing items while enumerating SelectedItems would
                                        ' change the collection being walked.
                                        For Each item As String In lbFilesToProcess.SelectedItems.Cast(Of String).ToList()
                                            lbFilesToProcess.Items.Remove(item)
                                        Next
                                    End Sub
        AddHandler txtFolder.KeyDown, Sub(sender, e)
                                          If e.KeyCode = Keys.Enter Then listFiles(txtFolder.Text)
                                      End Sub
        ' No AcceptButton is set, so Enter in the folder box lists files instead of closing the
        ' dialog; Escape still cancels.
        CancelButton = btnCancel
        Controls.AddRange({txtFolder, lbFiles, lbFilesToProcess, btnAdd, btnRemove, lblReport, txtReportName, cbDetailedReport, btnOK, btnCancel})
    End Sub

    ''' <summary>Lists the folder's design files for the user to choose from.</summary>
    Public Sub listFiles(ByVal folder As String)
        ' Cleared first, so a folder that does not exist leaves an empty list. lbFilesToProcess is
        ' left alone, so files from several folders can be gathered.
        lbFiles.Items.Clear()
        If System.IO.Directory.Exists(folder) Then
            ' GetFiles returns full paths from the top folder only, not subfolders. Those full
            ' paths are what lands in lbFilesToProcess.
            lbFiles.Items.AddRange(System.IO.Directory.GetFiles(folder, "*.dgn"))
        End If
    End Sub
End Class
