' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices entities), written from GarbeRen's callers:
' the entities our code makes and reads, with their geometry, extents and TransformBy.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Class Line
        Inherits Entity

        Friend _start As Point3d
        Friend _end As Point3d

        Public Sub New()
        End Sub

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            _start = pointer1
            _end = pointer2
        End Sub

        ''' <summary>
        ''' StartPoint and EndPoint have no setter in this stub, unlike AutoCAD's Line, whose ends
        ''' can be set; here a line's ends change only through TransformBy or the Friend fields.
        ''' </summary>
        Public ReadOnly Property StartPoint As Point3d
            Get
                Return _start
            End Get
        End Property

        Public ReadOnly Property EndPoint As Point3d
            Get
                Return _end
            End Get
        End Property

        ''' <summary>The angle of the line in the XY plane, 0 to 2 pi.</summary>
        Public ReadOnly Property Angle As Double
            Get
                Return AngleOf(_end.X - _start.X, _end.Y - _start.Y)
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return _start.DistanceTo(_end)
            End Get
        End Property

        Protected Friend Overrides Function ExtentsPoints() As IEnumerable(Of Point3d)
            Return {_start, _end}
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            _start = transform.Apply(_start)
            _end = transform.Apply(_end)
        End Sub
    End Class

    Public Class Circle
        Inherits Entity

        Friend _center As Point3d
        Friend _normal As Vector3d = Vector3d.ZAxis
        Friend _radius As Double

        Public Sub New()
        End Sub

        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            _center = center
            _normal = normal
            _radius = radius
        End Sub

        Public Property Center As Point3d
            Get
                Return _center
            End Get
            Set(value As Point3d)
                _center = value
            End Set
        End Property

        Public Property Radius As Double
            Get
                Return _radius
            End Get
            Set(value As Double)
                _radius = value
            End Set
        End Property

        Protected Friend Overrides Function ExtentsPoints() As IEnumerable(Of Point3d)
            ' This box is the square around the center in the XY plane, whatever _normal is,
            ' unlike AutoCAD, whose extents of a tilted circle follow its plane; e.g. radius 2
            ' about (5,5,0) gives (3,3,0) to (7,7,0).
            Return {_center - New Vector3d(_radius, _radius, 0), _center + New Vector3d(_radius, _radius, 0)}
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            _center = transform.Apply(_center)
            _normal = transform.Apply(_normal).GetNormal()
            _radius *= transform.ScaleFactor
        End Sub
    End Class

    ''' <summary>An arc in the XY plane, counter-clockwise from StartAngle to EndAngle.</summary>
    Public Class Arc
        Inherits Entity

        Friend _center As Point3d
        Friend _radius As Double
        Friend _startAngle As Double
        Friend _endAngle As Double

        Public Sub New()
        End Sub

        Public Sub New(center As Point3d, radius As Double, startAngle As Double, endAngle As Double)
            _center = center
            _radius = radius
            _startAngle = startAngle
            _endAngle = endAngle
        End Sub

        ''' <summary>
        ''' Center and Radius have no setter in this stub, and StartPoint and EndPoint below are
        ''' Friend, unlike AutoCAD's Arc, where center and radius can be set and the end points are
        ''' public.
        ''' </summary>
        Public ReadOnly Property Center As Point3d
            Get
                Return _center
            End Get
        End Property

        Public ReadOnly Property Radius As Double
            Get
                Return _radius
            End Get
        End Property

        Private ReadOnly Property Sweep As Double
            Get
                Dim s = _endAngle - _startAngle
                While s < 0
                    s += 2 * Math.PI
                End While
                Return s
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return _radius * Sweep
            End Get
        End Property

        Private Function PointAt(a As Double) As Point3d
            Return _center + New Vector3d(_radius * Math.Cos(a), _radius * Math.Sin(a), 0)
        End Function

        Friend ReadOnly Property StartPoint As Point3d
            Get
                Return PointAt(_startAngle)
            End Get
        End Property

        Friend ReadOnly Property EndPoint As Point3d
            Get
                Return PointAt(_endAngle)
            End Get
        End Property

        Protected Friend Overrides Function ExtentsPoints() As IEnumerable(Of Point3d)
            Dim pts As New List(Of Point3d) From {StartPoint, EndPoint}
            For k = 0 To 3
                Dim a = k * Math.PI / 2
                Dim d = a - _startAngle
                While d < 0
                    d += 2 * Math.PI
                End While
                If d <= Sweep Then pts.Add(PointAt(a))
            Next
            Return pts
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim s = transform.Apply(StartPoint), e = transform.Apply(EndPoint)
            _center = transform.Apply(_center)
            _radius *= transform.ScaleFactor
            If transform.IsMirroring Then
                Dim t = s : s = e : e = t
            End If
            _startAngle = AngleOf(s.X - _center.X, s.Y - _center.Y)
            _endAngle = AngleOf(e.X - _center.X, e.Y - _center.Y)
        End Sub
    End Class

    ''' <summary>A lightweight polyline: 2D vertices at an elevation (straight segments: our code adds no bulges).</summary>
    Public Class Polyline
        Inherits Entity

        Friend _points As New List(Of Point2d)
        Friend _closed As Boolean
        Friend _elevation As Double

        ''' <summary>
        ''' Only the point is kept: bulge, startWidth and endWidth are ignored in this stub, unlike
        ''' AutoCAD, which stores them for each vertex, so arc segments and widths given here are
        ''' lost.
        ''' </summary>
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            _points.Insert(index, pt)
        End Sub

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return _points.Count
            End Get
        End Property

        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return _points(index)
        End Function

        Public Property Closed As Boolean
            Get
                Return _closed
            End Get
            Set(value As Boolean)
                _closed = value
            End Set
        End Property

        Public Property Elevation As Double
            Get
                Return _elevation
            End Get
            Set(value As Double)
                _elevation = value
            End Set
        End Property

        ''' <summary>The enclosed area (shoelace formula, the last vertex joined to the first).</summary>
        Public ReadOnly Property Area As Double
            Get
                Dim n = _points.Count
                Dim a As Double = 0
                For i = 0 To n - 1
                    Dim p = _points(i), q = _points((i + 1) Mod n)
                    a += p.X * q.Y - q.X * p.Y
                Next
                Return Math.Abs(a / 2)
            End Get
        End Property

        Protected Friend Overrides Function ExtentsPoints() As IEnumerable(Of Point3d)
            Return _points.Select(Function(p) New Point3d(p.X, p.Y, _elevation)).ToList()
        End Function

        ''' <summary>Moves the vertices (the polyline stays flat, at the elevation its vertices are moved to).</summary>
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim z = _elevation
            For i = 0 To _points.Count - 1
                Dim p = transform.Apply(New Point3d(_points(i).X, _points(i).Y, z))
                _points(i) = New Point2d(p.X, p.Y)
                _elevation = p.Z
            Next
        End Sub

        Friend Overrides Sub CloneFields()
            _points = New List(Of Point2d)(_points)
        End Sub
    End Class

    Public Class DBText
        Inherits Entity

        Friend _position As Point3d
        Friend _alignmentPoint As Point3d
        Friend _height As Double = 0.2
        Friend _rotation As Double
        Friend _text As String = ""
        Friend _styleId As ObjectId

        Public Property Position As Point3d
            Get
                Return _position
            End Get
            Set(value As Point3d)
                _position = value
            End Set
        End Property

        Public Property AlignmentPoint As Point3d
            Get
                Return _alignmentPoint
            End Get
            Set(value As Point3d)
                _alignmentPoint = value
            End Set
        End Property

        Public Property Height As Double
            Get
                Return _height
            End Get
            Set(value As Double)
                _height = value
            End Set
        End Property

        Public Property Rotation As Double
            Get
                Return _rotation
            End Get
            Set(value As Double)
                _rotation = value
            End Set
        End Property

        Public Property TextString As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value
            End Set
        End Property

        Public Property TextStyleId As ObjectId
            Get
                Return _styleId
            End Get
            Set(value As ObjectId)
                _styleId = value
            End Set
        End Property

        Friend _justify As AttachmentPoint = AttachmentPoint.BottomLeft

        Public Property Justify As AttachmentPoint
            Get
                Return _justify
            End Get
            Set(value As AttachmentPoint)
                _justify = value
            End Set
        End Property

        ''' <summary>The text's box, taking each character as wide as 0.8 of the height.</summary>
        Protected Friend Overrides Function ExtentsPoints() As IEnumerable(Of Point3d)
            ' Unlike AutoCAD, which measures the glyphs of the style's font, this box ignores the
            ' style and Justify and always starts at Position; e.g. "ABC" at height 0.2 and
            ' rotation 0 spans Position to Position + (0.48, 0.2).
            Dim w = _height * 0.8 * Math.Max(1, _text.Length)
            Dim u As New Vector3d(Math.Cos(_rotation), Math.Sin(_rotation), 0)
            Dim v As New Vector3d(-Math.Sin(_rotation), Math.Cos(_rotation), 0)
            Return {_position, _position + u * w, _position + v * _height, _position + u * w + v * _height}
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim dir = transform.Apply(New Vector3d(Math.Cos(_rotation), Math.Sin(_rotation), 0))
            _position = transform.Apply(_position)
            _alignmentPoint = transform.Apply(_alignmentPoint)
            _height *= transform.ScaleFactor
            _rotation = AngleOf(dir.X, dir.Y)
        End Sub
    End Class

    Public Class MText
        Inherits Entity

        Friend _location As Point3d
        Friend _textHeight As Double = 0.2
        Friend _rotation As Double
        Friend _contents As String = ""
        Friend _styleId As ObjectId

        Public Property Location As Point3d
            Get
                Return _location
            End Get
            Set(value As Point3d)
                _location = value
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

        Public Property Rotation As Double
            Get
                Return _rotation
            End Get
            Set(value As Double)
                _rotation = value
            End Set
        End Property

        Public Property Contents As String
            Get
                Return _contents
            End Get
            Set(value As String)
                _contents = value
            End Set
        End Property

        Public Property TextStyleId As ObjectId
            Get
                Return _styleId
            End Get
            Set(value As ObjectId)
                _styleId = value
            End Set
        End Property

        Friend _attachment As AttachmentPoint = AttachmentPoint.TopLeft
        Friend _backgroundFill As Boolean
        Friend _useBackgroundColor As Boolean

        Public Property Attachment As AttachmentPoint
            Get
                Return _attachment
            End Get
            Set(value As AttachmentPoint)
                _attachment = value
            End Set
        End Property

        Public Property BackgroundFill As Boolean
            Get
                Return _backgroundFill
            End Get
            Set(value As Boolean)
                _backgroundFill = value
            End Set
        End Property

        Public Property UseBackgroundColor As Boolean
            Get
                Return _useBackgroundColor
            End Get
            Set(value As Boolean)
                _useBackgroundColor = value
            End Set
        End Property

        ''' <summary>Lines split at "\P" or line breaks; each character taken as wide as 0.8 of the height, box hanging from Location.</summary>
        Protected Friend Overrides Function ExtentsPoints() As IEnumerable(Of Point3d)
            Dim lines = _contents.Replace("\P", vbLf).Split(ChrW(10))
            ' Location is always the top-left corner of the box here, whatever Attachment says,
            ' unlike AutoCAD, where Attachment picks which point of the box Location is; e.g. two
            ' lines at height 0.2 give a box 0.6 high below Location.
            Dim w = _textHeight * 0.8 * Math.Max(1, lines.Max(Function(l) l.Length))
            Dim h = _textHeight * 1.5 * lines.Length
            Dim u As New Vector3d(Math.Cos(_rotation), Math.Sin(_rotation), 0)
            Dim v As New Vector3d(-Math.Sin(_rotation), Math.Cos(_rotation), 0)
            Return {_location, _location + u * w, _location - v * h, _location + u * w - v * h}
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim dir = transform.Apply(New Vector3d(Math.Cos(_rotation), Math.Sin(_rotation), 0))
            _location = transform.Apply(_location)
            _textHeight *= transform.ScaleFactor
            _rotation = AngleOf(dir.X, dir.Y)
        End Sub
    End Class

    Public Class Layout
        Inherits DBObject

        Friend _layoutName As String = ""
        Friend _tabOrder As Integer
        Friend _btrId As ObjectId

        Public Property LayoutName As String
            Get
                Return _layoutName
            End Get
            Set(value As String)
                _layoutName = value
            End Set
        End Property

        Friend Property TabOrder As Integer
            Get
                Return _tabOrder
            End Get
            Set(value As Integer)
                _tabOrder = value
            End Set
        End Property

        Public Property BlockTableRecordId As ObjectId
            Get
                Return _btrId
            End Get
            Set(value As ObjectId)
                _btrId = value
            End Set
        End Property

        Public ReadOnly Property ModelType As Boolean
            Get
                Return String.Equals(_layoutName, "Model", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
    End Class

    ''' <summary>An insert of a block: position, rotation and scale; its attributes.</summary>
    Public Class BlockReference
        Inherits Entity

        Friend _position As Point3d
        Friend _blockTableRecord As ObjectId
        Friend _rotation As Double
        Friend _scale As Double = 1
        Friend _attributes As New List(Of ObjectId)

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            _position = position
            _blockTableRecord = blockTableRecord
        End Sub

        Public Property Position As Point3d
            Get
                Return _position
            End Get
            Set(value As Point3d)
                _position = value
            End Set
        End Property

        Public Property Rotation As Double
            Get
                Return _rotation
            End Get
            Set(value As Double)
                _rotation = value
            End Set
        End Property

        Public Property BlockTableRecord As ObjectId
            Get
                Return _blockTableRecord
            End Get
            Set(value As ObjectId)
                _blockTableRecord = value
            End Set
        End Property

        ''' <summary>The block this insert shows; the stand-in has no dynamic blocks, so it is BlockTableRecord.</summary>
        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                Return _blockTableRecord
            End Get
        End Property

        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return DirectCast(_blockTableRecord.Target, BlockTableRecord).IsDynamicBlock
            End Get
        End Property

        Public ReadOnly Property DynamicBlockReferencePropertyCollection As DynamicBlockReferencePropertyCollection
            Get
                ' Each call returns a new empty collection in this stub, unlike AutoCAD, which
                ' returns the insert's dynamic properties, so anything added to it is not kept.
                Return New DynamicBlockReferencePropertyCollection()
            End Get
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(_attributes.Where(Function(id) Not id.IsErased))
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return DirectCast(_blockTableRecord.Target, BlockTableRecord).Name
            End Get
        End Property

        ''' <summary>From the block's local coordinates to the drawing's.</summary>
        Friend ReadOnly Property BlockTransform As Matrix3d
            Get
                Dim origin = DirectCast(_blockTableRecord.Target, BlockTableRecord).Origin
                Return Matrix3d.Displacement(_position - Point3d.Origin) *
                       Matrix3d.Rotation(_rotation, Vector3d.ZAxis, Point3d.Origin) *
                       Matrix3d.Scaling(_scale, Point3d.Origin) *
                       Matrix3d.Displacement(Point3d.Origin - origin)
            End Get
        End Property

        ''' <summary>The block's entities' extents placed by BlockTransform; the insertion point alone for an empty block.</summary>
        Protected Friend Overrides Function ExtentsPoints() As IEnumerable(Of Point3d)
            Dim pts As New List(Of Point3d)
            Dim m = BlockTransform
            For Each oid In DirectCast(_blockTableRecord.Target, BlockTableRecord)
                Dim e = TryCast(oid.Target, Entity)
                If e Is Nothing OrElse Not e.ExtentsPoints().Any() Then Continue For
                Dim x = e.GeometricExtents
                x.TransformBy(m)
                pts.Add(x.MinPoint)
                pts.Add(x.MaxPoint)
            Next
            If pts.Count = 0 Then pts.Add(_position)
            Return pts
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim dir = transform.Apply(New Vector3d(Math.Cos(_rotation), Math.Sin(_rotation), 0))
            _position = transform.Apply(_position)
            _scale *= transform.ScaleFactor
            _rotation = AngleOf(dir.X, dir.Y)
            For Each oid In _attributes
                DirectCast(oid.Target, Entity).TransformBy(transform)
            Next
        End Sub

        Friend Overrides Sub CloneFields()
            _attributes = New List(Of ObjectId)
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Class AttributeCollection
        Implements IEnumerable(Of ObjectId)

        Private ReadOnly _ids As List(Of ObjectId)

        Friend Sub New(ids As IEnumerable(Of ObjectId))
            _ids = ids.ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _ids.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return _ids.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>An attribute of a block reference: a tagged text.</summary>
    Public Class AttributeReference
        Inherits DBText

        Friend _tag As String = ""

        Public Property Tag As String
            Get
                Return _tag
            End Get
            Set(value As String)
                _tag = value
            End Set
        End Property
    End Class

    Public Class DynamicBlockReferenceProperty
        Public ReadOnly Property PropertyName As String
        Public Property Value As Object
        Public ReadOnly Property [ReadOnly] As Boolean
        Public ReadOnly Property PropertyTypeCode As Short
        Public Function GetAllowedValues() As Object()
            ' Always an empty array in this stub; AutoCAD lists the values that a constrained
            ' dynamic property may take.
            Return New Object() {}
        End Function
    End Class

    Public Class DynamicBlockReferencePropertyCollection
        Inherits System.Collections.ObjectModel.Collection(Of DynamicBlockReferenceProperty)
    End Class

End Namespace
