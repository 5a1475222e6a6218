' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices annotation entities), written from
' GarbeRen's callers: multileaders, leaders, rotated dimensions, construction lines and hatches.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' Most annotation entities here keep their geometry in Friend fields. Through ExtentsPoints
    ''' they supply the points that make up their extents. TransformBy maps those points, and for
    ''' the multileader also its dogleg vectors and its label. CloneFields gives a copy its own
    ''' lists, so moving a mirrored copy leaves the source unchanged.
    ''' </summary>
    Public Enum AnnotativeStates
        [False] = 1
        [True] = 2
    End Enum

    Public Enum AttachmentPoint
        TopLeft = 1
        TopCenter = 2
        MiddleLeft = 4
        MiddleCenter = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCenter = 8
    End Enum

    Public Enum LeaderType
        StraightLeader = 1
    End Enum

    Public Enum ContentType
        MTextContent = 2
    End Enum

    Public Enum TextAlignmentType
        LeftAlignment = 0
        RightAlignment = 2
    End Enum

    Public Enum TextAttachmentType
        AttachmentMiddleOfTop = 9
    End Enum

    Public Enum LeaderDirectionType
        LeftLeader = 1
        RightLeader = 2
    End Enum

    Public Enum HatchPatternType
        PreDefined = 1
    End Enum

    ''' <summary>One line of a multileader: the cluster it belongs to and its vertices, arrow end first.</summary>
    Friend Class MLeaderLine
        Friend LeaderIndex As Integer
        Friend Vertices As New List(Of Point3d)
    End Class

    ''' <summary>A multileader: leader lines to one MText label.</summary>
    Public Class MLeader
        Inherits Entity

        Friend _style As ObjectId
        Friend _leaderLineType As LeaderType = LeaderType.StraightLeader
        Friend _contentType As ContentType = ContentType.MTextContent
        Friend _mtext As MText
        Friend _leaderCount As Integer
        Friend _lines As New List(Of MLeaderLine)
        Friend _doglegs As New List(Of Vector3d)
        Friend _arrowSize As Double = 0.18
        Friend _doglegLength As Double = 0.36
        Friend _enableLanding As Boolean = True
        Friend _landingGap As Double = 0.09
        Friend _scale As Double = 1
        Friend _textAlignmentType As TextAlignmentType
        Friend _textHeight As Double = 0.18
        Friend _leftAttachment As TextAttachmentType
        Friend _rightAttachment As TextAttachmentType

        Public Property MLeaderStyle As ObjectId
            Get
                Return _style
            End Get
            Set(value As ObjectId)
                _style = value
            End Set
        End Property

        Public Property LeaderLineType As LeaderType
            Get
                Return _leaderLineType
            End Get
            Set(value As LeaderType)
                _leaderLineType = value
            End Set
        End Property

        Public Property ContentType As ContentType
            Get
                Return _contentType
            End Get
            Set(value As ContentType)
                _contentType = value
            End Set
        End Property

        ''' <summary>The label; the multileader keeps its own copy.</summary>
        Public Property MText As MText
            Get
                Return _mtext
            End Get
            Set(value As MText)
                _mtext = If(value Is Nothing, Nothing, DirectCast(value.Clone(), MText))
            End Set
        End Property

        Public Function AddLeader() As Integer
            _leaderCount += 1
            _doglegs.Add(Vector3d.XAxis)
            Return _leaderCount - 1
        End Function

        Public Function AddLeaderLine(leaderIndex As Integer) As Integer
            _lines.Add(New MLeaderLine() With {.LeaderIndex = leaderIndex})
            Return _lines.Count - 1
        End Function

        Public Sub AddFirstVertex(leaderLineIndex As Integer, point As Point3d)
            _lines(leaderLineIndex).Vertices.Insert(0, point)
        End Sub

        Public Sub AddLastVertex(leaderLineIndex As Integer, point As Point3d)
            _lines(leaderLineIndex).Vertices.Add(point)
        End Sub

        Public Sub SetDogleg(leaderIndex As Integer, vector As Vector3d)
            _doglegs(leaderIndex) = vector
        End Sub

        Public Property ArrowSize As Double
            Get
                Return _arrowSize
            End Get
            Set(value As Double)
                _arrowSize = value
            End Set
        End Property

        Public Property DoglegLength As Double
            Get
                Return _doglegLength
            End Get
            Set(value As Double)
                _doglegLength = value
            End Set
        End Property

        Public Property EnableLanding As Boolean
            Get
                Return _enableLanding
            End Get
            Set(value As Boolean)
                _enableLanding = value
            End Set
        End Property

        Public Property LandingGap As Double
            Get
                Return _landingGap
            End Get
            Set(value As Double)
                _landingGap = value
            End Set
        End Property

        Public Property Scale As Double
            Get
                Return _scale
            End Get
            Set(value As Double)
                _scale = value
            End Set
        End Property

        Public Property TextAlignmentType As TextAlignmentType
            Get
                Return _textAlignmentType
            End Get
            Set(value As TextAlignmentType)
                _textAlignmentType = value
            End Set
        End Property

        Public Property TextHeight As Double
            Get
                Return _textHeight
            End Get
            Set(value As Double)
                _textHeight = value
            End Set
        End Property

        Public Sub SetTextAttachmentType(type As TextAttachmentType, direction As LeaderDirectionType)
            If direction = LeaderDirectionType.LeftLeader Then _leftAttachment = type Else _rightAttachment = type
        End Sub

        Protected Friend Overrides Function ExtentsPoints() As IEnumerable(Of Point3d)
            Dim pts As New List(Of Point3d)
            For Each l In _lines
                pts.AddRange(l.Vertices)
            Next
            If _mtext IsNot Nothing Then pts.AddRange(_mtext.ExtentsPoints())
            Return pts
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            For Each l In _lines
                For i = 0 To l.Vertices.Count - 1
                    l.Vertices(i) = transform.Apply(l.Vertices(i))
                Next
            Next
            For i = 0 To _doglegs.Count - 1
                _doglegs(i) = transform.Apply(_doglegs(i))
            Next
            If _mtext IsNot Nothing Then _mtext.TransformBy(transform)
        End Sub

        Friend Overrides Sub CloneFields()
            _lines = _lines.Select(Function(l) New MLeaderLine() With {.LeaderIndex = l.LeaderIndex, .Vertices = New List(Of Point3d)(l.Vertices)}).ToList()
            _doglegs = New List(Of Vector3d)(_doglegs)
            If _mtext IsNot Nothing Then _mtext = DirectCast(_mtext.Clone(), MText)
        End Sub
    End Class

    ''' <summary>A leader through its vertices.</summary>
    Public Class Leader
        Inherits Entity

        Friend _vertices As New List(Of Point3d)
        Friend _hasArrowHead As Boolean
        Friend _isSplined As Boolean

        Public Sub AppendVertex(pt As Point3d)
            _vertices.Add(pt)
        End Sub

        Public Property HasArrowHead As Boolean
            Get
                Return _hasArrowHead
            End Get
            Set(value As Boolean)
                _hasArrowHead = value
            End Set
        End Property

        Public Property IsSplined As Boolean
            Get
                Return _isSplined
            End Get
            Set(value As Boolean)
                _isSplined = value
            End Set
        End Property

        Protected Friend Overrides Function ExtentsPoints() As IEnumerable(Of Point3d)
            Return _vertices.ToList()
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            For i = 0 To _vertices.Count - 1
                _vertices(i) = transform.Apply(_vertices(i))
            Next
        End Sub

        Friend Overrides Sub CloneFields()
            _vertices = New List(Of Point3d)(_vertices)
        End Sub
    End Class

    ''' <summary>A linear dimension measured along the rotation angle; the dimension line passes through DimLinePoint.</summary>
    Public Class RotatedDimension
        Inherits Entity

        Friend _rotation As Double
        Friend _xLine1 As Point3d
        Friend _xLine2 As Point3d
        Friend _dimLinePoint As Point3d
        Friend _text As String
        Friend _dimStyle As ObjectId

        Public Sub New(rotation As Double, xLine1Point As Point3d, xLine2Point As Point3d, dimLinePoint As Point3d, dimensionText As String, dimensionStyle As ObjectId)
            _rotation = rotation
            _xLine1 = xLine1Point
            _xLine2 = xLine2Point
            _dimLinePoint = dimLinePoint
            _text = dimensionText
            _dimStyle = dimensionStyle
        End Sub

        Private Function OnDimLine(p As Point3d) As Point3d
            Dim u As New Vector3d(Math.Cos(_rotation), Math.Sin(_rotation), 0)
            Return _dimLinePoint + u * (p - _dimLinePoint).DotProduct(u)
        End Function

        ''' <summary>The middle of the dimension line between the two extension lines.</summary>
        Public ReadOnly Property TextPosition As Point3d
            Get
                ' In this stub the text position is always worked out as the midpoint of the
                ' extension points projected onto the dimension line, and it cannot be set. In
                ' AutoCAD, Dimension.TextPosition can also be set.
                Dim a = OnDimLine(_xLine1), b = OnDimLine(_xLine2)
                Return New Point3d((a.X + b.X) / 2, (a.Y + b.Y) / 2, (a.Z + b.Z) / 2)
            End Get
        End Property

        Protected Friend Overrides Function ExtentsPoints() As IEnumerable(Of Point3d)
            Return {_xLine1, _xLine2, OnDimLine(_xLine1), OnDimLine(_xLine2)}
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim dir = transform.Apply(New Vector3d(Math.Cos(_rotation), Math.Sin(_rotation), 0))
            _xLine1 = transform.Apply(_xLine1)
            _xLine2 = transform.Apply(_xLine2)
            _dimLinePoint = transform.Apply(_dimLinePoint)
            _rotation = AngleOf(dir.X, dir.Y)
        End Sub
    End Class

    ''' <summary>An endless construction line through BasePoint and SecondPoint; it has no extents.</summary>
    Public Class Xline
        Inherits Entity

        Friend _basePoint As Point3d
        Friend _secondPoint As Point3d = New Point3d(1, 0, 0)

        Public Property BasePoint As Point3d
            Get
                Return _basePoint
            End Get
            Set(value As Point3d)
                _basePoint = value
            End Set
        End Property

        Public Property SecondPoint As Point3d
            Get
                Return _secondPoint
            End Get
            Set(value As Point3d)
                _secondPoint = value
            End Set
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            _basePoint = transform.Apply(_basePoint)
            _secondPoint = transform.Apply(_secondPoint)
        End Sub
    End Class

    ''' <summary>A hatch: its pattern (the stand-in keeps no boundary).</summary>
    Public Class Hatch
        Inherits Entity

        Friend _patternType As HatchPatternType = HatchPatternType.PreDefined
        Friend _patternName As String = "SOLID"

        Public ReadOnly Property PatternType As HatchPatternType
            Get
                Return _patternType
            End Get
        End Property

        Public ReadOnly Property PatternName As String
            Get
                Return _patternName
            End Get
        End Property

        Public Sub SetHatchPattern(patType As HatchPatternType, name As String)
            _patternType = patType
            _patternName = name
        End Sub
    End Class

End Namespace
