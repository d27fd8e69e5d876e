' Loads layer and file-name rules from an Excel workbook with the Open XML SDK into in-memory
' tables, then answers questions about whether a layer is valid, legacy or critical for a given
' file name. The constructor picks the workbook and calls ExtractLevelRulesFileData. That method
' reads the "Rule_Level" sheet through LoadRuleLevels, which fills ruleTable and the level
' entries. It then reads the "Rule_Filename" sheet through LoadRuleFiles, which fills the valid,
' obsolete and critical file lists, and it computes a SHA-1 over the loaded tables for comparison
' with a hash stored in the workbook. The layer queries resolve a file name to a rule through
' getRuleForFile, so they depend on the constructor having finished loading.
Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Text
Imports System.Reflection

Public Class classLayerRules
    Inherits BRIRINIX_LevelRulesFileData
    ''' <summary>
    ''' Holds "True" until the constructor catches an exception, after which it holds that
    ''' exception's message; read it through Status to tell whether loading succeeded.
    ''' </summary>
    Private _status As String = "True"
    Private _database As String = ""
    Private _LevelRulesFileData As BRIRINIX_LevelRulesFileData
    ''' <summary>
    ''' Upper-cased column-3 file formats from Rule_Filename rows with a non-empty first column.
    ''' Entries keep their "B#" and "%" markers, which NamesMatch interprets.
    ''' </summary>
    Private _criticalFileList As List(Of String)
    ''' <summary>
    ''' Maps a lower-cased file format, with "b#" and "%" removed, to the rule name from column 6.
    ''' The case-insensitive sorted order fixes the order in which the prefix scans below visit
    ''' keys.
    ''' </summary>
    Public _validFileList As SortedDictionary(Of String, String)
    Public _obsoleteFileList As List(Of String)
    ''' <summary>
    ''' Maps a rule name from Rule_Level column 4 to its layers, with case-insensitive keys; it is
    ''' created and filled by LoadRuleLevels.
    ''' </summary>
    Public ruleTable As Dictionary(Of String, List(Of clsLayer))
    ''' <summary>
    ''' Taken from the workbook's Description core property so it can be compared with
    ''' shaHashCodeGenerated.
    ''' </summary>
    Public shaHashCodeFromFileProperties As String
    Public shaHashCodeGenerated As String
    ''' <summary>
    ''' Hashed ahead of all table content, so the same workbook loaded with a different year gives a
    ''' different generated hash.
    ''' </summary>
    Public QCYear As String = ""

    ''' <summary>
    ''' If the given path does not exist, the constructor falls back to MasterStandards.xlsx in the
    ''' application base directory. On any exception it records the message in Status, shows a
    ''' message box and leaves the object partly loaded.
    ''' </summary>
    Public Sub New(ByVal PELTELINRuleStandards As String, ByVal strQCYear As String)
        Try
            QCYear = strQCYear
            Dim tinfo As FileInfo
            tinfo = New FileInfo(PELTELINRuleStandards)
            If tinfo.Exists Then
                _database = tinfo.FullName
            Else
                _database = AppDomain.CurrentDomain.BaseDirectory + "\MasterStandards.xlsx"
            End If

            ' These lists must exist before ExtractLevelRulesFileData runs, because LoadRuleFiles
            ' adds to them; ruleTable is created later inside LoadRuleLevels.
            _criticalFileList = New List(Of String)
            _obsoleteFileList = New List(Of String)
            _validFileList = New SortedDictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)
            ' QCYear is assigned first because the hash computed during extraction starts with it.
            Me.LevelRulesFileData = ExtractLevelRulesFileData(Me.Database)
        Catch ex As Exception
            _status = ex.Message
            MsgBox("Exception in loaded Standards Rules: " & ex.Message)
        End Try
    End Sub


    Public ReadOnly Property Database() As String
        Get
            Return _database
        End Get
    End Property

    Public ReadOnly Property Status As String
        Get
            Return _status
        End Get
    End Property

    ''' <summary>
    ''' Matches the whole name exactly and case-insensitively against the upper-cased list, with no
    ''' wildcard handling; a Nothing name raises an exception here that is swallowed, giving False.
    ''' </summary>
    Public Function Critical(filename As String) As Boolean
        Try
            If _criticalFileList.Contains(filename.ToUpper) Then
                Return True
            End If
        Catch
        End Try

        Return False

    End Function

    Public Property LevelRulesFileData As BRIRINIX_LevelRulesFileData
        Get
            Return _LevelRulesFileData
        End Get
        Set(value As BRIRINIX_LevelRulesFileData)
            _LevelRulesFileData = value
        End Set
    End Property

    ''' <summary>
    ''' Resolves the rule through getRuleForFile and compares layer names case-insensitively. In
    ''' building mode the first same-named entry decides: legacy or platform "a" gives False,
    ''' anything else gives True. Otherwise the scan continues past platform-"a" entries, and any
    ''' same-named entry on another platform gives True, legacy ones included. For example, a layer
    ''' whose only entry is legacy with platform "b" gives False in building mode and True
    ''' otherwise.
    ''' </summary>
    Public Function isLayerValid(layer As String, fname As String, Optional ByRef buildingLayerList As Boolean = False) As Boolean

        Dim rule As String = Me.getRuleForFile(fname, False, True)

        Dim layerList As New List(Of clsLayer)
        ' When the rule is not in the table, TryGetValue sets layerList to Nothing, which is why
        ' both branches test for Nothing.
        ruleTable.TryGetValue(rule, layerList)

        'In CreateLayerTable mode, return true if there is a match with either legacy or new 
        If buildingLayerList Then
            If layerList IsNot Nothing Then
                For Each lyr In layerList
                    If lyr.layerName.ToLower = layer.ToLower() Then
                        If lyr.isLegacy Or lyr.platform.ToLower = "a" Then
                            Return False
                        End If
                        Return True
                    End If
                Next
            End If
        Else
            'If not in building rule table mode, only return true if match and not legacy
            If layerList IsNot Nothing Then
                For Each lyr In layerList
                    If lyr.layerName.ToLower = layer.ToLower() Then
                        If lyr.platform.ToLower <> "a" Then
                            Return True
                        End If
                    End If
                Next
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' True only when a same-named layer under the file's rule is flagged legacy and is not on
    ''' platform "a".
    ''' </summary>
    Public Function isLayerLegacy(layer As String, fname As String) As Boolean
        Dim rule As String = Me.getRuleForFile(fname, False, True)

        Dim layerList As New List(Of clsLayer)
        ruleTable.TryGetValue(rule, layerList)
        If layerList IsNot Nothing Then
            For Each lyr In layerList
                If lyr.layerName.ToLower = layer.ToLower() Then
                    If lyr.isLegacy = True Then
                        ' The platform text is not lower-cased here, so only a lower-case "a"
                        ' excludes the entry.
                        If lyr.platform <> "a" Then
                            Return True
                        End If
                    End If
                End If
            Next
        End If
        Return False
    End Function


    ''' <summary>
    ''' Unlike Critical, each entry is treated as a pattern through NamesMatch, so "B#", "%" and "*"
    ''' markers in the list take effect; any exception is logged and counts as no match.
    ''' </summary>
    Public Function isCritical(fname As String) As Boolean
        Try
            For Each str As String In _criticalFileList
                If NamesMatch(str, fname) Then Return True
            Next
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try
        Return False
    End Function


    Public Function isFilenameValid(fname As String) As Boolean
        Try

            ' Only an upper-case "B#" is removed here, whereas list keys had "b#" removed after
            ' lower-casing. The trailing "*" is appended to line the name up with keys stored in
            ' pattern form.
            Dim baseFile As String = Utilities.StripToBaseFilename(fname)
            baseFile = baseFile.Replace("B#", "")
            baseFile = baseFile & "*"
            For i As Integer = _validFileList.Count - 1 To 0 Step -1
                ' Each key is used as a prefix with its "*" removed, and keys are visited from the
                ' end of the sorted order backwards, so the first key that prefixes the base name
                ' decides the result.
                If baseFile.ToLower.StartsWith(_validFileList.Keys(i).Replace("*", "").ToLower) Then
                    Dim lookup As String = _validFileList.Keys(i).ToLower
                    ' For the "cs", "mm" and "rw" keys, the base name must itself begin with one
                    ' of those three letter pairs before it is accepted.
                    If lookup.ToLower = "cs*" Or lookup.ToLower = "mm*" Or lookup.ToLower = "rw*" Then
                        'Additional filtering needed for diferent format but same base name
                        If baseFile.ToLower Like "cs*" Or baseFile.ToLower Like "mm*" Or baseFile.ToLower Like "rw*" Then
                            'pass to trv to find a rule
                        Else
                            Return False
                        End If
                    End If
                    Return True
                End If
            Next
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the rule name stored for the first key, scanning backwards, whose starred-off text
    ''' prefixes the file's base name. It sets validRule to whether ruleTable has layers for that
    ''' rule, and returns "" when no key matches or an exception occurs. The callers in this class
    ''' pass a literal for validRule, so they use only the returned name.
    ''' </summary>
    Public Function getRuleForFile(fname As String, showWarning As Boolean, ByRef validRule As Boolean) As String
        'Rule-Filename can be used to test validity because it contains all designation
        'Cadrl-Standard is used to generate the desire bits and color rules
        Try

            Dim found As Boolean = False

            Dim baseFile As String = Utilities.StripToBaseFilename(fname)
            baseFile = baseFile.Replace("B#", "") & "*"
            Dim ruleName As String = baseFile
            For i As Integer = _validFileList.Count - 1 To 0 Step -1
                If baseFile.ToLower.StartsWith(_validFileList.Keys(i).Replace("*", "").ToLower) Then
                    found = True
                    'Test for matching File name format
                    ruleName = _validFileList.Keys(i).ToLower
                    ' For these three keys the raw file name, not just its base, must start with
                    ' "cs", "mm" or "rw". Otherwise the scan stops with "" and validRule False;
                    ' for example, a name whose base starts with "cs" but which has a prefix
                    ' before it is rejected.
                    If ruleName.ToLower = "cs*" Or ruleName.ToLower = "mm*" Or ruleName.ToLower = "rw*" Then
                        'Additional filtering needed for diferent format but same base name
                        If fname.ToLower.StartsWith("cs") Or fname.ToLower.StartsWith("mm") Or fname.ToLower.StartsWith("rw") Then
                            validRule = True
                            found = True
                        Else
                            validRule = False
                            found = False
                            Exit For
                        End If

                    End If


                    Dim cadrlStandard As String = ""
                    ' The lower-cased ruleName still finds its entry because the dictionary
                    ' ignores case.
                    Me._validFileList.TryGetValue(ruleName, cadrlStandard)
                    Dim layerList As New List(Of clsLayer)
                    ruleTable.TryGetValue(cadrlStandard, layerList)
                    validRule = True
                    ' The name is returned even when ruleTable has no such rule, so callers get a
                    ' non-empty string with validRule False.
                    If layerList Is Nothing Then
                        validRule = False
                    End If
                    If layerList Is Nothing And showWarning Then
                        MsgBox("Rule: " & cadrlStandard & " is not valid")
                    End If

                    'where both: file format and designation match rule table
                    Return cadrlStandard
                End If
            Next
            If found Then
                'return value based on filename alone when rule name yields null data
                Dim rule As String = ""
                Me._validFileList.TryGetValue(ruleName, rule)
                Return rule
            End If
        Catch ex As Exception
            ' Any exception returns "" and leaves validRule with whatever value it had already
            ' been given.
            Debug.WriteLine(ex.Message)
            Return ""
        End Try

        Return ""
    End Function


    ''' <summary>
    ''' Takes the rule as given rather than resolving it from the file name. It returns the critical
    ''' column text of the first layer with that name under the rule, or "" when nothing matches.
    ''' </summary>
    Public Function isCriticalLayer(lyrName As String, baseFilename As String, rule As String) As String
        If Me._LevelRulesFileData Is Nothing Then
            ' In this String function the Boolean False becomes the text "False".
            Return False
        End If

        Dim layerList As New List(Of clsLayer)
        ruleTable.TryGetValue(rule, layerList)
        If layerList IsNot Nothing Then
            For Each lyr In layerList
                If lyr.layerName.ToLower = lyrName.ToLower() Then
                    Return lyr.critical
                End If
            Next
        End If

        Return ""

    End Function


    ''' <summary>
    ''' Treats fname1 as a pattern and fname2 as the candidate, comparing them in lower case. A "*"
    ''' or "%" at index 0, or a "#" at index 0 in the plain branch, is ignored because each test
    ''' requires an index above 0.
    ''' </summary>
    Private Function NamesMatch(fname1 As String, fname2 As String) As Boolean
        Dim _fname1 As String = fname1.ToLower
        Dim _fname2 As String = fname2.ToLower

        Dim wdx As Integer = 0
        'strip off the stuff after the asterisk if any.
        wdx = _fname1.LastIndexOf("*")
        If wdx > 0 Then
            _fname1 = _fname1.Substring(0, wdx)
        End If
        'strip off the reference designator if any.
        wdx = _fname1.IndexOf("%")
        ' For example, the pattern "abc%def" becomes "abc". The name "abc12" matches because its
        ' first digit is at index 3, the prefix length, while "abcd12" does not because its first
        ' digit is at index 4.
        If wdx > 0 Then
            'There is a reference designator sandwiched between two filenames. Thats a requirement for a repeatable reference.
            _fname1 = _fname1.Substring(0, wdx)
            ' The digit string converts to a Char array, so this finds the first digit of any
            ' kind; when there is no digit the result is -1, which never equals a prefix length of
            ' at least 1.
            wdx = _fname2.IndexOfAny("0123456789")
            If wdx = _fname1.Length Then 'Be sure that the filename is terminated by a filenumber and not just a filename that is being checked for containing a substring.
                If _fname2.StartsWith(_fname1, True, Nothing) Then
                    Debug.WriteLine(_fname2 & " =? " & _fname1)
                    Return True
                End If
            End If
        Else
            ' Only the text after the last "#" is kept, so "b#road" becomes "road".
            wdx = _fname1.LastIndexOf("#")
            If wdx > 0 Then
                _fname1 = _fname1.Substring(wdx + 1)
            End If
            If _fname2.StartsWith(_fname1, True, Nothing) Then
                Debug.WriteLine(_fname2 & " =? " & _fname1)
                Return True
            End If
            ' A leading "b" followed by digits is skipped before a second try, so "b12road5"
            ' becomes "road5", which matches "road".
            If _fname2.StartsWith("b", True, Nothing) Then
                Dim digitChars() As Char = "0123456789"
                _fname2 = _fname2.Substring(1).TrimStart(digitChars)
                If _fname2.StartsWith(_fname1, True, Nothing) Then
                    Debug.WriteLine(_fname2 & " =? " & _fname1)
                    Return True
                End If
            End If
        End If
        Debug.WriteLine(_fname2 & " <> " & _fname1)
        Return False
    End Function

    ''' <summary>
    ''' Returns True when no level data is loaded. Otherwise it returns True only if a level with
    ''' this name has rule data whose FileFormat equals the stripped file name, ignoring case.
    ''' </summary>
    Private Function SearchLevelRules(layer As String, fname As String) As Boolean

        'Search List of Rules for first filename with a match format or not....

        fname = StripAllFilename(fname)

        If Me.LevelRulesFileData Is Nothing Then
            Return True
        End If

        For Each qLevelRuleData In Me.LevelRulesFileData.LevelRuleData

            Try
                If qLevelRuleData.LevelName.ToLower.CompareTo(layer.ToLower) = 0 Then
                    For Each qRuleData In qLevelRuleData.RuleDataList
                        Try

                            If qRuleData.FileFormat.ToLower = fname.ToLower Then
                                Return True
                            End If
                        Catch ex As Exception
                            Debug.WriteLine(ex.Message)
                        End Try

                    Next

                End If
            Catch ex As Exception
                Debug.WriteLine(ex.Message)
            End Try

        Next
        Return False

    End Function


    ''' <summary>
    ''' Removes a leading "b" plus digits, ignoring case, and any trailing digits, so "B12road34"
    ''' becomes "road". A Nothing input makes Regex throw, and that is returned as "".
    ''' </summary>
    Private Shared Function StripAllFilename(ByVal filename As String) As String
        Try
            Dim baseName As String = Regex.Replace(filename, "^b\d+", "", RegexOptions.IgnoreCase)


            Dim strippedName As String = Regex.Replace(baseName, "\d+\z", "")



            Return strippedName
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Rule_Level must be loaded first: it creates ruleTable and the level entries that
    ''' LoadRuleFiles attaches rule data to by rule name. First throws when either sheet is missing,
    ''' and the constructor catches that.
    ''' </summary>
    Private Function ExtractLevelRulesFileData(XLSX_FileSpec As String) As BRIRINIX_LevelRulesFileData
        Dim levelRulesFileData As BRIRINIX_LevelRulesFileData
        Using document As SpreadsheetDocument = SpreadsheetDocument.Open(XLSX_FileSpec, False)
            Dim cfp As CoreFilePropertiesPart = document.CoreFilePropertiesPart
            shaHashCodeFromFileProperties = cfp.OpenXmlPackage.PackageProperties.Description
            Dim workbook As Workbook = document.WorkbookPart.Workbook

            Dim sheets As IEnumerable(Of Sheet) = workbook.Descendants(Of Sheet)()
            ' Cells typed as shared strings are resolved through this table, so a workbook without
            ' a shared-string part fails here.
            Dim stringTable As SharedStringTable = document.WorkbookPart.SharedStringTablePart.SharedStringTable

            'First worksheet contains list of rule file names and descriptions.
            Dim sheetId As String = sheets.First(Function(sheet) sheet.Name = "Rule_Level").Id
            Dim worksheetPart As WorksheetPart = document.WorkbookPart.GetPartById(sheetId)
            levelRulesFileData = LoadRuleLevels(worksheetPart.Worksheet, stringTable)

            'Second worksheet contains list of rule file names and descriptions.
            sheetId = sheets.First(Function(sheet) sheet.Name = "Rule_Filename").Id
            Dim worksheetPart2 As WorksheetPart = document.WorkbookPart.GetPartById(sheetId)
            levelRulesFileData = LoadRuleFiles(worksheetPart2.Worksheet, stringTable, levelRulesFileData)
        End Using

        ' Builds the hashed content by concatenating UTF-8 bytes with no separators: QCYear, then
        ' each layer's color, critical, legacy flag, name, linestyle, linetype and weight, then
        ' every valid-file key and value, in the tables' enumeration order. Any change to that
        ' content or its order changes the hash.
        Using msValidFileList As New MemoryStream
            Dim validFileListUTF8Value As New UTF8Encoding
            Dim validFileListContent As String = QCYear
            Dim validFileTextChunk() As Byte = validFileListUTF8Value.GetBytes(validFileListContent)
            msValidFileList.Write(validFileTextChunk, 0, validFileTextChunk.Length)

            For Each r In ruleTable
                validFileListContent = r.Key
                For Each item In r.Value
                    validFileListContent = item.color
                    validFileListContent &= item.critical
                    validFileListContent &= item.isLegacy.ToString
                    validFileListContent = validFileListContent & item.layerName
                    validFileListContent = validFileListContent & item.linestyle
                    validFileListContent = validFileListContent & item.linetype
                    validFileListContent = validFileListContent & item.weight
                    validFileTextChunk = validFileListUTF8Value.GetBytes(validFileListContent)
                    msValidFileList.Write(validFileTextChunk, 0, validFileTextChunk.Length)
                Next
            Next

            For Each r In _validFileList
                validFileTextChunk = validFileListUTF8Value.GetBytes(r.Key)
                msValidFileList.Write(validFileTextChunk, 0, validFileTextChunk.Length)
                validFileTextChunk = validFileListUTF8Value.GetBytes(r.Value)
                msValidFileList.Write(validFileTextChunk, 0, validFileTextChunk.Length)
            Next


            '-- Validation
            msValidFileList.Seek(0, SeekOrigin.Begin)
            Dim myHash As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider
            Dim hashBase As Byte() = myHash.ComputeHash(msValidFileList)
            msValidFileList.Close()
            ' The stored Description must use the same dashed upper-case hex layout for a plain
            ' string comparison with this value.
            shaHashCodeGenerated = ToHexString(hashBase)

        End Using


        ' An optional Filelist.xlsx beside the assembly contributes only its Rule_Filename rows.
        ' It is read after hashing, so those rows are not covered by shaHashCodeGenerated. Its new
        ' keys are added, but keys already present keep the master workbook's values.
        Dim currentFile As String = "Filelist.xlsx"
        Dim currentFileLocation As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase)
        ' CodeBase is a URI, so GetDirectoryName yields something like "file:\C:\App", and
        ' removing the prefix leaves "C:\App" (under Mono "file:/app" leaves "/app"). A network
        ' location has no drive colon, so the leading "\\" of the UNC path is put back.
        currentFileLocation = currentFileLocation.Replace("file:\", "").Replace("file:", "")
        currentFile = currentFileLocation & "\" & currentFile
        If Not (currentFile.Contains(":\")) Then
            currentFile = "\\" & currentFile
        End If

        Dim fileListInfo As FileInfo = New FileInfo(currentFile)
        If fileListInfo.Exists Then
            Using fileList As SpreadsheetDocument = SpreadsheetDocument.Open(currentFile, False)
                Dim workbook As Workbook = fileList.WorkbookPart.Workbook
                Dim sheets As IEnumerable(Of Sheet) = workbook.Descendants(Of Sheet)()
                Dim stringTable As SharedStringTable = fileList.WorkbookPart.SharedStringTablePart.SharedStringTable

                'Second worksheet contains list of rule file names and descriptions.
                Dim sheetId As String = sheets.First(Function(sheet) sheet.Name = "Rule_Filename").Id
                Dim worksheetPart2 As WorksheetPart = fileList.WorkbookPart.GetPartById(sheetId)
                levelRulesFileData = LoadRuleFiles(worksheetPart2.Worksheet, stringTable, levelRulesFileData)
            End Using
        End If
        Return levelRulesFileData

    End Function

    ''' <summary>
    ''' Writes two upper-case hex digits per byte and puts a dash before every fourth byte after the
    ''' first. For example, bytes 0A FF 01 02 03 give "0AFF0102-03", and a 20-byte SHA-1 gives five
    ''' groups of eight characters. A Nothing array is swallowed and gives "".
    ''' </summary>
    Public Function ToHexString(bytes As Byte()) As String
        Dim Res As String = ""
        Try
            For i As Integer = 0 To bytes.Length - 1
                If i >= 4 And i Mod 4 = 0 Then
                    Res += "-"
                End If
                Dim x = Hex(bytes(i))
                If Len(x) = 1 Then
                    Res += "0" & x
                Else
                    Res += x
                End If
            Next i
        Catch
        End Try
        Return Res
    End Function

    Private Function LoadRuleFiles(ByVal worksheet As Worksheet, ByVal sharedStrings As SharedStringTable, ByVal levelRulesFileData As BRIRINIX_LevelRulesFileData) As BRIRINIX_LevelRulesFileData

        ' RowIndex above 1 skips the header row. The query is deferred, so the worksheet is
        ' scanned when the loop runs.
        Dim rows As IEnumerable(Of Row) = worksheet.Descendants(Of Row)().Where(Function(row) row.RowIndex.Value > 1).[Select](Function(row) row)

        For Each qRow As Row In rows
            Dim values(8) As String

            For index As Integer = 0 To 8
                ' Cells are taken by their position among the row's child elements, not by column
                ' letter, so the index counts only the cells present in the XML.
                Dim qCell As Cell = qRow.ElementAtOrDefault(index)
                values(index) = ""

                ' A cell with no DataType stays "", even when it has a value.
                If qCell IsNot Nothing AndAlso qCell.DataType IsNot Nothing Then
                    If qCell.DataType.Value = CellValues.SharedString Then
                        values(index) = sharedStrings.ChildElements(Int32.Parse(qCell.CellValue.InnerText)).InnerText
                    Else
                        If qCell.CellValue IsNot Nothing Then
                            values(index) = qCell.CellValue.InnerText
                        End If
                    End If
                End If
            Next

            ' A row enters the valid list only when it has both a format in column 3 and a rule in
            ' column 6. For example, "B#CS*" becomes the key "cs*"; when a key repeats, the first
            ' row's rule is kept.
            If values(3) <> "" And values(6) <> "" Then
                Dim key = values(3).ToLower.Replace("b#", "").Replace("%", "")
                If Not _validFileList.ContainsKey(key) Then
                    Try
                        _validFileList.Add(key, values(6))
                    Catch ex As Exception
                    End Try
                End If

                ' A non-empty column 8 marks the key as obsolete, and each key is listed once.
                If values(8) <> "" Then
                    If Not _obsoleteFileList.Contains(key) Then
                        _obsoleteFileList.Add(key)
                    End If
                End If
            End If

            ' A rule row is attached to every level entry whose rule name equals column 6 exactly,
            ' with case counting, so one row can appear under many levels.
            For Each qLevelRuleData In levelRulesFileData.LevelRuleData
                If values(6) = qLevelRuleData.RuleFileName Then
                    Dim qRuleData As BRIRINIX_RuleData = New BRIRINIX_RuleData()
                    qRuleData.RuleFile = values(6)
                    qRuleData.FileFormat = values(3)
                    qRuleData.Description = values(2)

                    If values(0) <> "" Then
                        qRuleData.IsCritical = True
                    End If

                    qLevelRuleData.RuleDataList.Add(qRuleData)
                End If
            Next
            ' The raw column-3 text is added, upper-cased, with its markers intact and without
            ' checking for duplicates.
            If values(0) <> "" Then
                _criticalFileList.Add(values(3).ToUpper)

            End If
        Next

        Return levelRulesFileData
    End Function

    ''' <summary>
    ''' Makes two passes over the same rows. The first pass fills ruleTable from rows whose column 0
    ''' is blank or "D", taking the layer from columns 6, 3, 8 to 11 and 16, with "D" marking the
    ''' layer as legacy. The second pass turns every row that has a column-4 rule name into a level
    ''' entry, whatever column 0 holds.
    ''' </summary>
    Private Function LoadRuleLevels(ByVal worksheet As Worksheet, ByVal sharedStrings As SharedStringTable) As BRIRINIX_LevelRulesFileData

        Dim levelRulesFileData As BRIRINIX_LevelRulesFileData = New BRIRINIX_LevelRulesFileData()

        Dim rows As IEnumerable(Of Row) = worksheet.Descendants(Of Row)().Where(Function(row) row.RowIndex.Value > 1).[Select](Function(row) row)

        'Read Cadrl-Standard first and Fille rule table
        ruleTable = New Dictionary(Of String, List(Of clsLayer))(StringComparer.CurrentCultureIgnoreCase)


        For Each qRow As Row In rows
            Dim values(16) As String

            For index As Integer = 0 To 16
                Dim qCell As Cell = qRow.ElementAtOrDefault(index)
                values(index) = ""

                If qCell IsNot Nothing Then
                    ' In this pass, cells without a DataType still supply their raw value, unlike
                    ' the second pass and LoadRuleFiles.
                    If qCell.DataType IsNot Nothing AndAlso qCell.DataType.Value = CellValues.SharedString Then
                        values(index) = sharedStrings.ChildElements(Int32.Parse(qCell.CellValue.InnerText)).InnerText
                    Else
                        If qCell.CellValue IsNot Nothing Then

                            values(index) = qCell.CellValue.InnerText
                        End If
                    End If
                End If
            Next

            If values(4) IsNot Nothing Then
                If values(4) <> "" AndAlso (values(0) = "" Or values(0) = "D") Then

                    Dim layer As clsLayer = New clsLayer()

                    If Not ruleTable.ContainsKey(values(4)) Then
                        Dim clsLayerList As New List(Of clsLayer)

                        layer.layerName = values(6)
                        layer.critical = values(3)

                        layer.color = values(8)
                        layer.linestyle = values(9)
                        layer.linetype = values(10)
                        layer.weight = values(11)
                        layer.platform = values(16)
                        If values(0) = "D" Then
                            layer.isLegacy = True
                        Else
                            layer.isLegacy = False
                        End If
                        clsLayerList.Add(layer)
                        ruleTable.Add(values(4), clsLayerList)
                    Else
                        'for the non-unque names
                        'The list of rules that are being found in ruleTable(rulename).layer.layername have duplice names
                        'If found, and inuse, then add. This way we get the correct layer for the rule.
                        Dim clsLayerList As New List(Of clsLayer)
                        ' TryGetValue hands back the list object stored in ruleTable, so adding to
                        ' it below updates the table entry directly.
                        ruleTable.TryGetValue(values(4), clsLayerList)

                        Dim foundLayername As Boolean = False
                        For i As Integer = 0 To clsLayerList.Count - 1
                            ' Within one rule a layer name is kept once, ignoring case; a later
                            ' row with the same name is dropped, so the first row's attributes
                            ' win.
                            If clsLayerList(i).layerName.ToLower = values(6).ToLower Then
                                foundLayername = True
                                Exit For
                            End If
                        Next
                        If foundLayername = False And (values(0) = "" Or values(0) = "D") Then
                            'Not found
                            layer.layerName = values(6)
                            layer.critical = values(3)

                            layer.color = values(8)
                            layer.linestyle = values(9)
                            layer.linetype = values(10)
                            layer.weight = values(11)
                            layer.platform = values(16)
                            If values(0) = "D" Then
                                layer.isLegacy = True
                            Else
                                layer.isLegacy = False
                            End If
                            clsLayerList.Add(layer)

                        End If

                    End If

                End If
            End If
        Next

        ' The row query runs again here; cells are read the same way, except that untyped cells
        ' stay "".
        For Each qRow As Row In rows
            Dim values(6) As String

            For index As Integer = 0 To 6
                Dim qCell As Cell = qRow.ElementAtOrDefault(index)
                values(index) = ""

                If qCell IsNot Nothing AndAlso qCell.DataType IsNot Nothing Then
                    If qCell.DataType.Value = CellValues.SharedString Then
                        values(index) = sharedStrings.ChildElements(Int32.Parse(qCell.CellValue.InnerText)).InnerText
                    ElseIf qCell.CellValue IsNot Nothing Then
                        values(index) = qCell.CellValue.InnerText
                    End If
                End If
            Next

            Dim qLevelRuleData As BRIRINIX_LevelRuleData = New BRIRINIX_LevelRuleData()

            ' Rows without a rule name in column 4 are skipped; each remaining row adds a new
            ' entry, so repeated names become separate level entries.
            If values(4) <> "" Then
                qLevelRuleData.LevelName = values(6)
                qLevelRuleData.RuleFileName = values(4)

                qLevelRuleData.CriticalLevel = values(3)
                If values(0) = "D" Then
                    qLevelRuleData.isLegacy = True
                Else
                    qLevelRuleData.isLegacy = False
                End If

                levelRulesFileData.LevelRuleData.Add(qLevelRuleData)
            End If

        Next

        Return levelRulesFileData
    End Function

End Class
