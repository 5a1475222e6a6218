' Extension-dictionary cleanup, block definition lookup, creation and reference queries, and layer
' lookup, creation, visibility and deletion for AutoCAD drawings. Each method opens and disposes
' its own transaction, mostly on the working database. CreateBlockId picks the geometry for a new
' block definition by comparing its name against the GarbeRenDefaults names and calling one of the
' Draw helpers. Those helpers call GetLayerId and GetTextStyleId. GetBlockRefs and
' DeleteOptionDatums first resolve a block through GetBlockId and stop early when it returns a
' null id.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.PlottingServices
Imports ACTM = Autodesk.AutoCAD.ApplicationServices.Core.Application

Partial Public Module DwgTools

#Region "  Extension Dictionary Methods  "

    ''' <summary>Takes the entry name out of dict and erases the object it held, so no unowned record stays in the drawing.</summary>
    Friend Sub EraseEntry(dict As DBDictionary, name As String, tr As Transaction)
        ' The id has to be read before Remove, because once the entry is detached the name no
        ' longer resolves in dict; erasing afterwards stops the detached object from lingering
        ' with no owner.
        Dim oldId As ObjectId = dict.GetAt(name)
        dict.Remove(oldId)
        tr.GetObject(oldId, OpenMode.ForWrite).Erase()
    End Sub

    ''' <summary>   Use this method to delete an Extension Dictionary that has a specific name previously attached to a Document Object.</summary>
    Public Sub RemoveExtDict(ByVal ent As Entity, ByVal DictName As String)
        Try
            ' With no extension dictionary attached the method does nothing and starts no
            ' transaction.
            If Not ent.ExtensionDictionary.IsNull Then
                Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                    ' The last argument forces the open even when the entity sits on a locked
                    ' layer; erased dictionaries are not opened.
                    Dim extDict As DBDictionary = DirectCast(tr.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite, False, True), DBDictionary)

                    If extDict.Contains(DictName) Then
                        ' Only the dictionary entry is removed here; unlike EraseEntry, the object
                        ' it pointed to is not erased.
                        extDict.Remove(extDict.GetAt(DictName))
                    End If

                    ' Do not leave empty Extension Dictionary attached after deleting our record
                    ' Otherwise, other users of this entity will have to handle this special case!
                    If extDict.Count < 1 Then
                        ' The entity is opened for write in this transaction because releasing its
                        ' extension dictionary modifies it.
                        tr.GetObject(ent.ObjectId, OpenMode.ForWrite)
                        ent.ReleaseExtensionDictionary()
                    End If
                    tr.Commit()
                End Using
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' Only AutoCAD runtime exceptions are caught; the transaction is then disposed without
            ' Commit, so every change made in it is rolled back before the message is shown.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>   Use this method to delete an Extension Dictionary that has a specific name previously attached to a Document Object.</summary>
    Public Sub RemoveExtDict(ByVal doc As Document, ByVal obj As DBObject, ByVal DictName As String)
        ' The document lock is held for the whole operation so the object can be changed from a
        ' context that holds no lock; this overload uses the object's own database instead of the
        ' working database.
        Using doc.LockDocument
            Try
                If Not obj.ExtensionDictionary.IsNull Then
                    Using tr As Transaction = obj.Database.TransactionManager.StartTransaction
                        Dim extDict As DBDictionary = DirectCast(tr.GetObject(obj.ExtensionDictionary, OpenMode.ForWrite, False, True), DBDictionary)

                        If extDict.Contains(DictName) Then
                            extDict.Remove(extDict.GetAt(DictName))
                        End If

                        ' Do not leave empty Extension Dictionary attached after deleting our record
                        ' Otherwise, other users of this entity will have to handle this special case!
                        If extDict.Count < 1 Then
                            tr.GetObject(obj.ObjectId, OpenMode.ForWrite)
                            obj.ReleaseExtensionDictionary()
                        End If
                        tr.Commit()
                    End Using
                End If
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                MsgBox(ex.Message)
            End Try
        End Using
    End Sub

#End Region

#Region "  Block Methods  "

    ''' <summary>
    ''' Block names are compared with String.Equals, which is case-sensitive and ordinal, by
    ''' scanning every record; when nothing matches the function falls through and returns the
    ''' default ObjectId, which callers test with IsNull.
    ''' </summary>
    Public Function GetBlockId(ByVal BlockName As String) As ObjectId
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim bt As BlockTable = DirectCast(tr.GetObject(HostApplicationServices.WorkingDatabase.BlockTableId, OpenMode.ForRead), BlockTable)
            For Each id As ObjectId In bt
                Dim btr As BlockTableRecord = DirectCast(tr.GetObject(id, OpenMode.ForRead), BlockTableRecord)
                If btr.Name.Equals(BlockName) Then Return id
            Next
        End Using
    End Function

    ''' <summary>
    ''' A new block record is always added under BlockName, and its contents depend on the name. For
    ''' example, a name equal to AutoDim_Wall_FL calls DrawAutoDim_Wall(True, False, True, False),
    ''' giving a crossed circle with F below and L to the left. Any name that matches none of the
    ''' defaults produces a single MText of the name itself, 6 units high.
    ''' </summary>
    Public Function CreateBlockId(ByVal BlockName As String) As ObjectId
        Dim newBlockId As ObjectId
        Dim btr As New BlockTableRecord
        btr.Name = BlockName
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim bt As BlockTable = DirectCast(tr.GetObject(HostApplicationServices.WorkingDatabase.BlockTableId, OpenMode.ForWrite), BlockTable)
            newBlockId = bt.Add(btr)
            ' The record must be added to the block table and registered with the transaction
            ' before entities are appended, so that they become owned by a database-resident
            ' record.
            tr.AddNewlyCreatedDBObject(btr, True)
            Dim newEnts As New DBObjectCollection

            ' Add Entities to New Block Defintion Here
            If BlockName = GarbeRenDefaults.DatumBlockName Then
                newEnts = DrawOptionDatum()
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Wall_F Then
                newEnts = DrawAutoDim_Wall(True, False, False, False)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Wall_B Then
                newEnts = DrawAutoDim_Wall(False, True, False, False)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Wall_L Then
                newEnts = DrawAutoDim_Wall(False, False, True, False)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Wall_R Then
                newEnts = DrawAutoDim_Wall(False, False, False, True)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Wall_FL Then
                newEnts = DrawAutoDim_Wall(True, False, True, False)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Wall_FR Then
                newEnts = DrawAutoDim_Wall(True, False, False, True)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Wall_BL Then
                newEnts = DrawAutoDim_Wall(False, True, True, False)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Wall_BR Then
                newEnts = DrawAutoDim_Wall(False, True, False, True)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Opg_F Then
                newEnts = DrawAutoDim_Opening(True, False, False, False)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Opg_B Then
                newEnts = DrawAutoDim_Opening(False, True, False, False)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Opg_L Then
                newEnts = DrawAutoDim_Opening(False, False, True, False)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Opg_R Then
                newEnts = DrawAutoDim_Opening(False, False, False, True)
            Else
                Dim mt As New MText
                mt.Contents = BlockName
                mt.TextHeight = 6
                newEnts.Add(mt)
            End If

            'Add Entites to Block Defintion
            For Each obj As Entity In newEnts
                ' Each entity is appended to the new definition and registered with the
                ' transaction; nothing becomes permanent until the Commit below.
                btr.AppendEntity(obj)
                tr.AddNewlyCreatedDBObject(obj, True)
            Next

            tr.Commit()
        End Using
        Return newBlockId
    End Function

    ''' <summary>
    ''' As a side effect this sets the active layer to "0"; the entities themselves get no explicit
    ''' LayerId. It returns a radius-4 circle crossed by a horizontal and a vertical line, each
    ''' spanning the full diameter of 8.
    ''' </summary>
    Private Function DrawOptionDatum() As DBObjectCollection
        SetActiveLayer("0")
        Dim entCollection As New DBObjectCollection

        Dim circle As New Circle(New Point3d(0, 0, 0), New Vector3d(0, 0, 1), 4)
        Dim hLine As New Line(New Point3d(-4, 0, 0), New Point3d(4, 0, 0))
        Dim vLine As New Line(New Point3d(0, -4, 0), New Point3d(0, 4, 0))

        entCollection.Add(circle)
        entCollection.Add(hLine)
        entCollection.Add(vLine)

        Return entCollection

    End Function

    Private Function DrawAutoDim_Wall(ByVal Front As Boolean, ByVal Back As Boolean, ByVal Left As Boolean, ByVal Right As Boolean) As DBObjectCollection

        '' Set Layer
        Dim layerId As ObjectId = DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, "0")
        Dim entCollection As New DBObjectCollection

        '//  Layer Specifics
        Dim layerRadius As Double = 9
        ' cos(45°) × 9 ≈ 6.364, so the points (±6.364, ±6.364) lie on the radius-9 circle and both
        ' diagonals below are full diameters forming an X.
        Dim triLength As Double = Math.Cos(Math.PI / 4) * layerRadius

        Dim circle As New Circle(New Point3d(0, 0, 0), New Vector3d(0, 0, 1), layerRadius)
        circle.LayerId = layerId
        Dim line1 As New Line(New Point3d(-triLength, -triLength, 0), New Point3d(triLength, triLength, 0))
        line1.LayerId = layerId
        Dim line2 As New Line(New Point3d(-triLength, triLength, 0), New Point3d(triLength, -triLength, 0))
        line2.LayerId = layerId

        entCollection.Add(circle)
        entCollection.Add(line1)
        entCollection.Add(line2)

        '//  Text Specifics
        Dim textStyleId As ObjectId = DwgTools.GetTextStyleId("Standard")

        ' The text positions sit just outside the circle. F hangs with its top at y = -12, 3 below
        ' the circle's bottom at -9. B rests on the top at y = 9. L ends at x = -12, and R starts
        ' at x = 10.3125.
        If Front Then
            Dim text As New DBText
            text.TextString = "F"
            text.Height = 9

            ' For DBText with a non-default justification, AlignmentPoint rather than Position
            ' anchors the text, so AlignmentPoint is the one set.
            text.Justify = AttachmentPoint.TopCenter
            text.AlignmentPoint = New Point3d(0, -12, 0)

            text.TextStyleId = textStyleId
            text.LayerId = layerId

            entCollection.Add(text)
        End If

        If Back Then
            Dim text As New DBText
            text.TextString = "B"
            text.Height = 9

            text.Justify = AttachmentPoint.BottomCenter
            text.AlignmentPoint = New Point3d(0, 9, 0)

            text.TextStyleId = textStyleId
            text.LayerId = layerId

            entCollection.Add(text)
        End If

        If Left Then
            Dim text As New DBText
            text.TextString = "L"
            text.Height = 9

            text.Justify = AttachmentPoint.MiddleRight
            text.AlignmentPoint = New Point3d(-12, 0, 0)

            text.TextStyleId = textStyleId
            text.LayerId = layerId

            entCollection.Add(text)
        End If

        If Right Then
            Dim text As New DBText
            text.TextString = "R"
            text.Height = 9

            text.Justify = AttachmentPoint.MiddleLeft
            text.AlignmentPoint = New Point3d(10.3125, 0, 0)

            text.TextStyleId = textStyleId
            text.LayerId = layerId

            entCollection.Add(text)
        End If

        Return entCollection

    End Function

    ''' <summary>
    ''' The opening marker is an 8 × 8 square centred on the origin, crossed by lines of length 14
    ''' that reach 3 beyond each side. Its side letters mirror DrawAutoDim_Wall, with offsets
    ''' measured from the line ends at ±7 instead of the circle.
    ''' </summary>
    Private Function DrawAutoDim_Opening(ByVal Front As Boolean, ByVal Back As Boolean, ByVal Left As Boolean, ByVal Right As Boolean) As DBObjectCollection

        '' Set Layer
        Dim layerId As ObjectId = DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, "0")
        Dim entCollection As New DBObjectCollection

        '//  Layer Specifics

        Dim polyLine As New Polyline
        ' The corners go counterclockwise with bulge 0 and zero widths, so every edge is straight;
        ' setting Closed adds the edge from the last vertex back to the first.
        polyLine.AddVertexAt(0, New Point2d(-4, -4), 0, 0, 0)
        polyLine.AddVertexAt(1, New Point2d(4, -4), 0, 0, 0)
        polyLine.AddVertexAt(2, New Point2d(4, 4), 0, 0, 0)
        polyLine.AddVertexAt(3, New Point2d(-4, 4), 0, 0, 0)
        polyLine.Closed = True

        Dim vLine As New Line(New Point3d(0, -7, 0), New Point3d(0, 7, 0))
        vLine.LayerId = layerId
        Dim hLine As New Line(New Point3d(-7, 0, 0), New Point3d(7, 0, 0))
        hLine.LayerId = layerId

        entCollection.Add(polyLine)
        entCollection.Add(vLine)
        entCollection.Add(hLine)

        '//  Text Specifics
        Dim textStyleId As ObjectId = DwgTools.GetTextStyleId("Standard")

        If Front Then
            Dim text As New DBText
            text.TextString = "F"
            text.Height = 9

            text.Justify = AttachmentPoint.TopCenter
            ' F's top sits at y = -10, 3 below the vertical line's lower end at -7, matching the
            ' 3-unit gap used on the wall marker.
            text.AlignmentPoint = New Point3d(0, -10, 0)

            text.TextStyleId = textStyleId
            text.LayerId = layerId

            entCollection.Add(text)
        End If

        If Back Then
            Dim text As New DBText
            text.TextString = "B"
            text.Height = 9

            text.Justify = AttachmentPoint.BottomCenter
            text.AlignmentPoint = New Point3d(0, 7, 0)

            text.TextStyleId = textStyleId
            text.LayerId = layerId

            entCollection.Add(text)
        End If

        If Left Then
            Dim text As New DBText
            text.TextString = "L"
            text.Height = 9

            text.Justify = AttachmentPoint.MiddleRight
            text.AlignmentPoint = New Point3d(-10, 0, 0)

            text.TextStyleId = textStyleId
            text.LayerId = layerId

            entCollection.Add(text)
        End If

        If Right Then
            Dim text As New DBText
            text.TextString = "R"
            text.Height = 9

            text.Justify = AttachmentPoint.MiddleLeft
            text.AlignmentPoint = New Point3d(8.3125, 0, 0)

            text.TextStyleId = textStyleId
            text.LayerId = layerId

            entCollection.Add(text)
        End If

        Return entCollection

    End Function

    ''' <summary>
    ''' This returns only references owned by model space, so paper-space references and references
    ''' nested inside other block definitions are filtered out. If the block is not defined, the
    ''' list is empty.
    ''' </summary>
    Public Function GetBlockRefs(ByVal BlockName As String) As List(Of BlockReference)
        Dim blockRefList As New List(Of BlockReference)
        Dim blockId As ObjectId = DwgTools.GetBlockId(BlockName)

        If blockId.IsNull Then Return blockRefList

        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction

            Dim btr As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead)
            Dim blockTr As BlockTableRecord = tr.GetObject(blockId, OpenMode.ForRead)

            ' The arguments request only direct references and force the returned ids to be valid.
            Dim OptionIds As ObjectIdCollection = blockTr.GetBlockReferenceIds(True, True)

            If OptionIds IsNot Nothing Then
                If OptionIds.Count > 0 Then
                    For Each oid As ObjectId In OptionIds
                        Dim bRef As BlockReference = tr.GetObject(oid, OpenMode.ForWrite)
                        ' The ownership test against the model-space record is what excludes
                        ' references placed in layouts or inside other blocks.
                        If bRef.OwnerId = btr.Id Then
                            blockRefList.Add(bRef)
                        End If
                    Next
                End If
            End If
            tr.Commit()
        End Using

        Return blockRefList

    End Function

    ''' <summary>
    ''' Every direct reference to the datum block is erased in any space, with no model-space filter
    ''' unlike GetBlockRefs; the block definition itself stays in the block table.
    ''' </summary>
    Public Sub DeleteOptionDatums()

        Dim optionBlockId As ObjectId = DwgTools.GetBlockId(GarbeRenDefaults.DatumBlockName)
        If optionBlockId.IsNull Then Return

        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction

            Dim blockTr As BlockTableRecord = tr.GetObject(optionBlockId, OpenMode.ForRead)

            Dim OptionIds As ObjectIdCollection = blockTr.GetBlockReferenceIds(True, True)

            If OptionIds IsNot Nothing Then
                If OptionIds.Count > 0 Then
                    For Each oid As ObjectId In OptionIds
                        Dim bRef As BlockReference = tr.GetObject(oid, OpenMode.ForWrite)
                        bRef.Erase()
                    Next
                End If
            End If
            tr.Commit()
        End Using

    End Sub

#End Region

#Region "  Layer Methods  "

    ''' <summary>
    ''' This uses the same linear, case-sensitive search as GetBlockId but against the given
    ''' database; an unmatched name returns the default, null ObjectId.
    ''' </summary>
    Public Function GetLayerId(ByVal db As Database, ByVal LayerName As String) As ObjectId
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim lt As LayerTable = DirectCast(tr.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
            For Each id As ObjectId In lt
                Dim layer As LayerTableRecord = DirectCast(tr.GetObject(id, OpenMode.ForRead), LayerTableRecord)
                If layer.Name.Equals(LayerName) Then Return id
            Next
        End Using
    End Function

    ''' <summary>
    ''' Off and frozen are always set to the same value, so True hides and freezes the layer and
    ''' False turns it on and thaws it.
    ''' </summary>
    Public Sub TurnLayerOff(ByVal oid As ObjectId, ByVal IsOff As Boolean)
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim lyr As LayerTableRecord = DirectCast(tr.GetObject(oid, OpenMode.ForWrite), LayerTableRecord)
            lyr.IsOff = IsOff
            lyr.IsFrozen = IsOff
            tr.Commit()
        End Using
    End Sub

    Public Sub DeleteLayer(ByVal oid As ObjectId)

        Dim layerIds As New ObjectIdCollection
        layerIds.Add(oid)

        ' Purge removes from the collection any id that is still referenced, so the count is 0 for
        ' a layer in use and the layer is left untouched.
        HostApplicationServices.WorkingDatabase.Purge(layerIds)
        If layerIds.Count > 0 Then
            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                Dim obj = tr.GetObject(oid, OpenMode.ForWrite)
                ' An AutoCAD exception from Erase is swallowed, and the transaction is still
                ' committed.
                Try
                    obj.Erase()
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                tr.Commit()
            End Using
        End If

    End Sub

    ''' <summary>
    ''' The layer colour is an ACI index passed through CShort, so a value outside the Short range
    ''' throws before any transaction starts. An empty LineTypeName keeps the default linetype,
    ''' while Nothing would fail at the Equals call.
    ''' </summary>
    Public Function CreateLayer(ByVal LayerName As String, ByVal LayerColor As Integer, ByVal LineTypeName As String, ByVal IsPlottable As Boolean) As ObjectId
        Dim newLayerId As ObjectId
        Dim lyr As New LayerTableRecord
        lyr.Name = LayerName
        lyr.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(ColorMethod.ByAci, CShort(LayerColor))
        lyr.IsPlottable = IsPlottable

        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            If Not LineTypeName.Equals(String.Empty) Then
                Dim id As ObjectId = GetLineTypeId(LineTypeName)
                Try
                    ' If assigning the looked-up linetype id raises an AutoCAD exception, the
                    ' layer is still created with its default linetype.
                    lyr.LinetypeObjectId = id
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
            End If

            Dim lt As LayerTable = DirectCast(tr.GetObject(HostApplicationServices.WorkingDatabase.LayerTableId, OpenMode.ForWrite), LayerTable)
            newLayerId = lt.Add(lyr)
            ' As with block records, the layer is registered with the transaction right after Add
            ' so that Commit makes it permanent; disposing without Commit would discard it.
            tr.AddNewlyCreatedDBObject(lyr, True)
            tr.Commit()
        End Using

        Return newLayerId
    End Function

#End Region

End Module
