' Test helpers: one host for the whole run, with the add-in loaded from an install root that the run
' lays out as the host does, design files in the host stand-in's format, and Dialogs, which answers
' the message boxes and modal forms that a job opens so that no test waits on one.
Imports System.Collections.Generic
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Session
    ''' <summary>The install root; the add-in finds its data only under a lower-case path.</summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "qctests" & Process.GetCurrentProcess().Id)
    Private _addIn As Bentley.MicroStation.AddIn
    Private _work As Integer

    ''' <summary>Loads the add-in once (close check stopped), and gives a fresh folder for the test.</summary>
    Public Function Start() As String
        If _addIn Is Nothing Then
            Dim build As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."))
            Host.LayOut(build, Root)
            File.WriteAllText(Root & "/apps/uStnQCInspector/uStnQCInspector.ini", "[EnvironmentSettings]" & vbLf & "EnvironmentVersion=TEST1" & vbLf & "CloseDialogTime=1")
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, Function(sender, e) If(e.Name.StartsWith("uStnQCInspector,") AndAlso _addIn IsNot Nothing, _addIn.GetType().Assembly, Nothing)
            _addIn = Host.Start(Root)
            Keyin("QCINSPECTOR QCSTOP")
        End If
        _work += 1
        Return Directory.CreateDirectory(Root & "/work" & _work).FullName
    End Function

    Public ReadOnly Property App As Bentley.Interop.MicroStationDGN.Application
        Get
            Return Bentley.MicroStation.InteropServices.Utilities.ComApp
        End Get
    End Property

    Public Sub Keyin(line As String)
        Host.RunKeyin(line, "test")
    End Sub

    ''' <summary>Writes a design file with the sample levels and the given models, and returns its path.</summary>
    Public Function Dgn(fileName As String, ParamArray models As XElement()) As String
        Directory.CreateDirectory(Path.GetDirectoryName(fileName))
        Call <design major="8" minor="11" savedBy="jdoe">
                 <level name="RoadEdge" number="10"/>
                 <level name="RoadCenter" number="11"/>
                 <level name="RoadOld" number="12"/>
                 <level name="Alignment_pm" number="13"/>
                 <level name="TopoLine" number="20"/>
                 <level name="Junk" number="50"/>
                 <level name="Junk_pm" number="51"/>
                 <%= models %>
             </design>.Save(fileName)
        Return fileName
    End Function

    ''' <summary>A plan sheet in its discipline folder: four elements, one on a level the plan rule lacks and one breaking RoadEdge's by-level colour.</summary>
    Public Function PlanSheet(folder As String, Optional name As String = "B12plan03.dgn") As String
        Return Dgn(folder & "/roadway/" & name, Model("Default",
            <element type="Line" level="RoadEdge"/>,
            <element type="Line" level="RoadEdge" color="3"/>,
            <element type="Line" level="Junk" color="3" weight="1" style="0"/>,
            <element type="Arc" level="RoadCenter" color="2"/>))
    End Function

    ''' <summary>A model named name holding the given elements.</summary>
    Public Function Model(name As String, ParamArray elements As XElement()) As XElement
        Return <model name=<%= name %>><%= elements %></model>
    End Function

    ''' <summary>ScanFile's result (a clsFileError: no add-in type may stand in a signature that test discovery reads).</summary>
    Public Function Scan(fileName As String, Optional detail As Boolean = True) As Object
        Return KeyinCommands.ScanFile(fileName, New Dictionary(Of String, clsEntityErrorList), detail, False, False, New List(Of String))
    End Function

    ''' <summary>A written report's lines, joined by vbLf.</summary>
    Public Function Report(fileName As String) As String
        Return String.Join(vbLf, File.ReadAllLines(fileName))
    End Function

    ''' <summary>A grid's rows, each its shown columns' values joined by "|".</summary>
    Public Function Rows(grid As DataGridView) As String()
        Return grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) String.Join("|", Enumerable.Range(0, grid.ColumnCount).Select(Function(i) r.Cells(i).Value))).ToArray()
    End Function

    Public Function OpenForms(Of T As Form)() As List(Of T)
        Return System.Windows.Forms.Application.OpenForms.OfType(Of T)().ToList()
    End Function

    Public Sub CloseForms()
        For Each form In OpenForms(Of Form)()
            form.Close()
        Next
        System.Windows.Forms.Application.DoEvents()
    End Sub
End Module

''' <summary>
''' A test class run through the host: the add-in is loaded before a test method that names its
''' types is compiled, a design file is active, and the dialogs a test does not expect are answered,
''' so that it fails rather than waits.
''' </summary>
Public MustInherit Class HostTest
    Implements IDisposable
    Private ReadOnly _unexpected As Dialogs

    Protected Sub New()
        Dim folder As String = Start()
        App.OpenDesignFile(PlanSheet(folder))
        _unexpected = New Dialogs
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseForms()
        _unexpected.Dispose()
    End Sub
End Class

''' <summary>
''' While alive, and the newest alive, answers each message box (recording its text, clicking the
''' button named by answers in turn, else the first), records the message of each closing box, and
''' hands every other modal form to answerForm on its own thread.
''' </summary>
Public Class Dialogs
    Implements IDisposable
    Private Shared _newest As Dialogs
    Private ReadOnly _older As Dialogs = _newest
    Public ReadOnly Seen As New List(Of String)
    Private ReadOnly _answers As Queue(Of String)
    Private ReadOnly _answerForm As Action(Of Form)
    Private ReadOnly _handled As New HashSet(Of Form)
    Private ReadOnly _thread As Thread
    Private _stop As Boolean

    Public Sub New(Optional answerForm As Action(Of Form) = Nothing, Optional answers As String() = Nothing)
        _answerForm = answerForm
        _answers = New Queue(Of String)(If(answers, {}))
        _newest = Me
        _thread = New Thread(AddressOf Watch) With {.IsBackground = True}
        _thread.Start()
    End Sub

    Public ReadOnly Property Text As String
        Get
            SyncLock Seen
                Return String.Join(vbLf & "--" & vbLf, Seen)
            End SyncLock
        End Get
    End Property

    Private Sub Watch()
        Do Until _stop
            Thread.Sleep(40)
            If _newest IsNot Me Then Continue Do
            Dim forms As Form()
            Try
                forms = System.Windows.Forms.Application.OpenForms.Cast(Of Form)().ToArray()
            Catch ex As InvalidOperationException
                Continue Do
            End Try
            _handled.RemoveWhere(Function(f) Not forms.Contains(f) OrElse Not f.Visible)
            For Each form In forms.Where(Function(f) f.Visible AndAlso Not _handled.Contains(f))
                Dim kind = form.GetType()
                If kind.Name = "MessageBoxForm" Then
                    Dim message = CStr(kind.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form))
                    Dim buttons = CType(kind.GetField("buttons", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form), Button())
                    If buttons Is Nothing OrElse buttons.All(Function(b) b Is Nothing) Then Continue For
                    Dim wanted As String = If(_answers.Count > 0, _answers.Dequeue(), "")
                    Dim button = If(buttons.FirstOrDefault(Function(b) b IsNot Nothing AndAlso b.Text.Replace("&", "") = wanted), buttons.First(Function(b) b IsNot Nothing))
                    Record(message)
                    _handled.Add(form)
                    form.BeginInvoke(New Action(AddressOf button.PerformClick))
                ElseIf TypeOf form Is frmClosing Then
                    Record(CType(form, frmClosing).lblMessage.Text)
                    _handled.Add(form)
                ElseIf form.Modal AndAlso _answerForm IsNot Nothing Then
                    _handled.Add(form)
                    form.BeginInvoke(New Action(Sub() _answerForm(form)))
                End If
            Next
        Loop
    End Sub

    Private Sub Record(message As String)
        SyncLock Seen
            Seen.Add(message)
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _stop = True
        _thread.Join()
        _newest = _older
    End Sub
End Class
