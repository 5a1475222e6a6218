' Defines the AutoCAD commands of the plug-in. Each public method is registered by its
' CommandMethod attribute and runs when the user types that command name. Most commands first
' require an active project, derive the garberen.xml path from the project file's folder and hand
' it to a WPF dialog. Edited option data is written back to entity extension dictionaries or to
' the XML file only when that dialog returns True. Option-editing commands follow one sequence:
' select, group, label and highlight, edit, save, then unhighlight. The solve commands gather
' option selections, close open solved output and then call SolveTools for each drawing.
Imports GarbeRen.Acad.Common
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Common.Tools
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.Aec.Project
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Interop
Imports C = GarbeRen.Common
Imports CT = GarbeRen.Common.Tools
Imports A = GarbeRen.Acad.Common
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' Holds no state of its own. Every command reads the project and the drawing afresh through
''' ProjectBaseServices and HostApplicationServices, so commands can run in any order.
''' </summary>
Public Class Commands

    ''' <summary>
    ''' Shows the About dialog with the assembly version cut to three parts, the license value held
    ''' by the plug-in instance and its settings file path.
    ''' </summary>
    <CommandMethod("lspcAbout", CommandFlags.Session)>
    Public Sub lspcAbout()
        Dim version As String = Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
        version = version.Substring(0, version.LastIndexOf("."))
        Dim av As C.Views.About = New C.Views.About(MyPlugin.thisApp.lv, version, MyPlugin.thisApp.QlmSettingsFilePath, "https://help.vendor.example/garberen/release-notes/", True)
        av.ShowDialog()
    End Sub

    ''' <summary>
    ''' Builds the project settings dialog from garberen.xml and from every open drawing of the
    ''' project. If the dialog returns True, project settings are saved first, and drawing, lot and
    ''' cleanup settings are saved only when that save succeeds. Without an active project it only
    ''' shows a message.
    ''' </summary>
    <CommandMethod("lspcSettings", CommandFlags.Session)>
    Public Sub lspcSettings()
        Dim curProj As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        If curProj.HasCurrentProject Then
            Dim proj As Project = curProj.OpenProject(OpenMode.ForRead, curProj.CurrentProjectFileName.Path)
            Dim prjFi As New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            ' garberen.xml sits beside the project file and is created if it does not exist yet.
            Dim lspecFile As String = prjFi.DirectoryName & "\garberen.xml"
            C.GarbeRenXml.CreateNewFileIfDontExist(lspecFile)
            ' The settings read here go to the dialog as OriginalProjectSettings. The copy built
            ' next is the object the dialog edits and the one saved at the end.
            Dim projSetting As C.Models.ProjectSettings = C.GarbeRenXml.GetProjectSettings(lspecFile)
            Dim ad As New A.Views.Settings
            ad.lspecFile = lspecFile
            ad.OriginalProjectSettings = projSetting
            ' Copies the plan rotation flag and the two label distances from the file, and fills
            ' the last three constructor arguments with fixed values rather than values from the
            ' file.
            Dim tmpProjSetting As C.Models.ProjectSettings = New C.Models.ProjectSettings(projSetting.IsRotatedPlan, projSetting.CenterLabelMaxObjectExtents, projSetting.GroupLabelsMaxObjectDistance, True, "", True)
            ad.tmpProjectSettings = tmpProjSetting
            ' Walks the open documents, not the project's file list. Only drawings currently open
            ' in AutoCAD get auto dim, solve block and layer option entries.
            For Each docTmp As Document In Application.DocumentManager
                If proj.FileBelongToProject(docTmp.Database) Then
                    'add auto dims
                    Dim projFile As ProjectFile = proj.GetFile(docTmp.Database)
                    ' RelativeCategory is split on backslashes and only its first segment is
                    ' tested, so a category of X\Y gives X. Drawings whose first segment is the
                    ' solved or option set category get no per-drawing settings.
                    Dim category As String() = projFile.RelativeCategory.Split("\"c)
                    Dim subCategory As String = category(0)
                    If subCategory = C.GarbeRenDefaults.SolvedCategory OrElse subCategory = C.GarbeRenDefaults.OptionSetsCategory Then
                        Continue For
                    End If
                    ' Reads the drawing's stored auto dim settings. The two loops below only run
                    ' when the drawing uses auto dims.
                    Dim autoDimSetting As A.Models.AutoDimSettings = A.DwgTools.GetAutoDimSettings(docTmp, True)
                    If autoDimSetting.UseAutoDims Then
                        'pre-select the auto dim layer
                        For Each layer As A.Models.LayerModel In autoDimSetting.Layers
                            ' Swaps the stored layer for the list entry with the same name, so
                            ' AutoDimLayer becomes one of the items in Layers rather than a
                            ' separate object with equal content. With no name match it stays as
                            ' read.
                            If layer.Name = autoDimSetting.AutoDimLayer.Name Then
                                autoDimSetting.AutoDimLayer = layer
                                Exit For
                            End If
                        Next
                        'preselect the dim style
                        For Each ds As A.Models.DimStyleModel In autoDimSetting.DimStyles
                            ' Makes the same name-based swap for the dimension style, so DimStyle
                            ' is one of the DimStyles entries.
                            If ds.Name = autoDimSetting.DimStyle.Name Then
                                autoDimSetting.DimStyle = ds
                                Exit For
                            End If
                        Next
                    End If
                    ' Each drawing's entry is added whether or not auto dims are on. The
                    ' comparison below lower-cases both file names, so the active drawing is found
                    ' even when path case differs.
                    ad.AutoDims.Add(autoDimSetting)
                    If autoDimSetting.Document.Database.Filename.ToLower = Application.DocumentManager.MdiActiveDocument.Database.Filename.ToLower Then
                        ad.SelAutoDim = autoDimSetting
                    End If
                    'add solve blocks
                    Dim sbSetting As A.Models.SolveBlockSettings = New A.Models.SolveBlockSettings(docTmp)
                    ' The solve block list is wrapped in an ObservableCollection, which raises
                    ' change notifications when blocks are added to or removed from the dialog's
                    ' list.
                    sbSetting.SolveBlocks = New ObjectModel.ObservableCollection(Of A.Models.SolveBlock)(A.DwgTools.GetSolveBlocks(docTmp, True))
                    ad.SolveBlockSettings.Add(sbSetting)
                    If sbSetting.Document.Database.Filename.ToLower = Application.DocumentManager.MdiActiveDocument.Database.Filename.ToLower Then
                        ad.SelSolveBlockSetting = sbSetting
                    End If
                    Dim laySetting As A.Models.LayerOptionSettings = New A.Models.LayerOptionSettings(docTmp)
                    Dim layCache As List(Of A.Models.LayerModel) = New List(Of A.Models.LayerModel)
                    ' Only layers that are not xref-dependent are offered. IsDependent marks
                    ' layers that come from an attached reference and cannot be edited on their
                    ' own.
                    For Each layTmp As A.Models.LayerModel In A.DwgTools.GetLayers(docTmp.Database, True)
                        If Not layTmp.LayerTableRecord.IsDependent Then
                            layCache.Add(layTmp)
                        End If
                    Next
                    laySetting.Layers = New ObjectModel.ObservableCollection(Of A.Models.LayerModel)(layCache)
                    For Each layer As A.Models.LayerModel In laySetting.Layers
                        ' Layers without a stored option, or with an empty Rule, keep their
                        ' default description. Only ruled layers get a summary text.
                        Dim layOpt As A.Models.LayerOpt = A.DwgTools.GetLayerOpt(layer.LayerTableRecord)
                        If layOpt Is Nothing Then
                            Continue For
                        End If

                        'check if the layer has a rule
                        If String.IsNullOrEmpty(layOpt.Rule) Then
                            Continue For
                        End If

                        'set the Options string
                        Dim strLayerOpt As String = "Keep If: " & layOpt.Rule
                        'check for ElseIf rule
                        If Not String.IsNullOrEmpty(layOpt.ElseIfRule) AndAlso Not String.IsNullOrEmpty(layOpt.ElseIfLayer.Name) Then
                            ' With Rule A1, ElseIfRule B2 and else layer L2, the text becomes
                            ' "Keep If: A1 Else If: B2 Then: L2". The Else If part is added only
                            ' when both the else rule and the else layer name are non-empty.
                            strLayerOpt &= " Else If: " & layOpt.ElseIfRule & " Then: "
                            If Not String.IsNullOrEmpty(layOpt.ElseIfLayer.Name) Then
                                strLayerOpt &= layOpt.ElseIfLayer.Name
                            End If
                        End If

                        layer.LayerOptDescription = strLayerOpt
                    Next
                    ' Layer options are listed per drawing, like the other two tabs, and
                    ' preselected for the active drawing by the same lower-cased file name
                    ' comparison.
                    ad.LayerOptionSettings.Add(laySetting)
                    If laySetting.Document.Database.Filename.ToLower = Application.DocumentManager.MdiActiveDocument.Database.Filename.ToLower Then
                        ad.SelLayerOptionSetting = laySetting
                    End If
                End If
            Next
            ' When the active drawing gave no auto dim entry, for example because it is outside
            ' the project or in a skipped category, the first entry is selected. Solve block and
            ' layer option selections get no such fallback.
            If ad.SelAutoDim Is Nothing Then
                If ad.AutoDims.Count > 0 Then
                    ad.SelAutoDim = ad.AutoDims(0)
                End If
            End If
            ' Lot exclude folders and lot sheets come from garberen.xml, not from drawings, and
            ' are written back to the same file when the dialog is accepted.
            ad.LotExcludeFolders = New ObjectModel.ObservableCollection(Of DirectoryInfo)(C.GarbeRenXml.GetLotExcludeFolders(lspecFile))
            ad.LotSheets = New ObjectModel.ObservableCollection(Of GarbeRen.Common.Models.LotSheet)(C.GarbeRenXml.GetLotSheets(lspecFile))
            ' ShowModalWindow returns a nullable Boolean. Comparing it with True gives True only
            ' for an accepted dialog; a Nothing result compares to Nothing, which If treats as
            ' False.
            Dim ls As Boolean? = Application.ShowModalWindow(ad)
            If ls = True Then
                ' The notify address is saved through SaveAcadSetting before the project settings
                ' save below and regardless of its outcome.
                A.GarbeRenDefaults.SaveAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DefaultNotifyEmailAddressSettingName, ad.DefaultNotifyEmailAddress)
                ' Drawing settings, lot data and the cleanup choice are written only if
                ' SaveProjectSettings reports success. Read-only documents are left unchanged.
                If C.GarbeRenXml.SaveProjectSettings(lspecFile, tmpProjSetting) Then
                    For Each autoDimSetting As A.Models.AutoDimSettings In ad.AutoDims
                        If Not autoDimSetting.Document.IsReadOnly Then
                            A.DwgTools.SaveAutoDimSettings(autoDimSetting)
                        End If
                    Next
                    For Each sbSetting As A.Models.SolveBlockSettings In ad.SolveBlockSettings
                        If Not sbSetting.Document.IsReadOnly Then
                            A.DwgTools.SaveSolveBlocks(sbSetting)
                        End If
                    Next
                    C.GarbeRenXml.SaveLotExcludeFolders(lspecFile, ad.LotExcludeFolders.ToList)
                    C.GarbeRenXml.SaveLotSheets(lspecFile, ad.LotSheets.ToList)
                    A.GarbeRenDefaults.SaveAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.SourceDrawingCleanupSettingName, ad.SelSourceDrawingCleanup)
                End If
            End If
            ' The palette refresh runs after both an accepted and a cancelled dialog.
            A.psGarbeRen.RefreshAll()
        Else
            MessageBox.Show("Please open a project.", "No active project.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Opens the options palette only when a project is active. Without one it returns silently,
    ''' and any AutoCAD runtime exception from opening the palette is swallowed.
    ''' </summary>
    <CommandMethod("lspcEditOptions", CommandFlags.Session)>
    Public Sub lspcEditOptions()
        Try
            'open the EditOptions palette
            If ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
                psGarbeRen.OpenPalette()
            Else
                Exit Sub
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception

        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick entities, groups them by their stored object option and edits one option
    ''' for all entities in the chosen group. The While loop repeats only when the group chooser is
    ''' cancelled; every other path reaches Exit While after one pass. The drawing is regenerated at
    ''' the end either way.
    ''' </summary>
    <CommandMethod("lspcObjectOption")>
    Public Sub lspcObjectOption()
        If Not ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            MessageBox.Show("Please open a project.", "No active project.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        Else
        End If
        ' garberen.xml is taken from the folder of the project file and passed to the dialog. The
        ' dialog is built once and reused if the loop repeats.
        Dim curFile As New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
        'create view
        Dim ad As New A.Views.EditObjectOpt
        ad.lspecFile = curFile.DirectoryName & "\garberen.xml"

        Dim layers As New ObjectModel.ObservableCollection(Of A.Models.LayerModel)(DwgTools.GetLayers(HostApplicationServices.WorkingDatabase, True))
        ' A default LayerModel is inserted at index 0, so the layer list starts with an empty
        ' entry ahead of the drawing's layers.
        layers.Insert(0, New A.Models.LayerModel)
        ad.Layers = layers
        While True
            'select the objects
            Dim objSelection As List(Of Entity) = UserInput.SelectEntities(True, Nothing)
            If objSelection Is Nothing OrElse objSelection.Count < 1 Then

                Exit While
            End If
            ' Groups entities by option. Each entity's stored ObjectOpt, or a new empty one, is
            ' checked with FindDuplicate against the groups so far; the entity then joins the
            ' match or starts a new group. For example, four entities where FindDuplicate matches
            ' the first three give two groups holding 3 and 1 entities.
            If objSelection.Count > 1 Then 'multiple objects were selected
                Dim tmpOpts As New List(Of A.Models.ObjectOpt)
                For Each obj As Entity In objSelection
                    Dim tmpOpt As A.Models.ObjectOpt = DwgTools.GetObjectOpt(obj)
                    If tmpOpt Is Nothing Then
                        tmpOpt = New A.Models.ObjectOpt
                    End If
                    'check if there is an object with the same option value
                    'if so ad the object to the list of objects with the 
                    'same option
                    Dim foundOpt As A.Models.ObjectOpt = tmpOpt.FindDuplicate(tmpOpts, False, Nothing)
                    If foundOpt Is Nothing Then
                        tmpOpt.Ents.Add(obj)
                        tmpOpts.Add(tmpOpt)
                    Else
                        foundOpt.Ents.Add(obj)
                    End If
                Next
                If tmpOpts.Count < 1 Then
                ElseIf tmpOpts.Count = 1 Then
                    ' With one group no chooser is needed. Its entities are labelled and
                    ' highlighted before the edit dialog opens.
                    ad.ObjectOpt = tmpOpts(0)
                    DwgTools.RefreshObjectOptLabels(tmpOpts)
                    DwgTools.HighlightEnts(ad.ObjectOpt.Ents.ToList, True)
                ElseIf tmpOpts.Count > 1 Then
                    ' With several groups the chooser lists them largest first, sorted by entity
                    ' count descending. SelEntCount passes the total number of picked entities,
                    ' not the size of any group.
                    Dim selOptView As A.Views.SelObjectOpt = New A.Views.SelObjectOpt
                    selOptView.ObjectOpts = New ObjectModel.ObservableCollection(Of A.Models.ObjectOpt)(tmpOpts)
                    selOptView.SelEntCount = objSelection.Count
                    tmpOpts = tmpOpts.OrderByDescending(Function(opt) opt.Ents.Count).ToList
                    selOptView.ObjectOpts = New ObjectModel.ObservableCollection(Of A.Models.ObjectOpt)(tmpOpts)
                    Dim chooserResult As Nullable(Of Boolean) = Application.ShowModalWindow(selOptView)
                    If chooserResult = True Then
                        ad.ObjectOpt = selOptView.SelObjOpt
                    Else


                        ' A cancelled chooser removes object option labels, unhighlights the
                        ' chooser's current group and regenerates. Continue While then asks for a
                        ' new selection.
                        DwgTools.DeleteOptionLabels(GarbeRenDefaults.ObjectOptionLabelDictName, Nothing)
                        DwgTools.HighlightEnts(selOptView.SelObjOpt.Ents.ToList, False)
                        Application.DocumentManager.MdiActiveDocument.Editor.Regen()
                        Continue While
                    End If
                End If
            Else
                ' A single entity without a stored option gets a fresh ObjectOpt whose Ent is that
                ' entity; with a stored option, the one read is used. Either way the entity is
                ' added to Ents, which is what the save loop iterates.
                Dim obj As Entity = objSelection(0)

                Dim inCadObjOpt As A.Models.ObjectOpt = DwgTools.GetObjectOpt(obj)
                If inCadObjOpt Is Nothing Then
                    ad.ObjectOpt = New A.Models.ObjectOpt
                    ad.ObjectOpt.Ent = obj
                Else
                    ad.ObjectOpt = inCadObjOpt
                End If
                ad.ObjectOpt.Ents.Add(obj)
                'add a label to the selected entity
                Dim objOptLabs As New List(Of A.Models.ObjectOpt)
                objOptLabs.Add(ad.ObjectOpt)
                DwgTools.RefreshObjectOptLabels(objOptLabs)
                DwgTools.HighlightEnts(objSelection, True)
            End If
            ' Re-points ElseIfLayer, by name, to the matching entry of the dialog's layer list so
            ' it is one of the listed items. If no name matches, the object that was read stays.
            If ad.ObjectOpt.ElseIfLayer IsNot Nothing Then
                'correct the layer reference
                For Each al As A.Models.LayerModel In ad.Layers
                    If al.Name = ad.ObjectOpt.ElseIfLayer.Name Then
                        ad.ObjectOpt.ElseIfLayer = al
                        Exit For
                    End If
                Next
            End If
            ad.SelEntCount = ad.ObjectOpt.Ents.Count
            'if all objects release anchors/extenders, then show relase anchor checkbox
            ad.ShowReleaseAnchor = True
            For Each obj As Entity In ad.ObjectOpt.Ents
                If Not DwgTools.IsAnchored(obj) Then
                    ad.ShowReleaseAnchor = False
                    Exit For
                End If
            Next
            Dim b As Nullable(Of Boolean)
            Try
                b = Application.ShowModalWindow(ad)
                ' On acceptance, an empty Rule removes the object option dictionary from every
                ' entity in the group; otherwise the same option is saved to each. Labels are then
                ' redrawn for the edited option. AutoCAD runtime exceptions from the dialog or the
                ' saves are swallowed.
                If b = True Then
                    For Each obj As Entity In ad.ObjectOpt.Ents
                        If String.IsNullOrEmpty(ad.ObjectOpt.Rule) Then
                            DwgTools.RemoveExtDict(obj, GarbeRenDefaults.ObjectOptDictName)
                        Else
                            A.DwgTools.SaveObjectOpt(obj, ad.ObjectOpt)
                        End If
                    Next
                    Dim objOptLabels As New List(Of A.Models.ObjectOpt)
                    objOptLabels.Add(ad.ObjectOpt)
                    A.DwgTools.RefreshObjectOptLabels(objOptLabels)
                End If
            Catch ex As Autodesk.AutoCAD.Runtime.Exception

            End Try
            ' Highlighting is removed whether the dialog was accepted, cancelled or failed, and
            ' the loop is then left unconditionally.
            DwgTools.HighlightEnts(ad.ObjectOpt.Ents.ToList, False)
            Exit While
        End While
        Application.DocumentManager.MdiActiveDocument.Editor.Regen()
    End Sub

    ''' <summary>
    ''' Deletes all option labels before adding them again, so adding starts from a drawing with no
    ''' option labels. It passes False to AddAllOptionLabels, where lspcAddErrorOptionLabels passes
    ''' True.
    ''' </summary>
    <CommandMethod("lspcAddAllOptionLabels")>
    Public Sub lspcAddAllOptionLabels()
        DwgTools.DeleteAllOptionLabels(Nothing, True)
        DwgTools.AddAllOptionLabels(False)
        Application.DocumentManager.MdiActiveDocument.Editor.Regen()
    End Sub

    ''' <summary>
    ''' Deletes all option labels with False as the second argument, where the add commands pass
    ''' True. No regen follows here.
    ''' </summary>
    <CommandMethod("lspcDeleteAllOptionLabels")>
    Public Sub lspcDeleteAllOptionLabels()
        A.DwgTools.DeleteAllOptionLabels(Nothing, False)
    End Sub

    ''' <summary>
    ''' Deletes only object option labels, then adds them for all object options and regenerates the
    ''' display.
    ''' </summary>
    <CommandMethod("lspcAddObjectOptionLabels")>
    Public Sub lspcAddObjectOptionLabels()
        A.DwgTools.DeleteOptionLabels(GarbeRenDefaults.ObjectOptionLabelDictName, Nothing)
        A.DwgTools.AddAllObjectOptLabels(False)
        Application.DocumentManager.MdiActiveDocument.Editor.Regen()
    End Sub

    ''' <summary>
    ''' Removes object option labels only; other option kinds keep their labels.
    ''' </summary>
    <CommandMethod("lspcDeleteObjectOptionLabels")>
    Public Sub lspcDeleteObjectOptionLabels()
        A.DwgTools.DeleteOptionLabels(GarbeRenDefaults.ObjectOptionLabelDictName, Nothing)
    End Sub

    ''' <summary>
    ''' Attaches or edits a polygon option on a closed polyline placed on the poly option layer. The
    ''' existing datum and poly layers are passed to LockLayers before the project check, so that
    ''' step runs even when the command then stops for a missing project.
    ''' </summary>
    <CommandMethod("lspcPolyOption")>
    Public Sub lspcPolyOption()
        'lock the datum and poly layer
        Dim datumLayerId As ObjectId = A.DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionDatumLayerName)
        Dim polyOptLayerId As ObjectId = A.DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.PolyOptLayerName)
        Dim layers As New List(Of A.Models.LayerModel)
        ' Only layers that already exist are passed on. An invalid ObjectId means the layer is
        ' missing, and it is skipped.
        If datumLayerId.IsValid Then
            layers.Add(A.DwgTools.GetLayerModel(HostApplicationServices.WorkingDatabase, datumLayerId))
        End If
        If polyOptLayerId.IsValid Then
            layers.Add(A.DwgTools.GetLayerModel(HostApplicationServices.WorkingDatabase, polyOptLayerId))
        End If
        A.DwgTools.LockLayers(layers, False)
        Dim polyOptLayerId1 As ObjectId
        If Not ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            MessageBox.Show("Please open a project.", "No active project.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        Else
            polyOptLayerId1 = A.DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.PolyOptLayerName)
            ' The poly option layer is created with its default colour index when the drawing has
            ' none, so AddOrSelectClosedPolyline receives a layer id.
            If Not polyOptLayerId1.IsValid Then
                'create the layer
                polyOptLayerId1 = A.DwgTools.CreateLayer(GarbeRenDefaults.PolyOptLayerName, GarbeRenDefaults.PolyOptLayerColor.ColorIndex, "", False)
            End If
        End If
        Dim curFile As New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
        Dim poly As Polyline = A.UserInput.AddOrSelectClosedPolyline(polyOptLayerId1)
        ' A null ObjectId means no polyline was drawn or picked, and the command ends with nothing
        ' changed.
        If poly.ObjectId.IsNull Then
            Exit Sub
        End If
        Dim editPolyOpt As A.Views.EditPolyOpt = New A.Views.EditPolyOpt
        editPolyOpt.lspecFile = curFile.DirectoryName & "\garberen.xml"
        Dim polyOpt As A.Models.PolyOpt = A.DwgTools.GetPolyOpt(poly)
        ' A polyline with no stored conditions gets a fresh PolyOpt holding one condition with an
        ' empty rule, so the dialog has a row to edit.
        If polyOpt.Conditions.Count < 1 Then
            polyOpt = New A.Models.PolyOpt
            polyOpt.Polyline = poly
            polyOpt.Conditions.Add(New A.Models.PolyOptCond(polyOpt, ""))
        End If
        editPolyOpt.PolyOpt = polyOpt
        ' The label is refreshed before the dialog, so the polyline's current option is shown in
        ' the drawing while editing.
        DwgTools.RefreshPolyOptLabel(editPolyOpt.PolyOpt, True)
        Dim accept As Nullable(Of Boolean) = Application.ShowModalWindow(editPolyOpt)
        If accept = True Then
            ' Stretch stays on only if every condition has both an origin and a destination
            ' handle; one condition missing either turns it off before saving. For example, three
            ' conditions where the second lacks a destination handle are saved with Stretch False.
            If editPolyOpt.PolyOpt.Stretch Then
                For Each cond In editPolyOpt.PolyOpt.Conditions
                    If String.IsNullOrEmpty(cond.OriginHandle) OrElse String.IsNullOrEmpty(cond.DestinationHandle) Then
                        editPolyOpt.PolyOpt.Stretch = False
                        Exit For
                    End If
                Next
            End If
            A.DwgTools.SavePolyOpt(poly, editPolyOpt.PolyOpt)
            DwgTools.RefreshPolyOptLabel(editPolyOpt.PolyOpt, True)
        Else
            ' On cancel, the label is rebuilt from the option stored on the polyline, discarding
            ' what the dialog had changed.
            A.DwgTools.RefreshPolyOptLabel(A.DwgTools.GetPolyOpt(poly), True)
        End If
    End Sub

    ''' <summary>
    ''' Clears the polygon option labels and the polygon option titles, each kept under its own
    ''' dictionary name, then re-adds all polygon labels and regenerates.
    ''' </summary>
    <CommandMethod("lspcAddPolyOptionLabels")>
    Public Sub lspcAddPolyOptionLabels()
        A.DwgTools.DeleteOptionLabels(GarbeRenDefaults.PolyOptionLabelDictName, Nothing)
        A.DwgTools.DeleteOptionLabels(GarbeRenDefaults.PolyOptionTitleDictName, Nothing)
        A.DwgTools.AddAllPolyOptLabels(False)
        Application.DocumentManager.MdiActiveDocument.Editor.Regen()
    End Sub

    ''' <summary>
    ''' Only the label dictionary is cleared here. The title dictionary, which
    ''' lspcAddPolyOptionLabels also clears, is left as it is.
    ''' </summary>
    <CommandMethod("lspcDeletePolyOptionLabels")>
    Public Sub lspcDeletePolyOptionLabels()
        A.DwgTools.DeleteOptionLabels(GarbeRenDefaults.PolyOptionLabelDictName, Nothing)
    End Sub

    ''' <summary>
    ''' Solves the active drawing and the project drawings it references. It first checks that the
    ''' drawing belongs to the project, is an Element, Construct or View, and is not in a solved or
    ''' option set folder. Each failed check ends with its own message box. The solve itself runs
    ''' only after the option dialog returns True.
    ''' </summary>
    <CommandMethod("lspcSolveDrawing", CommandFlags.Session)>
    Public Sub lspcSolveDrawing()
        Dim curProj As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim db As Database = HostApplicationServices.WorkingDatabase
        If curProj.HasCurrentProject Then
            Dim proj As Project = curProj.OpenProject(OpenMode.ForRead, curProj.CurrentProjectFileName.Path)
            If proj.FileBelongToProject(db) Then
                'check if the file is a solve file
                Dim projFile As ProjectFile = proj.GetFile(db)
                ' Only these three file categories are solvable; any other category reaches the
                ' message at the end of this If.
                If projFile.FileCategory = FileCategory.Constructs Or projFile.FileCategory = FileCategory.Elements Or projFile.FileCategory = FileCategory.Views Then
                    Dim lspecFi As New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
                    Dim lspecFile As String = lspecFi.DirectoryName & "\garberen.xml"
                    Dim projSetting As C.Models.ProjectSettings = C.GarbeRenXml.GetProjectSettings(lspecFile)
                    ' Rejects drawings whose relative category starts with the solved or option
                    ' set folder, comparing only the first backslash-separated segment.
                    If projFile.RelativeCategory.Split("\"c)(0) <> C.GarbeRenDefaults.SolvedCategory And projFile.RelativeCategory.Split("\"c)(0) <> C.GarbeRenDefaults.OptionSetsCategory Then
                        ' DBMOD is non-zero while the drawing has unsaved changes. The drawing is
                        ' then saved over its own file name, so the file on disk matches what is
                        ' open before solving starts.
                        Dim dbmod As Object = Application.GetSystemVariable("DBMOD")
                        If Convert.ToInt16(dbmod) <> 0 Then db.SaveAs(Application.DocumentManager.MdiActiveDocument.Name, True, DwgVersion.AC1027, db.SecurityParameters)
                        Dim solveView As New A.Views.SolveDrawing
                        solveView.lspecFile = lspecFile
                        ' Option sets are read before the file existence check below. When
                        ' garberen.xml is missing, a new file is created and the option groups
                        ' start empty.
                        solveView.OptSets = C.GarbeRenXml.GetOptSets(solveView.lspecFile)
                        If IO.File.Exists(solveView.lspecFile) Then
                            solveView.OptGroups = C.GarbeRenXml.GetOptGroups(solveView.lspecFile, Nothing, Nothing, True)
                        Else
                            C.GarbeRenXml.CreateNewFile(solveView.lspecFile)
                            solveView.OptGroups = New ObjectModel.ObservableCollection(Of GarbeRen.Common.Models.OptGroup)
                        End If
                        ' GetXrefs is called twice: once to build projFiles for the
                        ' open-solve-file check, and once inside GetProjectFiles to build the list
                        ' shown in the dialog, where all entries start selected.
                        Dim projFiles As List(Of C.Models.FileModel) = A.ProjectTools.GetXrefs(solveView.lspecFile, HostApplicationServices.WorkingDatabase, proj).ToList
                        solveView.Xrefs = A.ProjectTools.GetProjectFiles(solveView.lspecFile, lspecFi.FullName, True, True, A.ProjectTools.GetXrefs(solveView.lspecFile, HostApplicationServices.WorkingDatabase, proj).ToList)
                        solveView.Xrefs.SelAllFiles(True)
                        ' The user's last option picks and mirror choice are restored from
                        ' garberen.xml into the dialog before it opens.
                        GarbeRen.Common.EvalSelections.LoadUserOptSels(lspecFile, solveView.OptGroups)
                        solveView.Mirror = C.GarbeRenXml.GetUserMirrorSel(lspecFile)
                        'If the file doesn't have a corresponding saved Solve file it would
                        'not need to be added to the dwgList.
                        Dim currentFile As C.Models.FileModel = New C.Models.FileModel(projFile.FileName, projFile.Category, projFile.DrawingFullPath, projFile.FileCategory, True)
                        ' The active drawing itself is appended, so an open solved copy of it is
                        ' also found by the check below.
                        projFiles.Add(currentFile)
                        'check if Solve Files are open. If so ask to close
                        Dim mb As MessageBoxResult
                        For Each dwgTmp As C.Models.FileModel In projFiles
                            ' The solved path is the category's full path, then the solved
                            ' category folder, then the drawing name with the solved extension and
                            ' .dwg. Names are compared lower-cased. mb stays None until the first
                            ' match, so the question is asked at most once and the outer loop
                            ' stops right after it.
                            Dim solveFileFullPath As String = proj.GetFullPath(dwgTmp.Category) & "\" & C.GarbeRenDefaults.SolvedCategory & "\" & dwgTmp.Name & C.GarbeRenDefaults.SolvedExtension & ".dwg"
                            For Each docTmp As Document In Application.DocumentManager
                                If docTmp.Name.ToLower = solveFileFullPath.ToLower Then
                                    mb = MessageBox.Show("Solve File(s) open, would you like to close them?", "Solve File Open", MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
                                    Exit For
                                End If
                            Next
                            If mb <> MessageBoxResult.None Then
                                Exit For
                            End If
                        Next
                        ' Yes closes and saves every open solved drawing of the listed files, and
                        ' No ends the command. None means no solved drawing was open, and the
                        ' command goes straight to the dialog.
                        If mb = MessageBoxResult.Yes Then
                            'close the drawing
                            'this way, if there are changes made in the solve drawings
                            'they will be updated.
                            For Each dwgTmp As C.Models.FileModel In projFiles

                                Dim solveFileFullPath As String = proj.GetFullPath(dwgTmp.Category) & "\" & C.GarbeRenDefaults.SolvedCategory & "\" & dwgTmp.Name & C.GarbeRenDefaults.SolvedExtension & ".dwg"
                                For Each docTmp As Document In Application.DocumentManager
                                    If docTmp.Name.ToLower = solveFileFullPath.ToLower Then
                                        docTmp.CloseAndSave(docTmp.Name)
                                    End If
                                Next
                            Next
                        ElseIf mb = MessageBoxResult.No Then
                            Exit Sub
                        End If
                        Dim solveView_closed As Nullable(Of Boolean) = Application.ShowModalWindow(solveView)
                        If solveView_closed = True Then
                            ' After acceptance, the selected options are written to CSV in the
                            ' project folder, and a modeless progress window stays up for the
                            ' duration of the solve.
                            C.Tools.SaveSelectedOptionsCSV(lspecFi.Directory, solveView.OptGroups.ToList)
                            Dim solveProgress As GarbeRen.Acad.Common.Views.SolveProjectProgress = New GarbeRen.Acad.Common.Views.SolveProjectProgress
                            Application.ShowModelessWindow(solveProgress)
                            ' Selected OptSels from every group are flattened into one list and
                            ' saved as the user's picks.
                            Dim selOptSels As List(Of C.Models.OptSel) = New List(Of C.Models.OptSel)
                            For Each optGroup In solveView.OptGroups
                                For Each optSel In optGroup.GetSelOpts
                                    selOptSels.Add(optSel)
                                Next
                            Next
                            C.GarbeRenXml.SaveUserOptSels(lspecFile, selOptSels)
                            C.GarbeRenXml.SaveUserMirrorSel(lspecFile, solveView.Mirror)
                            ' MIRROR and ALWAYS are appended only after the user selections are
                            ' saved. They are therefore not stored as picks, but they take part in
                            ' the sheet schedule and in every SolveDrawing call. MIRROR is added
                            ' only when mirroring was chosen; ALWAYS is added every time.
                            If solveView.Mirror Then selOptSels.Add(New C.Models.OptSel("MIRROR", ""))
                            selOptSels.Add(New C.Models.OptSel("ALWAYS", ""))
                            C.Tools.SaveSheetScheduleCSV(lspecFile, selOptSels, lspecFi.Directory)
                            ' For Elements and Constructs, the active drawing's layer state is
                            ' captured into layerData inside a transaction that is disposed
                            ' without Commit, so it is aborted and leaves the drawing as it was.
                            ' Views skip both the capture and the later restore.
                            Dim layerData As DataTable = A.SolveTools.GetEmptyLayerDataTable()
                            If Not projFile.FileCategory = FileCategory.Views Then
                                Using tr As Transaction = db.TransactionManager.StartTransaction
                                    A.SolveTools.SaveLayerData(tr, db, layerData)
                                End Using
                            End If
                            ' Each selected referenced drawing is solved with the last argument
                            ' True, then the active drawing with False. The referenced files are
                            ' always solved first.
                            For Each xrefFile As C.Models.FileModel In solveView.Xrefs.GetSelectedFiles
                                Dim xDwgFile As ProjectFile = proj.GetFile(xrefFile.FilePath)
                                A.SolveTools.SolveDrawing(lspecFile, selOptSels, xDwgFile, proj, solveView.Mirror, True)
                            Next
                            A.SolveTools.SolveDrawing(lspecFile, selOptSels, projFile, proj, solveView.Mirror, False)
                            If Not projFile.FileCategory = FileCategory.Views Then
                                ' The command runs with the Session flag, so the active document
                                ' has to be locked before its layers are set back to the captured
                                ' state.
                                Using Application.DocumentManager.MdiActiveDocument.LockDocument()
                                    A.SolveTools.RestoreAllLayerData(lspecFile, layerData, Nothing)
                                End Using
                            End If
                            ' The modeless progress window is closed, and a fresh one with
                            ' IsSolving False is shown modally as the completion notice.
                            solveProgress.Close()
                            solveProgress = New GarbeRen.Acad.Common.Views.SolveProjectProgress
                            solveProgress.IsSolving = False
                            Application.ShowModalWindow(solveProgress)

                        End If
                    Else
                        MessageBox.Show("Current drawing is a 'Solve' file.", "Already solved.", MessageBoxButton.OK, MessageBoxImage.Exclamation)

                    End If
                Else
                    MessageBox.Show("Drawing must be an Element, Construct or View.", "Not Element, Constrcut or View.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End If
            Else
                MessageBox.Show("Current drawing does not belong to project.", "Does not belong to project.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        Else
            MessageBox.Show("Please open a project.", "No active project.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Solves a chosen subset of all project drawings. It restores and saves the user's option,
    ''' mirror and file choices in garberen.xml, and runs PreProject and PostProject routines around
    ''' the per-file solves. Unlike lspcSolveDrawing, it neither requires the active drawing to
    ''' belong to the project nor saves it first.
    ''' </summary>
    <CommandMethod("lspcSolveProject", CommandFlags.Session)>
    Public Sub lspcSolveProject()
        Dim curProj As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        If curProj.HasCurrentProject Then
            Dim proj As Project = curProj.OpenProject(OpenMode.ForRead, curProj.CurrentProjectFileName.Path)
            Dim lspecFi As New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            Dim lspecFile As String = lspecFi.DirectoryName & "\garberen.xml"
            Dim solveView As New A.Views.SolveDrawing
            solveView.lspecFile = lspecFile
            solveView.OptSets = C.GarbeRenXml.GetOptSets(lspecFile)
            If IO.File.Exists(lspecFile) Then
                solveView.OptGroups = C.GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True)
            Else
                C.GarbeRenXml.CreateNewFile(lspecFile)
                solveView.OptGroups = New ObjectModel.ObservableCollection(Of GarbeRen.Common.Models.OptGroup)
            End If
            Dim projFiles As New List(Of C.Models.FileModel)
            Dim cat As FileCategory
            ' Loops over the three solvable categories by index (0 Constructs, 1 Elements, 2
            ' Views) and collects every file that is not a category folder. This list is used only
            ' to find open solved drawings.
            For i As Int32 = 0 To 2
                If i = 0 Then
                    cat = FileCategory.Constructs
                ElseIf i = 1 Then
                    cat = FileCategory.Elements
                ElseIf i = 2 Then
                    cat = FileCategory.Views
                End If
                For Each projFile As ProjectFile In proj.GetFiles(cat)
                    If Not projFile.IsCategory Then

                        Dim projModel As New C.Models.FileModel(projFile.FileName, projFile.Category, projFile.DrawingFullPath, projFile.FileCategory, True)
                        projFiles.Add(projModel)
                    End If
                Next
            Next
            ' The dialog lists all project files, and the file picks saved last time are
            ' re-selected from GetUserFileSels.
            solveView.Xrefs = A.ProjectTools.GetProjectFiles(lspecFile, lspecFi.FullName, True, True, Nothing)
            GarbeRen.Common.EvalSelections.LoadUserOptSels(lspecFile, solveView.OptGroups)
            solveView.Mirror = C.GarbeRenXml.GetUserMirrorSel(lspecFile)
            Dim usedFiles As List(Of String) = C.GarbeRenXml.GetUserFileSels(lspecFile)
            solveView.Xrefs.SelFiles(usedFiles)
            'check if Solve Files are open. If so ask to close
            Dim mb As MessageBoxResult
            ' Uses the same once-only prompt as lspcSolveDrawing, here checked against every
            ' solvable project file rather than the references of one drawing.
            For Each dwgTmp As C.Models.FileModel In projFiles
                Dim solveFileFullPath As String = proj.GetFullPath(dwgTmp.Category) & "\" & C.GarbeRenDefaults.SolvedCategory & "\" & dwgTmp.Name & C.GarbeRenDefaults.SolvedExtension & ".dwg"
                For Each docTmp As Document In Application.DocumentManager
                    If docTmp.Name.ToLower = solveFileFullPath.ToLower Then
                        mb = MessageBox.Show("Solve File(s) open, would you like to close them?", "Solve File Open", MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
                        Exit For
                    End If
                Next
                If mb <> MessageBoxResult.None Then
                    Exit For
                End If
            Next
            If mb = MessageBoxResult.Yes Then
                'close the drawing
                'this way, if there are changes made in the solve drawings
                'they will be updated.
                For Each dwgTmp As C.Models.FileModel In projFiles
                    Dim solveFileFullPath As String = proj.GetFullPath(dwgTmp.Category) & "\" & C.GarbeRenDefaults.SolvedCategory & "\" & dwgTmp.Name & C.GarbeRenDefaults.SolvedExtension & ".dwg"
                    For Each docTmp As Document In Application.DocumentManager
                        If docTmp.Name.ToLower = solveFileFullPath.ToLower Then
                            docTmp.CloseAndSave(docTmp.Name)
                        End If
                    Next
                Next
            ElseIf mb = MessageBoxResult.No Then
                Exit Sub
            End If
            Dim solveView_closed As Nullable(Of Boolean) = Application.ShowModalWindow(solveView)
            If solveView_closed = True Then
                C.Tools.SaveSelectedOptionsCSV(lspecFi.Directory, solveView.OptGroups.ToList)
                Dim solveProgress As GarbeRen.Acad.Common.Views.SolveProjectProgress = New GarbeRen.Acad.Common.Views.SolveProjectProgress
                Application.ShowModelessWindow(solveProgress)
                Dim selOptSels As List(Of C.Models.OptSel) = New List(Of C.Models.OptSel)
                For Each optGroup In solveView.OptGroups
                    For Each optSel In optGroup.GetSelOpts
                        selOptSels.Add(optSel)
                    Next
                Next
                C.GarbeRenXml.SaveUserOptSels(lspecFile, selOptSels)
                C.GarbeRenXml.SaveUserMirrorSel(lspecFile, solveView.Mirror)
                ' As in lspcSolveDrawing, MIRROR and ALWAYS join the selections only after the
                ' user's picks are saved.
                If solveView.Mirror Then selOptSels.Add(New C.Models.OptSel("MIRROR", ""))
                selOptSels.Add(New C.Models.OptSel("ALWAYS", ""))
                C.Tools.SaveSheetScheduleCSV(lspecFile, selOptSels, lspecFi.Directory)
                ' Each picked file is saved as category and name joined by a backslash, so a file
                ' Plan in category Elements is stored as Elements\Plan.
                Dim selFiles As List(Of C.Models.FileModel) = solveView.Xrefs.GetSelectedFiles
                Dim se As New List(Of String)
                For Each file As C.Models.FileModel In selFiles
                    se.Add(file.Category & "\" & file.Name)
                Next
                C.GarbeRenXml.SaveUserFileSels(lspecFile, se)
                'run PreProject solve routines
                Dim solveRoutines As List(Of C.Models.AcadSolveRoutine) = C.GarbeRenXml.GetSolveRoutines(lspecFile)
                If Not solveRoutines Is Nothing AndAlso solveRoutines.Count > 0 Then
                    ' PreProject routines run before any file is solved. Only enabled ones are used,
                    ' and only the ExecuteCommand action does anything here.
                    For Each routine As C.Models.AcadSolveRoutine In solveRoutines.Where(Function(sr) sr.Trigger = C.Models.AcadSolveRoutine.SolveRoutineTrigger.PreProject And sr.IsEnabled).ToList
                        ' A routine runs when its rule is empty or SolveRule accepts it against
                        ' the current selections, which by now include MIRROR and ALWAYS. Its
                        ' ActionString is sent to the active document as a command.
                        If String.IsNullOrEmpty(routine.Rule) Or C.OptionRule.SolveRule(selOptSels, routine.Rule) Then
                            If routine.Action = C.Models.AcadSolveRoutine.SolveRoutineAction.ExecuteCommand Then
                                Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand(routine.ActionString)
                            End If
                        End If
                    Next
                End If
                ' Every selected file is solved with the last argument True. There is no separate
                ' call for the active drawing here.
                For Each file As C.Models.FileModel In selFiles
                    Dim xDwgFile As ProjectFile = proj.GetFile(file.FilePath)
                    A.SolveTools.SolveDrawing(lspecFile, selOptSels, xDwgFile, proj, solveView.Mirror, True)
                Next
                If Not solveRoutines Is Nothing AndAlso solveRoutines.Count > 0 Then
                    ' PostProject routines run only after every selected file has been
                    ' solved.
                    For Each routine As C.Models.AcadSolveRoutine In solveRoutines.Where(Function(sr) sr.Trigger = C.Models.AcadSolveRoutine.SolveRoutineTrigger.PostProject And sr.IsEnabled).ToList
                        If String.IsNullOrEmpty(routine.Rule) Or C.OptionRule.SolveRule(selOptSels, routine.Rule) Then
                            If routine.Action = C.Models.AcadSolveRoutine.SolveRoutineAction.ExecuteCommand Then
                                Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand(routine.ActionString)
                            End If
                        End If
                    Next
                End If
                ' The same completion notice as in lspcSolveDrawing is shown once the PostProject
                ' routines have run.
                solveProgress.Close()
                solveProgress = New GarbeRen.Acad.Common.Views.SolveProjectProgress
                solveProgress.IsSolving = False
                Application.ShowModalWindow(solveProgress)

            End If
        Else
            MessageBox.Show("Please open a project.", "No active project.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Opens the auto dim blocks palette without any project check.
    ''' </summary>
    <CommandMethod("lspcAutoDimBlocks")>
    Public Sub lspcAutoDimBlocks()
        A.psAutoDimBlocks.OpenPalette()
    End Sub

    ''' <summary>
    ''' Marks a closed polyline as a don't-mirror boundary. It is put on the don't-mirror layer and
    ''' gets an empty dictionary under DontMirrorDictName in its extension dictionary; the presence
    ''' of that dictionary is the marker.
    ''' </summary>
    <CommandMethod("lspcDontMirror")>
    Public Sub lspcDontMirror()
        Dim dontMirrorId As ObjectId = A.DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.DontMirrorLayerName)
        Dim layers As New List(Of A.Models.LayerModel)
        If dontMirrorId.IsValid Then
            layers.Add(A.DwgTools.GetLayerModel(HostApplicationServices.WorkingDatabase, dontMirrorId))
        End If
        ' The layer goes to LockLayers before the project check, so that step runs even when no
        ' project is open.
        A.DwgTools.LockLayers(layers, False)
        Dim dontMirrorId1 As ObjectId
        If Not ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            MessageBox.Show("Please open a project.", "No active project.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        Else
            dontMirrorId1 = A.DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.DontMirrorLayerName)
            ' The layer is created on first use with its default colour index.
            If Not dontMirrorId1.IsValid Then
                'create the don't mirror layer
                dontMirrorId1 = A.DwgTools.CreateLayer(GarbeRenDefaults.DontMirrorLayerName, GarbeRenDefaults.DontMirrorLayerColor.ColorIndex, "", False)
            End If
        End If
        Dim poly As Polyline = A.UserInput.AddOrSelectClosedPolyline(dontMirrorId1)
        If poly.ObjectId.IsNull Then
            Exit Sub
        End If
        ' Besides a null id, an invalid id also ends the command, before any transaction starts.
        If Not poly.ObjectId.IsValid Then Exit Sub
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            tr.GetObject(poly.ObjectId, OpenMode.ForWrite)
            ' Any earlier marker is removed first, so SetAt below stores a new empty dictionary
            ' rather than meeting an old entry under the same name.
            A.DwgTools.RemoveExtDict(poly, GarbeRenDefaults.DontMirrorDictName)
            ' CreateExtensionDictionary is called only when the polyline has none yet. The
            ' dictionary is then opened for write to receive the marker.
            If poly.ExtensionDictionary.IsNull Then poly.CreateExtensionDictionary()
            Dim ed As DBDictionary = tr.GetObject(poly.ExtensionDictionary, OpenMode.ForWrite)
            Dim dfoDict As New DBDictionary
            ed.SetAt(GarbeRenDefaults.DontMirrorDictName, dfoDict)
            ' AddNewlyCreatedDBObject registers the new dictionary with the transaction, so it is
            ' committed together with the layer change.
            tr.AddNewlyCreatedDBObject(dfoDict, True)
            poly.LayerId = dontMirrorId1
            tr.Commit()
        End Using
        ' The label is added after the commit, once the marker and the layer change are stored.
        A.DwgTools.AddDontMirrorLabel(poly)
    End Sub

    ''' <summary>
    ''' Draws one closed rectangle on layer 0 in model space around the combined 2D extents of the
    ''' selected entities. Entities whose GeometricExtents throw an AutoCAD exception are reported
    ''' in a message box and left out of the box.
    ''' </summary>
    <CommandMethod("lspcShowObjectExtents")>
    Public Sub lspcShowObjectExtents()
        Dim ents As List(Of Entity) = A.UserInput.SelectEntities(False, Nothing)
        If ents Is Nothing OrElse ents.Count < 1 Then
            Exit Sub
        End If
        Dim solveOnLayer As ObjectId = A.DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, "0")
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim btr As BlockTableRecord = CType(tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite), BlockTableRecord)
            Dim xMin As Double = 0.0
            Dim yMin As Double = 0.0
            Dim xMax As Double = 0.0
            Dim yMax As Double = 0.0
            ' index seeds the box from the first entity that succeeds. While index is 1, all four
            ' bounds are taken as they are; after that each bound can only widen. For example,
            ' extents (0,0)-(2,1) and (1,-1)-(4,3) give a box from (0,-1) to (4,3).
            Dim index As Integer = 1
            For Each ent As Entity In ents
                Try
                    Dim starting As Point2d = New Point2d(ent.GeometricExtents.MinPoint.X, ent.GeometricExtents.MinPoint.Y)
                    Dim ending As Point2d = New Point2d(ent.GeometricExtents.MaxPoint.X, ent.GeometricExtents.MaxPoint.Y)
                    If index = 1 OrElse starting.X < xMin Then xMin = starting.X
                    If index = 1 OrElse starting.Y < yMin Then yMin = starting.Y
                    If index = 1 OrElse ending.X > xMax Then xMax = ending.X
                    If index = 1 OrElse ending.Y > yMax Then yMax = ending.Y
                    ' index advances only after a successful read, so a failing first entity does
                    ' not stop the next one from seeding the bounds.
                    index += 1
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    MsgBox(ex.Message, vbOKOnly, "Error")
                End Try
            Next
            ' If every entity failed, the bounds stay at zero and the rectangle collapses onto the
            ' origin.
            Dim extentsBoundary As Polyline = New Polyline
            ' Vertices run lower-left, upper-left, upper-right, lower-right with zero bulge and
            ' width; Closed adds the edge back to the first vertex.
            extentsBoundary.AddVertexAt(0, New Point2d(xMin, yMin), 0, 0, 0)
            extentsBoundary.AddVertexAt(1, New Point2d(xMin, yMax), 0, 0, 0)
            extentsBoundary.AddVertexAt(2, New Point2d(xMax, yMax), 0, 0, 0)
            extentsBoundary.AddVertexAt(3, New Point2d(xMax, yMin), 0, 0, 0)
            extentsBoundary.Closed = True
            ' Layer 0 is looked up by name, and the rectangle goes to model space whatever space
            ' is current.
            extentsBoundary.LayerId = solveOnLayer
            btr.AppendEntity(extentsBoundary)
            tr.AddNewlyCreatedDBObject(extentsBoundary, True)
            tr.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Attaches or edits a location option on one picked entity. It follows the polygon option's
    ''' pattern: a default option when none is stored, a label before the dialog, save and relabel
    ''' on acceptance, and relabel from storage on cancel.
    ''' </summary>
    <CommandMethod("lspcLocationOption")>
    Public Sub lspcLocationOption()
        'lock the datum layer
        Dim datumLayerId As ObjectId = A.DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionDatumLayerName)
        Dim layers As New List(Of A.Models.LayerModel)
        If datumLayerId.IsValid Then
            layers.Add(A.DwgTools.GetLayerModel(HostApplicationServices.WorkingDatabase, datumLayerId))
        End If
        A.DwgTools.LockLayers(layers, False)
        If Not ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            MessageBox.Show("Please open a project.", "No active project.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub

        End If
        'get the drawing
        Dim curFile As New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
        Dim ent As Entity = A.UserInput.SelectEntity("Select object:", True)
        If ent Is Nothing OrElse ent.ObjectId.IsNull Then
            Exit Sub
        End If
        Dim ad As New A.Views.EditLocationOpt
        ad.lspecFile = curFile.DirectoryName & "\garberen.xml"
        Dim locOpt As A.Models.LocationOpt
        locOpt = A.DwgTools.GetLocationOpt(ent)
        ' An entity without stored conditions gets a new option with one empty-rule condition and
        ' Delete set to True. A stored option keeps its own Delete value.
        If locOpt.Conditions.Count < 1 Then
            locOpt = New A.Models.LocationOpt
            locOpt.Ent = ent
            locOpt.Conditions.Add(New A.Models.LocationOptCond(locOpt, ""))
            locOpt.Delete = True
        End If
        ad.LocationOpt = locOpt
        DwgTools.RefreshLocationOptLabel(ad.LocationOpt)
        Dim b As Nullable(Of Boolean) = Application.ShowModalWindow(ad)
        If b = True Then
            A.DwgTools.SaveLocationOpt(ent, ad.LocationOpt)
            A.DwgTools.RefreshLocationOptLabel(ad.LocationOpt)
        Else
            A.DwgTools.RefreshLocationOptLabel(A.DwgTools.GetLocationOpt(ent))
        End If
    End Sub

    ''' <summary>
    ''' Edits property options for picked entities that expose properties, grouping them as
    ''' lspcObjectOption does. Once a group is chosen, it lists the properties of the group's Ent
    ''' and marks values that differ across the group. Before the dialog opens, each condition's
    ''' chosen property is re-pointed to the listed instance.
    ''' </summary>
    <CommandMethod("lspcPropertyOption")>
    Public Sub lspcPropertyOption()
        If Not ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            MessageBox.Show("Please open a project.", "No active project.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If
        Dim curFile As New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
        Dim ad As New A.Views.EditPropertyOpt
        ad.lspecFile = curFile.DirectoryName & "\garberen.xml"
        While True
            Dim selEnts As List(Of Entity) = A.UserInput.SelectEntities(True, Nothing)
            If selEnts Is Nothing OrElse selEnts.Count < 1 Then
                Exit While
            End If
            ' Iterates a copy made by ToList, so entities with no properties can be removed from
            ' selEnts during the loop.
            For Each ent As Entity In selEnts.ToList
                If A.DwgTools.GetPropListByEntity(ent).Count < 1 Then
                    selEnts.Remove(ent)
                End If
            Next
            ' If every picked entity lacked properties, the user is told and asked to select
            ' again.
            If selEnts Is Nothing Or selEnts.Count < 1 Then
                MessageBox.Show("No properties found on selected objects.", "No Properties", MessageBoxButton.OK, MessageBoxImage.Information)
                Continue While

            End If
            If selEnts.Count > 1 Then 'multiple objects were selected
                Dim tmpOpts As List(Of A.Models.PropertyOpt) = New List(Of A.Models.PropertyOpt)
                For Each obj As Entity In selEnts
                    Dim tmpOpt As A.Models.PropertyOpt = A.DwgTools.GetPropertyOpt(obj)
                    If tmpOpt Is Nothing Then
                        tmpOpt = New A.Models.PropertyOpt(obj)
                        tmpOpt.Conditions.Add(New A.Models.PropertyOptCond(tmpOpt, ""))
                    End If
                    'check if there is an object with the same option value
                    'if so ad the object to the list of objects with the 
                    'same option
                    Dim foundOpt As A.Models.PropertyOpt = tmpOpt.FindDuplicate(tmpOpts, False, Nothing)
                    If foundOpt Is Nothing Then
                        tmpOpt.Ents.Add(obj)
                        tmpOpts.Add(tmpOpt)
                    Else
                        foundOpt.Ents.Add(obj)
                    End If
                Next
                If tmpOpts.Count < 1 Then
                ElseIf tmpOpts.Count = 1 Then
                    ad.PropertyOpt = tmpOpts(0)
                    DwgTools.RefreshPropertyOptLabels(tmpOpts)
                    DwgTools.HighlightEnts(ad.PropertyOpt.Ents.ToList, True)
                ElseIf tmpOpts.Count > 1 Then
                    Dim selOptView As A.Views.SelPropertyOpt = New A.Views.SelPropertyOpt
                    selOptView.PropertyOpts = New ObjectModel.ObservableCollection(Of A.Models.PropertyOpt)(tmpOpts)
                    selOptView.SelEntCount = selEnts.Count
                    ' Groups are shown ordered by entity type name and, within one type, by entity
                    ' count descending, so groups of the same type sit together.
                    tmpOpts = tmpOpts.OrderBy(Function(opt) opt.Ent.GetType.ToString).ThenByDescending(Function(opt) opt.Ents.Count).ToList
                    selOptView.PropertyOpts = New ObjectModel.ObservableCollection(Of A.Models.PropertyOpt)(tmpOpts)
                    Dim chooserResult As Nullable(Of Boolean) = Application.ShowModalWindow(selOptView)
                    If chooserResult = True Then
                        ad.PropertyOpt = selOptView.SelPropertyOpt
                    Else
                        ' A cancelled chooser clears property option labels, unhighlights the
                        ' chooser's group and goes back to selection.
                        DwgTools.DeleteOptionLabels(GarbeRenDefaults.PropertyOptionLabelDictName, Nothing)
                        DwgTools.HighlightEnts(selOptView.SelPropertyOpt.Ents.ToList, False)
                        Application.DocumentManager.MdiActiveDocument.Editor.Regen()
                        Continue While
                    End If
                End If
            Else
                Dim obj As Entity = selEnts(0)

                ' A single entity without a stored option gets a new option for it with one
                ' empty-rule condition. The entity is added to Ents in both cases.
                Dim propOpt As A.Models.PropertyOpt = A.DwgTools.GetPropertyOpt(obj)
                If propOpt Is Nothing Then
                    ad.PropertyOpt = New A.Models.PropertyOpt(obj)
                    ad.PropertyOpt.Conditions.Add(New A.Models.PropertyOptCond(ad.PropertyOpt, ""))
                Else
                    ad.PropertyOpt = propOpt
                End If
                ad.PropertyOpt.Ents.Add(obj)
                Dim objOptLabs As New List(Of A.Models.PropertyOpt)
                objOptLabs.Add(ad.PropertyOpt)
                DwgTools.RefreshPropertyOptLabels(objOptLabs)
                'highlight the object
                DwgTools.HighlightEnts(selEnts, True)
            End If
            ' The property list shown is read from the option's Ent, so properties that only other
            ' entities in the group have are not listed.
            ad.PropertyOpt.Properties = New ObjectModel.ObservableCollection(Of A.Models.PropertyModel)(A.DwgTools.GetPropListByEntity(ad.PropertyOpt.Ent))
            ad.SelEntCount = ad.PropertyOpt.Ents.Count
            'label all the variations
            'if there are variations, the property value will have * VARIES *
            For Each prp In ad.PropertyOpt.Properties
                Dim varies As Boolean = False
                For Each ent In ad.PropertyOpt.Ents
                    For Each entProp In A.DwgTools.GetPropListByEntity(ent)
                        If entProp.Name = prp.Name Then
                            If entProp.Value <> prp.Value Then
                                prp.Value &= " *VARIES*"
                                varies = True
                                Exit For
                            End If
                        End If
                    Next
                    If varies Then
                        Exit For
                    End If
                Next
            Next
            'determine the selected property
            ad.PropertyOpt.IsLoading = True
            For Each cond In ad.PropertyOpt.Conditions
                ' A condition with a named property gets it replaced by the listed instance of the
                ' same name. For object-id properties, the stored value is also replaced by the
                ' allowed entry with the same handle. Conditions without a property name are left
                ' alone, and AutoCAD exceptions during the handle match are swallowed.
                If Not cond.SelProperty Is Nothing AndAlso Not String.IsNullOrEmpty(cond.SelProperty.Name) Then
                    For Each prp In ad.PropertyOpt.Properties
                        If prp.Name = cond.SelProperty.Name Then
                            cond.SelProperty = prp
                            If cond.SelProperty.IsObjectId Then
                                If Not cond.OptValueAsObjectIdModel Is Nothing Then
                                    Try
                                        For Each objIdTmp As A.Models.ObjectIdModel In cond.SelProperty.AllowedObjectIdModels
                                            If cond.OptValueAsObjectIdModel.ObjectId.Handle = objIdTmp.ObjectId.Handle Then
                                                cond.OptValueAsObjectIdModel = objIdTmp
                                                Exit For
                                            End If
                                        Next
                                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    End Try
                                End If
                            End If
                            Exit For
                        End If
                    Next
                Else

                End If
            Next
            ad.PropertyOpt.IsLoading = False
            Try
                Dim b As Nullable(Of Boolean) = Application.ShowModalWindow(ad)
                If b = True Then
                    For Each ent In ad.PropertyOpt.Ents
                        ' A group with no conditions has the property option dictionary removed
                        ' from each entity; otherwise the same option is saved to all of them.
                        If ad.PropertyOpt.Conditions.Count < 1 Then
                            DwgTools.RemoveExtDict(ent, GarbeRenDefaults.PropertyOptDictName)
                        Else
                            A.DwgTools.SavePropertyOpt(ent, ad.PropertyOpt)
                        End If
                    Next
                    Dim propOptLabels As List(Of A.Models.PropertyOpt) = New List(Of A.Models.PropertyOpt)
                    ' The label is built from the option read back from the first entity, with
                    ' Ents set to the whole group, so it shows what was stored. If nothing reads
                    ' back, the list passed on is empty.
                    Dim savedOpt As A.Models.PropertyOpt = A.DwgTools.GetPropertyOpt(ad.PropertyOpt.Ents(0))
                    If Not savedOpt Is Nothing Then
                        savedOpt.Ents = ad.PropertyOpt.Ents
                        propOptLabels.Add(savedOpt)
                    End If
                    A.DwgTools.RefreshPropertyOptLabels(propOptLabels)
                End If
            Catch ex As Autodesk.AutoCAD.Runtime.Exception

            End Try
            DwgTools.HighlightEnts(ad.PropertyOpt.Ents.ToList, False)
            Exit While
        End While

        Application.DocumentManager.MdiActiveDocument.Editor.Regen()
    End Sub

    ''' <summary>
    ''' Edits text options on MTEXT, MULTILEADER and TEXT entities, using the same select, group,
    ''' choose, edit and save flow as the object and property option commands.
    ''' </summary>
    <CommandMethod("lspcTextOption")>
    Public Sub lspcTextOption()
        If Not ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            MessageBox.Show("Please open a project.", "No active project.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If
        Dim curFile As New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
        Dim ad As New A.Views.EditTextOpt
        ad.lspecFile = curFile.DirectoryName & "\garberen.xml"
        Dim tvArr(0) As TypedValue
        ' The filter uses the DXF start code with the three entity type names comma-separated, so
        ' the selection accepts only those types.
        tvArr.SetValue(New TypedValue((CInt(DxfCode.Start)), "MTEXT,MULTILEADER,TEXT"), 0)
        Dim selFilter As New SelectionFilter(tvArr)
        While True
            Dim selEnts As List(Of Entity) = A.UserInput.SelectEntities(True, selFilter)
            If selEnts Is Nothing OrElse selEnts.Count < 1 Then
                Exit While
            End If
            If selEnts.Count > 1 Then 'multiple objects were selected
                Dim tmpOpts As List(Of A.Models.TextOpt) = New List(Of A.Models.TextOpt)
                For Each obj As Entity In selEnts
                    Dim tmpOpt As A.Models.TextOpt = A.DwgTools.GetTextOpt(obj)
                    If tmpOpt Is Nothing Then
                        tmpOpt = New A.Models.TextOpt(obj)
                        tmpOpt.Conditions.Add(New A.Models.TextOptCond(tmpOpt, ""))
                    End If
                    'check if there is an object with the same option value
                    'if so ad the object to the list of objects with the 
                    'same option
                    Dim foundOpt As A.Models.TextOpt = tmpOpt.FindDuplicate(tmpOpts, False, Nothing)
                    If foundOpt Is Nothing Then
                        tmpOpt.Ents.Add(obj)
                        tmpOpts.Add(tmpOpt)
                    Else
                        foundOpt.Ents.Add(obj)
                    End If
                Next
                If tmpOpts.Count < 1 Then
                ElseIf tmpOpts.Count = 1 Then
                    ad.EditOpt = tmpOpts(0)
                    DwgTools.RefreshTextOptLabels(tmpOpts)
                    DwgTools.HighlightEnts(ad.EditOpt.Ents.ToList, True)
                ElseIf tmpOpts.Count > 1 Then
                    Dim selOptView As A.Views.SelTextOpt = New A.Views.SelTextOpt
                    selOptView.Opts = New ObjectModel.ObservableCollection(Of A.Models.TextOpt)(tmpOpts)
                    selOptView.SelEntCount = selEnts.Count
                    ' Groups are passed to the chooser in ascending entity-count order, smallest
                    ' group first.
                    tmpOpts = tmpOpts.OrderBy(Function(opt) opt.Ents.Count).ToList
                    selOptView.Opts = New ObjectModel.ObservableCollection(Of A.Models.TextOpt)(tmpOpts)
                    Dim chooserResult As Nullable(Of Boolean) = Application.ShowModalWindow(selOptView)
                    If chooserResult = True Then
                        ad.EditOpt = selOptView.SelOpt
                    Else
                        DwgTools.DeleteOptionLabels(GarbeRenDefaults.TextOptionLabelDictName, Nothing)
                        DwgTools.HighlightEnts(selOptView.SelOpt.Ents.ToList, False)
                        Application.DocumentManager.MdiActiveDocument.Editor.Regen()
                        Continue While
                    End If
                End If
            Else
                Dim obj As Entity = selEnts(0)

                Dim inCadOpt As A.Models.TextOpt = A.DwgTools.GetTextOpt(obj)
                If inCadOpt Is Nothing Then
                    ad.EditOpt = New A.Models.TextOpt(obj)
                    ad.EditOpt.Conditions.Add(New A.Models.TextOptCond(ad.EditOpt, ""))
                Else
                    ad.EditOpt = inCadOpt
                End If
                ad.EditOpt.Ents.Add(obj)
                Dim objOptLabs As New List(Of A.Models.TextOpt)
                objOptLabs.Add(ad.EditOpt)
                DwgTools.RefreshTextOptLabels(objOptLabs)
                DwgTools.HighlightEnts(ad.EditOpt.Ents.ToList, True)
            End If
            ad.SelEntCount = ad.EditOpt.Ents.Count

            Try
                Dim b As Nullable(Of Boolean) = Application.ShowModalWindow(ad)
                If b = True Then


                    For Each ent As Entity In ad.EditOpt.Ents
                        ' A group with no conditions has the text option dictionary removed;
                        ' otherwise each entity in the group gets the same option.
                        If ad.EditOpt.Conditions.Count < 1 Then
                            DwgTools.RemoveExtDict(ent, GarbeRenDefaults.TextOptDictName)
                        Else
                            A.DwgTools.SaveTextOpt(ent, ad.EditOpt)
                        End If
                    Next
                    Dim textOptLabels As List(Of A.Models.TextOpt) = New List(Of A.Models.TextOpt)
                    textOptLabels.Add(ad.EditOpt)
                    A.DwgTools.RefreshTextOptLabels(textOptLabels)
                End If
            Catch ex As Autodesk.AutoCAD.Runtime.Exception

            End Try
            DwgTools.HighlightEnts(ad.EditOpt.Ents.ToList, False)
            Exit While
        End While
        Application.DocumentManager.MdiActiveDocument.Editor.Regen()
    End Sub

    ''' <summary>
    ''' Copies the object, property and text options of one source entity onto destination entities,
    ''' picked one at a time until the user ends picking. All option labels are cleared first, so
    ''' only the labels of the source and of updated destinations show.
    ''' </summary>
    <CommandMethod("lspcMatchInPlaceOptions")>
    Public Sub lspcMatchInPlaceOptions()
        Dim edit As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        If Not ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            MessageBox.Show("Please open a project.", "No active project.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        Else
            Dim curFile As New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            DwgTools.DeleteAllOptionLabels(Nothing, True)
            Dim selSourceObjectOpt As A.Models.ObjectOpt = Nothing
            Dim selSourcePropertyOpt As A.Models.PropertyOpt = Nothing
            Dim selSourceTextOpt As A.Models.TextOpt = Nothing
            Dim selSourceEnt As Entity = Nothing
            ' Repeats until the picked source has at least one of the three options. A cancelled
            ' or empty pick ends the whole command.
            While True
                selSourceEnt = UserInput.SelectEntity("Select source object:", True)

                If selSourceEnt Is Nothing OrElse selSourceEnt.ObjectId.IsNull Then
                    Exit Sub
                Else
                    selSourceObjectOpt = A.DwgTools.GetObjectOpt(selSourceEnt)
                    selSourcePropertyOpt = A.DwgTools.GetPropertyOpt(selSourceEnt)
                    selSourceTextOpt = A.DwgTools.GetTextOpt(selSourceEnt)
                    If selSourceObjectOpt Is Nothing AndAlso selSourcePropertyOpt Is Nothing AndAlso selSourceTextOpt Is Nothing Then
                        edit.WriteMessage(vbCrLf & "In-Place option not found. Please select another object." & vbCrLf)
                    Else
                        If Not selSourceObjectOpt Is Nothing Then
                            A.DwgTools.AddObjectOptLabel(selSourceObjectOpt)
                        End If
                        If Not selSourcePropertyOpt Is Nothing Then
                            A.DwgTools.AddPropertyOptLabel(selSourcePropertyOpt)
                        End If
                        If Not selSourceTextOpt Is Nothing Then
                            A.DwgTools.AddTextOptLabel(selSourceTextOpt)
                        End If
                        Exit While
                    End If
                End If
            End While
            ' Each option kind the source has is preset to be matched; kinds it lacks stay off.
            Dim matchInPlaceView As A.Views.MatchInPlaceOptions = New A.Views.MatchInPlaceOptions(selSourceEnt)
            If Not selSourceObjectOpt Is Nothing Then
                matchInPlaceView.ObjectOpt = selSourceObjectOpt
                matchInPlaceView.MatchObjectOpt = True
            End If
            If Not selSourcePropertyOpt Is Nothing Then
                matchInPlaceView.PropertyOpt = selSourcePropertyOpt
                matchInPlaceView.MatchPropertyOpt = True
            End If
            If Not selSourceTextOpt Is Nothing Then
                matchInPlaceView.TextOpt = selSourceTextOpt
                matchInPlaceView.MatchTextOpt = True
            End If
            ' Convert.ToInt32 gives 1 for True, so the sum counts the kinds to be matched; object
            ' plus text gives 2 and opens the dialog. With one kind, the dialog is skipped and
            ' that kind is matched. After the dialog, labels of kinds the user switched off are
            ' removed.
            If Convert.ToInt32(matchInPlaceView.MatchObjectOpt) + Convert.ToInt32(matchInPlaceView.MatchPropertyOpt) + Convert.ToInt32(matchInPlaceView.MatchTextOpt) > 1 Then
                Dim b_match As Nullable(Of Boolean) = Application.ShowModalWindow(matchInPlaceView)
                If Not b_match Then
                    Exit Sub
                End If
                If matchInPlaceView.MatchObjectOpt = False Then
                    DwgTools.DeleteOptionLabels(GarbeRenDefaults.ObjectOptionLabelDictName, Nothing)
                End If
                If matchInPlaceView.MatchPropertyOpt = False Then
                    DwgTools.DeleteOptionLabels(GarbeRenDefaults.PropertyOptionLabelDictName, Nothing)
                End If
                If matchInPlaceView.MatchTextOpt = False Then
                    DwgTools.DeleteOptionLabels(GarbeRenDefaults.TextOptionLabelDictName, Nothing)
                End If
            End If

            Dim selDestEnt As Entity = Nothing
            While True
                selDestEnt = UserInput.SelectEntity("Select destination object:", True)
                If selDestEnt Is Nothing OrElse selDestEnt.ObjectId.IsNull Then
                    Exit While
                Else
                    ' Picking the source again is recognised by its handle and ignored, and the
                    ' prompt repeats.
                    If selDestEnt.ObjectId.Handle = selSourceEnt.ObjectId.Handle Then
                        Continue While
                    Else
                        ' The object option is copied to any entity type, and the label is rebuilt
                        ' from what reads back from the destination. Errors are shown and picking
                        ' continues.
                        If matchInPlaceView.MatchObjectOpt Then
                            Try
                                A.DwgTools.SaveObjectOpt(selDestEnt, selSourceObjectOpt)
                                A.DwgTools.AddObjectOptLabel(A.DwgTools.GetObjectOpt(selDestEnt))
                            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                MsgBox(ex.Message)
                            End Try
                        End If
                        If matchInPlaceView.MatchPropertyOpt Then
                            ' Property options are copied only when the destination has exactly
                            ' the same .NET type as the source.
                            If selSourcePropertyOpt.Ent.GetType Is selDestEnt.GetType Then
                                Dim match As Boolean = True
                                ' For block references, both must be dynamic or both static, and
                                ' dynamic ones must share the dynamic block definition name.
                                ' Attributes must be present on both or on neither. When both have
                                ' attributes, the definition names are compared again: the dynamic
                                ' definition is used when the destination is dynamic, the plain
                                ' block record otherwise.
                                If TypeOf selSourcePropertyOpt.Ent Is BlockReference Then
                                    'if these are blocks or dyn blocks with similar parameters
                                    Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                                        Dim selSourceBr As BlockReference = tr.GetObject(selSourcePropertyOpt.Ent.ObjectId, OpenMode.ForRead)
                                        Dim selDestBr As BlockReference = tr.GetObject(selDestEnt.ObjectId, OpenMode.ForRead)
                                        If selSourceBr.IsDynamicBlock Then
                                            If selDestBr.IsDynamicBlock Then
                                                Dim dynBtr As BlockTableRecord = tr.GetObject(selSourceBr.DynamicBlockTableRecord, OpenMode.ForRead)
                                                Dim selDestDynBtr As BlockTableRecord = tr.GetObject(selDestBr.DynamicBlockTableRecord, OpenMode.ForRead)
                                                If Not (dynBtr.Name = selDestDynBtr.Name) Then
                                                    match = False
                                                End If
                                            Else
                                                match = False
                                            End If
                                        Else
                                            If selDestBr.IsDynamicBlock Then
                                                match = False
                                            End If
                                        End If
                                        If selSourceBr.AttributeCollection.Count > 0 Then
                                            If selDestBr.AttributeCollection.Count > 0 Then
                                                Dim dynBtr As BlockTableRecord
                                                Dim selDestDynBtr As BlockTableRecord
                                                If selDestBr.IsDynamicBlock Then
                                                    dynBtr = tr.GetObject(selSourceBr.DynamicBlockTableRecord, OpenMode.ForRead)
                                                    selDestDynBtr = tr.GetObject(selDestBr.DynamicBlockTableRecord, OpenMode.ForRead)
                                                Else
                                                    dynBtr = tr.GetObject(selSourceBr.BlockTableRecord, OpenMode.ForRead)
                                                    selDestDynBtr = tr.GetObject(selDestBr.BlockTableRecord, OpenMode.ForRead)
                                                End If

                                                If Not dynBtr.Name = selDestDynBtr.Name Then
                                                    match = False
                                                End If
                                            Else
                                                match = False
                                            End If
                                        Else
                                            If selDestBr.AttributeCollection.Count > 0 Then
                                                match = False
                                            End If
                                        End If
                                    End Using
                                End If
                                ' The property option is saved and labelled only when every block
                                ' check passed.
                                If match Then
                                    Try
                                        A.DwgTools.SavePropertyOpt(selDestEnt, selSourcePropertyOpt)
                                        A.DwgTools.AddPropertyOptLabel(A.DwgTools.GetPropertyOpt(selDestEnt))
                                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                        MsgBox(ex.Message)
                                    End Try
                                End If
                            End If
                        End If
                        If matchInPlaceView.MatchTextOpt Then
                            ' Text options also need the same .NET type, so an MText source only
                            ' matches MText destinations.
                            If selSourceTextOpt.Ent.GetType Is selDestEnt.GetType Then
                                Try
                                    A.DwgTools.SaveTextOpt(selDestEnt, selSourceTextOpt)
                                    A.DwgTools.AddTextOptLabel(A.DwgTools.GetTextOpt(selDestEnt))
                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    MsgBox(ex.Message)
                                End Try

                            End If
                        End If
                    End If
                End If
            End While
            ' The options view is closed once picking ends, whether or not it was shown.
            matchInPlaceView.Close()
        End If
    End Sub

    ''' <summary>
    ''' Applies one find and replace to every option rule in the active drawing: object, property,
    ''' text, location and polygon options. Each rule is rebuilt through OptRule after the replace.
    ''' Options or conditions whose rebuilt rule is empty are removed rather than saved.
    ''' </summary>
    <CommandMethod("lspcFindAndReplaceOptionRule")>
    Public Sub lspcFindAndReplaceOptionRule()
        Dim curProj As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim db As Database = HostApplicationServices.WorkingDatabase
        If curProj.HasCurrentProject Then
            Dim proj As Project = curProj.OpenProject(OpenMode.ForRead, curProj.CurrentProjectFileName.Path)
            If proj.FileBelongToProject(db) Then
                Dim curFile As New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
                Dim lspecFile As String = curFile.DirectoryName & "\garberen.xml"
                Dim findAndReplace As New C.Views.FindAndReplace
                Dim b As Nullable(Of Boolean) = Application.ShowModalWindow(findAndReplace)
                If b = True Then
                    'do the find and replace
                    Dim objOpts As List(Of A.Models.ObjectOpt) = A.DwgTools.GetAllObjectOpts(Nothing, False)
                    ' Both sides of each replace are lower-cased, so matching ignores case and the
                    ' stored rule ends up lower-case. For example, a rule X1 with find x and
                    ' replace y becomes y1.
                    For Each objOpt As A.Models.ObjectOpt In objOpts
                        'change both the rule and elseIfRule
                        objOpt.Rule = objOpt.Rule.ToLower.Replace(findAndReplace.FindWhat.ToLower, findAndReplace.ReplaceWith.ToLower)
                        objOpt.ElseIfRule = objOpt.ElseIfRule.ToLower.Replace(findAndReplace.FindWhat.ToLower, findAndReplace.ReplaceWith.ToLower)
                        'Check the validity of the rules
                        objOpt.Rule = New C.Models.OptRule(lspecFile, objOpt.Rule).GetRuleString
                        objOpt.ElseIfRule = New C.Models.OptRule(lspecFile, objOpt.ElseIfRule).GetRuleString
                        ' Only the main Rule decides removal; an empty rebuilt ElseIfRule is saved
                        ' with the option.
                        If String.IsNullOrEmpty(objOpt.Rule) Then
                            A.DwgTools.RemoveExtDict(objOpt.Ent, GarbeRenDefaults.ObjectOptDictName)
                        Else
                            A.DwgTools.SaveObjectOpt(objOpt.Ent, objOpt)
                        End If
                    Next
                    Dim propOpts As List(Of A.Models.PropertyOpt) = A.DwgTools.GetAllPropertyOpts(Nothing, False)
                    For Each propOpt As A.Models.PropertyOpt In propOpts
                        'Check the validity of the rules
                        Dim propCondToRemove As List(Of A.Models.PropertyOptCond) = New List(Of A.Models.PropertyOptCond)
                        ' Conditions with an empty rebuilt rule are collected and removed after
                        ' the loop, since removing from Conditions inside a For Each over it would
                        ' break the enumeration.
                        For Each cond As A.Models.PropertyOptCond In propOpt.Conditions
                            cond.Rule = cond.Rule.ToLower.Replace(findAndReplace.FindWhat.ToLower, findAndReplace.ReplaceWith.ToLower)
                            cond.Rule = New C.Models.OptRule(lspecFile, cond.Rule).GetRuleString
                            If String.IsNullOrEmpty(cond.Rule) Then
                                propCondToRemove.Add(cond)
                            End If
                        Next
                        For Each cond As A.Models.PropertyOptCond In propCondToRemove
                            propOpt.Conditions.Remove(cond)
                        Next
                        ' An option left with no conditions loses its dictionary; otherwise the
                        ' pruned option is saved.
                        If propOpt.Conditions.Count < 1 Then
                            A.DwgTools.RemoveExtDict(propOpt.Ent, GarbeRenDefaults.PropertyOptDictName)
                        Else
                            A.DwgTools.SavePropertyOpt(propOpt.Ent, propOpt)
                        End If
                    Next
                    ' Text options follow the same replace, rebuild and prune steps.
                    Dim textOpts As List(Of A.Models.TextOpt) = DwgTools.GetAllTextOpts(Nothing, False)
                    For Each textOpt As A.Models.TextOpt In textOpts
                        'Check the validity of the rules
                        Dim textCondToRemove As List(Of A.Models.TextOptCond) = New List(Of A.Models.TextOptCond)
                        For Each cond As A.Models.TextOptCond In textOpt.Conditions
                            cond.Rule = cond.Rule.ToLower.Replace(findAndReplace.FindWhat.ToLower, findAndReplace.ReplaceWith.ToLower)
                            cond.Rule = New C.Models.OptRule(lspecFile, cond.Rule).GetRuleString
                            If String.IsNullOrEmpty(cond.Rule) Then
                                textCondToRemove.Add(cond)
                            End If
                        Next
                        For Each cond As A.Models.TextOptCond In textCondToRemove
                            textOpt.Conditions.Remove(cond)
                        Next
                        If textOpt.Conditions.Count < 1 Then
                            A.DwgTools.RemoveExtDict(textOpt.Ent, GarbeRenDefaults.TextOptDictName)
                        Else
                            A.DwgTools.SaveTextOpt(textOpt.Ent, textOpt)
                        End If
                    Next
                    ' Location options follow the same replace, rebuild and prune steps.
                    Dim locOpts As List(Of A.Models.LocationOpt) = DwgTools.GetAllLocationOpt(Nothing, False)
                    For Each locOpt As A.Models.LocationOpt In locOpts
                        'Check the validity of the rules
                        Dim locCondToRemove As List(Of A.Models.LocationOptCond) = New List(Of A.Models.LocationOptCond)
                        For Each cond As A.Models.LocationOptCond In locOpt.Conditions
                            cond.Rule = cond.Rule.ToLower.Replace(findAndReplace.FindWhat.ToLower, findAndReplace.ReplaceWith.ToLower)
                            cond.Rule = New C.Models.OptRule(lspecFile, cond.Rule).GetRuleString
                            If String.IsNullOrEmpty(cond.Rule) Then
                                locCondToRemove.Add(cond)
                            End If
                        Next
                        For Each cond As A.Models.LocationOptCond In locCondToRemove
                            locOpt.Conditions.Remove(cond)
                        Next
                        If locOpt.Conditions.Count < 1 Then
                            A.DwgTools.RemoveExtDict(locOpt.Ent, GarbeRenDefaults.LocationOptDictName)
                        Else
                            A.DwgTools.SaveLocationOpt(locOpt.Ent, locOpt)
                        End If
                    Next
                    ' Polygon options follow the same steps, but they are removed or saved through
                    ' their Polyline rather than an Ent.
                    Dim polyOpts As List(Of A.Models.PolyOpt) = A.DwgTools.GetAllPolyOpts(Nothing, False)
                    For Each polyOpt As A.Models.PolyOpt In polyOpts
                        'Check the validity of the rules
                        Dim polyCondToRemove As List(Of A.Models.PolyOptCond) = New List(Of A.Models.PolyOptCond)
                        For Each cond As A.Models.PolyOptCond In polyOpt.Conditions
                            cond.Rule = cond.Rule.ToLower.Replace(findAndReplace.FindWhat.ToLower, findAndReplace.ReplaceWith.ToLower)
                            cond.Rule = New C.Models.OptRule(lspecFile, cond.Rule).GetRuleString
                            If String.IsNullOrEmpty(cond.Rule) Then
                                polyCondToRemove.Add(cond)
                            End If
                        Next
                        For Each cond As A.Models.PolyOptCond In polyCondToRemove
                            polyOpt.Conditions.Remove(cond)
                        Next
                        If polyOpt.Conditions.Count < 1 Then
                            A.DwgTools.RemoveExtDict(polyOpt.Polyline, GarbeRenDefaults.PolyOptDictName)
                        Else
                            A.DwgTools.SavePolyOpt(polyOpt.Polyline, polyOpt)
                        End If
                    Next
                    MessageBox.Show("Find and Replace complete.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            Else
                MessageBox.Show("Current drawing does not belong to active project.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        Else
            MessageBox.Show("Please open a project.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If

    End Sub

    ''' <summary>
    ''' Replaces location option labels with fresh ones for all location options and regenerates.
    ''' </summary>
    <CommandMethod("lspcAddLocationOptionLabels")>
    Public Sub lspcAddLocationOptionLabels()
        A.DwgTools.DeleteOptionLabels(GarbeRenDefaults.LocationOptionLabelDictName, Nothing)
        A.DwgTools.AddAllLocationOptLabels(False)
        Application.DocumentManager.MdiActiveDocument.Editor.Regen()
    End Sub

    <CommandMethod("lspcDeleteLocationOptionLabels")>
    Public Sub lspcDeleteLocationOptionLabels()
        A.DwgTools.DeleteOptionLabels(GarbeRenDefaults.LocationOptionLabelDictName, Nothing)
    End Sub

    ''' <summary>
    ''' Replaces property option labels with fresh ones for all property options and regenerates.
    ''' </summary>
    <CommandMethod("lspcAddPropertyOptionLabels")>
    Public Sub lspcAddPropertyOptionLabels()
        A.DwgTools.DeleteOptionLabels(GarbeRenDefaults.PropertyOptionLabelDictName, Nothing)
        A.DwgTools.AddAllPropertyOptLabels(False)
        Application.DocumentManager.MdiActiveDocument.Editor.Regen()
    End Sub

    <CommandMethod("lspcDeletePropertyOptionLabels")>
    Public Sub lspcDeletePropertyOptionLabels()
        A.DwgTools.DeleteOptionLabels(GarbeRenDefaults.PropertyOptionLabelDictName, Nothing)
    End Sub

    ''' <summary>
    ''' Replaces text option labels with fresh ones for all text options and regenerates.
    ''' </summary>
    <CommandMethod("lspcAddTextOptionLabels")>
    Public Sub lspcAddTextOptionLabels()
        A.DwgTools.DeleteOptionLabels(GarbeRenDefaults.TextOptionLabelDictName, Nothing)
        A.DwgTools.AddAllTextOptLabels(False)
        Application.DocumentManager.MdiActiveDocument.Editor.Regen()
    End Sub

    <CommandMethod("lspcDeleteTextOptionLabels")>
    Public Sub lspcDeleteTextOptionLabels()
        A.DwgTools.DeleteOptionLabels(GarbeRenDefaults.TextOptionLabelDictName, Nothing)
    End Sub

    ''' <summary>
    ''' Deletes all option labels and re-adds them with True passed to AddAllOptionLabels, where
    ''' lspcAddAllOptionLabels passes False.
    ''' </summary>
    <CommandMethod("lspcAddErrorOptionLabels")>
    Public Sub lspcAddErrorOptionLabels()
        A.DwgTools.DeleteAllOptionLabels(Nothing, True)
        A.DwgTools.AddAllOptionLabels(True)
        Application.DocumentManager.MdiActiveDocument.Editor.Regen()
    End Sub

    ''' <summary>
    ''' Solves chosen option sets against project drawings, either locally in this session or by
    ''' writing dispatch notes to a queue folder for a server. SolveUsed chooses between the
    ''' explicit solve items picked in the dialog and every pairing of selected files with selected
    ''' sets.
    ''' </summary>
    <CommandMethod("lspcSolveOptionSets", CommandFlags.Session)>
    Public Sub lspcSolveOptionSets()
        Dim curProj As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        If curProj.HasCurrentProject Then
            Dim proj As Project = curProj.OpenProject(OpenMode.ForRead, curProj.CurrentProjectFileName.Path)


            Dim prjFi As New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            Dim solvedView As New A.Views.SolveOptionSets
            solvedView.lspecFile = prjFi.DirectoryName & "\garberen.xml"
            If IO.File.Exists(solvedView.lspecFile) Then
                ' garberen.xml is loaded once as an XDocument, and the same document feeds both
                ' the groups and the sets. A file with no option sets gives Nothing, which is
                ' replaced by an empty collection.
                Dim lspecFileDoc As XDocument = XDocument.Load(solvedView.lspecFile)
                solvedView.OptGroups = GarbeRen.Common.GarbeRenXml.GetOptGroups(lspecFileDoc, Nothing, True)
                solvedView.OptSets = GarbeRen.Common.GarbeRenXml.GetOptSets(lspecFileDoc)
                If solvedView.OptSets Is Nothing Then
                    solvedView.OptSets = New ObjectModel.ObservableCollection(Of GarbeRen.Common.Models.OptSet)
                End If
            Else
                C.GarbeRenXml.CreateNewFile(solvedView.lspecFile)
                solvedView.OptGroups = New ObjectModel.ObservableCollection(Of GarbeRen.Common.Models.OptGroup)
                solvedView.OptSets = New ObjectModel.ObservableCollection(Of GarbeRen.Common.Models.OptSet)
            End If
            ' Option sets are arranged into the grouped tree the dialog shows, and all project
            ' files start unselected.
            solvedView.OptSetsGrouped.BuildOptSetTree(solvedView.OptSets.ToList, solvedView.OptSetGroups.ToList, False)
            solvedView.ProjectFiles = A.ProjectTools.GetProjectFiles(solvedView.lspecFile, prjFi.FullName, True, True, Nothing)
            solvedView.ProjectFiles.SelAllFiles(False)
            Dim solvedView_closed As Nullable(Of Boolean) = Application.ShowModalWindow(solvedView)
            If solvedView_closed = True Then
                Dim selSets As List(Of C.Models.OptSet) = solvedView.OptSets.Where(Function(ost) ost.IsSelected = True).ToList
                Dim selFiles As List(Of C.Models.FileModel) = solvedView.ProjectFiles.GetSelectedFiles
                Dim selItems As List(Of C.Models.SolveItem) = solvedView.UsedProjectFiles.GetSelectedSolveItems
                ' solveCnt drives the progress meter and the final message. With SolveUsed it is
                ' the number of selected solve items; otherwise it is files times sets, so 3 files
                ' and 4 sets give 12.
                Dim solveCnt As Int32 = 0
                If solvedView.SolveUsed Then
                    solveCnt = selItems.Count
                Else
                    solveCnt = (selFiles.Count * selSets.Count)
                End If
                ' With mirroring, each selected set and each solve item's set gets M- prefixed to
                ' its code. This changes the set objects themselves before they are dispatched or
                ' solved.
                If solvedView.Mirror Then
                    For Each optSet In selSets
                        optSet.Code = "M-" & optSet.Code
                    Next
                    For Each selItem In selItems
                        selItem.OptSet.Code = "M-" & selItem.OptSet.Code
                    Next
                End If
                If solvedView.SolveUsed Then
                    If solvedView.SolveOnServer Then
                        ' The dispatch queue folder is read from the server section of the stored
                        ' settings.
                        Dim dispatchQueueFolder As String = A.GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DispatchQueueFolderSettingName)
                        Dim dialogSets As New List(Of C.Models.OptSet)
                        ' Builds one entry per distinct set code, compared case-insensitively and
                        ' keeping the first item's set. For example, items (A, f1), (a, f2) and
                        ' (B, f1) give sets A and B; A's note then lists f1 and f2, and B's lists
                        ' f1.
                        For Each selItem In selItems
                            Dim dialogSet = dialogSets.Where(Function(ost) ost.Code.ToLower = selItem.OptSet.Code.ToLower)
                            If dialogSet.Count < 1 Then
                                dialogSets.Add(selItem.OptSet)
                            End If
                        Next
                        For Each optSet In dialogSets
                            Dim selFilesByOptSet = selItems.Where(Function(si) si.OptSet.Code.ToLower = optSet.Code.ToLower)
                            Dim sourceFiles As List(Of C.Models.FileModel) = New List(Of C.Models.FileModel)
                            For Each si In selFilesByOptSet
                                sourceFiles.Add(si.SourceFile)
                            Next
                            C.DispatchTools.CreateMasterSetDispatchNote(solvedView.lspecFile, dispatchQueueFolder, optSet, sourceFiles)
                        Next
                        MessageBox.Show("(" & dialogSets.Count & ") jobs sent to server." & vbCrLf & vbCrLf & "(" & solveCnt & ") total Solved Set files to be be created/updated.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information)
                    Else
                        ' Local solving installs a message filter and calls DoEvents before each
                        ' item, so Esc presses reach the filter. When the filter reports a cancel,
                        ' the user is asked to confirm. Yes stops the meter, removes the filter,
                        ' closes progress and leaves without refreshing the project; No clears the
                        ' flag and continues.
                        Dim MyMsgFilter As New Acad.Common.MyMessageFilter()
                        System.Windows.Forms.Application.AddMessageFilter(MyMsgFilter)
                        Dim pm As New ProgressMeter
                        pm.Start("Solving " & solveCnt.ToString & " Drawings (Esc to cancel)")
                        pm.SetLimit(solveCnt)
                        Dim solveProgress As GarbeRen.Acad.Common.Views.SolveProjectProgress = New GarbeRen.Acad.Common.Views.SolveProjectProgress
                        Application.ShowModelessWindow(solveProgress)
                        For Each selItem As C.Models.SolveItem In selItems
                            System.Windows.Forms.Application.DoEvents()
                            If MyMsgFilter.bCanceled Then
                                Dim mb As MessageBoxResult = MessageBox.Show("Stop Solving?", "Cancel Solve", MessageBoxButton.YesNo, MessageBoxImage.Question)
                                If mb = MessageBoxResult.Yes Then
                                    pm.Stop()
                                    System.Windows.Forms.Application.RemoveMessageFilter(MyMsgFilter)
                                    solveProgress.Close()
                                    Exit Sub
                                Else
                                    MyMsgFilter.bCanceled = False
                                End If
                            End If
                            pm.MeterProgress()
                            A.SolveTools.SolveOptionSet(solvedView.lspecFile, selItem, proj, solvedView.Mirror)
                            ' Each solved item is logged to garberen.s3db beside the project file,
                            ' one entry per item and only after its solve returns.
                            C.GarbeRenSQL.AddSolveLogItem(prjFi.DirectoryName & "\garberen.s3db", selItem)
                        Next
                        pm.Stop()
                        System.Windows.Forms.Application.RemoveMessageFilter(MyMsgFilter)
                        ' After all items, the active project is refreshed before the completion
                        ' window is shown.
                        A.ProjectTools.RefreshActiveProject()
                        solveProgress.Close()
                        solveProgress = New GarbeRen.Acad.Common.Views.SolveProjectProgress
                        solveProgress.IsSolving = False
                        Application.ShowModalWindow(solveProgress)

                    End If
                Else
                    If solvedView.SolveOnServer Then
                        Dim dispatchQueueFolder As String = A.GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DispatchQueueFolderSettingName)
                        ' Without SolveUsed, each selected set becomes one dispatch note covering
                        ' all selected files, so the reported job count is the set count.
                        For Each optSet In selSets
                            GarbeRen.Common.DispatchTools.CreateMasterSetDispatchNote(solvedView.lspecFile, dispatchQueueFolder, optSet, selFiles)
                        Next
                        MessageBox.Show("(" & selSets.Count & ") jobs sent to server." & vbCrLf & vbCrLf & "(" & solveCnt & ") total Solved Set files to be be created/updated.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information)
                    Else
                        Dim MyMsgFilter As New Acad.Common.MyMessageFilter()
                        System.Windows.Forms.Application.AddMessageFilter(MyMsgFilter)
                        Dim pm As New ProgressMeter
                        pm.Start("Solving " & solveCnt.ToString & " Drawings (Esc to cancel)")
                        pm.SetLimit(solveCnt)
                        Dim solveProgress As GarbeRen.Acad.Common.Views.SolveProjectProgress = New GarbeRen.Acad.Common.Views.SolveProjectProgress
                        Application.ShowModelessWindow(solveProgress)

                        Try
                            ' Local solving pairs every selected file with every selected set,
                            ' with files in the outer loop. Each pairing becomes a SolveItem with
                            ' no extra data, is solved and is logged. An AutoCAD runtime exception
                            ' leaves both loops silently, but the meter, filter and progress
                            ' cleanup after the Try still run.
                            For Each file As GarbeRen.Common.Models.FileModel In selFiles
                                For Each selSet As C.Models.OptSet In selSets
                                    System.Windows.Forms.Application.DoEvents()
                                    If MyMsgFilter.bCanceled Then
                                        Dim mb As MessageBoxResult = MessageBox.Show("Stop Solving?", "Cancel Solve", MessageBoxButton.YesNo, MessageBoxImage.Question)
                                        If mb = MessageBoxResult.Yes Then
                                            pm.Stop()
                                            System.Windows.Forms.Application.RemoveMessageFilter(MyMsgFilter)
                                            solveProgress.Close()
                                            Exit Sub
                                        Else
                                            MyMsgFilter.bCanceled = False
                                        End If
                                    End If
                                    pm.MeterProgress()
                                    Dim si As C.Models.SolveItem = New C.Models.SolveItem(selSet, file, Nothing, Nothing)
                                    A.SolveTools.SolveOptionSet(solvedView.lspecFile, si, proj, solvedView.Mirror)
                                    C.GarbeRenSQL.AddSolveLogItem(prjFi.DirectoryName & "\garberen.s3db", si)
                                Next
                            Next
                        Catch ex As Autodesk.AutoCAD.Runtime.Exception

                        End Try
                        pm.Stop()
                        System.Windows.Forms.Application.RemoveMessageFilter(MyMsgFilter)
                        A.ProjectTools.RefreshActiveProject()
                        solveProgress.Close()
                        solveProgress = New GarbeRen.Acad.Common.Views.SolveProjectProgress
                        solveProgress.IsSolving = False
                        Application.ShowModalWindow(solveProgress)
                    End If
                End If

            End If
        Else
            MessageBox.Show("Please open a project.", "No active project.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation before PurgeSolvedSets; any answer other than Yes does nothing.
    ''' </summary>
    <CommandMethod("lspcPurgeSolvedSets", CommandFlags.Session)>
    Public Sub lspcPurgeSolvedSets()
        Dim ans = MessageBox.Show("Purge unused Solved Set files?", "Purge Solved Sets?", MessageBoxButton.YesNo, MessageBoxImage.Question)
        If ans = MessageBoxResult.Yes Then
            A.ProjectTools.PurgeSolvedSets()
        End If
    End Sub

    <CommandMethod("lspcSolveLot", CommandFlags.Session)>
    Public Sub lspcSolveLot()
        ' The dialog also opens without a project. The garberen file and the job name and number
        ' then stay unset.
        Dim solveLot As C.Views.SolveLot = New C.Views.SolveLot(False, False)
        Dim curProj As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        If curProj.HasCurrentProject Then
            Dim proj As Project = curProj.OpenProject(OpenMode.ForRead, curProj.CurrentProjectFileName.Path)
            Dim prjFi As New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            solveLot.GarbeRenFile = prjFi.DirectoryName & "\garberen.xml"
            solveLot.ReloadGarbeRenFile()
            solveLot.JobName = proj.Configuration.Name
            solveLot.JobNumber = proj.Configuration.Number
        End If
        solveLot.JobLocation = A.GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DefaultJobLocationSettingName)
        Dim sl As Nullable(Of Boolean) = Application.ShowModalWindow(solveLot)
        If sl = True Then
            ' fiJob stays Nothing when no job file was chosen, and then nothing is solved.
            ' Otherwise a dispatch note naming the job file and its folder is solved here in this
            ' session rather than sent to a queue.
            If Not solveLot.fiJob Is Nothing Then
                Dim disNote As C.Models.DispatchNote = New C.Models.DispatchNote
                disNote.JobDirectory = solveLot.fiJob.Directory
                disNote.JobFile = solveLot.fiJob
                Dim solveProgress As GarbeRen.Acad.Common.Views.SolveProjectProgress = New GarbeRen.Acad.Common.Views.SolveProjectProgress
                Application.ShowModelessWindow(solveProgress)
                A.SolveTools.SolveLotJob(disNote)
                solveProgress.Close()
                solveProgress = New GarbeRen.Acad.Common.Views.SolveProjectProgress
                solveProgress.IsSolving = False
                Application.ShowModalWindow(solveProgress)
                A.ProjectTools.RefreshActiveProject()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works from a solved or option set drawing. It finds that drawing's source in the project,
    ''' activates or opens it, and selects and zooms to the object with the same handle as the one
    ''' picked in the solved drawing.
    ''' </summary>
    <CommandMethod("lspcFindSourceObject", CommandFlags.Session)>
    Public Sub lspcFindSourceObject()
        Dim sourceDwgPath As String = ""
        Dim curProj As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        If Not curProj.HasCurrentProject Then
            MessageBox.Show("Please open a project.", "No active project.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Else
            Dim proj As Project = curProj.OpenProject(OpenMode.ForRead, curProj.CurrentProjectFileName.Path)
            If proj.FileBelongToProject(HostApplicationServices.WorkingDatabase) Then
                Dim projFile As ProjectFile = proj.GetFile(HostApplicationServices.WorkingDatabase)
                ' The category path and file name are lower-cased, and the path gets a trailing
                ' backslash, so the folder tests below match whole segments written between
                ' backslashes.
                Dim projFileCat As String = proj.GetFullPath(projFile.Category).ToLower & "\"
                Dim projFileName As String = projFile.FileName.ToLower
                Dim Solved As String = "\" & C.GarbeRenDefaults.SolvedCategory.ToLower & "\"
                Dim optSets As String = "\" & C.GarbeRenDefaults.OptionSetsCategory.ToLower & "\"
                ' A solved drawing maps back by dropping the solved folder segment from the path
                ' and the solved suffix from the name. Replace removes every occurrence of each,
                ' not just the last.
                If projFileCat.Contains(Solved) AndAlso projFileName.EndsWith(C.GarbeRenDefaults.SolvedExtension.ToLower) Then
                    Dim sourcePath As String = projFileCat.Replace(Solved, "\")
                    Dim sourcename As String = projFileName.Replace(C.GarbeRenDefaults.SolvedExtension.ToLower, "")
                    sourceDwgPath = sourcePath & sourcename & ".dwg"
                ElseIf projFileCat.Contains(optSets) Then
                    ' For option set folders, the tail starting at the option set segment is cut
                    ' out. With a category ending in that segment followed by 12\, the tail
                    ' becomes \12\, and splitting gives an empty first part and then 12. The
                    ' source path then drops that segment, and the name drops -12, so plan-12 maps
                    ' to plan.dwg in the parent folder.
                    Dim optSetsTail As String = projFileCat.Substring(projFileCat.IndexOf(optSets, 0))
                    optSetsTail = Replace(optSetsTail, optSets, "\")
                    Dim optSetNumber As String = optSetsTail.Split("\"c)(1)
                    ' With an empty set folder, sourceDwgPath stays "" and the GetFile check below
                    ' reports the source as not found.
                    If Not String.IsNullOrEmpty(optSetNumber) Then
                        Dim sourcePath As String = projFileCat.Replace(optSets & optSetNumber & "\", "\")
                        Dim sourceName As String = projFileName.Replace("-" & optSetNumber, "")
                        sourceDwgPath = sourcePath & sourceName & ".dwg"

                    End If
                Else
                    MessageBox.Show("Active drawing must be a valid Solved drawing.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                End If
                Dim sourceProjFile As ProjectFile = proj.GetFile(sourceDwgPath)
                If sourceProjFile Is Nothing Then
                    MessageBox.Show("Unable to locate source drawing.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                End If
                ' The object is picked in the solved drawing before switching, and only its handle
                ' is carried over.
                Dim pickedEnt As Entity = A.UserInput.SelectEntity("Select object:", True)
                If pickedEnt Is Nothing Then
                    Exit Sub
                End If
                ' An already open source document is activated; otherwise it is opened writable
                ' and made active.
                Dim sourceDwgOpen As IEnumerable(Of Document) = From docTmp As Document In Application.DocumentManager Where docTmp.Name.ToLower = sourceDwgPath.ToLower Select docTmp

                If sourceDwgOpen.Count > 0 Then
                    Application.DocumentManager.MdiActiveDocument = sourceDwgOpen.ElementAtOrDefault(0)
                Else
                    Application.DocumentManager.MdiActiveDocument = Application.DocumentManager.Open(sourceDwgPath, False)
                End If
                Try

                    Dim sourceIds As List(Of ObjectId) = New List(Of ObjectId)
                    ' The handle is resolved in the working database after the switch, with
                    ' createIfNotFound False. A handle with no object there raises an AutoCAD
                    ' exception, which is reported as the source object not being found.
                    sourceIds.Add(HostApplicationServices.WorkingDatabase.GetObjectId(False, New Handle(pickedEnt.Handle.Value), 0))
                    Autodesk.AutoCAD.Internal.Utils.SelectObjects(sourceIds.ToArray)
                    A.DwgTools.ZoomObjects(New ObjectIdCollection(sourceIds.ToArray))
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    MessageBox.Show("Unable to locate source object.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information)

                End Try
            Else
                MessageBox.Show("Drawing does not belong to active project.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Offers to delete existing roof lines, then creates new ones from the picked roof slabs.
    ''' Fewer than two picked slabs create nothing.
    ''' </summary>
    <CommandMethod("lspcRoofLines")>
    Public Sub RslvRoofLines()
        'select the plate and check if the roof lines need to be deleted
        Dim existingRoofLines As List(Of Entity) = A.DwgTools.GetRoofLines
        If existingRoofLines.Count > 0 Then
            If MessageBox.Show("Delete existing Roof Lines?", "GarbeRen", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                A.DwgTools.DeleteRoofLines(existingRoofLines)
            End If
        End If

        Dim ids As ArrayList = A.UserInput.SelectRoofSlabs
        If ids.Count > 1 Then
            A.DwgTools.CreateRoofLines(ids)
        End If
    End Sub

    ''' <summary>
    ''' Opens the server palette only when the license value reports server use; otherwise nothing
    ''' happens. AutoCAD runtime exceptions are swallowed.
    ''' </summary>
    <CommandMethod("lspcServer", CommandFlags.Session)>
    Public Sub lspecServer()
        Try
            If C.QLM.LicenseTools.IsServer(MyPlugin.thisApp.lv) Then
                A.psServer.OpenPalette()
            Else

            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Starts the server under the same license check, without a palette and without exception
    ''' handling.
    ''' </summary>
    <CommandMethod("lspcStartServer", CommandFlags.Session)>
    Public Sub lspecStartServer()

        If C.QLM.LicenseTools.IsServer(MyPlugin.thisApp.lv) Then
            A.psServer.StartServer()
        Else

        End If
    End Sub
End Class
