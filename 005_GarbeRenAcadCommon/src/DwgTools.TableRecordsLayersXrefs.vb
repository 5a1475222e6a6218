' Looks up symbol-table records and objects in AutoCAD drawings, builds name-sorted models of
' dimension styles and layers, and changes the state of layers, entities and xrefs. Methods with
' no Database parameter act on HostApplicationServices.WorkingDatabase. Each method opens its own
' transaction and reads records ForRead, upgrading a record to ForWrite only when it changes it.
' Lookup methods never commit, while methods that change the drawing commit once at the end.
' LockOptionLabelLayers builds a layer list and passes it to LockLayers, and FreezeXrefs keeps
' each xref reference's previous layer id in an xrecord under that reference's extension
' dictionary.
Imports GarbeRen.Acad.Common.Extensions
Imports System.Windows.Media
Imports Aec = Autodesk.Aec

Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Acad = Autodesk.AutoCAD.Internal
Imports Cad = Autodesk.AutoCAD.Internal.Utils
Imports SdA = Autodesk.AutoCAD.GraphicsInterface
Imports AecBase = Autodesk.Aec.ApplicationServices
Imports AecBaseDb = Autodesk.Aec.DatabaseServices
Imports AecArch = Autodesk.Aec.Architecture.DatabaseServices
Imports AecStruct = Autodesk.Aec.Structural.DatabaseServices
Imports System.Collections.Generic
Imports Autodesk.Aec.Architecture.DatabaseServices
Imports Autodesk.AutoCAD.Windows

Partial Public Module DwgTools

#Region "Table Record Id Functions"

    ''' <summary>
    ''' Scans the working database's linetype table for a record whose name equals LineTypeName and
    ''' returns the first match. The transaction is disposed without Commit, which is harmless
    ''' because nothing is opened for write.
    ''' </summary>
    Public Function GetLineTypeId(LineTypeName As String) As ObjectId
        Dim LineTypeId As ObjectId
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim ltt As LinetypeTable = DirectCast(tr.GetObject(HostApplicationServices.WorkingDatabase.LinetypeTableId, OpenMode.ForRead), LinetypeTable)
            For Each ltId As ObjectId In ltt
                Dim ltr As LinetypeTableRecord = DirectCast(tr.GetObject(ltId, OpenMode.ForRead), LinetypeTableRecord)
                ' String.Equals is ordinal and case-sensitive, so "dashed" does not match a record
                ' named "DASHED".
                If ltr.Name.Equals(LineTypeName) Then
                    LineTypeId = ltId
                    Exit For
                End If
            Next
        End Using
        ' When no record matches, LineTypeId still holds its default ObjectId.Null, so callers
        ' must test IsNull or IsValid before using it.
        Return LineTypeId
    End Function
    ''' <summary>
    ''' Works like GetLineTypeId, but searches the dimension style table of the database passed in
    ''' rather than the working database.
    ''' </summary>
    Public Function GetDimStyleId(db As Database, DimStyleName As String) As ObjectId
        Dim DimStyleId As ObjectId
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim dst As DimStyleTable = DirectCast(tr.GetObject(db.DimStyleTableId, OpenMode.ForRead), DimStyleTable)
            For Each dsId As ObjectId In dst
                Dim dsr As DimStyleTableRecord = DirectCast(tr.GetObject(dsId, OpenMode.ForRead), DimStyleTableRecord)
                If dsr.Name.Equals(DimStyleName) Then
                    DimStyleId = dsId
                    Exit For
                End If
            Next
        End Using
        Return DimStyleId
    End Function
    ''' <summary>
    ''' Builds one DimStyleModel per dimension style, carrying only the name, and returns the list
    ''' sorted by name.
    ''' </summary>
    Public Function GetDimStyles(db As Database, Optional IncludeDependent As Boolean = True) As List(Of Models.DimStyleModel)
        Dim DimStyles As New List(Of Models.DimStyleModel)
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim dst As DimStyleTable = DirectCast(tr.GetObject(db.DimStyleTableId, OpenMode.ForRead), DimStyleTable)
            For Each dsId As ObjectId In dst
                Dim dsr As DimStyleTableRecord = DirectCast(tr.GetObject(dsId, OpenMode.ForRead), DimStyleTableRecord)
                ' IsDependent marks styles that come from an attached xref, so passing
                ' IncludeDependent = False leaves only the drawing's own styles.
                If IncludeDependent = False AndAlso dsr.IsDependent Then Continue For
                Dim ds As New Models.DimStyleModel With {.Name = dsr.Name}
                DimStyles.Add(ds)
            Next
        End Using
        ' The sort runs after the transaction is closed, which works because the models hold plain
        ' strings and no open database objects.
        Dim OrderedList = From ds As Models.DimStyleModel In DimStyles
                          Order By ds.Name Ascending

        Dim ds2 As List(Of Models.DimStyleModel) = OrderedList.ToList()
        Return ds2
    End Function
    ''' <summary>
    ''' Returns Nothing for an invalid id. A valid id that is not a dimension style record makes
    ''' DirectCast throw InvalidCastException.
    ''' </summary>
    Public Function GetDimStyleModel(db As Database, oid As ObjectId) As Models.DimStyleModel
        If oid.IsValid = False Then Return Nothing
        Dim DimStyle As Models.DimStyleModel = Nothing
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim dsr As DimStyleTableRecord = DirectCast(tr.GetObject(oid, OpenMode.ForRead), DimStyleTableRecord)
            DimStyle = New Models.DimStyleModel With {.Name = dsr.Name}
        End Using
        Return DimStyle
    End Function
    ''' <summary>
    ''' Same case-sensitive linear scan as GetLineTypeId, over the working database's text style
    ''' table, and it returns ObjectId.Null when no style matches.
    ''' </summary>
    Public Function GetTextStyleId(TextStyleName As String) As ObjectId
        Dim TextstyleId As ObjectId
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim tst As TextStyleTable = DirectCast(tr.GetObject(HostApplicationServices.WorkingDatabase.TextStyleTableId, OpenMode.ForRead), TextStyleTable)
            For Each tsId As ObjectId In tst
                Dim tsr As TextStyleTableRecord = DirectCast(tr.GetObject(tsId, OpenMode.ForRead), TextStyleTableRecord)
                If tsr.Name.Equals(TextStyleName) Then
                    TextstyleId = tsId
                    Exit For
                End If
            Next
        End Using
        Return TextstyleId
    End Function
    ''' <summary>
    ''' Multileader styles are stored in a named dictionary rather than a symbol table, so the
    ''' lookup is a dictionary key check instead of a scan.
    ''' </summary>
    Public Function GetMleaderStyleId(MleaderStyleName As String) As ObjectId
        Dim mleaderStyleId As ObjectId
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim mleaderStyleDict As Autodesk.AutoCAD.DatabaseServices.DBDictionary = DirectCast(tr.GetObject(HostApplicationServices.WorkingDatabase.MLeaderStyleDictionaryId,
                                                     OpenMode.ForRead), DBDictionary)
            If (mleaderStyleDict.Contains(MleaderStyleName)) Then
                mleaderStyleId = mleaderStyleDict.GetAt(MleaderStyleName)
                ' Returning inside the Using block still disposes the transaction. When the key is
                ' absent, execution falls through and returns ObjectId.Null.
                Return mleaderStyleId
            End If
        End Using

        Return mleaderStyleId
    End Function
    ''' <summary>
    ''' Parses Handle as hexadecimal, so "1A3" becomes 419, and resolves it in the working database
    ''' without creating a new id.
    ''' </summary>
    Public Function GetObjectIdByHandle(Handle As String) As ObjectId
        ' Convert.ToInt64 is outside the Try, so a string that is not hexadecimal, or is empty,
        ' throws FormatException to the caller.
        Dim hInteger As Long = Convert.ToInt64(Handle, 16)
        Dim hDwg As Handle = New Handle(hInteger)
        Dim objId As ObjectId
        Try
            ' If the handle is unknown, the AutoCAD runtime exception is caught and objId stays
            ' ObjectId.Null.
            objId = HostApplicationServices.WorkingDatabase.GetObjectId(False, hDwg, 0)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
        End Try
        Return objId
    End Function
    ''' <summary>
    ''' Performs the same hexadecimal parse as GetObjectIdByHandle but stops at the Handle value and
    ''' does no database lookup.
    ''' </summary>
    Public Function GetHandle(Handle As String) As Handle
        Dim hInteger As Long = Convert.ToInt64(Handle, 16)
        Dim hDwg As Handle = New Handle(hInteger)
        Return hDwg
    End Function
#End Region

#Region "Layer Functions"

    ''' <summary>
    ''' Builds one LayerModel per layer, containing the record, its name, its linetype name, its
    ''' color display name and a WPF brush, and returns the list sorted by name.
    ''' </summary>
    Public Function GetLayers(db As Database, Optional IncludeDependent As Boolean = True) As List(Of Models.LayerModel)
        Dim LayerModels As List(Of Models.LayerModel) = New List(Of Models.LayerModel)
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim lt As LayerTable = DirectCast(tr.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
            For Each ltId In lt
                Dim ltr As LayerTableRecord = DirectCast(tr.GetObject(ltId, OpenMode.ForRead), LayerTableRecord)
                If IncludeDependent = False AndAlso ltr.IsDependent Then Continue For
                ' The linetype record is opened for each layer only to read its name for the
                ' model.
                Dim ltt As LinetypeTableRecord = DirectCast(tr.GetObject(ltr.LinetypeObjectId, OpenMode.ForRead), LinetypeTableRecord)
                ' The brush is built from the RGB bytes of the layer color's ColorValue so that
                ' WPF controls can show the layer color.
                Dim lm As Models.LayerModel = New Models.LayerModel(ltr, ltr.Name, ltt.Name, ltr.Color.ColorNameForDisplay, New SolidColorBrush(System.Windows.Media.Color.FromRgb(ltr.Color.ColorValue.R, ltr.Color.ColorValue.G, ltr.Color.ColorValue.B)))
                LayerModels.Add(lm)
            Next
        End Using
        Dim orderedL = From lay As Models.LayerModel In LayerModels
                       Order By lay.Name Ascending
        Dim LayerModels2 As List(Of Models.LayerModel) = orderedL.ToList()
        Return LayerModels2
    End Function
    ''' <summary>
    ''' Sets IsLocked to lck on every layer when lays is Nothing, otherwise only on layers whose
    ''' names appear in lays. Layers already in the requested state are skipped.
    ''' </summary>
    Public Sub LockLayers(Optional lays As List(Of Models.LayerModel) = Nothing, Optional lck As Boolean = True)
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim lt As LayerTable = DirectCast(tr.GetObject(HostApplicationServices.WorkingDatabase.LayerTableId, OpenMode.ForWrite), LayerTable)
            For Each ltId In lt
                Dim ltr As LayerTableRecord = DirectCast(tr.GetObject(ltId, OpenMode.ForRead), LayerTableRecord)
                If ltr.IsLocked = lck Then Continue For ' already in the requested state
                If lays IsNot Nothing Then
                    Dim haslay As Boolean = False
                    ' Linear, case-sensitive name search through lays for each layer, so the cost
                    ' grows with the number of layers times the number of list entries.
                    For Each lm In lays
                        If ltr.Name = lm.Name Then
                            haslay = True
                            Exit For
                        End If
                    Next
                    If haslay = False Then Continue For
                End If
                ' Upgrades the open record to write. GetObject returns the same managed object, so
                ' the setters below act on ltr.
                tr.GetObject(ltId, OpenMode.ForWrite)
                ltr.IsLocked = lck
                ltr.IsOff = ltr.IsOff
            Next
            tr.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' Always includes the label layer when it exists, but includes the title layer only when
    ''' unlocking. Locking therefore leaves titles untouched, while unlocking releases both.
    ''' </summary>
    Public Sub LockOptionLabelLayers(Optional lck As Boolean = True)
        Dim LayerIdLabel As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
        Dim LayerIdTitles As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionTitleLayerName)
        Dim lays As New List(Of Models.LayerModel)
        If LayerIdLabel.IsValid Then lays.Add(GetLayerModel(HostApplicationServices.WorkingDatabase, LayerIdLabel))
        If lck = False AndAlso LayerIdTitles.IsValid Then lays.Add(GetLayerModel(HostApplicationServices.WorkingDatabase, LayerIdTitles))
        ' If neither layer exists, lays is an empty list rather than Nothing, so LockLayers skips
        ' every layer and changes nothing.
        LockLayers(lays, lck)
    End Sub

    ''' <summary>
    ''' Turns on and thaws every layer that is off or frozen, commits, then regenerates the active
    ''' document so the geometry on those layers is redrawn.
    ''' </summary>
    Public Sub ShowAllLayers()
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim lt As LayerTable = DirectCast(tr.GetObject(HostApplicationServices.WorkingDatabase.LayerTableId, OpenMode.ForWrite), LayerTable)
            For Each ltId In lt
                Dim ltr As LayerTableRecord = DirectCast(tr.GetObject(ltId, OpenMode.ForRead), LayerTableRecord)
                If ltr.IsOff OrElse ltr.IsFrozen Then
                    tr.GetObject(ltId, OpenMode.ForWrite)
                    ltr.IsOff = False
                    ltr.IsFrozen = False
                End If
            Next
            tr.Commit()
        End Using
        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.Regen()
    End Sub

#End Region

#Region "Objects Functions"
    ''' <summary>
    ''' Makes every invisible entity in model space visible again and skips erased ones. Entities in
    ''' paper space and in block definitions are not touched.
    ''' </summary>
    Public Sub UnIsolateObjects()
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim btr As BlockTableRecord = DirectCast(tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase),
                                                                OpenMode.ForRead),
                                                       BlockTableRecord)
            For Each en As ObjectId In btr
                Dim ent As Entity = DirectCast(tr.GetObject(en, OpenMode.ForRead), Entity)
                If ent.Visible = False Then
                    If ent.IsErased Then Continue For
                    tr.GetObject(en, OpenMode.ForWrite)
                    ent.Visible = True
                End If
            Next
            tr.Commit()
        End Using
    End Sub
#End Region

#Region "Xrefs"

    ''' <summary>
    ''' Collects the block table record id of every xref in the host drawing and reloads them all,
    ''' or unloads them all when unload is True, in a single call.
    ''' </summary>
    Public Sub LoadXrefs(Optional unload As Boolean = False)
        Dim xl As New ObjectIdCollection
        ' The transaction is never committed because it only scopes the read of the xref graph.
        Using t As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction

            Dim objXrefGraph As XrefGraph = HostApplicationServices.WorkingDatabase.GetHostDwgXrefGraph(True)
            ' Node 0 of the graph is the host drawing itself, so the loop starts at 1. With no
            ' xrefs, NumNodes is 1 and the collection stays empty.
            For i As Integer = 1 To objXrefGraph.NumNodes - 1
                Dim objXrefGraphnode As XrefGraphNode = objXrefGraph.GetXrefNode(i)
                xl.Add(objXrefGraphnode.BlockTableRecordId)
            Next
        End Using
        If unload Then
            ' AutoCAD runtime exceptions from UnloadXrefs and ReloadXrefs are caught and
            ' discarded, so the caller receives no error.
            Try
                HostApplicationServices.WorkingDatabase.UnloadXrefs(xl)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception

            End Try
        Else
            Try
                HostApplicationServices.WorkingDatabase.ReloadXrefs(xl)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Moves every reference of every xref onto LayerId and records the layer each reference was on
    ''' in an xrecord under that reference's extension dictionary.
    ''' </summary>
    Public Sub FreezeXrefs(LayerId As ObjectId)
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim objXrefGraph As XrefGraph = HostApplicationServices.WorkingDatabase.GetHostDwgXrefGraph(True)
            ' Starts at 1 to skip node 0, which is the host drawing.
            For i As Integer = 1 To objXrefGraph.NumNodes - 1
                Dim objXrefGraphnode As XrefGraphNode = objXrefGraph.GetXrefNode(i)

                Dim xrefBtr As BlockTableRecord = tr.GetObject(objXrefGraphnode.BlockTableRecordId, OpenMode.ForRead)
                Dim objIds As ObjectIdCollection = xrefBtr.GetBlockReferenceIds(True, True)

                If objIds IsNot Nothing AndAlso objIds.Count > 0 Then
                    For Each oid As ObjectId In objIds
                        ' The last argument forces the open even when the reference sits on a
                        ' locked layer, so references on locked layers are moved as well.
                        Dim br As BlockReference = tr.GetObject(oid, OpenMode.ForWrite, False, True)
                        Dim currLayerId As ObjectId = br.LayerId
                        br.SetLayerId(LayerId, True)
                        Dim oldLayersDictId As ObjectId = br.ExtensionDictionary
                        ' CreateExtensionDictionary needs the reference open for write, which the
                        ' open above already provides.
                        If oldLayersDictId.IsNull Then
                            br.CreateExtensionDictionary()
                        End If
                        Dim extDict As DBDictionary = DirectCast(tr.GetObject(br.ExtensionDictionary, OpenMode.ForWrite),
                                                     DBDictionary)
                        ' Any earlier record is dropped, so only the most recent previous layer is
                        ' kept; a reference already on LayerId keeps its existing record.
                        If currLayerId = LayerId AndAlso extDict.Contains(GarbeRenDefaults.OldLayerDictName) Then Continue For
                        If extDict.Contains(GarbeRenDefaults.OldLayerDictName) Then
                            extDict.Remove(extDict.GetAt(GarbeRenDefaults.OldLayerDictName))
                        End If
                        ' Builds extDict[OldLayerDictName], a DBDictionary that holds an Xrecord
                        ' under the same key. Setting TreatElementsAsHard makes the dictionary
                        ' hard-own that xrecord.
                        Dim dbd As New DBDictionary
                        dbd.TreatElementsAsHard = True
                        extDict.SetAt(GarbeRenDefaults.OldLayerDictName, dbd)
                        tr.AddNewlyCreatedDBObject(dbd, True)
                        tr.GetObject(dbd.ObjectId, OpenMode.ForWrite)

                        Dim xr As New Xrecord
                        ' Group code 330 stores the previous layer id as a soft-pointer reference,
                        ' so it is kept as an object reference in the database rather than as a
                        ' raw handle string.
                        Dim rb As New ResultBuffer(New TypedValue(330, currLayerId))
                        xr.Data = rb
                        dbd.SetAt(GarbeRenDefaults.OldLayerDictName, xr)
                        tr.AddNewlyCreatedDBObject(xr, True)
                    Next
                End If
            Next
            ' A single commit covers all references. An exception before this point disposes the
            ' transaction uncommitted and discards every change.
            tr.Commit()
        End Using
    End Sub

#End Region

End Module
