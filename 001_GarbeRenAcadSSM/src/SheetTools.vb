' Reads and edits the sheet set of the current AEC project, reaching it through the .dst file
' beside the project's .apj file, looked up among the sheet set databases already open. The lookup
' functions open the current project, walk the sheet set's components depth first through a
' matching Recursive helper, and close the project again; the walks treat subsets as branches and
' sheets as leaves. GetProjectSheets builds a model tree of subsets and sheets, optionally turning
' each sheet drawing's direct xrefs under the option sets category into solve items. The editing
' routines lock the sheet set database through LockDatabase first and unlock it when done, and
' they find each sheet set entry again with GetSheet by drawing path and layout name.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports SSMCOMP = ACSMCOMPONENTSLib
Imports System.IO
Imports Models = GarbeRen.Acad.SSM.Models
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Xml.Linq
Imports Common = GarbeRen.Common
Imports System.Windows


Public Module SheetTools

#Region "Get Sheets"

    ''' <summary>
    ''' Returns True only when a project is current, path is neither Nothing nor empty, the file is
    ''' registered in that project and its category is Sheets; every other case yields False. The
    ''' project is opened for read on each call.
    ''' </summary>
    Public Function IsProjectSheet(ByVal path As String) As Boolean
        Dim pbm = Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager
        Dim r = False
        If pbm.HasCurrentProject Then
            Dim prj = pbm.OpenProject(OpenMode.ForRead, pbm.CurrentProjectFileName.Path)
            ' The path check comes after the project open, so an empty path still opens the
            ' project but ends in False.
            If Not String.IsNullOrEmpty(path) Then
                If prj.FileBelongToProject(path) Then
                    If prj.GetFile(path).FileCategory = FileCategory.Sheets Then
                        r = True
                    End If
                End If
            End If
        End If
        Return r
    End Function

    ''' <summary>
    ''' Returns each named subset of the current project's sheet set as a flat list in depth-first
    ''' order, a parent before its children. For a set holding subset A that contains A1, followed
    ''' by subset B, the list is A, A1, B.
    ''' </summary>
    Public Function GetSubsets() As List(Of Models.SubsetModel)
        Dim subsets As New List(Of Models.SubsetModel)
        Dim m_pbm = Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager
        ' Opened for read only for the duration of the walk; it is closed again with False before
        ' returning.
        Dim m_prj = m_pbm.OpenProject(OpenMode.ForRead, m_pbm.CurrentProjectFileName.Path, True)

        Dim m_ss As New SSMCOMP.AcSmSheetSetMgr

        Dim m_db As SSMCOMP.AcSmDatabase
        ' The sheet set file is found by swapping the extension in the project path:
        ' C:\Jobs\Tower\Tower.apj maps to C:\Jobs\Tower\Tower.dst. Replace acts on every
        ' occurrence of .apj in the path, not only the ending.
        m_db = m_ss.FindOpenDatabase(Replace((m_pbm.CurrentProjectFileName.Path), ".apj", ".dst"))

        Dim m_sset As SSMCOMP.AcSmSheetSet
        m_sset = m_db.GetSheetSet

        Dim m_iter As SSMCOMP.IAcSmEnumComponent
        m_iter = m_sset.GetSheetEnumerator

        ' Reset puts the enumerator before the first component so the first Next returns it.
        m_iter.Reset()

        RecursiveGetSubsets(m_iter, subsets)

        Call m_pbm.CloseProject(m_prj, False)

        Return subsets

    End Function

    ''' <summary>
    ''' Walks one level of components until Next returns Nothing, adding a model for each named
    ''' subset and then recursing into that subset's own enumerator before moving on. Sheets are
    ''' passed over. A subset with an empty name is skipped together with everything inside it. An
    ''' AutoCAD runtime exception drops only that subset; other exception types reach the caller.
    ''' </summary>
    Public Sub RecursiveGetSubsets(ByVal iter As SSMCOMP.IAcSmEnumComponent, ByRef Subsets As List(Of Models.SubsetModel))
        Dim g_comp As SSMCOMP.IAcSmComponent = iter.Next
        Do Until g_comp Is Nothing
            Dim tn As String = g_comp.GetTypeName
            ' Components are told apart by their type name string, since the enumerator hands back
            ' the general component interface.
            If tn = "AcSmSubset" Then
                Try
                    Dim m_ss As SSMCOMP.AcSmSubset = g_comp
                    If m_ss.GetName.Equals(String.Empty) = False Then
                        Dim ss_model = New Models.SubsetModel(m_ss)
                        Subsets.Add(ss_model)
                        Dim m_iter2 As SSMCOMP.IAcSmEnumComponent
                        m_iter2 = m_ss.GetSheetEnumerator
                        RecursiveGetSubsets(m_iter2, Subsets)
                    End If
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
            End If

            g_comp = iter.Next
        Loop
    End Sub

    ''' <summary>
    ''' Builds the model tree for the whole sheet set. The returned model is a wrapper whose single
    ''' child is named after the sheet set; all subsets and sheets hang below that child. xdoc is
    ''' the option set XML used to resolve codes found in xref paths, and IncludeXrefs decides
    ''' whether sheet drawings are opened for that at all.
    ''' </summary>
    Public Function GetProjectSheets(ByVal xdoc As XDocument, ByVal IncludeXrefs As Boolean) As Models.SubsetModel
        Dim ss_out = New Models.SubsetModel
        Dim m_pbm = Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager
        Dim m_prj = m_pbm.OpenProject(OpenMode.ForRead, m_pbm.CurrentProjectFileName.Path, True)

        Dim m_ss As New SSMCOMP.AcSmSheetSetMgr

        Dim m_db As SSMCOMP.AcSmDatabase
        m_db = m_ss.FindOpenDatabase(Replace((m_pbm.CurrentProjectFileName.Path), ".apj", ".dst"))

        Dim m_sset As SSMCOMP.AcSmSheetSet
        m_sset = m_db.GetSheetSet

        Dim m_iter As SSMCOMP.IAcSmEnumComponent
        m_iter = m_sset.GetSheetEnumerator

        Dim ss_main = New Models.SubsetModel
        ss_main.Name = m_db.GetSheetSet.GetName
        ss_out.Subsets.Add(ss_main)

        ' The meter limit is the project's own sheet count, while RecursiveGetSheets advances it
        ' once per sheet component met in the sheet set, so the two totals need not agree.
        Dim sheets = m_prj.GetSheets(False)
        Dim pm = New ProgressMeter
        pm.Start("Analyzing " & sheets.Count.ToString & " Sheets")
        pm.SetLimit(sheets.Count)
        RecursiveGetSheets(xdoc, m_iter, ss_main, m_prj, IncludeXrefs, pm)
        pm.Stop()

        Call m_pbm.CloseProject(m_prj, False)

        Return ss_out

    End Function
    ''' <summary>
    ''' Depth-first walk that mirrors RecursiveGetSubsets for subsets, but also turns each sheet
    ''' component into a SheetModel under the current subset model ss. A sheet is kept only when its
    ''' layout file exists, belongs to prj, is not a category entry, and has a non-empty number and
    ''' name. Runtime exceptions are caught per subset, per sheet and around the xref read, so one
    ''' bad entry does not stop the walk.
    ''' </summary>
    Public Sub RecursiveGetSheets(ByVal xdoc As XDocument, ByVal iter As SSMCOMP.IAcSmEnumComponent, ByVal ss As Models.SubsetModel, ByVal prj As Autodesk.Aec.Project.Project, ByVal IncludeXrefs As Boolean, ByVal pm As ProgressMeter)
        Dim g_comp As SSMCOMP.IAcSmComponent = iter.Next
        Do Until g_comp Is Nothing
            Dim tn As String = g_comp.GetTypeName
            If tn = "AcSmSubset" Then
                Try
                    Dim subset As SSMCOMP.AcSmSubset = g_comp
                    If subset.GetName.Equals(String.Empty) = False Then
                        Dim ss_model = New Models.SubsetModel(subset)
                        ss.Subsets.Add(ss_model)
                        Dim m_iter2 As SSMCOMP.IAcSmEnumComponent
                        m_iter2 = subset.GetSheetEnumerator
                        RecursiveGetSheets(xdoc, m_iter2, ss_model, prj, IncludeXrefs, pm)
                    End If
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
            ElseIf tn = "AcSmSheet" Then
                ' Progress is counted before any check, so skipped and failing sheets advance the
                ' meter too.
                pm.MeterProgress()
                Try
                    Dim sheet As SSMCOMP.AcSmSheet = g_comp
                    Dim lfp = sheet.GetLayout.GetFileName
                    ' The file must both exist on disk and be registered in the project; files
                    ' missing from disk fall to the Else branch, which stays silent for them.
                    If IO.File.Exists(lfp) AndAlso prj.FileBelongToProject(lfp) Then
                        Dim pf = prj.GetFile(sheet.GetLayout.GetFileName)
                        'Skip categories and sheets without a number or name, so that no
                        'sheet with just a category is created when there are errors retrieving
                        'the name/number etc. This also accounts for all folders with a dash in them
                        'and the creation of an EMPTY sheet when clicking on the 'Category'.

                        Try
                            If pf.IsCategory = False And Not String.IsNullOrEmpty(sheet.GetNumber) And Not String.IsNullOrEmpty(sheet.GetName) Then

                                Dim sheet_model = New Models.SheetModel(sheet)
                                ' The sheet is added before its drawing is read, so an exception
                                ' caught below keeps the sheet with whatever solve items were
                                ' added up to that point.
                                sheet_model.IsExpanded = False
                                ss.Sheets.Add(sheet_model)
                                If IncludeXrefs Then
                                    ' The drawing is read into a side database with no document,
                                    ' opened for read with sharing for all; Using disposes both
                                    ' the database and the transaction.
                                    Using m_db = New Database(False, True)
                                        m_db.ReadDwgFile(pf.DrawingFullPath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                                        Using m_tr As Transaction = m_db.TransactionManager.StartTransaction
                                            ' Node 0 of the host xref graph is the host drawing
                                            ' itself, so the loop starts at 1; only xrefs attached
                                            ' directly to the sheet are considered, nested ones
                                            ' are skipped.
                                            Dim xgraph As XrefGraph = m_db.GetHostDwgXrefGraph(True)
                                            Dim i As Integer
                                            For i = 1 To xgraph.NumNodes - 1
                                                Dim xgn As XrefGraphNode = xgraph.GetXrefNode(i)
                                                If Not xgn.IsNested Then
                                                    Dim btr As BlockTableRecord = m_tr.GetObject(xgn.BlockTableRecordId, OpenMode.ForRead)
                                                    Dim xp As String = btr.PathName
                                                    ' Only xrefs whose stored path runs through the
                                                    ' option sets category folder become solve items.
                                                    ' Taking OptionSetsCategory as Cat, a path
                                                    ' ..\..\Cat\A1\Plan-A1.dwg is traced through the
                                                    ' steps below.
                                                    If xp.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\") >= 0 Then
                                                        ' TrimStart removes every leading dot and backslash,
                                                        ' so the example becomes Cat\A1\Plan-A1.dwg before
                                                        ' the category lookup uses it.
                                                        xp = xp.TrimStart("."c, "\"c)
                                                        Dim fcategory As FileCategory = prj.GetCategory(xp)
                                                        ' HOPEFULLY we are only working with OptionSets right now
                                                        xp = xp.Substring(xp.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\", 0))
                                                        ' Starting the substring at Cat\ and removing that
                                                        ' text leaves A1\Plan-A1.dwg, whose first segment A1
                                                        ' becomes the option set code.
                                                        xp = Replace(xp, GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\", "")
                                                        Dim path_parts As String() = xp.Split("\")
                                                        ' Split always returns at least one element, so
                                                        ' path_parts(0) never fails. If no backslash
                                                        ' remains, the whole remainder is used as the code.
                                                        Dim optSetCode As String = path_parts(0)
                                                        Dim ost As New GarbeRen.Common.Models.OptSet
                                                        ost.Code = optSetCode
                                                        ' The code is looked up in xdoc; when Nothing comes
                                                        ' back, a bare OptSet carrying only the code is used
                                                        ' so the solve item still records it.
                                                        ost = GarbeRen.Common.GarbeRenXml.GetOptSet(xdoc, ost, True)
                                                        If ost Is Nothing Then
                                                            ost = New GarbeRen.Common.Models.OptSet
                                                            ost.Code = optSetCode
                                                        End If
                                                        '----------------------------------
                                                        '-Use a relative path
                                                        '-for the Rendering folder for solved
                                                        '-items
                                                        '-----------------------------------
                                                        Dim fname = Path.GetFileNameWithoutExtension(xp)
                                                        ' The relative path is asked for with the already
                                                        ' shortened xp. If it came back as A1\Plan-A1.dwg,
                                                        ' removing the file name and trailing backslash
                                                        ' leaves A1, and the category string is prefixed to
                                                        ' it. Replace removes every occurrence of the file
                                                        ' name, not only the last segment.
                                                        Dim rpath = prj.GetCategoryRelativePath(xp)

                                                        rpath = rpath.Replace(Path.GetFileName(xp), "")
                                                        rpath = rpath.TrimEnd("\")
                                                        rpath = prj.GetCategoryString(fcategory) & "\" & rpath
                                                        Dim file_model = New GarbeRen.Common.Models.FileModel(fname, rpath,
                                                                                                     xp, CInt(fcategory), False)

                                                        ' Only the option set and the file model are filled;
                                                        ' the other two SolveItem arguments stay Nothing.
                                                        Dim si_model = New GarbeRen.Common.Models.SolveItem(ost, Nothing, file_model, Nothing)
                                                        sheet_model.SolveItems.Add(si_model)

                                                    End If
                                                End If
                                            Next i

                                        End Using
                                    End Using
                                End If
                            End If

                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        End Try
                    Else
                        ' Reached when the file is missing or outside the project; the message
                        ' appears only for a file that exists but is not registered in the
                        ' project.
                        If IO.File.Exists(lfp) AndAlso prj.FileBelongToProject(lfp) = False Then
                            MessageBox.Show("Warning: XML for sheet file " & lfp & " is missing.", "GarbeRen Quick Sheets", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        End If
                    End If

                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
            End If
            g_comp = iter.Next
        Loop
    End Sub

    ''' <summary>
    ''' Finds the sheet set entry for a sheet model by opening the current project and sheet set the
    ''' way GetSubsets does, then searching depth first. Returns Nothing when no entry matches.
    ''' </summary>
    Public Function GetSheet(ByVal sm As Models.SheetModel) As SSMCOMP.IAcSmSheet
        Dim pbm = Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager
        Dim prj = pbm.OpenProject(OpenMode.ForRead, pbm.CurrentProjectFileName.Path, True)

        Dim m_ss As New SSMCOMP.AcSmSheetSetMgr

        Dim m_db As SSMCOMP.AcSmDatabase
        m_db = m_ss.FindOpenDatabase(Replace((pbm.CurrentProjectFileName.Path), ".apj", ".dst"))

        Dim m_sset As SSMCOMP.AcSmSheetSet
        m_sset = m_db.GetSheetSet

        Dim m_iter As SSMCOMP.IAcSmEnumComponent
        m_iter = m_sset.GetSheetEnumerator

        Dim sheet As SSMCOMP.AcSmSheet

        sheet = RecursiveGetSheet(sm, m_iter)
        Call pbm.CloseProject(prj, False)

        Return sheet

    End Function

    ''' <summary>
    ''' Returns the first sheet, in depth-first order, whose layout file path equals sm.FilePath and
    ''' whose layout name equals sm.LayoutName; both comparisons are exact, case-sensitive string
    ''' matches. Sheets inside subsets with empty names are never reached.
    ''' </summary>
    Public Function RecursiveGetSheet(ByVal sm As Models.SheetModel, ByVal iter As SSMCOMP.IAcSmEnumComponent) As SSMCOMP.AcSmSheet
        Dim g_comp As SSMCOMP.IAcSmComponent = iter.Next
        Do Until g_comp Is Nothing
            Dim tn As String = g_comp.GetTypeName
            If tn = "AcSmSubset" Then
                Try
                    Dim m_ss As SSMCOMP.AcSmSubset = g_comp
                    If m_ss.GetName.Equals(String.Empty) = False Then
                        Dim m_iter2 As SSMCOMP.IAcSmEnumComponent
                        m_iter2 = m_ss.GetSheetEnumerator
                        Dim sheet = RecursiveGetSheet(sm, m_iter2)
                        ' A subset holding no match returns Nothing, so the search moves on to the
                        ' next sibling instead of stopping.
                        If sheet IsNot Nothing Then
                            Return sheet
                        End If
                    End If
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
            ElseIf tn = "AcSmSheet" Then
                ' This branch has no Try of its own: a runtime exception here leaves this level
                ' and is caught by the enclosing subset's Try one level up, which skips the rest
                ' of that subset, or reaches GetSheet at the top level.
                Dim sheet As SSMCOMP.AcSmSheet = g_comp
                If sheet.GetLayout.GetFileName = sm.FilePath AndAlso sm.LayoutName = sheet.GetLayout.GetName Then
                    Return sheet
                End If
            End If

            g_comp = iter.Next
        Loop
        Return Nothing
    End Function

#End Region

#Region "Get SubSets"

    ''' <summary>
    ''' Finds the subset whose object handle equals sm.Handle, opening and closing the project the
    ''' same way as GetSheet. Returns Nothing when no subset matches.
    ''' </summary>
    Public Function GetSubset(ByVal sm As Models.SubsetModel) As SSMCOMP.IAcSmSubset
        Dim pbm = Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager
        Dim prj = pbm.OpenProject(OpenMode.ForRead, pbm.CurrentProjectFileName.Path, True)

        Dim m_ss As New SSMCOMP.AcSmSheetSetMgr

        Dim m_db As SSMCOMP.AcSmDatabase
        m_db = m_ss.FindOpenDatabase(Replace((pbm.CurrentProjectFileName.Path), ".apj", ".dst"))

        Dim m_sset As SSMCOMP.AcSmSheetSet
        m_sset = m_db.GetSheetSet

        Dim m_iter As SSMCOMP.IAcSmEnumComponent
        m_iter = m_sset.GetSheetEnumerator

        Dim ss As SSMCOMP.AcSmSubset

        ss = RecursiveGetSubset(sm, m_iter)
        Call pbm.CloseProject(prj, False)

        Return ss

    End Function

    ''' <summary>
    ''' Unlike the other walks, subsets are searched whatever their name. A subset is tested before
    ''' its children, so the first handle match in depth-first order is returned.
    ''' </summary>
    Public Function RecursiveGetSubset(ByVal sm As Models.SubsetModel, ByVal iter As SSMCOMP.IAcSmEnumComponent) As SSMCOMP.AcSmSubset
        Dim g_comp As SSMCOMP.IAcSmComponent = iter.Next
        Do Until g_comp Is Nothing
            Dim tn As String = g_comp.GetTypeName
            If tn = "AcSmSubset" Then
                Try
                    Dim m_ss As SSMCOMP.AcSmSubset = g_comp
                    If m_ss.GetObjectId.GetHandle = sm.Handle Then
                        Return m_ss
                    Else
                        Dim m_iter2 As SSMCOMP.IAcSmEnumComponent
                        m_iter2 = m_ss.GetSheetEnumerator
                        m_ss = RecursiveGetSubset(sm, m_iter2)
                        If m_ss IsNot Nothing Then
                            Return m_ss
                        End If
                    End If
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
            End If

            g_comp = iter.Next
        Loop
        Return Nothing
    End Function

#End Region

#Region "Modify Sheets"


    ''' <summary>
    ''' Replaces option set codes in sheet drawings and in their sheet set view titles. FindOptSets
    ''' and ReplaceOptSets are paired by index, so ReplaceOptSets needs at least as many entries as
    ''' FindOptSets. For each sheet the drawing is edited through its open document or a side
    ''' database read from disk, then saved; afterwards the sheet's views in the sheet set are
    ''' retitled.
    ''' </summary>
    Public Sub FindeReplaceSheetOptSet(ByVal FindOptSets As List(Of GarbeRen.Common.Models.OptSet), ByVal ReplaceOptSets As List(Of GarbeRen.Common.Models.OptSet), ByVal shts As List(Of Models.SheetModel))
        Dim pbm = Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager
        Dim prj = pbm.OpenProject(OpenMode.ForRead, pbm.CurrentProjectFileName.Path, True)

        Dim m_ss As New SSMCOMP.AcSmSheetSetMgr

        Dim m_db As SSMCOMP.AcSmDatabase
        m_db = m_ss.FindOpenDatabase(Replace((pbm.CurrentProjectFileName.Path), ".apj", ".dst"))

        ' LockDatabase returns False when the sheet set is already locked, even locally, so the
        ' whole edit is refused then.
        If LockDatabase(m_db, True) Then

            For Each shtm In shts
                ' Codes whose xref rename failed in this drawing are collected here, one list per
                ' sheet, so the later sheet view pass leaves their titles alone.
                Dim unreplacedOptSets = New List(Of GarbeRen.Common.Models.OptSet)
                Dim m_db2 As New Database(False, True)
                Dim m_doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                Dim m_doclock As DocumentLock = Nothing
                Dim hasdocopen As Boolean = False
                Dim docmgr = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager
                For Each doc As Document In docmgr
                    ' A drawing open in the editor is matched by exact file name string; such a
                    ' drawing is edited through its document instead of being read from disk a
                    ' second time.
                    If doc.Database.Filename = shtm.FilePath Then
                        hasdocopen = True
                        m_db2 = doc.Database
                        m_doc = doc
                        Exit For
                    End If
                Next

                If hasdocopen Then
                    ' The document is made active and locked before its database is changed; the
                    ' database used is the working database taken after the switch.
                    docmgr.MdiActiveDocument = m_doc
                    m_doclock = m_doc.LockDocument
                    m_db2 = HostApplicationServices.WorkingDatabase
                Else
                    ' A closed drawing is read into the side database created above, sharing the
                    ' file for read and write.
                    m_db2.ReadDwgFile(shtm.FilePath, IO.FileShare.ReadWrite, False, "")
                End If

                Dim reloadids = New ObjectIdCollection

                Dim m_tr = m_db2.TransactionManager.StartTransaction

                'File handling Xref nodes
                Dim xgraph As XrefGraph = m_db2.GetHostDwgXrefGraph(True)
                Dim m_bt As BlockTable = CType(m_tr.GetObject(m_db2.BlockTableId, OpenMode.ForWrite), BlockTable)
                For i As Integer = 0 To FindOptSets.Count - 1
                    Dim renameFailed As Boolean = False
                    Dim fcode As String = FindOptSets(i).Code
                    Dim rcode As String = ReplaceOptSets(i).Code
                    ' Node 0 is the host drawing, so only xref nodes from 1 up are visited, and
                    ' nested xrefs are left alone.
                    For j As Integer = 1 To xgraph.NumNodes - 1
                        Dim xgn As XrefGraphNode = xgraph.GetXrefNode(j)
                        If Not xgn.IsNested Then
                            Dim btr As BlockTableRecord = m_tr.GetObject(xgn.BlockTableRecordId, OpenMode.ForWrite)
                            Try
                                ' A name qualifies only when its last "-code" occurrence ends the
                                ' name. With fcode A1 and rcode B2, Plan-A1 becomes Plan-B2, while
                                ' Plan-A10 is skipped because the text from its last -A1 is -A10.
                                ' Replace then swaps every -A1 in the name, not only the final
                                ' one.
                                If btr.Name.Contains("-" & fcode) Then
                                    If btr.Name.Substring(btr.Name.LastIndexOf("-" & fcode)) = "-" & fcode Then
                                        btr.Name = btr.Name.Replace("-" & fcode, "-" & rcode)
                                        ' The path changes in two places, the code as a folder
                                        ' segment and the code before .dwg, so ..\A1\Plan-A1.dwg
                                        ' becomes ..\B2\Plan-B2.dwg. Renamed xrefs are collected
                                        ' for reloading.
                                        btr.PathName = btr.PathName.Replace("\" & fcode & "\", "\" & rcode & "\")
                                        btr.PathName = btr.PathName.Replace("-" & fcode & ".dwg", "-" & rcode & ".dwg")
                                        reloadids.Add(btr.Id)
                                    End If
                                End If
                            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                ' A failed xref rename marks this code as not replaced. Layers and
                                ' views for this code are then skipped, and its sheet set view
                                ' titles are skipped later through unreplacedOptSets. Other xrefs in
                                ' the loop are still processed.
                                renameFailed = True
                                unreplacedOptSets.Add(FindOptSets(i))
                            End Try
                        End If
                    Next
                    ' Skips the layer and view renames for this code only; the next code pair is
                    ' still processed.
                    If renameFailed Then Continue For

                    'Check Layers
                    Dim m_lt As LayerTable = m_tr.GetObject(m_db2.LayerTableId, OpenMode.ForRead)
                    For Each ltr_id As ObjectId In m_lt
                        Dim ltr As LayerTableRecord = m_tr.GetObject(ltr_id, OpenMode.ForRead)
                        ' Dependent layers come from xrefs, so only the drawing's own layers are
                        ' renamed; the length test rules out names no longer than the code.
                        If Not ltr.IsDependent And ltr.Name.Length > fcode.Length Then
                            If ltr.Name.Contains("-" & fcode) Then
                                If ltr.Name.Substring(ltr.Name.LastIndexOf("-" & fcode)) = "-" & fcode Then
                                    Try
                                        ' The record is reopened for write through the transaction
                                        ' before the rename; a runtime failure leaves that layer's
                                        ' name as it was.
                                        m_tr.GetObject(ltr_id, OpenMode.ForWrite)
                                        ltr.Name = ltr.Name.Replace("-" & fcode, "-" & rcode)
                                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    End Try
                                Else
                                    ' A name where the code is followed by a space and bracket,
                                    ' such as Walls-A1 (2), has only that pattern replaced, giving
                                    ' Walls-B2 (2); other names containing the code are left
                                    ' unchanged by Replace.
                                    Try
                                        m_tr.GetObject(ltr_id, OpenMode.ForWrite)
                                        ltr.Name = ltr.Name.Replace("-" & fcode & " (", "-" & rcode & " (")
                                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    End Try
                                End If
                            End If
                        End If
                    Next

                    'Check Views
                    Dim m_vt As ViewTable = m_tr.GetObject(m_db2.ViewTableId, OpenMode.ForRead)
                    For Each vt_id As ObjectId In m_vt
                        Dim view_tr As ViewTableRecord = m_tr.GetObject(vt_id, OpenMode.ForRead)
                        ' Views use the same end-of-name rule as layers; here the other accepted
                        ' form has no space before the bracket, as in Elev-A1(2).
                        If view_tr.Name.Length > fcode.Length Then
                            If view_tr.Name.Contains("-" & fcode) Then
                                Try
                                    If view_tr.Name.Contains("-" & fcode) Then
                                        If view_tr.Name.Substring(view_tr.Name.LastIndexOf("-" & fcode)) = "-" & fcode Then
                                            Try
                                                m_tr.GetObject(view_tr.ObjectId, OpenMode.ForWrite)
                                                view_tr.Name = view_tr.Name.Replace("-" & fcode, "-" & rcode)
                                            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                            End Try
                                        Else
                                            Try
                                                m_tr.GetObject(view_tr.ObjectId, OpenMode.ForWrite)
                                                view_tr.Name = view_tr.Name.Replace("-" & fcode & "(", "-" & rcode & "(")
                                            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                            End Try
                                        End If
                                    End If
                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                End Try
                            End If
                        End If
                    Next
                Next

                ' Only a drawing open in the editor gets its changed xrefs reloaded, before the
                ' commit.
                If hasdocopen And reloadids.Count > 0 Then
                    docmgr.MdiActiveDocument.Database.ReloadXrefs(reloadids)
                End If
                m_tr.Commit()

                If hasdocopen Then
                    ' An open drawing is saved through its document and then unlocked; a drawing
                    ' read from disk is written back over its own file in the AC1027 format and
                    ' its side database disposed.
                    Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.Save()
                    m_doclock.Dispose()
                Else
                    m_db2.SaveAs(m_db2.Filename, DwgVersion.AC1027)
                    m_db2.Dispose()
                End If

                ' The sheet set entry is found again by file path and layout name after the
                ' drawing has been saved.
                Dim sheet = CType(GetSheet(shtm), SSMCOMP.AcSmSheet)
                Dim shtview As SSMCOMP.AcSmSheetViews = sheet.GetSheetViews
                If shtview IsNot Nothing Then
                    Dim cmp_enum As SSMCOMP.IAcSmEnumSheetView = shtview.GetEnumerator
                    Dim view = cmp_enum.Next
                    Do Until view Is Nothing
                        Try
                            Dim m_view As SSMCOMP.AcSmSheetView = view
                            For os_index As Integer = 0 To FindOptSets.Count - 1
                                Dim fcode As String = FindOptSets(os_index).Code
                                Dim rcode As String = ReplaceOptSets(os_index).Code
                                ' Codes whose xref rename failed in this drawing are skipped for
                                ' the titles too, so view titles keep matching the drawing.
                                If (From ost In unreplacedOptSets Where ost.Code = fcode).Count > 0 Then Continue For
                                If m_view.GetTitle.Length > fcode.Length Then
                                    If m_view.GetTitle.Contains("-" & fcode) Then
                                        Try
                                            If m_view.GetTitle.Contains("-" & fcode) Then
                                                If m_view.GetTitle.Substring(m_view.GetTitle.LastIndexOf("-" & fcode)) = "-" & fcode Then
                                                    Try
                                                        ' Name and title are both derived from the current
                                                        ' title, which is still the old one when SetTitle
                                                        ' computes its value, so Plan-A1 gives Plan-B2 for
                                                        ' both and any separate view name is overwritten.
                                                        m_view.SetName(m_view.GetTitle.Replace("-" & fcode, "-" & rcode))
                                                        m_view.SetTitle(m_view.GetTitle.Replace("-" & fcode, "-" & rcode))
                                                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                    End Try

                                                Else
                                                    Try
                                                        ' As with layers and views, the bracket form changes
                                                        ' only the "-code(" occurrence, as in Plan-A1(2)
                                                        ' becoming Plan-B2(2).
                                                        m_view.SetName(m_view.GetTitle.Replace("-" & fcode & "(", "-" & rcode & "("))
                                                        m_view.SetTitle(m_view.GetTitle.Replace("-" & fcode & "(", "-" & rcode & "("))
                                                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                    End Try
                                                End If
                                            End If
                                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                        End Try
                                    End If
                                End If
                            Next
                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        End Try
                        view = cmp_enum.Next
                    Loop
                End If
            Next

            ' The lock taken above is released once all sheets are done; the return value is not
            ' checked.
            Call LockDatabase(m_db, False)
        Else
            MessageBox.Show("Unable to lock Sheet Set for editing.", "Could not lock.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If

    End Sub

    ''' <summary>
    ''' Copies each listed sheet's drawing into a target location and adds the copy as a new sheet,
    ''' either to the subset ssPaste or, when ssPaste is Nothing, to the sheet set root. The copy
    ''' keeps the source number and title, and its layout is renamed to the new file name. Per-sheet
    ''' problems end with a message and the loop moves on; nothing happens when the sheet set cannot
    ''' be locked.
    ''' </summary>
    Public Sub PasteSheets(ByVal ssPaste As SSMCOMP.AcSmSubset, ByVal shts As List(Of Models.SheetModel))
        Dim pbm = Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager
        Dim prj = pbm.OpenProject(OpenMode.ForRead, pbm.CurrentProjectFileName.Path, True)

        Dim m_ss As New SSMCOMP.AcSmSheetSetMgr

        Dim m_db As SSMCOMP.AcSmDatabase
        m_db = m_ss.FindOpenDatabase(Replace((pbm.CurrentProjectFileName.Path), ".apj", ".dst"))

        If LockDatabase(m_db, True) Then
            For Each shtm In shts
                Try
                    'Verify the source file and layout exist
                    Dim fi = New FileInfo(shtm.FilePath)
                    ' A missing source file or layout is reported and that sheet skipped; Continue
                    ' For inside the Using blocks still disposes the transaction and the side
                    ' database.
                    If fi.Exists = False Then
                        MessageBox.Show("Source file missing. " & fi.FullName, "File missing", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Continue For
                    End If
                    Using m_sdb = New Database(False, True)
                        m_sdb.ReadDwgFile(fi.FullName, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                        Using m_tr = m_sdb.TransactionManager.StartTransaction
                            Dim lyts = CType(m_tr.GetObject(m_sdb.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
                            If lyts.Contains(shtm.LayoutName) = False Then
                                MessageBox.Show("Source layout missing. " & shtm.LayoutName, "Layout missing", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                Continue For
                            End If
                        End Using
                    End Using

                    Dim newShtM = New Models.SheetModel
                    newShtM.SheetNumber = shtm.SheetNumber
                    newShtM.SheetTitle = shtm.SheetTitle
                    newShtM.SheetName = shtm.SheetName
                    ' The new sheet name and layout name both come from the source file name
                    ' without extension, not from the source layout name.
                    newShtM.Name = Path.GetFileNameWithoutExtension(fi.FullName)
                    newShtM.LayoutName = newShtM.Name

                    Dim targetDwg As FileInfo
                    If ssPaste Is Nothing Then
                        ' The target file keeps the source file name inside the new sheet location
                        ' of the chosen parent.
                        targetDwg = New FileInfo(m_db.GetSheetSet.GetNewSheetLocation.GetFileName & "\" & fi.Name)
                    Else
                        targetDwg = New FileInfo(ssPaste.GetNewSheetLocation.GetFileName & "\" & fi.Name)
                    End If
                    If targetDwg.Exists Then
                        ' On a name clash the first free numbered name is taken: if A101.dwg and
                        ' A101(1).dwg both exist, the copy becomes A101(2).dwg, the title gets (2)
                        ' appended and the sheet name is rebuilt as number, space, title. Without
                        ' a clash the source sheet name is kept as is.
                        For i As Integer = 1 To Integer.MaxValue
                            Dim nfi As String = targetDwg.Directory.FullName & "\" & Path.GetFileNameWithoutExtension(targetDwg.FullName) & "(" & i & ").dwg"
                            If File.Exists(nfi) = False Then
                                newShtM.SheetTitle = shtm.SheetTitle & "(" & i & ")"
                                newShtM.SheetName = newShtM.SheetNumber & " " & newShtM.SheetTitle
                                newShtM.Name = Path.GetFileNameWithoutExtension(nfi)
                                newShtM.LayoutName = newShtM.Name
                                targetDwg = New FileInfo(nfi)
                                Exit For
                            End If
                        Next
                    End If

                    Dim newsheet As SSMCOMP.AcSmSheet = Nothing

                    Dim targetpath As String = ""
                    If ssPaste Is Nothing Then
                        targetpath = m_db.GetSheetSet.GetNewSheetLocation.GetFileName
                    Else
                        targetpath = ssPaste.GetNewSheetLocation.GetFileName
                    End If

                    Dim addsheet = False

                    Dim pf = prj.GetFile(shtm.FilePath)
                    ' The project copies the file by its category relative name into the target
                    ' folder under the new name; the copied drawing is then read at targetDwg.
                    ' When the copy reports failure nothing is added for this sheet.
                    If prj.CopyFile(pf.Category & "\" & pf.FileName, targetpath & "\" & newShtM.Name, newShtM.Name, True) Then

                        'determine if layout needs to be changed
                        Using tsdb = New Database(False, True)
                            tsdb.ReadDwgFile(targetDwg.FullName, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                            Using tr = tsdb.TransactionManager.StartTransaction
                                Dim lyts = CType(tr.GetObject(tsdb.LayoutDictionaryId, OpenMode.ForWrite), DBDictionary)
                                ' The layout is looked up by the source layout name in the copy;
                                ' only when found is it renamed and the sheet imported. The copy
                                ' is written back in AC1027 format either way.
                                If lyts.Contains(shtm.LayoutName) Then
                                    Dim lyt = tr.GetObject(lyts.GetAt(shtm.LayoutName), OpenMode.ForWrite)
                                    CType(lyt, Layout).LayoutName = newShtM.LayoutName
                                    addsheet = True
                                End If
                                tr.Commit()
                            End Using
                            tsdb.SaveAs(targetDwg.FullName, DwgVersion.AC1027)
                        End Using

                        If addsheet Then
                            Dim layRef As SSMCOMP.AcSmAcDbLayoutReference = New SSMCOMP.AcSmAcDbLayoutReference
                            ' The source sheet is looked up so the new one can be placed right
                            ' after it when they share a parent.
                            Dim prev_Sheet As SSMCOMP.IAcSmSheet = GetSheet(shtm)
                            'Add the new sheet to the sheet set
                            If ssPaste Is Nothing Then
                                layRef.InitNew(m_db.GetSheetSet)
                                layRef.SetFileName(targetDwg.FullName)
                                layRef.SetName(newShtM.Name)
                                newsheet = m_db.GetSheetSet.ImportSheet(layRef)
                                newsheet.SetNumber(newShtM.SheetNumber)
                                newsheet.SetTitle(newShtM.SheetTitle)

                                ' At the root the copy follows the source sheet only if the source
                                ' also sits at the root; when the source is in a subset, Nothing
                                ' is passed as the position.
                                If prev_Sheet.GetOwner.GetTypeName = "AcSmSubset" Then
                                    m_db.GetSheetSet.InsertComponentAfter(newsheet, Nothing)
                                Else
                                    m_db.GetSheetSet.InsertComponentAfter(newsheet, prev_Sheet)
                                End If

                            Else
                                layRef.InitNew(ssPaste)
                                layRef.SetFileName(targetDwg.FullName)
                                layRef.SetName(newShtM.Name)
                                newsheet = ssPaste.ImportSheet(layRef)
                                newsheet.SetNumber(newShtM.SheetNumber)
                                newsheet.SetTitle(newShtM.SheetTitle)
                                ' In a subset the copy follows the source only when the source's
                                ' owner has the same handle as ssPaste; otherwise Nothing is
                                ' passed as the position.
                                If (prev_Sheet.GetOwner.GetTypeName = "AcSmSubset") Then
                                    If prev_Sheet.GetOwner.GetObjectId.GetHandle = ssPaste.GetObjectId.GetHandle Then
                                        ssPaste.InsertComponentAfter(newsheet, prev_Sheet)
                                    Else
                                        ssPaste.InsertComponentAfter(newsheet, Nothing)
                                    End If
                                Else
                                    ssPaste.InsertComponentAfter(newsheet, Nothing)
                                End If
                            End If
                        End If

                    End If

                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    ' A runtime exception for one sheet is shown and the loop continues with the
                    ' next sheet.
                    MsgBox(ex.Message)
                End Try
            Next
            Call LockDatabase(m_db, False)
        Else
            MessageBox.Show("Unable to lock Sheet Set for editing.", "Could not lock.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Removes each listed sheet from the project and then from its parent in the sheet set, under
    ''' the sheet set lock. Sheets whose file is not registered in the project are skipped without a
    ''' message.
    ''' </summary>
    Public Sub DeleteSheets(ByVal DelSheets As List(Of Models.SheetModel))
        Dim pbm = Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager
        Dim prj = pbm.OpenProject(OpenMode.ForRead, pbm.CurrentProjectFileName.Path, True)

        Dim m_ss As New SSMCOMP.AcSmSheetSetMgr

        Dim m_db As SSMCOMP.AcSmDatabase
        m_db = m_ss.FindOpenDatabase(Replace((pbm.CurrentProjectFileName.Path), ".apj", ".dst"))

        If LockDatabase(m_db, True) Then

            For Each shtm In DelSheets
                If prj.FileBelongToProject(shtm.FilePath) Then
                    Dim pf As ProjectFile = prj.GetFile(shtm.FilePath)
                    ' The project removal comes first; if it fails, the sheet set is left
                    ' untouched and a message names the sheet. If it succeeds but the sheet set
                    ' step throws, the exception text is shown and the project removal stays in
                    ' place.
                    If prj.RemoveSheet(pf.Category, pf.Name) Then
                        Try
                            Dim sheet As SSMCOMP.AcSmSheet = CType(GetSheet(shtm), SSMCOMP.AcSmSheet)
                            Dim owner As SSMCOMP.IAcSmComponent = CType(sheet.GetOwner, SSMCOMP.IAcSmComponent)
                            ' A sheet's owner is either a subset or the sheet set itself, each
                            ' with its own RemoveSheet, so the owner is cast according to its type
                            ' name.
                            If owner.GetTypeName = "AcSmSubset" Then
                                Dim ownerSubset As SSMCOMP.IAcSmSubset = CType(sheet.GetOwner, SSMCOMP.IAcSmSubset)
                                ownerSubset.RemoveSheet(sheet)
                            Else
                                Dim ownerSheetSet As SSMCOMP.AcSmSheetSet = CType(owner, SSMCOMP.AcSmSheetSet)
                                ownerSheetSet.RemoveSheet(sheet)
                            End If
                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                            MsgBox(ex.Message)
                        End Try
                    Else
                        MessageBox.Show("Cannot delete '" & shtm.SheetName & "' .", "Cannot delete sheet.", MessageBoxButton.OK, MessageBoxImage.Information)
                    End If
                End If
            Next
            Call LockDatabase(m_db, False)
        Else
            MessageBox.Show("Unable to lock Sheet Set for editing.", "Could not lock.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Locks or unlocks the sheet set database and reports whether it acted. A lock is taken only
    ''' when the database is currently unlocked, and an unlock happens only when it is locked
    ''' locally; any other state returns False. A lock request on a database already locked, even
    ''' locally, therefore fails, and callers then refuse to edit.
    ''' </summary>
    Private Function LockDatabase(ByRef ssdb As SSMCOMP.AcSmDatabase, ByVal lockFlag As Boolean) As Boolean
        Dim r = False

        If lockFlag And (ssdb.GetLockStatus = SSMCOMP.AcSmLockStatus.AcSmLockStatus_UnLocked) Then
            ssdb.LockDb(ssdb)
            r = True
        ElseIf Not lockFlag And (ssdb.GetLockStatus = SSMCOMP.AcSmLockStatus.AcSmLockStatus_Locked_Local) Then
            ssdb.UnlockDb(ssdb, True)
            r = True
        Else
            r = False
        End If
        Return r
    End Function

End Module
