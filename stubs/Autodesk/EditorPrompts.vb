' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.EditorInput: prompt options and results, selection
' sets and filters, jigs), written from GarbeRen's callers.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

#Region "Options"

    Public Class KeywordCollection
        Friend ReadOnly Names As New List(Of String)
        Public Sub Add(globalName As String)
            Names.Add(globalName)
        End Sub
    End Class

    Public MustInherit Class PromptOptions
        Protected Sub New(message As String)
            Me.Message = message
        End Sub
        Public Property Message As String
        Public ReadOnly Property Keywords As New KeywordCollection()
    End Class

    Public Class PromptPointOptions
        Inherits PromptOptions
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptCornerOptions
        Inherits PromptPointOptions
        Public Sub New(message As String, basePoint As Point3d)
            ' basePoint is ignored and not kept, unlike AutoCAD, which stores it as the BasePoint
            ' the corner is measured from.
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptStringOptions
        Inherits PromptOptions
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        ''' <summary>A reply is one whole input line here, spaces and all.</summary>
        Public Property AllowSpaces As Boolean
    End Class

    Public Class PromptEntityOptions
        Inherits PromptOptions

        Private ReadOnly _allowed As New List(Of Tuple(Of Type, Boolean))

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property AllowObjectOnLockedLayer As Boolean = True

        Friend Property RejectMessage As String = ""

        Public Sub SetRejectMessage(message As String)
            RejectMessage = message
        End Sub

        ''' <summary>Only entities of the type (exactly, or derived from it) are taken.</summary>
        Public Sub AddAllowedClass(type As Type, exactMatch As Boolean)
            ' The class is added even when SetRejectMessage has not been called, unlike AutoCAD,
            ' which throws if AddAllowedClass comes before a reject message is set.
            _allowed.Add(Tuple.Create(type, exactMatch))
        End Sub

        Friend Function Allows(e As Entity) As Boolean
            If _allowed.Count = 0 Then Return True
            Return _allowed.Any(Function(a) If(a.Item2, e.GetType() Is a.Item1, a.Item1.IsInstanceOfType(e)))
        End Function
    End Class

    Public Class PromptSelectionOptions
        Inherits PromptOptions
        Public Sub New()
            MyBase.New("Select objects")
        End Sub
        Public Property RejectObjectsOnLockedLayers As Boolean
    End Class

#End Region

#Region "Results"

    Public Class PromptResult
        Friend Sub New(status As PromptStatus)
            Me.Status = status
        End Sub
        Public ReadOnly Property Status As PromptStatus
        Public Property StringResult As String = ""
    End Class

    Public Class PromptPointResult
        Inherits PromptResult
        Friend Sub New(status As PromptStatus)
            MyBase.New(status)
        End Sub
        Public Property Value As Point3d
    End Class

    Public Class PromptEntityResult
        Inherits PromptResult
        Friend Sub New(status As PromptStatus)
            MyBase.New(status)
        End Sub
        Public Property ObjectId As ObjectId
    End Class

    Public Class PromptSelectionResult
        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status
            Me.Value = value
        End Sub
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet
    End Class

#End Region

#Region "Selection"

    Public Class SelectedObject
        Friend Sub New(id As ObjectId)
            ObjectId = id
        End Sub
        Public ReadOnly Property ObjectId As ObjectId
    End Class

    Public Class SelectionSet
        Implements IEnumerable

        Private ReadOnly _items As List(Of SelectedObject)

        Friend Sub New(ids As IEnumerable(Of ObjectId))
            _items = ids.Select(Function(id) New SelectedObject(id)).ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As SelectedObject
            Get
                Return _items(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    ''' <summary>Keeps the objects whose type (code 0: DXF names, comma separated) and layer (code 8) are listed.</summary>
    Public Class SelectionFilter
        Private ReadOnly _values As TypedValue()

        Public Sub New(value As TypedValue())
            _values = value
        End Sub

        Friend Function Accepts(e As Entity) As Boolean
            For Each tv In _values
                Dim names = CStr(tv.Value).Split(","c).Select(Function(n) n.Trim())
                ' Only codes 0 and 8 are checked here, and names must match whole, ignoring case.
                ' Every other group code is skipped, and no wildcards or logical operators are
                ' applied. AutoCAD's selection filters take wildcard patterns, other group codes
                ' and operator groups.
                Select Case tv.TypeCode
                    Case DxfCode.Start
                        If Not names.Contains(e.ObjectId.ObjectClass.DxfName, StringComparer.OrdinalIgnoreCase) Then Return False
                    Case 8 ' layer name
                        If Not names.Contains(e.Layer, StringComparer.OrdinalIgnoreCase) Then Return False
                End Select
            Next
            Return True
        End Function
    End Class

#End Region

#Region "Jigs"

    Public Enum SamplerStatus
        OK = 0
        NoChange = 1
        Cancel = 2
    End Enum

    <Flags>
    Public Enum UserInputControls
        Accept3dCoordinates = &H80
        NullResponseAccepted = &H8
    End Enum

    Public Class JigPromptPointOptions
        Public Sub New()
        End Sub
        Public Property Message As String = ""
        Public Property UserInputControls As UserInputControls
    End Class

    ''' <summary>Hands the jig the replies of its drag.</summary>
    Public Class JigPrompts
        Private ReadOnly _ed As Editor
        Friend Sub New(ed As Editor)
            _ed = ed
        End Sub
        Friend Property LastResult As PromptResult
        Public Function AcquirePoint(options As JigPromptPointOptions) As PromptPointResult
            Dim r = _ed.AcquirePoint(options)
            LastResult = r
            Return r
        End Function
    End Class

    ''' <summary>A jig that draws itself: Editor.Drag samples it and has it draw.</summary>
    Public MustInherit Class DrawJig
        Protected Friend MustOverride Function Sampler(prompts As JigPrompts) As SamplerStatus
        Protected Friend MustOverride Function WorldDraw(draw As Autodesk.AutoCAD.GraphicsInterface.WorldDraw) As Boolean
    End Class

#End Region

End Namespace
