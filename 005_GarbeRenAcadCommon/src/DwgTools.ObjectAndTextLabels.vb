' Builds annotative MLeader labels in model space that spell out the object options and text
' options stored on drawing entities. Each public entry point reads project settings from the
' banner XML and makes sure the option label layer exists. The "All" variants also merge options
' that FindDuplicate reports as equal, so that one leader serves many entities. They then open one
' transaction on model space and hand the list to AddObjectOptLabels or AddTextOptLabels. Those
' compose a colour-coded MText string and call AddInPlaceOptLabel, which places the text beside
' the entities, draws one leader line per entity and tags the leader with an empty dictionary
' named after the label kind. The Refresh variants first pass that same name to DeleteOptionLabels
' and then rebuild the labels.
Imports System.Xaml
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Enums
Imports GarbeRen.Common.Models

Partial Public Module DwgTools


#Region "Add Labels"

    ''' <summary>
    ''' Appends one MLeader to ms inside the caller's transaction and does not commit it. dictName
    ''' selects the placement, dogleg side and text alignment. If it matches none of the three label
    ''' names, the offsets and dogleg stay 0 and the multi-entity LabelPoint stays at the origin. An
    ''' empty ents list, or a single entity without geometric extents, ends the method before
    ''' anything is created.
    ''' </summary>
    Private Sub AddInPlaceOptLabel(ms As BlockTableRecord, tr As Transaction, LabelLayerId As ObjectId, ents As List(Of Entity), lblText As String, dictName As String, ps As ProjectSettings)


        'Check for multiple lines
        Dim LineCount As Integer
        ' Also used as the leader's TextHeight further down, so the line spacing estimate below
        ' scales with the real text height.
        Dim letterheight As Double = 4
        Dim splitChar As String() = New String() {"\P"}
        ' "\P" is the MText paragraph break, so LineCount counts paragraphs. For example,
        ' "A\PB\PC" gives 3, and text with no break gives 1.
        Dim LblLines As String() = lblText.Split(splitChar, StringSplitOptions.None)
        LineCount = LblLines.Count

        Dim LabelLineOffset As Double
        ' A single line leaves LabelLineOffset at 0. Two lines give 2*(4*0.84)=6.72, and three
        ' give 3*(4*1.1)=13.2. This raises multi-line labels so their extra lines do not run down
        ' into the object.
        If LineCount > 1 Then
            If LineCount = 2 Then
                LabelLineOffset = LineCount * (letterheight * 0.84)
            Else
                LabelLineOffset = LineCount * (letterheight * 1.1)
            End If

        End If


        Dim LabelXOffset As Double = 0
        Dim LabelYOffset As Double = 0
        Dim DogLegDirection As Double = 0

        'Set Offsets and DogLeg Direction for each Label Type
        If dictName = GarbeRenDefaults.ObjectOptionLabelDictName Then

            ' Object labels sit up and to the left with the dogleg pointing left. Property labels
            ' mirror that to the right.
            LabelXOffset = -30
            LabelYOffset = 30 + LabelLineOffset
            DogLegDirection = -1

        ElseIf dictName = GarbeRenDefaults.PropertyOptionLabelDictName Then

            LabelXOffset = 30
            LabelYOffset = 30 + LabelLineOffset
            DogLegDirection = 1

        ElseIf dictName = GarbeRenDefaults.TextOptionLabelDictName Then

            ' Text labels go down and to the right, and the Y offset is a fixed -20.
            ' LabelLineOffset therefore has no effect on their position.
            LabelXOffset = 30
            LabelYOffset = -20
            DogLegDirection = 1

        End If

        Dim LabelPoint As Point3d

        If ents.Count = 1 Then
            Dim ent = ents(0)

            Dim Extents As Extents3d = Nothing

            ' Entities that cannot report extents throw here, and the method leaves without adding
            ' a label.
            Try
                Extents = ent.GeometricExtents
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                Exit Sub
            End Try

            Dim width As Double = Extents.MaxPoint.X - Extents.MinPoint.X
            Dim height As Double = Extents.MaxPoint.Y - Extents.MinPoint.Y

            ' Defaults to the centre of the bounding box, flattened to Z=0.
            Dim ObjectPoint As Point3d = New Point3d(Extents.MinPoint.X + (width / 2), Extents.MinPoint.Y + (height / 2), 0)

            'Get TextPoint for Dimension
            If TypeOf ent Is RotatedDimension Then

                ' Dimensions are labelled at their text position rather than at the middle of
                ' their extents.
                Dim dim1 As RotatedDimension = ent
                ObjectPoint = dim1.TextPosition

            Else 'Get LabelPoints for HatchObjects 

                ' Compares one twelfth of the extents diagonal with the project setting. With a
                ' diagonal of 1200 and CenterLabelMaxObjectExtents of 50, 100 > 50, so a corner
                ' replaces the centre. The corner follows the label side: top-left for object,
                ' top-right for property and bottom-right for text labels.
                If Extents.MinPoint.DistanceTo(Extents.MaxPoint) / 12 > ps.CenterLabelMaxObjectExtents Then

                    'check if the opt is "object" and use point on object X 0
                    If dictName = GarbeRenDefaults.ObjectOptionLabelDictName Then
                        ObjectPoint = New Point3d(Extents.MinPoint.X, Extents.MaxPoint.Y, 0)
                    ElseIf dictName = GarbeRenDefaults.PropertyOptionLabelDictName Then
                        ObjectPoint = Extents.MaxPoint
                    ElseIf dictName = GarbeRenDefaults.TextOptionLabelDictName Then
                        ObjectPoint = New Point3d(Extents.MaxPoint.X, Extents.MinPoint.Y, 0)
                    End If

                End If

            End If

            ' Only the X offset is doubled for a single entity. A one-line object label on centre
            ' (100,100) lands at (40,130).
            LabelPoint = New Point3d(ObjectPoint.X + LabelXOffset * 2, ObjectPoint.Y + LabelYOffset, 0)

        Else

            'find multiobject entityExtents
            Dim minX As Double, minY As Double, maxX As Double, maxY As Double
            ' Entities without geometric extents are left out of the group, as in the
            ' single-entity branch. If none remain, no label is made.
            Dim withExtents As New List(Of Entity)
            ' Reading GeometricExtents once just to see whether it throws. This filters out the
            ' entities that cannot take part in the combined box or in the leader loop below.
            For Each ent In ents
                Try
                    Dim probe = ent.GeometricExtents
                    withExtents.Add(ent)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
            Next
            If withExtents.Count = 0 Then Exit Sub
            ' The filtered list replaces ents, so the later per-entity leader loop, which reads
            ' extents without a Try, only meets entities already known to have them.
            ents = withExtents
            ' Seeds the union box with the first entity; the loop then widens it (the first entity
            ' is harmlessly compared with itself).
            Dim extents = ents(0).GeometricExtents
            minX = extents.MinPoint.X
            minY = extents.MinPoint.Y
            maxX = extents.MaxPoint.X
            maxY = extents.MaxPoint.Y
            For Each ent In ents
                extents = ent.GeometricExtents

                If extents.MinPoint.X < minX Then minX = extents.MinPoint.X
                If extents.MinPoint.Y < minY Then minY = extents.MinPoint.Y
                If extents.MaxPoint.X > maxX Then maxX = extents.MaxPoint.X
                If extents.MaxPoint.Y > maxY Then maxY = extents.MaxPoint.Y
            Next

            ' For a group, the label is anchored on the matching corner of the combined box, and
            ' the X offset is not doubled here.
            If dictName = GarbeRenDefaults.ObjectOptionLabelDictName Then

                LabelPoint = New Point3d(minX + LabelXOffset, maxY + LabelYOffset, 0)
            ElseIf dictName = GarbeRenDefaults.PropertyOptionLabelDictName Then

                LabelPoint = New Point3d(maxX + LabelXOffset, maxY + LabelYOffset, 0)
            ElseIf dictName = GarbeRenDefaults.TextOptionLabelDictName Then

                LabelPoint = New Point3d(maxX + LabelXOffset, minY + LabelYOffset, 0)
            End If

        End If

        'Create Leader 
        Dim leader As MLeader = New MLeader
        ' Database defaults are applied first so that the style, layer and content settings after
        ' it are not overwritten.
        leader.SetDatabaseDefaults()
        leader.MLeaderStyle = GetMleaderStyleId("Standard")
        leader.LeaderLineType = LeaderType.StraightLeader
        leader.ContentType = ContentType.MTextContent
        leader.LayerId = LabelLayerId

        'Create Mtext 
        Dim lblMtext As MText = New MText
        lblMtext.SetDatabaseDefaults()
        ' The contents keep their inline colour codes and paragraph breaks as built by the
        ' callers.
        lblMtext.Contents = lblText
        lblMtext.Location = LabelPoint
        leader.MText = lblMtext

        'Set Dogleg Point for each object Leader
        For Each ent In ents


            ' This repeats the single-entity anchor rules per entity, so for one entity the leader
            ' starts exactly at the ObjectPoint used above.
            Dim Extents = ent.GeometricExtents
            Dim width As Double = Extents.MaxPoint.X - Extents.MinPoint.X
            Dim height As Double = Extents.MaxPoint.Y - Extents.MinPoint.Y

            Dim LeaderPoint As Point3d = New Point3d(Extents.MinPoint.X + (width / 2), Extents.MinPoint.Y + (height / 2), 0)

            If TypeOf ent Is RotatedDimension Then

                Dim dim1 As RotatedDimension = ent
                LeaderPoint = dim1.TextPosition

            Else 'Get LabelPoints for HatchObjects 

                If Extents.MinPoint.DistanceTo(Extents.MaxPoint) / 12 > ps.CenterLabelMaxObjectExtents Then

                    'check if the opt is "object" and use point on object X 0
                    If dictName = GarbeRenDefaults.ObjectOptionLabelDictName Then
                        LeaderPoint = New Point3d(Extents.MinPoint.X, Extents.MaxPoint.Y, 0)
                    ElseIf dictName = GarbeRenDefaults.PropertyOptionLabelDictName Then
                        LeaderPoint = Extents.MaxPoint
                    ElseIf dictName = GarbeRenDefaults.TextOptionLabelDictName Then
                        LeaderPoint = New Point3d(Extents.MaxPoint.X, Extents.MinPoint.Y, 0)
                    End If

                End If

            End If


            'Create Leader
            Dim leaderIndex As Integer = leader.AddLeader
            ' Each entity gets its own leader cluster holding one line, running from the object
            ' (first vertex) to the shared label point (last vertex).
            Dim lineIndex As Integer = leader.AddLeaderLine(leaderIndex)
            leader.AddFirstVertex(lineIndex, LeaderPoint)
            leader.AddLastVertex(lineIndex, LabelPoint)

            ' Unit X vector scaled by -1, 1 or 0, which sets which side the dogleg points to.
            leader.SetDogleg(leaderIndex, Vector3d.XAxis.MultiplyBy(DogLegDirection))


        Next

        ' The leader is made database resident and registered with the transaction first, because
        ' CreateExtensionDictionary needs an object that is already in a database.
        ms.AppendEntity(leader)
        tr.AddNewlyCreatedDBObject(leader, True)

        'Add Dictionary
        If leader.ExtensionDictionary.IsNull Then leader.CreateExtensionDictionary

        Dim lblExtDict As DBDictionary = tr.GetObject(leader.ExtensionDictionary, OpenMode.ForWrite)
        Dim lblDict As DBDictionary = New DBDictionary()
        ' The empty dictionary keyed by dictName marks the leader with its label kind. The Refresh
        ' methods pass the same name to DeleteOptionLabels.
        lblExtDict.SetAt(dictName, lblDict)
        tr.AddNewlyCreatedDBObject(lblDict, True)

        'Set labels to annotative
        leader.MText.Annotative = AnnotativeStates.True
        leader.Annotative = AnnotativeStates.True
        leader.Scale = 1
        leader.ArrowSize = 6
        leader.TextHeight = letterheight
        leader.LandingGap = 4
        ' With a zero dogleg length and no landing, the leader lines run straight to the text. The
        ' dogleg direction mainly decides the side the text attaches on.
        leader.DoglegLength = 0
        leader.EnableLanding = False
        ' Object labels hang to the left of their objects, so they right-align toward the leader;
        ' the other two kinds left-align.
        If dictName = GarbeRenDefaults.ObjectOptionLabelDictName Then
            leader.TextAlignmentType = TextAlignmentType.RightAlignment
        ElseIf dictName = GarbeRenDefaults.PropertyOptionLabelDictName Then
            leader.TextAlignmentType = TextAlignmentType.LeftAlignment
        ElseIf dictName = GarbeRenDefaults.TextOptionLabelDictName Then
            leader.TextAlignmentType = TextAlignmentType.LeftAlignment
        End If
        ' Both directions are set so that the attachment is the middle of the top whichever way a
        ' leader line approaches.
        leader.SetTextAttachmentType(TextAttachmentType.AttachmentMiddleOfTop, LeaderDirectionType.LeftLeader)
        leader.SetTextAttachmentType(TextAttachmentType.AttachmentMiddleOfTop, LeaderDirectionType.RightLeader)

    End Sub

    ''' <summary>
    ''' ErrorsOnly is passed straight through to GetAllObjectOpts. Every option found is grouped
    ''' with any earlier one that FindDuplicate matches, and its entity is added to that group. Each
    ''' group then gets a single leader with one line per entity.
    ''' </summary>
    Public Sub AddAllObjectOptLabels(Optional ErrorsOnly As Boolean = False)

        Dim BannerXml = GarbeRenDefaults.GetGarbeRenXML()
        ' A missing banner XML is parsed as an empty string instead of Nothing.
        If BannerXml Is Nothing Then BannerXml = ""

        Dim ProjSettings As ProjectSettings = GarbeRenXml.GetProjectSettings(BannerXml)

        Dim OptionLabelLayerId As ObjectId = GetLayerId(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
        ' The layer is created only when the lookup does not return a valid id.
        If OptionLabelLayerId.IsValid = False Then
            OptionLabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False)
        End If

        'Seperate ObjectOpts into UniqueGroups
        Dim UniqueObjOpts As List(Of ObjectOpt) = New List(Of ObjectOpt)

        For Each objOpt As ObjectOpt In GetAllObjectOpts(Nothing, ErrorsOnly)

            Dim Ent As Entity = objOpt.Ent
            ' A fresh option read back from the entity is used as the group record, and it
            ' collects the entities of every duplicate that follows.
            Dim CurObjOpt As ObjectOpt = GetObjectOpt(Ent)

            Dim DuplicateOpt As ObjectOpt = CurObjOpt.FindDuplicate(UniqueObjOpts, True, ProjSettings)

            If DuplicateOpt Is Nothing Then

                CurObjOpt.Ents.Add(Ent)
                UniqueObjOpts.Add(CurObjOpt)
            Else
                DuplicateOpt.Ents.Add(Ent)

            End If

        Next

        ' All labels are built in one transaction. If anything throws before Commit, disposing the
        ' Using block aborts the whole batch.
        Using tr As Transaction = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)

            AddObjectOptLabels(UniqueObjOpts, ms, tr, OptionLabelLayerId, ProjSettings)

            tr.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Labels a single option without any duplicate grouping.
    ''' </summary>
    Public Sub AddObjectOptLabel(opt As ObjectOpt)

        Dim BannerXml = GarbeRenDefaults.GetGarbeRenXML()
        If BannerXml Is Nothing Then BannerXml = ""

        Dim ProjSettings As ProjectSettings = GarbeRenXml.GetProjectSettings(BannerXml)

        ' An option with no entities gets its own Ent added, so there is a leader target. This
        ' changes the caller's object.
        If opt.Ents.Count < 1 Then opt.Ents.Add(opt.Ent)

        Dim OptionLabelLayerId As ObjectId = GetLayerId(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
        If OptionLabelLayerId.IsValid = False Then
            OptionLabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False)
        End If

        Using tr As Transaction = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)

            Dim UniqueObjOpts As List(Of ObjectOpt) = New List(Of ObjectOpt)
            UniqueObjOpts.Add(opt)

            AddObjectOptLabels(UniqueObjOpts, ms, tr, OptionLabelLayerId, ProjSettings)

            tr.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' The existing object option labels are deleted before this transaction opens, so the deletion
    ''' is not rolled back if rebuilding fails.
    ''' </summary>
    Public Sub RefreshObjectOptLabels(ObjOpts As List(Of ObjectOpt))

        Dim BannerXml = GarbeRenDefaults.GetGarbeRenXML()
        If BannerXml Is Nothing Then BannerXml = ""

        Dim ProjSettings As ProjectSettings = GarbeRenXml.GetProjectSettings(BannerXml)

        Dim OptionLabelLayerId As ObjectId = GetLayerId(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
        If OptionLabelLayerId.IsValid = False Then
            OptionLabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False)
        End If

        'Remove all obj option mleaders
        DeleteOptionLabels(GarbeRenDefaults.ObjectOptionLabelDictName, Nothing)

        Using tr As Transaction = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)

            AddObjectOptLabels(ObjOpts, ms, tr, OptionLabelLayerId, ProjSettings)
            tr.Commit()
        End Using


    End Sub

    ''' <summary>
    ''' Options with an empty Rule get no label. Every other option gets one leader through
    ''' AddInPlaceOptLabel, in list order.
    ''' </summary>
    Public Sub AddObjectOptLabels(Opts As List(Of ObjectOpt), ms As BlockTableRecord, tr As Transaction, LabelLayerId As ObjectId, ps As ProjectSettings)

        For Each opt As ObjectOpt In Opts

            'Clean Object Rule Display 
            If String.IsNullOrEmpty(opt.Rule) Then Continue For

            ' {\Cn;...} sets an MText colour index for the enclosed text. Rule "X" produces "Keep
            ' If X", with the rule text in colour 3.
            Dim lblText As String = "{\C0;Keep If} {\C3;" & opt.Rule & "}"

            ' A second paragraph is added when both ElseIfRule and an else-if layer name are
            ' present, or whenever ReleaseAnchor is set. Because Or is not short-circuiting,
            ' ElseIfLayer.Name is read even when ReleaseAnchor is true.
            If (Not (String.IsNullOrEmpty(opt.ElseIfRule)) AndAlso Not (String.IsNullOrEmpty(opt.ElseIfLayer.Name))) Or opt.ReleaseAnchor Then
                lblText &= "\P{\C0;Else If} {\C3;" & opt.ElseIfRule & "} {\C0;Then}"
                If Not (String.IsNullOrEmpty(opt.ElseIfLayer.Name)) Then lblText &= " {\C4;" & opt.ElseIfLayer.Name & "}"
                ' With ElseIfRule "A", layer "L" and ReleaseAnchor, the second paragraph reads
                ' "Else If A Then L + RELEASE". Without a layer it reads "Else If A Then RELEASE".
                If opt.ReleaseAnchor Then
                    If Not (String.IsNullOrEmpty(opt.ElseIfLayer.Name)) Then
                        lblText &= " {\C0;+}"
                    End If
                    lblText &= " {\C4;RELEASE}"
                End If
            End If

            ' Passes a list of the option's entities, which AddInPlaceOptLabel may narrow locally
            ' to those with extents.
            AddInPlaceOptLabel(ms, tr, LabelLayerId, opt.Ents.ToList, lblText, GarbeRenDefaults.ObjectOptionLabelDictName, ps)

        Next

    End Sub


    ''' <summary>
    ''' Same grouping flow as the object variant, applied to text options and labelled as text
    ''' option labels.
    ''' </summary>
    Public Sub AddAllTextOptLabels(Optional ErrorsOnly As Boolean = False)
        Dim BannerXml = GarbeRenDefaults.GetGarbeRenXML()
        If BannerXml Is Nothing Then BannerXml = ""

        Dim ProjSettings As ProjectSettings = GarbeRenXml.GetProjectSettings(BannerXml)

        Dim OptionLabelLayerId As ObjectId = GetLayerId(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
        If OptionLabelLayerId.IsValid = False Then
            OptionLabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False)
        End If

        'Seperate TextOpts into UniqueGroups
        Dim UniqueTextOpts As List(Of TextOpt) = New List(Of TextOpt)

        For Each textOpt As TextOpt In GetAllTextOpts(Nothing, ErrorsOnly)

            Dim Ent As Entity = textOpt.Ent
            Dim CurTextOpt As TextOpt = GetTextOpt(Ent)

            ' Duplicates found here share one leader, as in AddAllObjectOptLabels.
            Dim DuplicateOpt As TextOpt = CurTextOpt.FindDuplicate(UniqueTextOpts, True, ProjSettings)

            If DuplicateOpt Is Nothing Then

                CurTextOpt.Ents.Add(Ent)
                UniqueTextOpts.Add(CurTextOpt)
            Else
                DuplicateOpt.Ents.Add(Ent)

            End If

        Next

        ' One transaction covers every text label, and it is committed only after all of them are
        ' added.
        Using tr As Transaction = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)

            AddTextOptLabels(UniqueTextOpts, ms, tr, OptionLabelLayerId, ProjSettings)
            tr.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Single text option counterpart of AddObjectOptLabel.
    ''' </summary>
    Public Sub AddTextOptLabel(opt As TextOpt)

        Dim BannerXml = GarbeRenDefaults.GetGarbeRenXML()
        If BannerXml Is Nothing Then BannerXml = ""

        Dim ProjSettings As ProjectSettings = GarbeRenXml.GetProjectSettings(BannerXml)

        ' As with object options, an empty Ents list is seeded with the option's own entity.
        If opt.Ents.Count < 1 Then opt.Ents.Add(opt.Ent)

        Dim OptionLabelLayerId As ObjectId = GetLayerId(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
        If OptionLabelLayerId.IsValid = False Then
            OptionLabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False)
        End If

        Using tr As Transaction = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)

            Dim UniqueTextOpts As List(Of TextOpt) = New List(Of TextOpt)
            UniqueTextOpts.Add(opt)

            AddTextOptLabels(UniqueTextOpts, ms, tr, OptionLabelLayerId, ProjSettings)

            tr.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Removes every existing text option label before rebuilding from TextOpts. The deletion runs
    ''' outside the transaction used for the rebuild.
    ''' </summary>
    Public Sub RefreshTextOptLabels(TextOpts As List(Of TextOpt))

        Dim BannerXml = GarbeRenDefaults.GetGarbeRenXML()
        If BannerXml Is Nothing Then BannerXml = ""

        Dim ProjSettings As ProjectSettings = GarbeRenXml.GetProjectSettings(BannerXml)

        Dim OptionLabelLayerId As ObjectId = GetLayerId(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
        If OptionLabelLayerId.IsValid = False Then
            OptionLabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False)
        End If

        'Remove all text option mleaders
        DeleteOptionLabels(GarbeRenDefaults.TextOptionLabelDictName, Nothing)

        ' The rebuild transaction commits only after AddTextOptLabels has processed the whole
        ' list.
        Using tr As Transaction = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)

            AddTextOptLabels(TextOpts, ms, tr, OptionLabelLayerId, ProjSettings)
            tr.Commit()
        End Using


    End Sub

    ''' <summary>
    ''' Skips options with no conditions or an empty first Rule. Later conditions are not checked,
    ''' so an empty later Rule still prints as "If  Then".
    ''' </summary>
    Public Sub AddTextOptLabels(Opts As List(Of TextOpt), ms As BlockTableRecord, tr As Transaction, LabelLayerId As ObjectId, ps As ProjectSettings)

        For Each opt As TextOpt In Opts

            'Clean Text Option Label
            If opt.Conditions Is Nothing OrElse Not (opt.Conditions.Count >= 1) OrElse String.IsNullOrEmpty(opt.Conditions.Item(0).Rule) Then Continue For

            'Create If Then prefix/text/suffix 
            Dim lblText As String = "{\C0;If} {\C3;" & opt.Conditions.Item(0).Rule & "} {\C0;Then}"
            ' Each part that is set becomes its own paragraph, marked with the Chr(149) character.
            ' Rule "R" with Prefix "P" gives "If R Then\P… Prefix = P", which is two lines.
            If Not (String.IsNullOrEmpty(opt.Conditions(0).Prefix)) Then lblText &= "\P{\C4;" & Chr(149) & " Prefix} {\C0;=} {\C4;" & opt.Conditions(0).Prefix & "}"
            ' The Text line depends only on ReplaceText, so it appears with an empty value when
            ' Text is blank.
            If opt.Conditions(0).ReplaceText Then lblText &= "\P{\C4;" & Chr(149) & " Text} {\C0;=} {\C4;" & opt.Conditions(0).Text & "}"
            If Not (String.IsNullOrEmpty(opt.Conditions(0).Suffix)) Then lblText &= "\P{\C4;" & Chr(149) & " Suffix} {\C0;=} {\C4;" & opt.Conditions(0).Suffix & "}"

            'Now if we have more than 1 add in the new then rules
            If opt.Conditions.Count > 1 Then
                ' Every further condition adds its own "If … Then" paragraph followed by the same
                ' optional Prefix, Text and Suffix lines.
                For i As Integer = 1 To opt.Conditions.Count - 1
                    lblText &= "\P{\C0;If} {\C3;" & opt.Conditions(i).Rule & "} {\C0;Then}"
                    If Not (String.IsNullOrEmpty(opt.Conditions(i).Prefix)) Then lblText &= "\P{\C4;" & Chr(149) & " Prefix} {\C0;=} {\C4;" & opt.Conditions(i).Prefix & "}"
                    If opt.Conditions(i).ReplaceText Then lblText &= "\P{\C4;" & Chr(149) & " Text} {\C0;=} {\C4;" & opt.Conditions(i).Text & "}"
                    If Not (String.IsNullOrEmpty(opt.Conditions(i).Suffix)) Then lblText &= "\P{\C4;" & Chr(149) & " Suffix} {\C0;=} {\C4;" & opt.Conditions(i).Suffix & "}"
                Next
            End If

            ' Text labels always use the text option dictionary name, which places them below and
            ' to the right of the entities.
            AddInPlaceOptLabel(ms, tr, LabelLayerId, opt.Ents.ToList, lblText, GarbeRenDefaults.TextOptionLabelDictName, ps)


        Next

    End Sub

#End Region

End Module
