Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common.Models
Imports A = GarbeRen.Acad.Common

''' <summary>
''' The options DwgTools stores on entities and layers, saved and read back on a stand-in drawing in
''' a temporary project whose garberen.xml knows the codes A, B, G2 and G3 ("Z9" is a bad code);
''' the auto-dimension settings and solve blocks of a drawing; and the polyline prompt of the poly
''' option and don't-mirror commands, answered by queued replies.
''' </summary>
Public Class AcadOptionStoreTests

    ''' <summary>
    ''' Each test pairs this code with Bad, so the full and error listings can be told apart by
    ''' their rule alone.
    ''' </summary>
    Private Const Good As String = "A"
    ''' <summary>
    ''' Every error-listing assertion below expects just the entries that carry this rule, and
    ''' within them only the conditions that use it.
    ''' </summary>
    Private Const Bad As String = "Z9"

    ''' <summary>A new drawing in a new current project, with n lines from (i,0) to (i+1,1).</summary>
    Private Shared Function LinesInProject(n As Integer) As Line()
        ' The tests compare the returned Line instances with the Ent of each listed option, so the
        ' same objects passed to AddEntities are handed back.
        NewProject()
        Dim doc = NewDocument()
        ' No test reads the geometry. The lines are used only for their identity and their
        ' handles, and n = 2 gives two entities with distinct handles.
        Dim lines = Enumerable.Range(0, n).Select(Function(i) New Line(New Point3d(i, 0, 0), New Point3d(i + 1, 1, 0))).ToArray()
        AddEntities(doc.Database, lines)
        Return lines
    End Function

    ''' <summary>
    ''' The record is returned from inside the Using, so the transaction that opened it ends as the
    ''' function returns.
    ''' </summary>
    Private Shared Function Layer0() As LayerTableRecord
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            ' It reads HostApplicationServices.WorkingDatabase rather than a given document's
            ' database; every caller here runs it after NewDocument.
            Return tr.GetObject(A.DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, "0"), OpenMode.ForRead)
        End Using
    End Function

    <Fact>
    Public Sub ObjectOptRoundTripAndErrorListing()
        Dim ln = LinesInProject(2)
        ' ln(0) gets a known rule, an else-if rule and ReleaseAnchor. ln(1) gets only the bad
        ' rule, so it is the one entity the error listing should return.
        A.DwgTools.SaveObjectOpt(ln(0), New ObjectOpt With {.Rule = Good, .ElseIfRule = "B", .ReleaseAnchor = True})
        A.DwgTools.SaveObjectOpt(ln(1), New ObjectOpt With {.Rule = Bad})
        Dim oo = A.DwgTools.GetObjectOpt(ln(0))
        ' No else-if layer was set, yet ElseIfLayer is expected to be an object whose Name is
        ' empty; were it Nothing, reading .Name would throw.
        Assert.Equal({Good, "B", ""}, {oo.Rule, oo.ElseIfRule, oo.ElseIfLayer.Name})
        Assert.True(oo.ReleaseAnchor)
        ' With no arguments, the listing is expected to hold both entities, in the order ln(0),
        ' ln(1), since Assert.Equal compares the sequences position by position.
        Assert.Equal({ln(0), ln(1)}, A.DwgTools.GetAllObjectOpts().Select(Function(o) o.Ent))
        ' Passing Nothing and True narrows the listing to the entity whose rule is bad.
        Assert.Equal({ln(1)}, A.DwgTools.GetAllObjectOpts(Nothing, True).Select(Function(o) o.Ent))
    End Sub

    <Fact>
    Public Sub LayerOptRoundTrip()
        NewProject()
        Dim doc = NewDocument()
        ' Layer 0 comes from the working database, while doc is passed separately to SaveLayerOpt.
        Dim ltr = Layer0()
        A.DwgTools.SaveLayerOpt(doc, ltr, New LayerOpt With {.Rule = Good, .ElseIfRule = "B"})
        Dim lo = A.DwgTools.GetLayerOpt(ltr)
        Assert.Equal({Good, "B"}, {lo.Rule, lo.ElseIfRule})
        ' Layer 0 is the only layer given options, so the listing holds exactly one record, named
        ' "0".
        Assert.Equal({"0"}, A.DwgTools.GetAllLayerOpts().Select(Function(o) o.LayerTableRecord.Name))
    End Sub

    ''' <summary>The bad condition comes first: a listing that kept the error flag across conditions would keep the good one too.</summary>
    <Fact>
    Public Sub TextOptRoundTripAndErrorListing()
        Dim ln = LinesInProject(1)
        Dim opt As New TextOpt(ln(0))
        opt.Conditions.Add(New TextOptCond(opt, Bad) With {.Prefix = "p", .Text = "t", .Suffix = "s", .ReplaceText = True})
        ' The empty prefix and suffix must come back as empty strings, not Nothing, for the
        ' eight-value comparison below to pass.
        opt.Conditions.Add(New TextOptCond(opt, Good) With {.Prefix = "", .Text = "Garage", .Suffix = "", .ReplaceText = False})
        A.DwgTools.SaveTextOpt(ln(0), opt)
        Dim got = A.DwgTools.GetTextOpt(ln(0))
        ' SelectMany flattens each condition into rule, prefix, text and suffix. The expected
        ' array is therefore two blocks of four in saved order: Bad with p, t, s, then Good with
        ' "", Garage, "".
        Assert.Equal({Bad, "p", "t", "s", Good, "", "Garage", ""}, got.Conditions.SelectMany(Function(c) {c.Rule, c.Prefix, c.Text, c.Suffix}))
        Assert.Equal({True, False}, got.Conditions.Select(Function(c) c.ReplaceText))
        ' The full listing has a single option, and that option still holds both conditions, so
        ' the expected array is {2}.
        Assert.Equal({2}, A.DwgTools.GetAllTextOpts().Select(Function(o) o.Conditions.Count))
        ' Single succeeds because the error listing returns the one option, but trimmed to its
        ' failing condition: only Bad remains.
        Assert.Equal({Bad}, A.DwgTools.GetAllTextOpts(Nothing, True).Single.Conditions.Select(Function(c) c.Rule))
    End Sub

    <Fact>
    Public Sub PolyOptRoundTripAndErrorListing()
        Dim ln = LinesInProject(2)
        ' The rectangle starts at 0,0 and spans 4 by 2, so its area is 4 × 2 = 8, the value
        ' expected back from got.Area.
        Dim pl As Polyline = AddRectangle(HostApplicationServices.WorkingDatabase, 0, 0, 4, 2)
        Dim po As New PolyOpt With {.Stretch = True}
        ' This condition sets no handles. Both handles are expected back as Nothing rather than as
        ' empty strings.
        po.Conditions.Add(New PolyOptCond(po, Bad))
        po.Conditions.Add(New PolyOptCond(po, Good) With {.OriginHandle = ln(0).Handle.ToString, .DestinationHandle = ln(1).Handle.ToString})
        ' SavePolyOpt must report True even though one condition has an unknown rule, so saving
        ' does not reject bad rules.
        Assert.True(A.DwgTools.SavePolyOpt(pl, po))
        Dim got = A.DwgTools.GetPolyOpt(pl)
        Assert.True(got.Stretch)
        ' po never sets Area; the expected 8.0 is the rectangle's area.
        Assert.Equal(8.0, got.Area)
        Assert.Equal({Bad, Nothing, Nothing, Good, ln(0).Handle.ToString, ln(1).Handle.ToString},
                     got.Conditions.SelectMany(Function(c) {c.Rule, c.OriginHandle, c.DestinationHandle}))
        ' Neither line carries poly options, so only pl is listed, even though both lines are
        ' referenced by handle.
        Assert.Equal({pl}, A.DwgTools.GetAllPolyOpts().Select(Function(o) o.Polyline))
        Assert.Equal({Bad}, A.DwgTools.GetAllPolyOpts(Nothing, True).Single.Conditions.Select(Function(c) c.Rule))
    End Sub

    <Fact>
    Public Sub LocationOptRoundTripAndErrorListing()
        ' Three lines are made: ln(0) carries the option, and ln(1) and ln(2) serve only as origin
        ' and destination handles.
        Dim ln = LinesInProject(3)
        Dim opt As New LocationOpt With {.Delete = True}
        ' Both conditions get the same handles, so only their rule tells them apart, with Bad
        ' first.
        For Each r In {Bad, Good}
            opt.Conditions.Add(New LocationOptCond(opt, r) With {.OriginHandle = ln(1).Handle.ToString, .DestinationHandle = ln(2).Handle.ToString})
        Next
        Assert.True(A.DwgTools.SaveLocationOpt(ln(0), opt))
        Dim got = A.DwgTools.GetLocationOpt(ln(0))
        Assert.True(got.Delete)
        Assert.Equal({Bad, ln(1).Handle.ToString, ln(2).Handle.ToString, Good, ln(1).Handle.ToString, ln(2).Handle.ToString},
                     got.Conditions.SelectMany(Function(c) {c.Rule, c.OriginHandle, c.DestinationHandle}))
        ' Only ln(0), the entity the option was saved on, is listed; the lines it refers to by
        ' handle are not.
        Assert.Equal({ln(0)}, A.DwgTools.GetAllLocationOpt().Select(Function(o) o.Ent))
        Assert.Equal({Bad}, A.DwgTools.GetAllLocationOpt(Nothing, True).Single.Conditions.Select(Function(c) c.Rule))
    End Sub

    ''' <summary>A condition of each value kind: an object id (a layer), a colour index and plain text of a dynamic block property.</summary>
    <Fact>
    Public Sub PropertyOptRoundTripAndErrorListing()
        Dim ln = LinesInProject(1)
        ' The layer id is kept so that the read-back ObjectIdModel can be compared with it.
        Dim layerId = Layer0().ObjectId
        Dim po As New PropertyOpt(ln(0))
        ' The object-id value is saved with the display text "0", and Conditions(0).OptValue is
        ' expected to return that text.
        po.Conditions.Add(New PropertyOptCond(po, Bad) With {.SelProperty = New PropertyModel("Layer") With {.IsObjectId = True}, .OptValueAsObjectIdModel = New ObjectIdModel(layerId, "0")})
        ' ACI colour 1 is set by ColorMethod.ByAci and compared after reading by ColorIndex, as
        ' the Short 1S.
        po.Conditions.Add(New PropertyOptCond(po, Good) With {.SelProperty = New PropertyModel("Color") With {.IsColor = True}, .OptValueAsColor = Color.FromColorIndex(ColorMethod.ByAci, 1)})
        ' The test expects this third argument, True, to come back as IsDynamicBlockProperty; the
        ' value itself is plain text, "12".
        po.Conditions.Add(New PropertyOptCond(po, "B") With {.SelProperty = New PropertyModel("Width", "", True), .OptValue = "12"})
        A.DwgTools.SavePropertyOpt(ln(0), po)
        Dim got = A.DwgTools.GetPropertyOpt(ln(0))
        Assert.Equal({Bad, Good, "B"}, got.Conditions.Select(Function(c) c.Rule))
        Assert.Equal({"Layer", "Color", "Width"}, got.Conditions.Select(Function(c) c.SelProperty.Name))
        ' Only the layer condition is expected to keep IsObjectId; the colour and the dynamic
        ' property both read back False.
        Assert.Equal({True, False, False}, got.Conditions.Select(Function(c) c.SelProperty.IsObjectId))
        Assert.Equal(layerId, got.Conditions(0).OptValueAsObjectIdModel.ObjectId)
        Assert.Equal("0", got.Conditions(0).OptValue)
        Assert.True(got.Conditions(1).SelProperty.IsColor)
        Assert.Equal(1S, got.Conditions(1).OptValueAsColor.ColorIndex)
        Assert.Equal("12", got.Conditions(2).OptValue)
        Assert.True(got.Conditions(2).SelProperty.IsDynamicBlockProperty)
        ' One option is listed, and all three conditions survive the round trip.
        Assert.Equal({3}, A.DwgTools.GetAllPropertyOpts().Select(Function(o) o.Conditions.Count))
        ' Of the three conditions, only the one with the bad rule is kept in the error listing.
        Assert.Equal({Bad}, A.DwgTools.GetAllPropertyOpts(Nothing, True).Single.Conditions.Select(Function(c) c.Rule))
    End Sub

    ''' <summary>
    ''' Reading the settings back goes through GetLayerModel, which builds a WPF brush and can't run
    ''' here; so the stored record is read as GetAutoDimSettings reads it, by position.
    ''' </summary>
    <Fact>
    Public Sub AutoDimSettingsSaveAndTurnOff()
        ' The settings land in the drawing's named objects dictionary, as the direct reads below
        ' show, so this test creates no project.
        Dim doc = NewDocument()
        Dim ads As New AutoDimSettings(doc) With {.UseAutoDims = True, .AutoDimLayer = New LayerModel With {.Name = "0"},
            .DimStyle = New DimStyleModel With {.Name = "Standard"}, .FrontOffset = 1, .BackOffset = 2, .LeftOffset = 3,
            .RightOffset = 4, .FrontSpacing = 5, .BackSpacing = 6, .LeftSpacing = 7, .RightSpacing = 8}
        A.DwgTools.SaveAutoDimSettings(ads)
        Dim db = doc.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim nod As DBDictionary = tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead)
            Dim dict As DBDictionary = tr.GetObject(nod.GetAt("GARBEREN_AUTODIMS"), OpenMode.ForRead)
            Dim rec As Xrecord = tr.GetObject(dict.GetAt("Settings"), OpenMode.ForRead)
            ' The record's values are read in order: the layer id at index 0, the dim style at
            ' index 1, then eight doubles from index 2.
            Dim v = rec.Data.AsArray.Select(Function(t) t.Value).ToArray
            Assert.Equal(A.DwgTools.GetLayerId(db, "0"), v(0))
            ' The stored value at index 1 must turn back into the Standard dim style model through
            ' GetDimStyleModel.
            Assert.Equal("Standard", A.DwgTools.GetDimStyleModel(db, v(1)).Name)
            ' Skip(2) must leave exactly the offsets 1 to 4 and then the spacings 5 to 8. Cast(Of
            ' Double) throws if any of them is stored as another type.
            Assert.Equal({1.0, 2, 3, 4, 5, 6, 7, 8}, v.Skip(2).Cast(Of Double))
        End Using
        ' The record holds only the ten values checked above, with no on/off flag, so the
        ' turned-off state is checked through GetAutoDimSettings instead.
        ads.UseAutoDims = False
        A.DwgTools.SaveAutoDimSettings(ads)
        Assert.False(A.DwgTools.GetAutoDimSettings(doc).UseAutoDims)
    End Sub

    <Fact>
    Public Sub SolveBlocksRoundTrip()
        Dim doc = NewDocument()
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction
            Dim bt As BlockTable = tr.GetObject(doc.Database.BlockTableId, OpenMode.ForWrite)
            ' B is added before A; the listing is still expected in A, B order and without the
            ' drawing's layout blocks.
            For Each n In {"B", "A"}
                Dim btr As New BlockTableRecord With {.Name = n}
                bt.Add(btr)
                tr.AddNewlyCreatedDBObject(btr, True)
            Next
            ' The commit makes the new blocks visible to GetSolveBlocks, which runs outside this
            ' transaction.
            tr.Commit()
        End Using
        ' Nothing is marked yet, so the plain listing is empty. Passing True below lists every
        ' candidate block instead.
        Assert.Empty(A.DwgTools.GetSolveBlocks(doc))
        Dim sbs As New SolveBlockSettings(doc)
        For Each sb In A.DwgTools.GetSolveBlocks(doc, True)
            ' Only A is marked, but B is added to the settings too, as an unmarked block.
            sb.IsSolveBlock = sb.BlockTableRecord.Name = "A"
            sbs.SolveBlocks.Add(sb)
        Next
        Assert.Equal({"A", "B"}, sbs.SolveBlocks.Select(Function(sb) sb.BlockTableRecord.Name))
        A.DwgTools.SaveSolveBlocks(sbs)
        ' After saving, the plain listing holds just the marked block.
        Assert.Equal({"A"}, A.DwgTools.GetSolveBlocks(doc).Select(Function(sb) sb.BlockTableRecord.Name))
        ' SolveBlocks(0) is A, by the order asserted above. Unmarking it and saving again must
        ' leave no solve blocks, so a save replaces the earlier marks.
        sbs.SolveBlocks(0).IsSolveBlock = False
        A.DwgTools.SaveSolveBlocks(sbs)
        Assert.Empty(A.DwgTools.GetSolveBlocks(doc))
    End Sub

    <Fact>
    Public Sub AddOrSelectClosedPolylineDrawsRectangleOrNothing()
        Dim db = NewDocument().Database
        Dim layerId = A.DwgTools.GetLayerId(db, "0")
        ' The two replies are the opposite corners of the rectangle, (0,0) and (10,5).
        Reply("0,0", "10,5")
        Dim pl = A.UserInput.AddOrSelectClosedPolyline(layerId)
        Assert.True(pl.Closed)
        Assert.Equal(layerId, pl.LayerId)
        ' The vertices are expected counter-clockwise from the first corner: (0,0), (10,0),
        ' (10,5), (0,5).
        Assert.Equal({New Point2d(0, 0), New Point2d(10, 0), New Point2d(10, 5), New Point2d(0, 5)},
                     Enumerable.Range(0, pl.NumberOfVertices).Select(Function(i) pl.GetPoint2dAt(i)))
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead)
            ' Model space holds exactly this polyline, so it was added to the database as well as
            ' returned.
            Assert.Equal({pl.ObjectId}, ms.Cast(Of ObjectId))
        End Using
        ' Escape at the first corner: an empty polyline, never added.
        Reply("*Cancel*")
        ' On cancel the function still returns an object, not Nothing, so the test checks the
        ' vertex count and the ObjectId instead.
        pl = A.UserInput.AddOrSelectClosedPolyline(layerId)
        Assert.Equal(0, pl.NumberOfVertices)
        Assert.True(pl.ObjectId.IsNull)
    End Sub

    ''' <summary>An area under 0.5 once rounded to a whole number made the closed check fail (and show a message).</summary>
    <Fact>
    Public Sub AddOrSelectClosedPolylineEditTakesSmallClosedPolyline()
        Dim db = NewDocument().Database
        ' A 0.5 by 0.5 square has an area of 0.25, which rounds to 0.
        Dim small As Polyline = AddRectangle(db, 0, 0, 0.5, 0.5)
        ' Edit switches the prompt to selection, and the handle text then picks the square just
        ' drawn.
        Reply("Edit", small.Handle.ToString)
        ' Assert.Same requires the very instance AddRectangle returned, not a copy.
        Assert.Same(small, A.UserInput.AddOrSelectClosedPolyline(A.DwgTools.GetLayerId(db, "0")))
    End Sub

End Class
