Namespace QCReport

    ''' <summary>
    ''' WriteQCReportFile prints only numEntriesString and description from this entry. The
    ''' exception's own name is the key it is stored under in _ExceptionList, not a field here.
    ''' </summary>
    Public Class _ExceptionEntry
        Public description As String
        Public numEntries As Integer
        Public numEntriesString As String
    End Class

    Public Class QCReportItem
        Public _DesignFilename As String
        Public _QCStatus As String
        Public _ComplianceString As String
        Public _Rule As String
        Public _LastModifiedUser As String
        Public _LastModifiedDate As String
        Public _HashCodeString As String
        ''' <summary>
        ''' Keyed by exception name, and the key is printed as the first column of each exception
        ''' line. When the dictionary is empty, the whole "Exceptions:" block is left out for that
        ''' item.
        ''' </summary>
        Public _ExceptionList As New Dictionary(Of String, _ExceptionEntry)
    End Class

    ''' <summary>
    ''' The plain text status report: the header lines, then for each design file its lines and its
    ''' exceptions.
    ''' </summary>
    Public Class QCReportFile
        Public _QCReportFilename As String
        Public _StatusHeader As String
        Public _ReportDate As String
        Public _ReportUser As String
        Public _QCItems As List(Of QCReportItem)

        ''' <summary>
        ''' The header fields and _QCItems must be set first; a Nothing _QCItems throws when the
        ''' loop starts.
        ''' </summary>
        Public Sub WriteQCReportFile(ByVal filename As String)
            ' Kept so that GenerateReportHashcode hashes the same file that was just written.
            _QCReportFilename = filename
            ' This StreamWriter constructor creates or overwrites the file and writes UTF-8
            ' without a byte order mark. Writing the same data again therefore gives the same
            ' bytes and the same hash.
            Using writer As New System.IO.StreamWriter(filename)
                writer.WriteLine(_StatusHeader)
                writer.WriteLine(_ReportDate)
                writer.WriteLine(_ReportUser)
                For Each item As QCReportItem In _QCItems
                    ' A blank line opens each item's block, so the header and every block are
                    ' separated.
                    writer.WriteLine()
                    writer.WriteLine(item._DesignFilename)
                    writer.WriteLine(item._QCStatus)
                    writer.WriteLine(item._ComplianceString)
                    writer.WriteLine(item._Rule)
                    writer.WriteLine(item._LastModifiedUser)
                    writer.WriteLine(item._LastModifiedDate)
                    If item._ExceptionList.Count > 0 Then
                        writer.WriteLine("Exceptions:")
                        For Each entry As KeyValuePair(Of String, _ExceptionEntry) In item._ExceptionList
                            ' For example, key "A" with numEntriesString "3" and description "d"
                            ' is written as "    A    Occurrences: 3    d".
                            writer.WriteLine("    " & entry.Key & "    Occurrences: " & entry.Value.numEntriesString & "    " & entry.Value.description)
                        Next
                    End If
                    ' The item's hash string is always the last line of its block, after any
                    ' exceptions.
                    writer.WriteLine(item._HashCodeString)
                Next
            End Using
        End Sub

        ''' <summary>The SHA-1 of the written report, grouped as ToHexString gives it.</summary>
        Public Function GenerateReportHashcode() As String
            ' Reads the whole file back, so WriteQCReportFile must have run and closed it (its
            ' Using ends) before this call. The hash covers every byte as written, including each
            ' item's hash line.
            Using sha As New System.Security.Cryptography.SHA1CryptoServiceProvider
                Return GetApp().ToHexString(sha.ComputeHash(System.IO.File.ReadAllBytes(_QCReportFilename)))
            End Using
        End Function
    End Class

End Namespace
