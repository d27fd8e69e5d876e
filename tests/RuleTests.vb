Imports System.Collections.Generic

''' <summary>The rules, branches and error paths that the jobs rest on.</summary>
Public Class RuleTests
    Inherits HostTest

    ''' <summary>
    ''' Each good element is on RoadCenter and passes for the plan rule, while each bad one is on
    ''' Junk and counts as an error.
    ''' </summary>
    Private ReadOnly good As XElement = <element type="Line" level="RoadCenter"/>
    Private ReadOnly bad As XElement = <element type="Line" level="Junk"/>

    <Fact>
    Public Sub Compliance_IsNeverFullWithAnError()
        Dim folder As String = Start() & "/roadway/"
        ' Compliance is cut down, not rounded. 2 of 3 is 66.7% and gives 66; 10000 of 10001 is
        ' 99.99% and gives 99, so a single error keeps it below 100.
        Assert.Equal(100, Scan(Dgn(folder & "B1plan1.dgn", Model("Default", good, good))).percent)
        Assert.Equal(66, Scan(Dgn(folder & "B2plan1.dgn", Model("Default", bad, good, good))).percent)
        Assert.Equal(0, Scan(Dgn(folder & "B3plan1.dgn", Model("Default", bad, bad))).percent)
        Assert.Equal(99, Scan(Dgn(folder & "B4plan1.dgn", Model("Default", {bad}.Concat(Enumerable.Repeat(good, 10000)).ToArray()))).percent)
    End Sub

    <Fact>
    Public Sub ByLevelLevels_KeepColourWeightAndStyleByLevel()
        Dim sheet As String = Dgn(Start() & "/roadway/B5plan1.dgn", Model("Default",
            <element type="Line" level="RoadEdge"/>,
            <element type="Line" level="RoadEdge" color="3" weight="2" style="Dashed"/>,
            <element type="MeshHeader" level="RoadEdge" style="Dashed"/>,
            <element type="Line" level="RoadCenter" color="3" weight="2" style="Dashed"/>))
        Dim errors As New Dictionary(Of String, clsEntityErrorList)
        ' Only the RoadEdge line with its own colour, weight and style is an error. The plain
        ' RoadEdge line, the mesh header and the RoadCenter line with overrides all pass.
        Assert.Equal(1, KeyinCommands.ScanFile(sheet, errors, True, False, False, New List(Of String)).numErrors)
        Dim found As clsEntityError = errors(sheet).entErrors.Values.Single()
        ' The error keeps each value that broke the by-level rule.
        Assert.Equal({"3", "2", "Dashed"}, {found.invalidColor, found.invalidWeight, found.invalidLineType})
        ' A by-level level found by its name under another number keeps its rules.
        Dim renumbered As String = Path.GetDirectoryName(sheet) & "/B15plan1.dgn"
        ' Call lets the statement begin with an XML literal. The file declares RoadEdge under
        ' number 99, yet the level is still found by its name.
        Call <design major="8" minor="11"><level name="RoadEdge" number="99"/><model name="Default"><element type="Line" level="RoadEdge" color="3"/></model></design>.Save(renumbered)
        Assert.Equal(1, Scan(renumbered).numErrors)
    End Sub

    <Fact>
    Public Sub Models3D_AllowOnlyTheirLevelNames_AndAreShaded()
        Dim sheet As String = Dgn(Start() & "/roadway/B6plan1.dgn", Model("Design-3d",
            <element type="Line" level="Alignment_pm"/>,
            <element type="Line" level="RoadEdge" FeatureName="Edge" FeatureDefinition="Road>~Lin"/>))
        App.OpenDesignFile(sheet)
        Keyin("QCINSPECTOR QCQUICK")
        Dim grid As frmDataGridView = OpenForms(Of frmDataGridView)().Single()
        ' In the 3D model the _pm level passes and RoadEdge does not. The last column holds Road,
        ' from the element's FeatureDefinition.
        Assert.Equal({"Design-3d|Line (RoadEdge)|RoadEdge||||02|" & sheet & "|Road"}, Rows(grid.DataGridView1))
        ' Rows from a 3D model are shaded this orange, and the model notice is shown.
        Assert.Equal(System.Drawing.Color.FromArgb(255, 192, 128), grid.DataGridView1.Rows(0).DefaultCellStyle.BackColor)
        Assert.True(grid.txtModelDetected.Visible)
        ' An exception row excuses a 3D element on a level that fits the pattern but is not a standard one.
        Dim folder As String = Start() & "/roadway"
        Directory.CreateDirectory(folder & "/eng_data")
        ' The row's level Junk_pm, with -1, -1 and ByLevel, excuses the element, leaving no error
        ' and EX3 counted once.
        File.WriteAllText(folder & "/eng_data/plan_exception.csv", "EX3,Extra 3D level,Junk_pm,-1,-1,ByLevel" & vbLf)
        Dim result As clsFileError = Scan(Dgn(folder & "/B16plan1.dgn", Model("Design-3d", <element type="Line" level="Junk_pm"/>)))
        Assert.Equal({0, 1}, {result.numErrors, result.fileExceptions("EX3").numentries})
    End Sub

    <Fact>
    Public Sub CellSubElements_AreCountedAndChecked_AndNeverExcused()
        Dim folder As String = Start() & "/roadway"
        Directory.CreateDirectory(folder & "/eng_data")
        File.WriteAllText(folder & "/eng_data/plan_exception.csv", "EX1,Junk allowed,Junk,-1,-1,ByLevel" & vbLf)
        Dim sheet As String = Dgn(folder & "/B7plan1.dgn", Model("Default",
            <element type="CellHeader" level="RoadCenter">
                <element type="Line" level="RoadCenter"/>
                <element type="Line" level="Junk"/>
            </element>))
        Dim errors As New Dictionary(Of String, clsEntityErrorList)
        Dim result As clsFileError = KeyinCommands.ScanFile(sheet, errors, True, False, False, New List(Of String))
        ' The cell header and its two sub-elements count as three entities. The Junk sub-element
        ' stays an error even though the exception file excuses Junk.
        Assert.Equal({3, 1}, {result.numEntities, result.numErrors})
        ' The type text marks the element as a cell sub-element and names its level.
        Assert.Equal("msdElementTypeLine [Cell sub-element]  (Junk)", errors(sheet).entErrors.Values.Single().objType)
    End Sub

    <Fact>
    Public Sub OpenRule_SkipsTheLevelTest()
        ' A file in misc falls under the open rule, which skips the level test, so two bad
        ' elements still give 100%.
        Dim result = Scan(Dgn(Start() & "/misc/misc1.dgn", Model("Default", bad, bad)))
        Assert.Equal({"open", "100"}, {result.ruleFilename, CStr(result.percent)})
    End Sub

    <Fact>
    Public Sub ExceptionRows_NeedSixFields_AndOnlyTheFirstTenAreTried()
        ' Nine rows for level Other, and a row that excuses Junk; cutting its last field leaves
        ' five fields.
        Dim others As IEnumerable(Of String) = Enumerable.Range(1, 9).Select(Function(i) "EX" & i & ",other,Other,1,1,0")
        Dim match As String = "EXJ,Junk allowed,Junk,3,1,0"
        ' A row with five fields is skipped. With the full row after it, 1 error is left; alone,
        ' both errors stay.
        Assert.Equal(1, ScanWithExceptions({match.Substring(0, match.LastIndexOf(",")), match}))
        Assert.Equal(2, ScanWithExceptions({match.Substring(0, match.LastIndexOf(","))}))
        ' After nine other rows the match is the tenth row and is used; one more row makes it the
        ' eleventh, and it is not tried.
        Assert.Equal(1, ScanWithExceptions(others.Concat({match})))
        Assert.Equal(2, ScanWithExceptions(others.Concat({"EX10,other,Other,1,1,0", match})))
    End Sub

    ''' <summary>The errors in the plan sheet (two without exceptions) under the given exception rows.</summary>
    Private Function ScanWithExceptions(rows As IEnumerable(Of String)) As Integer
        Dim folder As String = Start()
        Directory.CreateDirectory(folder & "/roadway/eng_data")
        ' The rows go into roadway/eng_data/plan_exception.csv, which the scan of the plan sheet
        ' reads.
        File.WriteAllLines(folder & "/roadway/eng_data/plan_exception.csv", rows)
        Return Scan(PlanSheet(folder)).numErrors
    End Function

    <Fact>
    Public Sub CorruptDesignFile_FailsInBothReports()
        Dim folder As String = Start()
        Dim sheet As String = folder & "/roadway/B8plan1.dgn"
        Directory.CreateDirectory(folder & "/roadway")
        File.WriteAllText(sheet, "not a design file")
        Dim result As clsFileError = Scan(sheet)
        ' A file that cannot be read is marked by this last-saved-by text and by -1 in place of an
        ' entity count.
        Assert.Equal({"Corrupt Design File", "-1"}, {result.lastSavedBy, CStr(result.numEntities)})
        ' With True, BuildReport writes the .html report beside the text one, as the detailed
        ' batch report does.
        KeyinCommands.BuildReport(folder & "/r.txt", New Dictionary(Of String, clsFileError) From {{sheet, result}}, New Dictionary(Of String, clsEntityErrorList), True)
        Assert.Contains("QC Status: Failed (file is either corrupt or access denied)", Report(folder & "/r.txt"))
        Assert.Contains("(Unable to open file)", File.ReadAllText(folder & "/r.txt.html"))
    End Sub

    <Fact>
    Public Sub FileNames_WithoutARule_AreInvalid()
        Dim sheet As String = Dgn(Start() & "/roadway/zz1.dgn", Model("Default", good))
        App.OpenDesignFile(sheet)
        Using dialogs As New Dialogs
            Keyin("QCINSPECTOR QCQUICK")
            ' zz1.dgn matches no file pattern, so the quick check shows this box naming the file.
            Assert.Equal("Invalid filename: " & sheet & " encountered." & vbLf & vbLf & "No matching rule file", dialogs.Text)
        End Using
    End Sub

    <Fact>
    Public Sub FilesOutsideTheirDisciplineFolder_Fail()
        Dim sheet As String = Dgn(Start() & "/survey/B9plan1.dgn", Model("Default", good))
        App.OpenDesignFile(sheet)
        Using dialogs As New Dialogs
            ' B9plan1 falls under the plan rule but sits in survey. The two key-ins give the two
            ' boxes in order.
            Keyin("QCINSPECTOR QCCHECK")
            Keyin("QCINSPECTOR QCQUICK")
            Assert.Equal("File not located in proper discipline folder: " & vbLf & sheet, dialogs.Seen(0))
            Assert.EndsWith("QC Status: Failed (file is not located in correct discipline folder)", dialogs.Seen(1))
        End Using
    End Sub

    <Fact>
    Public Sub ReportNames_ResolveAndAskBeforeOverwriting()
        Dim folder As String = Start()
        ' Before eng_data exists, an empty name falls back to QCInspectorReport.txt in the folder
        ' itself.
        Assert.Equal(folder & "/QCInspectorReport.txt", KeyinCommands.goodReportFilename("", folder))
        Directory.CreateDirectory(folder & "/eng_data")
        ' Once eng_data exists, the report goes there and .txt is added to the name.
        Assert.Equal(folder & "/eng_data/qc.txt", KeyinCommands.goodReportFilename("qc", folder))
        File.WriteAllText(folder & "/eng_data/qc.txt", "")
        File.WriteAllText(folder & "/eng_data/qc1.txt", "")
        ' The three answers go to the prompts in turn. No leads to qc2, the first number not taken
        ' after qc and qc1; Yes keeps qc.txt; Cancel gives an empty name.
        Using dialogs As New Dialogs(answers:={"No", "Yes", "Cancel"})
            Assert.Equal(folder & "/eng_data/qc2.txt", KeyinCommands.goodReportFilename("qc", folder))
            Assert.Equal(folder & "/eng_data/qc.txt", KeyinCommands.goodReportFilename("qc.txt", folder))
            Assert.Equal("", KeyinCommands.goodReportFilename("qc", folder))
        End Using
    End Sub

    <Fact>
    Public Sub ClassLayerRules_SharedPatternsNeedTheirPrefix_AndABadWorkbookSaysWhy()
        Dim folder As String = Start()
        Dim rules As New classLayerRules(Workbook.Write(folder & "/standards.xlsx"), "2024")
        Dim valid As Boolean
        ' cs1234567.dgn falls under CROSS, but with B and a sheet number in front it matches no
        ' rule and is not valid.
        Assert.Equal("CROSS", rules.getRuleForFile("cs1234567.dgn", False, valid))
        Assert.True(valid)
        Assert.Equal("", rules.getRuleForFile("B3cs12.dgn", False, valid))
        Assert.False(valid)
        Using dialogs As New Dialogs
            File.WriteAllText(folder & "/broken.xlsx", "not a workbook")
            ' A file that is not a workbook leaves Status other than "True" and shows the load
            ' exception in a box.
            Dim broken As New classLayerRules(folder & "/broken.xlsx", "2024")
            Assert.NotEqual("True", broken.Status)
            Assert.StartsWith("Exception in loaded Standards Rules: ", dialogs.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Load_WithoutTheStandards_RefusesEveryCheck()
        Dim data As String = Root & "/standardsData/CADDStandards.xml"
        Dim original As QC = QC.GetApp()
        File.Move(data, data & ".off")
        QC.validRuleFile = False
        Try
            Using dialogs As New Dialogs
                ' With CADDStandards.xml moved away and validRuleFile reset, a new QC cannot read
                ' the rules, and the quick check is then refused.
                Dim again As New QC(IntPtr.Zero)
                Keyin("QCINSPECTOR QCQUICK")
                Assert.StartsWith("Unable to read rule file at : ", dialogs.Seen(0))
                Assert.Equal("Invalid Rule file detected, processing has stopped", dialogs.Seen(1))
            End Using
        Finally
            ' The file, the flag and s_App are put back even when an assert fails, so later tests
            ' use the original add-in.
            File.Move(data & ".off", data)
            QC.validRuleFile = True
            QC.s_App = original
        End Try
    End Sub

    <Fact>
    Public Sub CloseTime_WorkspaceVariableOverridesTheIni_AndZeroStopsTheCheck()
        Dim original As QC = QC.GetApp()
        ' QCSTART turns the check on first, so the assert can show that a zero time turns it off.
        Keyin("QCINSPECTOR QCSTART")
        Environment.SetEnvironmentVariable("QCInspectorCloseTime", "0")
        Try
            ' A new QC reads QCInspectorCloseTime when it is built, and the variable overrides the
            ' ini.
            Dim again As New QC(IntPtr.Zero)
            Assert.Equal(0, QC.CloseDialogTime)
            Assert.True(QC.suppressFileCloseCheck)
        Finally
            ' Clearing the variable and building QC again restores the ini's time of one. s_App
            ' then goes back to the original and the check is turned off.
            Environment.SetEnvironmentVariable("QCInspectorCloseTime", Nothing)
            Dim restored As New QC(IntPtr.Zero)
            QC.s_App = original
            Keyin("QCINSPECTOR QCSTOP")
        End Try
        Assert.Equal(1, QC.CloseDialogTime)
    End Sub
End Class
