' Implements the MicroStation key-in commands of a level and symbology compliance checker,
' together with the scan, grid and report code behind them. QCQuick and QCCheck call ScanFile
' directly, while QCBatch and QCProject reach it through ProcessFiles. ScanFile opens or reuses a
' design file, walks each non-attachment model through scanModel and CheckElements, and returns a
' clsFileError summary while filling a per-file dictionary of element errors. QCLegacy takes the
' parallel ScanTranslationFile path, which flags elements on inactive levels. Single-file runs
' show their errors in a grid form or a timed message, and multi-file runs end in BuildReport,
' which writes a text report and optionally an HTML one. The shared scanningCanceled flag ties the
' cancel flags on the progress and loading forms to these callers, which skip results and reports
' once it is set.
Imports System.IO
Imports System.Security.Principal
Imports System.Text.RegularExpressions


Public Class KeyinCommands
    ''' <summary>
    ''' Caps the exception rows. loadExceptions stops adding once the list already holds more than
    ''' this many, and exceptionOverrides compares at most this many entries per element.
    ''' BuildDataGridView also sizes its row array from it.
    ''' </summary>
    Public Const maxExceptions As Integer = 10
    ''' <summary>
    ''' Row limit for both error grids. BuildDataGridView and BuildTranslationDataGridView stop
    ''' adding rows once their running count passes this value, and warn when a single file's error
    ''' list is larger than it.
    ''' </summary>
    Public Const maxErrorToProcess As Integer = 10000
    ''' <summary>
    ''' Win32 lookup of a top-level window. Passing Nothing as the class name matches on the window
    ''' title alone, and IntPtr.Zero comes back when no window has that title. QCQuick and QCLegacy
    ''' use it to see whether their own result form is already open.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> _
    Private Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function
    ''' <summary>
    ''' Shared cancel flag. QCQuick, QCLegacy and ProcessFiles clear it before a run, and the cancel
    ''' flags on frmProgress and frmLayerLoading set it through ProcessFiles and the model scanners.
    ''' ScanFile and ScanTranslationFile stop starting new models once it is set, and the callers
    ''' then skip results and reports.
    ''' </summary>
    Public Shared scanningCanceled As Boolean = False

    ''' <summary>
    ''' Key-in handler that clears suppressFileCloseCheck and sets restarted. QCProject queues this
    ''' key-in after its scan to undo the matching qcstop. The unparsed argument is not read.
    ''' </summary>
    Public Shared Sub QCStart(ByVal unparsed As String)
        suppressFileCloseCheck = False
        restarted = True
    End Sub

    ''' <summary>
    ''' Sets suppressFileCloseCheck, which stays set until QCStart or the end of a batch run clears
    ''' it again.
    ''' </summary>
    Public Shared Sub QCStop(ByVal unparsed As String)
        suppressFileCloseCheck = True
    End Sub

    ''' <summary>
    ''' Non-interactive check of the active file. With interactive False and showStatus True,
    ''' ScanFile still uses the active design file because the names match. The per-model loading
    ''' form is shown, and results appear in the timed closing dialog instead of the grid.
    ''' </summary>
    Public Shared Sub QCCheck(ByVal unparsed As String)
        If validRuleFile = True Then
            QCQuick(uStnQCInspector.m_App.ActiveDesignFile.FullName, False, True)
        Else
            MsgBox("Invalid Rule file detected, processing has stopped")
        End If
    End Sub

    ''' <summary>
    ''' Shows the assembly version from My.Application.Info together with fixed support text in an
    ''' information box.
    ''' </summary>
    Public Shared Sub QCVersion(ByVal unparsed As String)
        MsgBox("QCInspector Suite version: " & My.Application.Info.Version.ToString & vbLf & "Copyright Example Agency 2020" & vbLf & vbLf _
                   & "For Support Contact: Example Agency - Support Office" & vbLf _
                   & "Phone: 1-800-555-0100 ext. 1000" & vbLf _
                   & "Email: support@agency.example", MsgBoxStyle.Information, "QCInspector")
    End Sub

    ''' <summary>
    ''' Project-wide scan. The user picks a folder through frmSelectProject, and it counts as a
    ''' project only when it has a _meta_info subfolder, which also receives ProjectQCReport.txt.
    ''' Every .dgn below the folder is scanned in summary mode (detailedReport False). In that mode
    ''' ScanFile skips the element walk for files outside their discipline folder, and the text
    ''' report marks them failed.
    ''' </summary>
    Public Shared Sub QCProject(ByVal unparsed As String)
        hasQCProjectRun = False
        Dim selectedFolder As String = String.Empty
        Dim files As List(Of String) = New List(Of String)
        If hasQCProjectRun = False Then
            Dim frm As New frmSelectProject
            frm.ShowDialog()
            If String.IsNullOrEmpty(frm.selectedFolder) = False Then
                hasQCProjectRun = True
                selectedFolder = frm.selectedFolder
                If Directory.Exists(selectedFolder) Then
                    If Directory.Exists(selectedFolder & "\_meta_info") Then
                        ' The qcstop key-in is sent before scanning and qcstart after it. Both are
                        ' queued through the MicroStation input queue, so they run when
                        ' MicroStation processes that queue rather than at this line.
                        m_App.CadInputQueue.SendKeyin("qcinspector qcstop")

                        ' AllDirectories includes every subfolder, _meta_info among them. GetFiles
                        ' returns each path once, which keeps the results dictionary keys in
                        ' ProcessFiles unique.
                        For Each file As String In Directory.GetFiles(selectedFolder, "*.dgn", System.IO.SearchOption.AllDirectories)
                            files.Add(file)
                        Next
                        ' Sort orders the paths alphabetically, and the scan and the report follow
                        ' that order.
                        files.Sort()
                        If files.Count > 0 Then
                            Dim QCResults As New Dictionary(Of String, clsFileError)
                            Dim entityErrors As New Dictionary(Of String, clsEntityErrorList)
                            ' The wait cursor stays on for the whole scan. ProcessFiles pumps
                            ' messages with DoEvents between files, so its progress form keeps
                            ' repainting.
                            Cursor.Current = Cursors.WaitCursor
                            If Not files Is Nothing Then
                                If files.Count > 0 Then
                                    ProcessFiles(files, QCResults, entityErrors, False)
                                    ' A cancel in the progress or loading form leaves partial
                                    ' results in QCResults. Those results are dropped rather than
                                    ' reported.
                                    If Not scanningCanceled Then
                                        BuildReport(selectedFolder & "\_meta_info\ProjectQCReport.txt", QCResults, entityErrors, False)
                                    End If
                                Else
                                    MessageBox.Show("")
                                End If
                            Else
                                MessageBox.Show("")
                            End If
                            Cursor.Current = Cursors.Default
                        Else
                            MessageBox.Show("No dgn files found in selected project")
                        End If
                        m_App.CadInputQueue.SendKeyin("qcinspector  qcstart")
                    Else
                        MessageBox.Show("The selected folder is not a valid project folder: no _meta_info folder detected")
                    End If

                End If

            End If
        Else
            Dim msg As String = "Due to MicroStation memory issues, QCProject may only be run once per MicroStation session" & vbCrLf & vbCrLf _
                   & "Would you like to restart your session?"
            Dim result As DialogResult
            result = MessageBox.Show(msg, "Attention", MessageBoxButtons.YesNo)

            If result = DialogResult.Yes Then
                Try
                    Dim pList As Process() = Process.GetProcessesByName("Geopak")
                    If pList.Count > 0 Then
                        pList(0).Close()
                    End If
                    m_App.Quit()
                Catch ex As Exception
                    MessageBox.Show("Exception trying to close application" & vbCrLf & ex.Message)
                End Try


            End If
        End If

    End Sub
    ''' <summary>
    ''' Orders paths by file size, smallest first. Each key is the length left-padded with zeros to
    ''' 16 digits, a dash and the path, so string order equals numeric order: a 2048-byte file gives
    ''' 0000000000002048-&lt;path&gt; and sorts before 0000000000010000-&lt;path&gt;. Files of equal
    ''' size fall back to path order. A path listed twice throws on Add, and a missing file throws
    ''' when its Length is read.
    ''' </summary>
    Public Shared Function SortFilesBySize(ByVal projFiles As List(Of String)) As List(Of String)
        Dim filesBySize As New SortedDictionary(Of String, String)
        Dim returnlist As New List(Of String)
        For Each fileDgn As String In projFiles
            Dim fileDgnInfo As New FileInfo(fileDgn)
            Dim fileDgnLength As String = fileDgnInfo.Length.ToString.PadLeft(16, "0"c)
            filesBySize.Add(fileDgnLength & "-" & fileDgn, fileDgn)
        Next

        For Each dgn As KeyValuePair(Of String, String) In filesBySize
            returnlist.Add(dgn.Value)
        Next dgn
        Return returnlist
    End Function
    ''' <summary>
    ''' Shows the active design file's format version as its major and minor numbers joined by a
    ''' colon.
    ''' </summary>
    Public Shared Sub FileVersion(ByVal unparsed As String)
        Dim designFile As MicroStationDGN.DesignFile
        designFile = uStnQCInspector.m_App.ActiveDesignFile
        MessageBox.Show("Dgn version: " & designFile.FormatMajorVersion.ToString & ":" & designFile.FormatMinorVersion.ToString)
    End Sub

    ''' <summary>
    ''' Batch run over files the user picks in frmFolderPicker. The dialog is shown again until the
    ''' user either cancels, or confirms with a usable report name and at least one listed file.
    ''' Each pass reloads the folder of the active design file, so edits to the folder box do not
    ''' carry over to the next pass. After a confirmed run the originally active file is reopened
    ''' and its model reactivated by name; a cancel skips that step.
    ''' </summary>
    Public Shared Sub QCBatch(ByVal unparsed As String)
        If validRuleFile = True Then
            Dim batchForm As New frmFolderPicker
            Dim cancelSelected As Boolean = False
            ' Captured before any scan. After the loop, this file is reopened and this model
            ' reactivated.
            Dim originalFilename As String = uStnQCInspector.m_App.ActiveDesignFile.FullName
            Dim activeModelname As String = m_App.ActiveModelReference.Name
            Dim detailedReport As Boolean = False
            ' Stays set for the whole batch, and is cleared when the original file is reopened or
            ' the dialog is cancelled.
            suppressFileCloseCheck = True
            Dim dialogFinished As Boolean = False
            While dialogFinished = False
                batchForm.Text = "QC Batch (v" & My.Application.Info.Version.ToString & ")"
                Dim folderName As String = uStnQCInspector.m_App.ActiveDesignFile.Path
                batchForm.txtFolder.Text = folderName
                batchForm.listFiles(folderName)
                batchForm.Refresh()
                batchForm.ShowDialog()
                If batchForm.DialogResult = Windows.Forms.DialogResult.OK Then

                    If batchForm.cbDetailedReport.Checked Then
                        detailedReport = True
                    Else
                        detailedReport = False
                    End If
                    ' goodReportFilename resolves the name against the folder box, appends .txt
                    ' when needed and asks about overwriting. An empty result means the user
                    ' cancelled that prompt or typed an invalid name, and the dialog is then shown
                    ' again.
                    Dim reportName As String = goodReportFilename(batchForm.txtReportName.Text, batchForm.txtFolder.Text)
                    If reportName = "" Then
                        'Cancel event detected in "goodReportFilename" routine
                        dialogFinished = False
                    Else
                        dialogFinished = True

                        Dim processList As New List(Of String)
                        If batchForm.lbFilesToProcess.Items.Count > 0 Then
                            For Each lbitem As String In batchForm.lbFilesToProcess.Items
                                processList.Add(lbitem)
                            Next
                            Dim QCResults As New Dictionary(Of String, clsFileError)
                            Dim entityErrors As New Dictionary(Of String, clsEntityErrorList)
                            If Not processList Is Nothing Then
                                ' detailedReport decides two things: whether ScanFile stores
                                ' per-element rows, and whether BuildReport also writes the HTML
                                ' report.
                                ProcessFiles(processList, QCResults, entityErrors, detailedReport)
                                If Not scanningCanceled Then
                                    BuildReport(reportName, QCResults, entityErrors, detailedReport)
                                End If
                            End If
                        Else
                            MsgBox("No files are selected to process", MsgBoxStyle.Information)
                            dialogFinished = False
                        End If
                    End If
                Else
                    ' Closing the form is what ends the loop on cancel. suppressFileCloseCheck is
                    ' cleared at once, since no file is reopened on this path.
                    batchForm.Close()
                    batchForm.Dispose()
                    dialogFinished = True
                    cancelSelected = True
                    suppressFileCloseCheck = False
                End If
            End While
            If cancelSelected = False Then

                ' Reopening the original file and then activating the captured model name restores
                ' the session to where the batch started.
                m_App.OpenDesignFile(originalFilename, False, Bentley.Interop.MicroStationDGN.MsdV7Action.msdV7ActionAsk)
                uStnQCInspector.m_App.ActiveDesignFile.Models.Item(activeModelname).Activate()
                suppressFileCloseCheck = False
            End If
        Else
            MsgBox("Invalid Rule file detected, processing has stopped", MsgBoxStyle.OkOnly)
        End If
    End Sub

    ''' <summary>
    ''' Key-in entry for an interactive check of the active file. The overload below then stores
    ''' element details and shows the grid when compliance is below 100%.
    ''' </summary>
    Public Shared Sub QCQuick(ByVal unparsed As String)
        If validRuleFile = True Then
            QCQuick(uStnQCInspector.m_App.ActiveDesignFile.FullName, True, True)
        Else
            MsgBox("Invalid Rule file detected, processing has stopped")
        End If
    End Sub

    ''' <summary>
    ''' Scans one file and reports the result. With interactive True, detailed error storage and the
    ''' grid form are switched on; otherwise results go to the timed closing dialog. Only
    ''' FileNotFoundException from ScanFile is caught here, and after it fileStatistics keeps the
    ''' empty clsFileError made at its declaration. The report branches are checked in this order:
    ''' no rule for the name, file outside its discipline folder, full compliance, then partial
    ''' compliance.
    ''' </summary>
    Public Shared Sub QCQuick(ByVal filename As String, ByVal interactive As Boolean, ByVal showStatus As Boolean)
        If validRuleFile = True Then
            Dim qcQuickTitle As String = "QC Quick (v" & My.Application.Info.Version.ToString & ")"
            ' BuildDataGridView titles its form with this same string. So while a previous QC
            ' Quick grid is still open, a new run exits here without any message.
            Dim ptr As System.IntPtr = FindWindow(Nothing, qcQuickTitle)
            If ptr <> IntPtr.Zero Then
                Exit Sub
            End If
            ' Cleared before each run, so a cancel left over from an earlier scan does not hide
            ' this run's results.
            scanningCanceled = False
            Dim errorMessage As String = ""
            Dim exceptionList As New List(Of String)
            Dim fileStatistics As New clsFileError
            Dim entityErrors As New Dictionary(Of String, clsEntityErrorList)

            If interactive = True Then
                Bentley.MicroStation.Application.MessageCenter.ShowInfoMessage("QC Scanning File", "QC Scanning File", False)
            End If
            ' Only interactive runs store the per-element rows the grid needs. Non-interactive
            ' runs just count errors.
            Dim detailedreport As Boolean = False
            If interactive = True Then
                detailedreport = True
            End If
            Try
                fileStatistics = ScanFile(filename, entityErrors, detailedreport, interactive, showStatus, exceptionList)
            Catch ex As FileNotFoundException
                MessageBox.Show("Exception: " & ex.Message & vbCrLf & "QC Scanning could not be completed")
            End Try

            ' A cancelled scan shows nothing at all, not even a partial result.
            If scanningCanceled = True Then
            Else
                If Not fileStatistics Is Nothing Then
                    If fileStatistics.inValidFilename = True Then

                        errorMessage = "Invalid filename: " & filename & " encountered." & vbLf & vbLf & "No matching rule file"
                        If interactive = True Then
                            MsgBox(errorMessage, MsgBoxStyle.Critical)
                        Else
                            showClosingResults(errorMessage, SystemIcons.Information, CloseDialogTime * 1000)
                        End If
                    ElseIf fileStatistics.inValidFilename = False And fileStatistics.isFileInCorrectFolder = False Then

                        errorMessage = "File not located in proper discipline folder: " & vbLf & filename
                        If interactive = True Then
                            MsgBox(errorMessage, MsgBoxStyle.Critical)
                        Else
                            showClosingResults(errorMessage, SystemIcons.Error, CloseDialogTime * 1000)
                        End If
                    Else
                        ' ScanFile sets percent to exactly 100 only when it counted no errors,
                        ' because any error yields at most 99. This branch therefore means a clean
                        ' scan, though isFileInCorrectFolderDetail can still fail the status when
                        ' the file sits in the wrong folder.
                        If fileStatistics.percent = 100 Then
                            If fileStatistics.isFileInCorrectFolderDetail = True Then
                                errorMessage = "File: " & filename & vbLf & vbLf & "Compliance: 100%" & vbCrLf & "Number of Elements Scanned: " & fileStatistics.numEntities.ToString
                            Else
                                errorMessage = "File: " & filename & vbLf & vbLf & "Compliance: 100%" & vbCrLf & "Number of Elements Scanned: " & fileStatistics.numEntities.ToString & vbCrLf & "QC Status: Failed (file is not located in correct discipline folder)"
                            End If
                            If interactive = True Then
                                MsgBox(errorMessage, MsgBoxStyle.Information, Nothing)
                            Else
                                showClosingResults(errorMessage, SystemIcons.Information, CloseDialogTime * 1000)
                            End If
                        Else
                            ' This compliance text is only used by the non-interactive closing
                            ' dialog. Interactive runs show the same figures through the grid's
                            ' status label.
                            errorMessage = "File: " & filename & vbLf & vbLf & "Compliance: " & fileStatistics.percent & "%"
                            If interactive = True Then
                                If fileStatistics.isFileInCorrectFolderDetail = True Then
                                    ' The optional last argument defaults to True, so only the
                                    ' wrong-folder case needs the longer call, which turns the
                                    ' grid's status label red.
                                    BuildDataGridView(filename, entityErrors, fileStatistics.percent, fileStatistics.numErrors, fileStatistics.numEntities, fileStatistics.ruleFilename, fileStatistics.isCriticalFile)
                                Else
                                    BuildDataGridView(filename, entityErrors, fileStatistics.percent, fileStatistics.numErrors, fileStatistics.numEntities, fileStatistics.ruleFilename, fileStatistics.isCriticalFile, False)
                                End If
                            Else
                                showClosingResults(errorMessage, SystemIcons.Information, CloseDialogTime * 1000)
                            End If
                        End If
                    End If
                End If
            End If
        Else
            MsgBox("Invalid Rule file detected, processing has stopped", MsgBoxStyle.OkOnly)
        End If
    End Sub

    Public Shared Sub QCLegacy(ByVal unparsed As String)
        If validRuleFile = True Then
            QCLegacy(uStnQCInspector.m_App.ActiveDesignFile.FullName, True, True)
        Else
            MsgBox("Invalid Rule file detected, processing has stopped", MsgBoxStyle.OkOnly)
        End If
    End Sub

    ''' <summary>
    ''' Same flow as QCQuick, but over ScanTranslationFile, which counts elements on levels the
    ''' standards library marks inactive. Unlike QCQuick there is no wrong-folder branch and no
    ''' catch around the scan, so an exception from opening the file leaves this method.
    ''' </summary>
    Public Shared Sub QCLegacy(ByVal filename As String, ByVal interactive As Boolean, ByVal showStatus As Boolean)
        If validRuleFile = True Then
            Dim qcLegacyTitle As String = "QC Legacy (v" & My.Application.Info.Version.ToString & ")"
            ' Matches the title BuildTranslationDataGridView gives its form, so an open legacy
            ' grid blocks a new run.
            Dim ptr As System.IntPtr = FindWindow(Nothing, qcLegacyTitle)
            If ptr <> IntPtr.Zero Then
                Exit Sub
            End If
            scanningCanceled = False
            Dim errorMessage As String = ""
            Dim exceptionList As New List(Of String)

            Dim fileStatistics As clsFileError
            Dim entityErrors As New Dictionary(Of String, clsEntityErrorList)
            If interactive = True Then
                Bentley.MicroStation.Application.MessageCenter.ShowInfoMessage("QC Scanning File", "QC Scanning File", False)
            End If
            Dim detailedreport As Boolean = False
            If interactive = True Then
                detailedreport = True
            End If
            fileStatistics = ScanTranslationFile(filename, entityErrors, detailedreport, interactive, showStatus, exceptionList)
            If scanningCanceled = True Then
            Else
                If Not fileStatistics Is Nothing Then
                    If fileStatistics.inValidFilename = True Then

                        errorMessage = "Invalid filename: " & filename & " encountered." & vbLf & vbLf & "No matching rule file"
                        If interactive = True Then
                            MsgBox(errorMessage, MsgBoxStyle.Critical)
                        Else
                            showClosingResults(errorMessage, SystemIcons.Information, CloseDialogTime * 1000)
                        End If
                    Else

                        ' In the legacy scan, percent 100 means no element sat on an inactive
                        ' level. That is why this message talks about legacy levels rather than
                        ' compliance.
                        If fileStatistics.percent = 100 Then
                            errorMessage = "No elements found on legacy levels" & vbCrLf & "Number of Elements Scanned: " & fileStatistics.numEntities.ToString
                            If interactive = True Then
                                MsgBox(errorMessage, MsgBoxStyle.Information, Nothing)
                            Else
                                showClosingResults(errorMessage, SystemIcons.Information, CloseDialogTime * 1000)
                            End If
                        Else

                            errorMessage = "File: " & filename & vbLf & vbLf & "Compliance: " & fileStatistics.percent & "%"
                            If interactive = True Then
                                BuildTranslationDataGridView(filename, entityErrors, fileStatistics.percent, fileStatistics.numErrors, fileStatistics.numEntities, fileStatistics.ruleFilename, fileStatistics.isCriticalFile)
                            Else
                                showClosingResults(errorMessage, SystemIcons.Information, CloseDialogTime * 1000)
                            End If

                        End If
                    End If
                End If
            End If
        Else
            MsgBox("Invalid Rule file detected, processing has stopped", MsgBoxStyle.OkOnly)
        End If
    End Sub

    ''' <summary>
    ''' Shows frmClosing without blocking, then blocks the calling thread with Thread.Sleep for
    ''' waitTime milliseconds before disposing the form. Callers pass CloseDialogTime * 1000, so a
    ''' CloseDialogTime of 3 holds the message for 3000 ms. The form is refreshed before and after
    ''' Show so its label and icon are painted before the thread stops pumping messages. Nothing in
    ''' the form responds during the wait.
    ''' </summary>
    Private Shared Sub showClosingResults(ByVal message As String, ByVal icon As System.Drawing.Icon, ByVal waitTime As Integer)
        'Bring up MessageBox

        Dim frm As New frmClosing
        frm.lblMessage.Text = message
        frm.picBox.Image = icon.ToBitmap
        frm.Text = "QC Check"
        frm.Refresh()
        frm.Show()
        frm.Refresh()

        Threading.Thread.Sleep(waitTime)
        frm.Dispose()
    End Sub

    ''' <summary>
    ''' Fills frmDataGridView with one row per stored element error, across every file in
    ''' entityErrors, and shows it without blocking. The status label compares percent with
    ''' passFailPercentage: 85 against a threshold of 90 reads Failed (&lt;90%), while a
    ''' wrong-folder flag fails the file whatever its percent. Layout is suspended while rows are
    ''' added and resumed before Show. Any exception resets the cursor and is reported in a message
    ''' box, and the form is then never shown.
    ''' </summary>
    Public Shared Sub BuildDataGridView( _
                                ByVal activeFilename As String, _
                                ByVal entityErrors As Dictionary(Of String, clsEntityErrorList), _
                                ByVal percent As Integer, _
                                ByVal errors As Integer, _
                                ByVal totalEntities As Integer, _
                                ByVal ruleFilename As String, _
                                ByVal isCriticalFile As Boolean, _
                                Optional ByVal isFileInCorrectFolderDetail As Boolean = True _
                            )

        ' Makes sure the large-file warning appears at most once per grid. It is also set when the
        ' row cap is reached.
        Dim tooManyEntities As Boolean = False
        Try
            Cursor.Current = Cursors.WaitCursor
            Dim frm As New frmDataGridView
            If isFileInCorrectFolderDetail = False Then
                frm.lblCritical.Text = "QC Status: Failed (file not located in correct discipline folder)"
                frm.lblCritical.ForeColor = Drawing.Color.Red
            Else
                If percent < passFailPercentage Then
                    frm.lblCritical.Text = "QC Status: Failed" & " (<" & passFailPercentage.ToString & "%)"
                    frm.lblCritical.ForeColor = Drawing.Color.Red
                Else
                    frm.lblCritical.Text = "QC Status: Passed" & " (>=" & passFailPercentage.ToString & "%)"
                    frm.lblCritical.ForeColor = Drawing.Color.Green
                End If

            End If
            frm.errorEntities = errors
            frm.totalEntities = totalEntities
            frm.activefilename = activeFilename
            frm.rulefilename = ruleFilename

            frm.Text = "QC Quick (v" & My.Application.Info.Version.ToString & ")"
            frm.lblStatus.Text = "QC Compliance: " & percent.ToString & "%   (" & errors.ToString & " error(s) out of " & totalEntities.ToString & " elements checked)"
            frm.LabelRulename.Text = "Rule: " & ruleFilename

            ' rowValues has maxExceptions slots and rows use indices 0 to 8, so maxExceptions must
            ' stay at least 9. The array is reused for every row, because each Rows.Add copies its
            ' values into new cells.
            Dim rowValues(maxExceptions - 1) As String

            frm.qcyear = QCYear
            frm.SuspendLayout()
            frm.DataGridView1.SuspendLayout()
            Dim cItem = New clsEntityErrorList
            Dim listedErrors As Integer = 0
            frm.txtModelDetected.Visible = False
            ' cItem is fetched again with TryGetValue for the key the loop already holds, so it is
            ' the same list as item.Value.
            For Each item In entityErrors
                entityErrors.TryGetValue(item.Key, cItem)
                Dim i As Integer = 0

                For Each itm As clsEntityError In cItem.entErrors.Values
                    ' The warning fires on the first error of any file whose own list exceeds
                    ' maxErrorToProcess, before any of that file's rows is added.
                    If cItem.entErrors.Values.Count > maxErrorToProcess And tooManyEntities = False Then
                        tooManyEntities = True
                        MsgBox("Current file contains over " & maxErrorToProcess & " errors" & vbLf _
                            & "For performance reasons QCInspector will process errors in batches of " & maxErrorToProcess)
                    End If

                    ' A model whose name ends in -3d makes the notice label visible and tints its
                    ' rows orange.
                    If itm.model.ToLower.EndsWith("-3d") Then
                        frm.txtModelDetected.Visible = True
                    End If
                    listedErrors += 1
                    rowValues(0) = itm.model
                    rowValues(1) = itm.objType.Replace("msdElementType", "")
                    rowValues(2) = itm.invalidlayer
                    rowValues(3) = itm.invalidColor
                    rowValues(4) = itm.invalidWeight
                    rowValues(5) = itm.invalidLineType
                    ' entErrors is keyed by element ID. ElementAtOrDefault(i) takes the key at the
                    ' same position as the current value, since a Dictionary enumerates its keys
                    ' and values in the same order. The ID is written as High then Low with no
                    ' separator, so High 0 and Low 1234 show as 01234.
                    rowValues(6) = cItem.entErrors.Keys.ElementAtOrDefault(i).High.ToString & cItem.entErrors.Keys.ElementAtOrDefault(i).Low.ToString
                    ' Column 7 holds the file path the errors came from, which tells files apart
                    ' when entityErrors holds several.
                    rowValues(7) = item.Key.ToString
                    rowValues(8) = itm.featureDefinition.Replace(">~Lin", "")
                    Dim rowIndex As Integer = frm.DataGridView1.Rows.Add(rowValues)
                    If itm.model.ToLower.EndsWith("-3d") Then
                        frm.DataGridView1.Rows(rowIndex).DefaultCellStyle.BackColor = Drawing.Color.FromArgb(255, 192, 128)
                    End If

                    i += 1
                    ' listedErrors counts across all files, and it is checked after Rows.Add, so the
                    ' grid stops at maxErrorToProcess + 1 rows.
                    If listedErrors > maxErrorToProcess Then
                        tooManyEntities = True
                        Exit For
                    End If
                Next itm
                If listedErrors > maxErrorToProcess Then
                    If tooManyEntities = False Then
                        MsgBox("Current file contains " & entityErrors.Count & " errors" & vbLf _
                            & "For performance reasons QCInspector will process errors in batches of " & maxErrorToProcess)
                    End If
                    Exit For
                End If

            Next
            m_App.ShowTempMessage(Bentley.Interop.MicroStationDGN.MsdStatusBarArea.msdStatusBarAreaMiddle, "QC Finished Building Error List", Nothing)
            frm.DataGridView1.ResumeLayout()
            frm.ResumeLayout()
            frm.Show()
            Cursor.Current = Cursors.Default
        Catch ex As Exception
            Cursor.Current = Cursors.Default
            MsgBox("Could not build list of errors" & vbLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Legacy counterpart of BuildDataGridView. Each row has five values (model, element type,
    ''' level, element ID and file path) held in a six-slot array. The form shows a critical or
    ''' non-critical label instead of pass or fail, and message-center notices are posted at the
    ''' start and end. The same maxErrorToProcess cap and row loop apply.
    ''' </summary>
    Public Shared Sub BuildTranslationDataGridView( _
                           ByVal activeFilename As String, _
                           ByVal entityErrors As Dictionary(Of String, clsEntityErrorList), _
                           ByVal percent As Integer, _
                           ByVal errors As Integer, _
                           ByVal totalEntities As Integer, _
                           ByVal ruleFilename As String, _
                           ByVal isCriticalFile As Boolean _
                       )

        Dim tooManyEntities As Boolean = False
        Try
            Cursor.Current = Cursors.WaitCursor
            Dim frm As New frmTranslationGridView
            If isCriticalFile = True Then
                frm.lblCritical.Text = "Critical File Status: Critical"
            Else
                frm.lblCritical.Text = "Critical File Status: Non-Critical"
            End If

            frm.errorEntities = errors
            frm.totalEntities = totalEntities
            frm.activefilename = activeFilename
            frm.rulefilename = ruleFilename

            frm.Text = "QC Legacy (v" & My.Application.Info.Version.ToString & ")"

            frm.lblStatus.Text = "Legacy Levels: " & errors.ToString & " elements out of " & totalEntities.ToString & " elements checked" & vbCrLf & "Rule: " & ruleFilename

            Dim rowValues(5) As String

            frm.qcyear = QCYear
            frm.SuspendLayout()
            frm.DataGridView1.SuspendLayout()
            Dim cItem = New clsEntityErrorList

            Bentley.MicroStation.Application.MessageCenter.ShowInfoMessage("QC Building Error List", "QC Building Error List", False)
            Dim listedErrors As Integer = 0
            For Each item In entityErrors
                entityErrors.TryGetValue(item.Key, cItem)
                Dim i As Integer = 0
                For Each itm As clsEntityError In cItem.entErrors.Values
                    If cItem.entErrors.Values.Count > maxErrorToProcess And tooManyEntities = False Then
                        tooManyEntities = True
                        MsgBox("Current file contains over " & maxErrorToProcess & " errors" & vbLf _
                            & "For performance reasons QCInspector will process errors in batches of " & maxErrorToProcess)
                    End If

                    listedErrors += 1
                    rowValues(0) = itm.model
                    rowValues(1) = itm.objType.Replace("msdElementType", "")
                    rowValues(2) = itm.invalidlayer
                    ' Same ID format as the main grid: High and Low joined with no separator.
                    rowValues(3) = cItem.entErrors.Keys.ElementAtOrDefault(i).High.ToString & cItem.entErrors.Keys.ElementAtOrDefault(i).Low.ToString
                    rowValues(4) = item.Key.ToString
                    frm.DataGridView1.Rows.Add(rowValues)

                    i += 1
                    If listedErrors > maxErrorToProcess Then
                        tooManyEntities = True
                        Exit For
                    End If
                Next itm
                If listedErrors > maxErrorToProcess Then
                    If tooManyEntities = False Then
                        MsgBox("Current file contains " & entityErrors.Count & " errors" & vbLf _
                            & "For performance reasons QCInspector will process errors in batches of " & maxErrorToProcess)
                    End If
                    Exit For
                End If
            Next

            Bentley.MicroStation.Application.MessageCenter.ShowInfoMessage("QC Error List Complete", "QC Error List Complete", False)
            m_App.ShowTempMessage(Bentley.Interop.MicroStationDGN.MsdStatusBarArea.msdStatusBarAreaMiddle, "QC Finished Building Error List", Nothing)
            frm.DataGridView1.ResumeLayout()
            frm.ResumeLayout()
            frm.Show()
            Cursor.Current = Cursors.Default
        Catch ex As Exception
            Cursor.Current = Cursors.Default
            MsgBox("Could not build list of errors" & vbLf & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Scans each path in order with ScanFile in non-interactive mode and adds one result per path
    ''' to results; element errors land in errors under the same path. The progress bar runs from 1
    ''' to the file count, so an empty list makes the Value assignment throw. QCProject and QCBatch
    ''' check for at least one file before calling. results.Add throws on a repeated path, so the
    ''' list must not repeat one.
    ''' </summary>
    Public Shared Sub ProcessFiles(ByVal filelist As List(Of String), ByRef results As Dictionary(Of String, clsFileError), ByRef errors As Dictionary(Of String, clsEntityErrorList), ByVal detailedReport As Boolean)
        scanningCanceled = False
        Dim progress As New frmProgress
        progress.progBar.Minimum = 1
        progress.progBar.Maximum = filelist.Count
        progress.progBar.Value = 1
        progress.lblCurrentFilename.Text = ""
        progress.lblFileOfNumber.Text = ""
        progress.Refresh()
        progress.Refresh()
        progress.Show()
        Dim tempFileError As clsFileError
        Dim exceptionHashList As New List(Of String)
        Dim counter As Integer = 0
        For Each file As String In filelist

            ' cancelScan is read before each file, so a cancel takes effect between files. A
            ' cancel raised inside a model scan sets scanningCanceled instead, and the check below
            ' then skips the files that remain.
            If progress.cancelScan = True Then
                scanningCanceled = True
                Exit For
            End If

            counter += 1
            If scanningCanceled = False Then
                Bentley.MicroStation.Application.MessageCenter.ShowInfoMessage("Scanning file: " & file & ": File " & counter & " of " & filelist.Count, "Scan complete: " & file, False)
                progress.progBar.Value = counter
                progress.lblCurrentFilename.Text = "Scanning file: " & file
                progress.lblFileOfNumber.Text = "File " & counter & " of " & filelist.Count
                ' The form widens to 110% of the filename label once the label outgrows it, so a
                ' 500-pixel label makes the form 550 pixels wide.
                Dim textWidth As Integer = progress.lblCurrentFilename.Size.Width
                If progress.Width < textWidth Then
                    progress.Width = CInt(textWidth * 1.1)
                End If
                progress.progBar.Refresh()
                progress.Refresh()
                ' DoEvents lets the progress form repaint and take input, such as a cancel, before
                ' the long ScanFile call holds the thread.
                Application.DoEvents()
                currentfilename = file
                ' With interactive and showStatus False, files other than the active one are
                ' opened for program and closed afterwards, and no per-model loading form appears.
                ' exceptionHashList is passed to every file's scan.
                tempFileError = ScanFile(file, errors, detailedReport, False, False, exceptionHashList)

                ' ScanFile returns Nothing only from its last branch. Every other outcome,
                ' including a corrupt file or a missing rule, is added here and reported.
                If Not tempFileError Is Nothing Then
                    results.Add(file, tempFileError)
                End If
            End If
        Next
        progress.Close()
        progress.Dispose()
    End Sub

    ''' <summary>
    ''' Checks one design file against the standards for its name and returns a clsFileError
    ''' summary. The level list, rule name and file mask all come from the standards library by file
    ''' name. The result takes one of four shapes: an unopenable file, a full scan, no rule for the
    ''' name, or a rule found but the scan skipped because the file is outside its discipline
    ''' folder. All but the full scan use numEntities and numErrors of -1 to mark that nothing was
    ''' counted.
    ''' </summary>
    Public Shared Function ScanFile(ByVal filename As String, _
                                    ByRef fileEntityErrors As Dictionary(Of String, clsEntityErrorList), _
                                    ByVal detailReport As Boolean, _
                                    ByVal interactive As Boolean, _
                                    ByVal showStatus As Boolean, _
                                    ByRef strlist As List(Of String) _
                                    ) As clsFileError

        Dim fi As New FileInfo(filename)

        Dim lvlList As New List(Of FDOT.CADD.Standards.Domain.MsLevelData)

        Try
            ' A failure here is only shown to the user. lvlList then stays empty, so every level
            ' misses the name and number lists below.
            lvlList = FDOT.CADD.Standards.Levels.GetMsLevelsByFileName(fi.Name, True)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Dim validModelLevelNames As New List(Of String)
        Dim validModelLevelNumbers As New List(Of String)
        ' Names keep their case for Check2DModel's exact-case Contains test. Numbers are kept as
        ' strings so they compare with CStr of an element's level number.
        For Each eachlevel As FDOT.CADD.Standards.Domain.MsLevelData In lvlList
            validModelLevelNames.Add(eachlevel.LevelName)
            validModelLevelNumbers.Add(eachlevel.LevelNumber)
        Next

        Dim entitycount As Integer = 0
        Dim errorCount As Integer = 0
        Dim invalidLayerEncountered As Boolean = False
        Dim rule As String = ""
        Dim lastmodDate As String = ""
        Dim lastSavedBy As String = ""
        Dim filesHash As String = ""
        ' The date and hash are filled on a best-effort basis: a failure leaves them empty and the
        ' scan goes on.
        Try
            Dim fileStatus As New FileInfo(filename)
            If fileStatus.Exists Then
                lastmodDate = fileStatus.LastWriteTime.ToShortDateString & " " & fileStatus.LastWriteTime.ToLongTimeString
                filesHash = FDOT.CADD.Common.Utilities.GetFormattedSHA1HashCode(filename)
            End If
        Catch ex As Exception

        End Try

        Dim entityErrorList As New clsEntityErrorList
        entitycount = 0
        errorCount = 0
        Dim nameOfFile = fi.Name
        ' GetFileMask and GetRuleName both take the bare file name here, whereas
        ' ScanTranslationFile asks GetRuleName with the mask.
        Dim fileMask As String = FDOT.CADD.Standards.Files.GetFileMask(nameOfFile)
        rule = FDOT.CADD.Standards.Files.GetRuleName(nameOfFile)

        Dim fullScan As Boolean = False
        Dim inCorrectFolder As Boolean = False
        ' In a detailed run the scan goes ahead wherever the file sits, and the folder result is
        ' only recorded. In a summary run a file outside its discipline folder is not walked at
        ' all, and it ends in the wrong-folder branch below.
        If detailReport = True Then
            fullScan = True
            inCorrectFolder = FDOT.CADD.Standards.Files.IsFileInCorrectDirectory(filename.ToLower)
        Else
            fullScan = FDOT.CADD.Standards.Files.IsFileInCorrectDirectory(filename.ToLower)
            inCorrectFolder = FDOT.CADD.Standards.Files.IsFileInCorrectDirectory(filename.ToLower)
        End If

        Dim ruleFound As Boolean = False
        ' In VB string comparison Nothing equals "", so a null rule name and an empty one both
        ' fail the first test and force fullScan to False. ruleFound ends True only when a
        ' rule name was found.
        If rule <> vbNullString Then
            If rule <> String.Empty Then
                ruleFound = True
            Else
                fullScan = False
            End If
        Else
            fullScan = False
        End If

        Dim failedToOpenFile As Boolean = False
        Dim designFile As MicroStationDGN.DesignFile = Nothing
        Dim openedForProgram As Boolean = False

        ' A different file is opened for program only in non-interactive runs, and closed again
        ' once its result is made. Interactive runs, and the active file itself, are scanned
        ' through the active design file.
        If filename.ToLower <> m_App.ActiveDesignFile.FullName.ToLower And interactive = False Then
            Try
                ' Any failure to open marks the file corrupt, and the first branch below then
                ' returns without using designFile.
                designFile = m_App.OpenDesignFileForProgram(filename, True)
                openedForProgram = True
                m_App.CommandState.UpdateElementDependencyState()
            Catch ex As Exception
                failedToOpenFile = True
            End Try

        Else 'so use the current open file for QC
            ' An interactive run on a path other than the active file also lands here, and it
            ' scans the active file instead.
            designFile = m_App.ActiveDesignFile
        End If

        Dim majorVersion As Integer = 0
        Dim minorVersion As Integer = 0

        If failedToOpenFile = False Then
            majorVersion = designFile.FormatMajorVersion
            minorVersion = designFile.FormatMinorVersion
            Try
                ' LastSavedBy can throw; the text (unknown) is then reported instead.
                lastSavedBy = designFile.LastSavedBy
            Catch
                lastSavedBy = "(unknown)"
            End Try
        Else
            majorVersion = 0
            minorVersion = 0
            lastSavedBy = "File Is Corrupt"
        End If

        ' BuildReport recognises this case by the word corrupt in lastSavedBy, so that text must
        ' keep the word.
        If failedToOpenFile = True Then
            Dim result As New clsFileError
            result.lastModifiedDate = lastmodDate & "  File version: " & majorVersion.ToString & "." & minorVersion.ToString
            result.ruleFilename = rule
            result.fileExceptions = Nothing
            result.fileHash = filesHash
            result.percent = 0
            result.numEntities = -1
            result.numErrors = -1
            result.lastModifiedDate = "Corrupt Design File"
            result.lastSavedBy = "Corrupt Design File"
            result.isFileInCorrectFolder = fullScan
            result.isFileInCorrectFolderDetail = inCorrectFolder
            Return result
        ElseIf ruleFound = True AndAlso fullScan = True Then

            Dim exceptionList As New List(Of ruleExceptions)
            Dim fileExceptions As New Dictionary(Of String, exceptionEntry)
            Try
                ' Exception rows come from <folder of the file>\eng_data\<rule>_exception.csv.
                ' None are loaded when that file or folder is absent.
                loadExceptions(rule, filename, exceptionList)
                errorCount = 0
                entitycount = 0

                Dim validModelLayers As List(Of String) = New List(Of String)
                Dim invalidModelLayers As List(Of String) = New List(Of String)
                ' validModelLayers, invalidModelLayers and criticalLayerNumbers live for this file
                ' and are shared by every model. So a level name judged in one model keeps that
                ' verdict in the next.
                Dim criticalLayers As New Dictionary(Of String, Integer)
                Dim criticalLayerNumbers As New List(Of Integer)
                For Each modref As MicroStationDGN.ModelReference In designFile.Models
                    ' Once a model's loading form is cancelled, the remaining models are skipped.
                    ' Attachments are not walked as models of their own.
                    If Not scanningCanceled Then
                        If modref.IsAttachment = False Then
                            scanModel(modref, validModelLayers, invalidModelLayers, lvlList, validModelLevelNames, validModelLevelNumbers, criticalLayers, criticalLayerNumbers, fileMask, detailReport, errorCount, entitycount, invalidLayerEncountered, entityErrorList, modref.Name, rule, exceptionList, fileExceptions, interactive, showStatus, strlist)
                        End If
                    End If
                Next
                validModelLayers.Clear()
                invalidModelLayers.Clear()
            Catch exB As Exception
                MessageBox.Show(exB.Message)
                Debug.Print("Error in uStnQCInspector.ScanFile routine")
            End Try
            ' Only a file opened here is closed; the active design file stays open.
            If openedForProgram Then designFile.Close()

            Dim fileStats As New clsFileError

            ' IsCriticalFile is asked with the file mask, not the full name.
            If FDOT.CADD.Standards.Files.IsCriticalFile(fileMask) Then
                fileStats.isCriticalFile = True
            Else
                fileStats.isCriticalFile = False
            End If
            fileStats.numEntities = entitycount
            fileStats.numErrors = errorCount
            fileStats.lastSavedBy = lastSavedBy
            fileStats.lastModifiedDate = lastmodDate & "  File version: " & majorVersion.ToString & "." & minorVersion.ToString
            fileStats.ruleFilename = rule
            fileStats.fileExceptions = fileExceptions
            fileStats.fileHash = filesHash
            fileStats.isFileInCorrectFolderDetail = inCorrectFolder
            ' Compliance is the share of elements without errors: the error ratio is cut to four
            ' decimals, and the result is then truncated to a whole percent. With 3 errors in 200
            ' elements, 3/200 = 0.015, and (1 - 0.015) * 100 = 98.5 truncates to 98. With 1 error
            ' in 100000 elements the cut ratio is 0, giving 100, which is lowered to 99 so a file
            ' with any error never shows 100.
            If errorCount > 0 And errorCount <> entitycount Then
                Dim percentage As Double = (1 - (Int(errorCount / entitycount * 10000) / 10000)) * 100
                Dim wholePercent As Integer = CInt(Int(percentage))
                If wholePercent = 100 Then
                    wholePercent = 99
                End If
                fileStats.percent = wholePercent
                fileStats.inValidLayersPresent = invalidLayerEncountered
            ElseIf errorCount > 0 And errorCount = entitycount Then
                fileStats.percent = 0
            Else
                fileStats.percent = 100
            End If

            ' The list is added even in a summary run, where it holds no rows because
            ' CheckElements stores rows only when detailReport is True. The key is the path as
            ' passed in, and a second scan of the same path into the same dictionary throws.
            If errorCount > 0 Then
                fileEntityErrors.Add(filename, entityErrorList)
            End If

            Return fileStats
        ElseIf ruleFound = False AndAlso fullScan = False Then
            If openedForProgram Then designFile.Close()
            Dim fileStats As New clsFileError
            fileStats.inValidFilename = True
            fileStats.percent = 0
            fileStats.numEntities = -1
            fileStats.numErrors = -1
            fileStats.ruleFilename = "None"
            fileStats.lastModifiedDate = lastmodDate
            fileStats.lastSavedBy = lastSavedBy
            fileStats.fileHash = filesHash
            fileStats.isFileInCorrectFolderDetail = inCorrectFolder
            Return fileStats
        ElseIf ruleFound = True And fullScan = False Then
            If openedForProgram Then designFile.Close()
            Dim fileStats As New clsFileError
            fileStats.inValidFilename = False
            fileStats.percent = 0
            fileStats.numEntities = -1
            fileStats.numErrors = -1
            fileStats.ruleFilename = rule
            fileStats.lastModifiedDate = lastmodDate
            fileStats.lastSavedBy = lastSavedBy
            fileStats.isFileInCorrectFolder = False
            fileStats.isFileInCorrectFolderDetail = inCorrectFolder
            fileStats.fileHash = filesHash
            Return fileStats
        Else
            lvlList.Clear()
            validModelLevelNames.Clear()
            validModelLevelNumbers.Clear()
            entityErrorList.entErrors.Clear()
            designFile.Close()
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds scan criteria that start from no element types, keep only visible elements and add
    ''' back a fixed list of numeric type codes, then returns the enumerator for that model.
    ''' scanTranslationModel builds the same set of codes inline, so a change to this list applies
    ''' in both places.
    ''' </summary>
    Private Shared Function BuildElementEnumerator(ByVal modReference As MicroStationDGN.ModelReference) As MicroStationDGN.ElementEnumerator
        Dim o_strategy As MicroStationDGN.ElementScanCriteria = New MicroStationDGN.ElementScanCriteriaClass
        o_strategy.Reset()
        o_strategy.ExcludeAllTypes()
        o_strategy.IncludeOnlyVisible()
        o_strategy.IncludeType(2)
        o_strategy.IncludeType(3)
        o_strategy.IncludeType(4)
        o_strategy.IncludeType(6)
        o_strategy.IncludeType(7)
        o_strategy.IncludeType(9)
        o_strategy.IncludeType(11)
        o_strategy.IncludeType(12)
        o_strategy.IncludeType(13)
        o_strategy.IncludeType(14)
        o_strategy.IncludeType(15)
        o_strategy.IncludeType(16)
        o_strategy.IncludeType(17)
        o_strategy.IncludeType(18)
        o_strategy.IncludeType(19)
        o_strategy.IncludeType(22)
        o_strategy.IncludeType(23)
        o_strategy.IncludeType(24)
        o_strategy.IncludeType(25)
        o_strategy.IncludeType(27)
        o_strategy.IncludeType(33)
        o_strategy.IncludeType(34)
        o_strategy.IncludeType(35)
        o_strategy.IncludeType(36)
        o_strategy.IncludeType(37)
        o_strategy.IncludeType(66)
        o_strategy.IncludeType(87)
        o_strategy.IncludeType(95)
        o_strategy.IncludeType(105)
        Return modReference.Scan(o_strategy)
    End Function

    ''' <summary>
    ''' Walks the elements of one model with the enumerator from BuildElementEnumerator and hands
    ''' each one to CheckElements. CheckElements adds to errorcount, entitycount and entErrorList
    ''' through ByRef arguments. The loading form is only shown when interactive or showStatus is
    ''' set; its mycancel flag ends the loop and is copied to scanningCanceled. Only a
    ''' NullReferenceException is caught here, so other exceptions reach the Try in ScanFile.
    ''' </summary>
    Private Shared Sub scanModel(ByVal modref As MicroStationDGN.ModelReference, ByVal validModelLayers As List(Of String), ByVal inValidModelLayers As List(Of String), ByRef levelList As List(Of FDOT.CADD.Standards.Domain.MsLevelData), ByRef validLevelNames As List(Of String), ByRef validLevelNumbers As List(Of String), ByVal criticalLayers As Dictionary(Of String, Integer), ByVal criticalLayerNumbers As List(Of Integer), ByVal basefilename As String, ByVal detailReport As Boolean, ByRef errorcount As Integer, ByRef entitycount As Integer, ByRef invalidLayerEncountered As Boolean, ByRef entErrorList As clsEntityErrorList, ByVal layoutname As String, ByRef rule As String, ByRef exceptionList As List(Of ruleExceptions), ByRef fileExceptions As Dictionary(Of String, exceptionEntry), ByRef interactive As Boolean, ByVal showStatus As Boolean, ByRef strlist As List(Of String))
        Dim myElements As Bentley.Interop.MicroStationDGN.ElementEnumerator = Nothing
        Try
            Dim elementIndex As Integer = 0

            ' The form is created even when it stays hidden, because the loop reads its mycancel
            ' flag either way.
            Dim loadingForm As New frmLayerLoading
            myElements = BuildElementEnumerator(modref)

            loadingForm.Label1.Text = "Scanning Model: " & modref.Name
            loadingForm.Refresh()
            If interactive = True Then
                loadingForm.Show()
                Application.DoEvents()
            ElseIf showStatus Then
                loadingForm.Show()
                Application.DoEvents()
            End If

            ' And does not short-circuit, so MoveNext runs once more even after a cancel is seen.
            ' The element it moves to is not checked.
            While myElements.MoveNext() And loadingForm.mycancel = False

                ' An element that reports an attachment or a different design file is neither
                ' checked nor counted; its ID is shown in a message box instead.
                If myElements.Current.IsFromAttachment = False AndAlso myElements.Current.ModelReference.DesignFile.Name = modref.DesignFile.Name Then
                    Dim EachElement As MicroStationDGN.Element = myElements.Current
                    ' scanModel passes a literal False for isCellSubElement. So although
                    ' CheckElements takes it ByRef and sets it inside cells, each top-level
                    ' element starts as not in a cell.
                    CheckElements(EachElement, modref, elementIndex, entitycount, inValidModelLayers, validModelLayers, validLevelNames, validLevelNumbers, criticalLayers, criticalLayerNumbers, levelList, detailReport, exceptionList, entErrorList, errorcount, fileExceptions, False, rule, modref.DesignFile.Name)
                Else
                    MessageBox.Show("Element id: " & myElements.Current.ID.ToString)
                End If
                elementIndex += 1
            End While
            If loadingForm.mycancel = True Then
                scanningCanceled = True
            End If
            If interactive = True Then
                loadingForm.Close()
                loadingForm.Dispose()
            ElseIf showStatus Then
                loadingForm.Close()
                loadingForm.Dispose()
            End If

            myElements.Reset()
        Catch ex As NullReferenceException
            Debug.Print("Exception thrown in KeyinCommands.scanModel" & vbCrLf & ex.Message)
        End Try

    End Sub




    ''' <summary>
    ''' Counts one element and checks it, recursing into cell headers so each sub-element is counted
    ''' and checked on its own with isCellSubElement True. For a non-cell element it first repairs
    ''' unreadable level or symbology through FixCorruptElements. It then runs the 3D or 2D check
    ''' according to the model's name, and finally records either an error or an exception match.
    ''' Exceptions from the checks and the recording steps are caught without a message.
    ''' </summary>
    Private Shared Sub CheckElements(ByRef element As MicroStationDGN.Element, _
                                        ByRef modRef As MicroStationDGN.ModelReference, _
                                        ByRef curElementIndex As Integer, _
                                        ByRef entityCount As Integer, _
                                        ByRef inValidModelLayers As List(Of String), _
                                        ByRef validModelLayers As List(Of String), _
                                        ByRef validLevelNames As List(Of String), _
                                        ByRef validLevelNumbers As List(Of String), _
                                        ByRef criticalLayers As Dictionary(Of String, Integer), _
                                        ByRef criticalLayerNumbers As List(Of Integer), _
                                        ByRef levelList As List(Of FDOT.CADD.Standards.Domain.MsLevelData), _
                                        ByRef detailReport As Boolean, _
                                        ByRef exceptionList As List(Of ruleExceptions), _
                                        ByRef entErrorList As clsEntityErrorList, _
                                        ByRef errorCount As Integer, _
                                        ByRef fileExceptions As Dictionary(Of String, exceptionEntry), _
                                        ByRef isCellSubElement As Boolean, _
                                        ByRef rule As String, _
                                        ByRef FILENAME As String _
                                        )
        ' Every element reaching here adds one, cell headers and their sub-elements included, so a
        ' cell with four parts counts five.
        entityCount += 1

        ' Non-graphical elements are counted above but never checked.
        If element.IsGraphical Then
            If element.Type = MicroStationDGN.MsdElementType.msdElementTypeCellHeader Then
                Dim cell As MicroStationDGN.CellElement = element
                Dim cellSubElements As MicroStationDGN.ElementEnumerator
                cellSubElements = cell.GetSubElements
                isCellSubElement = True

                ' Nested cells recurse again through this same branch, so sub-elements at every
                ' depth are reached.
                Do While cellSubElements.MoveNext
                    Dim subelement As MicroStationDGN.Element
                    subelement = cellSubElements.Current
                    ' Recursively call this routine to check level of element within cell
                    CheckElements(subelement, modRef, curElementIndex, entityCount, inValidModelLayers, validModelLayers, validLevelNames, validLevelNumbers, criticalLayers, criticalLayerNumbers, levelList, detailReport, exceptionList, entErrorList, errorCount, fileExceptions, isCellSubElement, rule, FILENAME)
                Loop
                cellSubElements.Reset()

            Else

                Dim lvl As MicroStationDGN.Level = element.Level

                ' FixCorruptElements updates lvl ByRef. It may rewrite the element with the
                ' Default level, color -1, weight -1 or the by-level line style when reading those
                ' values fails.
                FixCorruptElements(element, lvl, modRef)

                Try
                    Dim levelName As String = String.Empty
                    ' A level that throws on read leaves levelName empty unless lvl supplies a
                    ' name next.
                    Try
                        levelName = element.Level.Name
                    Catch exx As Exception

                    End Try

                    ' The name read from lvl takes precedence, so a level replaced by
                    ' FixCorruptElements is judged by its new name.
                    If lvl IsNot Nothing Then
                        levelName = lvl.Name
                    End If

                    ' elementException is filled only when an exception row matches. entError
                    ' collects the offending values for the grid and the report.
                    Dim entityHasError As Boolean = False
                    Dim entityHasOverride As Boolean = False
                    Dim elementException As New ruleExceptions
                    Dim entError As New clsEntityError
                    ' The 3D rules apply to any model whose name ends in -3d, whatever its actual
                    ' dimension.
                    If modRef.Name.ToLower.EndsWith("-3d") Then
                        'checking level of 3d model elements
                        Try
                            Check3DModel(element, levelName, entError, entityHasError, inValidModelLayers, validModelLayers, validLevelNames, validLevelNumbers, criticalLayers, criticalLayerNumbers, levelList, detailReport, exceptionList, elementException, entityHasOverride, isCellSubElement, rule)
                        Catch ex As Exception
                        End Try
                    Else
                        'check level of 2d model elements
                        Try
                            Check2DModel(element, levelName, entError, entityHasError, inValidModelLayers, validModelLayers, validLevelNames, validLevelNumbers, criticalLayers, criticalLayerNumbers, levelList, detailReport, exceptionList, elementException, entityHasOverride, isCellSubElement, rule)
                        Catch ex As Exception
                        End Try

                    End If
                    Try
                        If entityHasError = True Then
                            ' exceptionOverrides always returns False for cell sub-elements, so an
                            ' exception row can never excuse an error inside a cell.
                            If exceptionOverrides(exceptionList, element, elementException, isCellSubElement) = False Then
                                entError.isCellSubElement = isCellSubElement
                                If isCellSubElement Then

                                    Try
                                        If detailReport Then entError.objType = element.Type.ToString & " [Cell sub-element]  (" & element.Level.Name & ")"
                                    Catch eee As Exception
                                    End Try
                                Else
                                    If detailReport = True Then entError.objType = element.Type.ToString & " (" & element.Level.Name & ")"
                                End If
                                If detailReport = True Then entError.model = modRef.Name
                                ' Rows are stored only in detailed runs, keyed by element ID; a
                                ' summary run only counts. If Add throws on an ID already present,
                                ' the catch below also skips the count for that element.
                                If detailReport = True Then entErrorList.entErrors.Add(element.ID, entError)
                                errorCount += 1
                            Else
                                ' A matched exception turns the error into an override, which is
                                ' tallied per exception name for the report instead of counted as
                                ' an error.
                                entityHasOverride = True
                            End If
                        End If

                    Catch exx As Exception
                    End Try
                    Try
                        If entityHasOverride = True Then

                            recordException(fileExceptions, elementException)

                        End If
                    Catch exxx As Exception
                    End Try

                Catch ex As Exception
                    MsgBox("Exception thrown in KeyinCommands.scanModel: " & ex.Message)
                End Try


            End If

        End If

    End Sub

    ''' <summary>
    ''' Applies only to elements other than cell headers, shared cell definitions and shared cells.
    ''' It reads level, color, weight and line style, and replaces any value that is missing or
    ''' throws on read. A missing level becomes the Default level found in the active design file,
    ''' color and weight become -1, and line style becomes the application's by-level style, each
    ''' followed by Rewrite. Color and weight of -1 pass QCElement's tests.
    ''' </summary>
    Private Shared Sub FixCorruptElements(ByRef ele As MicroStationDGN.Element, ByRef lvl As MicroStationDGN.Level, ByVal modRef As MicroStationDGN.ModelReference)
        'Need to check for corrupt elements with invalid levels, weights, etc...
        Try
            If ele.Type <> MicroStationDGN.MsdElementType.msdElementTypeCellHeader _
                And ele.Type <> MicroStationDGN.MsdElementType.msdElementTypeSharedCellDefinition _
                And ele.Type <> MicroStationDGN.MsdElementType.msdElementTypeSharedCell _
                Then
                Try
                    lvl = ele.Level
                    If lvl Is Nothing Then
                        lvl = m_App.ActiveDesignFile.Levels.Find("Default", Nothing)
                        ele.Level = lvl
                        ele.Rewrite()
                    End If
                Catch ex As Exception
                    lvl = m_App.ActiveDesignFile.Levels.Find("Default", Nothing)
                    ele.Level = lvl
                    ele.Rewrite()

                End Try

                ' The read itself is the test. If the color can't be read, the catch writes -1.
                Try
                    Dim test As Integer = ele.Color
                Catch ex As Exception
                    ele.Color = -1
                    ele.Rewrite()
                End Try

                Try
                    Dim test As Integer = ele.LineWeight
                Catch ex As Exception
                    ele.LineWeight = -1
                    ele.Rewrite()
                End Try
                Try
                    Dim test As MicroStationDGN.LineStyle = ele.LineStyle
                Catch ex As Exception
                    ele.LineStyle = m_App.ByLevelLineStyle
                    ele.Rewrite()
                End Try
            End If
        Catch ex As Exception
            ' Any failure in the outer steps, including a Rewrite that throws inside a catch,
            ' leaves lvl Nothing for the caller.
            lvl = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether an element in a 2D model sits on an allowed level and, if so, whether its
    ''' symbology follows the level's by-level settings. A level is allowed when it was allowed
    ''' before in this file, or its name matches a standard name with exact case, or its number
    ''' matches a standard number. Once a level is rejected, its lowercase name is cached, and every
    ''' later element on it fails without another lookup. With rule open, in any case, the level
    ''' test is skipped but symbology is still checked.
    ''' </summary>
    Private Shared Sub Check2DModel(ByVal ele As MicroStationDGN.Element, _
                                        ByVal levelName As String, _
                                        ByRef entError As clsEntityError, _
                                        ByRef entityHasError As Boolean, _
                                        ByRef inValidModelLayers As List(Of String), _
                                        ByRef validModelLayers As List(Of String), _
                                        ByRef validLevelNames As List(Of String), _
                                        ByRef validLevelNumbers As List(Of String), _
                                        ByVal criticalLayers As Dictionary(Of String, Integer), _
                                        ByVal criticalLayerNumbers As List(Of Integer), _
                                        ByVal levelList As List(Of FDOT.CADD.Standards.Domain.MsLevelData), _
                                        ByVal detailReport As Boolean, _
                                        ByVal exceptionList As List(Of ruleExceptions), _
                                        ByRef elementException As ruleExceptions, _
                                        ByRef entityHasOverride As Boolean, _
                                        ByRef isCellSubElement As Boolean, _
                                        ByRef rule As String _
                                        )
        ' Example: level Text with number 12, not seen before, passes when validLevelNames holds
        ' Text exactly or validLevelNumbers holds 12. A level named text with an unlisted number
        ' fails, since the name test is case-sensitive.
        If rule.ToLower <> "open" And (inValidModelLayers.Contains(levelName.ToLower) OrElse (Not validModelLayers.Contains(levelName.ToLower) AndAlso Not validLevelNames.Contains(levelName) AndAlso Not validLevelNumbers.Contains(CStr(ele.Level.Number)))) Then

            If Not inValidModelLayers.Contains(levelName.ToLower) Then
                inValidModelLayers.Add(levelName.ToLower)

            End If
            ' Inside cells, OrElse stops before exceptionOverrides, so a sub-element on a rejected
            ' level is always an error. Outside cells, a matching exception turns it into an
            ' override.
            If isCellSubElement = True OrElse exceptionOverrides(exceptionList, ele, elementException, isCellSubElement) = False Then
                If detailReport = True Then entError.invalidlayer = levelName
                entError.isCellSubElement = isCellSubElement
                entityHasError = True
            Else
                entityHasOverride = True
            End If
        Else

            ' Added on every allowed element, so a name can appear many times; lookups go through
            ' Contains.
            validModelLayers.Add(levelName.ToLower)
            Dim byLevelColor As Boolean = False
            Dim byLevelWeight As Boolean = False
            Dim byLevelStyle As Boolean = False
            GetCriticalLevelSettings(levelName, ele.Level.Number, criticalLayers, criticalLayerNumbers, levelList, byLevelColor, byLevelWeight, byLevelStyle)
            QCElement(ele, byLevelColor, byLevelWeight, byLevelStyle, entityHasError, entError, detailReport, isCellSubElement)

        End If
    End Sub

    ''' <summary>
    ''' Outside an open rule, an element in a 3D model must sit on a level whose lowercase name ends
    ''' in _pm, _px, _em or _ex, or starts with clipdrawingbound_dp. Any other level is an error
    ''' that also records the element's feature name and definition, and the later level and
    ''' symbology tests are skipped. An element that passes then goes through the same allowed-level
    ''' and by-level symbology tests as Check2DModel. With rule open nothing is checked.
    ''' </summary>
    Private Shared Sub Check3DModel(ByVal ele As MicroStationDGN.Element, _
                                    ByVal levelName As String, _
                                    ByRef entError As clsEntityError, _
                                    ByRef entityHasError As Boolean, _
                                    ByRef inValidModelLayers As List(Of String), _
                                    ByRef validModelLayers As List(Of String), _
                                    ByRef validLevelNames As List(Of String), _
                                    ByRef validLevelNumbers As List(Of String), _
                                    ByVal criticalLayers As Dictionary(Of String, Integer), _
                                    ByVal criticalLayerNumbers As List(Of Integer), _
                                    ByVal levelList As List(Of FDOT.CADD.Standards.Domain.MsLevelData), _
                                    ByVal detailReport As Boolean, _
                                    ByVal exceptionList As List(Of ruleExceptions), _
                                    ByRef elementException As ruleExceptions, _
                                    ByRef entityHasOverride As Boolean, _
                                    ByVal isCellSubElement As Boolean, _
                                    ByVal rule As String _
                                    )
        Dim passthruStatus As Boolean = False
        ' The suffix and prefix tests run on the lowercase name, so Road_PM and road_pm both pass.
        If levelName.ToLower.EndsWith("_pm") Or levelName.ToLower.EndsWith("_px") Or levelName.ToLower.EndsWith("_em") Or levelName.ToLower.EndsWith("_ex") Or levelName.ToLower.StartsWith("clipdrawingbound_dp") Then
            passthruStatus = True
        End If
        If passthruStatus = False Then
            ' When the element's own level name doesn't qualify, its level number is looked up in
            ' the standards list. If the standard name found there qualifies, it replaces
            ' levelName for everything below. For example, an element on level Roadway numbered
            ' 40, where the list names level 40 Road_pm, is judged as Road_pm.
            Dim standardLevelName As String = GetLevelnameFromNumber(ele.Level.Number, ele.Level.Name, levelList)
            If standardLevelName.ToLower.EndsWith("_pm") = True Or standardLevelName.ToLower.EndsWith("_px") = True Or standardLevelName.ToLower.EndsWith("_em") = True Or standardLevelName.ToLower.EndsWith("_ex") = True Or standardLevelName.ToLower.StartsWith("clipdrawingbound_dp") Then
                passthruStatus = True
                levelName = standardLevelName
            End If
        End If
        If rule.ToLower <> "open" Then
            If levelName.ToLower.EndsWith("_pm") = False And levelName.ToLower.EndsWith("_px") = False And levelName.ToLower.EndsWith("_em") = False And levelName.ToLower.EndsWith("_ex") = False And levelName.ToLower.StartsWith("clipdrawingbound_dp") = False Then
                ' invalidlayer is set here even in summary runs, unlike the 2D path. CheckElements
                ' still stores the row only when detailReport is True.
                entityHasError = True
                entError.invalidlayer = levelName
                Try
                    ' The property handler is asked for FeatureName and FeatureDefinition by
                    ' access string. If either is missing, or anything throws, the placeholder
                    ' text is used.
                    Dim pi As MicroStationDGN.PropertyHandler = m_App.CreatePropertyHandler(ele)
                    If pi.SelectByAccessString("FeatureName") Then
                        entError.featureName = pi.GetValue().ToString
                    Else
                        entError.featureName = "No feature name"
                    End If
                    If pi.SelectByAccessString("FeatureDefinition") Then
                        entError.featureDefinition = pi.GetValue().ToString.Replace(">~Lin", "")
                    Else
                        entError.featureDefinition = "No feature definition"
                    End If
                Catch exH As Exception
                    entError.featureName = "No feature name"
                    entError.featureDefinition = "No feature definition"
                End Try
                Exit Sub
            End If

            If rule.ToLower <> "open" And (inValidModelLayers.Contains(levelName.ToLower) OrElse (Not validModelLayers.Contains(levelName.ToLower) AndAlso Not validLevelNames.Contains(levelName) AndAlso Not validLevelNumbers.Contains(CStr(ele.Level.Number)))) Then

                If Not inValidModelLayers.Contains(levelName.ToLower) Then
                    inValidModelLayers.Add(levelName.ToLower)
                End If
                If exceptionOverrides(exceptionList, ele, elementException, isCellSubElement) = False Then
                    If detailReport = True Then entError.invalidlayer = levelName
                    entityHasError = True
                Else
                    entityHasOverride = True
                End If
            Else
                validModelLayers.Add(levelName.ToLower)
                Dim byLevelColor As Boolean = False
                Dim byLevelWeight As Boolean = False
                Dim byLevelStyle As Boolean = False
                GetCriticalLevelSettings(levelName, ele.Level.Number, criticalLayers, criticalLayerNumbers, levelList, byLevelColor, byLevelWeight, byLevelStyle)
                QCElement(ele, byLevelColor, byLevelWeight, byLevelStyle, entityHasError, entError, detailReport, isCellSubElement)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the standard name of the first entry whose number equals levelNumber, or levelName
    ''' unchanged when none does. Numbers are compared as Double, so a stored 012 matches 12. An
    ''' entry whose number CDbl can't read throws out of this function.
    ''' </summary>
    Private Shared Function GetLevelnameFromNumber(ByVal levelNumber As Integer, ByVal levelName As String, ByVal levelList As List(Of FDOT.CADD.Standards.Domain.MsLevelData)) As String
        For Each ld As FDOT.CADD.Standards.Domain.MsLevelData In levelList
            If CDbl(ld.LevelNumber) = CDbl(levelNumber) Then
                Return ld.LevelName
            End If
        Next
        Return levelName
    End Function

    ''' <summary>
    ''' A level is critical when its number is already cached or when isLayerCritical finds it. The
    ''' three by-level flags are read from the standards entry found by number, or else by name, as
    ''' isLayerCritical matches either. Non-critical levels leave all flags False, and QCElement
    ''' then checks nothing.
    ''' </summary>
    Private Shared Sub GetCriticalLevelSettings(ByVal levelName As String, ByVal levelNumber As Integer, ByVal criticalLayers As Dictionary(Of String, Integer), ByVal criticalLayerNumbers As List(Of Integer), ByVal levelList As List(Of FDOT.CADD.Standards.Domain.MsLevelData), ByRef byLevelColor As Boolean, ByRef byLevelWeight As Boolean, ByRef byLevelStyle As Boolean)
        If criticalLayerNumbers.Contains(levelNumber) _
        OrElse isLayerCritical(levelName, levelNumber, levelList) Then

            ' criticalLayerNumbers is created per file in ScanFile. This cache lets later elements
            ' on the same number skip isLayerCritical for the rest of that file.
            If Not criticalLayerNumbers.Contains(levelNumber) Then
                criticalLayerNumbers.Add(levelNumber)
            End If
            ' isLayerCritical matched this same list by number or name, so one of the two lookups
            ' finds an entry.
            Dim ld As FDOT.CADD.Standards.Domain.MsLevelData = getLevelDataByLevelNumber(levelNumber, levelList)
            If ld Is Nothing Then ld = getLevelData(levelName, levelList)
            byLevelColor = ld.IsByLevelColor
            byLevelWeight = ld.IsByLevelWeight
            byLevelStyle = ld.IsByLevelLineStyle

        End If
    End Sub
    ''' <summary>
    ''' Flags symbology that breaks the level's by-level flags: a color or weight other than -1, or
    ''' a line style whose name is not bylevel in any case. Each breach sets entityHasError and, in
    ''' detailed runs, stores the offending value in entError. For a level with IsByLevelColor set,
    ''' an element with color 3 gets invalidColor 3 and fails, while color -1 passes. For cell
    ''' headers it only descends into sub-elements that are themselves cells. Exceptions show a
    ''' message and keep the flags set so far.
    ''' </summary>
    Private Shared Sub QCElement(ByVal curElem As MicroStationDGN.Element, ByVal byLevelColor As Boolean, ByVal byLevelWeight As Boolean, ByVal byLevelStyle As Boolean, ByRef entityHasError As Boolean, ByRef entError As clsEntityError, ByVal detailReport As Boolean, ByVal isCellSubElement As Boolean)
        If curElem.Type <> MicroStationDGN.MsdElementType.msdElementTypeCellHeader Then
            Try
                If byLevelColor = True Then
                    If curElem.Color <> -1 Then
                        If detailReport = True Then entError.invalidColor = curElem.Color.ToString
                        entityHasError = True

                    End If
                End If


                ' Mesh headers are exempt from the line style test only; their color and weight
                ' are still tested.
                If byLevelStyle = True Then
                    If curElem.Type <> MicroStationDGN.MsdElementType.msdElementTypeMeshHeader Then
                        If curElem.LineStyle.Name.ToLower <> "bylevel" Then
                            If detailReport = True Then entError.invalidLineType = curElem.LineStyle.Name.ToString

                            entityHasError = True
                        End If
                    End If
                End If

                If byLevelWeight = True Then
                    If curElem.LineWeight <> -1 Then

                        If detailReport = True Then entError.invalidWeight = curElem.LineWeight.ToString
                        entityHasError = True


                    End If
                End If
                If entityHasError = True Then
                    If isCellSubElement = True Then
                        entError.isCellSubElement = True
                    End If
                End If
            Catch ex As Exception
                MsgBox("Exception in QCElement code: " & ex.Message)
            End Try


        Else
            Dim cell As MicroStationDGN.CellElement = TryCast(curElem, MicroStationDGN.CellElement)
            Dim elements As MicroStationDGN.ElementEnumerator = cell.GetSubElements
            Do While elements.MoveNext

                If elements.Current.IsCellElement Then
                    QCElement(elements.Current, byLevelColor, byLevelWeight, byLevelStyle, entityHasError, entError, detailReport, isCellSubElement)
                End If
            Loop
        End If
    End Sub

    Private Shared Sub RecurseCellElements(ByVal cell As MicroStationDGN.CellElement, ByVal rule As String)
        Dim elements As MicroStationDGN.ElementEnumerator = cell.GetSubElements
        Do While elements.MoveNext
            If elements.Current.IsCellElement Then
                RecurseCellElements(elements.Current, rule)
            Else
                If rule.ToLower <> "open" Then

                End If
            End If
        Loop
    End Sub


    ''' <summary>
    ''' Case-insensitive name lookup that returns the first matching entry, or Nothing when none
    ''' matches.
    ''' </summary>
    Private Shared Function getLevelData(ByVal levelName As String, ByRef levelList As List(Of FDOT.CADD.Standards.Domain.MsLevelData)) As FDOT.CADD.Standards.Domain.MsLevelData
        For Each ld As FDOT.CADD.Standards.Domain.MsLevelData In levelList
            If ld.LevelName.ToLower = levelName.ToLower Then
                Return ld
            End If
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Number lookup that returns the first entry whose stored number equals levelNumber as a
    ''' Double, or Nothing. ToLower leaves a numeric string unchanged before CDbl.
    ''' </summary>
    Private Shared Function getLevelDataByLevelNumber(ByVal levelNumber As Integer, ByRef levelList As List(Of FDOT.CADD.Standards.Domain.MsLevelData)) As FDOT.CADD.Standards.Domain.MsLevelData
        For Each ld As FDOT.CADD.Standards.Domain.MsLevelData In levelList
            If CDbl(ld.LevelNumber.ToLower) = CDbl(levelNumber) Then
                Return ld
            End If
        Next
        Return Nothing

    End Function


    ''' <summary>
    ''' Only the first entry that matches by number or by name decides. It is critical when any of
    ''' its three by-level flags is set, and a match without flags returns False at once. For
    ''' example, if an entry numbered 5 without flags comes before a flagged entry named B, a level
    ''' named B with number 5 is not critical.
    ''' </summary>
    Private Shared Function isLayerCritical(ByVal levelName As String, ByVal levelNumber As Integer, ByRef levelList As List(Of FDOT.CADD.Standards.Domain.MsLevelData)) As Boolean
        For Each ld As FDOT.CADD.Standards.Domain.MsLevelData In levelList
            If CDbl(ld.LevelNumber) = levelNumber OrElse ld.LevelName.ToLower = levelName.ToLower Then
                If ld.IsByLevelColor = True OrElse ld.IsByLevelLineStyle = True OrElse ld.IsByLevelWeight = True Then
                    Return True
                End If
                Return False
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' Legacy-level scan of one file. Elements on levels the standards library marks inactive count
    ''' as errors, and the summary uses the same compliance formula as ScanFile. The rule comes from
    ''' GetRuleName on the file mask; an empty or missing rule returns an invalid-filename result
    ''' after closing any file opened here. Opening a non-active file for program is not inside a
    ''' Try, so a failure there leaves the function as an exception. Exceptions in the model loop
    ''' are only written to the debug output.
    ''' </summary>
    Public Shared Function ScanTranslationFile(ByVal filename As String, _
                                    ByRef fileEntityErrors As Dictionary(Of String, clsEntityErrorList), _
                                    ByVal detailReport As Boolean, _
                                    ByVal interactive As Boolean, _
                                    ByVal showStatus As Boolean, _
                                    ByRef strlist As List(Of String) _
                                    ) As clsFileError


        Dim designFile As MicroStationDGN.DesignFile


        Dim entitycount As Integer = 0
        Dim errorCount As Integer = 0
        Dim invalidLayerEncountered As Boolean = False

        Dim lastmodDate As String = ""
        Dim lastSavedBy As String = ""

        Try
            Dim fileStatus As New FileInfo(filename)
            If fileStatus.Exists Then
                lastmodDate = fileStatus.LastWriteTime.ToShortDateString & " " & fileStatus.LastWriteTime.ToLongTimeString()

            End If
        Catch ex As Exception

        End Try

        Dim entityErrorList As New clsEntityErrorList
        entitycount = 0
        errorCount = 0
        Dim fileMask As String = StripFilename(filename)
        Dim invalidRule As Boolean = False

        Dim nameOfFile = New FileInfo(filename).Name

        fileMask = FDOT.CADD.Standards.Files.GetFileMask(nameOfFile)
        Dim rule As String = FDOT.CADD.Standards.Files.GetRuleName(fileMask)

        'Activate the file; one opened for program is closed again once its result is made
        Dim openedForProgram As Boolean = False
        ' As in ScanFile, interactive runs always scan the active design file, whatever filename
        ' says.
        If filename.ToLower <> m_App.ActiveDesignFile.FullName.ToLower And interactive = False Then
            designFile = m_App.OpenDesignFileForProgram(filename, True)
            openedForProgram = True
        Else 'so use the current open file for QC
            designFile = m_App.ActiveDesignFile
        End If
        Try
            lastSavedBy = designFile.LastSavedBy
        Catch
            lastSavedBy = "(unknown)"
        End Try


        ' In VB, comparing with String.Empty also treats Nothing as empty, so a missing rule takes
        ' the Else branch.
        If rule <> String.Empty Then
            Dim exceptionList As New List(Of ruleExceptions)
            Dim fileExceptions As New Dictionary(Of String, exceptionEntry)
            Try
                errorCount = 0
                entitycount = 0
                For Each modref As MicroStationDGN.ModelReference In designFile.Models
                    If Not scanningCanceled Then
                        If modref.IsAttachment = False Then
                            scanTranslationModel(modref, fileMask, detailReport, errorCount, entitycount, entityErrorList, rule, interactive, showStatus, strlist)
                        End If

                    End If
                Next
            Catch exB As Exception
                Debug.Print("Error in uStnQCInspector.ScanTranslationFile routine")
            End Try
            If openedForProgram Then designFile.Close()

            Dim fileStats As New clsFileError
            If FDOT.CADD.Standards.Files.IsCriticalFile(fileMask) Then
                fileStats.isCriticalFile = True
            Else
                fileStats.isCriticalFile = False
            End If

            fileStats.numEntities = entitycount
            fileStats.numErrors = errorCount
            fileStats.lastSavedBy = lastSavedBy
            fileStats.lastModifiedDate = lastmodDate
            fileStats.ruleFilename = rule
            fileStats.fileExceptions = fileExceptions

            ' Same formula and worked numbers as in ScanFile: 3 elements on legacy levels out of
            ' 200 give 98, and any non-zero count is held below 100.
            If errorCount > 0 And errorCount <> entitycount Then
                Dim percentage As Double = (1 - (Int(errorCount / entitycount * 10000) / 10000)) * 100
                Dim wholePercent As Integer = CInt(Int(percentage))
                If wholePercent = 100 Then
                    wholePercent = 99
                End If
                fileStats.percent = wholePercent
                fileStats.inValidLayersPresent = invalidLayerEncountered
            ElseIf errorCount > 0 And errorCount = entitycount Then
                fileStats.percent = 0
            Else
                fileStats.percent = 100
            End If

            ' As in ScanFile, the path is added whenever a legacy element was found, with rows
            ' only in detailed runs.
            If errorCount > 0 Then
                fileEntityErrors.Add(filename, entityErrorList)
            End If

            Return fileStats
        Else
            If openedForProgram Then designFile.Close()
            If invalidRule = False Then
                Dim fileStats As New clsFileError
                fileStats.inValidFilename = True
                fileStats.percent = 0
                fileStats.numEntities = -1
                fileStats.numErrors = -1
                fileStats.ruleFilename = "None"
                fileStats.lastModifiedDate = lastmodDate
                fileStats.lastSavedBy = lastSavedBy
                Return fileStats
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Walks one model with the same type filter as BuildElementEnumerator and tests each element's
    ''' level against the standards library. Cell headers and shared cells get no level, so they are
    ''' counted without a check, and their sub-elements are not visited. A level read that throws is
    ''' replaced by the Default level of the active design file and rewritten; if that fails too, a
    ''' message is shown and the element is counted unchecked. The loading form and cancel handling
    ''' match scanModel.
    ''' </summary>
    Private Shared Sub scanTranslationModel(ByVal modref As MicroStationDGN.ModelReference, ByVal basefilename As String, ByVal detailReport As Boolean, ByRef errorcount As Integer, ByRef entitycount As Integer, ByRef entErrorList As clsEntityErrorList, ByRef rule As String, ByRef interactive As Boolean, ByVal showStatus As Boolean, ByRef strlist As List(Of String))
        Dim o_strategy As MicroStationDGN.ElementScanCriteria = New MicroStationDGN.ElementScanCriteriaClass
        Try
            'Build a criteria to scan model for graphical elements
            'This criteria excludes many non-graphical element types
            o_strategy.ExcludeAllTypes()
            o_strategy.IncludeOnlyVisible()
            o_strategy.IncludeType(2)
            o_strategy.IncludeType(3)
            o_strategy.IncludeType(4)
            o_strategy.IncludeType(6)
            o_strategy.IncludeType(7)
            o_strategy.IncludeType(9)
            o_strategy.IncludeType(11)
            o_strategy.IncludeType(12)
            o_strategy.IncludeType(13)
            o_strategy.IncludeType(14)
            o_strategy.IncludeType(15)
            o_strategy.IncludeType(16)
            o_strategy.IncludeType(17)
            o_strategy.IncludeType(18)
            o_strategy.IncludeType(19)
            o_strategy.IncludeType(22)
            o_strategy.IncludeType(23)
            o_strategy.IncludeType(24)
            o_strategy.IncludeType(25)
            o_strategy.IncludeType(27)
            o_strategy.IncludeType(33)
            o_strategy.IncludeType(37)
            o_strategy.IncludeType(34)
            o_strategy.IncludeType(35)
            o_strategy.IncludeType(36)
            o_strategy.IncludeType(66)
            o_strategy.IncludeType(87)
            o_strategy.IncludeType(95)
            o_strategy.IncludeType(105)

            Dim myElements As Bentley.Interop.MicroStationDGN.ElementEnumerator = modref.Scan(o_strategy)

            Dim loadingForm As New frmLayerLoading

            loadingForm.Label1.Text = "Scanning Model: " & modref.Name
            loadingForm.Refresh()
            If interactive = True Then
                loadingForm.Show()
                Application.DoEvents()
            ElseIf showStatus Then
                loadingForm.Show()
                Application.DoEvents()
            End If

            While myElements.MoveNext() And loadingForm.mycancel = False
                Dim lvl As MicroStationDGN.Level
                Try
                    If myElements.Current.Type <> Bentley.Interop.MicroStationDGN.MsdElementType.msdElementTypeCellHeader _
                        And myElements.Current.Type <> Bentley.Interop.MicroStationDGN.MsdElementType.msdElementTypeSharedCellDefinition _
                        And myElements.Current.Type <> Bentley.Interop.MicroStationDGN.MsdElementType.msdElementTypeSharedCell _
                        Then
                        ' The level is looked up by number in this model's own level table rather
                        ' than taken directly from the element.
                        lvl = modref.Levels.FindByNumber(myElements.Current.Level.Number)
                    Else
                        lvl = Nothing
                    End If
                Catch ex As Exception
                    Try
                        lvl = m_App.ActiveDesignFile.Levels.Find("Default", Nothing)
                        myElements.Current.Level = lvl
                        myElements.Current.Rewrite()
                    Catch ex2 As Exception
                        lvl = Nothing
                        MsgBox("Corrupt element level definition found")
                    End Try
                End Try
                Dim EachElement As MicroStationDGN.Element = myElements.Current
                ' Each element counts once whether or not its level could be read, so unchecked
                ' elements still add to the total used for the percentage.
                entitycount += 1
                Try
                    If lvl IsNot Nothing Then
                        Dim entityHasError As Boolean = False
                        Dim entError As New clsEntityError
                        ' An element is in error only when the standards entry for its level name
                        ' is marked Inactive; its symbology is not examined.
                        Dim standardLevel As FDOT.CADD.Standards.Domain.MsLevelData = FDOT.CADD.Standards.Levels.GetLevel(lvl.Name)
                        If standardLevel.Inactive = True Then
                            entityHasError = True
                        End If
                        If entityHasError = True Then

                            If detailReport = True Then entError.objType = EachElement.Type.ToString
                            If detailReport = True Then entError.invalidlayer = lvl.Name
                            If detailReport = True Then entError.model = modref.Name
                            ' Rows are kept only in detailed runs and keyed by element ID, as in
                            ' CheckElements.
                            If detailReport = True Then entErrorList.entErrors.Add(EachElement.ID, entError)
                            errorcount += 1
                        End If

                    End If

                Catch ex As Exception
                    MsgBox("Exception thrown in KeyinCommands.scanTranslationModel")
                End Try


            End While
            If loadingForm.mycancel = True Then
                scanningCanceled = True
            End If
            If interactive = True Then
                loadingForm.Close()
                loadingForm.Dispose()
            ElseIf showStatus Then
                loadingForm.Close()
                loadingForm.Dispose()
            End If


        Catch ex As NullReferenceException
            Debug.Print("Exception thrown in KeyinCommands.scanTranslationModel" & vbCrLf & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Tallies one more occurrence under the exception's name; the first occurrence sets the
    ''' description. The entry is written back into the dictionary after the increment, so the count
    ''' sticks even if exceptionEntry is a value type.
    ''' </summary>
    Private Shared Sub recordException(ByRef fileExceptions As Dictionary(Of String, exceptionEntry), ByVal elementException As ruleExceptions)
        If fileExceptions.ContainsKey(elementException.name) = True Then
            Dim temp As exceptionEntry
            temp = New exceptionEntry
            fileExceptions.TryGetValue(elementException.name, temp)
            temp.numentries += 1
            fileExceptions(elementException.name) = temp
        Else
            Dim newEntry As New exceptionEntry
            newEntry.description = elementException.description
            newEntry.numentries = 1
            fileExceptions.Add(elementException.name, newEntry)
        End If
    End Sub
    ''' <summary>
    ''' Looks for an exception row that matches the element: level name ignoring case, and color,
    ''' weight and line style name as exact strings. On a match the row is returned through
    ''' exceptionEntry for recordException. Rows without a level are skipped, and any exception
    ''' while reading the element gives False. For example, a row with level Text, color 3 and
    ''' weight 2 matches an element on level TEXT with Color 3 and LineWeight 2 whose line style
    ''' name equals the row's linestyle field.
    ''' </summary>
    Private Shared Function exceptionOverrides(ByVal exceptionList As List(Of ruleExceptions), ByVal ele As MicroStationDGN.Element, ByRef exceptionEntry As ruleExceptions, ByVal isCellSubElement As Boolean) As Boolean
        Dim counter As Integer = 0

        Try
            If isCellSubElement = False Then
                For Each exc As ruleExceptions In exceptionList
                    counter += 1
                    ' counter is checked after it is incremented. With maxExceptions 10, the
                    ' eleventh row ends the loop, so rows one to ten are compared.
                    If counter > maxExceptions Then
                        Exit For
                    End If
                    If Not exc.level Is Nothing Then
                        If exc.level.ToLower = ele.Level.Name.ToLower AndAlso exc.color = ele.Color.ToString AndAlso exc.weight = ele.LineWeight.ToString AndAlso exc.linestyle = ele.LineStyle.Name.ToString Then
                            exceptionEntry = exc
                            Return True
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        End Try


        Return False

    End Function

    ''' <summary>
    ''' Turns a path into a wildcard mask for its name. The folder and extension are dropped, a
    ''' leading B followed by digits becomes B#, and trailing digits become *. Names starting with
    ''' cs, mm or rw and a digit keep only a short prefix: two letters when seven digits follow,
    ''' three characters otherwise. B12ABC05.dgn gives B#ABC*, CS1234567A.dgn gives CS*,
    ''' CS12ROAD.dgn gives CS1*, and the numeric 12345.dgn skips the middle step and gives *. Any
    ''' exception returns an empty string.
    ''' </summary>
    Private Shared Function StripFilename(ByVal filename As String) As String
        Try

            Dim fi As New FileInfo(filename)
            filename = fi.FullName.Replace(fi.Extension, "")
            Dim splitFilename As String()
            splitFilename = filename.Split("\"c)
            filename = splitFilename(splitFilename.Count - 1)
            ' Replaces a leading block number (B1, B01, ...) with B#
            Dim filenameReplace As String = Regex.Replace(filename, "^b\d+", "B#", RegexOptions.IgnoreCase)
            If IsNumeric(filenameReplace) = False Then
                If filenameReplace.ToLower Like "cs#*" Or filenameReplace.ToLower Like "mm#*" Or filenameReplace.ToLower Like "rw#*" Then

                    If filenameReplace.ToLower Like "cs#######*" Or filenameReplace.ToLower Like "mm#######*" Or filenameReplace.ToLower Like "rw#######*" Then
                        filenameReplace = filenameReplace.Substring(0, 2) & "*"
                    Else
                        filenameReplace = filenameReplace.Substring(0, 3) & "*"
                    End If
                Else
                    filenameReplace = Regex.Replace(filenameReplace, "\d+\z", "*")
                End If
            End If


            filenameReplace = Regex.Replace(filenameReplace, "\d+\z", "*")
            Return filenameReplace
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reads &lt;folder of filepath&gt;\eng_data\&lt;rule&gt;_exception.csv into exceptionList.
    ''' Each line is split on commas and needs at least six non-empty fields: name, description,
    ''' level, color, weight and line style. Extra fields are ignored, and a description can't
    ''' contain a comma. A short line or one with a blank field posts a status message and is
    ''' skipped. An open or read failure, such as a locked file, shows a message and keeps the rows
    ''' read so far.
    ''' </summary>
    Public Shared Sub loadExceptions(ByVal rule As String, ByVal filepath As String, ByRef exceptionList As List(Of ruleExceptions))
        Dim fi As New FileInfo(filepath)
        Dim ruleFolder As String = fi.DirectoryName
        Dim ruleDi As New DirectoryInfo(ruleFolder & "\eng_data")
        If ruleDi.Exists Then

            Dim ruleFilename As String = ruleDi.FullName & "\" & rule & "_exception.csv"
            Try
                fi = New FileInfo(ruleFilename)

                If Not fi Is Nothing Then
                    If fi.Exists = True Then
                        Dim StrArray() As String
                        Dim rulestring As String
                        Dim tempException As New ruleExceptions
                        Dim reader As New System.IO.StreamReader(fi.FullName)
                        ' The body runs before Peek is tested, so an empty file still makes one
                        ' ReadLine, which returns Nothing and is skipped. Blank lines also compare
                        ' equal to vbNullString and are skipped silently.
                        Do
                            rulestring = reader.ReadLine()
                            If rulestring <> vbNullString Then
                                StrArray = rulestring.Split(","c)

                                If StrArray.Length >= 6 AndAlso StrArray(0) <> "" AndAlso StrArray(1) <> "" AndAlso StrArray(2) <> "" AndAlso StrArray(3) <> "" AndAlso StrArray(4) <> "" AndAlso StrArray(5) <> "" Then
                                    tempException = New ruleExceptions
                                    Try
                                        tempException.name = StrArray(0)
                                        tempException.description = StrArray(1)
                                        tempException.level = StrArray(2)
                                        tempException.color = StrArray(3)
                                        tempException.weight = StrArray(4)
                                        tempException.linestyle = StrArray(5)
                                        ' Count is checked before Add, so with maxExceptions 10 an
                                        ' eleventh row still goes in. The next well-formed row
                                        ' posts the status message and stops the read, and the
                                        ' reader is then closed after the loop.
                                        If exceptionList.Count <= maxExceptions Then
                                            exceptionList.Add(tempException)

                                        Else
                                            m_App.MessageCenter.StatusMessage = "Exception file contains more than maximum allowed exceptions (" & maxExceptions & "): Only first (" & maxExceptions & ") will be processed"
                                            Exit Do
                                        End If

                                    Catch exS As Exception

                                    End Try
                                Else
                                    m_App.MessageCenter.StatusMessage = "Bad Formatted Exception string encountered: " & rulestring

                                End If
                            End If
                        Loop While reader.Peek() <> -1
                        reader.Close()
                    End If
                End If

            Catch ex As Exception
                MsgBox("Error trying to open Exception file, most likely cause is Exception file is open in a different application.  " & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, Nothing)
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Writes the run's results to filename as a text report through QCReport.QCReportFile. In
    ''' detailed runs it first writes an HTML report beside it. Each report is opened with the
    ''' shell's default program, and an empty filename writes nothing.
    ''' </summary>
    Public Shared Sub BuildReport(ByVal filename As String, ByVal QCResults As Dictionary(Of String, clsFileError), ByVal entityErrors As Dictionary(Of String, clsEntityErrorList), ByVal detailedReport As Boolean)
        ' Get userName for report header
        Dim currentUser As String = WindowsIdentity.GetCurrent().Name
        Dim version As String

        Dim newReport As QCReport.QCReportFile

        Dim strHTMLFilename As String
        ' QCBatch supplies a name from goodReportFilename, and QCProject supplies a fixed path in
        ' _meta_info.
        If filename <> "" Then

            ' build detailed report

            If detailedReport = True Then
                ' The HTML name is appended to the whole report name, so Report.txt gives
                ' Report.txt.html.
                strHTMLFilename = filename & ".html"
                Dim htmlFile As System.IO.StreamWriter
                htmlFile = New System.IO.StreamWriter(strHTMLFilename)

                htmlFile.WriteLine("<html>")
                htmlFile.WriteLine("<head><title>QC Inspector Report</title></head>")
                htmlFile.WriteLine("<body>")
                htmlFile.WriteLine("Example Agency QCInspector Report     (v 2019.1.0.0)   " & "QC Year: " & QCYear)
                htmlFile.WriteLine("<br><br>")
                htmlFile.WriteLine("Report Date: " & DateTime.Now.ToShortDateString & " " & DateTime.Now.ToShortTimeString & "<br>")
                htmlFile.WriteLine("Report Run By: " & currentUser)
                htmlFile.WriteLine("<br>")

                For Each item In QCResults
                    ' build summary
                    htmlFile.WriteLine("<table border=""1"" width=""100%"">")
                    htmlFile.WriteLine("<tr>")
                    htmlFile.WriteLine("<td bgcolor=""#C0C0C0"" width=""40%"">Filename:</td>")
                    htmlFile.WriteLine("<td bgcolor=""#C0C0C0"" width=""25%"">Compliance:</td>")
                    htmlFile.WriteLine("<td bgcolor=""#C0C0C0"" width=""8%"">Rule:</td>")
                    htmlFile.WriteLine("<td bgcolor=""#C0C0C0"" width=""12%"">Last Modified By:</td>")
                    htmlFile.WriteLine("<td bgcolor=""#C0C0C0"" width=""15%"">Last Modified Date:</td>")
                    htmlFile.WriteLine("</tr>")
                    htmlFile.WriteLine("<tr>")
                    htmlFile.WriteLine("<td>" & item.Key & "</td>")
                    ' The HTML compliance cell is chosen in this order: 100%, then an unopenable
                    ' file (by the word corrupt in lastSavedBy), then an invalid filename, then a
                    ' rule name containing invalid. Otherwise the percentage is shown, green from
                    ' 95 for critical files and from 80 for others. A wrong-folder result reaches
                    ' that last step and shows 0% with counts of -1.
                    If item.Value.percent = 100 Then
                        Dim criticalStatus As String
                        If item.Value.isCriticalFile Then
                            criticalStatus = "Critical File"
                        Else
                            criticalStatus = "Non-Critical File"
                        End If
                        If item.Value.numEntities = 0 Then
                            htmlFile.WriteLine("<td><font color=""#008000"">100% </font>" & criticalStatus & " ( ** No Graphical Elements Found ** " & item.Value.numErrors.ToString & " errors out of " & item.Value.numEntities.ToString & " entities checked)")
                        Else
                            htmlFile.WriteLine("<td><font color=""#008000"">100% </font>" & criticalStatus & " (" & item.Value.numErrors.ToString & " errors out of " & item.Value.numEntities.ToString & " elements checked)")
                        End If
                    ElseIf item.Value.lastSavedBy.ToLower.Contains("corrupt") = True Then
                        htmlFile.WriteLine("<td><font color=""#FF0000"">0% </font> (Unable to open file)")
                    ElseIf item.Value.inValidFilename = True Then
                        htmlFile.WriteLine("<td><font color=""#FF0000"">0% </font> (Invalid Filename)")
                    ElseIf item.Value.ruleFilename.ToLower.Contains("invalid") = True Then
                        htmlFile.WriteLine("<td><font color=""#FF0000"">0% </font> (Invalid Rule)")
                    Else
                        If item.Value.isCriticalFile = True Then
                            If item.Value.percent >= 95 Then
                                htmlFile.WriteLine("<td><font color=""#008000"">" & item.Value.percent.ToString & "% </font> Critical File (" & item.Value.numErrors.ToString & " errors(s) out of " & item.Value.numEntities.ToString & " elements checked)")
                            Else
                                htmlFile.WriteLine("<td><font color=""#FF0000"">" & item.Value.percent.ToString & "% </font> Critical File (" & item.Value.numErrors.ToString & " errors(s) out of " & item.Value.numEntities.ToString & " elements checked)")
                            End If
                        Else
                            If item.Value.percent >= 80 Then
                                htmlFile.WriteLine("<td><font color=""#008000"">" & item.Value.percent.ToString & "% </font> Non-Critical File (" & item.Value.numErrors.ToString & " errors(s) out of " & item.Value.numEntities.ToString & " elements checked)")
                            Else
                                htmlFile.WriteLine("<td><font color=""#FF0000"">" & item.Value.percent.ToString & "% </font> Non-Critical File (" & item.Value.numErrors.ToString & " errors(s) out of " & item.Value.numEntities.ToString & " elements checked)")
                            End If

                        End If
                    End If
                    ' A rule name containing invalid is lowercased, stripped of its invalid rule:
                    ' prefix and encountered suffix, and tagged (Invalid Rule). For example,
                    ' Invalid Rule: RDWY encountered becomes rdwy (Invalid Rule).
                    If Not item.Value.ruleFilename.ToLower.Contains("invalid") Then
                        htmlFile.WriteLine("<td>" & item.Value.ruleFilename & "</td>")
                    Else
                        Dim invalidRuleName As String = item.Value.ruleFilename.ToLower.Replace("invalid rule: ", "").Replace(" encountered", "") & " (Invalid Rule)"
                        htmlFile.WriteLine("<td>" & invalidRuleName & "</td>")
                    End If
                    htmlFile.WriteLine("<td>" & item.Value.lastSavedBy & "</td>")
                    htmlFile.WriteLine("<td>" & item.Value.lastModifiedDate & "</td>")
                    htmlFile.WriteLine("</tr>")
                    ' Exception tallies from recordException get their own sub-table, one row per
                    ' exception name with its count and first description.
                    If Not item.Value.fileExceptions Is Nothing Then
                        If item.Value.fileExceptions.Count > 0 Then
                            htmlFile.WriteLine("<tr>")
                            htmlFile.WriteLine("<td colspan= ""5"" bgcolor=""#e6e434"">*****Exceptions</td>")
                            htmlFile.WriteLine("</tr>")
                            htmlFile.WriteLine("<tr>")
                            htmlFile.WriteLine("<td colspan= ""1"" bgcolor=""#e6e434"">Exception Name</td>")
                            htmlFile.WriteLine("<td colspan= ""1"" bgcolor=""#e6e434"">Occurences</td>")
                            htmlFile.WriteLine("<td colspan= ""3"" bgcolor=""#e6e434"">Exception Description</td>")
                            htmlFile.WriteLine("</tr>")
                            For Each excRecord In item.Value.fileExceptions
                                htmlFile.WriteLine("<tr>")
                                htmlFile.WriteLine("<td colspan= ""1"">" & excRecord.Key & "</td>")
                                htmlFile.WriteLine("<td colspan= ""1"">" & excRecord.Value.numentries & "</td>")
                                htmlFile.WriteLine("<td colspan= ""3"">" & excRecord.Value.description & "</td>")
                                htmlFile.WriteLine("</tr>")
                            Next
                        End If
                    End If
                    ' ScanFile adds a key only for files with at least one error, so clean files
                    ' get no error table.
                    If entityErrors.ContainsKey(item.Key) Then

                        htmlFile.WriteLine("<tr>")
                        htmlFile.WriteLine("<td colspan=""5"">")

                        htmlFile.WriteLine("<table border=""1""width=""100%"">")
                        htmlFile.WriteLine("<tr>")
                        htmlFile.WriteLine("<td bgcolor=""#FFCCCC"" colspan=""6"">*****Errors</td>")
                        htmlFile.WriteLine("</tr>")
                        htmlFile.WriteLine("<td bgcolor=""#FFCCCC"">Element Type (Level / Model)</td>")
                        htmlFile.WriteLine("<td bgcolor=""#FFCCCC"">Invalid Level</td>")
                        htmlFile.WriteLine("<td bgcolor=""#FFCCCC"">Invalid Color</td>")
                        htmlFile.WriteLine("<td bgcolor=""#FFCCCC"">Invalid Weight</td>")
                        htmlFile.WriteLine("<td bgcolor=""#FFCCCC"">Invalid Linestyle</td>")
                        htmlFile.WriteLine("</tr>")

                        ' This loop walks all of entityErrors and writes rows only for the
                        ' matching key, which is the same list as entityErrors(item.Key).
                        For Each entity In entityErrors

                            If entity.Key = item.Key Then
                                Dim Tempitm As String
                                For index = 0 To entity.Value.entErrors.Count - 1
                                    htmlFile.WriteLine("<tr>")
                                    ' objType already ends with ) after the level name, as
                                    ' CheckElements builds it. Removing every ) and adding one
                                    ' after the model turns msdElementTypeLine (Lvl) into Line
                                    ' (Lvl / Model).
                                    Tempitm = entity.Value.entErrors.Values.ElementAtOrDefault(index).objType.Replace(")", "").Replace("msdElementType", "") & " / " & entity.Value.entErrors.Values.ElementAtOrDefault(index).model & ")"
                                    htmlFile.WriteLine("<td>" & Tempitm & "</td>")
                                    If entity.Value.entErrors.Values.ElementAtOrDefault(index).invalidlayer = "" Then
                                        htmlFile.WriteLine("<td align=""center"">&nbsp; </td>")
                                    Else
                                        htmlFile.WriteLine("<td>" & entity.Value.entErrors.Values.ElementAtOrDefault(index).invalidlayer & "</td>")
                                    End If
                                    If entity.Value.entErrors.Values.ElementAtOrDefault(index).invalidColor = "" Then
                                        htmlFile.WriteLine("<td>&nbsp; </td>")
                                    Else
                                        htmlFile.WriteLine("<td>" & entity.Value.entErrors.Values.ElementAtOrDefault(index).invalidColor & "</td>")
                                    End If
                                    If entity.Value.entErrors.Values.ElementAtOrDefault(index).invalidWeight = "" Then
                                        htmlFile.WriteLine("<td>&nbsp; </td>")
                                    Else
                                        htmlFile.WriteLine("<td>" & entity.Value.entErrors.Values.ElementAtOrDefault(index).invalidWeight & "</td>")
                                    End If
                                    If entity.Value.entErrors.Values.ElementAtOrDefault(index).invalidLineType = "" Then
                                        htmlFile.WriteLine("<td>&nbsp; </td>")
                                    Else

                                        htmlFile.WriteLine("<td>" & entity.Value.entErrors.Values.ElementAtOrDefault(index).invalidLineType & "</td>")
                                    End If
                                    htmlFile.WriteLine("</tr>")
                                Next
                            End If
                        Next
                        htmlFile.WriteLine("</table>")
                        htmlFile.WriteLine("</tr>")

                    End If
                    htmlFile.WriteLine("<br><br>")
                Next

                htmlFile.Close()
                ' The HTML file is opened with the shell's default handler, and a failure to start
                ' it is ignored.
                Dim htmlFileInfo As New FileInfo(strHTMLFilename)
                If htmlFileInfo.Exists Then
                    Try
                        System.Diagnostics.Process.Start(strHTMLFilename)
                    Catch ex As Exception

                    End Try
                End If
            End If

            ' The version text read from beside the installed application goes into the text
            ' report header.
            version = getFDOTVersion()

            ' build txt file report
            newReport = New QCReport.QCReportFile
            newReport._QCReportFilename = filename
            newReport._StatusHeader = "Example Agency QCInspector Status Report " & version
            newReport._ReportDate = "Report Date: " & DateTime.Now.ToShortDateString & " " & DateTime.Now.ToShortTimeString
            newReport._ReportUser = "Report Run By: " & currentUser

            newReport._QCItems = New List(Of QCReport.QCReportItem)

            ' enumerate through QC items and add to report items
            For Each item In QCResults
                Dim qcFileitem As New QCReport.QCReportItem

                qcFileitem._DesignFilename = "Filename: " & item.Key
                ' The text status is chosen in this order: invalid filename (split by the corrupt
                ' wording), corrupt file, wrong discipline folder, no elements found, invalid
                ' rule, then pass or fail against passFailPercentage. A file with zero elements
                ' passes before its rule name is examined.
                If item.Value.inValidFilename = True Then
                    If item.Value.lastSavedBy.ToLower.Contains("corrupt") Then
                        qcFileitem._QCStatus = "QC Status: Failed (file is either corrupt or access denied)"
                        qcFileitem._ComplianceString = "Compliance: 0%"
                        qcFileitem._Rule = "Rule: " & item.Value.ruleFilename
                    Else
                        qcFileitem._QCStatus = "QC Status: Failed (Invalid Filename)"
                        qcFileitem._ComplianceString = "Compliance: 0%"
                        qcFileitem._Rule = "Rule: N/A (Invalid Filename)"
                    End If
                Else
                    If item.Value.lastSavedBy.ToLower.Contains("corrupt") Then
                        qcFileitem._QCStatus = "QC Status: Failed (file is either corrupt or access denied)"
                        qcFileitem._ComplianceString = "Compliance: 0%"
                        qcFileitem._Rule = "Rule: " & item.Value.ruleFilename
                    Else
                        If item.Value.isFileInCorrectFolder = False Then
                            qcFileitem._QCStatus = "QC Status: Failed (file not located in correct discipline folder)"
                            qcFileitem._ComplianceString = "Compliance: 0%"
                            qcFileitem._Rule = "Rule: " & item.Value.ruleFilename
                        Else
                            ' Unscanned results carry -1, so numEntities 0 means the scan ran and
                            ' found no elements. Such a file is reported as a pass at 100%.
                            If item.Value.numEntities = 0 Then
                                qcFileitem._QCStatus = "QC Status: Passed (>=" & passFailPercentage & "): ** No Graphical Elements Found **)"
                                qcFileitem._ComplianceString = "Compliance: 100%"
                                qcFileitem._Rule = "Rule: " & item.Value.ruleFilename
                            Else
                                If item.Value.ruleFilename.ToLower.Contains("invalid") Then
                                    qcFileitem._QCStatus = "QC Status: Failed (Invalid Rule)"
                                    qcFileitem._ComplianceString = "Compliance: 0%"
                                    Dim invalidRuleName As String = item.Value.ruleFilename.ToLower.Replace("invalid rule: ", "").Replace(" encountered", "") & " (Invalid Rule)"
                                    qcFileitem._Rule = "Rule: " & invalidRuleName
                                Else
                                    If item.Value.percent < passFailPercentage Then
                                        qcFileitem._QCStatus = "QC Status: Failed" & " (<" & passFailPercentage.ToString & "%)"
                                        qcFileitem._ComplianceString = "Compliance: " & item.Value.percent.ToString & "% (" & item.Value.numErrors.ToString & " error(s) out of " & item.Value.numEntities & " entities checked)"
                                    Else
                                        qcFileitem._QCStatus = "QC Status: Passed QC" & " (>=" & passFailPercentage.ToString & "%)"
                                        qcFileitem._ComplianceString = "Compliance: " & item.Value.percent.ToString & "%  (" & item.Value.numErrors.ToString & " error(s) out of " & item.Value.numEntities & " entities checked)"
                                    End If
                                    qcFileitem._Rule = "Rule: " & item.Value.ruleFilename
                                End If
                            End If
                        End If
                    End If
                End If
                qcFileitem._LastModifiedUser = "Last Modified By: " & item.Value.lastSavedBy
                qcFileitem._LastModifiedDate = "Last Modified Date: " & item.Value.lastModifiedDate
                If Not item.Value.fileExceptions Is Nothing Then
                    If item.Value.fileExceptions.Count > 0 Then
                        For Each excRecord In item.Value.fileExceptions
                            Dim newException As New QCReport._ExceptionEntry()
                            newException.description = excRecord.Value.description
                            newException.numEntries = excRecord.Value.numentries
                            newException.numEntriesString = newException.numEntries
                            qcFileitem._ExceptionList.Add(excRecord.Key, newException)
                        Next
                    End If
                End If
                ' The SHA1 text from ScanFile is printed unchanged. It is empty when hashing
                ' failed or the file was missing.
                qcFileitem._HashCodeString = "SHA Hashcode: " & item.Value.fileHash

                newReport._QCItems.Add(qcFileitem)

            Next
            'Now write out the report
            Try
                ' WriteQCReportFile runs before GenerateReportHashcode. If either fails, the
                ' message is shown and the text file is still opened when it exists.
                newReport.WriteQCReportFile(filename)
                newReport.GenerateReportHashcode()
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
            Try
                Dim fi_TextFile As FileInfo = New FileInfo(filename)
                If fi_TextFile.Exists Then
                    System.Diagnostics.Process.Start(filename)
                End If
            Catch ex As Exception

            End Try
            Bentley.MicroStation.Application.MessageCenter.ShowInfoMessage("Loading QC Completed", "QC Report Completed, Output file: " & filename & " created", False)

        End If

    End Sub

    Public Shared Function getFDOTVersion() As String
        Dim msg As String = "Example Agency Software Version information not found"
        Dim lowerThisExePath As String = System.Reflection.Assembly.GetExecutingAssembly.Location.ToLower
        Dim versionTextPath As String = lowerThisExePath.Replace("apps\ustnqcinspector\ustnqcinspector.dll", "version.txt")

        If IO.File.Exists(versionTextPath) Then
            Try
                Dim reader As New System.IO.StreamReader(versionTextPath)
                Dim tempstr As String = reader.ReadLine
                tempstr += " " & reader.ReadLine
                reader.Close()
                msg = tempstr
            Catch ex As Exception

            End Try
        End If

        Return "(" & msg & ")"
    End Function


    ''' <summary>
    ''' Resolves the report name typed in the batch dialog against folder. An empty name becomes
    ''' QCInspectorReport.txt, a name with a backslash is taken as a path, and any other name goes
    ''' into folder\eng_data when that folder exists, or folder otherwise. A name without an
    ''' extension gets .txt, so QCRun becomes QCRun.txt. The result then passes through
    ''' checkForOverwrite; an empty return, from an invalid name or a cancelled prompt, makes
    ''' QCBatch show its dialog again.
    ''' </summary>
    Public Shared Function goodReportFilename(ByVal filename As String, ByVal folder As String) As String
        Dim incomingfile As FileInfo
        Dim reportname As String = ""
        If filename = "" Then
            Dim ruleDi As New DirectoryInfo(folder & "\eng_data")
            If ruleDi.Exists Then
                incomingfile = New FileInfo(ruleDi.FullName & "\" & "QCInspectorReport.txt")
            Else
                incomingfile = New FileInfo(folder & "\" & "QCInspectorReport.txt")
            End If
        Else
            Try
                If filename.Contains("\") = True Then
                    incomingfile = New FileInfo(filename)
                Else
                    Dim ruleDi As New DirectoryInfo(folder & "\eng_data")
                    If ruleDi.Exists Then
                        incomingfile = New FileInfo(ruleDi.FullName & "\" & filename)
                    Else
                        incomingfile = New FileInfo(folder & "\" & filename)
                    End If
                End If
            Catch ex As ArgumentException
                MsgBox(filename & ": is invalid" & vbLf & "Enter a valid filename", MsgBoxStyle.Critical)
                Return ""
            End Try

        End If

        If incomingfile.Extension = "" Then
            reportname = incomingfile.FullName & ".txt"
        Else
            reportname = incomingfile.FullName
        End If

        Return checkForOverwrite(reportname)
    End Function

    ''' <summary>
    ''' Returns filename unchanged when no file exists there. Otherwise Yes keeps the name for
    ''' overwriting, No finds the first free numbered name, and Cancel returns an empty string.
    ''' </summary>
    Private Shared Function checkForOverwrite(ByVal filename As String) As String
        Dim inFile As New FileInfo(filename)
        Dim returnFile As FileInfo
        If inFile.Exists Then
            Dim response As MsgBoxResult
            response = MsgBox(filename & " already exists." & vbLf &
                              "Do you want to replace it? (Yes)" & vbLf &
                              "Increment filename (No)",
                              MsgBoxStyle.YesNoCancel)
            If response = vbYes Then
                Return filename
            ElseIf response = vbNo Then
                Dim foundmatch As Boolean = False
                Dim counter As Integer = 1

                While foundmatch = False
                    ' The extension is removed with Replace on the full path, and the counter goes
                    ' right before it. With C:\r\QC.txt and C:\r\QC1.txt present, the first free
                    ' name is C:\r\QC2.txt.
                    Dim testName As String = inFile.FullName.Replace(inFile.Extension, "")
                    returnFile = New IO.FileInfo(testName & counter.ToString & inFile.Extension)
                    If returnFile.Exists Then
                        counter += 1
                    Else
                        filename = returnFile.FullName
                        Return filename
                    End If
                End While
            Else
                Return ""
            End If
        Else
            Return filename
        End If
        Return ""
    End Function
End Class
