''' <summary>
''' Holds plain data records for file-level and element-level check results and for level rule data,
''' plus two helpers that turn drawing file paths into comparable names. A clsFileError gathers
''' results for one file, and its fileExceptions dictionary stores an exceptionEntry count and
''' description under a string key. A clsEntityErrorList maps DLong keys to one clsEntityError each.
''' The BRIRINIX classes nest rule data as a list of levels, each with its own list of rules.
''' StripFilename turns a path into a wildcard pattern, and StripToBaseFilename reduces a path, or
''' such a pattern, to a bare base name.
''' </summary>
Public Structure exceptionEntry
    Public numentries As Integer
    Public description As String
End Structure

Public Class clsFileError
    Public percent As Integer
    Public numErrors As Integer
    Public numEntities As Integer
    Public inValidLayersPresent As Boolean = False
    Public inValidFilename As Boolean = False
    Public ruleFilename As String
    Public lastModifiedDate As String
    Public lastSavedBy As String
    ''' <summary>
    ''' Not created here, so it stays Nothing until a caller assigns a dictionary, unlike entErrors,
    ''' which the clsEntityErrorList constructor creates.
    ''' </summary>
    Public fileExceptions As Dictionary(Of String, exceptionEntry)
    Public isCriticalFile As Boolean = False
    Public fileHash As String = String.Empty
    Public isFileInCorrectFolder As Boolean = True
    Public isFileInCorrectFolderDetail As Boolean = True
End Class

Public Class clsEntityErrorList
    Public entErrors As Dictionary(Of MicroStationDGN.DLong, clsEntityError)

    Public Sub New()
        ' Created in the constructor so a new list can be filled at once without a Nothing check.
        entErrors = New Dictionary(Of MicroStationDGN.DLong, clsEntityError)
    End Sub
End Class

Public Class clsEntityError
    Public objType As String = ""
    Public invalidlayer As String = ""
    Public invalidColor As String = ""
    Public invalidWeight As String = ""
    Public invalidLineType As String = ""
    Public model As String = ""
    Public featureName As String = ""
    Public featureDefinition As String = ""
    Public isCellSubElement As Boolean = False
End Class

Public Class ruleExceptions
    Public name As String
    Public description As String
    Public level As String
    Public color As String
    Public weight As String
    Public linestyle As String
End Class


Public Class BRIRINIX_LevelRulesFileData
    ''' <summary>
    ''' Initialised on declaration, so a new instance starts with an empty list rather than Nothing;
    ''' RuleDataList below does the same.
    ''' </summary>
    Public LevelRuleData As New List(Of BRIRINIX_LevelRuleData)
End Class

Public Class BRIRINIX_LevelRuleData
    Public LevelName As String
    Public RuleFileName As String
    Public CriticalLevel As String
    Public isLegacy As Boolean
    Public RuleDataList As New List(Of BRIRINIX_RuleData)
End Class

Public Class BRIRINIX_RuleData
    Public RuleFile As String
    Public FileFormat As String
    Public Description As String
    Public IsCritical As Boolean
End Class

Public Class clsLayer
    Public layerName As String
    Public critical As String
    Public color As String
    Public linestyle As String
    Public linetype As String
    Public weight As String
    Public platform As String
    Public isLegacy As Boolean
End Class


Public Class Utilities

    Public Shared Function StripFilename(filename As String) As String
        Try
            ' The FileInfo constructor throws on an empty or malformed path, and the Catch below
            ' turns that into "".
            Dim filePartsFinfo As New System.IO.FileInfo(filename)
            Dim filePartsFilename As String = filePartsFinfo.FullName
            ' A name without an extension is split as given.
            If filePartsFinfo.Extension <> "" Then filePartsFilename = filePartsFinfo.FullName.Replace(filePartsFinfo.Extension, "")
            ' Splitting on both separators leaves the bare name as the last element for either
            ' slash style.
            Dim parts() As String = filePartsFilename.Split("\"c, "/"c)
            filename = parts(parts.Length - 1)
            ' Only a leading "b" or "B" followed by digits is generalized, ignoring case, so
            ' "b12plan03" becomes "B#plan03".
            Dim regexWithPrefix As String = System.Text.RegularExpressions.Regex.Replace(filename, "^b\d+", "B#", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' \z anchors at the true end, so only the final digits become "*", turning "B#plan03"
            ' into "B#plan*".
            Dim regexSuffix As String = System.Text.RegularExpressions.Regex.Replace(regexWithPrefix, "\d+\z", "*")
            ' Traced whole, "C:\dwg\B12plan03.dgn" gives "B12plan03", then "B#plan03", then
            ' "B#plan*".
            Return regexSuffix
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function GetLayoutName(ent As Object) As String
        Return String.Empty
    End Function

    Public Shared Function StripToBaseFilename(filename As String) As String
        ' "*" is removed first so a pattern from StripFilename can also be reduced.
        filename = filename.Replace("*", "")
        Try
            Dim filePartsFinfo As New System.IO.FileInfo(filename)
            ' The name is kept as given unless it has an extension, in which case FullName is
            ' used; only the last path element is kept either way.
            Dim filePartsFilename As String = filename
            ' A name without an extension is split as given.
            If filePartsFinfo.Extension IsNot Nothing AndAlso filePartsFinfo.Extension <> "" Then
                filePartsFilename = filePartsFinfo.FullName.Replace(filePartsFinfo.Extension, "")
            End If
            Dim parts() As String = filePartsFilename.Split("\"c, "/"c)
            filename = parts(parts.Length - 1)
            ' Unlike StripFilename, the sheet prefix is removed outright, so "B12plan03" becomes
            ' "plan03" here.
            Dim res As String = System.Text.RegularExpressions.Regex.Replace(filename, "^b\d+", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            ' An all-digit name such as "0042" keeps its digits, since stripping them would leave
            ' "".
            If IsNumeric(res) = False Then
                ' Trailing digits are dropped, so "plan03" becomes "plan". A pattern such as
                ' "B#plan*" from StripFilename loses "*" first but keeps "B#", because "^b\d+"
                ' needs a digit right after the b.
                res = System.Text.RegularExpressions.Regex.Replace(res, "\d+\z", "")
            End If
            Return res
        Catch ex As Exception
            ' Any failure, including a path FileInfo rejects, returns "", as in StripFilename.
            Return ""
        End Try
    End Function

End Class
