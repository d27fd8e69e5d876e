' A MicroStation add-in that runs a quick QC check on the active design file before it closes, and
' records whether the CADD standards XML files exist. The constructor stores the add-in and COM
' application in shared fields, looks for the standards XML beside the installed assembly, and
' reads CloseDialogTime from an ini file and then a workspace variable. Run registers filecloser
' with NewDesignFileEvent through AddHandlerCmd, and DropHandler removes it. On BeforeClose,
' filecloser calls KeyinCommands.QCQuick unless suppressFileCloseCheck is set. On AfterOpen, it
' checks a fixed standards path again.
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports Bentley.MicroStation
Imports Bentley.MicroStation.InteropServices
Imports Bentley.Interop.MicroStationDGN
Imports Bentley.MicroStation.AddIn

<Bentley.MicroStation.AddInAttribute(MdlTaskID:="uStnQCInspector", KeyinTree:="uStnQCInspector.keyins")>
Public Class uStnQCInspector
    Inherits Bentley.MicroStation.AddIn

    <DllImport("user32.dll", EntryPoint:="FindWindow", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function FindWindow(
    ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
        ' pinvoke declaration for FindWindow Win32 function
        ' used to obtain a window object's HANDLE value
    End Function

    Public Shared s_App As uStnQCInspector
    Public Shared m_AddIn As AddIn
    Public Shared m_App As Bentley.Interop.MicroStationDGN.Application
    Public Shared QCYear As String = "current"
    Public Shared restarted As Boolean = False
    ''' <summary>
    ''' Set to True by the constructor when CloseDialogTime resolves to 0. While True, filecloser
    ''' skips the before-close QC call.
    ''' </summary>
    Public Shared suppressFileCloseCheck As Boolean = False
    Public Shared currentfilename As String = ""
    Public Shared datagridopen As Boolean = False
    ''' <summary>
    ''' Only ever set to True in this class: by the constructor and by filecloser on AfterOpen when
    ''' both XML files exist.
    ''' </summary>
    Public Shared validRuleFile As Boolean = False
    Public Shared passFailPercentage As Integer = 90
    Public Shared hasQCProjectRun As Boolean = False
    Public Shared dlgPt As System.Drawing.Point
    Public Shared checkClosingFile As Boolean
    Public Shared EnvironmentVersion As String
    Public Shared CloseDialogTime As Integer
    Public Shared keyCommands As KeyinCommands
    ''' <summary>
    ''' Starts True in the constructor. filecloser flips it only in its restarted branch, so there a
    ''' QC call happens on every second close event.
    ''' </summary>
    Public Shared fileCloseFlag As Boolean
    Public Shared Function GetApp() As uStnQCInspector
        Return uStnQCInspector.s_App
    End Function

    ''' <summary>
    ''' Reads InteropServices.Utilities.ComApp on each call, the same object the constructor stores
    ''' in m_App.
    ''' </summary>
    Public Shared Function GetComApp() As Bentley.Interop.MicroStationDGN.Application
        Return InteropServices.Utilities.ComApp
    End Function

    Protected Overrides Sub OnUnloading(ByVal eventArgs As Bentley.MicroStation.AddIn.UnloadingEventArgs)
        MyBase.OnUnloading(eventArgs)
    End Sub

    ''' <summary>
    ''' Shows three message boxes with the current command, command class and command source from
    ''' the tcb C expression. The returned string is always empty.
    ''' </summary>
    Function commandSource() As String
        MsgBox(m_App.GetCExpressionValue("tcb->current_command"))
        MsgBox(m_App.GetCExpressionValue("tcb->command_class"))
        MsgBox(m_App.GetCExpressionValue("tcb->command_source"))
        Return ""
    End Function

    Sub filecloser(ByVal sender As Object, ByVal e As NewDesignFileEventArgs)
        restarted = False
        ' Before a close, QCQuick gets the active file's full name. The check works on m_App, so
        ' it needs the constructor to have run.
        If e.WhenCode = NewDesignFileEventArgs.When.BeforeClose Then
            If Not suppressFileCloseCheck Then
                If Not restarted Then
                    If e.WhenCode = NewDesignFileEventArgs.When.BeforeClose Then
                        Call KeyinCommands.QCQuick(m_App.ActiveDesignFile.FullName, False, True)
                    End If
                Else
                    If e.WhenCode = NewDesignFileEventArgs.When.BeforeClose And fileCloseFlag Then
                        Call KeyinCommands.QCQuick(m_App.ActiveDesignFile.FullName, False, True)
                        fileCloseFlag = False
                    ElseIf e.WhenCode = NewDesignFileEventArgs.When.BeforeClose And Not fileCloseFlag Then
                        fileCloseFlag = True
                    End If
                End If
            End If
        End If
        ' The wait cursor covers the whole handler. The Finally restores the default cursor even
        ' when an exception reaches the outer Catch.
        Try
            Cursor.Current = Cursors.WaitCursor
            ' After an open, this checks the fixed standards path rather than the
            ' assembly-relative path used by the constructor. A missing file leaves validRuleFile
            ' at whatever it was before.
            If e.WhenCode = NewDesignFileEventArgs.When.AfterOpen Then
                Dim ssXMLFile = "C:\FDOTSS10\StandardsData\CADDStandards.xml"
                Dim ssXMLLookupFile = "C:\FDOTSS10\StandardsData\CADDStandardsLookup.xml"
                Try
                    Dim ssXMLFileInfo As New System.IO.FileInfo(ssXMLFile)
                    Dim ssXMLLookupFileInfo As New System.IO.FileInfo(ssXMLLookupFile)
                    If ssXMLFileInfo.Exists AndAlso ssXMLLookupFileInfo.Exists Then
                        validRuleFile = True
                    End If
                Catch exc As Exception
                    MessageBox.Show("Standards xml data files cannot be found")
                End Try

            End If
        Catch exc As Exception
            MsgBox("Error in file open/close event: " & exc.Message)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    Sub DropHandler()
        ' RemoveHandler removes one registration of this delegate.
        RemoveHandler NewDesignFileEvent, AddressOf Me.filecloser
    End Sub

    Sub AddHandlerCmd()
        ' Each call adds another registration, so calling it twice makes filecloser, and the QC
        ' check, run twice per event.
        AddHandler NewDesignFileEvent, AddressOf Me.filecloser
    End Sub

    ''' <summary>
    ''' Returns the first line of data\qcyear.txt, or an empty string when the path has no backslash
    ''' past index 0, the file is missing, or any exception occurs. The ByRef argument is not
    ''' changed here.
    ''' </summary>
    Public Shared Function returnQCYear(ByRef filename As String, Optional ByVal incomingFolder As Boolean = False) As String
        Dim currentFolder As System.IO.DirectoryInfo
        Dim dataFolder As System.IO.DirectoryInfo
        'dgn properties to read qc year
        If filename.LastIndexOf("\") <= 0 Then Return ""
        Dim parentFolderName As String
        If incomingFolder Then
            ' With incomingFolder the argument is taken as a folder, so data is looked for
            ' directly inside it. Otherwise the folder is the file's directory, and data is looked
            ' for as its sibling.
            parentFolderName = filename
        Else
            parentFolderName = filename.Substring(0, filename.LastIndexOf("\"))
        End If
        Try
            currentFolder = New System.IO.DirectoryInfo(parentFolderName)
            While Not currentFolder.FullName = ""
                If incomingFolder Then
                    ' Folder mode example: C:\proj becomes C:\proj\data. File mode example:
                    ' C:\proj\dgn\a.dgn gives folder C:\proj\dgn, whose parent yields
                    ' C:\proj\data.
                    dataFolder = New System.IO.DirectoryInfo(currentFolder.FullName() & "\data")
                Else
                    dataFolder = New System.IO.DirectoryInfo(currentFolder.Parent.FullName() & "\data")
                End If
                currentFolder = currentFolder.Parent
                ' If the file's directory is a root, Parent is Nothing and the previous line
                ' throws. The Catch below then turns that into an empty result.
                If Not currentFolder Is Nothing AndAlso dataFolder.Exists Then
                    Dim qcyearFile As String = dataFolder.FullName & "\qcyear.txt"
                    Dim fi As System.IO.FileInfo = New System.IO.FileInfo(qcyearFile)
                    If fi.Exists Then
                        Using sr As New System.IO.StreamReader(qcyearFile)
                            ' ReadLine returns Nothing for an empty qcyear.txt, so callers can get
                            ' Nothing as well as a year string.
                            Dim readyear As String = sr.ReadLine()
                            Return readyear
                        End Using
                    Else
                        Bentley.MicroStation.Application.MessageCenter.ShowInfoMessage("QC Year: current", "QC Year Rules applied: current to file" & filename, False)
                        Return ""
                    End If
                End If
                ' This Return ends the first pass of the loop, so only one data folder is ever
                ' examined.
                Return ""
            End While

        Catch ex As Exception

        End Try
        Return ""

    End Function

    Public Sub New(ByVal mdlDesc As IntPtr)
        MyBase.New(mdlDesc)
        ' Shared fields are filled here, so GetApp and filecloser depend on the add-in having been
        ' constructed.
        s_App = Me
        m_App = InteropServices.Utilities.ComApp
        fileCloseFlag = True

        Dim rulePath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        Dim standardsXML As String = rulePath.ToLower().Replace("apps\ustnqcinspector\ustnqcinspector.dll", String.Empty) & "standardsData\CADDStandards.xml"
        Dim lookupXML As String = rulePath.ToLower().Replace("apps\ustnqcinspector\ustnqcinspector.dll", String.Empty) & "standardsData\CADDStandardsLookup.xml"
        Dim ssXMLFileInfo As New System.IO.FileInfo(standardsXML)
        Dim ssXMLLookupFileInfo As New System.IO.FileInfo(lookupXML)
        Try
            If ssXMLFileInfo.Exists AndAlso ssXMLLookupFileInfo.Exists Then
                validRuleFile = True
            End If
        Catch exc As Exception
            MessageBox.Show("Standards xml data files cannot be found")
        End Try

        If validRuleFile Then
            Bentley.MicroStation.Application.MessageCenter.ShowInfoMessage("Loading QC Rules", "QC Inspector Loading Rules", False)
            Try
                If validRuleFile Then
                    ' The default of 2 applies when neither the ini nor the workspace supplies a
                    ' numeric value.
                    CloseDialogTime = 2
                    ' The ini sits next to the dll with the same base name. The path keeps its
                    ' original case because rulePath itself is not lowercased.
                    Dim iniLoc As String = rulePath.Replace(".dll", ".ini")
                    Dim fi As System.IO.FileInfo = New System.IO.FileInfo(iniLoc)
                    If fi.Exists Then
                        Dim myIni As IniFile = New IniFile(iniLoc)
                        ' Without the ini, EnvironmentVersion falls back to the same "FDOTSS10"
                        ' default the ini lookup uses.
                        EnvironmentVersion = myIni.GetString("EnvironmentSettings", "EnvironmentVersion", "FDOTSS10")
                        ' The ini value is a string. As with the workspace variable below, only
                        ' a numeric one is converted to Integer and assigned to CloseDialogTime.
                        Dim iniCloseTime As String = myIni.GetString("EnvironmentSettings", "CloseDialogTime", "2")
                        If IsNumeric(iniCloseTime) Then CloseDialogTime = iniCloseTime
                    Else
                        EnvironmentVersion = "FDOTSS10"
                    End If
                    Try
                        ' The workspace variable is read after the ini, so a numeric
                        ' QCInspectorCloseTime overrides the ini value. A lookup failure is
                        ' swallowed and keeps the earlier value.
                        Dim configStr As String = m_App.ActiveWorkspace.ConfigurationVariableValue("QCInspectorCloseTime", False)
                        If IsNumeric(configStr) Then
                            CloseDialogTime = configStr
                        End If
                    Catch exc As Exception

                    End Try
                    ' A close time of 0 turns off the before-close QC check for the session.
                    If CloseDialogTime = 0 Then
                        suppressFileCloseCheck = True
                    End If
                    Try
                        Cursor.Current = Cursors.WaitCursor
                        Cursor.Current = Cursors.Default
                    Catch exc As Exception
                        Cursor.Current = Cursors.Default
                    End Try

                Else
                    MsgBox("Rule file: " & standardsXML & " not found" & vbCrLf & "QC checking disabled")
                    Bentley.MicroStation.Application.MessageCenter.ShowInfoMessage("QC Rules Failed", "Rule file: " & standardsXML & " not found" & vbCrLf & "QC checking disabled", False)
                End If
            Catch exc As Exception

            End Try
        Else
            MsgBox("Unable to read rule file at : " & standardsXML & vbLf & "Check that file exists at this location")
        End If
    End Sub

    ''' <summary>
    ''' Produces two uppercase hex digits per byte, with a dash before every fourth byte after the
    ''' first. For example, bytes 1,2,3,4,255 give "01020304-FF". A null array is caught and returns
    ''' an empty string.
    ''' </summary>
    Public Function ToHexString(ByVal bytes() As Byte) As String
        Dim strTemp As String
        Dim intCount As Integer

        Dim strReturn As String = ""
        Try
            For intCount = 0 To bytes.Length - 1
                If intCount >= 4 And intCount Mod 4 = 0 Then
                    strReturn = strReturn & "-"
                End If
                strTemp = Hex(bytes(intCount))
                If Len(strTemp) = 1 Then
                    strReturn = strReturn & "0" & strTemp
                Else
                    strReturn = strReturn & strTemp
                End If
            Next
        Catch ex As Exception

        End Try
        Return strReturn
    End Function

    Public Shared Sub SaveToDisk(ByVal resourceName As String, ByVal fileName As String)
        'Read the file from the embedded resources and save it to disk
        Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        For Each res As String In assembly.GetManifestResourceNames()
            ' Matching is a case-insensitive substring test, so the first resource whose name
            ' contains resourceName wins. The loop then stops even if its stream was Nothing.
            If res.ToLower().IndexOf(resourceName.ToLower()) <> -1 Then
                Using input As System.IO.Stream = assembly.GetManifestResourceStream(res)
                    If Not input Is Nothing Then
                        Using reader As New System.IO.BinaryReader(input)
                            Dim bytes As Byte() = reader.ReadBytes(input.Length)
                            ' FileMode.Create overwrites an existing file. When no resource
                            ' matches, nothing is written.
                            Using output As New System.IO.FileStream(fileName, System.IO.FileMode.Create)
                                Using writer As New System.IO.BinaryWriter(output)
                                    writer.Write(bytes)
                                End Using
                            End Using
                        End Using
                    End If
                End Using
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' The load command reaches this override. It hooks file events and returns 0 without looking
    ''' at the command line.
    ''' </summary>
    Protected Overrides Function Run(commandLine As String()) As Integer
        AddHandlerCmd()
        Return 0
    End Function

End Class
