''' <summary>
''' Reads an ini file of [section] headers and key=value lines. Names are compared without regard
''' to case, and lines starting with ";" are comments.
''' </summary>
Public Class IniFile
    Private ReadOnly _values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal path As String)
        Dim section As String = ""
        For Each rawLine As String In System.IO.File.ReadAllLines(path)
            Dim line As String = rawLine.Trim()
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                section = line.Substring(1, line.Length - 2).Trim()
            ElseIf line.Contains("=") AndAlso Not line.StartsWith(";") Then
                _values(section & "|" & line.Substring(0, line.IndexOf("=")).Trim()) = line.Substring(line.IndexOf("=") + 1).Trim()
            End If
        Next
    End Sub

    Public Function GetString(ByVal section As String, ByVal key As String, ByVal defaultValue As String) As String
        Dim value As String = Nothing
        If _values.TryGetValue(section & "|" & key, value) Then
            Return value
        End If
        Return defaultValue
    End Function
End Class
