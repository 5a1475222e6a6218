' Helpers for the working AutoCAD/AEC drawing. They restore entity layers saved in extension
' dictionaries, flip the Z component of section normals, read layer data into models, zoom the
' view to a set of entities, mirror the whole drawing through the command line, and test or
' release anchors on AEC objects. Each database helper opens its own transaction and commits only
' where it writes. ZoomPolyOpt collects object ids, closes its transaction, and then hands the ids
' to a ZoomObjects routine. MirrorAll reads the project settings to choose the mirror axis.
Imports System.Windows.Media
Imports Autodesk.AutoCAD.ApplicationServices
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports Exception = Autodesk.AutoCAD.Runtime.Exception

Imports Autodesk.Aec.ApplicationServices
Imports Autodesk.Aec.DatabaseServices
Imports Autodesk.Aec.Arch.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common.Models

Partial Public Module DwgTools

#Region "Layers"

    ''' <summary>
    ''' Returns each model-space entity to the layer stored for it. The stored layer sits in a
    ''' nested dictionary of the entity's extension dictionary, under the key OldLayerDictName. That
    ''' nested dictionary holds an Xrecord under the same key, and the Xrecord's first value is the
    ''' layer ObjectId.
    ''' </summary>
    Public Sub RestoreOldLayers()
        Using trx = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction


            Dim ms As BlockTableRecord = DirectCast(trx.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite), BlockTableRecord)

            Dim idCol = ms.Cast(Of Object)()
            ' The ids are cast from the enumerated items, invalid ones are dropped, and the result
            ' is materialized before the loop opens any objects.
            Dim objIds = idCol.Select(Function(id) DirectCast(id, ObjectId)).Where(Function(id As ObjectId) (id.IsValid)).ToList()

            For Each oid In objIds
                Dim ent = DirectCast(trx.GetObject(oid, OpenMode.ForRead), Entity)
                If ent.ExtensionDictionary.IsNull Then Continue For
                Dim entxD = DirectCast(trx.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary)
                If entxD.Contains(GarbeRenDefaults.OldLayerDictName) Then
                    Dim oldDictId = entxD.GetAt(GarbeRenDefaults.OldLayerDictName)
                    Dim oldDict = DirectCast(trx.GetObject(oldDictId, OpenMode.ForRead), DBDictionary)
                    Dim oxRecId = oldDict.GetAt(GarbeRenDefaults.OldLayerDictName)
                    Dim oxRec = DirectCast(trx.GetObject(oxRecId, OpenMode.ForRead), Xrecord)
                    ' Only the first TypedValue is read, and it is taken as an ObjectId. An empty
                    ' Xrecord makes ElementAt throw, and the exception is not caught here.
                    Dim ld As ObjectId = oxRec.Data.AsArray().ElementAt(0).Value
                    ' Reopening the already-open entity for write in the same transaction upgrades
                    ' its open mode, so SetLayerId on ent can modify it.
                    trx.GetObject(oid, OpenMode.ForWrite)
                    ent.SetLayerId(ld, True)
                    trx.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite)
                    ' Removing the nested dictionary entry leaves nothing to restore, so a second
                    ' run skips this entity.
                    entxD.Remove(oldDictId)
                End If
            Next
            ' Without Commit, disposing the transaction would roll back every layer change and
            ' removal.
            trx.Commit()
        End Using
    End Sub


#End Region

    ''' <summary>
    ''' Negates only the Z component of each Section2d normal in the current space. For example, (0,
    ''' 0.6, 0.8) becomes (0, 0.6, -0.8). Running the method twice gives back the original normals.
    ''' </summary>
    Public Sub ResetSectionVectors()

        Using trx = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim currentSpace As BlockTableRecord


            currentSpace = trx.GetObject(HostApplicationServices.WorkingDatabase.CurrentSpaceId, OpenMode.ForWrite)

            For Each id In currentSpace
                ' Every object is opened for write. An AutoCAD runtime exception (Exception is
                ' aliased to that type in the imports) is ignored for that object only, and the
                ' loop moves on.
                Try
                    Dim obj = trx.GetObject(id, OpenMode.ForWrite)

                    If TypeOf obj Is Section2d Then

                        Dim section As Section2d = CType(obj, Section2d)
                        Dim sv As Vector3d = section.Normal

                        Dim newZpos = sv.Z * -1
                        Dim newSv = New Vector3d(sv.X, sv.Y, newZpos)
                        section.Normal = newSv

                    End If
                Catch ex As Exception

                End Try
            Next
            trx.Commit()
        End Using
    End Sub


#Region ":LayerTile"

    ''' <summary>
    ''' An invalid id returns a default LayerModel. Otherwise the model gets the layer record, its
    ''' name, its linetype's name, the display color name and a WPF brush. For example, a layer
    ''' whose color value is 255,128,0 gets a SolidColorBrush of exactly those RGB bytes.
    ''' </summary>
    Public Function GetLayerModel(ByVal db As Database, ByVal oid As ObjectId) As LayerModel
        GetLayerModel = New LayerModel
        If oid.IsValid Then
            ' This transaction only reads, so it is never committed.
            Using trx = db.TransactionManager.StartTransaction()
                Dim ltr = DirectCast(trx.GetObject(oid, OpenMode.ForRead), LayerTableRecord),
                    ltyr = CType(trx.GetObject(ltr.LinetypeObjectId, OpenMode.ForRead),
                                LinetypeTableRecord)
                GetLayerModel =
                    New LayerModel(ltr, ltr.Name, ltyr.Name, ltr.Color.ColorNameForDisplay,
                                    New SolidColorBrush(Color.FromRgb(ltr.Color.ColorValue.R, ltr.Color.ColorValue.G,
                                                                        ltr.Color.ColorValue.B)))
            End Using
        End If


    End Function

    ''' <summary>
    ''' Reads from the working database, not from a database passed in. An invalid id gives Nothing.
    ''' </summary>
    Public Function GetLayer(ByVal oid As ObjectId) As LayerTableRecord
        If oid.IsValid Then
            Using trx = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                Dim layerTr As LayerTableRecord = CType(trx.GetObject(oid, OpenMode.ForRead), LayerTableRecord)
                Return layerTr

            End Using
        Else
            Return Nothing
        End If

    End Function

#End Region

    ''' <summary>
    ''' Gathers model-space entities that carry a PolyOptionLabelDictName entry in their extension
    ''' dictionary. It adds the polyline of po and the block references at each condition's origin
    ''' and destination handles, then zooms to all of them.
    ''' </summary>
    Public Sub ZoomPolyOpt(po As PolyOpt)
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim idCol = New ObjectIdCollection

        Using trx = db.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = CType(trx.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite), BlockTableRecord)


            Dim idColCast = ms.Cast(Of Object)()
            Dim objIds = idColCast.Select(Function(id) DirectCast(id, ObjectId)).Where(Function(id As ObjectId) (id.IsValid)).ToList()


            For Each oid In objIds

                Dim ent = trx.GetObject(oid, OpenMode.ForRead)
                If ent.ExtensionDictionary.IsNull Then Continue For
                Dim entxD = DirectCast(trx.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary)


                Try
                    ' GetAt throws when the key is absent. The surrounding Try therefore works as
                    ' a presence test: entities without the entry are skipped.
                    Dim d1 As ObjectId = entxD.GetAt(GarbeRenDefaults.PolyOptionLabelDictName)
                    If Not d1.IsNull Then
                        idCol.Add(ent.Id)
                    End If
                Catch ex As Autodesk.AutoCAD.Runtime.Exception

                End Try


            Next
            ' The polyline is added even when no labelled entity was found, so the zoom always
            ' gets at least one id.
            idCol.Add(po.Polyline.Id)


            For Each condition In po.Conditions
                Try
                    ' A handle that does not resolve, or an object that is not a BlockReference,
                    ' throws. That condition end is left out, and the opposite end is still tried.
                    Dim bref = CType(trx.GetObject(GetObjectIdByHandle(condition.OriginHandle), OpenMode.ForRead), BlockReference)
                    idCol.Add(bref.Id)
                Catch ex As System.Exception

                End Try


                Try
                    Dim bref = CType(trx.GetObject(GetObjectIdByHandle(condition.DestinationHandle), OpenMode.ForRead), BlockReference)
                    idCol.Add(bref.Id)
                Catch ex As System.Exception

                End Try

            Next

        End Using

        ' Runs after the transaction is disposed. Only the ids are passed on.
        GarbeRen.Acad.Common.ZoomObjects(idCol)

    End Sub

    ''' <summary>
    ''' idCol must hold at least one id, because idCol(0) is read without a check. The matrix comes
    ''' from a new ViewTableRecord's direction, target and twist, so its inverse maps world points
    ''' into that view's coordinates.
    ''' </summary>
    Public Sub ZoomObjects(idCol As ObjectIdCollection)

        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Dim view As New ViewTableRecord()
        Using trx = db.TransactionManager.StartTransaction
            Dim mr As Matrix3d = Matrix3d.PlaneToWorld(view.ViewDirection)

            mr = Matrix3d.Displacement(view.Target - Point3d.Origin) * mr
            mr = Matrix3d.Rotation(-view.ViewTwist, view.ViewDirection,
                                               view.Target) * mr
            mr = mr.Inverse()

            Dim ent = CType(trx.GetObject(idCol(0), OpenMode.ForRead), Entity)
            ' The combined extents start from the first entity, and the loop adds every other
            ' entity's box to them.
            Dim entext = ent.GeometricExtents

            For i = 1 To idCol.Count - 1
                ent = CType(trx.GetObject(idCol(i), OpenMode.ForRead), Entity)
                Dim ent1Ext = ent.GeometricExtents
                entext.AddExtents(ent1Ext)
            Next

            ' The box is transformed into view coordinates, so its X and Y spans become the width
            ' and height on screen.
            entext.TransformBy(mr)

            ' The view is 1.5 times the combined extents and centred on them. For example, X
            ' 0..100 and Y 0..40 give width 150, height 60 and centre (50, 20).
            view.Width = (entext.MaxPoint.X - entext.MinPoint.X) * 1.5
            view.Height = (entext.MaxPoint.Y - entext.MinPoint.Y) * 1.5
            view.CenterPoint =
                New Point2d(
                    (entext.MaxPoint.X + entext.MinPoint.X) / 2,
                    (entext.MaxPoint.Y + entext.MinPoint.Y) / 2)

        End Using
        ' The view is applied after the transaction ends, and Regen then redraws it.
        ed.SetCurrentView(view)
        ed.Regen()
    End Sub


    ''' <summary>
    ''' A point as typed at the command line, "x,y", with a decimal point whatever the culture.
    ''' </summary>
    Public Function CommandPoint(x As Double, y As Double) As String
        ' InvariantCulture keeps the decimal point. For example, 1.5 and -2 give "1.5,-2" even
        ' under a culture that writes decimal commas, which would otherwise add a second comma.
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1}", x, y)
    End Function

    ''' <summary>
    ''' Mirrors everything through the origin about a vertical line (x = 0), or about a horizontal
    ''' line (y = 0) when the project is a rotated plan and IgnoreRotate is False. The closing "y"
    ''' answers the erase-source prompt, so the originals are replaced by the mirrored copies.
    ''' </summary>
    Public Sub MirrorAll(path As String, Optional IgnoreRotate As Boolean = False)

        Dim settings As ProjectSettings
        settings = GarbeRenXml.GetProjectSettings(path)
        Dim IsRp As Boolean = False
        If Not IgnoreRotate Then IsRp = settings.IsRotatedPlan
        Dim plys As List(Of Polyline) = GetDontMirrorPolylines()
        If plys.Count > 0 Then
            ' After "ALL" selects everything, "r" switches selection to remove mode. Each "wp"
            ' polygon built below then lists the outline of one polyline returned by
            ' GetDontMirrorPolylines.
            Dim mirrorStr As String = "mirror ALL r "

            For Each ply In plys
                mirrorStr &= "wp "
                For i = 0 To ply.NumberOfVertices - 1
                    ' Every blank in the command text acts as Enter. For example, one triangle
                    ' (0,0),(10,0),(0,10) yields "mirror ALL r wp 0,0 10,0 0,10  " before the axis
                    ' points are appended.
                    mirrorStr &= CommandPoint(ply.GetPoint2dAt(i).X, ply.GetPoint2dAt(i).Y) & " "
                Next
                mirrorStr &= " "
                ' Once its vertices are in the command text, the polyline is erased, so it is not
                ' mirrored.
                SolveTools.EraseEntity(ply)
            Next
            If Not IsRp Then
                Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand(mirrorStr & " 0,0 0,100 y ")

            Else
                Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand(mirrorStr & " 0,0 100,0 y ")

            End If


        Else
            If Not IsRp Then

                ' The double blank after ALL ends object selection before the two axis points are
                ' given.
                Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand("mirror ALL  0,0 0,100 y ")
            Else
                Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand("mirror ALL  0,0 100,0 y ")
            End If

        End If

    End Sub


#Region ":Anchor"

    ''' <summary>
    ''' Returns True only for a Door, Window, WindowAssembly or MultiViewBlockReference with a
    ''' non-null AnchorId. Every other type, including those that ReleaseAnchor handles, returns
    ''' False.
    ''' </summary>
    Public Function IsAnchored(ent As Entity) As Boolean
        If TypeOf (ent) Is Door Then
            Dim door As Door = CType(ent, Door)
            If door.AnchorId = ObjectId.Null Then Return False Else Return True
        End If

        If TypeOf (ent) Is Window Then
            Dim window As Window = CType(ent, Window)
            If window.AnchorId = ObjectId.Null Then Return False Else Return True
        End If
        If TypeOf (ent) Is WindowAssembly Then
            Dim window As WindowAssembly = CType(ent, WindowAssembly)
            If window.AnchorId = ObjectId.Null Then Return False Else Return True
        End If

        If TypeOf (ent) Is MultiViewBlockReference Then
            Dim obj As MultiViewBlockReference = CType(ent, MultiViewBlockReference)
            If obj.AnchorId = ObjectId.Null Then Return False Else Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Calls ReleaseAnchor on the first matching AEC type in this chain. An entity of any other
    ''' type is left unchanged, and no error is raised.
    ''' </summary>
    Public Sub ReleaseAnchor(ent As Entity)
        If TypeOf (ent) Is Door Then
            Dim obj As Door = CType(ent, Door)
            obj.ReleaseAnchor()
        ElseIf TypeOf (ent) Is Wall Then
            Dim obj As Wall = CType(ent, Wall)
            obj.ReleaseAnchor()

        ElseIf TypeOf (ent) Is Window Then
            Dim obj As Window = CType(ent, Window)
            obj.ReleaseAnchor()
        ElseIf TypeOf (ent) Is WindowAssembly Then
            Dim obj As WindowAssembly = CType(ent, WindowAssembly)
            obj.ReleaseAnchor()

        ElseIf TypeOf (ent) Is Autodesk.Aec.Structural.DatabaseServices.Member Then
            Dim obj As Autodesk.Aec.Structural.DatabaseServices.Member = CType(ent, Autodesk.Aec.Structural.DatabaseServices.Member)
            obj.ReleaseAnchor()

        ElseIf TypeOf (ent) Is Slab Then
            Dim obj As Autodesk.Aec.Arch.DatabaseServices.Slab = CType(ent, Autodesk.Aec.Arch.DatabaseServices.Slab)
            obj.ReleaseAnchor()
        ElseIf TypeOf (ent) Is RoofSlab Then
            Dim obj As Autodesk.Aec.Arch.DatabaseServices.RoofSlab = CType(ent, Autodesk.Aec.Arch.DatabaseServices.RoofSlab)
            obj.ReleaseAnchor()

        ElseIf TypeOf (ent) Is MultiViewBlockReference Then
            Dim obj As MultiViewBlockReference = CType(ent, MultiViewBlockReference)
            obj.ReleaseAnchor()

        ElseIf TypeOf (ent) Is Stair Then
            Dim obj As Stair = CType(ent, Stair)
            obj.ReleaseAnchor()

        ElseIf TypeOf (ent) Is Railing Then
            Dim obj As Railing = CType(ent, Railing)
            obj.ReleaseAnchor()
        ElseIf TypeOf (ent) Is Section2d Then
            Dim obj As Section2d = CType(ent, Section2d)
            obj.ReleaseAnchor()
        ElseIf TypeOf (ent) Is Autodesk.Aec.Arch.DatabaseServices.Space Then
            Dim obj As Autodesk.Aec.Arch.DatabaseServices.Space = CType(ent, Autodesk.Aec.Arch.DatabaseServices.Space)
            obj.ReleaseAnchor()
        ElseIf TypeOf (ent) Is MassElement Then
            Dim obj As MassElement = CType(ent, MassElement)
            obj.ReleaseAnchor()
        End If
    End Sub


    ''' <summary>
    ''' Returns True for exactly the thirteen types that ReleaseAnchor handles, so both lists need
    ''' the same change when a type is added.
    ''' </summary>
    Public Function IsStyleEntity(ent As Entity) As Boolean

        ' MassElement sits outside the parentheses, but OrElse gives the same result either way.
        If (TypeOf (ent) Is Door OrElse
                 TypeOf (ent) Is Wall OrElse
                 TypeOf (ent) Is Window OrElse
                 TypeOf (ent) Is WindowAssembly OrElse
                 TypeOf (ent) Is Autodesk.Aec.Structural.DatabaseServices.Member OrElse
                 TypeOf (ent) Is Autodesk.Aec.Arch.DatabaseServices.Slab OrElse
                 TypeOf (ent) Is Autodesk.Aec.Arch.DatabaseServices.RoofSlab OrElse
                 TypeOf (ent) Is MultiViewBlockReference OrElse
                 TypeOf (ent) Is Stair OrElse
                 TypeOf (ent) Is Railing OrElse
                 TypeOf (ent) Is Section2d OrElse
                 TypeOf (ent) Is Autodesk.Aec.Arch.DatabaseServices.Space) OrElse TypeOf (ent) Is MassElement Then Return True
        Return False
    End Function

#End Region
End Module
