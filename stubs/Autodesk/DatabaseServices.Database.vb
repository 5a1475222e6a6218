' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices.Database), written from GarbeRen's callers:
' a drawing held in memory, saved to and read from a plain text file of the stand-in's own.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum FileOpenMode
        OpenForReadAndAllShare = 3
    End Enum

    Public Enum DwgVersion
        AC1027 = 31
        Current = 31
    End Enum

    ''' <summary>A drawing's password and signature settings (the stand-in's drawings have none).</summary>
    Public NotInheritable Class SecurityParameters
        Private Sub New()
        End Sub
    End Class

    Public Class Database
        Inherits RXObject

        Private _objects As New Dictionary(Of Long, DBObject)
        Private _nextHandle As Long = 1
        Private _tm As TransactionManager

        ' the ids of the database's own tables and dictionaries, and its settings
        Friend _header As New DatabaseHeader

        ''' <summary>
        ''' noDocument is ignored in this stub, while AutoCAD uses it when deciding whether the
        ''' database is tied to a document.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            If buildDefaultDrawing Then BuildDefault()
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                If _tm Is Nothing Then _tm = New TransactionManager(Me)
                Return _tm
            End Get
        End Property

        Public Property Filename As String = ""

#Region "Object store"

        Friend Function Find(handle As Long) As DBObject
            Dim o As DBObject = Nothing
            _objects.TryGetValue(handle, o)
            Return o
        End Function

        ''' <summary>Puts a new object into the database, owned by owner; returns its id.</summary>
        Friend Function Add(obj As DBObject, owner As ObjectId) As ObjectId
            If obj._db IsNot Nothing Then Throw New Exception(ErrorStatus.NotApplicable, "The object is already in a database.")
            obj._db = Me
            obj._handle = _nextHandle
            _nextHandle += 1
            obj._ownerId = owner
            _objects.Add(obj._handle, obj)
            If TransactionManager.TopTransaction IsNot Nothing Then TransactionManager.TopTransaction.Created(obj)
            Return obj.ObjectId
        End Function

        ''' <summary>Takes an object added by an aborted transaction out again.</summary>
        Friend Sub Remove(obj As DBObject)
            _objects.Remove(obj._handle)
            obj._db = Nothing
        End Sub

        Friend Shared Function Open(id As ObjectId, openErased As Boolean) As DBObject
            If id.IsNull Then Throw New Exception(ErrorStatus.NullObjectId)
            Dim o = id.Target
            If o Is Nothing Then Throw New Exception(ErrorStatus.InvalidInput, "Unknown object id " & id.ToString())
            If o.IsErased AndAlso Not openErased Then Throw New Exception(ErrorStatus.WasErased)
            Return o
        End Function

        Friend ReadOnly Property AllObjects As IEnumerable(Of DBObject)
            Get
                Return _objects.Values
            End Get
        End Property

        ''' <summary>The id of the object with the handle; a null id when there is none and createIfNotFound is False.</summary>
        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, identifier As Integer) As ObjectId
            ' createIfNotFound and identifier are both ignored, so an unknown handle always throws
            ' InvalidInput. In AutoCAD, passing createIfNotFound as True makes a new id for such a
            ' handle.
            If _objects.ContainsKey(objHandle.Value) Then Return New ObjectId(Me, objHandle.Value)
            Throw New Exception(ErrorStatus.InvalidInput, "No object with handle " & objHandle.ToString())
        End Function

#End Region

#Region "Tables and dictionaries"

        Private Sub BuildDefault()
            Dim h = _header
            h.BlockTableId = Add(New BlockTable(), ObjectId.Null)
            h.LayerTableId = Add(New LayerTable(), ObjectId.Null)
            h.TextStyleTableId = Add(New TextStyleTable(), ObjectId.Null)
            h.DimStyleTableId = Add(New DimStyleTable(), ObjectId.Null)
            h.LinetypeTableId = Add(New LinetypeTable(), ObjectId.Null)
            h.ViewTableId = Add(New ViewTable(), ObjectId.Null)
            h.NamedObjectsDictionaryId = Add(New DBDictionary(), ObjectId.Null)
            h.ViewportTableId = Add(New ViewportTable(), ObjectId.Null)
            DirectCast(h.ViewportTableId.Target, ViewportTable).Add(New ViewportTableRecord() With {.Name = "*Active"})

            Dim lt = DirectCast(h.LinetypeTableId.Target, LinetypeTable)
            For Each n In {"ByBlock", "ByLayer", "Continuous"}
                lt.Add(New LinetypeTableRecord() With {.Name = n})
            Next
            Dim layers = DirectCast(h.LayerTableId.Target, LayerTable)
            h.Clayer = layers.Add(New LayerTableRecord() With {.Name = "0", .LinetypeObjectId = lt.IdOf("Continuous")})
            h.Textstyle = DirectCast(h.TextStyleTableId.Target, TextStyleTable).Add(New TextStyleTableRecord() With {.Name = "Standard"})
            h.Dimstyle = DirectCast(h.DimStyleTableId.Target, DimStyleTable).Add(New DimStyleTableRecord() With {.Name = "Standard"})

            Dim nod = DirectCast(h.NamedObjectsDictionaryId.Target, DBDictionary)
            Dim layouts As New DBDictionary()
            h.LayoutDictionaryId = nod.SetAt("ACAD_LAYOUT", layouts)
            Dim mleaderStyles As New DBDictionary()
            h.MLeaderStyleDictionaryId = nod.SetAt("ACAD_MLEADERSTYLE", mleaderStyles)
            mleaderStyles.SetAt("Standard", New Xrecord())
            Dim visualStyles As New DBDictionary()
            h.VisualStyleDictionaryId = nod.SetAt("ACAD_VISUALSTYLE", visualStyles)
            visualStyles.SetAt("2dWireframe", New Xrecord())

            Dim bt = DirectCast(h.BlockTableId.Target, BlockTable)
            Dim ms As New BlockTableRecord() With {.Name = BlockTableRecord.ModelSpace}
            Dim ps As New BlockTableRecord() With {.Name = BlockTableRecord.PaperSpace}
            bt.Add(ms)
            bt.Add(ps)
            Dim model As New Layout() With {.LayoutName = "Model", .TabOrder = 0}
            layouts.SetAt("Model", model)
            model.BlockTableRecordId = ms.ObjectId
            ms.LayoutId = model.ObjectId
            Dim lay1 As New Layout() With {.LayoutName = "Layout1", .TabOrder = 1}
            layouts.SetAt("Layout1", lay1)
            lay1.BlockTableRecordId = ps.ObjectId
            ps.LayoutId = lay1.ObjectId
        End Sub

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return _header.BlockTableId
            End Get
        End Property

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return _header.LayerTableId
            End Get
        End Property

        Public ReadOnly Property TextStyleTableId As ObjectId
            Get
                Return _header.TextStyleTableId
            End Get
        End Property

        Public ReadOnly Property DimStyleTableId As ObjectId
            Get
                Return _header.DimStyleTableId
            End Get
        End Property

        Public ReadOnly Property LinetypeTableId As ObjectId
            Get
                Return _header.LinetypeTableId
            End Get
        End Property

        Public ReadOnly Property ViewTableId As ObjectId
            Get
                Return _header.ViewTableId
            End Get
        End Property

        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId
            Get
                Return _header.NamedObjectsDictionaryId
            End Get
        End Property

        Public ReadOnly Property LayoutDictionaryId As ObjectId
            Get
                Return _header.LayoutDictionaryId
            End Get
        End Property

        Public ReadOnly Property ViewportTableId As ObjectId
            Get
                Return _header.ViewportTableId
            End Get
        End Property

        Public ReadOnly Property MLeaderStyleDictionaryId As ObjectId
            Get
                Return _header.MLeaderStyleDictionaryId
            End Get
        End Property

        Public ReadOnly Property VisualStyleDictionaryId As ObjectId
            Get
                Return _header.VisualStyleDictionaryId
            End Get
        End Property

        ''' <summary>The current layout's name; setting it checks the layout exists.</summary>
        Friend Property CurrentLayoutName As String
            Get
                Return _header.CurrentLayout
            End Get
            Set(value As String)
                Dim layouts = DirectCast(LayoutDictionaryId.Target, DBDictionary)
                _header.CurrentLayout = DirectCast(layouts.GetAt(value).Target, Layout).LayoutName
            End Set
        End Property

        ''' <summary>True while the model layout is current.</summary>
        Public Property TileMode As Boolean
            Get
                Return String.Equals(CurrentLayoutName, "Model", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(value As Boolean)
                If value Then
                    CurrentLayoutName = "Model"
                ElseIf TileMode Then
                    Dim layouts = DirectCast(LayoutDictionaryId.Target, DBDictionary)
                    CurrentLayoutName = layouts.Entries().Select(Function(e) DirectCast(e.Value.Target, Layout)).Where(Function(l) Not l.ModelType).OrderBy(Function(l) l.TabOrder).First().LayoutName
                End If
            End Set
        End Property

        ''' <summary>The block of the current layout (model space while TileMode is on).</summary>
        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                Dim layouts = DirectCast(LayoutDictionaryId.Target, DBDictionary)
                ' This always gives the current layout's own block. In AutoCAD, a paper-space
                ' layout with a model-space viewport active gives model space instead.
                Return DirectCast(layouts.GetAt(CurrentLayoutName).Target, Layout).BlockTableRecordId
            End Get
        End Property

        Public ReadOnly Property DataLinkManager As DataLinkManager
            Get
                Return New DataLinkManager(Me)
            End Get
        End Property

        Public ReadOnly Property SecurityParameters As SecurityParameters
            Get
                ' This always gives Nothing, whatever the drawing, whereas AutoCAD returns the
                ' drawing's own security settings object.
                Return Nothing
            End Get
        End Property

        Public Property Clayer As ObjectId
            Get
                Return _header.Clayer
            End Get
            Set(value As ObjectId)
                _header.Clayer = value
            End Set
        End Property

        Friend ReadOnly Property ModelSpace As BlockTableRecord
            Get
                Return DirectCast(DirectCast(BlockTableId.Target, BlockTable).IdOf(BlockTableRecord.ModelSpace).Target, BlockTableRecord)
            End Get
        End Property

#End Region

#Region "Extents"

        Private Function SpaceExtents(spaceName As String, min As Boolean) As Point3d
            Dim bt = DirectCast(BlockTableId.Target, BlockTable)
            Dim first = True
            Dim ext As Extents3d
            For Each eid In DirectCast(bt.IdOf(spaceName).Target, BlockTableRecord)
                Dim e = TryCast(eid.Target, Entity)
                If e Is Nothing OrElse Not e.ExtentsPoints().Any() Then Continue For
                If first Then
                    ext = e.GeometricExtents : first = False
                Else
                    ext.AddExtents(e.GeometricExtents)
                End If
            Next
            If first Then Return If(min, New Point3d(1.0E+20, 1.0E+20, 1.0E+20), New Point3d(-1.0E+20, -1.0E+20, -1.0E+20))
            Return If(min, ext.MinPoint, ext.MaxPoint)
        End Function

        ''' <summary>The box of model space's entities.</summary>
        Public ReadOnly Property Extmin As Point3d
            Get
                Return SpaceExtents(BlockTableRecord.ModelSpace, True)
            End Get
        End Property

        Public ReadOnly Property Extmax As Point3d
            Get
                Return SpaceExtents(BlockTableRecord.ModelSpace, False)
            End Get
        End Property

        ''' <summary>The box of paper space's entities.</summary>
        Public ReadOnly Property Pextmin As Point3d
            Get
                Return SpaceExtents(BlockTableRecord.PaperSpace, True)
            End Get
        End Property

        Public ReadOnly Property Pextmax As Point3d
            Get
                Return SpaceExtents(BlockTableRecord.PaperSpace, False)
            End Get
        End Property

        ''' <summary>Extmin and friends are taken from the entities each time they are read, so they are always up to date.</summary>
        Public Sub UpdateExt(bBestFit As Boolean)
        End Sub

#End Region

#Region "Xrefs and purge"

        Public Function GetHostDwgXrefGraph(includeGhosts As Boolean) As XrefGraph
            Return New XrefGraph(Me)
        End Function

        ''' <summary>Erases the xref block and its inserts.</summary>
        Public Sub DetachXref(xrefId As ObjectId)
            Dim btr = DirectCast(xrefId.Target, BlockTableRecord)
            For Each rid In btr.GetBlockReferenceIds(True, False)
                rid.Target.Erase()
            Next
            btr.Erase()
        End Sub

        Public Sub UnloadXrefs(xrefIds As ObjectIdCollection)
            For Each xid In xrefIds
                ' Unloading here only flips a flag, and the xref block keeps all of its contents.
                ' In AutoCAD, unloading drops the referenced drawing's contents from the block.
                DirectCast(xid.Target, BlockTableRecord)._xrefUnloaded = True
            Next
        End Sub

        Public Sub ReloadXrefs(xrefIds As ObjectIdCollection)
            For Each xid In xrefIds
                DirectCast(xid.Target, BlockTableRecord)._xrefUnloaded = False
            Next
        End Sub

        ''' <summary>Keeps in ids only the objects nothing refers to: no object holds their id (besides as owner),
        ''' and for a layer, no entity is on it and it is neither "0" nor current.</summary>
        Public Sub Purge(ids As ObjectIdCollection)
            For Each pid In ids.ToList()
                If IsReferenced(pid) Then ids.Remove(pid)
            Next
        End Sub

        Private Function IsReferenced(target As ObjectId) As Boolean
            Dim ltr = TryCast(target.Target, LayerTableRecord)
            If ltr IsNot Nothing Then
                If ltr.Name = "0" OrElse target = Clayer Then Return True
                If AllObjects.OfType(Of Entity)().Any(Function(e) Not e.IsErased AndAlso String.Equals(e.Layer, ltr.Name, StringComparison.OrdinalIgnoreCase)) Then Return True
            End If
            Dim owner = target.Target.OwnerId
            For Each o In AllObjects
                If o.IsErased OrElse o.ObjectId = target OrElse o.ObjectId = owner Then Continue For
                If DrawingFile.RefersTo(o, target) Then Return True
            Next
            Return False
        End Function

#End Region

#Region "File"

        Public Sub SaveAs(fileName As String, version As DwgVersion)
            ' version is ignored. AutoCAD writes a DWG in the requested format, but this stub
            ' always writes its own text format.
            DrawingFile.Write(Me, fileName)
            Filename = fileName
        End Sub

        Public Sub SaveAs(fileName As String, bBakAndRename As Boolean, version As DwgVersion, security As SecurityParameters)
            SaveAs(fileName, version)
        End Sub

        Public Sub ReadDwgFile(fileName As String, mode As FileOpenMode, allowCPConversion As Boolean, password As String)
            If Not IO.File.Exists(fileName) Then Throw New Exception(ErrorStatus.FileNotFound, "File not found: " & fileName)
            _objects.Clear()
            ' mode, allowCPConversion and password are all ignored here. Only the stub's own text
            ' format can be read, not a real DWG file.
            Dim r = DrawingFile.Read(Me, fileName)
            _header = r.Item1
            For Each o In r.Item2
                o._db = Me
                _objects(o._handle) = o
            Next
            _nextHandle = If(_objects.Count = 0, 1, _objects.Keys.Max() + 1)
            Filename = fileName
        End Sub

#End Region

    End Class

    ''' <summary>The ids and values a database keeps besides its objects (saved with it).</summary>
    Friend Class DatabaseHeader
        Friend BlockTableId As ObjectId
        Friend LayerTableId As ObjectId
        Friend TextStyleTableId As ObjectId
        Friend DimStyleTableId As ObjectId
        Friend LinetypeTableId As ObjectId
        Friend ViewTableId As ObjectId
        Friend NamedObjectsDictionaryId As ObjectId
        Friend LayoutDictionaryId As ObjectId
        Friend ViewportTableId As ObjectId
        Friend MLeaderStyleDictionaryId As ObjectId
        Friend VisualStyleDictionaryId As ObjectId
        Friend CurrentLayout As String = "Model"
        Friend Clayer As ObjectId
        Friend Textstyle As ObjectId
        Friend Dimstyle As ObjectId
    End Class

End Namespace
