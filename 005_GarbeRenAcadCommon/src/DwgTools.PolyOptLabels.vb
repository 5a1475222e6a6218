' Draws the annotation for one polyline option. For each condition that links an origin block
' reference to a destination block reference, it adds a curved connector between the two block
' positions and a rotated MText rule label at the connector's peak. It then adds one title MText,
' listing every rule, under the lower-left corner of the polyline's extents. The arc and spline
' variants share the same geometry and run inside the caller's transaction, appending to the block
' table record passed in. Each created entity gets an extension dictionary holding an empty
' sub-dictionary whose name tags its kind. DeleteAllOptionLabels passes those same names to
' DeleteOptionLabels.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common.Models

Partial Public Module DwgTools

    ''' <summary>
    ''' Adds a polyline option label from the given PolyOpt object
    ''' </summary>
    ''' <param name="po">PolyOpt object with option information</param>
    ''' <param name="ms">Model Space block table record</param>
    ''' <param name="tr">An open IDE transaction</param>
    ''' <param name="LabelLayerId">GarbeRen Option Label layer id</param>
    ''' <param name="TitleLayerId">GarbeRen Option Label Title layer id</param>
    ''' <remarks>Information about each label is stored via extension dictionaries</remarks>
    Public Sub AddPolyOptLabel(po As PolyOpt, ms As BlockTableRecord, tr As Transaction,
        LabelLayerId As ObjectId, TitleLayerId As ObjectId)

        ' The polyline's geometric extents drive three things: which side each connector bulges
        ' toward, the title's text height and the title's position.
        Dim pl As Polyline = po.Polyline

        'define label contents for the title
        Dim lbltext As String = ""
        ' Each condition is handled on its own. A condition whose handles do not resolve, whose
        ' two blocks share an XY position, or that raises an AutoCAD runtime exception is skipped,
        ' and the loop moves to the next one.
        For Each cond As PolyOptCond In po.Conditions

            Try

                ' Both handles must resolve to valid object ids before anything is opened. The
                ' handle lookup runs again below for each GetObject call.
                If GetObjectIdByHandle(cond.OriginHandle).IsValid And GetObjectIdByHandle(cond.DestinationHandle).IsValid = True Then

                    Dim bref1 As BlockReference = CType(tr.GetObject(GetObjectIdByHandle(cond.OriginHandle),
                        OpenMode.ForRead), BlockReference)
                    Dim bref2 As BlockReference = CType(tr.GetObject(GetObjectIdByHandle(cond.DestinationHandle),
                        OpenMode.ForRead), BlockReference)

                    ' Continue For leaves the Try block and jumps straight to the next condition.
                    If bref1.ObjectId.IsValid = False Then Continue For
                    If bref2.ObjectId.IsValid = False Then Continue For

                    'name points
                    Dim point1 As Point3d = bref1.Position
                    Dim point2 As Point3d = bref2.Position

                    'determine if line won't generate
                    If point1.X = point2.X And point1.Y = point2.Y Then
                        ' Coincident XY positions give a zero-length chord, and no three-point arc
                        ' can pass through them. Exit Try drops to the end of the Try block, so
                        ' nothing is drawn for this condition. Z is ignored in this test.
                        Exit Try
                    End If

                    'test for legibility 	
                    Dim lnTest As Line = New Line(point1, point2)

                    ' Clockwise decides which side of the chord the label point is pushed to. True
                    ' means to the left of the direction from point1 to point2. The four side
                    ' flags record which half of the polyline's extents point1 lies in.
                    Dim Clockwise As Boolean = True
                    Dim Above As Boolean = False
                    Dim Below As Boolean = False
                    Dim Left As Boolean = False
                    Dim Right As Boolean = False

                    'set if line should run overbase side 
                    If po.Polyline.GeometricExtents.MaxPoint.Y - point1.Y < point1.Y - po.Polyline.GeometricExtents.MinPoint.Y Then
                        Above = True
                    Else
                        Below = True
                    End If

                    ' Same test on X. Right is set when point1 is nearer the maximum X than the
                    ' minimum X.
                    If po.Polyline.GeometricExtents.MaxPoint.X - point1.X < point1.X - po.Polyline.GeometricExtents.MinPoint.X Then
                        Right = True
                    Else
                        Left = True
                    End If

                    ' Line.Angle is the chord direction in radians, in [0, 2π). It is converted to
                    ' degrees in [0, 360) for the quadrant tests below.
                    Dim capScreenAngle As Double = lnTest.Angle * 180 / Math.PI

                    ' And binds tighter than Or, so this reads as angle <= 45 Or (315 <= angle <=
                    ' 360). The four ranges together cover the whole circle, so exactly one branch
                    ' sets Clockwise. Each branch pushes the bulge toward the nearer edge. For
                    ' example, a chord heading along +X from a point in the lower half gets
                    ' Clockwise False, so it bulges downward.
                    If capScreenAngle <= 45 Or capScreenAngle >= 315 And capScreenAngle <= 360 Then
                        Clockwise = If(Below = True, False, True)
                    ElseIf capScreenAngle > 45 And capScreenAngle < 135 Then
                        Clockwise = If(Right = True, False, True)
                    ElseIf capScreenAngle >= 135 And capScreenAngle <= 225 Then
                        Clockwise = If(Above = True, False, True)
                    ElseIf capScreenAngle > 225 And capScreenAngle < 315 Then
                        Clockwise = If(Left = True, False, True)
                    End If

                    ' Adding 90 degrees turns the chord direction into its left-hand normal. The
                    ' sine and cosine of this angle give the perpendicular offset.
                    capScreenAngle = capScreenAngle + 90

                    'get labels location point
                    Dim labelLength As Double = lnTest.Length / 4
                    ' The label point sits a quarter of the chord length off the chord's midpoint.
                    ' For example, point1 (0,0) to point2 (10,0): the angle 0 becomes 90, the
                    ' length is 2.5, arcVert1 = 2.5 and arcVert2 ≈ 0. That gives (5, 2.5), or (5,
                    ' -2.5) when Clockwise is False.
                    Dim arcVert1 As Double = labelLength * Math.Sin(capScreenAngle * Math.PI / 180)
                    Dim arcVert2 As Double = labelLength * Math.Cos(capScreenAngle * Math.PI / 180)
                    Dim lnCentX As Double = (point1.X + point2.X) / 2
                    Dim lnCentY As Double = (point1.Y + point2.Y) / 2

                    If Clockwise = False Then
                        arcVert1 = -arcVert1
                        arcVert2 = -arcVert2
                    End If

                    ' The label location is also the arc's middle point. Its Z is forced to 0
                    ' whatever the block elevations are.
                    Dim labelLocation As Point3d = New Point3d(lnCentX + arcVert2, lnCentY + arcVert1, 0)

                    'draw arc and line
                    Dim CAarc As CircularArc3d = New CircularArc3d(point1, labelLocation, point2)

                    ' The rays from the arc centre to each end give the start and end angles for a
                    ' real Arc entity. An Arc always sweeps counterclockwise from StartAngle to
                    ' EndAngle.
                    Dim lna As Line = New Line(CAarc.Center, point1)
                    Dim lnb As Line = New Line(CAarc.Center, point2)
                    Dim lndAngle1 As Double = lna.Angle * 180 / Math.PI
                    Dim lndAngle2 As Double = lnb.Angle * 180 / Math.PI

                    ' The start and end are ordered so the counterclockwise sweep is the short way
                    ' between the ends. That matches the three-point arc, because a rise of a
                    ' quarter chord is less than a semicircle. Worked example, chord (0,0)-(10,0)
                    ' with peak (5,2.5): centre (5,-3.75), radius 6.25, angle1 ≈ 143.13, angle2 ≈
                    ' 36.87. dist1 ≈ -106.26, so CircAng1 = 36.87 and CircAng2 = 143.13, and the
                    ' sweep passes through the peak.
                    Dim dist1 As Double = lndAngle2 - lndAngle1
                    Dim CircAng1 As Double
                    Dim CircAng2 As Double

                    If dist1 > 0 Then
                        If dist1 < 180 Then
                            CircAng1 = lna.Angle
                            CircAng2 = lnb.Angle
                        Else
                            CircAng1 = lnb.Angle
                            CircAng2 = lna.Angle
                        End If
                    Else
                        If Math.Abs(dist1) > 180 Then
                            CircAng1 = lna.Angle
                            CircAng2 = lnb.Angle
                        Else
                            CircAng1 = lnb.Angle
                            CircAng2 = lna.Angle
                        End If
                    End If

                    Dim lnptrn As Line = New Line(point1, labelLocation)

                    ' Only this arc is added to the drawing. The temporary lines and the
                    ' CircularArc3d only supply angles and are disposed at the end.
                    Dim cc As Arc = New Arc(CAarc.Center, CAarc.Radius, CircAng1, CircAng2)
                    cc.LayerId = LabelLayerId
                    ms.AppendEntity(cc)
                    tr.AddNewlyCreatedDBObject(cc, True)

                    'add dictionary information
                    cc.CreateExtensionDictionary()
                    Dim d1 As DBDictionary = CType(tr.GetObject(cc.ExtensionDictionary,
                        OpenMode.ForWrite), DBDictionary)
                    Dim dict As New DBDictionary()
                    d1.SetAt(GarbeRenDefaults.PolyOptionLabelDictName, dict)
                    ' Every new DBObject, including the sub-dictionary, must be registered with
                    ' the transaction so it is committed or aborted with the other entities.
                    tr.AddNewlyCreatedDBObject(dict, True)

                    'add label text
                    Dim hl As MText = New MText()
                    hl.LayerId = LabelLayerId
                    ' The label is centred on the arc's peak (MiddleCenter attachment), so the
                    ' text sits on the curve.
                    hl.TextStyleId = GetTextStyleId("Standard")


                    hl.Location = labelLocation

                    ' The inline colour codes give the verb ("Move If" or "Stretch If", from
                    ' po.Stretch) and the rule text different colours.
                    If po.Stretch = False Then
                        hl.Contents = "{\C0;Move If} {\C3;" & cond.Rule & "}"
                    Else
                        hl.Contents = "{\C0;Stretch If} {\C3;" & cond.Rule & "}"
                    End If

                    hl.Color = GarbeRenDefaults.OptionTitleLayerColor
                    hl.Annotative = AnnotativeStates.True
                    hl.Attachment = AttachmentPoint.MiddleCenter

                    ' The text height is 5% of the arc length, capped at 8. In the worked example
                    ' the arc length is about 11.59, so the height is about 0.58.
                    Dim lh As Double = cc.Length * 0.05
                    If lh > 8 Then lh = 8
                    hl.TextHeight = lh
                    ' The background fill masks the arc behind the text so the rule stays legible.
                    hl.BackgroundFill = True
                    hl.UseBackgroundColor = True

                    ' Rotate the Text
                    Dim thetaRad As Double
                    ' The chord angle is rounded to whole degrees. Angles in (90, 270] are turned
                    ' by 180 so the text never reads upside down. For example, a chord at 180
                    ' gives a rotation of 360, which reads like 0.
                    Dim thetaDeg As Integer = CType(lnTest.Angle * 180 / Math.PI, Integer)
                    If thetaDeg > 90 And thetaDeg <= 270 Then
                        thetaDeg = thetaDeg + 180
                    End If
                    thetaRad = thetaDeg * Math.PI / 180
                    hl.Rotation = thetaRad

                    ' The label is tagged with the same dictionary name as its arc, so both are
                    ' removed by the same PolyOptionLabelDictName pass in DeleteAllOptionLabels.
                    ms.AppendEntity(hl)

                    tr.AddNewlyCreatedDBObject(hl, True)

                    'add dictionary information
                    hl.CreateExtensionDictionary()
                    Dim d2 As DBDictionary = CType(tr.GetObject(hl.ExtensionDictionary,
                        OpenMode.ForWrite), DBDictionary)
                    Dim dict1 As New DBDictionary()
                    d2.SetAt(GarbeRenDefaults.PolyOptionLabelDictName, dict1)
                    tr.AddNewlyCreatedDBObject(dict1, True)

                    ' These helper geometries were never added to the database, so they are
                    ' disposed here instead of being handed to the transaction.
                    lnTest.Dispose()
                    lna.Dispose()
                    lnb.Dispose()
                    lnptrn.Dispose()
                    CAarc.Dispose()

                End If

            Catch ex As Autodesk.AutoCAD.Runtime.Exception

            End Try

        Next

        'add the overall option title
        For Each cond As PolyOptCond In po.Conditions
            ' Joins the rules of all conditions, including skipped ones, with CRLF line breaks.
            ' For example, rules "A" and "B" give "A" + CRLF + "B". With no conditions the title
            ' contents are empty.
            If Not String.IsNullOrEmpty(lbltext) Then lbltext &= vbCrLf
            lbltext &= cond.Rule
        Next

        'add label
        Dim m As MText = New MText
        m.LayerId = TitleLayerId
        ' The title height is 5% of the polyline's X extent, capped at 12. Its top-left corner is
        ' placed one text height right of and below the extents' minimum corner. For example, a
        ' width of 100 gives height 5 at (MinX+5, MinY-5).
        m.TextHeight = (pl.GeometricExtents.MaxPoint.X - pl.GeometricExtents.MinPoint.X) * 0.05
        If m.TextHeight > 12 Then m.TextHeight = 12
        m.Location = New Point3d(pl.GeometricExtents.MinPoint.X + m.TextHeight,
            pl.GeometricExtents.MinPoint.Y - m.TextHeight, 0)
        m.Contents = lbltext
        m.Annotative = AnnotativeStates.True
        m.Attachment = AttachmentPoint.TopLeft
        ms.AppendEntity(m)
        tr.AddNewlyCreatedDBObject(m, True)

        'add dictionary information
        m.CreateExtensionDictionary()
        ' The title carries its own sub-dictionary name, PolyOptionTitleDictName, so
        ' DeleteAllOptionLabels can keep titles while removing labels.
        Dim d As DBDictionary = CType(tr.GetObject(m.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)
        Dim dict2 As New DBDictionary()
        ' The sub-dictionary's elements are treated as hard-owned, which affects how its entries
        ' are handled in operations such as WBLOCK and purge.
        dict2.TreatElementsAsHard = True
        d.SetAt(GarbeRenDefaults.PolyOptionTitleDictName, dict2)
        tr.AddNewlyCreatedDBObject(dict2, True)

        'add entity handle refs from polyline to title
        tr.GetObject(dict2.ObjectId, OpenMode.ForWrite)
        ' The Xrecord stores the polyline's ObjectId under group code 330, a soft-pointer
        ' reference. It lets code starting from the title find the polyline it describes. The
        ' Xrecord uses the same key as the sub-dictionary.
        Dim xre1 As Xrecord = New Xrecord
        Dim rb1 As ResultBuffer = New ResultBuffer(New TypedValue(330, pl.ObjectId))
        xre1.Data = rb1
        dict2.SetAt(GarbeRenDefaults.PolyOptionTitleDictName, xre1)
        tr.AddNewlyCreatedDBObject(xre1, True)

    End Sub

    ''' <summary>
    ''' Adds a polyline option with a spline label from the given PolyOpt object
    ''' </summary>
    ''' <param name="po">PolyOpt object with option information</param>
    ''' <param name="ms">Model Space block table record</param>
    ''' <param name="tr">An open IDE transaction</param>
    ''' <param name="LabelLayerId">GarbeRen Option Label layer id</param>
    ''' <param name="TitleLayerId">GarbeRen Option Label Title layer id</param>
    ''' <remarks>Information about each label is stored via extension dictionaries</remarks>
    Public Sub AddSplinePolyOptLabel(po As PolyOpt, ms As BlockTableRecord, tr As Transaction,
        LabelLayerId As ObjectId, TitleLayerId As ObjectId)

        ' Same layout as AddPolyOptLabel. The difference is that the connector is a splined leader
        ' through the computed peak rather than an arc entity.
        Dim pl As Polyline = po.Polyline

        'define label contents for the title
        Dim lbltext As String = ""
        For Each cond As PolyOptCond In po.Conditions
            Try

                ' Same validation as the arc variant. An unresolved handle, an invalid id, a
                ' coincident pair of points or an AutoCAD runtime exception each skip just this
                ' condition.
                If GetObjectIdByHandle(cond.OriginHandle).IsValid And GetObjectIdByHandle(cond.DestinationHandle).IsValid = True Then

                    Dim bref1 As BlockReference = CType(tr.GetObject(GetObjectIdByHandle(cond.OriginHandle),
                        OpenMode.ForRead), BlockReference)
                    Dim bref2 As BlockReference = CType(tr.GetObject(GetObjectIdByHandle(cond.DestinationHandle),
                        OpenMode.ForRead), BlockReference)

                    If bref1.ObjectId.IsValid = False Then Continue For
                    If bref2.ObjectId.IsValid = False Then Continue For

                    'name points
                    Dim point1, point2 As Point3d
                    point1 = bref1.Position
                    point2 = bref2.Position

                    'determine if line won't generate
                    If point1.X = point2.X And point1.Y = point2.Y Then
                        Exit Try
                    End If

                    'test for legibility 	
                    Dim lnTest As Line = New Line(point1, point2)

                    Dim Clockwise As Boolean = True
                    Dim Above As Boolean = False
                    Dim Below As Boolean = False
                    Dim Left As Boolean = False
                    Dim Right As Boolean = False

                    'set if line should run overbase side 
                    If po.Polyline.GeometricExtents.MaxPoint.Y - point1.Y < point1.Y - po.Polyline.GeometricExtents.MinPoint.Y Then
                        Above = True
                    Else
                        Below = True
                    End If

                    If po.Polyline.GeometricExtents.MaxPoint.X - point1.X < point1.X - po.Polyline.GeometricExtents.MinPoint.X Then
                        Right = True
                    Else
                        Left = True
                    End If

                    Dim capScreenAngle As Double = lnTest.Angle * 180 / Math.PI

                    ' Same quadrant rules as the arc variant. Exactly one branch runs for any
                    ' angle in [0, 360).
                    If capScreenAngle <= 45 Or capScreenAngle >= 315 And capScreenAngle <= 360 Then
                        Clockwise = If(Below = True, False, True)
                    ElseIf capScreenAngle > 45 And capScreenAngle < 135 Then
                        Clockwise = If(Right = True, False, True)
                    ElseIf capScreenAngle >= 135 And capScreenAngle <= 225 Then
                        Clockwise = If(Above = True, False, True)
                    ElseIf capScreenAngle > 225 And capScreenAngle < 315 Then
                        Clockwise = If(Left = True, False, True)
                    End If

                    capScreenAngle = capScreenAngle + 90

                    'get labels location point
                    Dim labelLength As Double = lnTest.Length / 4
                    Dim arcVert1, arcVert2, lnCentX, lnCentY As Double
                    ' The peak is a quarter chord length off the chord midpoint, along the left
                    ' normal, and flipped when Clockwise is False.
                    arcVert1 = labelLength * Math.Sin(capScreenAngle * Math.PI / 180)
                    arcVert2 = labelLength * Math.Cos(capScreenAngle * Math.PI / 180)
                    lnCentX = (point1.X + point2.X) / 2
                    lnCentY = (point1.Y + point2.Y) / 2

                    If Clockwise = False Then
                        arcVert1 = -arcVert1
                        arcVert2 = -arcVert2
                    End If

                    Dim labelLocation As Point3d = New Point3d(lnCentX + arcVert2, lnCentY + arcVert1, 0)

                    'draw arc and line
                    Dim CAarc As CircularArc3d = New CircularArc3d(point1, labelLocation, point2)

                    Dim lna As Line = New Line(CAarc.Center, point1)
                    Dim lnb As Line = New Line(CAarc.Center, point2)
                    Dim lndAngle1, lndAngle2 As Double
                    lndAngle1 = lna.Angle * 180 / Math.PI
                    lndAngle2 = lnb.Angle * 180 / Math.PI

                    Dim dist1, CircAng1, CircAng2 As Double
                    dist1 = lndAngle2 - lndAngle1

                    ' The start and end angles are ordered for the short sweep exactly as in the
                    ' arc variant. Here the Arc is only used to measure its length.
                    If dist1 > 0 Then
                        If dist1 < 180 Then
                            CircAng1 = lna.Angle
                            CircAng2 = lnb.Angle
                        Else
                            CircAng1 = lnb.Angle
                            CircAng2 = lna.Angle
                        End If
                    Else
                        If Math.Abs(dist1) > 180 Then
                            CircAng1 = lna.Angle
                            CircAng2 = lnb.Angle
                        Else
                            CircAng1 = lnb.Angle
                            CircAng2 = lna.Angle
                        End If
                    End If

                    Dim lnptrn As Line = New Line(point1, labelLocation)

                    ' This Arc is never appended to the drawing. Its length only sets the label's
                    ' text height, and it is disposed at the end.
                    Dim cc As Arc = New Arc(CAarc.Center, CAarc.Radius, CircAng1, CircAng2)

                    ' The leader runs destination, peak, origin. Splining these three vertices
                    ' gives a smooth curve through the peak. The arrowhead is drawn at the first
                    ' vertex, the destination block's position.
                    Dim ld1 As Leader = New Leader()
                    ld1.AppendVertex(point2)
                    ld1.AppendVertex(labelLocation)
                    ld1.AppendVertex(point1)
                    ld1.HasArrowHead = True
                    ld1.IsSplined = True
                    ld1.LayerId = LabelLayerId

                    ms.AppendEntity(ld1)
                    tr.AddNewlyCreatedDBObject(ld1, True)

                    'add dictionary information
                    ld1.CreateExtensionDictionary()
                    Dim d1 As DBDictionary = CType(tr.GetObject(ld1.ExtensionDictionary,
                        OpenMode.ForWrite), DBDictionary)
                    Dim dict As New DBDictionary()
                    d1.SetAt(GarbeRenDefaults.PolyOptionLabelDictName, dict)
                    tr.AddNewlyCreatedDBObject(dict, True)

                    'add label text
                    Dim hl As MText = New MText()
                    hl.LayerId = LabelLayerId
                    hl.TextStyleId = GetTextStyleId("Standard")


                    hl.Location = labelLocation

                    ' The label text, colour, MiddleCenter attachment and 8-unit height cap match
                    ' the arc variant. The label sits at the spline's middle vertex.
                    If po.Stretch = False Then
                        hl.Contents = "{\C0;Move If} {\C3;" & cond.Rule & "}"
                    Else
                        hl.Contents = "{\C0;Stretch If} {\C3;" & cond.Rule & "}"
                    End If
                    hl.Color = GarbeRenDefaults.OptionTitleLayerColor
                    hl.Annotative = AnnotativeStates.True
                    hl.Attachment = AttachmentPoint.MiddleCenter

                    Dim lh As Double = cc.Length * 0.05
                    If lh > 8 Then lh = 8
                    hl.TextHeight = lh
                    hl.BackgroundFill = True
                    hl.UseBackgroundColor = True

                    ' Rotate the Text
                    Dim thetaRad As Double
                    ' Rounding to whole degrees and flipping by 180 in (90, 270] keeps the text
                    ' upright relative to the chord.
                    Dim thetaDeg As Integer = CType(lnTest.Angle * 180 / Math.PI, Integer)
                    If thetaDeg > 90 And thetaDeg <= 270 Then
                        thetaDeg = thetaDeg + 180
                    End If
                    thetaRad = thetaDeg * Math.PI / 180
                    hl.Rotation = thetaRad

                    ms.AppendEntity(hl)

                    tr.AddNewlyCreatedDBObject(hl, True)

                    'add dictionary information
                    hl.CreateExtensionDictionary()
                    Dim d2 As DBDictionary = CType(tr.GetObject(hl.ExtensionDictionary,
                        OpenMode.ForWrite), DBDictionary)
                    Dim dict1 As New DBDictionary()
                    d2.SetAt(GarbeRenDefaults.PolyOptionLabelDictName, dict1)
                    tr.AddNewlyCreatedDBObject(dict1, True)

                    ' The Arc and the helper lines were never added to the database, so they are
                    ' disposed directly.
                    cc.Dispose()
                    lnTest.Dispose()
                    lna.Dispose()
                    lnb.Dispose()
                    lnptrn.Dispose()

                End If

            Catch ex As Autodesk.AutoCAD.Runtime.Exception

            End Try

        Next

        'add the overall option title
        For Each cond As PolyOptCond In po.Conditions
            ' The title is built from every condition's rule, one per line, whether or not that
            ' condition's connector was drawn.
            If Not String.IsNullOrEmpty(lbltext) Then lbltext &= vbCrLf
            lbltext &= cond.Rule
        Next

        'add label
        Dim m As MText = New MText
        m.LayerId = TitleLayerId
        ' Same title sizing and placement as the arc variant: 5% of the X extent, capped at 12,
        ' hanging below the extents' minimum corner.
        m.TextHeight = (pl.GeometricExtents.MaxPoint.X - pl.GeometricExtents.MinPoint.X) * 0.05
        If m.TextHeight > 12 Then m.TextHeight = 12
        m.Location = New Point3d(pl.GeometricExtents.MinPoint.X + m.TextHeight, pl.GeometricExtents.MinPoint.Y - m.TextHeight, 0)
        m.Contents = lbltext
        m.Annotative = AnnotativeStates.True
        m.Attachment = AttachmentPoint.TopLeft
        ms.AppendEntity(m)
        tr.AddNewlyCreatedDBObject(m, True)

        'add dictionary information
        m.CreateExtensionDictionary()
        Dim d As DBDictionary = CType(tr.GetObject(m.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)
        Dim dict2 As New DBDictionary()
        ' The title's sub-dictionary is marked hard-owning and receives the Xrecord that points
        ' back to the polyline.
        dict2.TreatElementsAsHard = True
        d.SetAt(GarbeRenDefaults.PolyOptionTitleDictName, dict2)
        tr.AddNewlyCreatedDBObject(dict2, True)

        'add entity handle refs from polyline to title
        tr.GetObject(dict2.ObjectId, OpenMode.ForWrite)
        Dim xre1 As Xrecord = New Xrecord
        ' Group code 330 stores the polyline's ObjectId as a soft-pointer reference from the title
        ' to its polyline.
        Dim rb1 As ResultBuffer = New ResultBuffer(New TypedValue(330, pl.ObjectId))
        xre1.Data = rb1
        dict2.SetAt(GarbeRenDefaults.PolyOptionTitleDictName, xre1)
        tr.AddNewlyCreatedDBObject(xre1, True)

    End Sub

    ''' <summary>
    ''' Runs the label passes for object, location, property, text and poly options in that order,
    ''' passing ErrorsOnly to each.
    ''' </summary>
    Public Sub AddAllOptionLabels(Optional ErrorsOnly As Boolean = False)

        AddAllObjectOptLabels(ErrorsOnly)
        AddAllLocationOptLabels(ErrorsOnly)
        AddAllPropertyOptLabels(ErrorsOnly)
        AddAllTextOptLabels(ErrorsOnly)
        AddAllPolyOptLabels(ErrorsOnly)

    End Sub

    ''' <summary>
    ''' Removes labels pass by pass, keyed by each kind's tag dictionary name. The poly option
    ''' titles are also removed unless DelTitles is False. btr is handed through unchanged to every
    ''' pass.
    ''' </summary>
    Public Sub DeleteAllOptionLabels(Optional btr As BlockTableRecord = Nothing, Optional DelTitles As Boolean = True)

        DeleteOptionLabels(GarbeRenDefaults.ObjectOptionLabelDictName, btr)
        DeleteOptionLabels(GarbeRenDefaults.LocationOptionLabelDictName, btr)
        DeleteOptionLabels(GarbeRenDefaults.PropertyOptionLabelDictName, btr)
        DeleteOptionLabels(GarbeRenDefaults.TextOptionLabelDictName, btr)
        DeleteOptionLabels(GarbeRenDefaults.PolyOptionLabelDictName, btr)
        If DelTitles Then
            DeleteOptionLabels(GarbeRenDefaults.PolyOptionTitleDictName, btr)
        End If

    End Sub

End Module
