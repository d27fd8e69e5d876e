' Stand-in for the standards library (FDOT.CADD.Standards and FDOT.CADD.Common), which no package
' registry serves: the members the add-in calls, over two data files in a plain XML form of this
' stand-in's own, read from the install root's standardsData folder (<root>\standardsData):
'
'   CADDStandards.xml        <levels>
'                              <level name="Road" number="10" rule="plan" byLevelColor="true"
'                                     byLevelWeight="false" byLevelLineStyle="false" inactive="false"/>
'                            </levels>
'   CADDStandardsLookup.xml  <files>
'                              <file pattern="B#plan*" rule="plan" folder="roadway" critical="true"/>
'                            </files>
'
' A level belongs to the rule named in it. A file pattern is compared with a file name without
' regard to case: "B#" stands for "B" and a sheet number, "*" for any rest. folder is the
' discipline folder a file of that pattern must sit in. A missing flag is false.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace FDOT.CADD.Standards.Domain
    Public Class MsLevelData
        Public Property LevelName As String
        Public Property LevelNumber As String
        Public Property IsByLevelColor As Boolean
        Public Property IsByLevelWeight As Boolean
        Public Property IsByLevelLineStyle As Boolean
        Public Property Inactive As Boolean
        Friend Rule As String = ""
    End Class
End Namespace

Namespace FDOT.CADD.Standards
    Public NotInheritable Class Utilities
        Public Shared Function GetExecutionPath() As String
            Return Path.GetDirectoryName(GetType(Utilities).Assembly.Location.Replace("\", "/"))
        End Function

        Private Shared ReadOnly Loaded As New Dictionary(Of String, XElement)

        ''' <summary>A data file of the install root (two folders up from apps\uStnQCInspector), read once.</summary>
        Friend Shared Function Data(name As String) As XElement
            If Not Loaded.ContainsKey(name) Then
                Loaded(name) = XDocument.Load(Path.Combine(GetExecutionPath(), "..", "..", "standardsData", name)).Root
            End If
            Return Loaded(name)
        End Function
    End Class

    Public NotInheritable Class Levels
        Private Shared Function All() As IEnumerable(Of Domain.MsLevelData)
            Return From x In Utilities.Data("CADDStandards.xml").<level>
                   Select New Domain.MsLevelData With {.LevelName = x.@name, .LevelNumber = x.@number, .Rule = x.@rule,
                       .IsByLevelColor = x.@byLevelColor = "true", .IsByLevelWeight = x.@byLevelWeight = "true",
                       .IsByLevelLineStyle = x.@byLevelLineStyle = "true", .Inactive = x.@inactive = "true"}
        End Function

        ''' <summary>The levels of the rule that the file name falls under; none when it falls under none.</summary>
        Public Shared Function GetMsLevelsByFileName(fileName As String, includeInactive As Boolean) As List(Of Domain.MsLevelData)
            Dim rule As String = Files.GetRuleName(fileName)
            Return All().Where(Function(l) rule <> "" AndAlso String.Equals(l.Rule, rule, StringComparison.OrdinalIgnoreCase) AndAlso (includeInactive OrElse Not l.Inactive)).ToList()
        End Function

        ''' <summary>The standard level of that name; a name the standards do not hold gives a level that is not inactive.</summary>
        Public Shared Function GetLevel(levelName As String) As Domain.MsLevelData
            Return If(All().FirstOrDefault(Function(l) String.Equals(l.LevelName, levelName, StringComparison.OrdinalIgnoreCase)),
                      New Domain.MsLevelData With {.LevelName = levelName})
        End Function
    End Class

    Public NotInheritable Class Files
        Private Shared Function Patterns() As IEnumerable(Of XElement)
            Return Utilities.Data("CADDStandardsLookup.xml").<file>
        End Function

        Private Shared Function Matches(pattern As String, fileName As String) As Boolean
            Dim expression As String = "^" & Regex.Escape(pattern.ToLower()).Replace("b\#", "b\d+").Replace("\*", ".*") & "$"
            Return Regex.IsMatch(fileName.ToLower(), expression)
        End Function

        ''' <summary>The pattern that the file name matches, "" when none.</summary>
        Public Shared Function GetFileMask(fileName As String) As String
            Return If(Patterns().FirstOrDefault(Function(p) Matches(p.@pattern, fileName))?.@pattern, "")
        End Function

        ''' <summary>The rule of a pattern, or of the pattern a file name matches; "" when none.</summary>
        Public Shared Function GetRuleName(name As String) As String
            Return If(Patterns().FirstOrDefault(Function(p) String.Equals(p.@pattern, name, StringComparison.OrdinalIgnoreCase) OrElse Matches(p.@pattern, name))?.@rule, "")
        End Function

        Public Shared Function IsCriticalFile(pattern As String) As Boolean
            Return Patterns().Any(Function(p) String.Equals(p.@pattern, pattern, StringComparison.OrdinalIgnoreCase) AndAlso p.@critical = "true")
        End Function

        ''' <summary>Whether the file sits in the discipline folder that its pattern names.</summary>
        Public Shared Function IsFileInCorrectDirectory(fullPath As String) As Boolean
            Dim parts As String() = fullPath.Split("/"c, "\"c)
            Dim file As XElement = Patterns().FirstOrDefault(Function(p) Matches(p.@pattern, parts.Last()))
            Return file IsNot Nothing AndAlso parts.Length > 1 AndAlso String.Equals(parts(parts.Length - 2), file.@folder, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class
End Namespace

Namespace FDOT.CADD.Common
    Public NotInheritable Class Utilities
        ''' <summary>The SHA-1 of the file's bytes, a dash before every fourth byte after the first: "0A1B2C3D-4E…".</summary>
        Public Shared Function GetFormattedSHA1HashCode(fileName As String) As String
            Dim hash As Byte() = Security.Cryptography.SHA1.Create().ComputeHash(File.ReadAllBytes(fileName))
            Dim text As New Text.StringBuilder
            For i As Integer = 0 To hash.Length - 1
                If i > 0 AndAlso i Mod 4 = 0 Then text.Append("-")
                text.Append(hash(i).ToString("X2"))
            Next
            Return text.ToString()
        End Function
    End Class
End Namespace
