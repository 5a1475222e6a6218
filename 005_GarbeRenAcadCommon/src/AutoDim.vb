' Draws linear dimensions in model space from marker block references for all four sides of a
' plan: front and back get horizontal dimensions, left and right get vertical ones. The
' constructor looks up the dimension style and layer once, and GenerateAutoDims makes that layer
' current, runs HorzDims for front and back and VertDims for left and right, then restores the
' layer and can erase the markers. Each side reads its wall markers through GetWallDimBlocks and
' its opening markers through GetOpgDimBlocks. It then stacks up to three rows outward from the
' walls: opening rows, a wall-to-wall row and an overall row. Each side runs in its own
' transaction, which is committed before the next side starts.
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Microsoft.Win32
Imports Autodesk.AutoCAD.Windows
Imports GarbeRen.Acad.Common.Models
Public Class AutoDim

    ''' <summary>
    ''' Holds the per-side offsets and spacings read by HorzDims and VertDims, plus the style and
    ''' layer names resolved in the constructor.
    ''' </summary>
    Private ads As AutoDimSettings
    ''' <summary>
    ''' Looked up once in the constructor and passed to every RotatedDimension this class creates.
    ''' </summary>
    Private DimStyleID As ObjectId
    ''' <summary>
    ''' Looked up once in the constructor and made the current layer by GenerateAutoDims while
    ''' dimensions are drawn.
    ''' </summary>
    Private DimLayerId As ObjectId



    ''' <summary>
    ''' Applies along the measured axis only, so markers at X 50 and X 50.4 produce no horizontal
    ''' dimension between them.
    ''' </summary>
    Private MinDim As Double = 1.0 'inches = 1", to avoid zero-dimensions

    ''' <summary>
    ''' The dimension builders never set a layer themselves, so this method switches the current
    ''' layer around them. When DelBlocks is True, it also erases every marker block once all four
    ''' sides have been dimensioned.
    ''' </summary>
    Public Sub GenerateAutoDims(ByVal DelBlocks As Boolean)

        With HostApplicationServices.WorkingDatabase
            ' Saved so the drawing's current layer can be put back after the four sides are done.
            Dim StartLayer As ObjectId = .Clayer

            'Try making the autodim layer current
            Try
                ' If assigning the layer throws, the method returns before any dimension is drawn
                ' or any marker is erased.
                .Clayer = DimLayerId
            Catch ex As Exception
                Exit Sub
            End Try

            ' The four calls run one after another, each committing its own transaction, so a
            ' failure on a later side leaves the earlier sides' dimensions in place.
            HorzDims(GarbeRen.Acad.Common.Models.AutoDimOrientation.Front)
            HorzDims(GarbeRen.Acad.Common.Models.AutoDimOrientation.Back)
            VertDims(GarbeRen.Acad.Common.Models.AutoDimOrientation.Left)
            VertDims(GarbeRen.Acad.Common.Models.AutoDimOrientation.Right)

            'Set layer back to what it was before making dims
            .Clayer = StartLayer
            ' Markers are removed only after all four sides have read them, because the builders
            ' locate their points from these same block references.
            If DelBlocks = True Then
                Using tr As Transaction = .TransactionManager.StartTransaction
                    ' Walks the current space, while the builders always write to model space.
                    Dim btrModel As BlockTableRecord = tr.GetObject(.CurrentSpaceId, OpenMode.ForRead)
                    For Each ID As ObjectId In btrModel
                        Dim ent As Entity = tr.GetObject(ID, OpenMode.ForRead)
                        If TypeOf ent Is BlockReference Then
                            Dim bref As BlockReference = ent
                            ' DynamicBlockTableRecord resolves a dynamic block's anonymous
                            ' reference back to its named definition, so the name test also
                            ' matches markers whose dynamic properties were changed.
                            Dim btr As BlockTableRecord = tr.GetObject(bref.DynamicBlockTableRecord, OpenMode.ForRead)
                            ' Twelve marker names are tested: eight wall names (four sides and
                            ' four corners) and four opening names. Every other block reference is
                            ' left alone.
                            If btr.Name = GarbeRenDefaults.AutoDim_Wall_F OrElse btr.Name = GarbeRenDefaults.AutoDim_Wall_B OrElse
                               btr.Name = GarbeRenDefaults.AutoDim_Wall_L OrElse btr.Name = GarbeRenDefaults.AutoDim_Wall_R OrElse
                               btr.Name = GarbeRenDefaults.AutoDim_Wall_FL OrElse btr.Name = GarbeRenDefaults.AutoDim_Wall_FR OrElse
                               btr.Name = GarbeRenDefaults.AutoDim_Wall_BL OrElse btr.Name = GarbeRenDefaults.AutoDim_Wall_BR OrElse
                               btr.Name = GarbeRenDefaults.AutoDim_Opg_F OrElse btr.Name = GarbeRenDefaults.AutoDim_Opg_B OrElse
                               btr.Name = GarbeRenDefaults.AutoDim_Opg_L OrElse btr.Name = GarbeRenDefaults.AutoDim_Opg_R Then
                                ' Within one transaction, GetObject on an already opened id
                                ' upgrades that object's open mode, which is what allows
                                ' bref.Erase on the next line.
                                tr.GetObject(bref.ObjectId, OpenMode.ForWrite)
                                bref.Erase()
                            End If
                        End If

                    Next
                    ' Without this commit, disposing the transaction would abort it and undo every
                    ' erase.
                    tr.Commit()
                End Using
            End If 'DelBlocks = True
        End With '.WorkingDatabase
    End Sub

    ''' <summary>
    ''' Builds the horizontal rows for the front or back side. Rows are placed at dimY, which starts
    ''' at the offset beyond the outermost wall marker and moves one spacing further out for each
    ''' extra row.
    ''' </summary>
    Private Sub HorzDims(ByVal orient As AutoDimOrientation)
        Dim dimOffset As Double = 0, dimSpacing As Double = 0
        If orient = AutoDimOrientation.Front Then
            dimOffset = ads.FrontOffset
            dimSpacing = ads.FrontSpacing
        ElseIf orient = AutoDimOrientation.Back Then
            dimOffset = ads.BackOffset
            dimSpacing = ads.BackSpacing
        End If

        ' Negating both values flips the direction. Front rows go below the lowest wall marker and
        ' back rows go above the highest. For example, with markers at Y 0 and Y 10 and an offset
        ' of 24, front dimY is -24 and back dimY is 10 - (-24) = 34.
        If orient = AutoDimOrientation.Back Then
            dimOffset = -dimOffset
            dimSpacing = -dimSpacing
        End If

        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim wallDimBlockRefs As List(Of BlockReference) = GetWallDimBlocks(orient)
            Dim opgDimBlockRefs As List(Of BlockReference) = GetOpgDimBlocks(orient)

            ' Dimensions are always appended to model space, whatever space is current.
            Dim btr As BlockTableRecord = tr.GetObject(Autodesk.AutoCAD.DatabaseServices.SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)
            Dim objSort As IOrderedEnumerable(Of BlockReference)
            Dim dimY, lineX As Double
            Dim firstPt, lastPt As Point3d
            ' At least two wall markers are needed to form a segment. With zero or one, this side
            ' gets no dimensions, but its empty transaction is still committed.
            If wallDimBlockRefs.Count > 1 Then
                If orient = AutoDimOrientation.Front Then
                    objSort = wallDimBlockRefs.OrderBy(Function(brec) brec.Position.Y)
                    dimY = objSort(0).Position.Y - dimOffset
                Else 'GarbeRen.Acad.Common.Models.AutoDimOrientation.Back 
                    objSort = wallDimBlockRefs.OrderBy(Function(brec) brec.Position.Y)
                    dimY = objSort(objSort.Count - 1).Position.Y - dimOffset
                End If
                ' The lowest-X and highest-X wall markers are the end points of the overall
                ' dimension, and lineX is the midpoint between them.
                objSort = wallDimBlockRefs.OrderBy(Function(brec) brec.Position.X)

                firstPt = objSort(0).Position
                lastPt = objSort(objSort.Count - 1).Position
                lineX = (lastPt.X + firstPt.X) / 2
                ' Builds the row closest to the walls. Each chain of adjacent wall segments that
                ' contain openings is dimensioned marker to marker. For example, walls at X 0, 100
                ' and 200 with openings at 30 and 60 give 0-30, 30-60 and 60-100, and the segment
                ' from 100 to 200 gets nothing in this row.
                If opgDimBlockRefs.Count > 0 Then

                    objSort = wallDimBlockRefs.OrderBy(Function(bref) bref.Position.X)
                    Dim dimPoints As New List(Of BlockReference)
                    Dim i As Integer = 0

                    ' i is the index of the current segment's left wall marker and stays below
                    ' objSort.Count - 1, so objSort(i + 1) is always valid.
                    While True
                        dimPoints = New List(Of BlockReference)
                        While True
                            Dim firstRef As BlockReference = objSort(i)
                            Dim lastRef As BlockReference = objSort(i + 1)
                            ' The test is strict, so an opening exactly at a wall marker's X, or
                            ' outside the span of the wall markers, is never dimensioned. The
                            ' query is lazy and runs again for Count and for the loop.
                            Dim wallSegRefs = From OpgBref As BlockReference In opgDimBlockRefs
                                              Where OpgBref.Position.X > firstRef.Position.X And OpgBref.Position.X < lastRef.Position.X

                            If wallSegRefs.Count > 0 Then 'at least one opening block
                                ' Only the first segment of a chain adds its left wall, because
                                ' each later segment's left wall is the previous segment's right
                                ' wall, which is already in the list.
                                If dimPoints.Count < 1 Then dimPoints.Add(firstRef)
                                For Each wsBref As BlockReference In wallSegRefs
                                    dimPoints.Add(wsBref)
                                Next
                                dimPoints.Add(lastRef)
                                i += 1
                                If i = objSort.Count - 1 Then
                                    Exit While
                                End If
                            Else 'no openings in this segment
                                ' A segment with no openings ends the current chain. Any points
                                ' already gathered are drawn below, and the next chain starts at
                                ' the next segment.
                                i += 1
                                Exit While
                            End If

                        End While

                        If dimPoints.Count > 1 Then
                            Dim dpoints As List(Of BlockReference)
                            ' Openings are collected in the order the list supplies them, not by
                            ' X, so the points are sorted before consecutive pairs are
                            ' dimensioned.
                            dpoints = (From BRef As BlockReference
                                             In dimPoints
                                       Order By BRef.Position.X).ToList

                            For j As Integer = 0 To dpoints.Count - 2
                                Dim DimFirst As BlockReference = dpoints(j)
                                Dim DimLast As BlockReference = dpoints(j + 1)
                                If Math.Abs(DimLast.Position.X - DimFirst.Position.X) < MinDim Then Continue For 'skip too-short (zero) dimension
                                Dim lineX1 As Double = (DimFirst.Position.X + DimLast.Position.X) / 2
                                ' A rotation of 0 measures the X distance between the two markers.
                                ' The line point's Y places the dimension on the current row, and
                                ' its X is the midpoint between the markers.
                                Dim hDim As New RotatedDimension(0, DimFirst.Position, DimLast.Position,
                                                              New Point3d(lineX1, dimY, 0),
                                                              Nothing, DimStyleID)
                                btr.AppendEntity(hDim)
                                tr.AddNewlyCreatedDBObject(hDim, True)
                            Next
                        End If

                        ' Ends the scan after the last segment, whether that segment ended a chain
                        ' or had no openings.
                        If i = objSort.Count - 1 Then
                            Exit While
                        End If
                    End While

                    ' The wall-to-wall row moves one spacing further out, but only when an opening
                    ' row was built.
                    dimY -= dimSpacing

                End If 'opgDimBlockRefs.Count > 0

                ' Dimensions every pair of adjacent wall markers by X, whether or not they contain
                ' openings.
                objSort = wallDimBlockRefs.OrderBy(Function(bref) bref.Position.X)
                Dim dimPointsList As List(Of BlockReference) = objSort.ToList()
                For j As Integer = 0 To dimPointsList.Count - 2
                    Dim DimFirst As BlockReference = dimPointsList(j)
                    Dim DimLast As BlockReference = dimPointsList(j + 1)
                    If Math.Abs(DimLast.Position.X - DimFirst.Position.X) < MinDim Then Continue For 'skip too-short (zero) dimension
                    Dim lineX1 As Double = (DimFirst.Position.X + DimLast.Position.X) / 2
                    Dim hDim As New RotatedDimension(0, DimFirst.Position, DimLast.Position,
                                                  New Point3d(lineX1, dimY, 0),
                                                  Nothing, DimStyleID)
                    btr.AppendEntity(hDim)
                    tr.AddNewlyCreatedDBObject(hDim, True)
                Next

                ' overall dim (if more than 2 wall blocks)
                If wallDimBlockRefs.Count > 2 And Math.Abs(lastPt.X - firstPt.X) >= MinDim Then
                    ' The overall dimension is added only when there are three or more wall
                    ' markers, since with two it would repeat the single wall-to-wall dimension.
                    ' It sits one more spacing out.
                    dimY -= dimSpacing
                    Dim hDim As New RotatedDimension(0, firstPt, lastPt,
                                                  New Point3d(lineX, dimY, 0),
                                                  Nothing, DimStyleID)
                    btr.AppendEntity(hDim)
                    tr.AddNewlyCreatedDBObject(hDim, True)
                End If


            End If

            ' Commits the dimensions for this side before the caller moves on to the next
            ' orientation.
            tr.Commit()

        End Using

    End Sub
    ''' <summary>
    ''' Mirrors HorzDims with X and Y swapped. Rows sit left of the leftmost wall marker for Left
    ''' and right of the rightmost for Right, and the segments are ordered by Y.
    ''' </summary>
    Private Sub VertDims(ByVal orient As AutoDimOrientation)
        Dim dimOffset As Double = 0
        Dim dimSpacing As Double = 0

        If orient = AutoDimOrientation.Left Then
            dimOffset = ads.LeftOffset
            dimSpacing = ads.LeftSpacing
        ElseIf orient = AutoDimOrientation.Right Then
            dimOffset = ads.RightOffset
            dimSpacing = ads.RightSpacing
        End If

        ' A rotation of 90 degrees makes every RotatedDimension below measure the Y distance
        ' between its points.
        Const RotAngleV As Double = Math.PI / 2

        'if orient = Left then use offset as is, else negate it to put the dim to the right
        If orient = AutoDimOrientation.Right Then
            dimOffset = -dimOffset
            dimSpacing = -dimSpacing
        End If

        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim wallDimBlockRefs As List(Of BlockReference) = GetWallDimBlocks(orient)
            Dim opgDimBlockRefs As List(Of BlockReference) = GetOpgDimBlocks(orient)

            Dim btr As BlockTableRecord = tr.GetObject(Autodesk.AutoCAD.DatabaseServices.SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)
            Dim objSort As IOrderedEnumerable(Of BlockReference)
            Dim dimX, lineY As Double
            Dim firstPt, lastPt As Point3d

            If wallDimBlockRefs.Count > 1 Then
                If orient = AutoDimOrientation.Left Then
                    objSort = wallDimBlockRefs.OrderBy(Function(brec) brec.Position.X)
                    ' For example, with wall markers at X 0 and X 80 and an offset of 24, Left
                    ' rows start at X -24.
                    dimX = objSort(0).Position.X - dimOffset

                Else 'GarbeRen.Acad.Common.Models.AutoDimOrientation.Right
                    objSort = wallDimBlockRefs.OrderBy(Function(brec) brec.Position.X)
                    ' For the same markers, Right uses the negated offset, so rows start at 80 -
                    ' (-24) = 104.
                    dimX = objSort(objSort.Count - 1).Position.X - dimOffset
                End If
                objSort = wallDimBlockRefs.OrderBy(Function(brec) brec.Position.Y)
                firstPt = objSort(0).Position
                lastPt = objSort(objSort.Count - 1).Position
                lineY = (lastPt.Y + firstPt.Y) / 2
                If opgDimBlockRefs.Count > 0 Then

                    ' Uses the same chaining as the horizontal case. Consecutive Y segments that
                    ' contain openings are merged into one run of points, and a segment without
                    ' openings closes the run.
                    objSort = wallDimBlockRefs.OrderBy(Function(bref) bref.Position.Y)
                    Dim dimPoints As New List(Of BlockReference)
                    Dim i As Integer = 0

                    While True
                        dimPoints = New List(Of BlockReference)
                        While True
                            Dim firstRef As BlockReference = objSort(i)
                            Dim lastRef As BlockReference = objSort(i + 1)
                            Dim wallSegRefs = From OpgBref As BlockReference In opgDimBlockRefs
                                              Where OpgBref.Position.Y > firstRef.Position.Y And OpgBref.Position.Y < lastRef.Position.Y

                            If wallSegRefs.Count > 0 Then 'at least one opening block
                                If dimPoints.Count < 1 Then dimPoints.Add(firstRef)
                                For Each wsBref As BlockReference In wallSegRefs
                                    dimPoints.Add(wsBref)
                                Next
                                dimPoints.Add(lastRef)
                                i += 1
                                If i = objSort.Count - 1 Then
                                    Exit While
                                End If
                            Else 'no openings in this segment
                                i += 1
                                Exit While
                            End If

                        End While

                        If dimPoints.Count > 1 Then
                            Dim dpoints As List(Of BlockReference)
                            dpoints = (From BRef As BlockReference
                                             In dimPoints
                                       Order By BRef.Position.Y).ToList

                            For j As Integer = 0 To dpoints.Count - 2
                                Dim DimFirst As BlockReference = dpoints(j)
                                Dim DimLast As BlockReference = dpoints(j + 1)
                                If Math.Abs(DimLast.Position.Y - DimFirst.Position.Y) < MinDim Then Continue For 'skip too-short (zero) dimension
                                Dim lineY1 As Double = (DimFirst.Position.Y + DimLast.Position.Y) / 2
                                Dim vDim As New RotatedDimension(RotAngleV, DimFirst.Position, DimLast.Position,
                                                              New Point3d(dimX, lineY1, 0),
                                                              Nothing, DimStyleID)
                                btr.AppendEntity(vDim)
                                tr.AddNewlyCreatedDBObject(vDim, True)
                            Next
                        End If

                        If i = objSort.Count - 1 Then
                            Exit While
                        End If
                    End While

                    ' The wall-to-wall column shifts one spacing outward only when an opening
                    ' column was built.
                    dimX -= dimSpacing

                End If 'opgDimBlockRefs.Count > 0

                objSort = wallDimBlockRefs.OrderBy(Function(bref) bref.Position.Y)
                Dim dimPointsList As List(Of BlockReference) = objSort.ToList()

                For j As Integer = 0 To dimPointsList.Count - 2
                    Dim DimFirst As BlockReference = dimPointsList(j)
                    Dim DimLast As BlockReference = dimPointsList(j + 1)
                    If Math.Abs(DimLast.Position.Y - DimFirst.Position.Y) < MinDim Then Continue For 'skip too-short (zero) dimension
                    Dim lineY1 As Double = (DimFirst.Position.Y + DimLast.Position.Y) / 2
                    Dim vDim As New RotatedDimension(RotAngleV, DimFirst.Position, DimLast.Position,
                                                  New Point3d(dimX, lineY1, 0),
                                                  Nothing, DimStyleID)
                    btr.AppendEntity(vDim)
                    tr.AddNewlyCreatedDBObject(vDim, True)
                Next

                ' overall dim (if more than 2 wall blocks)
                If wallDimBlockRefs.Count > 2 And Math.Abs(lastPt.Y - firstPt.Y) >= MinDim Then
                    ' The overall vertical dimension spans the lowest and highest wall markers and
                    ' is centred at lineY, one spacing beyond the previous column.
                    dimX -= dimSpacing
                    Dim vDim As New RotatedDimension(RotAngleV, firstPt, lastPt,
                                                  New Point3d(dimX, lineY, 0),
                                                  Nothing, DimStyleID)
                    btr.AppendEntity(vDim)
                    tr.AddNewlyCreatedDBObject(vDim, True)
                End If
            End If 'wallDimBlocks.Count > 1

            tr.Commit()

        End Using
    End Sub

    ''' <summary>
    ''' Each side gathers its own wall markers plus the two corner markers that touch it. A corner
    ''' marker therefore serves two sides, so FL is used by both Front and Left. The order of the
    ''' list does not matter, because callers sort it.
    ''' </summary>
    Public Function GetWallDimBlocks(ByVal orient As AutoDimOrientation) As List(Of BlockReference)

        Dim retList As New List(Of BlockReference)

        If orient = AutoDimOrientation.Front Then
            For Each row As BlockReference In DwgTools.GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_F)
                retList.Add(row)
            Next
            For Each row As BlockReference In DwgTools.GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_FL)
                retList.Add(row)
            Next
            For Each row As BlockReference In DwgTools.GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_FR)
                retList.Add(row)
            Next


        ElseIf orient = AutoDimOrientation.Back Then

            For Each row As BlockReference In DwgTools.GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_B)
                retList.Add(row)
            Next
            For Each row As BlockReference In DwgTools.GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_BL)
                retList.Add(row)
            Next
            For Each row As BlockReference In DwgTools.GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_BR)
                retList.Add(row)
            Next

        ElseIf orient = AutoDimOrientation.Left Then

            For Each row As BlockReference In DwgTools.GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_L)
                retList.Add(row)
            Next
            For Each row As BlockReference In DwgTools.GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_FL)
                retList.Add(row)
            Next
            For Each row As BlockReference In DwgTools.GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_BL)
                retList.Add(row)
            Next

        ElseIf orient = AutoDimOrientation.Right Then


            For Each row As BlockReference In DwgTools.GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_R)
                retList.Add(row)
            Next
            For Each row As BlockReference In DwgTools.GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_FR)
                retList.Add(row)
            Next
            For Each row As BlockReference In DwgTools.GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_BR)
                retList.Add(row)
            Next

        End If

        Return retList

    End Function

    ''' <summary>
    ''' Opening markers belong to exactly one side. For any orientation other than the four tested,
    ''' the freshly created empty list is returned.
    ''' </summary>
    Public Function GetOpgDimBlocks(ByVal orient As AutoDimOrientation) As List(Of BlockReference)

        Dim retList As New List(Of BlockReference)

        If orient = AutoDimOrientation.Front Then retList = DwgTools.GetBlockRefs(GarbeRenDefaults.AutoDim_Opg_F)
        If orient = AutoDimOrientation.Back Then retList = DwgTools.GetBlockRefs(GarbeRenDefaults.AutoDim_Opg_B)
        If orient = AutoDimOrientation.Left Then retList = DwgTools.GetBlockRefs(GarbeRenDefaults.AutoDim_Opg_L)
        If orient = AutoDimOrientation.Right Then retList = DwgTools.GetBlockRefs(GarbeRenDefaults.AutoDim_Opg_R)
        Return retList

    End Function


    'constructor
    Public Sub New(ByVal _ads As AutoDimSettings)
        ads = _ads
        ' Both ids are resolved against the database that is current when the object is built and
        ' are reused unchanged by every later GenerateAutoDims call.
        DimStyleID = DwgTools.GetDimStyleId(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase, ads.DimStyle.Name)
        DimLayerId = DwgTools.GetLayerId(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase, ads.AutoDimLayer.Name)
    End Sub

End Class
