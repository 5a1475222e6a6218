' Provides AutoCAD drawing helpers for a point-in-polyline test, picking the model-space entities
' that lie inside a polyline, switching the active viewport's visual style and view direction,
' setting the current layer, and creating, finding and erasing roof intersection lines.
' InsidePline sums signed angles from GetAngle, which feeds the results of DotProduct and
' CrossProductLength into the local ATan2. GetAllInsidePline calls InsidePline on two corners of
' each entity's extents. CreateRoofLines tags each new xline with an extension-dictionary entry
' named RoofLineDictName. GetRoofLines finds entities by that tag, and DeleteRoofLines erases the
' list it returns.
Imports dg = GarbeRen.Acad.Common.DwgTools
Imports System.Reflection
Imports System.Windows.Forms
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.Windows


Partial Public Module DwgTools

    ''' <summary>
    ''' Winding-angle test. For each edge, it adds the signed angle that the edge subtends at the
    ''' test point. Inside, the sum is about ±2π; outside, it is about 0. Only vertex positions are
    ''' read, so arc segments count as straight chords, and all the math is done in Single
    ''' precision.
    ''' </summary>
    Public Function InsidePline(chkPoint As Point2d, pl As Polyline) As Boolean
        Dim TotalAngle As Single = 0.0F
        Dim xIsOn As Boolean
        Dim xAdjust As Single
        'Adds up the angles subtended by adjacent vertices to the test point
        For I As Integer = 0 To pl.NumberOfVertices - 1
            Dim Pt1, Pt2 As Point2d

            ' Wrapping the last vertex back to vertex 0 closes the loop whether or not the
            ' polyline is flagged Closed.
            If I = pl.NumberOfVertices - 1 Then
                Pt1 = pl.GetPoint2dAt(I)
                Pt2 = pl.GetPoint2dAt(0)
            Else
                Pt1 = pl.GetPoint2dAt(I)
                Pt2 = pl.GetPoint2dAt(I + 1)
            End If
            ' The test point is passed as the middle point B, so the angle is measured at the test
            ' point, turning from the direction of Pt1 to the direction of Pt2.
            Dim Angle As Single = GetAngle(Pt1.X,
                                        Pt1.Y,
                                        chkPoint.X,
                                        chkPoint.Y,
                                        Pt2.X,
                                        Pt2.Y)
            TotalAngle += Angle
        Next I
        xIsOn = False
        xAdjust = 0.1
        ' Abs lets clockwise vertex order, which gives about -2π, pass as well. For example, with
        ' the unit square (0,0),(1,0),(1,1),(0,1) and the point (0.5,0.5), each edge gives dot 0
        ' and cross 0.5, so ATan2 returns π/2. The four edges sum to about 6.283, which lies
        ' inside the window from 6.183 to 6.383.
        If Math.Abs(TotalAngle) > ((2 * Math.PI) - xAdjust) And _
            TotalAngle < ((2 * Math.PI) + xAdjust) Then
            xIsOn = True
        End If

        Return xIsOn

    End Function

    ''' <summary>
    ''' Returns the entities whose extents' lower-left and upper-right XY corners both pass
    ''' InsidePline. The other two corners and the entity's actual shape are not tested. The search
    ''' defaults to model space of the working database, and the transaction is never committed
    ''' because nothing is modified.
    ''' </summary>
    Public Function GetAllInsidePline(pl As Polyline, Optional btr As BlockTableRecord = Nothing) As List(Of Entity)
        Dim _ents As New List(Of Entity)
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            If btr Is Nothing Then
                btr = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead)
            End If
            For Each id As ObjectId In btr
                ' Skips the boundary polyline itself, which would otherwise test against its own
                ' outline.
                If pl.ObjectId = id Then Continue For
                Dim ent As Entity = tr.GetObject(id, OpenMode.ForRead)
                If ent.IsErased Then Continue For
                ' Entities whose GeometricExtents or test throws are left out silently by the
                ' empty Catch.
                Try
                    Dim pt1 As New Point2d(ent.GeometricExtents.MinPoint.X, ent.GeometricExtents.MinPoint.Y)
                    Dim pt2 As New Point2d(ent.GeometricExtents.MaxPoint.X, ent.GeometricExtents.MaxPoint.Y)

                    If dg.InsidePline(pt1, pl) And dg.InsidePline(pt2, pl) Then
                        _ents.Add(ent)
                    End If
                Catch ex As Exception

                End Try
            Next
        End Using
        Return _ents
    End Function

    ''' <summary>
    ''' Dot product of the vectors B→A and B→C. It is zero when they are perpendicular, positive
    ''' below 90° and negative above. GetAngle uses it as the cosine-like term.
    ''' </summary>
    Private Function DotProduct(Ax As Single, _
                            Ay As Single, _
                            Bx As Single, _
                            By As Single, _
                            Cx As Single, _
                            Cy As Single) _
    As Single

        Dim Xab As Single
        Dim Yab As Single
        Dim Xcb As Single
        Dim Ycb As Single

        'Get the vectors b->a and b->c
        Xab = Ax - Bx
        Yab = Ay - By
        Xcb = Cx - Bx
        Ycb = Cy - By

        'Compute the dot product.
        Dim ProductA As Single = Xab * Xcb + Yab * Ycb

        Return ProductA

    End Function

    ''' <summary>
    ''' Z component of the cross product BA × BC, that is |BA|·|BC|·sin of the angle. It is positive
    ''' when BC lies counterclockwise from BA, which gives GetAngle its sign.
    ''' </summary>
    Public Function CrossProductLength(Ax As Single, _
                                   Ay As Single, _
                                   Bx As Single, _
                                   By As Single, _
                                   Cx As Single, _
                                   Cy As Single) _
    As Single

        Dim Xab As Single
        Dim Yab As Single
        Dim Xcb As Single
        Dim Ycb As Single

        'Get the vectors b->a and b->c.
        Xab = Ax - Bx
        Yab = Ay - By
        Xcb = Cx - Bx
        Ycb = Cy - By

        'Compute the cross product.
        Dim ProductB As Single = Xab * Ycb - Yab * Xcb
        Return ProductB
    End Function

    ''' <summary>
    ''' Returns the angle of the vector (adj, opp) from the x-axis in the range (-π, π]. It first
    ''' takes the first-quadrant magnitude, then mirrors it into quadrant II when adj &lt; 0, and
    ''' negates it when opp &lt; 0. For example, opp=1 and adj=-1 give π/4, then 3π/4.
    ''' </summary>
    Public Function ATan2(opp As Single, adj As Single) As Single

        'opposite /  adjacent = tan of the angle  to x-axis
        Dim angleX As Single
        ' A near-zero adjacent value returns ±π/2 directly instead of dividing. When opp is also
        ' 0, the result is +π/2.
        If Math.Abs(adj) < 0.0001 Then
            angleX = Math.PI / 2
        Else
            angleX = Math.Abs(Math.Atan(opp / adj))
        End If

        'adjacent values are < 0  is angle from 90 <- 180
        If adj < 0 Then angleX = Math.PI - angleX

        'opposite values < 0 angle is below x-axis
        If opp < 0 Then angleX = -angleX

        Return angleX

    End Function

    ''' <summary>
    ''' Signed angle at B turning from A to C, found as atan2(cross, dot). The result lies in (-π,
    ''' π] and is positive counterclockwise.
    ''' </summary>
    Public Function GetAngle(Ax As Single, _
                         Ay As Single, _
                         Bx As Single, _
                         By As Single, _
                         Cx As Single, _
                         Cy As Single) _
                                             As Single

        'Compute the dot and cross products
        Dim product As Single = DotProduct(Ax, Ay, Bx, By, Cx, Cy)
        Dim Cross As Single = CrossProductLength(Ax, Ay, Bx, By, Cx, Cy)

        'Calculate the angle
        Dim Angle As Single = ATan2(Cross, product)
        Return Angle

    End Function

    ''' <summary>
    ''' Points the active viewport record ("*Active") at the named entry of the visual style
    ''' dictionary. Any failure, such as an unknown style name or no active document, is caught, so
    ''' the transaction is disposed without commit and nothing changes.
    ''' </summary>
    Public Sub SetVisualStyle(visualStyleName As String)
        'Get the current document and database
        Dim adoc As Document = _
          Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim adb As Database = adoc.Database

        'Etc Editor
        Dim ed As Editor = adoc.Editor

        Try
            'Start a transaction
            Using aTrans As Transaction = _
              adb.TransactionManager.StartTransaction

                '# of VPs > 1 then we are in Model Layout.
                Dim viewPortTable As ViewportTable = _
                  TryCast(aTrans.GetObject(adb.ViewportTableId, OpenMode.ForRead), ViewportTable)

                Dim viewportTableRecord As ViewportTableRecord = _
                  TryCast(aTrans.GetObject(viewPortTable("*Active"), _
                  OpenMode.ForWrite), ViewportTableRecord)

                'Change the visual style
                Dim visualStyleDictionary As DBDictionary = _
                  TryCast(aTrans.GetObject(adb.VisualStyleDictionaryId, _
                  OpenMode.ForRead), DBDictionary)

                ' DBDictionary.GetAt throws for a missing name, and that lands in the outer Catch
                ' before Commit runs.
                viewportTableRecord.VisualStyleId = _
                  (visualStyleDictionary.GetAt(visualStyleName))

                'Save the new object to the database
                aTrans.Commit()
            End Using

            'It is needed to update viewports if changing visual styles in Model Space
            'This will guarantee that if the option to apply the change to all viewports is activated in the Visual Styles Manager(VSM), all the viewports will update.
            ed.UpdateTiledViewportsFromDatabase()
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each value maps in SetView to a view direction vector. The four Iso values are the diagonals
    ''' (±1, ±1, 1).
    ''' </summary>
    Public Enum ViewDirection
        Top
        Bottom
        Front
        Back
        Left
        Right
        SeIso
        SwIso
        NeIso
        NwIso
    End Enum

    Public Sub SetView(vDir As ViewDirection)
        'Get the current document and database
        Dim adoc As Document = _
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = adoc.Database

        'Etc Editor
        Dim ed As Editor = adoc.Editor

        Dim vDirectionVector As New Vector3d

        ' The vector runs from the target toward the viewer. For example, Front uses -Y, so the
        ' drawing is seen from the -Y side.
        Select Case vDir
            Case ViewDirection.Top
                vDirectionVector = Vector3d.ZAxis
            Case ViewDirection.Bottom
                vDirectionVector = Vector3d.ZAxis.Negate
            Case ViewDirection.Front
                vDirectionVector = Vector3d.YAxis.Negate
            Case ViewDirection.Back
                vDirectionVector = Vector3d.YAxis
            Case ViewDirection.Left
                vDirectionVector = Vector3d.XAxis.Negate
            Case ViewDirection.Right
                vDirectionVector = Vector3d.XAxis
            Case ViewDirection.SeIso
                vDirectionVector = New Vector3d(1, -1, 1)
            Case ViewDirection.SwIso
                vDirectionVector = New Vector3d(-1, -1, 1)
            Case ViewDirection.NeIso
                vDirectionVector = New Vector3d(1, 1, 1)
            Case ViewDirection.NwIso
                vDirectionVector = New Vector3d(-1, 1, 1)

        End Select

        ' Recomputes the database extents so that the Extmin/Extmax and Pextmin/Pextmax read below
        ' are current.
        db.UpdateExt(True)
        Try
            Dim viewExt As New Extents3d
            ' Get the extents of the current space
            If db.TileMode = True Then
                viewExt = New Extents3d(db.Extmin, db.Extmax)
            Else
                If CInt(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("CVPORT")) = 1 Then
                    viewExt = New Extents3d(db.Pextmin, db.Pextmax)
                Else
                    viewExt = New Extents3d(db.Extmin, db.Extmax)
                End If
            End If

            Using acTrans As Transaction = _
            db.TransactionManager.StartTransaction()
                Using view As ViewTableRecord = ed.GetCurrentView()

                    ' Builds the display-to-world transform from the new direction vector, the
                    ' current target and the current twist. Its inverse takes the world extents
                    ' into view coordinates, so their X/Y spans become screen width and height.
                    Dim objVecMatrix3d As Matrix3d = Matrix3d.PlaneToWorld(vDirectionVector)
                    objVecMatrix3d = objVecMatrix3d.PreMultiplyBy(Matrix3d.Displacement(view.Target - Point3d.Origin))
                    objVecMatrix3d = objVecMatrix3d.PreMultiplyBy(Matrix3d.Rotation(-view.ViewTwist, _
                                                             view.ViewDirection, _
                                                             view.Target))

                    Dim vecMatrix3d As Matrix3d = objVecMatrix3d.Inverse

                    viewExt.TransformBy(vecMatrix3d)
                    view.ViewDirection = vDirectionVector

                    ' The 1.25 factor leaves a 25% margin. For example, extents 100 units wide
                    ' give a view width of 125.
                    view.Width = (viewExt.MaxPoint.X - viewExt.MinPoint.X) * 1.25
                    view.Height = (viewExt.MaxPoint.Y - viewExt.MinPoint.Y) * 1.25
                    view.CenterPoint = New Point2d((viewExt.MinPoint.X + viewExt.MaxPoint.X) / 2.0, _
                                                   (viewExt.MinPoint.Y + viewExt.MaxPoint.Y) / 2.0)

                    ' The new view takes effect through the editor. The empty Catch swallows
                    ' failures, leaving the view as it was.
                    ed.SetCurrentView(view)

                    acTrans.Commit()
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Case-insensitive search of the layer table that makes the matching layer current. It returns
    ''' True only if the Clayer assignment succeeds, and False when no name matches or the
    ''' assignment throws.
    ''' </summary>
    Public Function SetActiveLayer(LayerName As String) As Boolean
        Dim rv As Boolean = False

        Using th1 As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim lt As LayerTable = th1.GetObject(HostApplicationServices.WorkingDatabase.LayerTableId, OpenMode.ForRead)
            For Each LayerID As ObjectId In lt
                Dim lr As LayerTableRecord = th1.GetObject(LayerID, OpenMode.ForRead)
                If String.Equals(lr.Name, LayerName, StringComparison.OrdinalIgnoreCase) Then
                    Try
                        HostApplicationServices.WorkingDatabase.Clayer = LayerID
                        rv = True
                    Catch ex As System.Exception 'handle the exception if can't set the clayer

                    End Try
                End If
            Next
            th1.Commit()
        End Using

        Return rv
    End Function

    ''' <summary>
    ''' Guarantees that MdiActiveDocument is set for later code by adding a new document and
    ''' activating it when none is active.
    ''' </summary>
    Public Sub EnsureActiveDocument()
        Dim dm As Autodesk.AutoCAD.ApplicationServices.DocumentCollection
        dm = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager

        If dm.MdiActiveDocument Is Nothing Then
            Dim doc As Autodesk.AutoCAD.ApplicationServices.Document
            doc = dm.Add("")
            dm.MdiActiveDocument = doc
        End If
    End Sub

    ''' <summary>
    ''' Compares each slab only with the slabs after it (J starts at I+1), so every pair is
    ''' intersected once. Each element must be a RoofSlab, because the cast sits outside the Try.
    ''' </summary>
    Public Sub CreateRoofLines(SelectedRoofs As ArrayList)
        For I As Integer = 0 To SelectedRoofs.Count - 1
            Dim slb1 As Autodesk.Aec.Arch.DatabaseServices.RoofSlab = SelectedRoofs(I)
            For J As Integer = I + 1 To SelectedRoofs.Count - 1
                Dim slb2 As Autodesk.Aec.Arch.DatabaseServices.RoofSlab = SelectedRoofs(J)
                ' Handles the same slab appearing twice in the list.
                If slb1.ObjectId = slb2.ObjectId Then Continue For
                Dim _sec As Geometry.Line3d = slb1.ExteriorPlane.IntersectWith(slb2.ExteriorPlane)
                ' IntersectWith returns Nothing for parallel exterior planes, so such pairs get no
                ' line.
                If Not _sec Is Nothing Then
                    Try
                        Dim _pt1 As Geometry.Point3d = _sec.PointOnLine
                        ' The second point lies two Direction lengths along the intersection line
                        ' from PointOnLine, which is enough to define the xline.
                        Dim _pt2 As New Geometry.Point3d(_pt1.X + (_sec.Direction.X * 2), _
                                                         _pt1.Y + (_sec.Direction.Y * 2), _
                                                         _pt1.Z + (_sec.Direction.Z * 2))

                        Dim nLine As New Xline
                        nLine.BasePoint = _pt1
                        nLine.SecondPoint = _pt2
                        nLine.ColorIndex = 2
                        ' Both points are flattened to Z=0, so the xline is the plan projection of
                        ' the 3D intersection.
                        nLine.BasePoint = New Point3d(nLine.BasePoint.X, nLine.BasePoint.Y, 0)
                        nLine.SecondPoint = New Point3d(nLine.SecondPoint.X, nLine.SecondPoint.Y, 0)

                        ' Each xline gets its own committed transaction, so lines already created
                        ' stay even if a later pair fails.
                        Using btrTran As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                            Dim btr As BlockTableRecord = btrTran.GetObject(HostApplicationServices.WorkingDatabase.CurrentSpaceId, OpenMode.ForWrite)

                            btr.AppendEntity(nLine)
                            btrTran.AddNewlyCreatedDBObject(nLine, True)

                            ' The extension dictionary can only be created once the xline is in
                            ' the database, which is why this follows AppendEntity and
                            ' AddNewlyCreatedDBObject.
                            nLine.CreateExtensionDictionary()

                            Dim userDataDict As DBDictionary = btrTran.GetObject(nLine.ExtensionDictionary, OpenMode.ForWrite)

                            ' The empty sub-dictionary is only a marker, and GetRoofLines looks
                            ' for its key.
                            Dim nDict As New DBDictionary()
                            userDataDict.SetAt(RoofLineDictName, nDict)
                            btrTran.AddNewlyCreatedDBObject(nDict, True)

                            btrTran.Commit()
                        End Using
                    Catch exc As System.Exception

                    End Try
                End If

            Next
        Next
    End Sub

    ''' <summary>
    ''' Collects model-space entities that carry the RoofLineDictName key in their extension
    ''' dictionary. Only model space is searched, even though CreateRoofLines writes to the current
    ''' space.
    ''' </summary>
    Public Function GetRoofLines() As List(Of Entity)
        Dim _ent As New List(Of Entity)

        Using trans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim btr As BlockTableRecord = trans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead)

            For Each blockID As ObjectId In btr
                Dim ent As Entity = trans.GetObject(blockID, OpenMode.ForRead)
                If ent.IsErased Then Continue For
                If Not ent.ExtensionDictionary.IsNull Then
                    Dim collDict As DBDictionary = trans.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)
                    If collDict.Contains(RoofLineDictName) Then
                        _ent.Add(ent)
                    End If
                End If

            Next
        End Using

        Return _ent
    End Function

    ''' <summary>
    ''' Reopens each entity by ObjectId for write in a single transaction, so a failure before
    ''' Commit leaves every entity in the list unerased.
    ''' </summary>
    Public Sub DeleteRoofLines(RoofLines As List(Of Entity))
        Using trans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()

            For Each ent As Entity In RoofLines
                Dim wEnt As Entity = trans.GetObject(ent.ObjectId, OpenMode.ForWrite)
                wEnt.Erase()
            Next

            trans.Commit()
        End Using
    End Sub

End Module
