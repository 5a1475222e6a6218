' Builds a flat list of PropertyModel entries that describe an AutoCAD or AEC entity.
' GetPropListByEntity reads the entity's reflected properties through TypeDescriptor inside one
' read-only transaction on the working database. It keeps only a few categories and value types
' and turns each kept property into a name/value model. When an ObjectId-valued property points to
' a table record or style, the model also gets every record of that kind as an allowed choice,
' sorted by name. For block references it then appends attribute tags and editable dynamic block
' properties, each group sorted on its own after the ordinary properties.
#Region " Imports "

Imports System.Collections.ObjectModel
Imports System.ComponentModel

Imports Autodesk.Aec.Arch.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common.Models

#End Region ' Imports

Partial Public Module DwgTools

#Region " Methods - Public - Geometry-Specific "

    ''' <summary>
    ''' Returns a new list on every call. A property that throws, is Nothing, or resolves to an
    ''' unhandled object type is omitted, so an empty list is a possible result.
    ''' </summary>
    Public Function GetPropListByEntity(ByVal ent As Entity) As List(Of PropertyModel)
        Dim PropList As New List(Of PropertyModel)
        ' One transaction serves every lookup below: resolving ObjectId values, scanning symbol
        ' tables and style dictionaries, and reopening a block reference. Every open is ForRead
        ' and Commit is never called, so disposing it at End Using writes nothing back.
        Using tx As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            ' Get Autocad props
            Dim tp As Type = ent.GetType()
            ' TypeDescriptor exposes the runtime type's properties together with their Category
            ' attributes, which the two filters below depend on. The entity's actual subtype, such
            ' as a Wall or a BlockReference, decides which properties appear here.
            For Each pd As PropertyDescriptor In TypeDescriptor.GetProperties(tp)
                ' Skip not viewable props
                If pd.Category <> "General" AndAlso pd.Category <> "Dimensions" AndAlso
                       pd.Category <> "Location" AndAlso pd.Category <> "Misc" AndAlso
                       Not (TypeOf (ent) Is Autodesk.Aec.Structural.DatabaseServices.Member AndAlso
                       pd.Category = "Geometry") Then
                    ' Only the General, Dimensions, Location and Misc categories pass, plus
                    ' Geometry when the entity is a structural Member. A Geometry-category
                    ' property is dropped on any other entity type but kept on a Member.
                    Continue For
                End If
                If Not pd.PropertyType Is GetType(Double) AndAlso
                       Not pd.PropertyType Is GetType(Point2d) AndAlso
                       Not pd.PropertyType Is GetType(Point3d) AndAlso
                       Not pd.PropertyType Is GetType(ObjectId) AndAlso
                       Not pd.PropertyType Is GetType(Autodesk.AutoCAD.Colors.Color) AndAlso
                       Not pd.PropertyType Is GetType(String) AndAlso
                       Not (TypeOf (ent) Is Hatch AndAlso pd.Name = "PatternName") Then
                    ' The second filter works on value type. Double, Point2d, Point3d, ObjectId,
                    ' Color and String are handled by the branches below, and a Hatch's
                    ' PatternName is let through as well. Everything else, such as Boolean or enum
                    ' properties, is dropped.
                    Continue For
                End If
                ' Process prop
                Dim val As Object = Nothing
                Dim sval As String = String.Empty
                ' Each property is read inside its own Try. An exception from GetValue, any
                ' GetObject call or a conversion discards only this property, including a
                ' PropertyModel half-built before the failure, and the loop moves on to the next
                ' one.
                Try
                    val = pd.GetValue(ent)
                    ' A Nothing value produces no entry at all, not an empty one.
                    If val IsNot Nothing Then
                        If pd.PropertyType Is GetType(ObjectId) Then
                            ' The id is opened so its runtime type and name can be inspected.
                            ' Apart from the block case, which branch runs depends on that
                            ' object's type, not on the property's name.
                            Dim o As DBObject = tx.GetObject(CType(val, ObjectId), OpenMode.ForRead)
                            Dim pm As PropertyModel = Nothing

                            ' Get database-wide object id list by type (a lot of code)
                            If pd.Name = "BlockTableRecord" AndAlso TypeOf (o) Is BlockTableRecord Then
                                ' Block definitions are matched only when the property is
                                ' literally named BlockTableRecord. The whole block table is then
                                ' scanned so that other blocks can be offered as choices.
                                Dim btr As BlockTableRecord = CType(o, BlockTableRecord)
                                pm = New PropertyModel(pd.Name, btr.Name)
                                ' The current value is stored twice: as plain text through the
                                ' constructor, and as an ObjectIdModel pairing the id with the
                                ' name.
                                pm.ValueAsObjectIdModel = New ObjectIdModel(val, btr.Name)
                                Dim bt As BlockTable = CType(tx.GetObject(HostApplicationServices.WorkingDatabase.BlockTableId, OpenMode.ForRead), BlockTable)
                                For Each tBtrId As ObjectId In bt
                                    Dim tBtr As BlockTableRecord = CType(tx.GetObject(tBtrId, OpenMode.ForRead), BlockTableRecord)
                                    ' Anonymous block definitions are left out of the choices. A
                                    ' reference to an anonymous block therefore has a current
                                    ' value that is not among its allowed values.
                                    If tBtr.IsAnonymous Then
                                    Else
                                        pm.AllowedObjectIdModels.Add(New ObjectIdModel(tBtrId, tBtr.Name))
                                    End If
                                Next

                            ElseIf TypeOf (o) Is LinetypeTableRecord Then
                                Dim ltt As LinetypeTableRecord = CType(o, LinetypeTableRecord)
                                pm = New PropertyModel(pd.Name, ltt.Name)
                                pm.ValueAsObjectIdModel = New ObjectIdModel(val, ltt.Name)
                                ' Unlike the block case, every record in the linetype table is
                                ' offered, with no filtering.
                                Dim lt As LinetypeTable = CType(tx.GetObject(HostApplicationServices.WorkingDatabase.LinetypeTableId, OpenMode.ForRead), LinetypeTable)
                                For Each tLtId As ObjectId In lt
                                    Dim tLt As LinetypeTableRecord = CType(tx.GetObject(tLtId, OpenMode.ForRead), LinetypeTableRecord)
                                    pm.AllowedObjectIdModels.Add(New ObjectIdModel(tLtId, tLt.Name))
                                Next

                            ElseIf TypeOf (o) Is LayerTableRecord Then
                                Dim lrr As LayerTableRecord = CType(o, LayerTableRecord)
                                pm = New PropertyModel(pd.Name, lrr.Name)
                                pm.ValueAsObjectIdModel = New ObjectIdModel(val, lrr.Name)
                                ' Layers are matched by the resolved object's type, whatever the
                                ' property is called, and every layer in the table is offered.
                                Dim lr As LayerTable = CType(tx.GetObject(HostApplicationServices.WorkingDatabase.LayerTableId, OpenMode.ForRead), LayerTable)
                                For Each tLrId As ObjectId In lr
                                    Dim tLr As LayerTableRecord = CType(tx.GetObject(tLrId, OpenMode.ForRead), LayerTableRecord)
                                    pm.AllowedObjectIdModels.Add(New ObjectIdModel(tLrId, tLr.Name))
                                Next

                            ElseIf TypeOf (o) Is WallStyle Then
                                Dim ws As WallStyle = CType(o, WallStyle)
                                pm = New PropertyModel(pd.Name, ws.Name)
                                pm.ValueAsObjectIdModel = New ObjectIdModel(val, ws.Name)
                                ' AEC styles are kept in dictionaries rather than symbol tables. A
                                ' dictionary wrapper is created for the working database, and its
                                ' Records supply the style ids. Each remaining style branch
                                ' repeats this pattern with its own dictionary class.
                                Dim wss As New Autodesk.Aec.Arch.DatabaseServices.DictionaryWallStyle(HostApplicationServices.WorkingDatabase)
                                For Each twsId As ObjectId In wss.Records
                                    Dim tWs As WallStyle = CType(tx.GetObject(twsId, OpenMode.ForRead), WallStyle)
                                    pm.AllowedObjectIdModels.Add(New ObjectIdModel(twsId, tWs.Name))
                                Next

                            ElseIf TypeOf (o) Is WindowStyle Then
                                Dim ws As WindowStyle = CType(o, WindowStyle)
                                pm = New PropertyModel(pd.Name, ws.Name)
                                pm.ValueAsObjectIdModel = New ObjectIdModel(val, ws.Name)
                                Dim wss As New DictionaryWindowStyle(HostApplicationServices.WorkingDatabase)
                                For Each twsId As ObjectId In wss.Records
                                    Dim tWs As WindowStyle = CType(tx.GetObject(twsId, OpenMode.ForRead), WindowStyle)
                                    pm.AllowedObjectIdModels.Add(New ObjectIdModel(twsId, tWs.Name))
                                Next

                            ElseIf TypeOf (o) Is DoorStyle Then
                                Dim ws As DoorStyle = CType(o, DoorStyle)
                                pm = New PropertyModel(pd.Name, ws.Name)
                                pm.ValueAsObjectIdModel = New ObjectIdModel(val, ws.Name)
                                Dim wss As New Autodesk.Aec.Arch.DatabaseServices.DictionaryDoorStyle(HostApplicationServices.WorkingDatabase)
                                For Each twsId As ObjectId In wss.Records
                                    Dim tWs As DoorStyle = CType(tx.GetObject(twsId, OpenMode.ForRead), DoorStyle)
                                    pm.AllowedObjectIdModels.Add(New ObjectIdModel(twsId, tWs.Name))
                                Next

                            ElseIf TypeOf (o) Is WindowAssemblyStyle Then
                                Dim wa As WindowAssemblyStyle = CType(o, WindowAssemblyStyle)
                                pm = New PropertyModel(pd.Name, wa.Name)
                                pm.ValueAsObjectIdModel = New ObjectIdModel(val, wa.Name)
                                Dim was As New DictionaryWindowAssemblyStyle(HostApplicationServices.WorkingDatabase)
                                For Each twsId As ObjectId In was.Records
                                    Dim tWs As WindowAssemblyStyle = CType(tx.GetObject(twsId, OpenMode.ForRead), WindowAssemblyStyle)
                                    pm.AllowedObjectIdModels.Add(New ObjectIdModel(twsId, tWs.Name))
                                Next
                            ElseIf TypeOf (o) Is Autodesk.Aec.Structural.DatabaseServices.MemberStyle Then
                                Dim mbrStyle As Autodesk.Aec.Structural.DatabaseServices.MemberStyle = CType(o, Autodesk.Aec.Structural.DatabaseServices.MemberStyle)
                                pm = New PropertyModel(pd.Name, mbrStyle.Name)
                                pm.ValueAsObjectIdModel = New ObjectIdModel(val, mbrStyle.Name)
                                Dim mss As New Autodesk.Aec.Structural.DatabaseServices.DictionaryMemberStyle(HostApplicationServices.WorkingDatabase)
                                For Each tmsId As ObjectId In mss.Records
                                    Dim tMs As Autodesk.Aec.Structural.DatabaseServices.MemberStyle = CType(tx.GetObject(tmsId, OpenMode.ForRead), Autodesk.Aec.Structural.DatabaseServices.MemberStyle)
                                    pm.AllowedObjectIdModels.Add(New ObjectIdModel(tmsId, tMs.Name))
                                Next
                            ElseIf TypeOf (o) Is SlabStyle Then
                                Dim ss As SlabStyle = CType(o, SlabStyle)
                                pm = New PropertyModel(pd.Name, ss.Name)
                                pm.ValueAsObjectIdModel = New ObjectIdModel(val, ss.Name)
                                Dim sss As New DictionarySlabStyle(HostApplicationServices.WorkingDatabase)
                                For Each tssId As ObjectId In sss.Records
                                    Dim tSs As SlabStyle = CType(tx.GetObject(tssId, OpenMode.ForRead), SlabStyle)
                                    pm.AllowedObjectIdModels.Add(New ObjectIdModel(tssId, tSs.Name))
                                Next
                            ElseIf TypeOf (o) Is RoofSlabStyle Then
                                Dim rss As RoofSlabStyle = CType(o, RoofSlabStyle)
                                pm = New PropertyModel(pd.Name, rss.Name)
                                pm.ValueAsObjectIdModel = New ObjectIdModel(val, rss.Name)
                                Dim rsss As New DictionaryRoofSlabStyle(HostApplicationServices.WorkingDatabase)
                                For Each trssId As ObjectId In rsss.Records
                                    Dim tRss As RoofSlabStyle = CType(tx.GetObject(trssId, OpenMode.ForRead), RoofSlabStyle)
                                    pm.AllowedObjectIdModels.Add(New ObjectIdModel(trssId, tRss.Name))
                                Next
                            ElseIf TypeOf (o) Is Autodesk.Aec.DatabaseServices.MultiViewBlockDefinition Then
                                Dim mvb As Autodesk.Aec.DatabaseServices.MultiViewBlockDefinition = CType(o, Autodesk.Aec.DatabaseServices.MultiViewBlockDefinition)
                                pm = New PropertyModel(pd.Name, mvb.Name)
                                pm.ValueAsObjectIdModel = New ObjectIdModel(val, mvb.Name)
                                Dim mbds As New Autodesk.Aec.DatabaseServices.DictionaryMultiViewBlockDefinition(HostApplicationServices.WorkingDatabase)
                                For Each tmbdId As ObjectId In mbds.Records
                                    Dim tMbd As Autodesk.Aec.DatabaseServices.MultiViewBlockDefinition = CType(tx.GetObject(tmbdId, OpenMode.ForRead), Autodesk.Aec.DatabaseServices.MultiViewBlockDefinition)
                                    pm.AllowedObjectIdModels.Add(New ObjectIdModel(tmbdId, tMbd.Name))
                                Next
                            ElseIf TypeOf (o) Is StairStyle Then
                                Dim ss As StairStyle = CType(o, StairStyle)
                                pm = New PropertyModel(pd.Name, ss.Name)
                                pm.ValueAsObjectIdModel = New ObjectIdModel(val, ss.Name)
                                Dim sss As New DictionaryStairStyle(HostApplicationServices.WorkingDatabase)
                                For Each tssId As ObjectId In sss.Records
                                    Dim tSs As StairStyle = CType(tx.GetObject(tssId, OpenMode.ForRead), StairStyle)
                                    pm.AllowedObjectIdModels.Add(New ObjectIdModel(tssId, tSs.Name))
                                Next
                            ElseIf TypeOf (o) Is RailingStyle Then
                                Dim rs As RailingStyle = CType(o, RailingStyle)
                                pm = New PropertyModel(pd.Name, rs.Name)
                                pm.ValueAsObjectIdModel = New ObjectIdModel(val, rs.Name)
                                Dim rss As New DictionaryRailingStyle(HostApplicationServices.WorkingDatabase)
                                For Each trsId As ObjectId In rss.Records
                                    Dim tRs As RailingStyle = CType(tx.GetObject(trsId, OpenMode.ForRead), RailingStyle)
                                    pm.AllowedObjectIdModels.Add(New ObjectIdModel(trsId, tRs.Name))
                                Next
                            ElseIf TypeOf (o) Is Autodesk.Aec.DatabaseServices.Section2dStyle Then
                                Dim s2ds As Autodesk.Aec.DatabaseServices.Section2dStyle = CType(o, Autodesk.Aec.DatabaseServices.Section2dStyle)
                                pm = New PropertyModel(pd.Name, s2ds.Name)
                                pm.ValueAsObjectIdModel = New ObjectIdModel(val, s2ds.Name)
                                Dim s2dss As New Autodesk.Aec.DatabaseServices.DictionarySection2dStyle(HostApplicationServices.WorkingDatabase)
                                For Each trssId As ObjectId In s2dss.Records
                                    Dim ts2ds As Autodesk.Aec.DatabaseServices.Section2dStyle = CType(tx.GetObject(trssId, OpenMode.ForRead), Autodesk.Aec.DatabaseServices.Section2dStyle)
                                    pm.AllowedObjectIdModels.Add(New ObjectIdModel(trssId, ts2ds.Name))
                                Next
                            ElseIf TypeOf (o) Is SpaceStyle Then
                                Dim ss As SpaceStyle = CType(o, SpaceStyle)
                                pm = New PropertyModel(pd.Name, ss.Name)
                                pm.ValueAsObjectIdModel = New ObjectIdModel(val, ss.Name)
                                Dim sss As New DictionarySpaceStyle(HostApplicationServices.WorkingDatabase)
                                For Each tssId As ObjectId In sss.Records
                                    Dim tSs As SpaceStyle = CType(tx.GetObject(tssId, OpenMode.ForRead), SpaceStyle)
                                    pm.AllowedObjectIdModels.Add(New ObjectIdModel(tssId, tSs.Name))
                                Next
                            ElseIf TypeOf (o) Is Autodesk.Aec.DatabaseServices.MassElementStyle Then
                                Dim mes As Autodesk.Aec.DatabaseServices.MassElementStyle = CType(o, Autodesk.Aec.DatabaseServices.MassElementStyle)
                                pm = New PropertyModel(pd.Name, mes.Name)
                                pm.ValueAsObjectIdModel = New ObjectIdModel(val, mes.Name)
                                Dim mess As New Autodesk.Aec.DatabaseServices.DictionaryMassElementStyle(HostApplicationServices.WorkingDatabase)
                                For Each tmesId As ObjectId In mess.Records
                                    Dim tMes As Autodesk.Aec.DatabaseServices.MassElementStyle = CType(tx.GetObject(tmesId, OpenMode.ForRead), Autodesk.Aec.DatabaseServices.MassElementStyle)
                                    pm.AllowedObjectIdModels.Add(New ObjectIdModel(tmesId, tMes.Name))
                                Next
                            End If
                            ' If the resolved object matched none of the branches above, for
                            ' example a text style record, pm stays Nothing and the property is
                            ' left out entirely.
                            If pm IsNot Nothing Then
                                pm.IsObjectId = True
                                ' The choices are replaced by a new ObservableCollection sorted by
                                ' Name. Choices collected as Walls, Brick, Default come out as
                                ' Brick, Default, Walls.
                                pm.AllowedObjectIdModels = New ObservableCollection(Of ObjectIdModel)(pm.AllowedObjectIdModels.OrderBy(Function(oim As ObjectIdModel) oim.Name).ToList())
                                PropList.Add(pm)
                            End If

                        ElseIf pd.PropertyType Is GetType(Autodesk.AutoCAD.Colors.Color) Then
                            Dim c As Autodesk.AutoCAD.Colors.Color = CType(val, Autodesk.AutoCAD.Colors.Color)
                            ' A color is stored by its display name and flagged IsColor. No list
                            ' of allowed values is built for it.
                            Dim pm = New PropertyModel(pd.Name, c.ColorNameForDisplay)
                            pm.IsColor = True
                            PropList.Add(pm)

                        ElseIf pd.PropertyType Is GetType(String) Then
                            ' AndAlso binds tighter than OrElse, so this reads as PatternName
                            ' OrElse (writable AndAlso not Layer AndAlso not Linetype).
                            ' PatternName is kept even when read-only, and other read-only strings
                            ' are dropped. Layer and Linetype strings are also dropped, so layers
                            ' and linetypes appear only through ObjectId properties that resolve
                            ' to their table records.
                            If pd.Name = "PatternName" OrElse Not pd.IsReadOnly AndAlso pd.Name <> "Layer" AndAlso pd.Name <> "Linetype" Then
                                sval = val.ToString()
                                Dim pm = New PropertyModel(pd.Name, sval)
                                PropList.Add(pm)
                            End If
                        Else
                            ' Doubles and points fall through to ToString, so a Point3d becomes a
                            ' single text value rather than separate coordinates.
                            sval = val.ToString()
                            If pd.Name = "Rotation" Then
                                ' Rotation is converted from radians to degrees and rounded to two
                                ' decimals. For example, 0.785398 gives 0.785398 * 180 / π ≈
                                ' 45.0000, which rounds to 45, and 1 radian gives 57.2958, which
                                ' rounds to 57.3.
                                sval = Math.Round(Convert.ToDouble(sval) * 180 / Math.PI, 2)
                            End If
                            Dim pm = New PropertyModel(pd.Name, sval)
                            PropList.Add(pm)
                        End If
                    End If

                Catch ex As Exception
                    ' eat errors.
                End Try
            Next
            ' Attributes and dynamic properties are gathered in separate lists so each group can
            ' be sorted on its own and appended after the ordinary properties.
            Dim dynPropList As New List(Of PropertyModel)
            Dim attPropList As New List(Of PropertyModel)
            ' Get Dynamic Block Props
            If TypeOf (ent) Is BlockReference Then
                ' The reference is reopened through its ObjectId in this transaction instead of
                ' being used as passed, so the entity must belong to the working database. This
                ' section has no Try, so a failure here reaches the caller.
                Dim bref As BlockReference = CType(tx.GetObject(ent.ObjectId, OpenMode.ForRead), BlockReference)
                If bref.IsDynamicBlock Then
                    Dim props As DynamicBlockReferencePropertyCollection = bref.DynamicBlockReferencePropertyCollection
                    For Each prop As DynamicBlockReferenceProperty In props
                        ' Read-only dynamic properties never reach the list.
                        If prop.ReadOnly Then
                            Continue For
                        End If

                        ' Only these four type codes are accepted. A property with any other code
                        ' is skipped.
                        If Not prop.PropertyTypeCode = 1 _
                               AndAlso Not prop.PropertyTypeCode = 2 _
                               AndAlso Not prop.PropertyTypeCode = 3 _
                               AndAlso Not prop.PropertyTypeCode = 5 Then
                            Continue For
                        End If
                        ' Process dynamic block prop
                        Dim pm As New PropertyModel(prop.PropertyName, prop.Value.ToString, True)
                        For Each allowedValue As String In prop.GetAllowedValues()
                            pm.AllowedValues.Add(allowedValue)
                        Next
                        dynPropList.Add(pm)
                    Next

                End If

                ' The Count check only avoids an empty loop. Each attribute becomes an entry named
                ' by its tag and holding its text, with True as the fourth constructor argument.
                If bref.AttributeCollection.Count > 0 Then
                    For Each attObjId As ObjectId In bref.AttributeCollection
                        Dim att As AttributeReference = CType(tx.GetObject(attObjId, OpenMode.ForRead), AttributeReference)
                        Dim pm = New PropertyModel(att.Tag, att.TextString, False, True)

                        attPropList.Add(pm)
                    Next

                End If
            End If
            ' The final order is built in three runs: ordinary properties sorted by name, then
            ' attributes sorted by tag, then dynamic properties sorted by name. For example,
            ' Layer, Color, Rotation and tags TITLE, NO and parameters Flip, Distance end as
            ' Color, Layer, Rotation, NO, TITLE, Distance, Flip.
            PropList = PropList.OrderBy(Function(pm As PropertyModel) pm.Name).ToList()
            ' insert attribute collection props into PropList
            For Each attPm As PropertyModel In attPropList.OrderBy(Function(pm As PropertyModel) pm.Name).ToList()
                PropList.Add(attPm)
            Next
            ' insert dynamic block props into PropList
            For Each dynPm As PropertyModel In dynPropList.OrderBy(Function(pm As PropertyModel) pm.Name).ToList()
                PropList.Add(dynPm)
            Next

        End Using
        ' By this point the Using block has disposed the transaction, and only the PropertyModel
        ' list built from the values read is returned.
        Return PropList
    End Function

#End Region ' Methods - Public - Geometry-Specific

End Module
