Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRenDefaults = GarbeRen.Acad.Common.GarbeRenDefaults

''' <summary>
''' The solve of a drawing (SolveTools.Solve, the part of lspcSolveDrawing, lspcSolveProject and the
''' lot and master-set jobs after the copy, which takes FileModel and SolveItem and can't run here)
''' and the publish job of the solve server (PublishTools.PublishJob).
''' </summary>
Public Class SolveJobTests

    ''' <summary>Selected options as the solve gets them (ALWAYS added).</summary>
    Private Shared Function Sels(ParamArray codes As String()) As List(Of OptSel)
        ' Each code becomes an OptSel with an empty second value, and ALWAYS is appended last. For
        ' example, Sels("A", "G2") yields A, G2, ALWAYS.
        Return codes.Select(Function(c) New OptSel(c, "")).Concat({New OptSel("ALWAYS", "")}).ToList
    End Function

    ''' <summary>Saves the active drawing as a project drawing and closes it; returns its path.</summary>
    Private Shared Function SaveInProject(spec As String, category As String, name As String) As String
        ' The category folder (Elements, Views or Sheets) next to the project file decides what
        ' kind of project drawing is saved. The view test relies on Views.
        Dim dwg As String = Path.Combine(Path.GetDirectoryName(spec), category, name & ".dwg")
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        doc.Database.SaveAs(dwg, True, DwgVersion.Current, doc.Database.SecurityParameters)
        ' The document is closed and its in-memory state discarded, so Solve works on the saved
        ' file rather than on an open document.
        doc.CloseAndDiscard()
        Return dwg
    End Function

    ''' <summary>The live (not erased) model-space entities of a saved drawing.</summary>
    Private Shared Function ReadBack(dwg As String) As List(Of Entity)
        ' A side database that builds no default drawing and belongs to no document, read with
        ' sharing so the file stays open to others.
        Using db As New Database(False, True)
            db.ReadDwgFile(dwg, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            Using tr As Transaction = db.TransactionManager.StartTransaction
                Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead)
                ' Erased entities are filtered out, and model-space order is kept. The handle
                ' assertions compare against this order.
                Return ms.Cast(Of ObjectId).Select(Function(id) CType(tr.GetObject(id, OpenMode.ForRead), Entity)).Where(Function(e) Not e.IsErased).ToList
            End Using
        End Using
    End Function

    <Fact>
    Public Sub SolveAppliesLayerObjectTextAndPropertyOptions()
        Dim spec As String = NewProject()
        Dim doc As Document = NewDocument()
        ' Garage3 gets rule G3, which no test selection contains, so the line on that layer is
        ' removed by the solve.
        Dim garage As ObjectId = DwgTools.CreateLayer("Garage3", 1, "", True)
        Dim onGarage As New Line(New Point3d(0, 0, 0), New Point3d(1, 0, 0)) With {.LayerId = garage}
        Dim keepA As New Line(New Point3d(0, 1, 0), New Point3d(1, 1, 0))
        Dim onlyB As New Line(New Point3d(0, 2, 0), New Point3d(1, 2, 0))
        Dim elseKeep As New Line(New Point3d(0, 3, 0), New Point3d(1, 3, 0))
        Dim txt As New DBText With {.TextString = "10", .Position = New Point3d(0, 4, 0)}
        Dim circ As New Circle(New Point3d(0, 5, 0), Vector3d.ZAxis, 1)
        AddEntities(doc.Database, onGarage, keepA, onlyB, elseKeep, txt, circ)
        DwgTools.SaveLayerOpt(doc, DwgTools.GetLayer(garage), New LayerOpt With {.Rule = "G3"})
        ' Rule A is selected, so keepA survives. onlyB has rule B, which is not selected, so it is
        ' removed.
        DwgTools.SaveObjectOpt(keepA, New ObjectOpt With {.Rule = "A"})
        DwgTools.SaveObjectOpt(onlyB, New ObjectOpt With {.Rule = "B"})
        ' kept by its else-if rule (an else-if layer is read through GetLayerModel, which builds a brush: not here)
        DwgTools.SaveObjectOpt(elseKeep, New ObjectOpt With {.Rule = "B", .ElseIfRule = "A"})
        Dim tOpt As New TextOpt(txt)
        ' Conditions A and G2 are both selected, so the prefix and suffix apply, while the B
        ' replacement does not: "10" becomes "A-10-G2".
        tOpt.Conditions.Add(New TextOptCond(tOpt, "A") With {.Prefix = "A-"})
        tOpt.Conditions.Add(New TextOptCond(tOpt, "G2") With {.Suffix = "-G2"})
        tOpt.Conditions.Add(New TextOptCond(tOpt, "B") With {.Text = "B", .ReplaceText = True})
        DwgTools.SaveTextOpt(txt, tOpt)
        Dim pOpt As New PropertyOpt(circ)
        ' Condition A is selected. The circle's radius of 1 with the value "@2" is asserted to end
        ' up as 3.
        pOpt.Conditions.Add(New PropertyOptCond(pOpt, "A") With {.SelProperty = New PropertyModel("Radius"), .OptValue = "@2"})
        DwgTools.SavePropertyOpt(circ, pOpt)
        Dim dwg As String = SaveInProject(spec, "Elements", "Plan")

        ' The last argument is False here; it is True only in the mirror test, which also selects
        ' MIRROR.
        SolveTools.Solve(Sels("A", "G2"), dwg, False)

        Dim ents = ReadBack(dwg)
        ' onGarage and onlyB are gone, and the remaining entities keep the order in which they
        ' were added.
        Assert.Equal({keepA.Handle, elseKeep.Handle, txt.Handle, circ.Handle}, ents.Select(Function(e) e.Handle))
        Assert.Equal("A-10-G2", CType(ents(2), DBText).TextString)
        ' The radius is compared to six decimal places.
        Assert.Equal(3, CType(ents(3), Circle).Radius, 6)
    End Sub

    ''' <summary>
    ''' A view's solve loads its xrefs for the layer data and unloads them before the save; it restores
    ''' saved layers over every object, also those with no extension dictionary.
    ''' </summary>
    <Fact>
    Public Sub SolveOfAViewUnloadsItsXrefsAndPassesObjectsWithoutOptions()
        Dim spec As String = NewProject()
        Dim doc As Document = NewDocument()
        Dim xref As BlockTableRecord = AddXref(doc.Database)
        Dim plain As New Line(New Point3d(0, 0, 0), New Point3d(1, 0, 0))
        ' The plain line carries no options at all. The block reference places the xref Plan in
        ' model space.
        AddEntities(doc.Database, plain, New BlockReference(Point3d.Origin, xref.ObjectId))
        Dim dwg As String = SaveInProject(spec, "Views", "Front")

        SolveTools.Solve(Sels("A"), dwg, False)

        ' The plain line, which has no extension dictionary, is still the first live entity after
        ' the layer restore.
        Assert.Equal(plain.Handle, ReadBack(dwg)(0).Handle)
        Using db As New Database(False, True)
            db.ReadDwgFile(dwg, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            Using tr As Transaction = db.TransactionManager.StartTransaction
                Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
                ' In the saved drawing the xref's block record reports Unloaded.
                Assert.Equal(XrefStatus.Unloaded, CType(tr.GetObject(bt("Plan"), OpenMode.ForRead), BlockTableRecord).XrefStatus)
            End Using
        End Using
    End Sub

    ''' <summary>References that a view's solve moved onto its layer once already still go back to their own.</summary>
    <Fact>
    Public Sub XrefsMovedTwiceGoBackToTheirLayer()
        Dim doc As Document = NewDocument()
        Dim xref As BlockTableRecord = AddXref(doc.Database)
        ' This layer is the target onto which FreezeXrefs moves the references.
        Dim target As New LayerTableRecord With {.Name = "GarbeRen Xrefs"}
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction
            CType(tr.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite), LayerTable).Add(target)
            tr.AddNewlyCreatedDBObject(target, True)
            tr.Commit()
        End Using
        Dim ref As New BlockReference(Point3d.Origin, xref.ObjectId)
        AddEntities(doc.Database, ref)
        ' The layer the reference received when added, which RestoreOldLayers must bring back.
        Dim ownLayer As ObjectId = ref.LayerId

        ' The second call finds the reference already on the target. If it recorded the target as
        ' the old layer, RestoreOldLayers would leave the reference there.
        DwgTools.FreezeXrefs(target.ObjectId)
        DwgTools.FreezeXrefs(target.ObjectId)
        Assert.Equal(target.ObjectId, ref.LayerId)
        DwgTools.RestoreOldLayers()

        Assert.Equal(ownLayer, ref.LayerId)
    End Sub

    ''' <summary>Adds the external reference "Plan" (..\Elements\Plan.dwg) to db's block table.</summary>
    Private Shared Function AddXref(db As Database) As BlockTableRecord
        ' The path is relative, written as seen from a drawing in a sibling folder of Elements.
        Dim xref As New BlockTableRecord With {.Name = "Plan", .PathName = "..\Elements\Plan.dwg"}
        Using tr As Transaction = db.TransactionManager.StartTransaction
            CType(tr.GetObject(db.BlockTableId, OpenMode.ForWrite), BlockTable).Add(xref)
            tr.AddNewlyCreatedDBObject(xref, True)
            tr.Commit()
        End Using
        Return xref
    End Function

    ''' <summary>A datum block reference (the origin or destination of a move) at x,y; returns its handle.</summary>
    Private Shared Function Datum(db As Database, x As Double, y As Double) As String
        Dim blk As ObjectId = DwgTools.GetBlockId(GarbeRenDefaults.DatumBlockName)
        ' The datum block definition is created only once, so every datum in a drawing shares it.
        If blk.IsNull Then blk = DwgTools.CreateBlockId(GarbeRenDefaults.DatumBlockName)
        ' The handle string is what LocationOptCond and PolyOptCond take as OriginHandle and
        ' DestinationHandle.
        Return AddEntities(db, New BlockReference(New Point3d(x, y, 0), blk))(0).Handle.ToString
    End Function

    <Fact>
    Public Sub SolveMovesLocationsStretchesAndClearsRegions()
        Dim spec As String = NewProject()
        Dim doc As Document = NewDocument()
        Dim db As Database = doc.Database
        ' Origin (0,-100) to d (100,-100) is a shift of (100,0), and origin to s (5,-100) is a
        ' shift of (5,0).
        Dim o As String = Datum(db, 0, -100), d As String = Datum(db, 100, -100), s As String = Datum(db, 5, -100)
        Dim moved As New Circle(New Point3d(20, 20, 0), Vector3d.ZAxis, 1)
        Dim dropped As New Circle(New Point3d(30, 20, 0), Vector3d.ZAxis, 1)
        Dim stretched As New Line(New Point3d(-5, 40, 0), New Point3d(10, 40, 0))
        Dim inB As New Line(New Point3d(52, 52, 0), New Point3d(58, 58, 0))
        Dim inA As New Line(New Point3d(72, 52, 0), New Point3d(78, 58, 0))
        AddEntities(db, moved, dropped, stretched, inB, inA)
        Dim lo As New LocationOpt With {.Ent = moved}
        ' Only condition A is selected, so the circle moves by o→d: (20,20) becomes (120,20). The
        ' B shift of 5 is not applied.
        lo.Conditions.Add(New LocationOptCond(lo, "B") With {.OriginHandle = o, .DestinationHandle = s})
        lo.Conditions.Add(New LocationOptCond(lo, "A") With {.OriginHandle = o, .DestinationHandle = d})
        DwgTools.SaveLocationOpt(moved, lo)
        ' Delete is set and the only condition, B, is not selected, so this circle is removed.
        Dim lo2 As New LocationOpt With {.Ent = dropped, .Delete = True}
        lo2.Conditions.Add(New LocationOptCond(lo2, "B") With {.OriginHandle = o, .DestinationHandle = d})
        DwgTools.SaveLocationOpt(dropped, lo2)
        Dim stretch As New PolyOpt With {.Stretch = True}
        stretch.Conditions.Add(New PolyOptCond(stretch, "A") With {.OriginHandle = o, .DestinationHandle = s})
        ' The rectangle from x 7.5 to 12 and y 38 to 42 encloses only the line's end (10,40). With
        ' A selected, that end shifts by o→s (5,0) to (15,40), while the start (-5,40) stays.
        DwgTools.SavePolyOpt(AddRectangle(db, 7.5, 38, 12, 42), stretch)
        Dim regionB As New PolyOpt
        regionB.Conditions.Add(New PolyOptCond(regionB, "B") With {.OriginHandle = o, .DestinationHandle = d})
        ' Region B is not selected, so inB, which lies inside it, is removed.
        DwgTools.SavePolyOpt(AddRectangle(db, 50, 50, 60, 60), regionB)
        Dim regionA As New PolyOpt
        regionA.Conditions.Add(New PolyOptCond(regionA, "A") With {.OriginHandle = o, .DestinationHandle = d})
        ' Region A is selected, so inA inside it moves by (100,0): (72,52) becomes (172,52).
        DwgTools.SavePolyOpt(AddRectangle(db, 70, 50, 80, 60), regionA)
        Dim dwg As String = SaveInProject(spec, "Elements", "Plan")

        ' the stretch polygon goes to the STRETCH command with a decimal point, also where the culture's is a comma
        WithCommaDecimals(Sub() SolveTools.Solve(Sels("A", "G2"), dwg, False))

        ' datums, option polylines, the region-B contents and the dropped circle are gone
        Dim ents = ReadBack(dwg)
        ' Besides the removed entities, the datums and all three option polylines are absent.
        Assert.Equal({moved.Handle, stretched.Handle, inA.Handle}, ents.Select(Function(e) e.Handle))
        Assert.Equal(New Point3d(120, 20, 0), CType(ents(0), Circle).Center)
        Assert.Equal({New Point3d(-5, 40, 0), New Point3d(15, 40, 0)}, {CType(ents(1), Line).StartPoint, CType(ents(1), Line).EndPoint})
        Assert.Equal({New Point3d(172, 52, 0), New Point3d(178, 58, 0)}, {CType(ents(2), Line).StartPoint, CType(ents(2), Line).EndPoint})
    End Sub

    <Fact>
    Public Sub SolveWithMirrorFlipsAllButDontMirrorAreas()
        Dim spec As String = NewProject()
        Dim doc As Document = NewDocument()
        ' The solve flips this line across x = 0: (10,0) and (20,5) become (-10,0) and (-20,5).
        Dim flipped As New Line(New Point3d(10, 0, 0), New Point3d(20, 5, 0))
        Dim kept As New Line(New Point3d(52, 52, 0), New Point3d(58, 58, 0))
        AddEntities(doc.Database, flipped, kept)
        ' The area encloses kept (52..58), so kept is not mirrored. The fractional corner 50.5 is
        ' what makes the decimal separator matter.
        Dim area As Polyline = AddRectangle(doc.Database, 50.5, 50.5, 60, 60)
        ' marked as lspcDontMirror marks it
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction
            ' The polyline must be open for write before its extension dictionary can be created.
            tr.GetObject(area.ObjectId, OpenMode.ForWrite)
            area.CreateExtensionDictionary()
            Dim ed As DBDictionary = tr.GetObject(area.ExtensionDictionary, OpenMode.ForWrite)
            ' The mark is the presence of an empty dictionary under DontMirrorDictName.
            ed.SetAt(GarbeRenDefaults.DontMirrorDictName, New DBDictionary)
            tr.Commit()
        End Using
        Dim dwg As String = SaveInProject(spec, "Elements", "Plan")

        ' the area's corners go to the MIRROR command with a decimal point, also where the culture's is a comma
        WithCommaDecimals(Sub() SolveTools.Solve(Sels("A", "G2", "MIRROR"), dwg, True))

        Dim ents = ReadBack(dwg)
        ' The marked area polyline itself is no longer among the live entities.
        Assert.Equal({flipped.Handle, kept.Handle}, ents.Select(Function(e) e.Handle))
        Assert.Equal({New Point3d(-10, 0, 0), New Point3d(-20, 5, 0)}, {CType(ents(0), Line).StartPoint, CType(ents(0), Line).EndPoint})
        Assert.Equal(New Point3d(52, 52, 0), CType(ents(1), Line).StartPoint)
    End Sub

    ''' <summary>A new drawing (with its Layout1) saved as a project sheet; returns its path.</summary>
    Private Shared Function Sheet(spec As String, name As String) As String
        ' NewDocument makes the new drawing active, which SaveInProject then saves and closes.
        NewDocument()
        Return SaveInProject(spec, "Sheets", name)
    End Function

    ''' <summary>A publish note as lspcPublishSelected (sheets) or lspcPublishDSD (dsd) writes it; returns the note.</summary>
    Private Shared Function PublishNote(folder As String, pdf As Boolean, sheets As String(), Optional dsd As String = Nothing) As DispatchNote
        ' Name "Set" becomes the output file's base name, and Location is its folder. DWF and DWFx
        ' are off, and PDF follows the pdf argument.
        Dim output As New XElement("Output", New XElement("Name", "Set"), New XElement("Location", folder),
                                   New XElement("DWF", False), New XElement("DWFx", False), New XElement("PDF", pdf))
        If dsd Is Nothing Then
            ' Each sheet is titled "T " plus its file name, uses Layout1, and carries its full
            ' drawing path.
            output.Add(New XElement("Sheets", sheets.Select(Function(sh) New XElement("Sheet", New XAttribute("Title", "T " & Path.GetFileNameWithoutExtension(sh)), New XAttribute("Layout", "Layout1"), New XAttribute("DwgName", sh)))))
        Else
            ' With a DSD file the note names that file instead of listing sheets.
            output.Add(New XElement("DSD", dsd))
        End If
        ' A GUID in the file name keeps repeated notes in the same folder apart.
        Dim note As String = Path.Combine(folder, "garberen.dispatch.note." & Guid.NewGuid.ToString & ".xml")
        Call New XDocument(New XDeclaration("1.0", Nothing, Nothing), New XElement("GarbeRenDispatchNote", New XAttribute("Source", "GarbeRen"), New XAttribute("JobId", "1"),
                                                                               New XAttribute("JobType", JobType.PublishAcad.ToString), output)).Save(note)
        Return New DispatchNote With {.JobType = JobType.PublishAcad, .DispatchNoteFile = New FileInfo(note)}
    End Function

    <Fact>
    Public Sub PublishJobWritesTheNotesSheetsToANewFile()
        Dim spec As String = NewProject()
        Dim folder As String = Path.GetDirectoryName(spec)
        Dim sheets = {Sheet(spec, "A101"), Sheet(spec, "A102")}
        Dim err As String = ""

        Dim first As String = PublishTools.PublishJob(PublishNote(folder, True, sheets), err)
        ' The second job with the same name does not overwrite Set.pdf; it gets "(2)" appended.
        Dim second As String = PublishTools.PublishJob(PublishNote(folder, True, sheets), err)

        Assert.Equal({"Set.pdf", "Set(2).pdf"}, {Path.GetFileName(first.Replace("\", "/")), Path.GetFileName(second.Replace("\", "/"))})
        ' The written file holds a header line naming MultiPdf, then one path|layout|title line
        ' per sheet, in note order.
        Assert.Equal({"GARBEREN-STANDIN-PUBLISH MultiPdf", sheets(0) & "|Layout1|T A101", sheets(1) & "|Layout1|T A102"}, File.ReadAllLines(second))
    End Sub

    <Fact>
    Public Sub PublishJobFromDsdAndItsRefusals()
        Dim spec As String = NewProject()
        Dim folder As String = Path.GetDirectoryName(spec)
        Dim sheets = {Sheet(spec, "A101")}
        Dim dsd As String = Path.Combine(folder, "Set.dsd")
        ' The title "Plan" comes from the DSD entry and replaces the "T …" form used for sheet
        ' lists.
        Dim entries As New Autodesk.AutoCAD.PlottingServices.DsdEntryCollection From {New Autodesk.AutoCAD.PlottingServices.DsdEntry With {.DwgName = sheets(0), .Layout = "Layout1", .Title = "Plan"}}
        Using data As New Autodesk.AutoCAD.PlottingServices.DsdData
            data.SetDsdEntryCollection(entries)
            data.WriteDsd(dsd)
        End Using
        Dim err As String = ""

        ' The sheets argument is Nothing because the DSD supplies them.
        Dim out As String = PublishTools.PublishJob(PublishNote(folder, True, Nothing, dsd), err)
        Assert.Equal({"GARBEREN-STANDIN-PUBLISH MultiPdf", sheets(0) & "|Layout1|Plan"}, File.ReadAllLines(out))

        ' a missing layout, a missing drawing or no output format: nothing is published
        entries(0).Layout = "Layout9"
        Using data As New Autodesk.AutoCAD.PlottingServices.DsdData
            data.SetDsdEntryCollection(entries)
            data.WriteDsd(dsd)
        End Using
        ' Each refusal returns an empty string and leaves its reason in err. err is overwritten by
        ' each later call.
        Assert.Equal("", PublishTools.PublishJob(PublishNote(folder, True, Nothing, dsd), err))
        Assert.Equal("Missing layout: 'Layout9' in " & sheets(0), err)
        Assert.Equal("", PublishTools.PublishJob(PublishNote(folder, True, {sheets(0) & ".gone"}), err))
        Assert.Equal("File not found: " & sheets(0) & ".gone", err)
        Assert.Equal("", PublishTools.PublishJob(PublishNote(folder, False, sheets), err))
        Assert.Equal("No output type specified (DWF, DWFx, PDF).", err)
        ' Only the first job's PDF exists, so none of the refused jobs wrote a file.
        Assert.Equal({"Set.pdf"}, Directory.GetFiles(folder, "Set*.pdf").Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub ANoteClaimedByOneServerIsRefusedToTheNext()
        ' A unique temporary folder serves as the queue, so runs don't share notes.
        Dim queue As New DirectoryInfo(Path.Combine(Path.GetTempPath(), "garberen-test-" & Guid.NewGuid.ToString("N")))
        queue.Create()
        Dim note As String = Path.Combine(queue.FullName, "garberen.dispatch.note.7.xml")
        File.WriteAllText(note, "<?xml version=""1.0""?><GarbeRenDispatchNote/>")
        ' In-Process\Other serves as the session folder of a second server.
        Dim other As DirectoryInfo = queue.CreateSubdirectory(Path.Combine("In-Process", "Other"))

        ' The first dispatch, into the session folder returned by GetServerSessionDispatchDir,
        ' returns True.
        Assert.True(DispatchTools.DispatchJob(New DispatchNote With {.Source = JobSource.GarbeRen, .DispatchNoteFile = New FileInfo(note)}, DispatchTools.GetServerSessionDispatchDir(queue, True)))
        Assert.False(DispatchTools.DispatchJob(New DispatchNote With {.Source = JobSource.GarbeRen, .DispatchNoteFile = New FileInfo(note)}, other))
        ' The refused dispatch leaves nothing in the other server's folder.
        Assert.Empty(other.GetFiles)
    End Sub

End Class
