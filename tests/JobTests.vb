Imports System.Collections.Generic

''' <summary>One test for each key-in, the load, the close check and the public calls, run through the host stand-in as MicroStation runs the add-in.</summary>
Public Class JobTests
    Inherits HostTest

    <Fact>
    Public Sub Load_FindsTheStandardsAndReadsTheIni()
        Start()
        Assert.True(QC.validRuleFile)
        Assert.Equal("TEST1", QC.EnvironmentVersion)
        Assert.Equal(1, QC.CloseDialogTime)
    End Sub

    <Fact>
    Public Sub CloseCheck_ChecksTheClosingFile()
        Dim folder As String = Start()
        Dim sheet As String = PlanSheet(folder)
        ' QCSTART turns the close check on for this sheet. Opening another file below closes the
        ' sheet, so the box must name the sheet and not the new file. The plan sheet has 2 errors
        ' in 4 elements, which gives 50%.
        App.OpenDesignFile(sheet)
        Keyin("QCINSPECTOR QCSTART")
        ' The box appears while the other file opens, so the capture must already be running
        ' before the switch.
        Using dialogs As New Dialogs
            App.OpenDesignFile(Dgn(folder & "/roadway/B13plan01.dgn", Model("Default")))
            ' QCSTOP turns the check off again, so later tests can switch files without a box.
            Keyin("QCINSPECTOR QCSTOP")
            Assert.Equal("File: " & sheet & vbLf & vbLf & "Compliance: 50%", dialogs.Text)
        End Using
    End Sub

    <Fact>
    Public Sub QCQuick_ShowsTheErrorGrid_OnlyOnce()
        Dim sheet As String = PlanSheet(Start())
        App.OpenDesignFile(sheet)
        ' DoEvents lets the grid form finish showing before it is looked up among the open forms.
        Keyin("QCINSPECTOR QCQUICK")
        System.Windows.Forms.Application.DoEvents()
        Dim grid As frmDataGridView = OpenForms(Of frmDataGridView)().Single()
        Assert.Equal("QC Status: Failed (<90%)", grid.lblCritical.Text)
        Assert.Equal("QC Compliance: 50%   (2 error(s) out of 4 elements checked)", grid.lblStatus.Text)
        ' Each row is its cells joined by "|". The RoadEdge line carries 3 in a column that the
        ' Junk line leaves empty, and the Junk line names its level in the third column.
        Assert.Equal({"Default|Line (RoadEdge)||3|||02|" & sheet & "|", "Default|Line (Junk)|Junk||||03|" & sheet & "|"}, Rows(grid.DataGridView1))
        ' A second QCQUICK while the grid is open does not add another grid.
        Keyin("QCINSPECTOR QCQUICK")
        Assert.Single(OpenForms(Of frmDataGridView)())
        grid.Close()
        System.Windows.Forms.Application.DoEvents()
        ' Once the close has been processed, QCQUICK shows a grid again, still only one.
        Keyin("QCINSPECTOR QCQUICK")
        Assert.Single(OpenForms(Of frmDataGridView)())
    End Sub

    <Fact>
    Public Sub QCCheck_ShowsTheResultInTheClosingBox()
        Dim sheet As String = PlanSheet(Start())
        App.OpenDesignFile(sheet)
        Using dialogs As New Dialogs
            Keyin("QCINSPECTOR QCCHECK")
            ' QCCHECK gives the same 50% as the close check, but in a message box, and it leaves
            ' no closing form open afterwards.
            Assert.Equal("File: " & sheet & vbLf & vbLf & "Compliance: 50%", dialogs.Text)
        End Using
        Assert.Empty(OpenForms(Of frmClosing)())
    End Sub

    <Fact>
    Public Sub QCLegacy_ListsElementsOnInactiveLevels()
        Dim sheet As String = Dgn(Start() & "/roadway/B12plan03.dgn", Model("Default",
            <element type="Line" level="RoadEdge"/>,
            <element type="Shape" level="RoadOld"/>))
        App.OpenDesignFile(sheet)
        ' Only the Shape on RoadOld is listed, 1 of 2 elements, and the status names the rule the
        ' file falls under.
        Keyin("QCINSPECTOR QCLEGACY")
        Dim grid As frmTranslationGridView = OpenForms(Of frmTranslationGridView)().Single()
        Assert.Equal("Critical File Status: Critical", grid.lblCritical.Text)
        Assert.Equal("Legacy Levels: 1 elements out of 2 elements checked" & vbCrLf & "Rule: plan", grid.lblStatus.Text)
        Assert.Equal({"Default|Shape|RoadOld|02|" & sheet}, Rows(grid.DataGridView1))
        ' Another file, checked without the user, is opened for program and released again.
        Dim other As String = PlanSheet(Path.GetDirectoryName(Path.GetDirectoryName(sheet)), "B13plan01.dgn")
        grid.Close()
        System.Windows.Forms.Application.DoEvents()
        Using dialogs As New Dialogs
            ' Called directly with both flags False, QCLegacy answers in a box, because this file
            ' has no element on a legacy level.
            KeyinCommands.QCLegacy(other, False, False)
            Assert.StartsWith("No elements found on legacy levels", dialogs.Text)
        End Using
        ' Opening with FileShare.None succeeds only when no other handle on the file is still
        ' open.
        File.Open(other, FileMode.Open, FileAccess.Read, FileShare.None).Dispose()
    End Sub

    <Fact>
    Public Sub QCBatch_WritesTheReports_ReleasesTheFiles_AndReopensTheFile()
        Dim folder As String = Start()
        Dim sheet As String = PlanSheet(folder)
        Dgn(folder & "/roadway/B14plan02.dgn", Model("Default", <element type="Line" level="RoadCenter"/>))
        App.OpenDesignFile(sheet)
        Using dialogs As New Dialogs(
            Sub(form)
                Dim picker = CType(form, frmFolderPicker)
                For i As Integer = 0 To picker.lbFiles.Items.Count - 1
                    picker.lbFiles.SetSelected(i, True)
                Next
                picker.Controls.OfType(Of Button)().First(Function(b) b.Text = "Add >").PerformClick()
                picker.txtReportName.Text = "batch"
                picker.cbDetailedReport.Checked = True
                picker.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
            End Sub)
            Keyin("QCINSPECTOR QCBATCH")
        End Using
        ' The report is written in the roadway folder beside the scanned files, and the detailed
        ' report adds an .html file of the same name.
        Dim text As String = Report(folder & "/roadway/batch.txt")
        Assert.Contains("Filename: " & sheet & vbLf & "QC Status: Failed (<90%)" & vbLf & "Compliance: 50% (2 error(s) out of 4 entities checked)" & vbLf & "Rule: plan" & vbLf & "Last Modified By: jdoe", text)
        ' B14plan02 holds one RoadCenter line and no error, so it passes at 100%.
        Assert.Contains("QC Status: Passed QC (>=90%)" & vbLf & "Compliance: 100%", text)
        ' A SHA-1 is 20 bytes, and a dash before every fourth byte gives five groups of eight hex
        ' digits.
        Assert.Matches("SHA Hashcode: [0-9A-F]{8}(-[0-9A-F]{8}){4}\n", text)
        Assert.Contains("<td>Line (RoadEdge / Default)</td>", File.ReadAllText(folder & "/roadway/batch.txt.html"))
        ' After the batch, the sheet that was active before it is active again.
        Assert.Equal(sheet, App.ActiveDesignFile.FullName)
        ' No scanned file is left open.
        File.Open(folder & "/roadway/B14plan02.dgn", FileMode.Open, FileAccess.Read, FileShare.None).Dispose()
        ' The batch ends with the close check on, so QCSTOP turns it off before the cancelled run.
        Assert.False(QC.suppressFileCloseCheck)
        Keyin("QCINSPECTOR QCSTOP")
        ' A cancelled batch turns the close check back on too.
        Using dialogs As New Dialogs(Sub(form) form.Controls.OfType(Of Button)().First(Function(b) b.Text = "Cancel").PerformClick())
            Keyin("QCINSPECTOR QCBATCH")
        End Using
        Assert.False(QC.suppressFileCloseCheck)
        ' QCSTOP again leaves the check off for the tests that follow.
        Keyin("QCINSPECTOR QCSTOP")
    End Sub

    <Fact>
    Public Sub QCProject_WritesTheProjectReport()
        Dim project As String = Start() & "/proj"
        Directory.CreateDirectory(project & "/_meta_info")
        Dim sheet As String = PlanSheet(project)
        ' The survey file holds only a TopoLine line and passes, while the plan sheet fails.
        Dim topo As String = Dgn(project & "/survey/topo1.dgn", Model("Default", <element type="Line" level="TopoLine"/>))
        App.OpenDesignFile(sheet)
        Using dialogs As New Dialogs(
            Sub(form)
                CType(form, frmSelectProject).txtFolder.Text = project
                form.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
            End Sub)
            Keyin("QCINSPECTOR QCPROJECT")
        End Using
        ' The project report is written in the project's _meta_info folder and lists the plan
        ' sheet before the survey file.
        Assert.Matches("Filename: " & sheet & "\nQC Status: Failed \(<90%\)[\s\S]*Filename: " & topo & "\nQC Status: Passed QC", Report(project & "/_meta_info/ProjectQCReport.txt"))
        Assert.False(QC.suppressFileCloseCheck)
        Keyin("QCINSPECTOR QCSTOP")
    End Sub

    <Fact>
    Public Sub QCStartAndStop_TurnTheCloseCheckOnAndOff()
        Dim folder As String = Start()
        App.OpenDesignFile(PlanSheet(folder))
        ' Lower case and a double space between the words are still taken as QCSTART.
        Keyin("qcinspector  qcstart")
        Assert.False(QC.suppressFileCloseCheck)
        Keyin("QCINSPECTOR QCSTOP")
        Using dialogs As New Dialogs
            App.OpenDesignFile(PlanSheet(folder, "B13plan01.dgn"))
            ' The sleep leaves time for a box that would appear late; with the check off, none may
            ' appear.
            Threading.Thread.Sleep(200)
            Assert.Empty(dialogs.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub QCVersionAndFileVersion_ShowTheirBoxes()
        Using dialogs As New Dialogs
            Keyin("QCINSPECTOR QCVERSION")
            Keyin("QCINSPECTOR FILEVERSION")
            ' Seen keeps every box in the order shown, one for each key-in.
            Assert.StartsWith("QCInspector Suite version: 1.0.0.0", dialogs.Seen(0))
            Assert.Equal("Dgn version: 8:11", dialogs.Seen(1))
        End Using
    End Sub

    <Fact>
    Public Sub RuleExceptions_AreCountedAndReported()
        Dim folder As String = Start()
        Dim sheet As String = PlanSheet(folder)
        Directory.CreateDirectory(folder & "/roadway/eng_data")
        ' The exception file sits in eng_data of the discipline folder, named after the rule. Its
        ' row excuses level Junk, so the plan sheet drops from 2 errors to 1, and 3 of 4 gives
        ' 75%.
        File.WriteAllText(folder & "/roadway/eng_data/plan_exception.csv", "EX1,Junk allowed here,Junk,3,1,0" & vbLf)
        App.OpenDesignFile(sheet)
        Dim results As New Dictionary(Of String, clsFileError)
        Dim errors As New Dictionary(Of String, clsEntityErrorList)
        ' ProcessFiles and BuildReport run the scan and the report without any key-in or dialog.
        KeyinCommands.ProcessFiles(New List(Of String) From {sheet}, results, errors, False)
        KeyinCommands.BuildReport(folder & "/report.txt", results, errors, False)
        Dim text As String = Report(folder & "/report.txt")
        Assert.Contains("Compliance: 75% (1 error(s) out of 4 entities checked)", text)
        Assert.Contains("EX1    Occurrences: 1    Junk allowed here", text)
    End Sub

    <Fact>
    Public Sub ClassLayerRules_LoadsTheWorkbook()
        ' The file list workbook is written before the rules are built and deleted right after, so
        ' no other test loads it.
        Dim fileList As String = Workbook.Write(Root & "/apps/uStnQCInspector/Filelist.xlsx", True)
        Dim rules As New classLayerRules(Workbook.Write(Start() & "/standards.xlsx"), "2024")
        File.Delete(fileList)
        Assert.Equal("True", rules.Status)
        Dim valid As Boolean
        ' In this workbook both prof01.dgn and B12plan03.dgn fall under PLAN.
        Assert.Equal("PLAN", rules.getRuleForFile("prof01.dgn", False, valid))
        Assert.Equal("PLAN", rules.getRuleForFile("B12plan03.dgn", False, valid))
        Assert.True(valid)
        Assert.True(rules.isFilenameValid("B12plan03.dgn"))
        Assert.False(rules.isFilenameValid("zz9.dgn"))
        Assert.True(rules.isLayerValid("RoadOld", "B12plan03.dgn"))
        Assert.True(rules.isLayerLegacy("RoadOld", "B12plan03.dgn"))
        Assert.False(rules.isLayerValid("RoadAero", "B12plan03.dgn"))
        Assert.True(rules.isCritical("B12plan03.dgn"))
        ' isCritical takes a file name, while Critical takes a pattern.
        Assert.True(rules.Critical("B#PLAN*"))
        Assert.Equal("Y", rules.isCriticalLayer("RoadEdge", "B12plan03.dgn", "PLAN"))
        Assert.Matches("^[0-9A-F]{8}(-[0-9A-F]{8}){4}$", rules.shaHashCodeGenerated)
    End Sub

    <Fact>
    Public Sub PublicCalls_Answer()
        Dim folder As String = Start()
        Directory.CreateDirectory(folder & "/proj/data")
        File.WriteAllText(folder & "/proj/data/qcyear.txt", "2019" & vbLf)
        ' The year is read from qcyear.txt in the data folder that sits beside the file's own
        ' folder, with the trailing line break dropped.
        Assert.Equal("2019", QC.returnQCYear(folder & "\proj\dgn\a.dgn"))
        QC.SaveToDisk("keyins", folder & "/keyins.xml")
        Assert.Contains("uStnQCInspector.KeyinCommands.QCLegacy", File.ReadAllText(folder & "/keyins.xml"))
        ' ToHexString puts a dash before every fourth byte after the first, so 1, 2, 3, 4, 255
        ' gives 01020304-FF.
        Assert.Equal("01020304-FF", QC.GetApp().ToHexString({1, 2, 3, 4, 255}))
        ' StripFilename turns the sheet number into # and the rest after the base name into *,
        ' with or without the extension. StripToBaseFilename keeps only the base, plan.
        Assert.Equal("B#plan*", Utilities.StripFilename(folder & "/B12plan03.dgn"))
        Assert.Equal("B#plan*", Utilities.StripFilename(folder & "/B12plan03"))
        Assert.Equal("plan", Utilities.StripToBaseFilename(folder & "/B12plan03.dgn"))
        File.WriteAllText(folder & "/big.dgn", "12345")
        File.WriteAllText(folder & "/small.dgn", "1")
        ' Files come back smallest first: the one-byte file before the five-byte one.
        Assert.Equal({folder & "/small.dgn", folder & "/big.dgn"}, KeyinCommands.SortFilesBySize(New List(Of String) From {folder & "/big.dgn", folder & "/small.dgn"}))
        File.WriteAllLines(Root & "/version.txt", {"Release 7", "build 3"})
        ' The two lines of version.txt at the install root are joined by a space inside brackets.
        Assert.Equal("(Release 7 build 3)", KeyinCommands.getFDOTVersion())
    End Sub

    <Fact>
    Public Sub CommandSource_ShowsTheCurrentKeyin()
        Using dialogs As New Dialogs
            Keyin("QCINSPECTOR QCVERSION")
            QC.GetApp().commandSource()
            ' The first box is the version box. The next three show the last key-in, the method it
            ' ran, and a third value.
            Assert.Equal({"QCINSPECTOR QCVERSION", "uStnQCInspector.KeyinCommands.QCVersion", "test"}, dialogs.Seen.Skip(1))
        End Using
    End Sub

    <Fact>
    Public Sub DropHandler_EndsTheCloseCheck()
        Dim folder As String = Start()
        App.OpenDesignFile(PlanSheet(folder))
        Keyin("QCINSPECTOR QCSTART")
        ' DropHandler removes the handler behind the close check, so even after QCSTART a file
        ' switch shows no box.
        QC.GetApp().DropHandler()
        Try
            Using dialogs As New Dialogs
                App.OpenDesignFile(PlanSheet(folder, "B13plan01.dgn"))
                Threading.Thread.Sleep(200)
                Assert.Empty(dialogs.Seen)
            End Using
        Finally
            ' The handler is added back and the check turned off even when an assert fails, so the
            ' next test starts with the usual state.
            QC.GetApp().AddHandlerCmd()
            Keyin("QCINSPECTOR QCSTOP")
        End Try
    End Sub
End Class
