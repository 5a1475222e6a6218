' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices), written from GarbeRen's callers:
' symbol tables (blocks, layers, text styles, dimension styles, linetypes, views, viewports) and their records.
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>Records by name (not case-sensitive); enumerates the ids of records not erased.</summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)

        Friend _ids As New List(Of ObjectId)

        Friend Function IdOf(name As String) As ObjectId
            For Each oid In _ids
                Dim r = DirectCast(oid.Target, SymbolTableRecord)
                If r IsNot Nothing AndAlso Not r.IsErased AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase) Then Return oid
            Next
            Return ObjectId.Null
        End Function

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim id = IdOf(name)
                If id.IsNull Then Throw New Exception(ErrorStatus.KeyNotFound, "Not in the table: " & name)
                Return id
            End Get
        End Property

        ''' <summary>
        ''' This stub has no open modes, so the record goes into the database even when the table
        ''' was opened ForRead. AutoCAD refuses Add on a table that is not open for write.
        ''' </summary>
        Public Function Add(record As SymbolTableRecord) As ObjectId
            If _db Is Nothing Then Throw New Exception(ErrorStatus.NotApplicable, "The table is not in a database.")
            If Not IdOf(record.Name).IsNull Then Throw New Exception(ErrorStatus.DuplicateKey, "Already in the table: " & record.Name)
            _db.Add(record, ObjectId)
            _ids.Add(record.ObjectId)
            Return record.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return _ids.Where(Function(id) Not id.IsErased).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject

        Friend _name As String = ""

        ''' <summary>The record's name; a name another record of its table has is refused.</summary>
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If _db IsNot Nothing Then
                    Dim other = DirectCast(_ownerId.Target, SymbolTable).IdOf(value)
                    If Not other.IsNull AndAlso other <> ObjectId Then Throw New Exception(ErrorStatus.DuplicateKey, "Already in the table: " & value)
                End If
                _name = value
            End Set
        End Property

        ''' <summary>True for records that come from an external reference ("xref|name").</summary>
        Public ReadOnly Property IsDependent As Boolean
            Get
                Return _name.Contains("|")
            End Get
        End Property
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class TextStyleTable
        Inherits SymbolTable
    End Class

    Public Class DimStyleTable
        Inherits SymbolTable
    End Class

    Public Class LinetypeTable
        Inherits SymbolTable
    End Class

    Public Class ViewTable
        Inherits SymbolTable
    End Class

    Public Class ViewportTable
        Inherits SymbolTable
    End Class

    ''' <summary>A block: the entities it owns, in the order they were appended.</summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)

        Friend Const ModelSpace As String = "*Model_Space"
        Friend Const PaperSpace As String = "*Paper_Space"

        Friend _entities As New List(Of ObjectId)
        Friend _layoutId As ObjectId
        Friend _origin As Point3d
        Friend _pathName As String = ""

        Public Function AppendEntity(ent As Entity) As ObjectId
            If _db Is Nothing Then Throw New Exception(ErrorStatus.NotApplicable, "The block is not in a database.")
            _db.Add(ent, ObjectId)
            ' An entity given no layer goes on the current one (our code sets CLAYER before drawing: DrawOptionDatum, AutoDim).
            If ent._layer Is Nothing Then ent.SetDatabaseDefaults()
            _entities.Add(ent.ObjectId)
            Return ent.ObjectId
        End Function

        Friend Property LayoutId As ObjectId
            Get
                Return _layoutId
            End Get
            Set(value As ObjectId)
                _layoutId = value
            End Set
        End Property

        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Not _layoutId.IsNull
            End Get
        End Property

        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return _name.StartsWith("*") AndAlso Not IsLayout
            End Get
        End Property

        Public Property Origin As Point3d
            Get
                Return _origin
            End Get
            Set(value As Point3d)
                _origin = value
            End Set
        End Property

        ''' <summary>The drawing file of an external reference; "" for a block of this drawing.</summary>
        Public Property PathName As String
            Get
                Return _pathName
            End Get
            Set(value As String)
                _pathName = value
            End Set
        End Property

        Friend ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return _pathName <> ""
            End Get
        End Property

        Friend _xrefUnloaded As Boolean

        ''' <summary>For an xref: unloaded, unreferenced, or whether its file is found (a relative path from the host drawing's folder).</summary>
        Public ReadOnly Property XrefStatus As XrefStatus
            Get
                If Not IsFromExternalReference Then Return XrefStatus.NotAnXref
                If _xrefUnloaded Then Return XrefStatus.Unloaded
                If GetBlockReferenceIds(True, False).Count = 0 Then Return XrefStatus.Unreferenced
                ' Here the file is checked again on every read, so deleting or restoring it
                ' changes the status at once. AutoCAD reports the state found when the reference
                ' was last loaded or reloaded.
                Return If(IO.File.Exists(XrefFullPath()), XrefStatus.Resolved, XrefStatus.FileNotFound)
            End Get
        End Property

        Friend Function XrefFullPath() As String
            Dim p = _pathName.Replace("\"c, IO.Path.DirectorySeparatorChar)
            If IO.Path.IsPathRooted(p) OrElse String.IsNullOrEmpty(_db.Filename) Then Return p
            Return IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetDirectoryName(_db.Filename.Replace("\"c, IO.Path.DirectorySeparatorChar)), p))
        End Function

        ''' <summary>The stand-in keeps no dynamic block parameters.</summary>
        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>The block references of this database that insert this block.</summary>
        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            ' Both arguments are ignored in this stub. It walks every object of the database and
            ' returns each non-erased, owned reference to this block. AutoCAD uses directOnly to
            ' decide whether references nested inside other blocks are included.
            Dim ids As New ObjectIdCollection()
            For Each o In _db.AllObjects
                Dim br = TryCast(o, BlockReference)
                If br IsNot Nothing AndAlso Not br.IsErased AndAlso br._blockTableRecord = ObjectId AndAlso Not br.OwnerId.IsNull Then ids.Add(br.ObjectId)
            Next
            Return ids
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return _entities.Where(Function(id) Not id.IsErased).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Friend Overrides Sub CloneFields()
            _entities = New List(Of ObjectId)
        End Sub
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord

        Friend _color As Color = Color.FromColorIndex(ColorMethod.ByAci, 7)
        Friend _linetypeId As ObjectId
        Friend _isOff As Boolean
        Friend _isFrozen As Boolean
        Friend _isLocked As Boolean
        Friend _isPlottable As Boolean = True

        Public Property Color As Color
            Get
                Return _color
            End Get
            Set(value As Color)
                _color = value
            End Set
        End Property

        Public Property LinetypeObjectId As ObjectId
            Get
                If _linetypeId.IsNull AndAlso _db IsNot Nothing Then Return DirectCast(_db.LinetypeTableId.Target, LinetypeTable).IdOf("Continuous")
                Return _linetypeId
            End Get
            Set(value As ObjectId)
                _linetypeId = value
            End Set
        End Property

        Public Property IsOff As Boolean
            Get
                Return _isOff
            End Get
            Set(value As Boolean)
                _isOff = value
            End Set
        End Property

        Public Property IsFrozen As Boolean
            Get
                Return _isFrozen
            End Get
            Set(value As Boolean)
                _isFrozen = value
            End Set
        End Property

        Public Property IsLocked As Boolean
            Get
                Return _isLocked
            End Get
            Set(value As Boolean)
                _isLocked = value
            End Set
        End Property

        Public Property IsPlottable As Boolean
            Get
                Return _isPlottable
            End Get
            Set(value As Boolean)
                _isPlottable = value
            End Set
        End Property
    End Class

    Public Class TextStyleTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class DimStyleTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class LinetypeTableRecord
        Inherits SymbolTableRecord
    End Class

    ''' <summary>A view: what is seen (target, direction, twist) and how much of it (centre, height, width).</summary>
    Public MustInherit Class AbstractViewTableRecord
        Inherits SymbolTableRecord

        Friend _centerPoint As Point2d
        Friend _height As Double = 10
        Friend _width As Double = 10
        Friend _target As Point3d
        Friend _viewDirection As Vector3d = Vector3d.ZAxis
        Friend _viewTwist As Double

        Public Property CenterPoint As Point2d
            Get
                Return _centerPoint
            End Get
            Set(value As Point2d)
                _centerPoint = value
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

        Public Property Width As Double
            Get
                Return _width
            End Get
            Set(value As Double)
                _width = value
            End Set
        End Property

        Public Property Target As Point3d
            Get
                Return _target
            End Get
            Set(value As Point3d)
                _target = value
            End Set
        End Property

        Public Property ViewDirection As Vector3d
            Get
                Return _viewDirection
            End Get
            Set(value As Vector3d)
                _viewDirection = value
            End Set
        End Property

        Public Property ViewTwist As Double
            Get
                Return _viewTwist
            End Get
            Set(value As Double)
                _viewTwist = value
            End Set
        End Property
    End Class

    Public Class ViewTableRecord
        Inherits AbstractViewTableRecord
    End Class

    Public Class ViewportTableRecord
        Inherits AbstractViewTableRecord

        Friend _visualStyleId As ObjectId

        Public Property VisualStyleId As ObjectId
            Get
                Return _visualStyleId
            End Get
            Set(value As ObjectId)
                _visualStyleId = value
            End Set
        End Property
    End Class

End Namespace
