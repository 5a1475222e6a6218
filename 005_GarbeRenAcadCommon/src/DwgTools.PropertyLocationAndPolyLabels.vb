' Builds the drawing labels that show option rules: text rule blocks for property options, arcs
' with "Move If" text between pairs of block references for location options, and labels for poly
' options. Each public entry point makes sure the option label layer exists (and, for polylines,
' the title layer too), collects the options, then opens one transaction with model space open for
' write. It hands that transaction to a per-option drawing routine and commits once at the end.
' The Refresh methods first delete every existing label of their kind and then redraw only what
' they are given. Location labels carry an extension-dictionary entry keyed by the same name their
' refresh passes to DeleteOptionLabels.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.Aec.ApplicationServices

Imports GarbeRen.Common.Models
Imports System.Windows
Imports System.Windows.Forms
Imports System.Windows.Interop
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports Autodesk.Aec.DatabaseServices
Imports acApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.Windows.ToolPalette
Imports GarbeRen.Common
Imports GarbeRen.Acad.Common.Models

Partial Public Module DwgTools

    ''' <summary>
    ''' Draws one property rule label for each group of entities whose options match, so entities
    ''' that share the same rules get a single label rather than one each. With ErrorsOnly, the
    ''' collector is asked for the error cases only. Existing labels are not removed first, unlike
    ''' in RefreshPropertyOptLabels.
    ''' </summary>
    Public Sub AddAllPropertyOptLabels(Optional ByVal ErrorsOnly As Boolean = False)

        ' A missing settings string is replaced by an empty one so GetProjectSettings is never
        ' handed Nothing; each property entry point repeats this guard.
        Dim ProjectSettingsXML As String = GarbeRenDefaults.GetGarbeRenXML()
        If ProjectSettingsXML Is Nothing Then
            ProjectSettingsXML = ""
        End If
        Dim ps As ProjectSettings = GarbeRenXml.GetProjectSettings(ProjectSettingsXML)

        ' The label layer is looked up by name and created with the default colour only when the
        ' lookup gives an invalid id, so labels can be placed on it even in a drawing that lacks
        ' it.
        Dim LabelLayerId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
        If Not LabelLayerId.IsValid Then
            LabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False)
        End If

        'get all objects with a garberen~propertyopponent xrecord (pop) with an inplace label
        'with different opt value and apply to the objects list
        'place new pop on layer
        Dim AllPops As New List(Of PropertyOpt)
        ' Grouping pass: each option is rebuilt from its entity and compared with the groups found
        ' so far. A match adds the entity to that group's Ents; otherwise the rebuilt option
        ' starts a new group holding just this entity.
        For Each opt As PropertyOpt In GetAllPropertyOpts(Nothing, ErrorsOnly)

            Dim ent As Entity = opt.Ent

            Dim popent As PropertyOpt = GetPropertyOpt(ent)
            Dim FoundOpt As PropertyOpt = popent.FindDuplicate(AllPops, True, ps)

            If FoundOpt Is Nothing Then
                popent.Ents.Add(ent)
                AllPops.Add(popent)
            Else
                FoundOpt.Ents.Add(ent)
            End If
        Next

        ' All groups are drawn in a single transaction and appear together on commit; model space
        ' is opened for write because the label writer appends to it.
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = _
                DirectCast(tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite), BlockTableRecord)
            AddPropertyOptLabels(AllPops, ms, tr, LabelLayerId, ps)
            tr.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Labels a single option. If its Ents list is empty, the option's own entity is added to it
    ''' first, because the label writer places the label against Ents rather than Ent; this changes
    ''' the caller's object.
    ''' </summary>
    Public Sub AddPropertyOptLabel(ByVal opt As PropertyOpt)

        Dim ProjectSettingsXML As String = GarbeRenDefaults.GetGarbeRenXML()
        If ProjectSettingsXML Is Nothing Then
            ProjectSettingsXML = ""
        End If
        Dim ps As ProjectSettings = GarbeRenXml.GetProjectSettings(ProjectSettingsXML)

        If opt.Ents.Count < 1 Then
            opt.Ents.Add(opt.Ent)
        End If

        Dim LabelLayerId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
        If Not LabelLayerId.IsValid Then
            LabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False)
        End If

        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = _
                DirectCast(tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite), BlockTableRecord)
            Dim po As New List(Of PropertyOpt)
            po.Add(opt)
            AddPropertyOptLabels(po, ms, tr, LabelLayerId, ps)
            tr.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Replaces all property rule labels in the drawing with labels for the given list only, so
    ''' options left out of the list lose their labels.
    ''' </summary>
    Public Sub RefreshPropertyOptLabels(ByVal PropertyOpts As List(Of PropertyOpt))

        Dim ProjectSettingsXML As String = GarbeRenDefaults.GetGarbeRenXML()
        If ProjectSettingsXML Is Nothing Then
            ProjectSettingsXML = ""
        End If
        Dim ps As ProjectSettings = GarbeRenXml.GetProjectSettings(ProjectSettingsXML)

        Dim LabelLayerId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
        If Not LabelLayerId.IsValid Then
            LabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False)
        End If

        ' The delete runs before the drawing transaction starts and outside it, using the same
        ' dictionary name the new labels are written under.
        DeleteOptionLabels(GarbeRenDefaults.PropertyOptionLabelDictName, Nothing)

        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = _
                DirectCast(tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite), BlockTableRecord)
            AddPropertyOptLabels(PropertyOpts, ms, tr, LabelLayerId, ps)
            tr.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Shared writer for property labels; the caller owns the transaction and must commit it. Each
    ''' option becomes one text block that lists its conditions as If/Then lines and is placed
    ''' against all entities in its Ents list.
    ''' </summary>
    Public Sub AddPropertyOptLabels(ByVal Opts As List(Of PropertyOpt), ByVal ms As BlockTableRecord, ByVal tr As Transaction, ByVal LabelLayerId As ObjectId, ByVal ps As ProjectSettings)
        'get all objects with a garberen~propertyopponent xrecord (pop) with an inplace label
        'with different opt value and apply to the objects list
        'place new pop on layer

        For Each opt As PropertyOpt In Opts

            ' An option is skipped when it has no conditions or its first rule is empty; only the
            ' first condition's rule is tested here.
            If opt.Conditions Is Nothing OrElse opt.Conditions.Count < 1 OrElse String.IsNullOrEmpty(opt.Conditions(0).Rule) Then
                Continue For
            End If

            'build the rule
            Dim optRule As String = "{\C0;If} {\C3;" & opt.Conditions(0).Rule & "} {\C0;Then} {\C4;" & opt.Conditions(0).SelProperty.Name & "} {\C0;=} {\C4;" & opt.Conditions(0).OptValue & "}"
            ' The text uses MText inline codes: \C sets the colour index (0 for keywords, 3 for
            ' the rule, 4 for property name and value), and \P starts a new paragraph for each
            ' extra condition. A condition with Rule "A>B", property Width and value 10 gives
            ' {\C0;If} {\C3;A>B} {\C0;Then} {\C4;Width} {\C0;=} {\C4;10}.
            If opt.Conditions.Count > 1 Then
                For i As Integer = 1 To opt.Conditions.Count - 1
                    optRule = optRule & "\P{\C0;If} {\C3;" & opt.Conditions(i).Rule & "} {\C0;Then} {\C4;" & opt.Conditions(i).SelProperty.Name & "} {\C0;=} {\C4;" & opt.Conditions(i).OptValue & "}"
                Next
            End If

            ' A new list built from Ents is passed, together with the property label dictionary
            ' name used to tag what is created.
            AddInPlaceOptLabel(ms, tr, LabelLayerId, opt.Ents.ToList, optRule, GarbeRenDefaults.PropertyOptionLabelDictName, ps)

        Next
    End Sub

    ''' <summary>
    ''' Draws location rule arcs for every location option in the drawing while showing a wait
    ''' cursor. Existing location labels are not deleted first.
    ''' </summary>
    Public Sub AddAllLocationOptLabels(Optional ByVal ErrorsOnly As Boolean = False)

        Using New WaitCursor

            Dim LabelLayerId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
            If Not LabelLayerId.IsValid Then
                LabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False)
            End If

            Dim AllLops As List(Of LocationOpt) = GetAllLocationOpt(Nothing, ErrorsOnly)

            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                Dim ms As BlockTableRecord = _
                    DirectCast(tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite), BlockTableRecord)
                ' Every option shares the one transaction; a condition that throws an AutoCAD
                ' exception is skipped inside AddLocationOptLabel without stopping the others.
                For Each opt As LocationOpt In AllLops
                    AddLocationOptLabel(opt, ms, tr, LabelLayerId)
                Next
                tr.Commit()
            End Using

        End Using

    End Sub


    ''' <summary>
    ''' Deletes every location label in the drawing, then draws the arcs for this one option only,
    ''' in the active document's database.
    ''' </summary>
    Public Sub RefreshLocationOptLabel(ByVal opt As LocationOpt)

        Dim LabelLayerId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
        If Not LabelLayerId.IsValid Then
            LabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False)
        End If

        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        DeleteOptionLabels(GarbeRenDefaults.LocationOptionLabelDictName, Nothing)

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = _
                DirectCast(tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite), BlockTableRecord)

            ' AutoCAD runtime exceptions are swallowed so the transaction is still committed; the
            ' deletion above has already run by this point.
            Try
                AddLocationOptLabel(opt, ms, tr, LabelLayerId)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception

            End Try


            tr.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' For each condition, draws an arc from the origin block reference to the destination block
    ''' reference, bowing to a side chosen from where the option's entity lies, with the rule as
    ''' rotated text at the arc's midpoint. The caller's transaction must be open, and the caller
    ''' commits it. An AutoCAD runtime exception skips only that condition; entities already added
    ''' for it stay in the transaction.
    ''' </summary>
    Public Sub AddLocationOptLabel(ByVal opt As LocationOpt, ByVal ms As BlockTableRecord, ByVal tr As Transaction, ByVal LabelLayerId As ObjectId)
        Dim dict As DBDictionary
        'for each condition
        For Each cond As LocationOptCond In opt.Conditions
            Try
                ' Both handles must resolve to valid ids before anything is opened. The objects
                ' are then cast to BlockReference, so both ends are expected to be block
                ' references.
                If GetObjectIdByHandle(cond.OriginHandle).IsValid _
                    And GetObjectIdByHandle(cond.DestinationHandle).IsValid Then

                    Dim bsOrigin As BlockReference = DirectCast(tr.GetObject(GetObjectIdByHandle(cond.OriginHandle), OpenMode.ForRead), BlockReference)
                    Dim bsDestination As BlockReference = DirectCast(tr.GetObject(GetObjectIdByHandle(cond.DestinationHandle), OpenMode.ForRead), BlockReference)

                    If bsOrigin.ObjectId.IsValid AndAlso bsDestination.ObjectId.IsValid Then
                        Dim P1 As Point3d = bsOrigin.Position
                        ' Points with exactly the same X or exactly the same Y get no arc or text.
                        ' The comparison is exact, so nearly aligned points are still drawn.
                        Dim P2 As Point3d = bsDestination.Position

                        'don't draw if it's a vertical line, they look a little awkward
                        'but we still want the rule put on the garberen~locatopt xrecord
                        If P1.X = P2.X Or P1.Y = P2.Y Then
                            'do nothing
                            '-----------------------------------
                        Else
                            'draw an arc between them, leaving a segment for a label
                            '-----------------------------------
                            'Create a line from origin(P1) to destination(P2)
                            'this line is to determine where to put the label 
                            Dim line1 As New Line(P1, P2)

                            'create an equilateral triangle with line1 as the hypotenuse
                            'test if our triangle is facing left or right
                            'we have to test this because sometimes the bsdestination is greater (or less)
                            'than the source so we need to know which way to put the middle point of the triangle
                            Dim RightSide As Boolean = True

                            '1 will be above the line, 0 will be below the line (this decides where to place the 3rd triangle point)
                            'if the Poly ent is more above it's center point than below it's center point
                            'then we're looking at a polyline on top
                            'if it's below, then we're looking at a polyline on bottom
                            'if it's to the right, then we're looking at a polyline on the right
                            'if it's to the left, then we're looking at a polyline on the left
                            'if we know which, then we know which way the arc should be pointing
                            Dim top As Boolean = False
                            ' The side flags come from where P1 sits inside opt.Ent's extents.
                            ' bottom is set when P1 is nearer the top edge than the bottom edge,
                            ' otherwise top; right is set when P1 is nearer the right edge than
                            ' the left, otherwise left. Ties go to top and left.
                            Dim bottom As Boolean = False
                            Dim left As Boolean = False
                            Dim right As Boolean = False

                            If (opt.Ent.GeometricExtents.MaxPoint.Y - P1.Y) < (P1.Y - opt.Ent.GeometricExtents.MinPoint.Y) Then
                                bottom = True
                            Else
                                top = True
                            End If

                            If (opt.Ent.GeometricExtents.MaxPoint.X - P1.X) < (P1.X - opt.Ent.GeometricExtents.MinPoint.X) Then
                                right = True
                            Else
                                left = True
                            End If

                            ' quadrant test
                            Dim adjustedAngle As Double = line1.Angle * 180 / Math.PI
                            ' Line.Angle is in radians from 0 to 2π, so the degree value falls in
                            ' one band: 0-45 or 315-360, 45-135, 135-225, or 225-315. VB's And
                            ' binds tighter than Or here. Each band flips the arc to the other
                            ' side when one flag is set: left, bottom, top and right, in that
                            ' order.
                            If (adjustedAngle <= 45 Or adjustedAngle >= 315 And adjustedAngle <= 360) Then  ' upper right
                                If left Then RightSide = False
                            ElseIf (adjustedAngle > 45 And adjustedAngle < 135) Then ' upper left
                                If bottom Then RightSide = False
                            ElseIf (adjustedAngle >= 135 And adjustedAngle <= 225) Then  ' lower left
                                If top Then RightSide = False
                            ElseIf (adjustedAngle > 225 And adjustedAngle < 315) Then  ' lower right
                                If right Then RightSide = False
                            End If


                            'rotate 90
                            adjustedAngle += 90
                            ' P3 sits a quarter of the chord length from the chord's midpoint,
                            ' along the chord direction turned 90 degrees counterclockwise, or the
                            ' opposite way when RightSide is False. For P1 (0,0) and P2 (8,6):
                            ' length 10, angle about 36.87, offset (-1.5, 2), midpoint (4,3), so
                            ' P3 is (2.5,5), or (5.5,1) when flipped.
                            Dim offsetLength As Double = line1.Length / 4

                            Dim offsetY As Double = offsetLength * Math.Sin(adjustedAngle * Math.PI / 180)
                            Dim offsetX As Double = offsetLength * Math.Cos(adjustedAngle * Math.PI / 180)
                            'triangle top point
                            Dim mX As Double = (P1.X + P2.X) / 2
                            ' P3 is built with Z fixed at 0, while P1 and P2 keep the Z of their
                            ' block positions.
                            Dim mY As Double = (P1.Y + P2.Y) / 2

                            If Not RightSide Then
                                offsetY = -offsetY
                                offsetX = -offsetX
                            End If

                            'triangle middle point (arc label point)
                            Dim P3 As New Point3d(mX + offsetX, mY + offsetY, 0)
                            'Draw the arc
                            Dim ar1 As New CircularArc3d(P1, P3, P2)
                            ' The arc through P1, P3 and P2 gives the centre and radius. With the
                            ' bow a quarter of the chord, the radius is 5/8 of the chord (6.25 in
                            ' the example above) and the arc spans about 106 degrees.
                            Dim line3 As New Line(ar1.Center, P1)
                            Dim line4 As New Line(ar1.Center, P2)

                            Dim deg3 As Double = line3.Angle * 180 / Math.PI
                            Dim deg4 As Double = line4.Angle * 180 / Math.PI
                            ' An Arc entity runs counterclockwise from start angle to end angle,
                            ' so these branches pick the start that makes the sweep 180 degrees or
                            ' less. For example, P1 at 30 and P2 at 250 degrees gives degsize 220,
                            ' so the arc starts at P2 and sweeps 140 degrees to P1. Since P3 bows
                            ' out only a quarter chord, that minor arc is the one passing through
                            ' P3.
                            Dim degsize As Double = deg4 - deg3
                            Dim arcStartAngle As Double
                            Dim arcEndAngle As Double
                            If degsize > 0 Then
                                If degsize < 180 Then
                                    arcStartAngle = line3.Angle
                                    arcEndAngle = line4.Angle
                                Else
                                    arcStartAngle = line4.Angle
                                    arcEndAngle = line3.Angle
                                End If
                            Else
                                If Math.Abs(degsize) > 180 Then
                                    arcStartAngle = line3.Angle
                                    arcEndAngle = line4.Angle
                                Else
                                    arcStartAngle = line4.Angle
                                    arcEndAngle = line3.Angle
                                End If
                            End If

                            'Draw the line

                            'Draw the Arc
                            Dim ar As New Arc(ar1.Center, ar1.Radius, arcStartAngle, arcEndAngle)
                            ar.LayerId = LabelLayerId

                            ' The arc is appended to model space and added to the transaction
                            ' before CreateExtensionDictionary, which needs an object already in
                            ' the database.
                            ms.AppendEntity(ar)
                            tr.AddNewlyCreatedDBObject(ar, True)
                            ar.CreateExtensionDictionary()
                            dict = DirectCast(tr.GetObject(ar.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)
                            ' An empty sub-dictionary is stored under the location label name, the
                            ' same name RefreshLocationOptLabel passes to DeleteOptionLabels.
                            Dim xDict1 As New DBDictionary()
                            dict.SetAt(GarbeRenDefaults.LocationOptionLabelDictName, xDict1)
                            tr.AddNewlyCreatedDBObject(xDict1, True)


                            Dim mt1 As New MText()
                            mt1.LayerId = LabelLayerId
                            mt1.TextStyleId = GetTextStyleId("Standard")
                            'arc halfway point
                            ' P3 lies on the arc itself, so a middle-centre attachment centres the
                            ' text on the arc. The background fill then blanks out the piece of
                            ' arc under the label.
                            mt1.Location = P3
                            ' The text shows a "Move If" keyword in colour 0 and the rule in
                            ' colour 3; the entity colour itself comes from the option title
                            ' colour default.
                            mt1.Contents = "{\C0;Move If} {\C3;" & cond.Rule & "}"
                            mt1.Color = GarbeRenDefaults.OptionTitleLayerColor
                            mt1.Annotative = AnnotativeStates.True
                            mt1.Attachment = AttachmentPoint.MiddleCenter

                            ' Text height is 5% of the arc length, capped at 8. The example arc of
                            ' about 11.6 units gets a height of about 0.58, and any arc longer
                            ' than 160 units gets 8.
                            Dim size As Double = ar.Length * 0.05
                            If size > 8 Then
                                size = 8
                            End If
                            mt1.TextHeight = size
                            mt1.BackgroundFill = True
                            mt1.UseBackgroundColor = True

                            Dim theta As Double
                            ' The text follows the chord direction, rounded to whole degrees. It
                            ' is turned 180 degrees when that value is above 90 and at most 270,
                            ' so it never reads upside down; a chord at 200 degrees gives 380,
                            ' drawn as 20.
                            Dim iDeg As Integer = CInt(line1.Angle * 180 / Math.PI)
                            If iDeg > 90 And iDeg <= 270 Then
                                iDeg = iDeg + 180
                            End If

                            theta = iDeg * Math.PI / 180

                            mt1.Rotation = theta
                            ' The text gets the same append-then-tag sequence as the arc, with its
                            ' own sub-dictionary.
                            ms.AppendEntity(mt1)
                            tr.AddNewlyCreatedDBObject(mt1, True)
                            mt1.CreateExtensionDictionary()
                            dict = DirectCast(tr.GetObject(mt1.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)
                            Dim xDict2 As New DBDictionary()
                            dict.SetAt(GarbeRenDefaults.LocationOptionLabelDictName, xDict2)
                            tr.AddNewlyCreatedDBObject(xDict2, True)
                        End If
                    End If
                End If
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Draws poly option labels for every poly option, plus a don't-mirror label for each polyline
    ''' GetDontMirrorPolylines returns unless ErrorsOnly is set. The label and title layers are both
    ''' made sure of first.
    ''' </summary>
    Public Sub AddAllPolyOptLabels(Optional ByVal ErrorsOnly As Boolean = False)

        Using New WaitCursor

            Dim LabelLayerId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
            If Not LabelLayerId.IsValid Then
                LabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False)
            End If

            Dim TitleLayerId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionTitleLayerName)
            If Not TitleLayerId.IsValid Then
                TitleLayerId = CreateLayer(GarbeRenDefaults.OptionTitleLayerName, GarbeRenDefaults.OptionTitleLayerColor.ColorIndex, "", False)
            End If

            Dim AllPops As List(Of PolyOpt) = GetAllPolyOpts(Nothing, ErrorsOnly)

            ' Don't-mirror labels are added one polyline at a time, before the shared transaction
            ' starts.
            If Not ErrorsOnly Then
                Dim DontMirror As List(Of Polyline) = GetDontMirrorPolylines()
                For Each po As Polyline In DontMirror
                    AddDontMirrorLabel(po)
                Next
            End If

            ' All poly option labels share one transaction and are committed together.
            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                Dim ms As BlockTableRecord = _
                    DirectCast(tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite), BlockTableRecord)
                For Each opt As PolyOpt In AllPops
                    AddPolyOptLabel(opt, ms, tr, LabelLayerId, TitleLayerId)
                Next
                tr.Commit()
            End Using

        End Using
    End Sub

    ''' <summary>
    ''' Removes every poly option label and this polyline's title, then redraws the labels and title
    ''' for this one option only.
    ''' </summary>
    Public Sub RefreshPolyOptLabel(ByVal po As PolyOpt, Optional ByVal rg As Boolean = False)

        Dim LabelLayerId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
        If Not LabelLayerId.IsValid Then
            LabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False)
        End If

        Dim TitleLayerId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionTitleLayerName)
        If Not TitleLayerId.IsValid Then
            TitleLayerId = CreateLayer(GarbeRenDefaults.OptionTitleLayerName, GarbeRenDefaults.OptionTitleLayerColor.ColorIndex, "", False)
        End If

        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        DeleteOptionLabels(GarbeRenDefaults.PolyOptionLabelDictName, Nothing)
        DelPolyOptTitle(po.Polyline)

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = _
                DirectCast(tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite), BlockTableRecord)

            ' AutoCAD runtime exceptions from drawing are swallowed so the commit still runs after
            ' the deletions above.
            Try
                AddPolyOptLabel(po, ms, tr, LabelLayerId, TitleLayerId)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception

            End Try


            tr.Commit()
        End Using

    End Sub

End Module
