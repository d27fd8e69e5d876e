' Stand-in for MicroStation (a CAD system that is not on these machines): the part of its
' Bentley.Interop.MicroStationDGN object model that the add-in calls. It is not MicroStation, and
' its design files are not DGN files but plain XML of this stand-in's own:
'
'   <design major="8" minor="11" savedBy="jdoe">          format version and last saved by
'     <level name="Road" number="10"/>                     the level table ("Default", 0, is implied)
'     <model name="Default" attachment="false">            attachment="true": an attached model
'       <element type="Line" level="Road" color="-1" weight="-1" style="ByLevel" hidden="false"
'                FeatureName="..." FeatureDefinition="..."/>
'       <element type="CellHeader" level="Road"> <element .../> </element>     a cell and its children
'     </model>
'   </design>
'
' type is an MsdElementType name without "msdElementType". A missing colour, weight or style is
' by level (-1, -1, "ByLevel"); one that is not a number cannot be read. An element whose level is
' not in the table has no level. Element IDs are given in file order when the file is read.
' Rewrite saves the file. A file opened for program stays open (a read handle on it) until Close.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq
Imports System.Xml.Linq

Namespace Bentley.Interop.MicroStationDGN

    Public Enum MsdElementType
        msdElementTypeCellHeader = 2
        msdElementTypeLine = 3
        msdElementTypeLineString = 4
        msdElementTypeShape = 6
        msdElementTypeTextNode = 7
        msdElementTypeCurve = 11
        msdElementTypeComplexString = 12
        msdElementTypeComplexShape = 14
        msdElementTypeEllipse = 15
        msdElementTypeArc = 16
        msdElementTypeText = 17
        msdElementTypeSurface = 18
        msdElementTypeSolid = 19
        msdElementTypePointString = 22
        msdElementTypeDimension = 33
        msdElementTypeSharedCellDefinition = 34
        msdElementTypeSharedCell = 35
        msdElementTypeMultiLine = 36
        msdElementTypeMeshHeader = 105
    End Enum

    Public Enum MsdStatusBarArea
        msdStatusBarAreaMiddle = 1
    End Enum

    Public Enum MsdV7Action
        msdV7ActionAsk = 0
    End Enum

    Public Structure DLong
        Public High As Integer
        Public Low As Integer
    End Structure

    Public Class Application
        Friend Shared Current As Application
        Friend ReadOnly Tcb As New Dictionary(Of String, String)
        Private _activeDesignFile As DesignFile

        Public ReadOnly Property ActiveDesignFile As DesignFile
            Get
                Return _activeDesignFile
            End Get
        End Property
        Public Property ActiveModelReference As ModelReference
        Public ReadOnly Property ActiveWorkspace As New Workspace
        Public ReadOnly Property CadInputQueue As New CadInputQueue
        Public ReadOnly Property CommandState As New CommandState
        Public ReadOnly Property MessageCenter As New MessageCenter
        Public ReadOnly Property ByLevelLineStyle As New LineStyle("ByLevel")

        ''' <summary>Reads the file first, then closes the active one and makes the new one active.</summary>
        Public Function OpenDesignFile(fileName As String, Optional openReadOnly As Boolean = False, Optional v7Action As MsdV7Action = MsdV7Action.msdV7ActionAsk) As DesignFile
            ' openReadOnly and v7Action are ignored in this stub, so every file loads the same
            ' way. MicroStation opens the file read-only when asked and uses v7Action to decide
            ' how to handle V7 files.
            Dim file As New DesignFile(fileName)
            CloseActive()
            _activeDesignFile = file
            ActiveModelReference = file.Models.List.FirstOrDefault()
            Console.WriteLine("Opened " & file.FullName)
            For Each addIn In Bentley.MicroStation.AddIn.Loaded.ToArray()
                addIn.RaiseNewDesignFile(Bentley.MicroStation.AddIn.NewDesignFileEventArgs.When.AfterOpen)
            Next
            Return file
        End Function

        ''' <summary>Reads a file without making it active and keeps it open; throws when it cannot be read.</summary>
        Public Function OpenDesignFileForProgram(fileName As String, Optional openReadOnly As Boolean = False) As DesignFile
            Dim file As New DesignFile(fileName)
            ' openReadOnly is ignored. The handle is always opened for reading with ReadWrite
            ' sharing, and Rewrite can still save the file, unlike MicroStation, which honours a
            ' read-only open.
            file.Handle = New System.IO.FileStream(file.FullName, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
            Return file
        End Function

        Friend Sub CloseActive()
            If _activeDesignFile Is Nothing Then Return
            For Each addIn In Bentley.MicroStation.AddIn.Loaded.ToArray()
                addIn.RaiseNewDesignFile(Bentley.MicroStation.AddIn.NewDesignFileEventArgs.When.BeforeClose)
            Next
            Console.WriteLine("Closed " & _activeDesignFile.FullName)
            _activeDesignFile = Nothing
            ActiveModelReference = Nothing
        End Sub

        Public Sub ShowTempMessage(area As MsdStatusBarArea, message As String, Optional detail As String = Nothing)
            ' Only message reaches the console. area and detail are ignored, whereas MicroStation
            ' shows the text in the chosen status bar area.
            Console.WriteLine("Temp: " & message)
        End Sub

        Public Function CreatePropertyHandler(element As Element) As PropertyHandler
            Return New PropertyHandler(element)
        End Function

        ''' <summary>Answers the tcb fields the host keeps: current_command, command_class, command_source.</summary>
        Public Function GetCExpressionValue(expression As String) As Object
            ' Only tcb fields already in the dictionary can be answered; any other expression
            ' throws KeyNotFoundException. MicroStation evaluates general C expressions.
            Return Tcb(expression.Replace("tcb->", ""))
        End Function

        Public Sub Quit()
            System.Windows.Forms.Application.Exit()
        End Sub
    End Class

    Public Class Workspace
        ''' <summary>The host's configuration variables are the process environment.</summary>
        Public Function ConfigurationVariableValue(name As String, Optional expand As Boolean = True) As String
            ' expand is ignored and the variable is returned exactly as the environment holds it.
            ' MicroStation expands nested variable references when expand is True.
            Return If(Environment.GetEnvironmentVariable(name), "")
        End Function
    End Class

    Public Class CadInputQueue
        Public Sub SendKeyin(keyin As String)
            ' The key-in runs at once and finishes before SendKeyin returns. MicroStation queues
            ' it and runs it only after control returns from the current command.
            Host.RunKeyin(keyin, "queue")
        End Sub
    End Class

    Public Class CommandState
        ''' <summary>The stand-in's design files hold no element dependencies, so there is nothing to update.</summary>
        Public Sub UpdateElementDependencyState()
        End Sub
    End Class

    Public Class MessageCenter
        Public WriteOnly Property StatusMessage As String
            Set(value As String)
                ' Written to the console, not shown in a status bar as in MicroStation.
                Console.WriteLine("Status: " & value)
            End Set
        End Property
    End Class

    Public Class PropertyHandler
        Private ReadOnly _element As Element
        Private _value As String

        Friend Sub New(element As Element)
            _element = element
        End Sub

        Public Function SelectByAccessString(accessString As String) As Boolean
            _value = _element.X.Attribute(accessString)?.Value
            Return _value IsNot Nothing
        End Function

        Public Function GetValue() As Object
            Return _value
        End Function
    End Class

    Public Class DesignFile
        Private ReadOnly _doc As XDocument
        Public ReadOnly Property FullName As String
        Public ReadOnly Property Models As New ModelReferences
        Public ReadOnly Property Levels As New Levels

        Friend Sub New(fileName As String)
            FullName = System.IO.Path.GetFullPath(fileName)
            _doc = XDocument.Load(FullName)
            Levels.List.Add(New Level("Default", 0))
            For Each x In _doc.Root.<level>
                Levels.List.Add(New Level(x.@name, CInt(x.@number)))
            Next
            Dim id As Integer = 0
            For Each x In _doc.Root.<model>
                Dim model As New ModelReference(Me, x)
                Models.List.Add(model)
                model.Elements.AddRange(ReadElements(x, model, id))
            Next
        End Sub

        Private Shared Function ReadElements(parent As XElement, model As ModelReference, ByRef id As Integer) As List(Of Element)
            Dim result As New List(Of Element)
            For Each x In parent.<element>
                id += 1
                Dim e As Element = If(x.@type = "CellHeader", New CellElement, New Element)
                e.Init(x, model, id)
                If TypeOf e Is CellElement Then CType(e, CellElement).Children = ReadElements(x, model, id)
                result.Add(e)
            Next
            Return result
        End Function

        Public ReadOnly Property Name As String
            Get
                Return System.IO.Path.GetFileName(FullName)
            End Get
        End Property
        Public ReadOnly Property Path As String
            Get
                Return System.IO.Path.GetDirectoryName(FullName)
            End Get
        End Property
        Public ReadOnly Property FormatMajorVersion As Integer
            Get
                Return CInt(_doc.Root.@major)
            End Get
        End Property
        Public ReadOnly Property FormatMinorVersion As Integer
            Get
                Return CInt(_doc.Root.@minor)
            End Get
        End Property
        Public ReadOnly Property LastSavedBy As String
            Get
                Return _doc.Root.@savedBy
            End Get
        End Property

        Friend Handle As System.IO.Stream

        Public Sub Close()
            Handle?.Dispose()
            Handle = Nothing
            If Application.Current.ActiveDesignFile Is Me Then Application.Current.CloseActive()
        End Sub

        Friend Sub Save()
            _doc.Save(FullName)
        End Sub
    End Class

    Public Class ModelReferences
        Implements IEnumerable
        Friend ReadOnly List As New List(Of ModelReference)

        Public Function Item(name As String) As ModelReference
            ' Only a name is accepted, and a missing one throws from First. MicroStation's Item
            ' also takes an index.
            Return List.First(Function(m) String.Equals(m.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    Public Class ModelReference
        Private ReadOnly _x As XElement
        Friend ReadOnly Elements As New List(Of Element)
        Public ReadOnly Property DesignFile As DesignFile

        Friend Sub New(file As DesignFile, x As XElement)
            DesignFile = file
            _x = x
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _x.@name
            End Get
        End Property
        Public ReadOnly Property IsAttachment As Boolean
            Get
                Return _x.@attachment = "true"
            End Get
        End Property
        Public ReadOnly Property Levels As Levels
            Get
                Return DesignFile.Levels
            End Get
        End Property

        Public Function Scan(criteria As ElementScanCriteria) As ElementEnumerator
            Return New ElementEnumerator(Elements.Where(Function(e) (criteria.Types Is Nothing OrElse criteria.Types.Contains(e.Type)) AndAlso Not (criteria.OnlyVisible AndAlso e.X.@hidden = "true")).ToList())
        End Function

        Public Sub Activate()
            Application.Current.ActiveModelReference = Me
        End Sub
    End Class

    Public Class Levels
        Friend ReadOnly List As New List(Of Level)

        Public Function Find(name As String, Optional after As Object = Nothing) As Level
            ' after is ignored and the first match by name is returned, whereas MicroStation uses
            ' it to search past a given level.
            Return List.FirstOrDefault(Function(l) String.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function FindByNumber(number As Integer) As Level
            Return List.FirstOrDefault(Function(l) l.Number = number)
        End Function
    End Class

    Public Class Level
        Public ReadOnly Property Name As String
        Public ReadOnly Property Number As Integer

        Friend Sub New(name As String, number As Integer)
            Me.Name = name
            Me.Number = number
        End Sub
    End Class

    Public Class LineStyle
        Public ReadOnly Property Name As String

        Friend Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class ElementScanCriteria
        Friend Types As HashSet(Of MsdElementType)
        Friend OnlyVisible As Boolean

        Public Sub Reset()
            Types = Nothing
            OnlyVisible = False
        End Sub

        Public Sub ExcludeAllTypes()
            Types = New HashSet(Of MsdElementType)
        End Sub

        Public Sub IncludeOnlyVisible()
            OnlyVisible = True
        End Sub

        Public Sub IncludeType(type As MsdElementType)
            If Types IsNot Nothing Then Types.Add(type)
        End Sub
    End Class

    Public Class ElementScanCriteriaClass
        Inherits ElementScanCriteria
    End Class

    Public Class ElementEnumerator
        Private ReadOnly _elements As List(Of Element)
        Private _index As Integer = -1

        Friend Sub New(elements As List(Of Element))
            _elements = elements
        End Sub

        Public Function MoveNext() As Boolean
            _index += 1
            Return _index < _elements.Count
        End Function

        Public ReadOnly Property Current As Element
            Get
                Return _elements(_index)
            End Get
        End Property

        Public Sub Reset()
            _index = -1
        End Sub
    End Class

    Public Class Element
        Friend X As XElement
        Private _model As ModelReference
        Private _id As DLong

        Friend Sub Init(x As XElement, model As ModelReference, id As Integer)
            Me.X = x
            _model = model
            _id.Low = id
        End Sub

        Public ReadOnly Property ID As DLong
            Get
                Return _id
            End Get
        End Property
        Public ReadOnly Property Type As MsdElementType
            Get
                Return [Enum].Parse(GetType(MsdElementType), "msdElementType" & X.@type, True)
            End Get
        End Property
        ''' <summary>Shared cell definitions are the only non-graphical type the stand-in knows.</summary>
        Public ReadOnly Property IsGraphical As Boolean
            Get
                Return Type <> MsdElementType.msdElementTypeSharedCellDefinition
            End Get
        End Property
        Public ReadOnly Property IsCellElement As Boolean
            Get
                Return Type = MsdElementType.msdElementTypeCellHeader OrElse Type = MsdElementType.msdElementTypeSharedCell
            End Get
        End Property
        Public ReadOnly Property IsFromAttachment As Boolean
            Get
                Return _model.IsAttachment
            End Get
        End Property
        Public ReadOnly Property ModelReference As ModelReference
            Get
                Return _model
            End Get
        End Property
        Public Property Level As Level
            Get
                Return _model.DesignFile.Levels.Find(X.@level)
            End Get
            Set(value As Level)
                X.@level = value?.Name
            End Set
        End Property
        Public Property Color As Integer
            Get
                Return CInt(If(X.@color, "-1"))
            End Get
            Set(value As Integer)
                X.@color = value.ToString()
            End Set
        End Property
        Public Property LineWeight As Integer
            Get
                Return CInt(If(X.@weight, "-1"))
            End Get
            Set(value As Integer)
                X.@weight = value.ToString()
            End Set
        End Property
        Public Property LineStyle As LineStyle
            Get
                Return New LineStyle(If(X.@style, "ByLevel"))
            End Get
            Set(value As LineStyle)
                X.@style = value.Name
            End Set
        End Property

        Public Sub Rewrite()
            _model.DesignFile.Save()
        End Sub
    End Class

    Public Class CellElement
        Inherits Element
        Friend Children As List(Of Element)

        Public Function GetSubElements() As ElementEnumerator
            Return New ElementEnumerator(Children)
        End Function
    End Class

End Namespace
