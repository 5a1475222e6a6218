Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common.Models
Imports A = GarbeRen.Acad.Common

''' <summary>
''' The option, label and drawing jobs of GarbeRen.Acad, run as their commands join them on a
''' stand-in drawing in a temporary project whose garberen.xml knows A, B, G2, G3 and ELEV ("Z9"
''' is unknown). Where a command shows a window first, the test takes the window's answer as given
''' and runs what the command does with it.
''' </summary>
Public Class OptionJobTests

    Private Shared ReadOnly Property Db As Database
        Get
            Return HostApplicationServices.WorkingDatabase
        End Get
    End Property

    ''' <summary>A new drawing in a new current project.</summary>
    Private Shared Sub NewDrawing()
        NewProject()
        NewDocument()
    End Sub

    Private Shared Function NewLine(x As Double) As Line
        Dim ln As New Line(New Point3d(x, 0, 0), New Point3d(x + 10, 10, 0))
        AddEntities(Db, ln)
        Return ln
    End Function

    ''' <summary>A datum block placed at a point, as the option windows place one (Set Origin / Set Destination).</summary>
    Private Shared Function Datum(x As Double, y As Double) As String
        Dim blockId = A.DwgTools.GetBlockId(A.GarbeRenDefaults.DatumBlockName)
        If blockId.IsNull Then blockId = A.DwgTools.CreateBlockId(A.GarbeRenDefaults.DatumBlockName)
        Reply(x & "," & y)
        Return A.UserInput.AddOrSelectBlock(blockId, A.DwgTools.GetLayerId(Db, "0"))
    End Function

    ''' <summary>The model-space entities tagged with a label dictionary.</summary>
    Private Shared Function Tagged(dictName As String) As List(Of Entity)
        Using tr As Transaction = Db.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Db), OpenMode.ForRead)
            Return ms.Cast(Of ObjectId).Select(Function(id) CType(tr.GetObject(id, OpenMode.ForRead), Entity)).
                Where(Function(e) Not e.IsErased AndAlso Not e.ExtensionDictionary.IsNull AndAlso
                          CType(tr.GetObject(e.ExtensionDictionary, OpenMode.ForRead), DBDictionary).Contains(dictName)).ToList
        End Using
    End Function

    ''' <summary>The text of the labels tagged with a label dictionary.</summary>
    Private Shared Function LabelTexts(dictName As String) As String()
        Return Tagged(dictName).Select(Function(e) If(TypeOf e Is MLeader, CType(e, MLeader).MText.Contents, TryCast(e, MText)?.Contents)).
            Where(Function(s) s IsNot Nothing).ToArray
    End Function

    ''' <summary>
    ''' What AddAllLocationOptLabels and AddAllPolyOptLabels do inside their wait cursor (a WPF
    ''' cursor, which can't run here): every option labelled in one transaction on the label layers.
    ''' </summary>
    Private Shared Sub InLabelTransaction(add As Action(Of BlockTableRecord, Transaction, ObjectId, ObjectId))
        Dim labelId = A.DwgTools.CreateLayer(A.GarbeRenDefaults.OptionLabelLayerName, 4, "", False)
        Dim titleId = A.DwgTools.CreateLayer(A.GarbeRenDefaults.OptionTitleLayerName, 7, "", False)
        Using tr As Transaction = Db.TransactionManager.StartTransaction
            add(tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Db), OpenMode.ForWrite), tr, labelId, titleId)
            tr.Commit()
        End Using
    End Sub

#Region "Labels"

    ''' <summary>lspcAddObjectOptionLabels: one label for the line with an option, none for the line without.</summary>
    <Fact>
    Public Sub ObjectOptionLabelShowsRules()
        NewDrawing()
        Dim ln = NewLine(0)
        NewLine(500)
        A.DwgTools.SaveObjectOpt(ln, New ObjectOpt With {.Rule = "A", .ElseIfRule = "B", .ReleaseAnchor = True})
        Call New GarbeRen.Acad.Commands().lspcAddObjectOptionLabels()
        Assert.Equal({"{\C0;Keep If} {\C3;A}\P{\C0;Else If} {\C3;B} {\C0;Then} {\C4;RELEASE}"},
                     LabelTexts(A.GarbeRenDefaults.ObjectOptionLabelDictName))
    End Sub

    ''' <summary>
    ''' lspcTextOption's selection keeps only text (its filter), the window's conditions are saved,
    ''' and lspcAddTextOptionLabels labels them.
    ''' </summary>
    <Fact>
    Public Sub TextOptionLabelShowsConditions()
        NewDrawing()
        NewLine(0)
        Dim mt As New MText With {.Contents = "Garage", .Location = New Point3d(50, 50, 0)}
        AddEntities(Db, mt)
        Reply("ALL")
        Dim sel = A.UserInput.SelectEntities(True, New SelectionFilter({New TypedValue(DxfCode.Start, "MTEXT,MULTILEADER,TEXT")}))
        Assert.Equal({CType(mt, Entity)}, sel)
        Dim opt As New TextOpt(mt)
        opt.Conditions.Add(New TextOptCond(opt, "G2") With {.Prefix = "2-CAR "})
        opt.Conditions.Add(New TextOptCond(opt, "G3") With {.ReplaceText = True, .Text = "3-CAR GARAGE"})
        A.DwgTools.SaveTextOpt(mt, opt)
        Call New GarbeRen.Acad.Commands().lspcAddTextOptionLabels()
        Assert.Equal({"{\C0;If} {\C3;G2} {\C0;Then}\P{\C4;" & Chr(149) & " Prefix} {\C0;=} {\C4;2-CAR }" &
                      "\P{\C0;If} {\C3;G3} {\C0;Then}\P{\C4;" & Chr(149) & " Text} {\C0;=} {\C4;3-CAR GARAGE}"},
                     LabelTexts(A.GarbeRenDefaults.TextOptionLabelDictName))
    End Sub

    ''' <summary>
    ''' A property picked in the editor starts from the object's current value (a colour is saved
    ''' from it); while the command matches stored conditions (IsLoading), the stored value stays.
    ''' </summary>
    <Fact>
    Public Sub PickedPropertyStartsFromCurrentValue()
        NewDrawing()
        Dim ln As Line = NewLine(0)
        Dim props = A.DwgTools.GetPropListByEntity(ln)
        Dim po As New PropertyOpt(ln)
        Dim cond As New PropertyOptCond(po, "A")
        po.Conditions.Add(cond)
        cond.SelProperty = props.Single(Function(p) p.Name = "Color")
        A.DwgTools.SavePropertyOpt(ln, po)
        Assert.Equal(ln.Color.ColorIndex, A.DwgTools.GetPropertyOpt(ln).Conditions.Single.OptValueAsColor.ColorIndex)
        cond.OptValue = "stored"
        po.IsLoading = True
        cond.SelProperty = props.First(Function(p) Not p.IsColor AndAlso Not p.IsObjectId)
        Assert.Equal("stored", cond.OptValue)
    End Sub

    ''' <summary>lspcPropertyOption takes the property from the entity's list; lspcAddPropertyOptionLabels shows rule, property and value.</summary>
    <Fact>
    Public Sub PropertyOptionLabelShowsRuleAndValue()
        NewDrawing()
        Dim wall As New Autodesk.Aec.Arch.DatabaseServices.Wall With {.Location = New Point3d(5, 5, 0)}
        AddEntities(Db, wall)
        Dim po As New PropertyOpt(wall)
        po.Conditions.Add(New PropertyOptCond(po, "B") With {.SelProperty = A.DwgTools.GetPropListByEntity(wall).Single(Function(p) p.Name = "Location"), .OptValue = "10,0,0"})
        A.DwgTools.SavePropertyOpt(wall, po)
        Call New GarbeRen.Acad.Commands().lspcAddPropertyOptionLabels()
        Assert.Equal({"{\C0;If} {\C3;B} {\C0;Then} {\C4;Location} {\C0;=} {\C4;10,0,0}"},
                     LabelTexts(A.GarbeRenDefaults.PropertyOptionLabelDictName))
    End Sub

    ''' <summary>
    ''' A location option's label: an arc from the origin datum to the destination datum with its
    ''' rule. A condition without datums (keep in place) gets no arc but keeps its rule: it was
    ''' stored as an empty record that GetLocationOpt could not read.
    ''' </summary>
    <Fact>
    Public Sub LocationOptionLabelArcsBetweenDatums()
        NewDrawing()
        Dim ln = NewLine(0)
        Dim opt As New LocationOpt With {.Ent = ln, .Delete = True}
        opt.Conditions.Add(New LocationOptCond(opt, "G2") With {.OriginHandle = Datum(0, 0), .DestinationHandle = Datum(40, 30)})
        opt.Conditions.Add(New LocationOptCond(opt, "B"))
        Assert.True(A.DwgTools.SaveLocationOpt(ln, opt))
        Assert.Equal({"G2", "B"}, A.DwgTools.GetLocationOpt(ln).Conditions.Select(Function(c) c.Rule))
        InLabelTransaction(Sub(ms, tr, labelId, titleId)
                               For Each lo In A.DwgTools.GetAllLocationOpt()
                                   A.DwgTools.AddLocationOptLabel(lo, ms, tr, labelId)
                               Next
                           End Sub)
        Assert.Equal({"{\C0;Move If} {\C3;G2}"}, LabelTexts(A.GarbeRenDefaults.LocationOptionLabelDictName))
        Dim arc = Tagged(A.GarbeRenDefaults.LocationOptionLabelDictName).OfType(Of Arc).Single
        Assert.Equal(arc.Radius, arc.Center.DistanceTo(Point3d.Origin), 6)
        Assert.Equal(arc.Radius, arc.Center.DistanceTo(New Point3d(40, 30, 0)), 6)
    End Sub

    ''' <summary>A poly option's labels: the linked rule on its arc, and a title listing every rule.</summary>
    <Fact>
    Public Sub PolyOptionLabelAndTitleShowRules()
        NewDrawing()
        Dim pl = AddRectangle(Db, 0, 0, 100, 60)
        Dim po As New PolyOpt With {.Polyline = pl}
        po.Conditions.Add(New PolyOptCond(po, "G2") With {.OriginHandle = Datum(10, 10), .DestinationHandle = Datum(80, 50)})
        po.Conditions.Add(New PolyOptCond(po, "B"))
        Assert.True(A.DwgTools.SavePolyOpt(pl, po))
        InLabelTransaction(Sub(ms, tr, labelId, titleId) A.DwgTools.AddPolyOptLabel(A.DwgTools.GetPolyOpt(pl), ms, tr, labelId, titleId))
        Assert.Equal({"{\C0;Move If} {\C3;G2}"}, LabelTexts(A.GarbeRenDefaults.PolyOptionLabelDictName))
        Assert.Equal({"G2" & vbCrLf & "B"}, LabelTexts(A.GarbeRenDefaults.PolyOptionTitleDictName))
    End Sub

    ''' <summary>Zooming to a poly option takes its datums and skips a side whose handle names no block reference.</summary>
    <Fact>
    Public Sub ZoomPolyOptSkipsASideThatIsNoBlock()
        NewDrawing()
        Dim po As New PolyOpt With {.Polyline = AddRectangle(Db, 0, 0, 100, 60)}
        po.Conditions.Add(New PolyOptCond(po, "G2") With {.OriginHandle = NewLine(300).Handle.ToString, .DestinationHandle = Datum(180, 50)})
        A.DwgTools.ZoomPolyOpt(po)
        Dim view = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.GetCurrentView
        Assert.InRange(view.CenterPoint.X + view.Width / 2, 180, 300)
    End Sub

    ''' <summary>
    ''' lspcAddErrorOptionLabels (AddAllOptionLabels(True)): only options naming an unknown code are
    ''' labelled, each with all its rules. Its location and poly parts run under a WPF wait cursor, so
    ''' the object, property and text parts are run here.
    ''' </summary>
    <Fact>
    Public Sub ErrorLabelsOnlyForUnknownCodes()
        NewDrawing()
        For Each r In {"G2", "Z9"}
            Dim ln = NewLine(If(r = "Z9", 500, 0))
            A.DwgTools.SaveObjectOpt(ln, New ObjectOpt With {.Rule = "A and " & r})
            Dim po As New PropertyOpt(ln)
            po.Conditions.Add(New PropertyOptCond(po, r) With {.SelProperty = New PropertyModel("Width"), .OptValue = "12"})
            A.DwgTools.SavePropertyOpt(ln, po)
        Next
        Dim good As New MText With {.Location = New Point3d(0, 300, 0)}, bad As New MText With {.Location = New Point3d(500, 300, 0)}
        AddEntities(Db, good, bad)
        For Each t In {good, bad}
            Dim opt As New TextOpt(t)
            If t Is bad Then opt.Conditions.Add(New TextOptCond(opt, "Z9"))
            opt.Conditions.Add(New TextOptCond(opt, "B"))
            A.DwgTools.SaveTextOpt(t, opt)
        Next
        A.DwgTools.AddAllObjectOptLabels(True)
        A.DwgTools.AddAllPropertyOptLabels(True)
        A.DwgTools.AddAllTextOptLabels(True)
        Assert.Equal({"{\C0;Keep If} {\C3;A and Z9}"}, LabelTexts(A.GarbeRenDefaults.ObjectOptionLabelDictName))
        Assert.Equal({"{\C0;If} {\C3;Z9} {\C0;Then}\P{\C0;If} {\C3;B} {\C0;Then}"}, LabelTexts(A.GarbeRenDefaults.TextOptionLabelDictName))
        Assert.Equal({"{\C0;If} {\C3;Z9} {\C0;Then} {\C4;Width} {\C0;=} {\C4;12}"}, LabelTexts(A.GarbeRenDefaults.PropertyOptionLabelDictName))
    End Sub

    ''' <summary>
    ''' Before their window, the option commands label the new, empty option of an entity that has
    ''' none: that gives no label.
    ''' </summary>
    <Fact>
    Public Sub EntityWithoutOptionsGetsNoLabel()
        NewDrawing()
        Dim ln = NewLine(0)
        A.DwgTools.AddObjectOptLabel(New ObjectOpt With {.Ent = ln})
        Dim t As New TextOpt(ln)
        t.Conditions.Add(New TextOptCond(t, ""))
        A.DwgTools.AddTextOptLabel(t)
        Dim po As New PropertyOpt(ln)
        po.Conditions.Add(New PropertyOptCond(po, ""))
        A.DwgTools.AddPropertyOptLabel(po)
        For Each d In {A.GarbeRenDefaults.ObjectOptionLabelDictName, A.GarbeRenDefaults.TextOptionLabelDictName, A.GarbeRenDefaults.PropertyOptionLabelDictName}
            Assert.Empty(Tagged(d))
        Next
    End Sub

    ''' <summary>
    ''' lspcDeleteObjectOptionLabels erases the object labels only; lspcDeleteAllOptionLabels the
    ''' rest. The labels sit on layer 0 here: once the label layer exists, DeleteOptionLabels first
    ''' unlocks it through GetLayerModel, which builds a WPF brush and can't run here.
    ''' </summary>
    <Fact>
    Public Sub DeleteLabelsErasesItsKindOnly()
        NewDrawing()
        Dim ln = NewLine(0)
        Dim oo As New ObjectOpt With {.Ent = ln, .Rule = "A"}
        oo.Ents.Add(ln)
        Dim t As New TextOpt(ln)
        t.Conditions.Add(New TextOptCond(t, "B"))
        t.Ents.Add(ln)
        Dim ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(A.GarbeRenDefaults.GetGarbeRenXML())
        Using tr As Transaction = Db.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Db), OpenMode.ForWrite)
            A.DwgTools.AddObjectOptLabels(New List(Of ObjectOpt) From {oo}, ms, tr, ln.LayerId, ps)
            A.DwgTools.AddTextOptLabels(New List(Of TextOpt) From {t}, ms, tr, ln.LayerId, ps)
            tr.Commit()
        End Using
        Call New GarbeRen.Acad.Commands().lspcDeleteObjectOptionLabels()
        Assert.Empty(Tagged(A.GarbeRenDefaults.ObjectOptionLabelDictName))
        Assert.Single(Tagged(A.GarbeRenDefaults.TextOptionLabelDictName))
        Call New GarbeRen.Acad.Commands().lspcDeleteAllOptionLabels()
        Assert.Empty(Tagged(A.GarbeRenDefaults.TextOptionLabelDictName))
        Assert.False(ln.IsErased)
    End Sub

#End Region

#Region "Find and replace, match in place"

    ''' <summary>
    ''' What lspcFindAndReplaceOptionRule does once its window gave FindWhat and ReplaceWith, for
    ''' object and text options (property, location and poly options go as text options do).
    ''' </summary>
    Private Shared Sub FindAndReplace(what As String, replaceWith As String)
        Dim spec = A.GarbeRenDefaults.GetGarbeRenXML()
        For Each oo In A.DwgTools.GetAllObjectOpts(Nothing, False)
            oo.Rule = New GarbeRen.Common.Models.OptRule(spec, oo.Rule.ToLower.Replace(what.ToLower, replaceWith.ToLower)).GetRuleString
            oo.ElseIfRule = New GarbeRen.Common.Models.OptRule(spec, oo.ElseIfRule.ToLower.Replace(what.ToLower, replaceWith.ToLower)).GetRuleString
            If String.IsNullOrEmpty(oo.Rule) Then A.DwgTools.RemoveExtDict(oo.Ent, A.GarbeRenDefaults.ObjectOptDictName) Else A.DwgTools.SaveObjectOpt(oo.Ent, oo)
        Next
        For Each t In A.DwgTools.GetAllTextOpts(Nothing, False)
            For Each c In t.Conditions.ToList
                c.Rule = New GarbeRen.Common.Models.OptRule(spec, c.Rule.ToLower.Replace(what.ToLower, replaceWith.ToLower)).GetRuleString
                If String.IsNullOrEmpty(c.Rule) Then t.Conditions.Remove(c)
            Next
            If t.Conditions.Count < 1 Then A.DwgTools.RemoveExtDict(t.Ent, A.GarbeRenDefaults.TextOptDictName) Else A.DwgTools.SaveTextOpt(t.Ent, t)
        Next
    End Sub

    ''' <summary>The stored rules get the new code, spelled as the spec spells it.</summary>
    <Fact>
    Public Sub FindAndReplaceRewritesStoredRules()
        NewDrawing()
        Dim ln = NewLine(0)
        A.DwgTools.SaveObjectOpt(ln, New ObjectOpt With {.Rule = "A and G2", .ElseIfRule = "g2", .ReleaseAnchor = True})
        Dim mt As New MText
        AddEntities(Db, mt)
        Dim opt As New TextOpt(mt)
        opt.Conditions.Add(New TextOptCond(opt, "not G2"))
        A.DwgTools.SaveTextOpt(mt, opt)
        FindAndReplace("G2", "g3")
        Dim oo = A.DwgTools.GetObjectOpt(ln)
        Assert.Equal({"A AND G3", "G3"}, {oo.Rule, oo.ElseIfRule})
        Assert.Equal({"NOT G3"}, A.DwgTools.GetTextOpt(mt).Conditions.Select(Function(c) c.Rule))
    End Sub

    ''' <summary>A rule emptied by the replacement takes its condition, or its option, away.</summary>
    <Fact>
    Public Sub OptionWhoseRuleBecomesEmptyIsRemoved()
        NewDrawing()
        Dim ln = NewLine(0)
        A.DwgTools.SaveObjectOpt(ln, New ObjectOpt With {.Rule = "G2"})
        Dim mt As New MText
        AddEntities(Db, mt)
        Dim opt As New TextOpt(mt)
        opt.Conditions.Add(New TextOptCond(opt, "G2"))
        opt.Conditions.Add(New TextOptCond(opt, "B"))
        A.DwgTools.SaveTextOpt(mt, opt)
        FindAndReplace("g2", "")
        Assert.Null(A.DwgTools.GetObjectOpt(ln))
        Assert.True(ln.ExtensionDictionary.IsNull)
        Assert.Equal({"B"}, A.DwgTools.GetTextOpt(mt).Conditions.Select(Function(c) c.Rule))
    End Sub

    ''' <summary>
    ''' lspcMatchInPlaceOptions with a source carrying only an object option: the source is picked
    ''' and labelled, a pick on its label is passed over, and the destination gets the option and
    ''' its own label.
    ''' </summary>
    <Fact>
    Public Sub MatchInPlaceCopiesObjectOption()
        NewDrawing()
        Dim src = NewLine(0), dest = NewLine(300)
        A.DwgTools.SaveObjectOpt(src, New ObjectOpt With {.Rule = "A", .ElseIfRule = "B", .ReleaseAnchor = True})
        Reply(src.Handle.ToString)
        Dim srcEnt = A.UserInput.SelectEntity("Select source object:", True)
        Dim srcOpt = A.DwgTools.GetObjectOpt(srcEnt)
        A.DwgTools.AddObjectOptLabel(srcOpt)
        Reply(Tagged(A.GarbeRenDefaults.ObjectOptionLabelDictName).Single.Handle.ToString, dest.Handle.ToString)
        Dim destEnt = A.UserInput.SelectEntity("Select destination object:", True)
        Assert.Same(dest, destEnt)
        A.DwgTools.SaveObjectOpt(destEnt, srcOpt)
        A.DwgTools.AddObjectOptLabel(A.DwgTools.GetObjectOpt(destEnt))
        Dim got = A.DwgTools.GetObjectOpt(dest)
        Assert.Equal({"A", "B"}, {got.Rule, got.ElseIfRule})
        Assert.True(got.ReleaseAnchor)
        Assert.Equal(2, Tagged(A.GarbeRenDefaults.ObjectOptionLabelDictName).Count)
    End Sub

#End Region

#Region "Drawing jobs"

    ''' <summary>lspcRoofLines: the selection keeps the roof slabs; their planes meet in one ridge line, drawn flat and deleted again.</summary>
    <Fact>
    Public Sub RoofLineBetweenTwoSlabs()
        NewDocument()
        Dim s1 As New Autodesk.Aec.Arch.DatabaseServices.RoofSlab With {.Location = New Point3d(0, -10, 0), .ExteriorPlane = New Plane(New Point3d(0, 0, 10), New Vector3d(0, -1, 1))}
        Dim s2 As New Autodesk.Aec.Arch.DatabaseServices.RoofSlab With {.Location = New Point3d(0, 10, 0), .ExteriorPlane = New Plane(New Point3d(0, 0, 10), New Vector3d(0, 1, 1))}
        Dim ln As New Line(New Point3d(0, 0, 0), New Point3d(5, 5, 0))
        AddEntities(Db, s1, s2, ln)
        Reply(s1.Handle.ToString & " " & s2.Handle.ToString & " " & ln.Handle.ToString)
        Dim slabs = A.UserInput.SelectRoofSlabs()
        Assert.Equal(2, slabs.Count)
        A.DwgTools.CreateRoofLines(slabs)
        Dim ridge = A.DwgTools.GetRoofLines().Cast(Of Xline).Single
        Assert.Equal({0.0, 0.0, 0.0, 0.0}, {ridge.BasePoint.Y, ridge.BasePoint.Z, ridge.SecondPoint.Y, ridge.SecondPoint.Z}.Select(Function(v) Math.Round(v, 9)))
        Assert.NotEqual(ridge.BasePoint.X, ridge.SecondPoint.X)
        A.DwgTools.DeleteRoofLines(A.DwgTools.GetRoofLines())
        Assert.Empty(A.DwgTools.GetRoofLines())
    End Sub

    ''' <summary>
    ''' Wall markers (a front-left corner, two front, one left) and a front opening marker, as the
    ''' auto-dim palette inserts them: the front side gets an opening row, a wall row and an overall
    ''' dimension, the left side one wall dimension; the markers are erased.
    ''' </summary>
    <Fact>
    Public Sub AutoDimsFromWallAndOpeningMarkers()
        Dim doc = NewDocument()
        A.DwgTools.CreateLayer("A-Dims", 1, "", False)
        Dim blocks As New AutoDimBlocks(doc)
        Dim marker = Function(x As Double, y As Double, id As ObjectId) New BlockReference(New Point3d(x, y, 0), id)
        AddEntities(Db, marker(0, 0, blocks.Wall_FL), marker(100, 0, blocks.Wall_F), marker(200, 0, blocks.Wall_F),
                    marker(50, 0, blocks.Opening_F), marker(0, 80, blocks.Wall_L))
        Dim ads As New AutoDimSettings(doc) With {.UseAutoDims = True, .AutoDimLayer = New LayerModel With {.Name = "A-Dims"},
            .DimStyle = New DimStyleModel With {.Name = "Standard"}, .FrontOffset = 24, .FrontSpacing = 12, .LeftOffset = 24, .LeftSpacing = 12}
        Dim clayer = Db.Clayer
        Call New A.AutoDim(ads).GenerateAutoDims(True)
        Dim dims As List(Of RotatedDimension)
        Using tr As Transaction = Db.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Db), OpenMode.ForRead)
            Dim ents = ms.Cast(Of ObjectId).Select(Function(id) CType(tr.GetObject(id, OpenMode.ForRead), Entity)).Where(Function(e) Not e.IsErased).ToList
            dims = ents.OfType(Of RotatedDimension).ToList
            Assert.Empty(ents.OfType(Of BlockReference))
        End Using
        Assert.Equal({New Point3d(25, -24, 0), New Point3d(75, -24, 0), New Point3d(50, -36, 0), New Point3d(150, -36, 0), New Point3d(100, -48, 0), New Point3d(-24, 40, 0)},
                     dims.Select(Function(d) d.TextPosition))
        Assert.Equal({"A-Dims"}, dims.Select(Function(d) d.Layer).Distinct)
        Assert.Equal(clayer, Db.Clayer)
    End Sub

    ''' <summary>
    ''' lspcDontMirror: the rectangle drawn on the don't-mirror layer gets the marker dictionary
    ''' (which the solve finds it by) and its label below it.
    ''' </summary>
    <Fact>
    Public Sub DontMirrorAreaGetsMarkerAndLabel()
        NewDrawing()
        Dim layerId = A.DwgTools.CreateLayer(A.GarbeRenDefaults.DontMirrorLayerName, A.GarbeRenDefaults.DontMirrorLayerColor.ColorIndex, "", False)
        Reply("0,0", "100,40")
        Dim poly = A.UserInput.AddOrSelectClosedPolyline(layerId)
        Using tr As Transaction = Db.TransactionManager.StartTransaction
            tr.GetObject(poly.ObjectId, OpenMode.ForWrite)
            A.DwgTools.RemoveExtDict(poly, A.GarbeRenDefaults.DontMirrorDictName)
            If poly.ExtensionDictionary.IsNull Then poly.CreateExtensionDictionary()
            Dim ed As DBDictionary = tr.GetObject(poly.ExtensionDictionary, OpenMode.ForWrite)
            Dim dfoDict As New DBDictionary
            ed.SetAt(A.GarbeRenDefaults.DontMirrorDictName, dfoDict)
            tr.AddNewlyCreatedDBObject(dfoDict, True)
            poly.LayerId = layerId
            tr.Commit()
        End Using
        A.DwgTools.AddDontMirrorLabel(poly)
        Assert.Equal({poly}, A.DwgTools.GetDontMirrorPolylines())
        Dim label = Tagged(A.GarbeRenDefaults.PolyOptionTitleDictName).Cast(Of MText).Single
        Assert.Equal("DONT MIRROR", label.Contents)
        Assert.Equal({5.0, 5, -5}, {label.TextHeight, label.Location.X, label.Location.Y})
    End Sub

#End Region

End Class
