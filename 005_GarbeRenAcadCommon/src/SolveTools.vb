' Produces solved copies of project drawings and applies option rules to them. SolveDrawing and
' SolveOptionSet each copy a source drawing into a solved or option-set category and read the
' source into a side database. There they detach option-set xrefs, record every layer's state with
' SaveLayerData, repoint xrefs and links at the copy's location, and save the result over the
' copy. Both then call Solve, which opens the copy as the active document, restores the recorded
' layer states and runs the per-kind solvers in a fixed order between pre-drawing and post-drawing
' command routines. Solve then mirrors if asked, saves, and closes unless told not to. SolveLotJob
' and SolveMasterJob run these per-drawing calls from a job description: the first rewrites the
' project file, solves every project file and publishes sheets, and the second solves each listed
' option-set item.
Imports Autodesk.AutoCad.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry



Imports Autodesk.Aec.Project
Imports Autodesk.Aec.DatabaseServices.Styles
Imports Autodesk.Aec.Project.Expressions
Imports Autodesk.Aec.PropertyData.Styles
Imports Autodesk.Aec.Arch.Project
Imports Autodesk.Aec.Arch.DatabaseServices
Imports Autodesk.Aec.Structural.DatabaseServices

Imports System.Reflection
Imports System.IO
Imports System.IO.Compression
Imports System.ComponentModel
Imports System.Xml.Linq
Imports GarbeRen.Common
Imports GarbeRen.Common.Models

Imports GarbeRen.Common.Tools
Imports Autodesk.AutoCAD.PlottingServices
Imports Autodesk.AutoCAD.ApplicationServices

''' <summary>
''' The module has no fields, so state passes between methods only through parameters, the active
''' document and the working database. The option selections, the layer DataTable and the project
''' objects are all passed in. Callers must leave the intended drawing active, because Solve and
''' every solver act on MdiActiveDocument and WorkingDatabase.
''' </summary>
Public Module SolveTools

#Region "Drawing Solve Routines"

    ''' <summary>
    ''' Builds the column layout that SaveLayerData fills and both restore methods read back by
    ''' column name, so the names here must match those lookups exactly. Name is added without a
    ''' type and so holds strings. Color stores the AutoCAD Color object itself, so the restore
    ''' methods can cast it straight back without parsing.
    ''' </summary>
    Public Function GetEmptyLayerDataTable() As DataTable
        Dim ldt As New DataTable
        ' 
        'Create table format of Layer Table
        ldt.Columns.Add("Name")
        ldt.Columns.Add("Off", GetType(Boolean))
        ldt.Columns.Add("Locked", GetType(Boolean))
        ldt.Columns.Add("Frozen", GetType(Boolean))
        ldt.Columns.Add("Color", GetType(Color))
        ldt.Columns.Add("LineType", GetType(String))
        ldt.Columns.Add("Plot", GetType(Boolean))


        Return ldt
    End Function

    ''' <summary>
    ''' Appends one row per record in the database's layer table, read inside the caller's
    ''' transaction. Existing rows are not cleared, so calling twice on the same table lists every
    ''' layer twice. The caller's table object is the one filled, so after the call it holds the
    ''' snapshot.
    ''' </summary>
    Public Sub SaveLayerData(ByVal tr As Transaction, ByVal db As Database, ByRef LayerDataTable As DataTable)
        Dim layerTable As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForRead)
        For Each layerId As ObjectId In layerTable
            Dim ltr As LayerTableRecord = tr.GetObject(layerId, OpenMode.ForRead)
            ' Rows.Add() with no arguments creates an empty row already attached to the table, and
            ' its columns are then filled one by one.
            Dim dr As DataRow = LayerDataTable.Rows.Add()
            dr("Name") = ltr.Name
            dr("Off") = ltr.IsOff
            dr("Locked") = ltr.IsLocked
            dr("Frozen") = ltr.IsFrozen
            dr("Color") = ltr.Color
            dr("Plot") = ltr.IsPlottable
            ' The linetype is stored by name, not by ObjectId, because ObjectIds belong to this
            ' database in this session. The snapshot is applied later to a different document
            ' opened by Solve, where only the name can be looked up again.
            Dim ltype As LinetypeTableRecord = tr.GetObject(ltr.LinetypeObjectId, OpenMode.ForRead)
            dr("LineType") = ltype.Name

        Next

    End Sub

    ''' <summary>
    ''' Applies saved layer settings to every layer of the active document that matches a row. A
    ''' layer matches a row by its own name, or by its name with the marker collapsed to a bare
    ''' pipe. With no option set the marker is SolvedExtension plus '|'; with one it is '-', the set
    ''' code and '|'. Example with code A1: layer 'Plan-A1|Walls' also matches a saved row
    ''' 'Plan|Walls'. The lspecfile argument is not read here.
    ''' </summary>
    Public Sub RestoreAllLayerData(ByVal lspecfile As String, ByVal ldt As DataTable, Optional ByVal ost As OptSet = Nothing)
        Dim Doc As Document = Application.DocumentManager.MdiActiveDocument

        ' Precondition: the working database must be the active document's database, since the
        ' transaction comes from the former and the table IDs from the latter.
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim lyrTbl As LayerTable = tr.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite)
            For Each layerId As ObjectId In lyrTbl
                Dim layer As LayerTableRecord = tr.GetObject(layerId, OpenMode.ForRead)
                'Rename layer temparily if it contains GarbeRen extentsion
                Dim psfx As String = ""
                ' The marker is rebuilt for every layer, but it depends only on ost, so it has the
                ' same value throughout the loop.
                If ost Is Nothing Then
                    psfx = GarbeRen.Common.GarbeRenDefaults.SolvedExtension & "|"
                Else
                    psfx = "-" & ost.Code & "|"
                End If

                Dim lname As String = layer.Name
                ' Replace swaps every occurrence of the marker, not just the first; layers without
                ' the marker keep their own name as the candidate.
                If (layer.Name.IndexOf(psfx) >= 0) Then
                    lname = layer.Name.Replace(psfx, "|")
                End If

                For Each dr As DataRow In ldt.Rows
                    ' Both comparisons are lower-cased, so matching ignores case. A row is applied
                    ' if it names either the collapsed name or the layer's real name.
                    If dr("Name").ToString.ToLower.Equals(lname.ToLower) Or dr("Name").ToString.ToLower.Equals(layer.Name.ToLower) Then
                        ' The returned object is discarded because the transaction hands back the
                        ' same managed instance, so the layer variable is now writable.
                        tr.GetObject(layerId, OpenMode.ForWrite) ' upgrade the layer
                        layer.IsOff = CBool(dr("Off"))
                        layer.IsLocked = CBool(dr("Locked"))
                        ' The current layer cannot be frozen, so its frozen flag is left as it is
                        ' while its other settings are still applied.
                        If HostApplicationServices.WorkingDatabase.Clayer.Handle <> layer.ObjectId.Handle Then
                            layer.IsFrozen = CBool(dr("Frozen"))
                        End If
                        layer.Color = CType(dr("Color"), Color)
                        layer.IsPlottable = CBool(dr("Plot"))
                        Dim linetype As String = CStr(dr("LineType"))
                        Dim ltt As LinetypeTable = tr.GetObject(doc.Database.LinetypeTableId, OpenMode.ForRead)
                        ' Linetypes are searched by exact, case-sensitive name. If the saved
                        ' linetype is not loaded in this drawing, the layer keeps its present
                        ' linetype and nothing fails.
                        For Each ltId As ObjectId In ltt
                            Dim ltr As LinetypeTableRecord = tr.GetObject(ltId, OpenMode.ForRead)
                            If ltr.Name = linetype Then
                                layer.LinetypeObjectId = ltr.ObjectId
                                Exit For
                            End If
                        Next
                        ' Only the first matching row is applied. With duplicate names in the
                        ' table the earliest saved row wins.
                        Exit For
                    End If
                Next
            Next
            ' All layer changes become visible together at this commit; an exception before it
            ' disposes the transaction and none of them are kept.
            tr.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' Called by Solve right after a copy is opened. Unlike RestoreAllLayerData, only layers whose
    ''' names contain the marker are considered, and each is compared with three names. These are
    ''' the marker collapsed to '|', the marker swapped for SolvedExtension plus '|', and the
    ''' layer's own name. Example with code A1: layer 'Plan-A1|Walls' is compared with 'Plan|Walls',
    ''' 'Plan'+SolvedExtension+'|Walls' and 'Plan-A1|Walls'. A row recorded under either the source
    ''' or the solved xref name therefore still applies.
    ''' </summary>
    Private Sub RestoreLayerData(ByVal lspecfile As String, ByVal ldt As DataTable, Optional ByVal ost As OptSet = Nothing)
        Dim Doc As Document = Application.DocumentManager.MdiActiveDocument

        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim lyrTbl As LayerTable = tr.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite)
            For Each layerId As ObjectId In lyrTbl
                Dim layer As LayerTableRecord = tr.GetObject(layerId, OpenMode.ForRead)
                'Rename layer temparily if it contains GarbeRen extentsion
                Dim psfx As String = ""
                If ost Is Nothing Then
                    psfx = GarbeRen.Common.GarbeRenDefaults.SolvedExtension & "|"
                Else
                    psfx = "-" & ost.Code & "|"
                End If

                If layer.Name.IndexOf(psfx) >= 0 Or psfx.Length < 1 Then
                    Dim lname As String = layer.Name.Replace(psfx, "|")
                    ' With no option set the marker already equals SolvedExtension plus '|', so
                    ' this candidate is then the same as the layer's own name.
                    Dim lnamesolved As String = layer.Name.Replace(psfx, GarbeRen.Common.GarbeRenDefaults.SolvedExtension & "|")
                    For Each dr As DataRow In ldt.Rows
                        ' All three comparisons are case-insensitive, and the first row that
                        ' matches any of them is applied and ends the row search.
                        If dr("Name").ToString.ToLower.Equals(lname.ToLower) Or dr("Name").ToString.ToLower.Equals(lnamesolved.ToLower) Or dr("Name").ToString.ToLower.Equals(layer.Name.ToLower) Then
                            tr.GetObject(layerId, OpenMode.ForWrite) ' upgrade the layer
                            layer.IsOff = CBool(dr("Off"))
                            layer.IsLocked = CBool(dr("Locked"))
                            layer.IsFrozen = CBool(dr("Frozen"))
                            layer.Color = CType(dr("Color"), Color)
                            layer.IsPlottable = CBool(dr("Plot"))
                            Dim linetype As String = CStr(dr("LineType"))
                            Dim ltt As LinetypeTable = tr.GetObject(doc.Database.LinetypeTableId, OpenMode.ForRead)
                            For Each ltId As ObjectId In ltt
                                Dim ltr As LinetypeTableRecord = tr.GetObject(ltId, OpenMode.ForRead)
                                If ltr.Name = linetype Then
                                    layer.LinetypeObjectId = ltr.ObjectId
                                    Exit For
                                End If
                            Next
                            Exit For
                        End If
                    Next
                End If
            Next
            ' Layers that carry no marker never reach the row search, so their current states stay
            ' as the opened drawing has them.
            tr.Commit()

        End Using
    End Sub

    ''' <summary>
    ''' Opens the project file's drawing and makes it active. It then runs DwgTools.MirrorAll under
    ''' a document lock, regenerates, zooms to extents, saves the drawing over itself and closes it.
    ''' Save errors from AutoCAD are caught, and the document is closed with discard in either case,
    ''' so a failed save leaves the file on disk as it was.
    ''' </summary>
    Public Sub MirrorDrawing(ByVal lspecFile As String, ByVal pf As Autodesk.Aec.Project.ProjectFile, ByVal IgnoreRotate As Boolean)

        Dim acDoc As Document = Application.DocumentManager.Open(pf.DrawingFullPath, False)
        ' Everything after this goes through MdiActiveDocument, so the opened drawing must be made
        ' active before it is locked and edited.
        Application.DocumentManager.MdiActiveDocument = acDoc
        Using Application.DocumentManager.MdiActiveDocument.LockDocument
            '
            DwgTools.MirrorAll(lspecfile, IgnoreRotate)
            'Regenerate the drawing to see all the changes
            Application.DocumentManager.MdiActiveDocument.Editor.Regen()
            Application.AcadApplication.ZoomExtents()
            'Save and Close the drawing
            Try
                ' Saving to the document's own Name writes the edits back to the file that was
                ' opened. CloseAndDiscard afterwards only drops the in-memory document, which is
                ' then already saved.
                Application.DocumentManager.MdiActiveDocument.Database.SaveAs(Application.DocumentManager.MdiActiveDocument.Name, True, Autodesk.AutoCad.DatabaseServices.DwgVersion.Current, Application.DocumentManager.MdiActiveDocument.Database.SecurityParameters)
            Catch ex As Autodesk.AutoCad.Runtime.Exception
            End Try
        End Using
        Application.DocumentManager.MdiActiveDocument.CloseAndDiscard()

    End Sub

    ''' <summary>
    ''' Makes the solved copy of one project drawing. It checks the file option rule, picks the
    ''' output name, copies the drawing into the solved category and repaths the copy's references.
    ''' It then hands the copy to Solve together with the layer snapshot taken from the source.
    ''' CloseDrawing is passed straight to Solve.
    ''' </summary>
    Public Sub SolveDrawing(ByVal lspecfile As String, ByVal OptSels As List(Of OptSel), ByVal pf As Autodesk.Aec.Project.ProjectFile, ByVal prj As Autodesk.Aec.Project.Project, ByVal Mirror As Boolean, Optional ByVal CloseDrawing As Boolean = True)

        ' This wraps the current project file itself, not a folder, and its FullName is the value
        ' GetFileOpt receives as the project location.
        Dim projdir As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)

        Dim currfile As New FileModel(pf.FileName, pf.Category, pf.DrawingFullPath, pf.FileCategory, False)
        Dim fnsel As String = pf.FileName
        Dim fo As FileOpt = GarbeRenXml.GetFileOpt(lspecfile, projDir.FullName, currfile)
        ' A file option whose rule fails stops this file before anything is copied, with a message
        ' in the editor. Otherwise the first condition whose rule passes supplies the output base
        ' name. With no passing condition the source file name is kept.
        If SolveRule(OptSels, fo.Rule) = False Then
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "File Option prevented '" & pf.FileName & "' from Solving (Rule = " & fo.Rule & ")." & vbCrLf)
            Return
        Else
            'Get New filename if present
            Dim foc As FileOptCond
            For Each foc In fo.Conditions
                If SolveRule(OptSels, foc.Rule) = True Then
                    fnsel = foc.Name
                    Exit For
                End If
            Next
        End If
        'Create new SOLVED drawing file
        Dim ldt As DataTable = GetEmptyLayerDataTable()

        ' The output goes into a sub-category named SolvedCategory under the source's category,
        ' and the file name gets SolvedExtension appended. Example: source 'Plan' in category
        ' string 'Views' gives 'Views\'+SolvedCategory and name 'Plan'+SolvedExtension.
        Dim trgCatStr As String = prj.GetCategoryString(pf.FileCategory) & "\" & GarbeRen.Common.GarbeRenDefaults.SolvedCategory
        Dim newFileName As String = fnsel & GarbeRen.Common.GarbeRenDefaults.SolvedExtension
        Dim trgFilePath As String = trgCatStr & "\" & newFileName

        ' The 259-character limit is measured on the category-relative path built so far. The
        ' relative sub-category and the project root are added only afterwards and are not
        ' counted.
        If trgFilePath.Length > 259 Then
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "File name '" & trgFilePath & "' is to long, must be less than 260 charecters." & vbCrLf)
            Return
        End If

        ' The source's sub-folder is kept under the solved category. Example: relative category
        ' 'Level1' gives 'Views\'+SolvedCategory+'\Level1'.
        If Not String.IsNullOrEmpty(pf.RelativeCategory) Then trgCatStr += "\" & pf.RelativeCategory

        If Not prj.CategoryExists(trgCatStr) Then
            prj.AddCategory(trgCatStr)
        End If
        ' This full path, with '.dwg' added, is what the open-document check, the Excel link
        ' repathing and the PDF repathing below compare against.
        Dim newFileFullPath As String = prj.GetFullPath(trgCatStr) & "\" & newFileName & ".dwg"

        ' If the target drawing is open in any document, compared without case, the solve stops
        ' before the copy is made and nothing is written.
        For Each d As Document In Application.DocumentManager
            If d.Name.ToLower = newFileFullPath.ToLower Then
                Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & newFileFullPath & " already open." & vbCrLf)
                Exit Sub
            End If
        Next


        ' The source is copied within the project, and pf2 is the project's record of that copy.
        ' Its folder and drawing path are what every relative path below is computed against and
        ' what is saved.
        prj.CopyFile((pf.Category & "\" & pf.FileName), (trgCatStr & "\" & newFileName), newFileName, True)
        Dim pf2 As Autodesk.Aec.Project.ProjectFile = prj.GetFile(trgCatStr & "\" & newFileName)

        'Check Xref paths
        Using db As New Database(False, True)

            ' Set by either pass whenever the side database changes. The repathed database is
            ' saved over the copy only then; otherwise the plain copy made above stays as it is.
            Dim bNeedSave As Boolean = False
            ' The source drawing, not the copy, is read into a document-less side database. All
            ' edits go to the copy's path on save, so this method writes nothing to the source
            ' file.
            db.ReadDwgFile(pf.DrawingFullPath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            Using tr As Transaction = db.TransactionManager.StartTransaction
                ' Node 0 of the host xref graph is the host drawing itself, which is why both
                ' loops start at index 1.
                Dim hostXrefGraph As XrefGraph = db.GetHostDwgXrefGraph(True)
                Dim blkTbl As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForWrite)
                Dim lstRemoveBlkIds As New List(Of ObjectId)
                For numIndex As Integer = 1 To hostXrefGraph.NumNodes - 1
                    Dim xrefNode As XrefGraphNode = hostXrefGraph.GetXrefNode(numIndex)
                    ' Only xrefs attached directly to the host are handled; nested nodes are
                    ' skipped.
                    If xrefNode.IsNested = False Then
                        Dim btr As BlockTableRecord = tr.GetObject(xrefNode.BlockTableRecordId, OpenMode.ForRead)
                        'Detach only xrefs in the option set sub-folder
                        If btr.PathName.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\") >= 0 Then
                            ' Xrefs whose path contains the OptionSetsCategory folder followed by
                            ' a backslash are collected here and detached only after the loop, so
                            ' the graph is not changed while it is being walked.
                            lstRemoveBlkIds.Add(btr.ObjectId)
                        End If
                    End If
                Next
                ' Detaching is itself a change that needs saving, even if the second pass finds
                ' nothing else to repath.
                If lstRemoveBlkIds.Count > 0 Then
                    bNeedSave = True
                    For Each oId As ObjectId In lstRemoveBlkIds
                        db.DetachXref(oId)
                    Next
                End If
                tr.Commit()
            End Using


            ' The second pass starts by recording the layer states into ldt, after the option-set
            ' xrefs have been detached. Solve applies that snapshot to the opened copy through
            ' RestoreLayerData.
            Using tr As Transaction = db.TransactionManager.StartTransaction
                'Save layer default settings
                SaveLayerData(tr, db, ldt)

                ' The graph is read again because the detaches above removed nodes, and the
                ' earlier graph's indexes no longer describe this database.
                Dim hostXrefGraph As XrefGraph = db.GetHostDwgXrefGraph(True)
                Dim blkTbl As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForWrite)
                'Reattach Solved drawings
                For numIndex As Integer = 1 To hostXrefGraph.NumNodes - 1
                    Dim xrefNode As XrefGraphNode = hostXrefGraph.GetXrefNode(numIndex)
                    If xrefNode.IsNested = False Then
                        Dim btr As BlockTableRecord = tr.GetObject(xrefNode.BlockTableRecordId, OpenMode.ForRead)
                        ' The stored xref path is resolved against the source's category folder. A
                        ' rooted PathName makes Combine return it unchanged, so absolute xrefs
                        ' resolve to themselves.
                        Dim fullPath As String = IO.Path.GetFullPath(IO.Path.Combine(pf.CategoryFullPath, btr.PathName))
                        'Ensure Original Category
                        Dim fcat As FileCategory = prj.GetCategory(fullPath)
                        ' Only xrefs that resolve into the Layouts, Views or Data categories are
                        ' pointed at solved copies; every other xref is treated as external and
                        ' handled in the Else branch.
                        If fcat = FileCategory.Layouts Or fcat = FileCategory.Views Or fcat = FileCategory.Data Then
                            Dim rename As Boolean = False
                            ' The first segment of the category-relative path has the file name
                            ' stripped from it. An xref at 'SolvedCategory\Floor\X.dwg' yields
                            ' SolvedCategory, while one at 'X.dwg' directly in the category root
                            ' yields an empty string.
                            Dim reldir As String = prj.GetCategoryRelativePath(fullPath).Split("\")(0)
                            reldir = reldir.Replace(Path.GetFileName(fullPath), "")
                            ' rename is True when the xref already lives in the solved or
                            ' option-set sub-folder. Such an xref keeps its block name and file
                            ' name and only gets a path relative to the copy, so it still points
                            ' at the same file.
                            If reldir.ToLower = GarbeRen.Common.GarbeRenDefaults.SolvedCategory.ToLower Or reldir.ToLower = GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory.ToLower Then rename = True

                            ' rpath is the folder part of the category-relative path. Example:
                            ' 'Floor\X.dwg' becomes 'Floor', and a file in the category root gives
                            ' an empty string.
                            Dim rpath As String = prj.GetCategoryRelativePath(fullPath)
                            rpath = rpath.Replace(Path.GetFileName(fullPath), "")
                            rpath = rpath.TrimEnd("\")
                            Dim newcat As String = prj.GetCategoryString(fcat)
                            ' For an ordinary xref the target becomes category, SolvedCategory,
                            ' rpath and the name plus SolvedExtension. This is the layout
                            ' SolveDrawing itself writes when no file option condition renames the
                            ' output, so the reference lands on that xref's own solved copy.
                            If Not rename Then newcat += "\" & GarbeRen.Common.GarbeRenDefaults.SolvedCategory

                            If Not String.IsNullOrEmpty(rPath) Then newcat += "\" & rpath
                            Dim newname As String = Path.GetFileNameWithoutExtension(fullPath)

                            If Not rename Then newname += GarbeRen.Common.GarbeRenDefaults.SolvedExtension


                            ' This ProjectFile only describes the target's category and name so
                            ' that GetRelativePath can produce the path from the copy's folder.
                            Dim projFile As New Autodesk.Aec.Project.ProjectFile(prj)
                            projFile.Category = newcat
                            projFile.FileName = newname
                            tr.GetObject(btr.ObjectId, OpenMode.ForWrite)
                            If Not rename Then
                                ' Block names must be unique in the block table, so when the
                                ' solved name is already taken the code tries ' (2)', ' (3)' and
                                ' so on until the set succeeds. Example: if 'Plan'+SolvedExtension
                                ' exists, the block becomes 'Plan'+SolvedExtension+' (2)'.
                                Try
                                    btr.Name = newname
                                Catch ex As Runtime.Exception
                                    Dim i As Integer = 2
                                    Do
                                        Try
                                            btr.Name = newname & " (" & CStr(i) & ")"
                                            Exit Do
                                        Catch ex2 As Runtime.Exception
                                            i += 1
                                            Continue Do
                                        End Try
                                    Loop
                                End Try

                            End If

                            ' The path is made relative to the copy's folder (pf2), not the
                            ' source's, because the reference will be resolved from where the copy
                            ' sits.
                            btr.PathName = projFile.GetRelativePath(pf2.CategoryFullPath, False)
                            bNeedSave = True
                        Else
                            'Move External Xrefs down 1 more directory
                            If btr.PathName.StartsWith("..\") Then
                                ' The copy sits one folder deeper than the source, inside
                                ' SolvedCategory, so a path that already climbs out with '..\'
                                ' needs one more level to reach the same external file. Example:
                                ' '..\Site\Base.dwg' becomes '..\..\Site\Base.dwg'. Paths that do
                                ' not begin with '..\' are left as they are.
                                tr.GetObject(btr.ObjectId, OpenMode.ForWrite)
                                btr.PathName = "..\" & btr.PathName
                                bNeedSave = True
                            End If
                        End If
                    End If
                Next

                'Check Excel Links
                For Each dLId As Object In db.DataLinkManager.GetDataLink
                    ' GetDataLink returns the link IDs as untyped items, so each is cast back to
                    ' an ObjectId before it is opened.
                    Dim dLinkID As ObjectId = CType(dLId, ObjectId)
                    Dim dLink As DataLink = tr.GetObject(dLinkID, OpenMode.ForRead)
                    ' Only links using the 'AcExcel' adapter are repathed. Their connection string
                    ' holds a workbook path and, after the first '!', the sheet or range part.
                    If dLink.DataAdapterId = "AcExcel" Then
                        Dim connStr As String = dLink.ConnectionString
                        Try
                            ' Example: '..\Data\Rooms.xlsx!Sheet1' splits into the path
                            ' '..\Data\Rooms.xlsx' and the sheet 'Sheet1'; the sheet part is
                            ' written back unchanged.
                            Dim rpath As String = connStr.Substring(0, connStr.IndexOf("!"))
                            Dim sheetname As String = connStr.Substring(connStr.IndexOf("!") + 1)
                            Dim fullPath As String = IO.Path.GetFullPath(IO.Path.Combine(pf.CategoryFullPath, rpath))
                            ' A relative path resolves to a different string and is rewritten. An
                            ' absolute path resolves to itself (ignoring case) and is left as it
                            ' is.
                            If fullPath.ToLower <> rpath.ToLower Then
                                ' The new path part comes from GetRelativePath, given the resolved
                                ' workbook path and the copy's full drawing path, and is joined
                                ' back to the sheet part with '!'.
                                Dim newpath As String = GetRelativePath(fullPath, newFileFullPath)
                                'Make sure this file is open for write'
                                tr.GetObject(dlinkid, OpenMode.ForWrite)
                                dLink.ConnectionString = newpath & "!" & sheetname
                                bNeedSave = True

                            End If
                        Catch ex As Runtime.Exception
                        End Try
                    End If
                Next
                'Check PDF Underlays
                Dim nod As DBDictionary = TryCast(tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary)
                ' PDF underlay definitions live in the ACAD_PDFDEFINITIONS dictionary of the named
                ' objects dictionary. A drawing without underlays has no such entry and skips this
                ' block.
                If nod.Contains("ACAD_PDFDEFINITIONS") Then
                    Dim pdfId As ObjectId = nod.GetAt("ACAD_PDFDEFINITIONS")
                    Dim pdfDict As DBDictionary = tr.GetObject(pdfId, OpenMode.ForRead)
                    For Each de As DBDictionaryEntry In pdfDict
                        Dim pdfDef As PdfDefinition = tr.GetObject(de.Value, OpenMode.ForRead)
                        ' Only source paths starting with '.' are treated as relative and
                        ' repathed; absolute underlay paths are left untouched.
                        If pdfDef.SourceFileName.Substring(0, 1) = "." Then
                            Dim fullPath As String = IO.Path.GetFullPath(IO.Path.Combine(pf.CategoryFullPath, pdfDef.SourceFileName))
                            ' The underlay is given a path that GetRelativePath builds from the
                            ' resolved source and the copy's full path, so it still finds the same
                            ' PDF from the copy's deeper folder.
                            If fullPath.ToLower <> pdfDef.SourceFileName.ToLower Then
                                Dim newPath As String = GetRelativePath(fullPath, newFileFullPath)
                                'Make sure this file is open for write'
                                tr.GetObject(de.Value, OpenMode.ForWrite)
                                pdfDef.SourceFileName = newPath
                                bNeedSave = True
                            End If

                        End If
                    Next
                End If
                tr.Commit()

            End Using

            ' Saving as the copy's drawing path replaces the plain copy with the repathed
            ' database. A failed save is caught, and the plain copy is then what Solve opens.
            If bNeedSave = True Then
                Try
                    db.SaveAs(pf2.DrawingFullPath, True, DwgVersion.Current, db.SecurityParameters)
                Catch ex As Runtime.Exception
                End Try
            End If

        End Using

        ' Solve is given no option set, so RestoreLayerData matches layers on the SolvedExtension
        ' marker. The ldt snapshot taken from the source is applied to the copy right after it
        ' opens.
        Solve(OptSels, pf2.DrawingFullPath, Mirror, CloseDrawing, ldt)

    End Sub

    ''' <summary>
    ''' Makes the copy of one source drawing for one option set. The copy goes to category,
    ''' OptionSetsCategory, the set code and the relative sub-folder, and its name is the source
    ''' name, '-' and the code. The method repaths the copy's xrefs and Excel links to the matching
    ''' option-set copies and solves it with the project's default options plus the set's own.
    ''' Example: source 'Plan' in Views with code A1 becomes 'Plan-A1' under
    ''' Views\OptionSetsCategory\A1.
    ''' </summary>
    Public Sub SolveOptionSet(ByVal lspecfile As String, ByVal si As SolveItem, ByVal prj As Autodesk.Aec.Project.Project, Optional ByVal mirror As Boolean = False)
        Dim ldt As DataTable = GetEmptyLayerDataTable()

        Dim f1 As ProjectFile = prj.GetFile(si.SourceFile.FilePath)

        Dim trgCatStr As String = prj.GetCategoryString(f1.FileCategory) & "\" & GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\" & si.OptSet.Code
        Dim newFileName As String = f1.FileName & "-" & si.OptSet.Code
        Dim trgFilePath As String = trgCatStr & "\" & newFileName


        ' As in SolveDrawing, the length limit is checked before the relative sub-category and the
        ' project root are added.
        If trgFilePath.Length > 259 Then
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "File name '" & trgFilePath & "' is to long, must be less than 260 charecters." & vbCrLf)
            Return
        End If


        ' The source's sub-folder is kept, so the copy ends up two folders deeper than the source:
        ' the OptionSetsCategory folder and the code folder.
        If Not String.IsNullOrEmpty(f1.RelativeCategory) Then trgCatStr += "\" & f1.RelativeCategory

        If Not prj.CategoryExists(trgCatStr) Then
            prj.AddCategory(trgCatStr)
        End If

        ' pf2 is the project's record of the copy. Its folder is the base for all relative paths
        ' below, and its drawing path is where the repathed database is saved.
        prj.CopyFile((f1.Category & "\" & f1.FileName), (trgCatStr & "\" & newFileName), newFileName, True)
        Dim pf2 As Autodesk.Aec.Project.ProjectFile = prj.GetFile(trgCatStr & "\" & newFileName)


        ' For Views and Layouts the copy's project-side file at FileFullPath is loaded as XML and
        ' rewritten without its Region elements. Other categories skip this step.
        If pf2.FileCategory = Autodesk.Aec.Project.FileCategory.Views Or pf2.FileCategory = Autodesk.Aec.Project.FileCategory.Layouts Then
            Try
                Dim shxDoc As XDocument = XDocument.Load(pf2.FileFullPath)
                ' Only direct children of the root named Region are selected; Region elements
                ' nested deeper are kept.
                Dim regions = From xElem In shxDoc.Root.Elements Where xElem.Name = "Region" Select xElem
                ' The query is turned into a list first, so removing elements does not disturb the
                ' sequence being enumerated.
                For Each rgn In regions.ToList
                    rgn.Remove()
                Next

                shxDoc.Save(pf2.FileFullPath)
            Catch ex As Runtime.Exception
            End Try

        End If


        Using db As New Database(False, True)

            Dim bNeedSave As Boolean = False
            ' As in SolveDrawing, the source is read into a side database, and only the copy's
            ' path is written on save.
            db.ReadDwgFile(f1.DrawingFullPath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            Using tr As Transaction = db.TransactionManager.StartTransaction
                Dim hostXrefGraph As XrefGraph = db.GetHostDwgXrefGraph(True)
                Dim blkTbl As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForWrite)
                Dim lstRemoveBlkIds As New List(Of ObjectId)
                For numIndex As Integer = 1 To hostXrefGraph.NumNodes - 1
                    Dim xrefNode As XrefGraphNode = hostXrefGraph.GetXrefNode(numIndex)
                    If xrefNode.IsNested = False Then
                        Dim btr As BlockTableRecord = tr.GetObject(xrefNode.BlockTableRecordId, OpenMode.ForRead)
                        'Detach only xrefs in the option set sub-folder
                        If btr.PathName.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\") >= 0 Then
                            lstRemoveBlkIds.Add(btr.ObjectId)
                        End If
                    End If
                Next
                If lstRemoveBlkIds.Count > 0 Then
                    bNeedSave = True
                    For Each oId As ObjectId In lstRemoveBlkIds
                        db.DetachXref(oId)
                    Next
                End If
                tr.Commit()
            End Using

            Using tr As Transaction = db.TransactionManager.StartTransaction
                'Save layer default settings
                SaveLayerData(tr, db, ldt)

                Dim hostXrefGraph As XrefGraph = db.GetHostDwgXrefGraph(True)
                Dim blkTbl As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForWrite)
                'Reattach Solved drawings
                For numIndex As Integer = 1 To hostXrefGraph.NumNodes - 1
                    Dim xrefNode As XrefGraphNode = hostXrefGraph.GetXrefNode(numIndex)
                    If xrefNode.IsNested = False Then
                        Dim btr As BlockTableRecord = tr.GetObject(xrefNode.BlockTableRecordId, OpenMode.ForRead)
                        ' The resolved path is lower-cased so the following Replace calls, which
                        ' compare in binary, match no matter how the stored path was cased.
                        Dim fullPath As String = IO.Path.GetFullPath(IO.Path.Combine(f1.CategoryFullPath, btr.PathName)).ToLower
                        'Solve File path could contian .garberen to make sure it points to the original file
                        If fullPath.IndexOf(GarbeRen.Common.GarbeRenDefaults.SolvedCategory.ToLower & "\") >= 0 Then
                            ' A source that references a solved copy is pointed back at the
                            ' original file. The SolvedCategory folder segment is removed, and
                            ' SolvedExtension plus '.dwg' becomes '.dwg'. Example:
                            ' 'views\'+solvedcategory+'\plan'+solvedextension+'.dwg' becomes
                            ' 'views\plan.dwg'.
                            fullPath = Replace(fullPath, GarbeRen.Common.GarbeRenDefaults.SolvedCategory.ToLower & "\", "", , , CompareMethod.Binary)
                            fullPath = Replace(fullPath, GarbeRen.Common.GarbeRenDefaults.SolvedExtension.ToLower & ".dwg", ".dwg", , , CompareMethod.Binary)
                        End If

                        'Ensure Original Category
                        Dim fcat As FileCategory = prj.GetCategory(fullPath)
                        ' As in SolveDrawing, only xrefs in the Layouts, Views or Data categories
                        ' are retargeted; others count as external.
                        If fcat = FileCategory.Layouts Or fcat = FileCategory.Views Or fcat = FileCategory.Data Then
                            Dim rpath As String = prj.GetCategoryRelativePath(fullPath)
                            rpath = rpath.Replace(Path.GetFileName(fullPath), "")
                            rpath = rpath.TrimEnd("\")
                            Dim newcat As String = prj.GetCategoryString(fcat)
                            ' The target follows the same layout this method uses for its own
                            ' output: category, OptionSetsCategory, set code and relative
                            ' sub-folder.
                            newcat += "\" & GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\" & si.OptSet.Code

                            If Not String.IsNullOrEmpty(rPath) Then newcat += "\" & rpath
                            ' The name is taken from the lower-cased path, so the block name is
                            ' lower-case except for the code appended next. Example: xref 'Plan'
                            ' with code A1 gives 'plan-A1'.
                            Dim newname As String = Path.GetFileNameWithoutExtension(fullPath)

                            newname += "-" & si.Optset.Code
                            Dim projFile As New Autodesk.Aec.Project.ProjectFile(prj)
                            projFile.Category = newcat
                            projFile.FileName = newname
                            tr.GetObject(btr.ObjectId, OpenMode.ForWrite)
                            ' Name clashes are resolved with ' (2)', ' (3)' and so on, as in
                            ' SolveDrawing. Here every retargeted xref is renamed, since no rename
                            ' flag is kept.
                            Try
                                btr.Name = newname
                            Catch ex As Runtime.Exception
                                Dim i As Integer = 2
                                Do
                                    Try
                                        btr.Name = newname & " (" & CStr(i) & ")"
                                        Exit Do
                                    Catch ex2 As Runtime.Exception
                                        i += 1
                                        Continue Do
                                    End Try
                                Loop
                            End Try
                            ' The new path is relative to the copy's folder, so the reference
                            ' resolves to the option-set copy of the xref from where this copy
                            ' sits.
                            btr.PathName = projFile.GetRelativePath(pf2.CategoryFullPath, False)
                            bNeedSave = True
                        Else
                            'Move External Xrefs down 2 more directory
                            If btr.PathName.StartsWith("..\") Then
                                tr.GetObject(btr.ObjectId, OpenMode.ForWrite)
                                ' External relative xrefs gain two more '..\' levels because the
                                ' copy is two folders deeper than the source. Example:
                                ' '..\Site\Base.dwg' becomes '..\..\..\Site\Base.dwg'.
                                btr.PathName = "..\..\" & btr.PathName
                                bNeedSave = True
                            End If
                        End If
                    End If
                Next
                'CheckExcel Links
                For Each dLId As Object In db.DataLinkManager.GetDataLink
                    Dim dLinkID As ObjectId = CType(dLId, ObjectId)
                    Dim dLink As DataLink = tr.GetObject(dLinkID, OpenMode.ForRead)
                    If dLink.DataAdapterId = "AcExcel" Then
                        Dim connStr As String = dLink.ConnectionString
                        Try
                            Dim rpath As String = connStr.Substring(0, connStr.IndexOf("!"))
                            ' The workbook's own extension is kept, because the un-solving and the
                            ' final path both need it in place of the drawing extension.
                            Dim ext As String = IO.Path.GetExtension(rpath)
                            Dim sheetname As String = connStr.Substring(connStr.IndexOf("!") + 1)
                            Dim fullPath As String = IO.Path.GetFullPath(IO.Path.Combine(f1.CategoryFullPath, rpath)).ToLower
                            ' A workbook path into the solved folder is turned back to the
                            ' original, as for xrefs. The SolvedCategory segment is dropped, and
                            ' SolvedExtension plus the workbook extension becomes just the
                            ' extension.
                            If fullPath.IndexOf(GarbeRen.Common.GarbeRenDefaults.SolvedCategory.ToLower & "\") >= 0 Then
                                fullPath = Replace(fullPath, GarbeRen.Common.GarbeRenDefaults.SolvedCategory.ToLower & "\", "", , , CompareMethod.Binary)
                                fullPath = Replace(fullPath, GarbeRen.Common.GarbeRenDefaults.SolvedExtension.ToLower & ext, ext, , , CompareMethod.Binary)
                            End If
                            Dim fcat As FileCategory = prj.GetCategory(fullPath)
                            ' Only workbooks in the Layouts, Views or Data categories are
                            ' retargeted. Links to any other workbook keep their stored path.
                            If fcat = FileCategory.Layouts Or fcat = FileCategory.Views Or fcat = FileCategory.Data Then

                                Dim rpath2 As String = prj.GetCategoryRelativePath(fullPath)
                                rpath2 = rpath2.Replace(Path.GetFileName(fullPath), "")
                                rpath2 = rpath2.TrimEnd("\")
                                Dim newcat As String = prj.GetCategoryString(fcat)
                                ' The workbook's target uses the option-set layout: category,
                                ' OptionSetsCategory, code, sub-folder, and its name plus '-' and
                                ' the code.
                                newcat += "\" & GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\" & si.OptSet.Code

                                If Not String.IsNullOrEmpty(rPath2) Then newcat += "\" & rpath2
                                Dim newname As String = Path.GetFileNameWithoutExtension(fullPath)

                                newname += "-" & si.Optset.Code

                                Dim projFile As New Autodesk.Aec.Project.ProjectFile(prj)
                                projFile.Category = newcat
                                projFile.FileName = newname
                                tr.GetObject(dLink.ObjectId, OpenMode.ForWrite)
                                Dim newPath As String = projFile.GetRelativePath(pf2.CategoryFullPath, False)
                                ' Whatever extension the relative path comes back with is swapped
                                ' for the workbook's own. Example: if it ends in '.dwg' and the
                                ' link was '.xlsx', the result ends in '.xlsx'.
                                newPath = newPath.Replace(IO.Path.GetExtension(newPath), ext)
                                dLink.ConnectionString = newpath & "!" & sheetname
                                bNeedSave = True
                            End If
                        Catch ex As Runtime.Exception
                        End Try
                    End If
                Next

                tr.Commit()
            End Using
            ' The repathed database replaces the plain copy only when something changed; save
            ' errors are caught and leave the plain copy in place.
            If bNeedSave = True Then
                Try
                    db.SaveAs(pf2.DrawingFullPath, True, DwgVersion.Current, db.SecurityParameters)
                Catch ex As Runtime.Exception
                End Try
            End If

        End Using

        'Solve the drawing
        Dim OptSels As List(Of OptSel) = GarbeRenXml.GetDefaultOptSetOptSels(lspecfile, True)

        ' The set's own selections are appended after the project defaults read from the spec
        ' file, so both are in force when the copy is solved.
        For Each ssel As OptSel In si.OptSet.OptSels.ToList
            OptSels.Add(ssel)
        Next
        'Make sure the optset doesn't contains options in the same group as a default option
        Dim ProjectDefaultGroupOpts As New List(Of OptSel)
        ' One extra selection whose code is the group code is added for each distinct group among
        ' the selections, and only once per group. Example: selections in groups G1, G1 and G2 add
        ' entries 'G1' and 'G2'. Selections with an empty group code add nothing.
        For Each osel As OptSel In OptSels
            If Not String.IsNullOrEmpty(osel.OptGroup.Code) Then
                Dim grpsel = From gsel As OptSel In ProjectDefaultGroupOpts Where gsel.Code = osel.OptGroup.Code
                If grpsel.Count < 1 Then ProjectDefaultGroupOpts.Add((New OptSel(osel.OptGroup.Code, "")))
            End If
        Next
        For Each dsel As OptSel In ProjectDefaultGroupOpts
            OptSels.Add(dsel)
        Next
        ' An ALWAYS selection is always appended last, after the group entries.
        OptSels.Add(New OptSel("ALWAYS", ""))

        ' The copy is closed after solving. The option set is passed on, so RestoreLayerData
        ' matches layers on the '-' plus code plus '|' marker.
        Solve(OptSels, pf2.DrawingFullPath, mirror, True, ldt, si.OptSet)

    End Sub

    ''' <summary>
    ''' Opens the drawing at FilePath and applies the selections to it. It restores layer states
    ''' from ldt if one is given, clears views and labels, and runs the pre-drawing routines. It
    ''' then runs the solvers, auto dimensions and post-drawing routines, mirrors if asked, and runs
    ''' post-mirror routines and schedule updates. Finally it saves the drawing over itself and
    ''' closes it when CloseDrawing is True. Many later steps act on what earlier ones erased or
    ''' moved, so the order below is part of the behaviour.
    ''' </summary>
    Public Sub Solve(ByVal OptSels As List(Of OptSel), ByVal FilePath As String, ByVal Mirror As Boolean, Optional ByVal CloseDrawing As Boolean = True, Optional ByVal ldt As DataTable = Nothing, Optional ByVal ost As OptSet = Nothing)

        Dim pbm As Autodesk.Aec.Project.ProjectBaseManager = Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager

        ' The project is opened only to look up the file's category. The spec file is always
        ' garberen.xml beside the current project file, not a value passed in.
        Dim accadproj = pbm.OpenProject(OpenMode.ForRead, pbm.CurrentProjectFileName.Path)
        ' f1 is used only for category and view-type checks: whether xrefs are loaded, and which
        ' mirror direction applies.
        Dim f1 As ProjectFile = accadproj.GetFile(FilePath)

        Dim dinfo As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
        Dim lspecFile As String = dinfo.DirectoryName + "\garberen.xml"

        Dim lsrts As New List(Of AcadSolveRoutine)
        ' The solve routines are read once and then filtered three times: pre-drawing,
        ' post-drawing before the mirror, and post-drawing after it.
        lsrts = GarbeRenXml.GetSolveRoutines(lsPecFile)

        ' Every later step uses MdiActiveDocument or WorkingDatabase, so the opened drawing is
        ' made active before anything else runs.
        Dim doc As Document = Application.DocumentManager.Open(FilePath, False)
        Application.DocumentManager.MdiActiveDocument = doc

        ' All edits run under this one document lock, including the save; the close happens after
        ' the lock is released.
        Using Application.DocumentManager.MdiActiveDocument.LockDocument
            '
            'Make sure Datalink is Up=to-date
            HostApplicationServices.WorkingDatabase.DataLinkManager.Update(UpdateDirection.SourceToData, UpdateOption.None)

            'Create a layer to put all of the frozen layers
            Dim lId As ObjectId = CreateLayer(Guid.NewGuid.ToString, 0, "", False)
            ' Turn Off The TurnOff Holding Layer
            TurnLayerOff(lId, True)
            'Restore Layer Data
            If Not ldt Is Nothing Then
                ' Saved layer states are applied straight after opening. This comes before the
                ' unlock, the un-isolate and show-all steps, and before any solver erases or moves
                ' content.
                RestoreLayerData(lspecfile, ldt, ost)
            End If


            ' Unlock all layers
            DwgTools.LockLayers(Nothing, False)
            ' Un Isolate
            DwgTools.UnIsolateObjects()
            ' Delete All Option Labels
            DwgTools.DeleteAllOptionLabels(Nothing, True)

            'Delete Roof Lines
            Dim rls As List(Of Autodesk.AutoCAD.DatabaseServices.Entity) = DwgTools.GetRoofLines()
            ' Roof lines are looked up first and deleted only when there are any.
            If rls.Count > 0 Then DwgTools.DeleteRoofLines(rls)

            'ensure Model View
            LayoutManager.Current.CurrentLayout = "Model"
            ' The model layout is made current with a top view and 2D wireframe, so extents and
            ' the coordinates used by the stretch commands refer to the plan.
            DwgTools.SetView(DwgTools.ViewDirection.Top)
            DwgTools.SetVisualStyle("2dWireframe")

            'Make sure all xrefs are loaded for save layer data
            If f1.FileCategory = FileCategory.Data Then
                ' Data-category drawings load their xrefs and freeze them using the holding layer
                ' created above. Every other category only has all of its layers shown.
                LoadXrefs()
                FreezeXrefs(lId)
            Else
                ShowAllLayers()
            End If
            Application.AcadApplication.ZoomExtents()
            If lsrts.Count > 0 Then
                ' Pre-drawing routines run in list order. A routine runs when it is enabled and
                ' its rule is empty or passes against these selections. Only the ExecuteCommand
                ' action sends anything.
                Dim sList As List(Of AcadSolveRoutine) = lsrts.Where(Function(sr As AcadSolveRoutine) sr.Trigger = AcadSolveRoutine.SolveRoutineTrigger.PreDrawing And sr.IsEnabled = True).ToList
                For Each sr As AcadSolveRoutine In sList
                    If String.IsNullOrEmpty(sr.Rule) Or OptionRule.SolveRule(optsels, sr.Rule) Then
                        ' Only the ExecuteCommand action is acted on; any other action value is
                        ' skipped.
                        Select Case sr.Action
                            Case AcadSolveRoutine.SolveRoutineAction.ExecuteCommand
                                ' SendCommand is asynchronous so we must use activedocument and sendstringtoexecute so
                                ' the commands are executed in the right order.
                                Application.AcadApplication.ActiveDocument.SendCommand(sr.ActionString)
                        End Select
                    End If
                Next
            End If

            ' The solvers run in a fixed order: layers, objects, open (false) polylines, stretch
            ' polylines, closed (true) polylines, locations, text, properties, then block
            ' definitions. Each later step skips entities an earlier one erased, and the
            ' true-polyline pass only finds polylines the false-polyline pass left.
            SolveLayerOpts(OptSels)

            'Solve Objects
            SolveObjectOpts(OptSels)

            'Solve Polylines   (OpenPolylines)
            SolveFalsePolyOpts(OptSels)

            'Solve Stretch Polylines
            SolveStretchOpts(OptSels)

            'Solve Polylines   (Closed)
            SolveTruePolyOpts(OptSels)

            'Solve Locations
            SolveLocationOpts(OptSels)

            'Solve Text
            SolveTextOpts(OptSels)

            'Solve Properties
            SolvePropertyOpts(OptSels)

            'Block Table Records
            SolveBlockTableRecords(OptSels)

            'Delete Option Datums
            DwgTools.DeleteOptionDatums()

            'Solve AutoDimensions
            Dim opts As Acad.Common.Models.AutoDimSettings = DwgTools.GetAutoDimSettings(Application.DocumentManager.MdiActiveDocument, False)
            ' Auto dimensions are regenerated only when the drawing's own settings turn them on,
            ' after all geometry has been solved.
            If opts.UseAutoDims Then
                Dim dc As New AutoDim(opts)
                dc.GenerateAutoDims(True)
            End If

            'Solve Post Solve Routines
            If lsrts.Count > 0 Then
                ' This first batch of post-drawing routines runs before any mirroring; routines
                ' marked ExecutePostMirror wait for the later batch.
                Dim PSList = lsrts.Where(Function(sr As AcadSolveRoutine) sr.Trigger = AcadSolveRoutine.SolveRoutineTrigger.PostDrawing And sr.ExecutePostMirror = False And sr.IsEnabled = True).ToList
                For Each sr As AcadSolveRoutine In PSList
                    If String.IsNullOrEmpty(sr.Rule) Or OptionRule.SolveRule(optsels, sr.Rule) Then
                        Select Case sr.Action
                            Case AcadSolveRoutine.SolveRoutineAction.ExecuteCommand
                                ' SendCommand is asynchronous so we must use activedocument and sendstringtoexecute so
                                ' the commands are executed in the right order.
                                Application.AcadApplication.ActiveDocument.SendCommand(sr.ActionString)
                        End Select
                    End If
                Next
            End If

            ' Only Data-category drawings get a direction. A section view sets vMirror, and an
            ' elevation sets hMirror.
            Dim vMirror As Boolean = False
            Dim hMirror As Boolean = False
            If Mirror Then
                If f1.FileCategory = FileCategory.Data Then
                    ' The project file is treated as a ProjectView to read its view type; this
                    ' applies only inside the Data-category branch.
                    Dim vf As ProjectView = f1
                    If vf.ViewType = ViewType.Section Then
                        vMirror = True
                    ElseIf vf.ViewType = ViewType.Elevation Then
                        hMirror = True
                    End If
                End If
            End If

            ' Example: Mirror on an elevation sets hMirror, which skips MirrorAll and goes to the
            ' Else branch. A section calls MirrorAll with True, and any other mirrored drawing
            ' calls it with False.
            If Mirror AndAlso Not hMirror Then
                MirrorAll(lspecFile, vMirror)

            Else
                'Deleted DontMirror polylines from a horizontal mirror
                Dim dMpLines As List(Of Polyline) = DwgTools.GetDontMirrorPolylines
                ' This branch also runs when no mirror was requested, so the DontMirror polylines
                ' are erased from every drawing that MirrorAll does not process.
                If dMpLines.Count > 0 Then
                    Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                        For Each dmpl In dMpLines
                            tr.GetObject(dmpl.ObjectId, OpenMode.ForWrite)
                            dmpl.Erase()
                        Next
                        tr.Commit()
                    End Using
                End If

            End If

            'solve post mirror Solve Routines
            If lsrts.Count > 0 Then
                ' Post-drawing routines marked ExecutePostMirror run here, after mirroring, with
                ' the same enabled and rule checks as the earlier batches.
                Dim PSList = lsrts.Where(Function(sr As AcadSolveRoutine) sr.Trigger = AcadSolveRoutine.SolveRoutineTrigger.PostDrawing And sr.ExecutePostMirror = True And sr.IsEnabled = True).ToList
                For Each sr As AcadSolveRoutine In PSList
                    If String.IsNullOrEmpty(sr.Rule) Or OptionRule.SolveRule(optsels, sr.Rule) Then
                        Select Case sr.Action
                            Case AcadSolveRoutine.SolveRoutineAction.ExecuteCommand
                                ' SendCommand is asynchronous so we must use activedocument and sendstringtoexecute so
                                ' the commands are executed in the right order.
                                Application.AcadApplication.ActiveDocument.SendCommand(sr.ActionString)
                        End Select
                    End If
                Next
            End If

            'Unload xrefs
            If f1.FileCategory = FileCategory.Data Then
                ' For Data drawings, DwgTools.LoadXrefs is called with True and the old layers are
                ' restored. This pairs with the xref load and freeze done before solving.
                Dim vf As ProjectView = f1
                DwgTools.LoadXrefs(True)
                DwgTools.RestoreOldLayers()
            End If
            'Update Section Results
            Application.AcadApplication.ActiveDocument.SendCommand("_Aec2dSectionResultRefresh all  ")

            'Restore Grips Last Thing after mirror
            If Mirror And Not hMirror Then ResetSectionVectors()


            'Update Schedules 
            Application.AcadApplication.ActiveDocument.SendCommand("scheduleupdatenow all  ")

            ' The view is zoomed and regenerated after the refresh and schedule commands, so the
            ' saved drawing opens on its full extents.
            Application.AcadApplication.ZoomExtents()

            Application.DocumentManager.MdiActiveDocument.Editor.Regen()
            'Save and Close the drawing
            Try
                ' The drawing is saved over its own file. Save errors are caught, so the close
                ' that follows may discard edits that never reached disk.
                Application.DocumentManager.MdiActiveDocument.Database.SaveAs(Application.DocumentManager.MdiActiveDocument.Name, True, Autodesk.AutoCad.DatabaseServices.DwgVersion.Current, Application.DocumentManager.MdiActiveDocument.Database.SecurityParameters)
            Catch ex As Autodesk.AutoCad.Runtime.Exception
            End Try

        End Using
        ' When CloseDrawing is False the solved drawing stays open and active for the caller.
        If CloseDrawing Then Application.DocumentManager.MdiActiveDocument.CloseAndDiscard()

    End Sub

#End Region

#Region "Supporting Routines"

    ''' <summary>
    ''' Erases one entity in a short transaction of its own. An entity that is already erased is
    ''' left alone. The transaction is started from the working database's manager, so it nests
    ''' inside any transaction the caller already has open.
    ''' </summary>
    Public Sub EraseEntity(ByVal ent As Entity)
        If ent.IsErased Then Exit Sub
        'Erase the original polyline
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            tr.GetObject(ent.ObjectId, OpenMode.ForWrite)
            ent.Erase()
            tr.Commit()
        End Using
    End Sub

#End Region

#Region "Layer Opts"

    ''' <summary>
    ''' Handles each layer option whose rule fails. With no else rule, or when it also fails, every
    ''' model-space entity on that layer is erased. Otherwise those entities are moved to the else
    ''' layer. Layer options whose rule passes are left alone. The layer record stays in the layer
    ''' table, and only model-space entities are affected.
    ''' </summary>
    Private Sub SolveLayerOpts(ByVal OptSels As List(Of OptSel))
        Dim LayerOpts As List(Of Acad.Common.Models.LayerOpt) = DwgTools.GetAllLayerOpts

        For Each lo In LayerOpts
            '
            'Check to see if this layeropt rule is met and if not erase the layer
            'This will also a remove the polyline used to ID the layer
            '
            If SolveRule(OptSels, lo.Rule) = False Then
                Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                    Dim ltr As LayerTableRecord = tr.GetObject(lo.LayerTableRecord.ObjectId, OpenMode.ForWrite)
                    '
                    'Repeat Test for Else Routine
                    '
                    If SolveRule(OptSels, lo.ElseIfRule) = False OrElse String.IsNullOrEmpty(lo.ElseIfRule) = True Then
                        '
                        'Get an Erase all of the entities on this layer
                        Dim btr As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead)
                        For Each entId As ObjectId In btr
                            Dim ent As Entity = tr.GetObject(entId, OpenMode.ForRead)
                            If ent.IsErased Then Continue For
                            If ent.LayerId = ltr.Id Then
                                ' Each entity is opened for read and upgraded only when it is on
                                ' the layer, so entities that stay put are never opened for write.
                                ent.UpgradeOpen()
                                ent.Erase()
                            End If
                        Next
                    Else
                        ' If the else layer is not in this drawing, the returned id is not valid
                        ' and nothing is moved; the entities keep their failed layer.
                        Dim nlId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, lo.ElseIfLayer.Name)
                        If nlId.IsValid Then
                            Dim btr As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead)
                            For Each entId As ObjectId In btr
                                Dim ent As Entity = tr.GetObject(entId, OpenMode.ForRead)
                                If ent.IsErased Then Continue For
                                If ent.LayerId = ltr.Id Then
                                    ent.UpgradeOpen()
                                    ent.SetLayerId(nlId, True)
                                End If
                            Next
                        End If
                    End If
                    tr.Commit()
                End Using
            End If
        Next
    End Sub

#End Region

#Region "Object Opts"

    ''' <summary>
    ''' When btr is given, DwgTools collects object options from that block definition;
    ''' SolveBlockTableRecords uses this to solve inside block definitions. Each object whose rule
    ''' fails is erased, or, when its else rule passes, moved to the else layer.
    ''' </summary>
    Private Sub SolveObjectOpts(ByVal OptSels As List(Of OptSel), Optional ByVal btr As BlockTableRecord = Nothing)
        '
        'Get a list of Objects to Solve
        '
        Dim ObjectOpts As List(Of Acad.Common.Models.ObjectOpt) = DwgTools.GetAllObjectOpts(btr, False)

        Dim ObjectOpts2 As List(Of Acad.Common.Models.ObjectOpt) = (From oo As Acad.Common.Models.ObjectOpt In ObjectOpts Select oo).ToList

        'Process each OptionLabels
        For Each oo In ObjectOpts2
            ' Entities erased by the layer pass or by an earlier item are skipped, so each object
            ' option acts at most once.
            If oo.Ent.IsErased Then Continue For
            '
            'Check to see if this propties rule is met
            'This will also a remove the polyline used to ID the propreties
            '
            If SolveRule(OptSels, oo.Rule) = False Then
                ' Each failing object gets its own transaction, so an error on one item does not
                ' undo the items already committed.
                Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                    Dim ent As Entity = tr.GetObject(oo.Ent.ObjectId, OpenMode.ForWrite)
                    '
                    'Repeat Test for Else Routine
                    'If Else routine passes then move entoty to this laye
                    '
                    If SolveRule(OptSels, oo.ElseIfRule) = False OrElse String.IsNullOrEmpty(oo.ElseIfRule) = True Then
                        ent.Erase()
                    Else
                        Dim nlId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, oo.ElseIfLayer.Name)
                        If nlId.IsValid Then ent.SetLayerId(nlId, True)
                        ' The anchor is released whenever the else rule passes, even if the else
                        ' layer was not found and the entity kept its layer.
                        If oo.ReleaseAnchor Then DwgTools.ReleaseAnchor(ent)
                    End If
                    tr.Commit()
                End Using
            End If
        Next

    End Sub

#End Region

#Region "Roperty Location Routine"

    ''' <summary>
    ''' Handles location options. The first condition whose rule passes moves the entity by the
    ''' vector from its origin block to its destination block. With no passing condition, an option
    ''' with Delete set erases the entity, and otherwise the entity stays where it is.
    ''' </summary>
    Private Sub SolveLocationOpts(ByVal OptSels As List(Of OptSel), Optional ByVal btr As BlockTableRecord = Nothing)
        '
        'Get a list of GarbeRen_Locate Blocks
        '
        Dim LocationOpts As List(Of Acad.Common.Models.LocationOpt) = DwgTools.GetAllLocationOpt(btr, False)
        '
        For Each lo As Acad.Common.Models.LocationOpt In LocationOpts

            If lo.Ent.IsErased Then Continue For
            '
            Dim LocationOptCondf As Acad.Common.Models.LocationOptCond = Nothing
            '
            For Each loc As Acad.Common.Models.LocationOptCond In lo.Conditions
                ' Conditions are tried in order and only the first passing one is used, so earlier
                ' conditions take priority.
                If SolveRule(OptSels, loc.Rule) Then
                    LocationOptCondf = loc
                    Exit For
                End If
            Next

            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                Dim ent As Entity = tr.GetObject(lo.Ent.ObjectId, OpenMode.ForRead)
                If Not LocationOptCondf Is Nothing Then
                    'Execute Relocate
                    Dim lbId As ObjectId = DwgTools.GetObjectIdByHandle(LocationOptCondf.OriginHandle)
                    ' The origin and destination are looked up from stored handles. If either
                    ' cannot be resolved to a valid id, the entity is neither moved nor erased.
                    Dim rbId As ObjectId = DwgTools.GetObjectIdByHandle(LocationOptCondf.DestinationHandle)
                    If lbId.IsValid And rbId.IsValid Then
                        Dim lb As BlockReference = tr.GetObject(lbId, OpenMode.ForRead)
                        Dim rb As BlockReference = tr.GetObject(rbId, OpenMode.ForRead)
                        ' Only X and Y are used, so the move is flat. Example: origin at (10,5,3)
                        ' and destination at (40,25,0) move the entity by (30,20,0).
                        Dim lpt As New Geometry.Point3d(lb.Position.X, lb.Position.Y, 0)
                        Dim mVec As New Geometry.Vector3d
                        mVec = lpt.GetVectorTo(New Geometry.Point3d(rb.Position.X, rb.Position.Y, 0))

                        If Not ent.IsErased Then
                            ' Proxy entities are never transformed.
                            If Not ent.IsAProxy Then
                                tr.GetObject(ent.ObjectId, OpenMode.ForWrite)
                                ent.TransformBy(Matrix3d.Displacement(mVec))
                            End If
                        End If
                    End If
                ElseIf lo.Delete Then

                    tr.GetObject(ent.ObjectId, OpenMode.ForWrite)
                    ent.Erase()
                End If
                tr.Commit()
            End Using
        Next

    End Sub

#End Region

#Region "Text Routine"

    ''' <summary>
    ''' Handles text options. Unlike the other solvers, every passing condition is applied in turn,
    ''' each building on the text the previous one left. Example: text '101' with a passing prefix
    ''' 'A-' and then a passing suffix '*' ends as 'A-101*'. With ReplaceText the current text is
    ''' swapped for the condition's Text, so the result is the prefix, Text and the suffix.
    ''' </summary>
    Private Sub SolveTextOpts(ByVal OptSels As List(Of OptSel), Optional ByVal btr As BlockTableRecord = Nothing)
        '
        'Get a list of TextOpts to Solve
        '
        For Each to1 In DwgTools.GetAllTextOpts(btr, False)
            If to1.Ent.IsErased Then Continue For
            ' Create modified text that represents how it should be displayed
            For Each toc In to1.Conditions
                If SolveRule(OptSels, toc.Rule) Then
                    Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                        Dim ent As Entity = tr.GetObject(to1.Ent.ObjectId, OpenMode.ForWrite)
                        ' Three entity kinds are handled: single-line text, MText and
                        ' multileaders. Any other type is opened for write but left unchanged.
                        If TypeOf ent Is DBText Then
                            Dim dbTxt As DBText = CType(ent, DBText)
                            Dim newText As String = ""
                            If Not String.IsNullOrEmpty(toc.Prefix) Then newText += toc.Prefix
                            If toc.ReplaceText Then
                                newText += toc.Text
                            Else
                                newText += dbTxt.TextString
                            End If
                            If Not String.IsNullOrEmpty(toc.Suffix) Then newText += toc.Suffix
                            dbTxt.TextString = newText

                        ElseIf TypeOf ent Is MText Then
                            Dim mtxt As MText = CType(ent, MText)
                            Dim newText As String = ""
                            If Not String.IsNullOrEmpty(toc.Prefix) Then newText += toc.Prefix
                            If toc.ReplaceText Then
                                newText += toc.Text
                            Else
                                newText += mtxt.Contents
                            End If
                            If Not String.IsNullOrEmpty(toc.Suffix) Then newText += toc.Suffix
                            mtxt.Contents = newText
                        ElseIf TypeOf ent Is MLeader Then
                            Dim mld As MLeader = CType(ent, MLeader)
                            ' The MText taken from a multileader is a copy, which is why it is
                            ' assigned back to the leader after editing.
                            Dim mTxt As MText = mld.MText
                            Dim newText As String = ""
                            If Not String.IsNullOrEmpty(toc.Prefix) Then newText += toc.Prefix
                            If toc.ReplaceText Then
                                newText += toc.Text
                            Else
                                newText += mTxt.Contents
                            End If
                            If Not String.IsNullOrEmpty(toc.Suffix) Then newText += toc.Suffix
                            mTxt.Contents = newText
                            mld.MText = mTxt
                        End If

                        tr.Commit()
                    End Using
                End If

            Next

        Next

    End Sub

#End Region

#Region "Property Routine"

    ''' <summary>
    ''' Handles property options. For each entity, every condition whose rule passes and whose
    ''' OptValue is not empty is applied, in order, each in its own transaction. A condition sets a
    ''' dynamic block property, an attribute, or a plain AutoCAD property found by reflection.
    ''' </summary>
    Public Sub SolvePropertyOpts(ByVal OptSels As List(Of OptSel), Optional ByVal btr As BlockTableRecord = Nothing)
        '
        'Get a list of GarbeRen_Property Blocks
        '
        Dim PropertyOpts As List(Of Acad.Common.Models.PropertyOpt) = DwgTools.GetAllPropertyOpts(btr, False)
        Dim PropertyOpts2 As List(Of Acad.Common.Models.PropertyOpt) = (From prop As Acad.Common.Models.PropertyOpt In PropertyOpts Select prop).ToList
        ' Process each Property blocks
        For Each pb In PropertyOpts2
            If pb.Ent.IsErased Then Continue For
            '
            'Get a list of Properties to change from Matching Option Rules
            'Reverse the list so the highest Level Options must come last
            '
            For Each pbc In pb.Conditions
                If SolveRule(OptSels, pbc.Rule) Then
                    ' An empty OptValue would leave nothing to apply, and the '@' checks below
                    ' read the first character, so such conditions are skipped.
                    If String.IsNullOrEmpty(pbc.OptValue) Then Continue For
                    Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                        Dim ent As Entity = tr.GetObject(pb.Ent.ObjectId, OpenMode.ForWrite)
                        '
                        'Process Dynamic Block Properties
                        '
                        If pbc.SelProperty.IsDynamicBlockProperty Then
                            If TypeOf ent Is BlockReference Then
                                Dim blkRef As BlockReference = tr.GetObject(ent.ObjectId, OpenMode.ForRead)
                                ' Non-dynamic block references skip this condition and leave the
                                ' entity as it is.
                                If blkRef.IsDynamicBlock Then
                                    'Get the Dynamic Block Reference Property Collection from the 
                                    Dim pc As DynamicBlockReferencePropertyCollection = blkRef.DynamicBlockReferencePropertyCollection
                                    For Each p As DynamicBlockReferenceProperty In pc
                                        If p.PropertyName = pbc.SelProperty.Name Then
                                            Try
                                                Dim inc As Boolean = False
                                                ' A leading '@' means add to the current value
                                                ' instead of replacing it. Example: '@250' on a
                                                ' value of 1000 gives 1250, while '250' sets 250.
                                                If pbc.OptValue.Substring(0, 1) = "@" Then inc = True
                                                ' Type code 1 is read as Double, 2 as Integer, 3 as
                                                ' Int16 and 5 as a string; other codes are left
                                                ' unchanged. Conversion or range errors are caught,
                                                ' and the property keeps its old value.
                                                If p.PropertyTypeCode = 1 Then
                                                    Dim bv As Double = CDbl(p.Value)
                                                    Dim nv As Double = bv
                                                    If inc Then
                                                        Dim tv As Double = Convert.ToDouble(pbc.OptValue.Substring(1))
                                                        nv = bv + tv
                                                    Else
                                                        nv = Convert.ToDouble(pbc.OptValue)
                                                    End If
                                                    p.Value = nv
                                                ElseIf p.PropertyTypeCode = 2 Then
                                                    Dim bv As Integer = CInt(p.Value)
                                                    Dim nv As Integer = bv
                                                    If inc Then
                                                        Dim tv As Integer = Convert.ToInt32(pbc.OptValue.Substring(1))
                                                        nv = bv + tv
                                                    Else
                                                        nv = Convert.ToInt32(pbc.OptValue)
                                                    End If
                                                    p.Value = nv
                                                ElseIf p.PropertyTypeCode = 3 Then
                                                    Dim bv As Int16 = CShort(p.Value)
                                                    Dim nv As Int16 = bv
                                                    If inc Then
                                                        Dim tv As Int16 = Convert.ToInt16(pbc.OptValue.Substring(1))
                                                        nv = bv + tv
                                                    Else
                                                        nv = Convert.ToInt16(pbc.OptValue)
                                                    End If
                                                    p.Value = nv
                                                ElseIf p.PropertyTypeCode = 5 Then
                                                    p.Value = pbc.OptValue
                                                End If
                                            Catch ex As System.Exception
                                            End Try
                                        End If
                                    Next
                                Else
                                    ' Continue For here moves on to the next condition, so a
                                    ' condition aimed at a dynamic property does nothing for other
                                    ' entities.
                                    Continue For
                                End If
                            Else
                                Continue For
                            End If
                            '
                            'Process block attributes
                            '
                        ElseIf pbc.SelProperty.IsAttribute Then
                            If TypeOf ent Is BlockReference Then
                                Dim blkRef As BlockReference = tr.GetObject(ent.ObjectId, OpenMode.ForRead)
                                If blkRef.AttributeCollection.Count > 0 Then
                                    For Each aId As ObjectId In blkRef.AttributeCollection
                                        Dim attRef As AttributeReference = tr.GetObject(aId, OpenMode.ForWrite)
                                        ' Tags are compared case-sensitively, and every attribute
                                        ' with a matching tag gets the value. Each attribute is
                                        ' opened for write even when its tag does not match.
                                        If attRef.Tag = pbc.SelProperty.Name Then
                                            attRef.TextString = pbc.OptValue
                                        End If
                                    Next
                                End If
                            Else
                                Continue For
                            End If
                            '
                            'Process simple ACAD Property
                        Else
                            '
                            'Get all of the type's properties using reflection   
                            '
                            Dim types As New List(Of Type)
                            ' The type chain is collected from the entity's own type up to Object
                            ' and then reversed, so the loop below starts at the base type.
                            Dim t As Type = ent.GetType()
                            Do
                                types.Add(t)
                                t = t.BaseType
                            Loop While t IsNot Nothing
                            types.Reverse()
                            '
                            Dim properties As PropertyDescriptorCollection = Nothing
                            '
                            For Each ty As Type In types
                                ' Each level keeps only the property names that its base did not
                                ' already have. Every property is therefore visited exactly once,
                                ' at the type that first adds it.
                                Dim newproperties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(ty).Sort
                                Dim oldproperties As PropertyDescriptorCollection = properties
                                properties = newproperties
                                '
                                Dim lst As New List(Of System.ComponentModel.PropertyDescriptor)
                                For Each item As System.ComponentModel.PropertyDescriptor In newproperties
                                    If oldproperties Is Nothing OrElse oldproperties.Find(item.Name, False) Is Nothing Then
                                        lst.Add(item)
                                    End If
                                Next
                                '
                                Dim propertiesWithoutInherited As New PropertyDescriptorCollection(lst.ToArray)
                                '
                                For Each p As PropertyDescriptor In propertiesWithoutInherited
                                    ' Read-only properties are skipped, except PatternName on a
                                    ' hatch, which is set through SetHatchPattern instead of the
                                    ' property setter.
                                    If p.IsReadOnly Then
                                        If TypeOf ent Is Hatch Then
                                            If p.Name = "PatternName" Then
                                                'Allow patten names to be changed even though they are read only
                                            Else
                                                Continue For
                                            End If
                                        Else
                                            Continue For
                                        End If
                                    End If
                                    ' Only Double, Point2d, Point3d, ObjectId, String and Color
                                    ' properties are handled; any other property type is skipped.
                                    If p.PropertyType = GetType(Double) Or p.PropertyType = GetType(Geometry.Point2d) Or p.PropertyType = GetType(Geometry.Point3d) Or p.PropertyType = GetType(ObjectId) Or p.PropertyType = GetType(String) Or p.PropertyType = GetType(Color) Then
                                    Else
                                        Continue For
                                    End If
                                    'Solve Hatch pattern rotations'
                                    If TypeOf ent Is Hatch AndAlso p.Name = "PatternName" Then
                                        Select Case pbc.SelProperty.Name
                                            Case "PatternName"
                                                Dim hat As Hatch = CType(ent, Hatch)
                                                ' The hatch keeps its current pattern type, and only
                                                ' the pattern name changes.
                                                hat.SetHatchPattern(hat.PatternType, pbc.OptValue)
                                        End Select
                                    ElseIf p.Name = pbc.SelProperty.Name Then
                                        Dim val As Object = Nothing

                                        Try
                                            val = p.GetValue(ent)
                                            ' A property that reads back as Nothing is skipped
                                            ' without being set.
                                            If Not val Is Nothing Then
                                                If p.PropertyType = GetType(ObjectId) Then
                                                    p.SetValue(ent, pbc.OptValueAsObjectIdModel.ObjectId)
                                                ElseIf p.PropertyType = GetType(Color) Then
                                                    p.SetValue(ent, pbc.OptValueAsColor)
                                                Else
                                                    Dim incl As Boolean = False
                                                    If pbc.OptValue.Substring(0, 1) = "@" Then incl = True
                                                    If p.PropertyType = GetType(Double) Then
                                                        Try 'Some AutoCAD entity properties are Double but they are sub objects and can't be adjusted'
                                                            Dim bv As Double = CDbl(val)
                                                            Dim nv As Double = bv
                                                            'Handle Increments'
                                                            If incl Then
                                                                Dim tv As Double
                                                                ' Rotation values are written in degrees and turned
                                                                ' into radians, and the converted number is written
                                                                ' back into OptValue before it is parsed. Example:
                                                                ' '@90' becomes 1.5708, added to a current 0.5 to
                                                                ' give 2.0708; plain '90' sets 1.5708.
                                                                If p.Name = "Rotation" Then
                                                                    '+++++++++++++++++++++++ Convert to Radian
                                                                    pbc.OptValue = Convert.ToDouble(pbc.OptValue.Substring(1)) * Math.PI / 180
                                                                    tv = Convert.ToDouble(pbc.OptValue)
                                                                Else
                                                                    tv = Convert.ToDouble(pbc.OptValue.Substring(1))
                                                                End If
                                                                nv = bv + tv
                                                            Else
                                                                If p.Name = "Rotation" Then
                                                                    '+++++++++++++++++++++++ Convert to Radian
                                                                    pbc.OptValue = Convert.ToDouble(pbc.OptValue) * Math.PI / 180
                                                                End If
                                                                nv = Convert.ToDouble(pbc.OptValue)
                                                            End If
                                                            p.SetValue(ent, nv)
                                                        Catch ex As Runtime.Exception
                                                        End Try
                                                    ElseIf p.PropertyType = GetType(Geometry.Point2d) Then
                                                        Try
                                                            'Handle Increments'
                                                            Dim bv As Geometry.Point2d = CType(val, Geometry.Point2d)
                                                            Dim nv As Geometry.Point2d = bv
                                                            If incl Then
                                                                Dim tvo As String = pbc.OptValue.Substring(1)
                                                                tvo = tvo.Trim("(", ")")
                                                                Dim tva() As String = tvo.Split(",")
                                                                ' Point values are written in brackets with commas.
                                                                ' '@(5,10)' adds 5 and 10 to X and Y, and '(5,10)'
                                                                ' sets the point to (5,10). Missing or non-numeric
                                                                ' parts throw .NET exceptions that this handler does
                                                                ' not catch.
                                                                nv = New Geometry.Point2d(bv.X + Convert.ToDouble(tva(0)), bv.Y + Convert.ToDouble(tva(1)))
                                                            Else
                                                                Dim tvo As String = pbc.OptValue.Trim("(", ")")
                                                                Dim tva() As String = tvo.Split(",")
                                                                nv = New Geometry.Point2d(Convert.ToDouble(tva(0)), Convert.ToDouble(tva(1)))
                                                            End If
                                                            p.SetValue(ent, nv)

                                                        Catch ex As Runtime.Exception
                                                        End Try
                                                    ElseIf p.PropertyType = GetType(Geometry.Point3d) Then
                                                        Try
                                                            'Handle Increments'
                                                            Dim bv As Geometry.Point3d = CType(val, Geometry.Point3d)
                                                            Dim nv As Geometry.Point3d = bv
                                                            If incl Then
                                                                Dim tvo As String = pbc.OptValue.Substring(1)
                                                                tvo = tvo.Trim("(", ")")
                                                                Dim tva() As String = tvo.Split(",")
                                                                ' A 3D value needs three components, for example
                                                                ' '@(0,0,120)' to raise a point by 120.
                                                                nv = New Geometry.Point3d(bv.X + Convert.ToDouble(tva(0)), bv.Y + Convert.ToDouble(tva(1)), bv.Z + Convert.ToDouble(tva(2)))
                                                            Else
                                                                Dim tvo As String = pbc.OptValue.Trim("(", ")")
                                                                Dim tva() As String = tvo.Split(",")
                                                                nv = New Geometry.Point3d(Convert.ToDouble(tva(0)), Convert.ToDouble(tva(1)), Convert.ToDouble(tva(2)))
                                                            End If
                                                            ' Structural member ends are set through Set, so the
                                                            ' other end is passed back unchanged and the member
                                                            ' stays intact.
                                                            If (TypeOf ent Is Member And p.Name = "StartPoint") Or (TypeOf ent Is Member And p.Name = "EndPoint") Then
                                                                Dim mbr As Member = CType(ent, Member)
                                                                If p.Name = "StartPoint" Then
                                                                    mbr.Set(nv, mbr.EndPoint)
                                                                Else
                                                                    mbr.Set(mbr.StartPoint, nv)
                                                                End If

                                                            Else
                                                                p.SetValue(ent, nv)
                                                            End If
                                                        Catch ex As Runtime.Exception
                                                        End Try

                                                    ElseIf p.PropertyType = GetType(String) Then
                                                        Try
                                                            Dim bv As String = CStr(val)
                                                            Dim nv As String = pbc.OptValue
                                                            p.SetValue(ent, nv)
                                                        Catch ex As Runtime.Exception
                                                        End Try
                                                    End If    'Test for double
                                                End If    'Test for ObjectId
                                            End If    'Test for Null Value'
                                            '
                                            'Sub Objects will throw a not NULL excpetion
                                            '
                                        Catch ex As System.Exception
                                            ' Reflection wraps setter errors, so the AutoCAD error
                                            ' is found as the inner exception. A NotApplicable
                                            ' status only skips this property, and any other
                                            ' exception leaves this method.
                                            If TypeOf ex.InnerException Is Runtime.Exception AndAlso CType(ex.InnerException, Runtime.Exception).ErrorStatus = ErrorStatus.NotApplicable Then
                                                'We have a AcDb.NotApplocablr Error
                                                Continue For
                                            Else
                                                Throw
                                            End If

                                        End Try
                                    End If  'IF Hatch type and name is PatternName
                                Next
                            Next
                        End If
                        tr.Commit()
                    End Using
                End If
            Next
        Next

    End Sub

#End Region

#Region "Move Stretch Polylines Routine"
    ''' <summary>
    ''' Handles stretch polylines, smallest area first. The first passing condition turns the
    ''' polyline into a STRETCH command: its vertices form the crossing polygon, and it moves from
    ''' the origin block to the destination block. A polyline with no passing condition is erased.
    ''' If either handle cannot be resolved, the polyline is neither stretched nor erased.
    ''' </summary>
    Private Sub SolveStretchOpts(ByVal OptSels As List(Of OptSel))
        '
        'Get the PolyOpts for Stretch (Open) Polylines
        '
        Dim PolyOptp As List(Of Acad.Common.Models.PolyOpt) = DwgTools.GetAllPolyOpts(Nothing, False)
        Dim PolyOpts As List(Of Acad.Common.Models.PolyOpt) = (From pop As Acad.Common.Models.PolyOpt In PolyOptp Where pop.Stretch = True Order By pop.Area Select pop).ToList
        '
        For Each po In PolyOpts
            If po.Polyline.IsErased Then Continue For
            '
            'Check to start/end point Routine
            '
            Dim bStretch As Boolean = False
            Dim pid As Acad.Common.Models.PolyOptCond = Nothing
            For Each poc In po.Conditions
                If SolveRule(OptSels, poc.Rule) = True Then
                    bStretch = True
                    pid = poc
                    Exit For
                End If
            Next
            '
            'If Edit Routine not found or not matched, then erase the STRETCH polyline
            '
            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                Dim spl As Polyline = tr.GetObject(po.Polyline.ObjectId, OpenMode.ForRead)
                If bStretch = True AndAlso Not pid Is Nothing Then
                    Dim lbid As ObjectId = DwgTools.GetObjectIdByHandle(pid.OriginHandle)
                    Dim rbid As ObjectId = DwgTools.GetObjectIdByHandle(pid.DestinationHandle)
                    If lbid.IsValid AndAlso rbid.IsValid Then
                        Dim lb As BlockReference = tr.GetObject(lbid, OpenMode.ForRead)
                        Dim rb As BlockReference = tr.GetObject(rbid, OpenMode.ForRead)
                        ' Spaces in the command string act as Enter. The run of spaces after the
                        ' last vertex ends the polygon and the selection before the two block
                        ' positions are given as base and second point.
                        Dim cmd As String = "stretch cp "
                        Dim j As Integer = 0
                        ' Every vertex, including the last, adds a point to the polygon, so a
                        ' four-vertex outline gives a four-point crossing polygon.
                        Do While j < spl.NumberOfVertices
                            Dim pt As Geometry.Point2d = spl.GetPoint2dAt(j)
                            cmd += DwgTools.CommandPoint(pt.X, pt.Y) & " "
                            j += 1
                        Loop
                        ' Only X and Y of the two block positions are sent, so the stretch is in
                        ' plan.
                        cmd += "  " & DwgTools.CommandPoint(lb.Position.X, lb.Position.Y) & " " & DwgTools.CommandPoint(rb.Position.X, rb.Position.Y) & " "
                        'We need to erase the object aready in order to get back to command prompt"
                        EraseEntity(spl)
                        '
                        ' SendCommand is asynchronous so we must use activedocument and sendstringtoexecute so
                        ' the commands are executed in the right order.
                        Application.AcadApplication.ActiveDocument.SendCommand(cmd)
                    End If
                Else
                    tr.GetObject(spl.ObjectId, OpenMode.ForWrite)
                    spl.Erase()
                End If
                tr.Commit()
            End Using
        Next

    End Sub

#End Region

#Region "False False Polyline Routine (Open)"

    ''' <summary>
    ''' Handles non-stretch polylines, largest area first. If no condition passes, every entity
    ''' DwgTools finds inside the polyline is erased, and so is the polyline itself. Polylines with
    ''' a passing condition are left in place for SolveTruePolyOpts, which Solve runs later. Going
    ''' largest first means an outer polyline erases the inner ones it contains, and the IsErased
    ''' check then skips them.
    ''' </summary>
    Private Sub SolveFalsePolyOpts(ByVal OptSels As List(Of OptSel), Optional ByVal btr As BlockTableRecord = Nothing)
        '
        'Get a list of Open Polylines to Solve
        '
        Dim PolyOptp As List(Of Acad.Common.Models.PolyOpt) = DwgTools.GetAllPolyOpts(btr, False)
        Dim PolyOpts As List(Of Acad.Common.Models.PolyOpt) = (From pop As Acad.Common.Models.PolyOpt In PolyOptp Where pop.Stretch = False Order By pop.Area Descending Select pop).ToList
        '
        For Each po In PolyOpts
            If po.Polyline.IsErased Then Continue For
            '
            'Check to Edit Routine prevents drawing of entities that use the False Polyline
            '
            Dim bPlotted As Boolean = False
            For Each poc In po.Conditions
                If SolveRule(OptSels, poc.Rule) = True Then
                    bPlotted = True
                    Exit For
                End If
            Next
            '
            'If Edit Routine not found or not matched, then erase all objects completely inside the polyline
            'Always erase the Polyline at the end
            '        
            If bPlotted = False Then
                Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                    Dim pl As Polyline = tr.GetObject(po.Polyline.ObjectId, OpenMode.ForRead)
                    ' btr is passed on, so inside a block definition only that definition's
                    ' contents are searched.
                    For Each ent As Entity In DwgTools.GetAllInsidePline(pl, btr)
                        If ent.IsErased Then Continue For
                        tr.GetObject(ent.ObjectId, OpenMode.ForWrite)
                        ent.Erase()
                    Next
                    '
                    'Then Erase the Polyline
                    '
                    tr.GetObject(pl.ObjectId, OpenMode.ForWrite)
                    pl.Erase()
                    tr.Commit()
                End Using
            End If
        Next

    End Sub

#End Region

#Region "True Polyline Routine (Closed & Open)"

    ''' <summary>
    ''' Handles non-stretch polylines again, smallest area first. When a condition passes, the
    ''' entities inside are moved by the vector from the origin block to the destination block.
    ''' Otherwise they are erased. The polyline itself is erased in every case. Called after
    ''' SolveFalsePolyOpts, this pass only finds polylines whose conditions passed there.
    ''' </summary>
    Private Sub SolveTruePolyOpts(ByVal OptSels As List(Of OptSel), Optional ByVal btr As BlockTableRecord = Nothing)
        '
        'Get a list of Open Polylines to Solve
        '
        Dim PolyOptp As List(Of Acad.Common.Models.PolyOpt) = DwgTools.GetAllPolyOpts(btr, False)
        Dim PolyOpts As List(Of Acad.Common.Models.PolyOpt) = (From pop As Acad.Common.Models.PolyOpt In PolyOptp Where pop.Stretch = False Order By pop.Area Select pop).ToList
        For Each po In PolyOpts
            If po.Polyline.IsErased Then Continue For
            '
            'Check to Edit Routine prevents drawing of entities that use the True Polyline
            '
            Dim bPlotted As Boolean = False
            Dim pid As Acad.Common.Models.PolyOptCond = Nothing
            '
            For Each poc In po.Conditions
                If SolveRule(OptSels, poc.Rule) = True Then
                    bPlotted = True
                    pid = poc
                    Exit For
                End If
            Next
            '
            'If Edit Routine not found or not matched, then erase all objects completely inside the polyline
            'if edit found then move it by parse line
            'Always erase the Polyline at the end
            '        
            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                Dim pl As Polyline = tr.GetObject(po.Polyline.ObjectId, OpenMode.ForRead)
                If bPlotted = True And Not pid Is Nothing Then
                    'Move the object
                    Dim lbid As ObjectId = DwgTools.GetObjectIdByHandle(pid.OriginHandle)
                    Dim rbid As ObjectId = DwgTools.GetObjectIdByHandle(pid.DestinationHandle)
                    ' If either handle fails to resolve, nothing inside is moved, but the polyline
                    ' is still erased below.
                    If lbid.IsValid And rbid.IsValid Then
                        Dim lb As BlockReference = tr.GetObject(lbid, OpenMode.ForRead)
                        Dim rb As BlockReference = tr.GetObject(rbid, OpenMode.ForRead)
                        Dim lpt As New Geometry.Point3d(lb.Position.X, lb.Position.Y, 0)
                        Dim mVec As New Geometry.Vector3d
                        ' The move is flat, as in SolveLocationOpts. Example: origin at (0,0) and
                        ' destination at (0,-300) move the contents 300 units down.
                        mVec = lpt.GetVectorTo(New Geometry.Point3d(rb.Position.X, rb.Position.Y, 0))
                        For Each ent As Entity In DwgTools.GetAllInsidePline(pl, btr)
                            If ent.IsErased Then Continue For
                            If ent.IsAProxy Then Continue For
                            ' Proxy entities and anchored entities are never moved, so anchored
                            ' objects stay put while the geometry around them shifts.
                            If IsAnchored(ent) Then Continue For
                            tr.GetObject(ent.ObjectId, OpenMode.ForWrite)
                            ent.TransformBy(Matrix3d.Displacement(mVec))
                        Next
                    End If
                Else
                    For Each ent As Entity In DwgTools.GetAllInsidePline(pl, btr)
                        If ent.IsErased Then Continue For
                        tr.GetObject(ent.ObjectId, OpenMode.ForWrite)
                        ent.Erase()
                    Next
                End If
                '
                'Then Erase the Polyline
                '
                tr.GetObject(pl.ObjectId, OpenMode.ForWrite)
                pl.Erase()
                tr.Commit()
            End Using
        Next

    End Sub

#End Region

#Region "Routines to solve Block Table Records"

    ''' <summary>
    ''' Runs the per-definition solvers on each block definition DwgTools marks as a solve block,
    ''' after deleting the option labels inside it. Layer and stretch options are not run for
    ''' definitions. The solvers' own transactions nest inside this outer one, so their changes are
    ''' only kept when it commits.
    ''' </summary>
    Private Sub SolveBlockTableRecords(ByVal OptSels As List(Of OptSel))
        Dim SolveBlocks As List(Of Acad.Common.Models.SolveBlock) = DwgTools.GetSolveBlocks(Application.DocumentManager.MdiActiveDocument, False)
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            For Each sb In SolveBlocks
                Dim btr As BlockTableRecord = tr.GetObject(sb.BlockTableRecord.ObjectId, OpenMode.ForWrite)
                DeleteAllOptionLabels(btr, True)
                SolveObjectOpts(OptSels, btr)
                SolveFalsePolyOpts(OptSels, btr)
                SolveTruePolyOpts(OptSels, btr)
                SolveLocationOpts(OptSels, btr)
                SolveTextOpts(OptSels, btr)
                SolvePropertyOpts(OptSels, btr)
            Next

            tr.Commit()
        End Using
    End Sub

#End Region

#Region "Job Solve"
    ''' <summary>
    ''' Runs a lot job from the job XML. It rewrites the .apj with the job's name, number, location
    ''' and details, and renames the project files to the job name. It then solves every project
    ''' file with the job's options, optionally cleans up the source folders, and publishes the
    ''' sheets whose rules pass. It returns the paths of the plot files it asked to publish.
    ''' Failures before solving return an empty list.
    ''' </summary>
    Public Function SolveLotJob(ByVal dn As DispatchNote) As List(Of String)
        Dim lotJobOut As New List(Of String)
        ' Blank documents are added until more than one document is open.
        Do While Application.DocumentManager.Count <= 1
            Application.DocumentManager.Add("")
        Loop

        'Check to see garberen file
        If Not IO.File.Exists(dn.JobFile.FullName) Then
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "GarbeRen Job Failed: File not found " & dn.JobFile.FullName & vbCrLf)
            Return lotJobOut
        End If
        Try
            Dim jDoc As XDocument = XDocument.Load(dn.JobFile.FullName)

            ' JobName is required; without it a NullReferenceException reaches the outer catch and
            ' the empty list is returned. JobNumber is optional and defaults to an empty string.
            Dim jname As String = jDoc.Root.Attribute("JobName").Value
            Dim jnumber As String = ""
            Try
                Dim jnumattr As XAttribute = jDoc.Root.Attribute("JobNumber")
                If Not jnumattr Is Nothing Then jnumber = jnumattr.Value
            Catch ex As Exception
            End Try

            'Get the APJ File from the Job Folder (Find first)
            Dim apjfile As FileInfo = Nothing
            Try
                ' The first .apj returned by GetFiles is used. With none, the index error is
                ' caught and apjfile stays Nothing.
                apjfile = dn.JobDirectory.GetFiles("*.apj")(0)
            Catch ex As System.Exception
            End Try

            If apjfile Is Nothing Then
                Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "GarbeRen Job Failed: APJ file not found." & vbCrLf)
                Return lotJobOut
            End If

            Dim lspecfile As String = dn.JobDirectory.FullName + "\garberen.xml"

            Dim mDoc As XDocument = XDocument.Load(apjfile.FullName)
            ' The project XML is updated in place before it is renamed, so the renamed .apj
            ' already carries the job's location, number and name.
            mDoc.Root.Attribute("ProjectLocation").SetValue(dn.JobDirectory.FullName & "\")
            mDoc.Root.Attribute("Number").SetValue(jnumber)
            mDoc.Root.Attribute("Name").SetValue(jname)

            'Update the Project datatable values with the current job values
            For Each jdetailelem As XElement In jDoc.Root.Element("ProjectDetails").Elements
                ' A detail is matched by its Details group Name against the job's Category and by
                ' its entry Name. Only the first match is updated; job details without a match are
                ' ignored.
                Dim detailelems = From xElem As XElement In mDoc.Element("Project").Elements("Details").Elements("Entry") Where xElem.Parent.Attribute("Name") = jdetailelem.Attribute("Category").Value And xElem.Attribute("Name").Value = jdetailelem.Attribute("Name").Value
                If detailelems.Count > 0 Then detailelems(0).Attribute("Value").SetValue(jdetailelem.Attribute("Value").Value)
            Next
            mDoc.Save(apjfile.FullName)

            'Rename DST and posibly APJ file
            Dim dstfile As New FileInfo(dn.JobDirectory.FullName & "\" & Path.GetFileNameWithoutExtension(apjfile.FullName) & ".dst")
            If dstfile.Exists Then
                ' The .dst is renamed only if one with the .apj's old base name exists. A rename
                ' onto an existing file throws and ends the job through the outer catch.
                dstfile.MoveTo(dn.JobDirectory.FullName & "\" & jname & ".dst")
            End If

            ' MoveTo also updates apjfile, so every later use of apjfile.FullName refers to the
            ' renamed file.
            apjfile.MoveTo(dn.JobDirectory.FullName & "\" & jname & ".apj")

            'Remove any RPQ files
            Dim rpqfiles() As FileInfo = dn.JobDirectory.GetFiles
            For Each rpqfile As FileInfo In rpqfiles
                ' The extension comparison is case-sensitive, so only lower-case '.rpq' files are
                ' removed.
                If Path.GetExtension(rpqfile.FullName) = ".rpq" Then rpqfile.Delete()
            Next
            'Remove any $ dwg files
            For Each dwgfile As FileInfo In dn.JobDirectory.GetFiles("*$")
                dwgfile.Delete()
            Next

            ' Load Makes it the activeproject as well
            Application.AcadApplication.ActiveDocument.SendCommand("_AECSETCURRENTPROJECT """ & apjfile.FullName & """" & vbCr)

            Dim pbm As Autodesk.Aec.Project.ProjectBaseManager = Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager

            ' The project command is checked by comparing the current project path with the
            ' renamed .apj, ignoring case; a mismatch stops the job before any drawing is solved.
            If pbm.HasCurrentProject Then
                If pbm.CurrentProjectFileName.Path.ToLower <> apjfile.FullName.ToLower Then
                    Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "GarbeRen Job Failed: Could not open " & apjfile.FullName & vbCrLf)
                    Return lotJobOut
                End If

                Dim acadproj = pbm.OpenProject(OpenMode.ForRead, pbm.CurrentProjectFileName.Path)

                'Get the list of files and optionssets in MIrror Plan
                Dim dwgfds As FolderModel = ProjectTools.GetProjectFiles(lspecfile, apjfile.FullName, True, True, Nothing)
                ' Every file the project listing returns is selected, so each one is solved below.
                dwgfds.SelAllFiles(True)
                '
                ' Get a list of selected Files to Solve
                '
                Dim fileLst As List(Of FileModel) = dwgfds.GetSelectedFiles

                '
                'Get a list of Selected Options
                '
                Dim csvOpts As New List(Of OptSel)
                Dim csvxlem As XElement
                For Each csvxlem In jDoc.Root.Element("Options").Elements
                    ' Each Options element's text is looked up as an option code in the spec file,
                    ' and codes the spec does not know are dropped.
                    Dim csvsel As OptSel = GarbeRenXml.GetOptSel(lspecfile, New OptSel(csvxlem.Value, ""), True)
                    If Not csvsel Is Nothing Then csvOpts.Add(csvsel)
                Next

                'Add the implied 'derived managed options as well
                'Make sure the optset doesn't contains options in the same group as a default option
                Dim ProjectDefaultGroupOpts As New List(Of OptSel)
                ' One entry per distinct group code among the chosen options is appended, then
                ' ALWAYS is added. MIRROR is added when MirrorPlan is true, so rules can see
                ' whether the plan is mirrored.
                For Each osel As OptSel In csvOpts
                    If Not String.IsNullOrEmpty(osel.OptGroup.Code) Then
                        Dim grpsel = From gsel As OptSel In ProjectDefaultGroupOpts Where gsel.Code = osel.OptGroup.Code
                        If grpsel.Count < 1 Then ProjectDefaultGroupOpts.Add((New OptSel(osel.OptGroup.Code, "")))
                    End If
                Next
                For Each dsel As OptSel In ProjectDefaultGroupOpts
                    csvOpts.Add(dsel)
                Next
                csvOpts.Add(New OptSel("ALWAYS", ""))
                ' MirrorPlan must be present and hold a Boolean string; otherwise the conversion
                ' throws and the outer catch ends the job.
                Dim bmirror As Boolean = CBool(jDoc.Root.Attribute("MirrorPlan").Value)
                If bmirror Then csvOpts.Add(New OptSel("MIRROR", ""))
                ' The chosen options are written out as CSV exports in the project folder before
                ' any drawing is solved.
                SaveSelectedOptionsCSV(apjfile.Directory, GarbeRenXml.GetOptGroups(lspecfile, csvOpts, Nothing, True).ToList)
                SaveSheetScheduleCSV(lspecfile, csvOpts, apjfile.Directory)

                'Solve Begin Job Solve routine
                Dim sr As New List(Of AcadSolveRoutine)
                sr = GarbeRenXml.GetSolveRoutines(lspecFile)
                If Not sr Is Nothing AndAlso sr.Count > 0 Then
                    ' PreProject routines run once before any drawing, and PostProject routines
                    ' once after all of them, with the same enabled and rule checks used per
                    ' drawing.
                    Dim srList As List(Of AcadSolveRoutine) = sr.Where(Function(srr As AcadSolveRoutine) srr.Trigger = AcadSolveRoutine.SolveRoutineTrigger.PreProject And srr.IsEnabled = True).ToList
                    For Each ssr As AcadSolveRoutine In srList
                        If String.IsNullOrEmpty(ssr.Rule) Or OptionRule.SolveRule(csvOpts, ssr.Rule) Then
                            Select Case ssr.Action
                                Case AcadSolveRoutine.SolveRoutineAction.ExecuteCommand
                                    ' SendCommand is asynchronous so we must use activedocument and sendstringtoexecute so
                                    ' the commands are executed in the right order.
                                    Application.AcadApplication.ActiveDocument.SendCommand(ssr.ActionString)
                            End Select
                        End If
                    Next
                End If

                'Solve each drawing Layout and View
                Dim fm As FileModel
                For Each fm In fileLst
                    Dim pf As Autodesk.Aec.Project.ProjectFile = acadproj.GetFile(fm.FilePath)
                    ' Each file gets its own solved copy and is closed afterwards. A file whose
                    ' option rule fails is skipped inside SolveDrawing.
                    SolveDrawing(lspecFile, csvOpts, pf, acadproj, bmirror, True)
                Next

                'Solve post solve EndJob routines
                If Not sr Is Nothing AndAlso sr.Count > 0 Then
                    Dim srList As List(Of AcadSolveRoutine) = sr.Where(Function(srr As AcadSolveRoutine) srr.Trigger = AcadSolveRoutine.SolveRoutineTrigger.PostProject And srr.IsEnabled = True).ToList
                    For Each ssr As AcadSolveRoutine In srList
                        If String.IsNullOrEmpty(ssr.Rule) Or OptionRule.SolveRule(csvOpts, ssr.Rule) Then
                            Select Case ssr.Action
                                Case AcadSolveRoutine.SolveRoutineAction.ExecuteCommand
                                    ' SendCommand is asynchronous so we must use activedocument and sendstringtoexecute so
                                    ' the commands are executed in the right order.
                                    Application.AcadApplication.ActiveDocument.SendCommand(ssr.ActionString)
                            End Select
                        End If
                    Next
                End If

                'Check Release Source Cleanup Settings
                Dim rsc As String = GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.SourceDrawingCleanupSettingName)
                Dim rscsetting As Enums.SourceDrawingCleanup
                ' An empty setting means Ignore. A value that CInt cannot convert is caught and
                ' leaves rscsetting at its default of zero.
                If String.IsNullOrEmpty(rsc) Then
                    rscsetting = Enums.SourceDrawingCleanup.Ignore
                Else
                    Try
                        rscsetting = CInt(rsc)
                    Catch ex As Exception
                    End Try
                End If

                If rscsetting = Enums.SourceDrawingCleanup.Delete Or rscsetting = Enums.SourceDrawingCleanup.Zip Then
                    If rscsetting = Enums.SourceDrawingCleanup.Zip Then
                        ' With Zip, the system and view category folders are each archived into a
                        ' .zip beside the folder before the deletion below.
                        ZipFile.CreateFromDirectory(acadproj.GetFullPath(acadproj.SystemCategory), acadproj.GetFullPath(acadproj.SystemCategory) & ".zip")
                        ZipFile.CreateFromDirectory(acadproj.GetFullPath(acadproj.ViewCategory), acadproj.GetFullPath(acadproj.ViewCategory) & ".zip")
                    End If

                    Dim sysCatDirInfo As New DirectoryInfo(acadproj.GetFullPath(acadproj.SystemCategory))
                    For Each di In sysCatDirInfo.GetDirectories
                        ' In both categories only the SolvedCategory sub-folder survives. Every
                        ' other sub-folder is deleted recursively, and every loose file is
                        ' deleted. Example: Views\SolvedCategory stays, while Views\Floor and the
                        ' files in Views itself are removed.
                        If di.FullName.ToLower = sysCatDirInfo.FullName.ToLower & "\" & GarbeRen.Common.GarbeRenDefaults.SolvedCategory.ToLower Then
                            'Keep Solved Category
                        Else
                            di.Delete(True)
                        End If
                    Next
                    For Each fi In sysCatDirInfo.GetFiles
                        fi.Delete()
                    Next

                    Dim viewCatDirInfo As New DirectoryInfo(acadproj.GetFullPath(acadproj.ViewCategory))
                    For Each di In viewCatDirInfo.GetDirectories
                        If di.FullName.ToLower = viewCatDirInfo.FullName.ToLower & "\" & GarbeRen.Common.GarbeRenDefaults.SolvedCategory.ToLower Then
                            'Keep Solved Category
                        Else
                            di.Delete(True)
                        End If
                    Next
                    For Each fi In viewCatDirInfo.GetFiles
                        fi.Delete()
                    Next

                End If

                ' Output defaults to a PDF only, named after the job and written to the job
                ' folder. Any failure while reading the Output element resets all five values to
                ' these defaults.
                Dim bDwf As Boolean = False
                Dim bDwfx As Boolean = False
                Dim bPdf As Boolean = True
                Dim PlotName As String = jname
                Dim OutDir As String = dn.JobDirectory.FullName

                Try
                    Dim outxElem As XElement = jDoc.Root.Element("Output")
                    If Not outxElem Is Nothing Then
                        If Not outxElem.Element("Name") Is Nothing AndAlso Not String.IsNullOrEmpty(outxElem.Element("Name").Value) Then
                            PlotName = outxElem.Element("Name").Value
                        End If

                        If Not outxElem.Element("Location") Is Nothing AndAlso Not String.IsNullOrEmpty(outxElem.Element("Location").Value) Then
                            OutDir = outxElem.Element("Location").Value
                        End If
                        If Not outxElem.Element("DWF") Is Nothing Then bDwf = CBool(outxElem.Element("DWF").Value)
                        If Not outxElem.Element("DWFx") Is Nothing Then bDwfx = CBool(outxElem.Element("DWFx").Value)
                        If Not outxElem.Element("PDF") Is Nothing Then bPdf = CBool(outxElem.Element("PDF").Value)
                    End If

                Catch ex As Exception
                    bDwf = False
                    bDwfx = False
                    bPdf = True
                    PlotName = jname
                    OutDir = dn.JobDirectory.FullName

                End Try

                'Create the output directory if it doesn't exist
                If Not Directory.Exists(OutDir) Then
                    Try
                        ' A failure to create the folder is caught; publishing is still attempted
                        ' and fails inside its own Try if the folder is missing.
                        Directory.CreateDirectory(OutDir)
                    Catch ex As Exception
                    End Try
                End If

                Try
                    ' Publish Sheets
                    Dim lotSheetLst As List(Of LotSheet) = GarbeRenXml.GetLotSheets(lspecfile)
                    If lotSheetLst.Count > 0 Then
                        Dim dsdc As New DsdEntryCollection
                        For Each ls As LotSheet In lotSheetLst
                            ' A sheet is included only when its rule passes and its drawing
                            ' exists, resolved against the .apj folder. The layout name is used as
                            ' the sheet title.
                            If Not OptionRule.SolveRule(csvOpts, ls.Rule) Then
                            Else
                                Dim sheetFile As New FileInfo(Path.Combine(apjfile.DirectoryName, ls.FileModel.FilePath))
                                If sheetFile.Exists Then
                                    Dim de As New DsdEntry
                                    de.DwgName = sheetFile.FullName
                                    de.Layout = ls.Layout
                                    de.Title = ls.Layout
                                    de.Nps = ""
                                    de.NpsSourceDwg = ""
                                    dsdc.Add(de)
                                End If
                            End If
                        Next

                        If bDwf Then
                            ' Each format gets its own DSD file in the job folder, named with
                            ' '-DWF', '-DWFx' or '-PDF'. Only the plot file path is returned to
                            ' the caller.
                            Dim dsdfile As String = dn.JobDirectory.FullName & "\" & PlotName & "-DWF.dsd"
                            Dim plotfile As String = OutDir & "\" & PlotName & ".dwf"
                            Publish(dsdfile, dsdc, plotfile, SheetType.MultiDwf)
                            lotJobOut.Add(plotfile)
                        End If
                        If bDwfx Then
                            Dim dsdfile As String = dn.JobDirectory.FullName & "\" & PlotName & "-DWFx.dsd"
                            Dim plotfile As String = OutDir & "\" & PlotName & ".dwfx"

                            Publish(dsdfile, dsdc, plotfile, SheetType.MultiDwfx)
                            lotJobOut.Add(plotfile)
                        End If
                        If bPdf Then
                            Dim dsdfile As String = dn.JobDirectory.FullName & "\" & PlotName & "-PDF.dsd"
                            Dim plotfile As String = OutDir & "\" & PlotName & ".pdf"

                            Publish(dsdfile, dsdc, plotfile, SheetType.MultiPdf)
                            lotJobOut.Add(plotfile)
                        End If
                    End If
                Catch ex As System.Exception
                    ' A publish failure is reported in the editor, but plot paths added before the
                    ' failure stay in the returned list.
                    Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "GarbeRen Job Plot Failed: " & ex.Message & vbCrLf)
                End Try


            Else
                Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "GarbeRen job Failed: No active project." & vbCrLf)
            End If

        Catch ex As Exception
        End Try
        ' The list holds only the plot files requested before any failure; a failure earlier in
        ' the job leaves it empty.
        Return lotJobOut
    End Function

#End Region

#Region "Master Job Solve"
    ''' <summary>
    ''' Solves each option-set item listed in the dispatch note against the first .apj found beside
    ''' the garberen file. Only sources whose extension is exactly ".dwg" are solved.
    ''' </summary>
    Public Sub SolveMasterJob(ByVal dn As DispatchNote)

        ' As in SolveLotJob, blank documents are added until more than one document is open before
        ' any solving starts.
        Do While Application.DocumentManager.Count <= 1
            Application.DocumentManager.Add("")
        Loop

        'Check to see garberen file
        If Not dn.GarbeRenFile.Exists Then
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "GarbeRen Job Failed: File not found " & dn.GarbeRenFile.FullName & vbCrLf)
            Return
        End If


        Try
            'Get the APJ File from the Job Folder (Find first)
            Dim apjfile As FileInfo = Nothing
            Try
                ' The .apj is the first one found in the garberen file's folder; if there is none,
                ' the job stops with a message.
                apjfile = dn.GarbeRenFile.Directory.GetFiles("*.apj")(0)
            Catch ex As System.Exception
            End Try
            If apjfile Is Nothing Then
                Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "GarbeRen Job Failed: APJ file not found." & vbCrLf)
                Return
            End If

            ' Load Makes it the activeproject as well
            Application.AcadApplication.ActiveDocument.SendCommand("_AECSETCURRENTPROJECT """ & apjfile.FullName & """" & vbCr)

            Dim pbm As Autodesk.Aec.Project.ProjectBaseManager = Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager

            If pbm.HasCurrentProject Then
                If pbm.CurrentProjectFileName.Path.ToLower <> apjfile.FullName.ToLower Then
                    Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "GarbeRen Job Failed: Could not open " & apjfile.FullName & vbCrLf)
                    Return
                End If

                Dim acadproj = pbm.OpenProject(OpenMode.ForRead, pbm.CurrentProjectFileName.Path)
                'Ensure Active Document
                DwgTools.EnsureActiveDocument()

                ' The meter's limit counts every solve item, including non-drawing items that are
                ' skipped without advancing it.
                Dim solveCount As Integer = dn.SolveItems.Count
                Dim filter As New MyMessageFilter()
                ' The message filter is registered only for the solve loop and removed after it,
                ' also when the loop throws.
                System.Windows.Forms.Application.AddMessageFilter(filter)
                Dim pm As New ProgressMeter

                pm.Start("Solving " & solveCount.ToString & " Drawings")
                pm.SetLimit(solveCount)
                Try
                    For Each si As SolveItem In dn.SolveItems
                        If Not (Path.GetExtension(si.SourceFile.FilePath) = ".dwg") Then Continue For
                        ' DoEvents lets pending window messages run between drawings, so the
                        ' progress meter can repaint during the long loop.
                        System.Windows.Forms.Application.DoEvents()
                        pm.MeterProgress()
                        ' Each item is solved without mirroring and then logged in the
                        ' garberen.s3db database beside the garberen file. An exception from any
                        ' item ends the loop, and the remaining items are not solved.
                        SolveOptionSet(dn.GarbeRenFile.FullName, si, acadproj)
                        'Add New Solved drawing to the Solve Log'
                        GarbeRenSQL.AddSolveLogItem(dn.GarbeRenFile.Directory.FullName & "\garberen.s3db", si)


                    Next
                Catch ex As Exception

                End Try

                pm.Stop()
                System.Windows.Forms.Application.RemoveMessageFilter(filter)
            Else
                Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "GarbeRen job Failed: No active project." & vbCrLf)
            End If


        Catch ex As Exception
            ' Errors outside the solve loop, such as in setting the project, are shown in a
            ' message box rather than the editor.
            MsgBox(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Writes a DSD file for the given sheets and format, fixes its sheet paths, and publishes it
    ''' with a progress dialog. One copy is requested, and the output goes to plotFile.
    ''' </summary>
    Sub Publish(ByVal dsdFile As String, ByVal dsdColl As DsdEntryCollection, ByVal plotFile As String, ByVal shType As SheetType)
        Dim dsdData As New Autodesk.AutoCAD.PlottingServices.DsdData
        dsdData.SetDsdEntryCollection(dsdColl)
        dsdData.SheetType = shType
        dsdData.NoOfCopies = 1
        dsdData.DestinationName = plotFile
        dsdData.WriteDsd(dsdFile)

        Try
            'Read back DSD file and remove relative path for source file
            Dim dwgfile As String = ""
            ' Each OriginalSheetPath line is replaced by the drawing path from the DWG= line
            ' before it, so the published sheet refers to the actual drawing instead of a relative
            ' path. Example: after 'DWG=X\A.dwg', the line becomes 'OriginalSheetPath=X\A.dwg'.
            Dim lines() As String = IO.File.ReadAllLines(dsdFile)
            For i As Integer = 0 To lines.Length - 1
                If lines(i).StartsWith("DWG=") Then
                    dwgfile = lines(i).Substring(4)
                ElseIf lines(i).StartsWith("OriginalSheetPath=") Then
                    lines(i) = "OriginalSheetPath=" & dwgfile
                End If

            Next
            IO.File.WriteAllLines(dsdFile, lines)

        Catch ex As Runtime.Exception

        End Try

        ' The progress dialog is sized to the number of DSD entries, and it is disposed once
        ' PublishDsd returns.
        Using ppdg As New PlotProgressDialog(False, dsdColl.Count, False)
            ' Publish the DWG and DSD files
            Application.Publisher.PublishDsd(dsdFile, ppdg)
        End Using
    End Sub

#End Region


End Module
