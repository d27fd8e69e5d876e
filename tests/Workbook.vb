Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>Writes a standards workbook: Rule_Level and Rule_Filename sheets with a header row each.</summary>
Public Module Workbook
    ' Rule_Level columns: 0 status ("D" legacy), 3 critical, 4 rule, 6 layer, 8 colour, 9 style, 10 type, 11 weight, 16 platform.
    Private ReadOnly Levels As String()() = {
        New String() {"Status", "", "", "Critical", "Rule", "", "Layer", "", "Color", "Style", "Type", "Weight", "", "", "", "", "Platform"},
        New String() {"", "", "", "Y", "PLAN", "", "RoadEdge", "", "1", "0", "0", "2", "", "", "", "", ""},
        New String() {"", "", "", "", "PLAN", "", "RoadCenter", "", "2", "0", "0", "1", "", "", "", "", ""},
        New String() {"D", "", "", "", "PLAN", "", "RoadOld", "", "3", "0", "0", "1", "", "", "", "", ""},
        New String() {"", "", "", "", "PLAN", "", "RoadAero", "", "4", "0", "0", "1", "", "", "", "", "a"},
        New String() {"", "", "", "", "CROSS", "", "XsLine", "", "5", "0", "0", "1", "", "", "", "", ""}}
    ' Rule_Filename columns: 0 critical, 2 description, 3 file pattern, 6 rule, 8 obsolete.
    Private ReadOnly FileNames As String()() = {
        New String() {"Critical", "", "Description", "Pattern", "", "", "Rule", "", "Obsolete"},
        New String() {"Y", "", "Plan sheets", "B#PLAN*", "", "", "PLAN", "", ""},
        New String() {"", "", "Cross sections", "cs*", "", "", "CROSS", "", ""},
        New String() {"", "", "Cross sections", "mm*", "", "", "CROSS", "", ""},
        New String() {"", "", "Cross sections", "rw*", "", "", "CROSS", "", ""}}

    ' A file list adds a pattern to the rules.
    Private ReadOnly FileList As String()() = {FileNames(0), New String() {"", "", "Profiles", "prof*", "", "", "PLAN", "", ""}}

    ''' <summary>
    ''' Creates the workbook at fileName with a description property, an empty shared string table
    ''' and two sheets, then returns the same path. When asFileList is set, Rule_Filename gets the
    ''' file-list rows instead: the header plus one "prof*" row for rule PLAN.
    ''' </summary>
    Public Function Write(fileName As String, Optional asFileList As Boolean = False) As String
        ' Leaving the Using block saves and closes the package, so the file is complete before its
        ' path is returned.
        Using document = SpreadsheetDocument.Create(fileName, SpreadsheetDocumentType.Workbook)
            document.AddCoreFilePropertiesPart()
            document.PackageProperties.Description = "test standards"
            Dim book = document.AddWorkbookPart()
            book.Workbook = New DocumentFormat.OpenXml.Spreadsheet.Workbook(New Sheets())
            ' This table stays empty because every cell below is typed String, which keeps its
            ' text in the cell itself.
            book.AddNewPart(Of SharedStringTablePart)().SharedStringTable = New SharedStringTable()
            AddSheet(book, 1, "Rule_Level", Levels)
            AddSheet(book, 2, "Rule_Filename", If(asFileList, FileList, FileNames))
        End Using
        Return fileName
    End Function

    Private Sub AddSheet(book As WorkbookPart, id As UInteger, name As String, rows As String()())
        Dim data As New SheetData()
        ' RowIndex is 1-based, so rows(0), the header, becomes row 1 and the first rule becomes
        ' row 2.
        For r As Integer = 0 To rows.Length - 1
            Dim row As New Row() With {.RowIndex = CUInt(r + 1)}
            ' Cells get no CellReference and are added left to right. An empty string still takes
            ' its place, so Rule_Level's platform value "a" stays in column index 16.
            For Each text In rows(r)
                row.Append(New Cell() With {.DataType = CellValues.String, .CellValue = New CellValue(text)})
            Next
            data.Append(row)
        Next
        Dim part = book.AddNewPart(Of WorksheetPart)()
        part.Worksheet = New Worksheet(data)
        ' The Sheet entry links the workbook to this part through its relationship id. Sheets are
        ' listed in append order, so Rule_Level comes first.
        book.Workbook.Sheets.Append(New Sheet() With {.Id = book.GetIdOfPart(part), .SheetId = id, .Name = name})
    End Sub
End Module
