' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices), written from GarbeRen's callers:
' the in-memory drawing database, its object ids and handles, objects, entities and transactions.
Imports System.Globalization
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Structure Handle
        Private ReadOnly _value As Long
        Public Sub New(value As Long)
            _value = value
        End Sub
        Public ReadOnly Property Value As Long
            Get
                Return _value
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return _value.ToString("X")
        End Function
        Public Shared Operator =(a As Handle, b As Handle) As Boolean
            Return a._value = b._value
        End Operator
        Public Shared Operator <>(a As Handle, b As Handle) As Boolean
            Return a._value <> b._value
        End Operator
    End Structure

    ''' <summary>Names one object of one database: the database and the object's handle.</summary>
    Public Structure ObjectId
        Private ReadOnly _db As Database
        Private ReadOnly _handle As Long

        Friend Sub New(db As Database, handle As Long)
            _db = db
            _handle = handle
        End Sub

        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Return _db Is Nothing OrElse _handle = 0
            End Get
        End Property

        Friend ReadOnly Property Target As DBObject
            Get
                If IsNull Then Return Nothing
                Return _db.Find(_handle)
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Target IsNot Nothing
            End Get
        End Property

        ''' <summary>True when the object was erased (or taken out again by an aborted transaction).</summary>
        Public ReadOnly Property IsErased As Boolean
            Get
                If IsNull Then Return False
                Dim o = Target
                Return o Is Nothing OrElse o.IsErased
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(_handle)
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return _db
            End Get
        End Property

        Public ReadOnly Property ObjectClass As RXClass
            Get
                Dim o = Target
                If o Is Nothing Then Return Nothing
                Return RXObject.GetClass(o.GetType())
            End Get
        End Property

        Public Function GetObject(mode As OpenMode) As DBObject
            Dim top = If(IsNull, Nothing, _db.TransactionManager.TopTransaction)
            If top IsNot Nothing Then Return top.GetObject(Me, mode)
            ' With no open transaction, this stub opens the object directly. AutoCAD's
            ' ObjectId.GetObject throws in that case, so code that works here without a
            ' transaction fails in AutoCAD.
            Return Database.Open(Me, False)
        End Function

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            If a.IsNull OrElse b.IsNull Then Return a.IsNull AndAlso b.IsNull
            Return a._db Is b._db AndAlso a._handle = b._handle
        End Operator
        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso Me = DirectCast(obj, ObjectId)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return If(IsNull, 0, _handle.GetHashCode())
        End Function
        Public Overrides Function ToString() As String
            ' The number shown here is the handle in decimal. AutoCAD's ObjectId prints its
            ' in-memory id in the parentheses, which is not the handle.
            Return "(" & _handle.ToString(CultureInfo.InvariantCulture) & ")"
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits System.Collections.ObjectModel.Collection(Of ObjectId)
        Public Sub New()
        End Sub
        Public Sub New(ids As ObjectId())
            For Each id In ids
                Add(id)
            Next
        End Sub
    End Class

    Public Class DBObjectCollection
        Inherits System.Collections.ObjectModel.Collection(Of DBObject)
    End Class

    ''' <summary>An object of a database. Objects stay readable after the transaction that opened them ended.</summary>
    Public MustInherit Class DBObject
        Inherits RXObject

        <Transient> Friend _db As Database
        Friend _handle As Long
        Friend _ownerId As ObjectId
        Friend _erased As Boolean
        Friend _extDict As ObjectId

        Public ReadOnly Property ObjectId As ObjectId
            Get
                If _db Is Nothing Then Return ObjectId.Null
                Return New ObjectId(_db, _handle)
            End Get
        End Property

        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(_handle)
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return _db
            End Get
        End Property

        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return _ownerId
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return _erased
            End Get
        End Property

        ''' <summary>Within a transaction, lets it put the object back if it is aborted.</summary>
        Public Sub UpgradeOpen()
            If _db IsNot Nothing AndAlso _db.TransactionManager.TopTransaction IsNot Nothing Then _db.TransactionManager.TopTransaction.Touch(Me)
        End Sub

        ''' <summary>The object's field values, lists copied, for a transaction to put back when it is aborted.</summary>
        Friend Function Snapshot() As Dictionary(Of Reflection.FieldInfo, Object)
            Dim snap As New Dictionary(Of Reflection.FieldInfo, Object)
            Dim t = Me.GetType()
            While t IsNot GetType(RXObject)
                For Each f In t.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly)
                    Dim v = f.GetValue(Me)
                    If TypeOf v Is IList Then
                        Dim copy = DirectCast(Activator.CreateInstance(v.GetType()), IList)
                        For Each item In DirectCast(v, IList)
                            copy.Add(item)
                        Next
                        v = copy
                    End If
                    snap(f) = v
                Next
                t = t.BaseType
            End While
            Return snap
        End Function

        Friend Sub Restore(snap As Dictionary(Of Reflection.FieldInfo, Object))
            For Each kv In snap
                kv.Key.SetValue(Me, kv.Value)
            Next
        End Sub

        Public ReadOnly Property ExtensionDictionary As ObjectId
            Get
                If _extDict.IsErased Then Return ObjectId.Null
                Return _extDict
            End Get
        End Property

        Public Sub CreateExtensionDictionary()
            If Not ExtensionDictionary.IsNull Then Return
            If _db Is Nothing Then Throw New Exception(ErrorStatus.NotApplicable, "The object is not in a database.")
            Dim d As New DBDictionary()
            _db.Add(d, ObjectId)
            _extDict = d.ObjectId
        End Sub

        ''' <summary>Drops the extension dictionary when it holds nothing.</summary>
        Public Sub ReleaseExtensionDictionary()
            Dim xid = ExtensionDictionary
            If xid.IsNull Then Return
            If DirectCast(xid.Target, DBDictionary).Count > 0 Then Throw New Exception(ErrorStatus.NotApplicable, "The extension dictionary is not empty.")
            xid.Target.Erase()
            _extDict = ObjectId.Null
        End Sub

        Public Sub [Erase]()
            [Erase](True)
        End Sub

        Public Overridable Sub [Erase](erasing As Boolean)
            ' This stub makes no open-for-write check. AutoCAD throws when an object opened
            ' ForRead is erased.
            _erased = erasing
        End Sub

        ''' <summary>A copy that is in no database.</summary>
        Friend Overridable Function Clone() As Object
            Dim c = DirectCast(MemberwiseClone(), DBObject)
            c._db = Nothing
            c._handle = 0
            c._ownerId = ObjectId.Null
            c._extDict = ObjectId.Null
            c._erased = False
            c.CloneFields()
            Return c
        End Function

        ''' <summary>Lets a clone take its own copies of lists it holds.</summary>
        Friend Overridable Sub CloneFields()
        End Sub
    End Class

    ''' <summary>An object with geometry, on a layer, owned by a block.</summary>
    Public MustInherit Class Entity
        Inherits DBObject

        ''' <summary>Nothing until set: a new entity takes the current layer when it is appended (AppendEntity).</summary>
        Friend _layer As String
        Friend _color As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
        Friend _visible As Boolean = True

        Public Property Layer As String
            Get
                Return If(_layer, "0")
            End Get
            Set(value As String)
                _layer = value
            End Set
        End Property

        Public Property LayerId As ObjectId
            Get
                Dim db = If(_db, HostApplicationServices.WorkingDatabase)
                If db Is Nothing Then Return ObjectId.Null
                Dim lt = DirectCast(db.LayerTableId.Target, LayerTable)
                Return lt.IdOf(Layer)
            End Get
            Set(value As ObjectId)
                Dim ltr = TryCast(value.Target, LayerTableRecord)
                If ltr Is Nothing Then Throw New Exception(ErrorStatus.InvalidInput, "Not a layer: " & value.ToString())
                _layer = ltr.Name
            End Set
        End Property

        Public Property Color As Color
            Get
                Return _color
            End Get
            Set(value As Color)
                _color = value
            End Set
        End Property

        Public Property ColorIndex As Integer
            Get
                Return _color.ColorIndex
            End Get
            Set(value As Integer)
                _color = Color.FromColorIndex(If(value = 256, ColorMethod.ByLayer, If(value = 0, ColorMethod.ByBlock, ColorMethod.ByAci)), CShort(value))
            End Set
        End Property

        Public Sub SetLayerId(newValue As ObjectId, doSubents As Boolean)
            LayerId = newValue
        End Sub

        Friend _annotative As AnnotativeStates = AnnotativeStates.False

        Public Property Annotative As AnnotativeStates
            Get
                Return _annotative
            End Get
            Set(value As AnnotativeStates)
                _annotative = value
            End Set
        End Property

        ''' <summary>The stand-in holds no proxy entities.</summary>
        Public ReadOnly Property IsAProxy As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>Highlighting is only drawn on screen; the stand-in has none.</summary>
        Public Sub Highlight()
        End Sub

        Public Sub Unhighlight()
        End Sub

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
            End Set
        End Property

        ''' <summary>Takes the current layer of the working database.</summary>
        Public Sub SetDatabaseDefaults()
            Dim db = If(_db, HostApplicationServices.WorkingDatabase)
            ' Only the layer is set here, taken from CLAYER, and the colour stays ByLayer.
            ' AutoCAD's SetDatabaseDefaults also applies the current colour, linetype, linetype
            ' scale, lineweight and the other entity defaults.
            If db IsNot Nothing Then _layer = DirectCast(db.Clayer.Target, LayerTableRecord).Name
        End Sub

        ''' <summary>The points whose box is the entity's extents.</summary>
        Protected Friend Overridable Function ExtentsPoints() As IEnumerable(Of Point3d)
            Return New Point3d() {}
        End Function

        Public Overridable ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim pts = ExtentsPoints().ToList()
                If pts.Count = 0 Then Throw New Exception(ErrorStatus.NotApplicable, "The entity has no extents.")
                Return Extents3d.Of_(pts)
            End Get
        End Property

        ''' <summary>Applies the matrix to the entity's geometry.</summary>
        Public Overridable Sub TransformBy(transform As Matrix3d)
        End Sub

        Public Function GetTransformedCopy(transform As Matrix3d) As Entity
            Dim c = DirectCast(Clone(), Entity)
            ' TransformBy has an empty body in the base class, so an entity type that does not
            ' override it comes back with its geometry unchanged. AutoCAD transforms the copy, or
            ' throws if the entity cannot take that matrix.
            c.TransformBy(transform)
            Return c
        End Function
    End Class

    Public NotInheritable Class SymbolUtilityServices
        Private Sub New()
        End Sub
        Public Shared Function GetBlockModelSpaceId(db As Database) As ObjectId
            Return db.ModelSpace.ObjectId
        End Function
    End Class

    Public NotInheritable Class HostApplicationServices
        Private Sub New()
        End Sub
        ''' <summary>The database commands work on; the document manager sets it to the active document's.</summary>
        Public Shared Property WorkingDatabase As Database
    End Class

    ''' <summary>Opens objects; when it ends without Commit (Abort or Dispose), the objects it opened for write get
    ''' their earlier values back and the objects added meanwhile leave the database. Objects stay readable after it ended.</summary>
    Public Class Transaction
        Inherits RXObject

        Friend ReadOnly _manager As TransactionManager
        Private _touched As New Dictionary(Of DBObject, Dictionary(Of Reflection.FieldInfo, Object))
        Private _created As New List(Of DBObject)
        Private _ended As Boolean

        Friend Sub New(manager As TransactionManager)
            _manager = manager
        End Sub

        Public Overridable Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False)
        End Function

        Public Overridable Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            Dim o = Database.Open(id, openErased)
            If mode = OpenMode.ForWrite Then Touch(o)
            Return o
        End Function

        Public Overridable Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
            ' The stub never checks layer locks, so forceOpenOnLockedLayer is ignored and an
            ' entity on a locked layer opens ForWrite here. AutoCAD throws in that case unless the
            ' flag is true.
            Return GetObject(id, mode, openErased)
        End Function

        Friend Sub Touch(o As DBObject)
            If Not _touched.ContainsKey(o) AndAlso Not _created.Contains(o) Then _touched(o) = o.Snapshot()
        End Sub

        Friend Sub Created(o As DBObject)
            _created.Add(o)
        End Sub

        ''' <summary>The object is already in its database (AppendEntity, SetAt, Add put it there); nothing more to do.</summary>
        Public Overridable Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        ''' <summary>Keeps the changes; inside an outer transaction they become the outer one's to keep or undo.</summary>
        Public Overridable Sub Commit()
            If _ended Then Return
            Dim outer = _manager.Below(Me)
            If outer IsNot Nothing Then
                For Each kv In _touched
                    If Not outer._touched.ContainsKey(kv.Key) AndAlso Not outer._created.Contains(kv.Key) Then outer._touched(kv.Key) = kv.Value
                Next
                outer._created.AddRange(_created)
            End If
            _ended = True
            _manager.Ended(Me)
        End Sub

        Friend Sub Abort()
            If _ended Then Return
            For Each kv In _touched
                kv.Key.Restore(kv.Value)
            Next
            For Each o In _created
                If o._db IsNot Nothing Then o._db.Remove(o)
            Next
            _ended = True
            _manager.Ended(Me)
        End Sub

        Public Overrides Sub Dispose()
            Abort()
        End Sub
    End Class

    Public Class TransactionManager
        Inherits RXObject

        Friend ReadOnly _db As Database
        Private ReadOnly _open As New List(Of Transaction)

        Friend Sub New(db As Database)
            _db = db
        End Sub

        Public Function StartTransaction() As Transaction
            Dim t As New Transaction(Me)
            _open.Add(t)
            Return t
        End Function

        Friend ReadOnly Property TopTransaction As Transaction
            Get
                Return _open.LastOrDefault()
            End Get
        End Property

        Friend Sub Ended(t As Transaction)
            _open.Remove(t)
        End Sub

        ''' <summary>The transaction started just before t and still open.</summary>
        Friend Function Below(t As Transaction) As Transaction
            Dim i = _open.IndexOf(t)
            Return If(i > 0, _open(i - 1), Nothing)
        End Function
    End Class

End Namespace
