' Stands in for AutoCAD Architecture's .NET API (Autodesk.Aec.DatabaseServices, Autodesk.Aec.Arch.DatabaseServices,
' Autodesk.Aec.Structural.DatabaseServices), written from GarbeRen's callers: the architectural objects our code
' tests for, with their style, anchor and location, the styles and the style dictionaries.
Imports System.ComponentModel
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports AcDb = Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.Aec.DatabaseServices

    ''' <summary>An architectural object: placed at its location, drawn in its style, maybe anchored to another object.</summary>
    Public MustInherit Class Geo
        Inherits AcDb.Entity

        Friend _location As Point3d
        Friend _styleId As ObjectId
        Friend _anchorId As ObjectId

        <Category("Location")>
        Public Property Location As Point3d
            Get
                Return _location
            End Get
            Set(value As Point3d)
                ' This setter, like the others in these classes and the TransformBy overrides,
                ' writes the field without checking how the object was opened, unlike AutoCAD,
                ' where changing an object opened only for read throws eNotOpenForWrite.
                _location = value
            End Set
        End Property

        <Category("General")>
        Public Property StyleId As ObjectId
            Get
                Return _styleId
            End Get
            Set(value As ObjectId)
                _styleId = value
            End Set
        End Property

        ''' <summary>The object this one is anchored to; null when it is free.</summary>
        Public Property AnchorId As ObjectId
            Get
                Return _anchorId
            End Get
            Set(value As ObjectId)
                _anchorId = value
            End Set
        End Property

        Public Sub ReleaseAnchor()
            _anchorId = ObjectId.Null
        End Sub

        Protected Friend Overrides Function ExtentsPoints() As IEnumerable(Of Point3d)
            Return {_location}
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            _location = _location.TransformBy(transform)
        End Sub
    End Class

    ''' <summary>A named style of architectural objects.</summary>
    Public MustInherit Class StyleBase
        Inherits DBObject
        Friend _name As String = ""
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The styles of one kind in a drawing: the entries of the named objects dictionary's sub-dictionary
    ''' named "AEC_" and the style's class name ("AEC_WALLSTYLE").
    ''' </summary>
    Public MustInherit Class DictionaryStyles(Of T As StyleBase)
        Private ReadOnly _db As Database

        Protected Sub New(db As Database)
            _db = db
        End Sub

        Friend Shared ReadOnly Property DictionaryName As String
            Get
                Return "AEC_" & GetType(T).Name.ToUpperInvariant()
            End Get
        End Property

        Public ReadOnly Property Records As ObjectIdCollection
            Get
                Dim ids As New ObjectIdCollection()
                Dim nod = DirectCast(_db.NamedObjectsDictionaryId.GetObject(OpenMode.ForRead), DBDictionary)
                If nod.Contains(DictionaryName) Then
                    For Each e As DBDictionaryEntry In DirectCast(nod.GetAt(DictionaryName).GetObject(OpenMode.ForRead), DBDictionary)
                        If Not e.Value.IsErased AndAlso TypeOf e.Value.GetObject(OpenMode.ForRead) Is T Then ids.Add(e.Value)
                    Next
                End If
                Return ids
            End Get
        End Property
    End Class

    Public Class MassElement
        Inherits Geo
    End Class

    Public Class MassElementStyle
        Inherits StyleBase
    End Class

    Public Class DictionaryMassElementStyle
        Inherits DictionaryStyles(Of MassElementStyle)
        Public Sub New(db As Database)
            MyBase.New(db)
        End Sub
    End Class

    Public Class MultiViewBlockReference
        Inherits Geo
    End Class

    Public Class MultiViewBlockDefinition
        Inherits StyleBase
    End Class

    Public Class DictionaryMultiViewBlockDefinition
        Inherits DictionaryStyles(Of MultiViewBlockDefinition)
        Public Sub New(db As Database)
            MyBase.New(db)
        End Sub
    End Class

    ''' <summary>A 2D section: the section's plane faces along its normal.</summary>
    Public Class Section2d
        Inherits Geo

        Friend _normal As Vector3d = Vector3d.ZAxis

        Public Property Normal As Vector3d
            Get
                Return _normal
            End Get
            Set(value As Vector3d)
                _normal = value
            End Set
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            MyBase.TransformBy(transform)
            _normal = _normal.TransformBy(transform)
        End Sub
    End Class

    Public Class Section2dStyle
        Inherits StyleBase
    End Class

    Public Class DictionarySection2dStyle
        Inherits DictionaryStyles(Of Section2dStyle)
        Public Sub New(db As Database)
            MyBase.New(db)
        End Sub
    End Class

End Namespace

Namespace Autodesk.Aec.Arch.DatabaseServices

    Public Class Wall
        Inherits Autodesk.Aec.DatabaseServices.Geo
    End Class

    Public Class WallStyle
        Inherits Autodesk.Aec.DatabaseServices.StyleBase
    End Class

    Public Class DictionaryWallStyle
        Inherits Autodesk.Aec.DatabaseServices.DictionaryStyles(Of WallStyle)
        Public Sub New(db As Database)
            MyBase.New(db)
        End Sub
    End Class

    Public Class Door
        Inherits Autodesk.Aec.DatabaseServices.Geo
    End Class

    Public Class DoorStyle
        Inherits Autodesk.Aec.DatabaseServices.StyleBase
    End Class

    Public Class DictionaryDoorStyle
        Inherits Autodesk.Aec.DatabaseServices.DictionaryStyles(Of DoorStyle)
        Public Sub New(db As Database)
            MyBase.New(db)
        End Sub
    End Class

    Public Class Window
        Inherits Autodesk.Aec.DatabaseServices.Geo
    End Class

    Public Class WindowStyle
        Inherits Autodesk.Aec.DatabaseServices.StyleBase
    End Class

    Public Class DictionaryWindowStyle
        Inherits Autodesk.Aec.DatabaseServices.DictionaryStyles(Of WindowStyle)
        Public Sub New(db As Database)
            MyBase.New(db)
        End Sub
    End Class

    Public Class WindowAssembly
        Inherits Autodesk.Aec.DatabaseServices.Geo
    End Class

    Public Class WindowAssemblyStyle
        Inherits Autodesk.Aec.DatabaseServices.StyleBase
    End Class

    Public Class DictionaryWindowAssemblyStyle
        Inherits Autodesk.Aec.DatabaseServices.DictionaryStyles(Of WindowAssemblyStyle)
        Public Sub New(db As Database)
            MyBase.New(db)
        End Sub
    End Class

    Public Class Slab
        Inherits Autodesk.Aec.DatabaseServices.Geo
    End Class

    Public Class SlabStyle
        Inherits Autodesk.Aec.DatabaseServices.StyleBase
    End Class

    Public Class DictionarySlabStyle
        Inherits Autodesk.Aec.DatabaseServices.DictionaryStyles(Of SlabStyle)
        Public Sub New(db As Database)
            MyBase.New(db)
        End Sub
    End Class

    ''' <summary>A roof slab: a slab whose top face lies in its exterior plane.</summary>
    Public Class RoofSlab
        Inherits Autodesk.Aec.DatabaseServices.Geo

        Friend _planePoint As Point3d
        Friend _planeNormal As Vector3d = Vector3d.ZAxis

        Public Property ExteriorPlane As Plane
            Get
                Return New Plane(_planePoint, _planeNormal)
            End Get
            Set(value As Plane)
                _planePoint = value.PointOnPlane
                _planeNormal = value.Normal
            End Set
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            MyBase.TransformBy(transform)
            _planePoint = _planePoint.TransformBy(transform)
            _planeNormal = _planeNormal.TransformBy(transform).GetNormal()
        End Sub
    End Class

    Public Class RoofSlabStyle
        Inherits Autodesk.Aec.DatabaseServices.StyleBase
    End Class

    Public Class DictionaryRoofSlabStyle
        Inherits Autodesk.Aec.DatabaseServices.DictionaryStyles(Of RoofSlabStyle)
        Public Sub New(db As Database)
            MyBase.New(db)
        End Sub
    End Class

    Public Class Stair
        Inherits Autodesk.Aec.DatabaseServices.Geo
    End Class

    Public Class StairStyle
        Inherits Autodesk.Aec.DatabaseServices.StyleBase
    End Class

    Public Class DictionaryStairStyle
        Inherits Autodesk.Aec.DatabaseServices.DictionaryStyles(Of StairStyle)
        Public Sub New(db As Database)
            MyBase.New(db)
        End Sub
    End Class

    Public Class Railing
        Inherits Autodesk.Aec.DatabaseServices.Geo
    End Class

    Public Class RailingStyle
        Inherits Autodesk.Aec.DatabaseServices.StyleBase
    End Class

    Public Class DictionaryRailingStyle
        Inherits Autodesk.Aec.DatabaseServices.DictionaryStyles(Of RailingStyle)
        Public Sub New(db As Database)
            MyBase.New(db)
        End Sub
    End Class

    Public Class Space
        Inherits Autodesk.Aec.DatabaseServices.Geo
    End Class

    Public Class SpaceStyle
        Inherits Autodesk.Aec.DatabaseServices.StyleBase
    End Class

    Public Class DictionarySpaceStyle
        Inherits Autodesk.Aec.DatabaseServices.DictionaryStyles(Of SpaceStyle)
        Public Sub New(db As Database)
            MyBase.New(db)
        End Sub
    End Class

End Namespace

Namespace Autodesk.Aec.Structural.DatabaseServices

    ''' <summary>A structural member (beam, column, brace) running from its start to its end point.</summary>
    Public Class Member
        Inherits Autodesk.Aec.DatabaseServices.Geo

        Friend _start As Point3d
        Friend _end As Point3d

        <Category("Geometry")>
        Public ReadOnly Property StartPoint As Point3d
            Get
                Return _start
            End Get
        End Property

        <Category("Geometry")>
        Public ReadOnly Property EndPoint As Point3d
            Get
                Return _end
            End Get
        End Property

        ''' <summary>Sets both ends.</summary>
        Public Sub [Set](startPoint As Point3d, endPoint As Point3d)
            _start = startPoint
            _end = endPoint
        End Sub

        Protected Friend Overrides Function ExtentsPoints() As IEnumerable(Of Point3d)
            Return {_start, _end}
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            MyBase.TransformBy(transform)
            _start = _start.TransformBy(transform)
            _end = _end.TransformBy(transform)
        End Sub
    End Class

    Public Class MemberStyle
        Inherits Autodesk.Aec.DatabaseServices.StyleBase
    End Class

    Public Class DictionaryMemberStyle
        Inherits Autodesk.Aec.DatabaseServices.DictionaryStyles(Of MemberStyle)
        Public Sub New(db As Database)
            MyBase.New(db)
        End Sub
    End Class

End Namespace
