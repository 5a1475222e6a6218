' Provides the settings dialog for a project's lspec file: option links, file options, solve
' routines, per-layer keep rules, lot sheets, lot exclude folders and server folder settings.
' Callers assign lspecFile before the window loads, because Window_Loaded fills the option link,
' file option and solve routine lists from that file. Edits to these lists go straight to the
' lspec file through GarbeRenXml, and each list is then reloaded from disk. Layer rules are
' written into the drawing through DwgTools. Lot sheets and exclude folders are changed only in
' memory, while the dispatch queue and default job location are saved as AutoCAD settings as soon
' as the user picks a folder.
Imports GarbeRen.Common.Models
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Aec.Project

Namespace Views

''' <summary>
''' Interaction logic for Settings.xaml
''' </summary>
Partial Public Class Settings
    Inherits System.Windows.Window

    ''' <summary>
    ''' Path of the lspec file that every read and write in this window uses. The constructor does
    ''' not set it, so it must be assigned between New and the Loaded event.
    ''' </summary>
    Public lspecFile As String
    ''' <summary>
    ''' Backs a bindable error text. OkCommand_CanExecute resets it to an empty string each time WPF
    ''' re-queries the command.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(Settings))
    Public Property ErrorMessage() As String
        Get
            Return CStr(GetValue(ErrorMessageProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OriginalProjectSettingsProperty As DependencyProperty = DependencyProperty.Register("OriginalProjectSettings", GetType(ProjectSettings), GetType(Settings))
    Public Property OriginalProjectSettings() As ProjectSettings
        Get
            Return DirectCast(GetValue(OriginalProjectSettingsProperty), ProjectSettings)
        End Get
        Set(ByVal value As ProjectSettings)
            SetValue(OriginalProjectSettingsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly tmpProjectSettingsProperty As DependencyProperty = DependencyProperty.Register("tmpProjectSettings", GetType(ProjectSettings), GetType(Settings))
    Public Property tmpProjectSettings() As ProjectSettings
        Get
            Return DirectCast(GetValue(tmpProjectSettingsProperty), ProjectSettings)
        End Get
        Set(ByVal value As ProjectSettings)
            SetValue(tmpProjectSettingsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Each list below is a dependency property so XAML can bind to it through DataContext = Me.
    ''' The Refresh methods replace the whole collection instead of clearing it, and the property
    ''' change is what updates the bound controls.
    ''' </summary>
    Public Shared ReadOnly OptionLinksProperty As DependencyProperty = DependencyProperty.Register("OptionLinks", GetType(ObservableCollection(Of OptionLink)), GetType(Settings))
    Public Property OptionLinks() As ObservableCollection(Of OptionLink)
        Get
            Return DirectCast(GetValue(OptionLinksProperty), ObservableCollection(Of OptionLink))
        End Get
        Set(ByVal value As ObservableCollection(Of OptionLink))
            SetValue(OptionLinksProperty, value)
        End Set
    End Property

    Public Shared ReadOnly FileOptionsProperty As DependencyProperty = DependencyProperty.Register("FileOptions", GetType(ObservableCollection(Of FileOpt)), GetType(Settings))
    Public Property FileOptions() As ObservableCollection(Of FileOpt)
        Get
            Return DirectCast(GetValue(FileOptionsProperty), ObservableCollection(Of FileOpt))
        End Get
        Set(ByVal value As ObservableCollection(Of FileOpt))
            SetValue(FileOptionsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SolveRoutinesProperty As DependencyProperty = DependencyProperty.Register("SolveRoutines", GetType(ObservableCollection(Of AcadSolveRoutine)), GetType(Settings))
    Public Property SolveRoutines() As ObservableCollection(Of AcadSolveRoutine)
        Get
            Return DirectCast(GetValue(SolveRoutinesProperty), ObservableCollection(Of AcadSolveRoutine))
        End Get
        Set(ByVal value As ObservableCollection(Of AcadSolveRoutine))
            SetValue(SolveRoutinesProperty, value)
        End Set
    End Property

    Public Shared ReadOnly AutoDimsProperty As DependencyProperty = DependencyProperty.Register("AutoDims", GetType(ObservableCollection(Of GarbeRen.Acad.Common.Models.AutoDimSettings)), GetType(Settings))
    Public Property AutoDims() As ObservableCollection(Of GarbeRen.Acad.Common.Models.AutoDimSettings)
        Get
            Return DirectCast(GetValue(AutoDimsProperty), ObservableCollection(Of GarbeRen.Acad.Common.Models.AutoDimSettings))
        End Get
        Set(ByVal value As ObservableCollection(Of GarbeRen.Acad.Common.Models.AutoDimSettings))
            SetValue(AutoDimsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Selected item of the AutoDims list, for two-way binding from the view.
    ''' </summary>
    Public Shared ReadOnly SelAutoDimProperty As DependencyProperty = DependencyProperty.Register("SelAutoDim", GetType(GarbeRen.Acad.Common.Models.AutoDimSettings), GetType(Settings))
    Public Property SelAutoDim() As GarbeRen.Acad.Common.Models.AutoDimSettings
        Get
            Return DirectCast(GetValue(SelAutoDimProperty), GarbeRen.Acad.Common.Models.AutoDimSettings)
        End Get
        Set(ByVal value As GarbeRen.Acad.Common.Models.AutoDimSettings)
            SetValue(SelAutoDimProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SolveBlockSettingsProperty As DependencyProperty = DependencyProperty.Register("SolveBlockSettings", GetType(ObservableCollection(Of GarbeRen.Acad.Common.Models.SolveBlockSettings)), GetType(Settings))
    Public Property SolveBlockSettings() As ObservableCollection(Of GarbeRen.Acad.Common.Models.SolveBlockSettings)
        Get
            Return DirectCast(GetValue(SolveBlockSettingsProperty), ObservableCollection(Of GarbeRen.Acad.Common.Models.SolveBlockSettings))
        End Get
        Set(ByVal value As ObservableCollection(Of GarbeRen.Acad.Common.Models.SolveBlockSettings))
            SetValue(SolveBlockSettingsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Bound selection in the solve block settings list.
    ''' </summary>
    Public Shared ReadOnly SelSolveBlockSettingProperty As DependencyProperty = DependencyProperty.Register("SelSolveBlockSetting", GetType(GarbeRen.Acad.Common.Models.SolveBlockSettings), GetType(Settings))
    Public Property SelSolveBlockSetting() As GarbeRen.Acad.Common.Models.SolveBlockSettings
        Get
            Return DirectCast(GetValue(SelSolveBlockSettingProperty), GarbeRen.Acad.Common.Models.SolveBlockSettings)
        End Get
        Set(ByVal value As GarbeRen.Acad.Common.Models.SolveBlockSettings)
            SetValue(SelSolveBlockSettingProperty, value)
        End Set
    End Property

    Public Shared ReadOnly LayerOptionSettingsProperty As DependencyProperty = DependencyProperty.Register("LayerOptionSettings", GetType(ObservableCollection(Of GarbeRen.Acad.Common.Models.LayerOptionSettings)), GetType(Settings))
    Public Property LayerOptionSettings() As ObservableCollection(Of GarbeRen.Acad.Common.Models.LayerOptionSettings)
        Get
            Return DirectCast(GetValue(LayerOptionSettingsProperty), ObservableCollection(Of GarbeRen.Acad.Common.Models.LayerOptionSettings))
        End Get
        Set(ByVal value As ObservableCollection(Of GarbeRen.Acad.Common.Models.LayerOptionSettings))
            SetValue(LayerOptionSettingsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Selected layer option group. EditLayerOption and RemoveLayerOption read SelLayer and
    ''' Document from it, and do nothing or fail if it is Nothing.
    ''' </summary>
    Public Shared ReadOnly SelLayerOptionSettingProperty As DependencyProperty = DependencyProperty.Register("SelLayerOptionSetting", GetType(GarbeRen.Acad.Common.Models.LayerOptionSettings), GetType(Settings))
    Public Property SelLayerOptionSetting() As GarbeRen.Acad.Common.Models.LayerOptionSettings
        Get
            Return DirectCast(GetValue(SelLayerOptionSettingProperty), GarbeRen.Acad.Common.Models.LayerOptionSettings)
        End Get
        Set(ByVal value As GarbeRen.Acad.Common.Models.LayerOptionSettings)
            SetValue(SelLayerOptionSettingProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Folders under the lspec folder to leave out of lot processing. AddLotExcludeFolderCommand
    ''' and RemoveLotExcludeFolderCommand change this list only in memory.
    ''' </summary>
    Public Shared ReadOnly LotExcludeFoldersProperty As DependencyProperty = DependencyProperty.Register("LotExcludeFolders", GetType(ObservableCollection(Of DirectoryInfo)), GetType(Settings))
    Public Property LotExcludeFolders() As ObservableCollection(Of DirectoryInfo)
        Get
            Return DirectCast(GetValue(LotExcludeFoldersProperty), ObservableCollection(Of DirectoryInfo))
        End Get
        Set(ByVal value As ObservableCollection(Of DirectoryInfo))
            SetValue(LotExcludeFoldersProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Lot sheet rows, each pairing a drawing path relative to the lspec file with one layout name.
    ''' AddLotSheetCommand_Execute re-sorts the list after every add.
    ''' </summary>
    Public Shared ReadOnly LotSheetsProperty As DependencyProperty = DependencyProperty.Register("LotSheets", GetType(ObservableCollection(Of LotSheet)), GetType(Settings))
    Public Property LotSheets() As ObservableCollection(Of LotSheet)
        Get
            Return DirectCast(GetValue(LotSheetsProperty), ObservableCollection(Of LotSheet))
        End Get
        Set(ByVal value As ObservableCollection(Of LotSheet))
            SetValue(LotSheetsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Folder read from the AutoCAD server settings section in the constructor. DispatchQueue_Click
    ''' writes it back as soon as a folder is chosen.
    ''' </summary>
    Public Shared ReadOnly DispatchQueueProperty As DependencyProperty = DependencyProperty.Register("DispatchQueue", GetType(String), GetType(Settings))
    Public Property DispatchQueue() As String
        Get
            Return CStr(GetValue(DispatchQueueProperty))
        End Get
        Set(ByVal value As String)
            SetValue(DispatchQueueProperty, value)
        End Set
    End Property

    Public Shared ReadOnly DefaultJobLocationProperty As DependencyProperty = DependencyProperty.Register("DefaultJobLocation", GetType(String), GetType(Settings))
    Public Property DefaultJobLocation() As String
        Get
            Return CStr(GetValue(DefaultJobLocationProperty))
        End Get
        Set(ByVal value As String)
            SetValue(DefaultJobLocationProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Loaded from the server settings section in the constructor. Nothing in this class saves it
    ''' back.
    ''' </summary>
    Public Shared DefaultNotifyEmailAddressProperty As DependencyProperty = DependencyProperty.Register("DefaultNotifyEmailAddress", GetType(String), GetType(Settings))
    Public Property DefaultNotifyEmailAddress() As String
        Get
            Return CStr(GetValue(DefaultNotifyEmailAddressProperty))
        End Get
        Set(ByVal value As String)
            SetValue(DefaultNotifyEmailAddressProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Holds every value of the SourceDrawingCleanup enum, filled in the constructor, so a selector
    ''' can bind to the full list.
    ''' </summary>
    Public Shared SourceDrawingCleanupProperty As DependencyProperty = DependencyProperty.Register("SourceDrawingCleanup", GetType(ObservableCollection(Of Enums.SourceDrawingCleanup)), GetType(Settings))
    Public Property SourceDrawingCleanup() As ObservableCollection(Of Enums.SourceDrawingCleanup)
        Get
            Return DirectCast(GetValue(SourceDrawingCleanupProperty), ObservableCollection(Of Enums.SourceDrawingCleanup))
        End Get
        Set(ByVal value As ObservableCollection(Of Enums.SourceDrawingCleanup))
            SetValue(SourceDrawingCleanupProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Selected cleanup mode. It starts from the stored server setting and falls back to Ignore.
    ''' </summary>
    Public Shared SelSourceDrawingCleanupProperty As DependencyProperty = DependencyProperty.Register("SelSourceDrawingCleanup", GetType(Enums.SourceDrawingCleanup), GetType(Settings))
    Public Property SelSourceDrawingCleanup() As Enums.SourceDrawingCleanup
        Get
            Return CType(GetValue(SelSourceDrawingCleanupProperty), Enums.SourceDrawingCleanup)
        End Get
        Set(ByVal value As Enums.SourceDrawingCleanup)
            SetValue(SelSourceDrawingCleanupProperty, value)
        End Set
    End Property

#Region "Window Event Handlers"
    ''' <summary>
    ''' lspecFile is only known after construction, so the lists that come from the lspec file are
    ''' loaded here rather than in New.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.RefreshOptionLinks()
        Me.RefreshFileOptions()
        Me.RefreshSolveRoutines()
    End Sub

    ''' <summary>
    ''' Sets up empty collections and reads the server settings that do not depend on lspecFile.
    ''' DataContext is set last, so bindings first resolve against properties that are already
    ''' filled.
    ''' </summary>
    Public Sub New()
        Me.InitializeComponent()
        Me.OptionLinks = New ObservableCollection(Of OptionLink)
        Me.FileOptions = New ObservableCollection(Of FileOpt)
        Me.AutoDims = New ObservableCollection(Of GarbeRen.Acad.Common.Models.AutoDimSettings)
        Me.LayerOptionSettings = New ObservableCollection(Of GarbeRen.Acad.Common.Models.LayerOptionSettings)
        Me.SolveBlockSettings = New ObservableCollection(Of GarbeRen.Acad.Common.Models.SolveBlockSettings)
        Me.LotExcludeFolders = New ObservableCollection(Of DirectoryInfo)
        Me.LotSheets = New ObservableCollection(Of LotSheet)
        Me.DispatchQueue = GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DispatchQueueFolderSettingName)
        Me.DefaultJobLocation = GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DefaultJobLocationSettingName)
        Me.DefaultNotifyEmailAddress = GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DefaultNotifyEmailAddressSettingName)
        Me.SourceDrawingCleanup = New ObservableCollection(Of Enums.SourceDrawingCleanup)
        ' Enum.GetValues returns the members in ascending order of their numeric values, and the
        ' list keeps that order.
        For Each sdc As Object In System.Enum.GetValues(GetType(Enums.SourceDrawingCleanup))
            SourceDrawingCleanup.Add(sdc)
        Next
        ' The stored setting is assigned to the enum property and converted implicitly. If reading
        ' or converting it throws, for example when the value is missing or not a member name, the
        ' mode falls back to Ignore.
        Try
            Me.SelSourceDrawingCleanup = GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.SourceDrawingCleanupSettingName)
        Catch ex As Exception
            Me.SelSourceDrawingCleanup = Enums.SourceDrawingCleanup.Ignore
        End Try
        Me.DataContext = Me
    End Sub

    ''' <summary>
    ''' Reloads from the lspec file and replaces the collection. Each add, edit and delete of a
    ''' solve routine calls this afterwards, so the grid shows what was actually written.
    ''' </summary>
    Public Sub RefreshSolveRoutines()
        Me.SolveRoutines = New ObservableCollection(Of AcadSolveRoutine)(GarbeRen.Common.GarbeRenXml.GetSolveRoutines(lspecFile))
    End Sub

    Public Sub RefreshOptionLinks()
        Me.OptionLinks = New ObservableCollection(Of OptionLink)(GarbeRen.Common.GarbeRenXml.GetOptionLinks(lspecFile))
    End Sub

    Public Sub RefreshFileOptions()
        Me.FileOptions = New ObservableCollection(Of GarbeRen.Common.Models.FileOpt)(GarbeRen.Common.GarbeRenXml.GetFileOpts(lspecFile))
    End Sub

    ''' <summary>
    ''' The tree can hold nodes of other types. A double-click on anything other than an OptionLink
    ''' is ignored.
    ''' </summary>
    Private Sub OptionLinks_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim selItem = DirectCast(sender, TreeView).SelectedItem
        If TypeOf (selItem) Is OptionLink Then
            Me.EditOptionLinkOptions(DirectCast(selItem, OptionLink))
        End If
    End Sub

#End Region

#Region "Option Links"
    ''' <summary>
    ''' Opens the link editor on the link's own file. If that editor collected find/replace pairs,
    ''' the matching project files are renamed. The list is reloaded whether or not anything
    ''' changed.
    ''' </summary>
    Private Sub EditOptionLinkOptions(ByVal ol As OptionLink)
        Dim eol As New GarbeRen.Common.EditOptionLink(ol.FilePath, Me.lspecFile)
        Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(eol)
        If eol.FindReplaceResults.Count > 0 Then
            ProjectTools.RenameProjectFiles(eol.FindReplaceResults, True)
        End If
        Me.RefreshOptionLinks()
    End Sub

    ''' <summary>
    ''' Registers an existing XML file as an option link. GetOptionLink builds the link entry for
    ''' that path relative to the lspec file, and AddOptionLink stores it.
    ''' </summary>
    Private Sub AddOptionLink_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim lofd As New Forms.OpenFileDialog
        lofd.Filter = "xml files (*.xml)|*.xml"
        If lofd.ShowDialog = Windows.Forms.DialogResult.OK Then
            GarbeRen.Common.GarbeRenXml.AddOptionLink(Me.lspecFile, GarbeRen.Common.GarbeRenXml.GetOptionLink(Me.lspecFile, lofd.FileName))
            Me.RefreshOptionLinks()
        End If
    End Sub

    ''' <summary>
    ''' Creates a new option link file at the chosen path, adds it to the lspec file, then reloads
    ''' the list.
    ''' </summary>
    Private Sub CreateLinkFile_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim sfd As New Forms.SaveFileDialog
        sfd.Filter = "xml files (*.xml)|*.xml"
        sfd.Title = "New Option File"
        If sfd.ShowDialog = Windows.Forms.DialogResult.OK Then
            GarbeRen.Common.GarbeRenXml.AddOptionLink(Me.lspecFile, GarbeRen.Common.GarbeRenXml.CreateNewOptionLinkFile(sfd.FileName))
            Me.RefreshOptionLinks()
        End If
    End Sub
#End Region

#Region "File Options"

    ''' <summary>
    ''' A condition node stands for its parent option, so double-clicking a condition opens the
    ''' editor for the whole FileOpt.
    ''' </summary>
    Private Sub FileOptions_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim selItem = DirectCast(sender, TreeView).SelectedItem
        If TypeOf (selItem) Is FileOpt Then
            Me.EditFileOpt(TryCast(selItem, FileOpt))
        ElseIf TypeOf (selItem) Is FileOptCond Then
            Me.EditFileOpt(DirectCast(selItem, FileOptCond).FileOpt)
        End If
    End Sub
    ''' <summary>
    ''' Runs only while an AEC project is current, and otherwise just reloads the list. The editor
    ''' gets a flat list of the project's files. An existing option is re-read from the lspec file
    ''' by GUID, so the dialog works on a fresh copy rather than the tree item. The result is saved
    ''' only when the dialog returns True.
    ''' </summary>
    Private Sub EditFileOpt(ByVal fo As FileOpt)
        If ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            Dim projPath As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            Dim pm As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
            Dim p As Project = pm.OpenProject(OpenMode.ForRead, projPath.FullName)
            Dim eFileOpt As New EditFileOpt
            eFileOpt.lspecFile = Me.lspecFile
            ' Lists the current project's files as FileModel entries for the dialog to choose
            ' from. The lspec file and the opened project are passed to GetProjectFilesFlat.
            eFileOpt.Files = New ObservableCollection(Of FileModel)(ProjectTools.GetProjectFilesFlat(Me.lspecFile, p, True, True, Nothing, True))
            ' Nothing means a new option is being added, as AddFileOptCommand_Execute does.
            If fo Is Nothing Then
                fo = New FileOpt(Nothing)
            Else
                fo = GarbeRen.Common.GarbeRenXml.GetFileOpt(Me.lspecFile, fo.GUID)
            End If
            eFileOpt.FileOpt = fo
            ' Swaps the stored FileModel for the instance in Files whose path matches without
            ' regard to case, so the option and the dialog's file list refer to the same object.
            ' For example, a stored path "Plans\A.DWG" matches a listed "plans\a.dwg". A file no
            ' longer in the project clears the selection.
            If eFileOpt.FileOpt.FileModel IsNot Nothing Then
                Dim sel = From fm In eFileOpt.Files Where fm.FilePath.ToLower = fo.FileModel.FilePath.ToLower()
                If sel.Count > 0 Then
                    eFileOpt.FileOpt.FileModel = sel(0)
                Else
                    eFileOpt.FileOpt.FileModel = Nothing
                End If
            End If
            ' The dialog starts with Conditions(0) selected, so an option with no conditions gets
            ' one blank condition first. Without it the next line would fail on an empty list.
            If eFileOpt.FileOpt.Conditions.Count < 1 Then
                eFileOpt.FileOpt.Conditions.Add(New FileOptCond(eFileOpt.FileOpt, "", ""))
            End If
            eFileOpt.SelCond = eFileOpt.FileOpt.Conditions(0)
            ' ShowModalWindow returns a nullable Boolean, and only an explicit True saves.
            ' EditFileOpt also receives the project file path.
            If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(eFileOpt) Then
                GarbeRen.Common.GarbeRenXml.EditFileOpt(Me.lspecFile, projPath.FullName, eFileOpt.FileOpt)
            End If
        End If
        Me.RefreshFileOptions()
    End Sub
#End Region

#Region "Solve Routines"
    ''' <summary>
    ''' The cast and the call are wrapped so an unexpected sender or selection does nothing visible.
    ''' EditSolveRoutine shows its own errors.
    ''' </summary>
    Private Sub SolveRoutines_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            Dim selItem = DirectCast(sender, DataGrid).SelectedItem
            If TypeOf (selItem) Is AcadSolveRoutine Then
                Me.EditSolveRoutine(DirectCast(selItem, AcadSolveRoutine))
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The dialog receives the original routine and a field-by-field copy that keeps the same GUID.
    ''' Edits therefore land on the copy, and sr stays unchanged if the user cancels. On OK the copy
    ''' is written to the lspec file under the original GUID, then the grid is reloaded.
    ''' </summary>
    Private Sub EditSolveRoutine(ByVal sr As AcadSolveRoutine)
        Try
            Dim eSR As New EditSolveRoutine
            eSR.lspecFile = Me.lspecFile
            eSR.OriginalSolveRoutine = sr
            Dim tempSr As New AcadSolveRoutine(sr.Trigger, sr.Action, sr.ActionString, sr.ExecutePostMirror, sr.Rule, sr.IsEnabled, sr.GUID)
            eSR.tmpSolveRoutine = tempSr
            If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(eSR) Then
                GarbeRen.Common.GarbeRenXml.EditSolveRoutine(eSR.lspecFile, eSR.tmpSolveRoutine, sr.GUID)
                Me.RefreshSolveRoutines()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
#End Region


#Region "Dispatch Queue"
    ''' <summary>
    ''' The folder is saved to the server settings at once, independent of whether the dialog is
    ''' later closed with OK or Cancel.
    ''' </summary>
    Private Sub DispatchQueue_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim sfd As New Forms.FolderBrowserDialog
        If sfd.ShowDialog = Windows.Forms.DialogResult.OK Then
            Me.DispatchQueue = sfd.SelectedPath
            GarbeRenDefaults.SaveAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DispatchQueueFolderSettingName, Me.DispatchQueue)
        End If
    End Sub

    ''' <summary>
    ''' Same as the dispatch queue: the chosen folder is written to the server settings at once.
    ''' </summary>
    Private Sub DefaultJobLocation_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim sfd As New Forms.FolderBrowserDialog
        If sfd.ShowDialog = Windows.Forms.DialogResult.OK Then
            Me.DefaultJobLocation = sfd.SelectedPath
            GarbeRenDefaults.SaveAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DefaultJobLocationSettingName, Me.DefaultJobLocation)
        End If
    End Sub
#End Region

#Region "Layer Options"

    Private Sub LayerOption_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        EditLayerOption()
    End Sub
    ''' <summary>
    ''' Edits the keep rule stored on the selected layer's record, then rewrites the layer's
    ''' description from what was saved. It returns quietly when no layer is selected.
    ''' </summary>
    Private Sub EditLayerOption()
        If Me.SelLayerOptionSetting Is Nothing OrElse Me.SelLayerOptionSetting.SelLayer Is Nothing Then Return
        Dim ltr = Me.SelLayerOptionSetting.SelLayer.LayerTableRecord
        Dim eOpt As New EditLayerOpt
        eOpt.lspecFile = Me.lspecFile
        ' Layer choices come from the layer's own database. A blank LayerModel at index 0 gives
        ' the dialog a "no layer" entry for the else-if target.
        Dim lyrs As New ObservableCollection(Of Acad.Common.Models.LayerModel)(Common.DwgTools.GetLayers(ltr.Database, True))
        lyrs.Insert(0, New Acad.Common.Models.LayerModel)
        eOpt.Layers = lyrs
        Dim opt As Acad.Common.Models.LayerOpt
        ' The layer's stored option is read inside a transaction on that database. A layer without
        ' one gets a new LayerOpt bound to this record, so a later save knows where to write.
        Using ltr.Database.TransactionManager.StartTransaction
            opt = Common.DwgTools.GetLayerOpt(ltr)
            If opt Is Nothing Then
                eOpt.LayerOpt = New Acad.Common.Models.LayerOpt
                eOpt.LayerOpt.LayerTableRecord = ltr
            Else
                eOpt.LayerOpt = opt
            End If
        End Using
        ' The stored else-if layer is matched by name and replaced with the instance from Layers,
        ' so the dialog's selection points at an item in its own list.
        If eOpt.LayerOpt.ElseIfLayer IsNot Nothing Then
            For Each layer As GarbeRen.Acad.Common.Models.LayerModel In eOpt.Layers
                If layer.Name = eOpt.LayerOpt.ElseIfLayer.Name Then
                    eOpt.LayerOpt.ElseIfLayer = layer
                    Exit For
                End If
            Next
        End If
        Try
            If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(eOpt) Then
                ' An empty rule means the user cleared the option, so the whole extension
                ' dictionary entry is removed instead of saving an empty rule.
                If String.IsNullOrEmpty(eOpt.LayerOpt.Rule) Then
                    Common.DwgTools.RemoveExtDict(Me.SelLayerOptionSetting.Document, ltr, GarbeRenDefaults.LayerOptDictName)
                Else
                    Common.DwgTools.SaveLayerOpt(Me.SelLayerOptionSetting.Document, ltr, eOpt.LayerOpt)
                End If
                'Now set the description for the layer
                Dim desc As String = ""
                ' Reads back what is now stored rather than trusting the dialog's copy, so the
                ' description matches the drawing.
                Dim layerOpt = Common.DwgTools.GetLayerOpt(ltr)
                If layerOpt IsNot Nothing Then
                    ' Produces e.g. "Keep If: A=1 Else If: B=2 Then: L2" for Rule "A=1",
                    ' ElseIfRule "B=2" and else layer "L2". The else part appears only when its
                    ' rule and its layer name are both non-empty. With no stored option the
                    ' description becomes empty.
                    If Not String.IsNullOrEmpty(layerOpt.Rule) Then
                        desc = "Keep If: " & layerOpt.Rule
                        If Not (String.IsNullOrEmpty(layerOpt.ElseIfRule) OrElse layerOpt.ElseIfLayer Is Nothing OrElse String.IsNullOrEmpty(layerOpt.ElseIfLayer.Name)) Then
                            desc &= " Else If: " & layerOpt.ElseIfRule & " Then: "
                            If Not String.IsNullOrEmpty(layerOpt.ElseIfLayer.Name) Then
                                desc &= layerOpt.ElseIfLayer.Name
                            End If
                        End If
                    End If
                End If
                ' Setting the description also changes RemoveLayerOptionCommand_CanExecute, which
                ' treats a non-empty description as a sign that an option exists.
                Me.SelLayerOptionSetting.SelLayer.LayerOptDescription = desc
            End If
        Catch ex As Exception
            'In case the layer is frozen or locked...
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Preview handling runs before the grid's own key processing. Setting Handled keeps Delete
    ''' from acting on rows and Return from moving the selection after the edit.
    ''' </summary>
    Private Sub LayerOption_PreviewKeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Input.Key.Delete Then
            Me.RemoveLayerOption()
            e.Handled = True
        ElseIf e.Key = Input.Key.Return Then
            EditLayerOption()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when the layer has no stored option. Otherwise it asks for confirmation,
    ''' removes the extension dictionary entry and clears the shown description. Any failure is
    ''' shown in a message box.
    ''' </summary>
    Private Sub RemoveLayerOption()
        Try
            Dim ltr = Me.SelLayerOptionSetting.SelLayer.LayerTableRecord
            Dim existingOpt = Common.DwgTools.GetLayerOpt(ltr)
            If existingOpt Is Nothing Then
                Return 'There's nothing to delete
            End If
            If MessageBox.Show("Remove Layer Option from " & Me.SelLayerOptionSetting.SelLayer.Name & " ?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                Dim layer = Me.SelLayerOptionSetting.SelLayer
                Common.DwgTools.RemoveExtDict(Me.SelLayerOptionSetting.Document, layer.LayerTableRecord, GarbeRenDefaults.LayerOptDictName)
                layer.LayerOptDescription = ""
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region

#Region "Commands"
    ''' <summary>
    ''' Each read of a command property creates a new RelayCommand around the two handlers. Bindings
    ''' normally read it once.
    ''' </summary>
    Public ReadOnly Property OkCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property

    Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
        Me.ErrorMessage = ""
        Return True
    End Function

    ''' <summary>
    ''' Setting DialogResult to True is what makes a ShowDialog caller receive True.
    ''' </summary>
    Private Sub OkCommand_Execute(ByVal obj As Object)
        Me.DialogResult = True
        Me.Close()
    End Sub

    Public ReadOnly Property CancelCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property

    Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Closes without setting DialogResult, so a modal caller receives False.
    ''' </summary>
    Private Sub CancelCommand_Execute(ByVal obj As Object)
        Me.Close()
    End Sub

    Public ReadOnly Property RemoveOptionLinkCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf RemoveOptionLinkCommand_Execute, AddressOf RemoveOptionLinkCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Enabled only when the command parameter is an OptionLink. This also keeps the DirectCast in
    ''' the execute handler from failing.
    ''' </summary>
    Private Function RemoveOptionLinkCommand_CanExecute(ByVal obj As Object) As Boolean
        If TypeOf (obj) Is OptionLink Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' After confirmation the link is removed from the lspec file, then the list is reloaded from
    ''' disk.
    ''' </summary>
    Private Sub RemoveOptionLinkCommand_Execute(ByVal obj As Object)
        If MessageBox.Show("Remove Option Link?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            GarbeRen.Common.GarbeRenXml.DelOptionLink(Me.lspecFile, DirectCast(obj, OptionLink))
            Me.RefreshOptionLinks()
        End If
    End Sub

    Public ReadOnly Property EditOptionLinkOptionsCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf EditOptionLinkOptionsCommand_Execute, AddressOf EditOptionLinkOptionsCommand_CanExecute)
        End Get
    End Property

    Private Function EditOptionLinkOptionsCommand_CanExecute(ByVal obj As Object) As Boolean
        If TypeOf (obj) Is OptionLink Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub EditOptionLinkOptionsCommand_Execute(ByVal ol As OptionLink)
        Me.EditOptionLinkOptions(ol)
    End Sub

    Public ReadOnly Property EditOptionLinkRuleCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf EditOptionLinkRuleCommand_Execute, AddressOf EditOptionLinkRuleCommand_CanExecute)
        End Get
    End Property

    Private Function EditOptionLinkRuleCommand_CanExecute(ByVal obj As Object) As Boolean
        If TypeOf (obj) Is OptionLink Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Opens the rule builder on the link's current rule and the option groups from the lspec file.
    ''' On OK the new rule string is written into ol itself. EditOptionLink then gets ol as both the
    ''' old and the new entry, and the list is reloaded.
    ''' </summary>
    Private Sub EditOptionLinkRuleCommand_Execute(ByVal ol As OptionLink)
        Dim ruleBuilder As New GarbeRen.Common.Views.RuleBuilder(lspecFile)
        ruleBuilder.Rule = New GarbeRen.Common.Models.OptRule(Me.lspecFile, ol.Rule)
        ruleBuilder.OptGroups = GarbeRen.Common.GarbeRenXml.GetOptGroups(Me.lspecFile, Nothing, Nothing, True)
        If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(ruleBuilder) Then
            ol.Rule = ruleBuilder.Rule.GetRuleString
            GarbeRen.Common.GarbeRenXml.EditOptionLink(Me.lspecFile, ol, ol)
            Me.RefreshOptionLinks()
        End If
    End Sub

    Public ReadOnly Property AddFileOptCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf AddFileOptCommand_Execute, AddressOf AddFileOptCommand_CanExecute)
        End Get
    End Property

    Private Function AddFileOptCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Passing Nothing makes EditFileOpt create a new FileOpt.
    ''' </summary>
    Private Sub AddFileOptCommand_Execute(ByVal obj As Object)
        EditFileOpt(Nothing)
    End Sub

    Public ReadOnly Property EditFileOptCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf EditFileOptCommand_Execute, AddressOf EditFileOptCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Both options and their conditions enable editing, because a condition is edited through its
    ''' parent.
    ''' </summary>
    Private Function EditFileOptCommand_CanExecute(ByVal obj As Object) As Boolean
        If TypeOf (obj) Is FileOpt OrElse TypeOf (obj) Is FileOptCond Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub EditFileOptCommand_Execute(ByVal obj As Object)
        If TypeOf (obj) Is FileOpt Then
            Me.EditFileOpt(TryCast(obj, FileOpt))
        ElseIf TypeOf (obj) Is FileOptCond Then
            Me.EditFileOpt(DirectCast(obj, FileOptCond).FileOpt)
        End If
    End Sub

    Public ReadOnly Property DeleteFileOptCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf DeleteFileOptCommand_Execute, AddressOf DeleteFileOptCommand_CanExecute)
        End Get
    End Property

    Private Function DeleteFileOptCommand_CanExecute(ByVal obj As Object) As Boolean
        If TypeOf (obj) Is FileOpt OrElse TypeOf (obj) Is FileOptCond Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Deleting while a condition is selected deletes its whole parent FileOpt, not just that
    ''' condition.
    ''' </summary>
    Private Sub DeleteFileOptCommand_Execute(ByVal obj As Object)
        If MessageBox.Show("Delete File Option?", "Delete?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            If TypeOf (obj) Is FileOpt Then
                GarbeRen.Common.GarbeRenXml.DeleteFileOpt(Me.lspecFile, TryCast(obj, FileOpt))
            ElseIf TypeOf (obj) Is FileOptCond Then
                GarbeRen.Common.GarbeRenXml.DeleteFileOpt(Me.lspecFile, DirectCast(obj, FileOptCond).FileOpt)
            End If
            Me.RefreshFileOptions()
        End If
    End Sub

    Public ReadOnly Property AddSolveRoutineCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf AddSolveRoutine_Execute, AddressOf AddSolveRoutine_CanExecute)
        End Get
    End Property

    Private Function AddSolveRoutine_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' OriginalSolveRoutine is Nothing here, which distinguishes adding from editing. The blank
    ''' routine is added to the lspec file only when the dialog returns True.
    ''' </summary>
    Private Sub AddSolveRoutine_Execute()
        Try
            Dim eSR As New EditSolveRoutine
            eSR.lspecFile = Me.lspecFile
            eSR.OriginalSolveRoutine = Nothing
            Dim tempSr As New AcadSolveRoutine
            eSR.tmpSolveRoutine = tempSr
            If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(eSR) Then
                GarbeRen.Common.GarbeRenXml.AddSolveRoutine(eSR.lspecFile, eSR.tmpSolveRoutine)
                Me.RefreshSolveRoutines()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Public ReadOnly Property EditSolveRoutineCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf EditSolveRoutine_Execute, AddressOf EditSolveRoutine_CanExecute)
        End Get
    End Property

    Private Function EditSolveRoutine_CanExecute(ByVal obj As Object) As Boolean
        If TypeOf (obj) Is AcadSolveRoutine Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub EditSolveRoutine_Execute(ByVal sr As AcadSolveRoutine)
        Me.EditSolveRoutine(sr)
    End Sub

    Public ReadOnly Property DeleteSolveRoutineCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf DeleteSolveRoutine_Execute, AddressOf DeleteSolveRoutine_CanExecute)
        End Get
    End Property

    Private Function DeleteSolveRoutine_CanExecute(ByVal obj As Object) As Boolean
        If TypeOf (obj) Is AcadSolveRoutine Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' After confirmation the routine is removed from the lspec file and the grid is reloaded.
    ''' Errors are shown in a message box.
    ''' </summary>
    Private Sub DeleteSolveRoutine_Execute(ByVal sr As AcadSolveRoutine)
        Try
            If MessageBox.Show("Delete Solve Routine?", "Delete?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                GarbeRen.Common.GarbeRenXml.DeleteSolveRoutine(Me.lspecFile, sr)
                Me.RefreshSolveRoutines()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    Public ReadOnly Property AddLotExcludeFolderCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf AddLotExcludeFolderCommand_Execute, AddressOf AddLotExcludeFolderCommand_CanExecute)
        End Get
    End Property

    Private Function AddLotExcludeFolderCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' A folder counts only if its path, ignoring case, lies inside the lspec file's folder and is not
    ''' that folder itself. For example, with the lspec in Jobs\A, Jobs\A\Old is kept and Jobs\A is
    ''' dropped without a message. The same folder can be added more than once. The list lives only
    ''' in LotExcludeFolders, and nothing is written to disk here.
    ''' </summary>
    Private Sub AddLotExcludeFolderCommand_Execute(ByVal obj As Object)
        ' The folder browser opens at the lspec file's folder and does not offer to create
        ' folders.
        Dim projFile As New FileInfo(Me.lspecFile)
        Dim fbd As New Forms.FolderBrowserDialog
        fbd.ShowNewFolderButton = False
        fbd.SelectedPath = projFile.DirectoryName
        If fbd.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' The separator is added after trimming, so "Jobs\A" becomes "Jobs\A\". A sibling such
            ' as "Jobs\AB" therefore fails the prefix test, while "Jobs\A\Old" passes.
            If fbd.SelectedPath.ToLower.StartsWith(projFile.DirectoryName.ToLower.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar) AndAlso fbd.SelectedPath.ToLower <> projFile.DirectoryName.ToLower Then
                Me.LotExcludeFolders.Add(New DirectoryInfo(fbd.SelectedPath))
            End If
        End If
    End Sub


    Public ReadOnly Property RemoveLotExcludeFolderCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf RemoveLotExcludeFolderCommand_Execute, AddressOf RemoveLotExcludeFolderCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Reads the list box selection directly instead of the command parameter. The execute handler
    ''' removes that same selected item.
    ''' </summary>
    Private Function RemoveLotExcludeFolderCommand_CanExecute(ByVal obj As Object) As Boolean
        If Me.lbLotExcludeFolders.SelectedItem Is Nothing Then Return False
        Return True
    End Function

    Private Sub RemoveLotExcludeFolderCommand_Execute(ByVal obj As Object)
        Me.LotExcludeFolders.Remove(DirectCast(Me.lbLotExcludeFolders.SelectedItem, DirectoryInfo))
    End Sub

    Public ReadOnly Property EditLotSheetRuleCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf EditLotSheetRuleCommand_Execute, AddressOf EditLotSheetRuleCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Always enabled. The execute handler expects a LotSheet parameter.
    ''' </summary>
    Private Function EditLotSheetRuleCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Changes only ls.Rule in memory. Unlike option links, nothing is written to the lspec file
    ''' here.
    ''' </summary>
    Private Sub EditLotSheetRuleCommand_Execute(ByVal ls As LotSheet)
        Dim ruleBuilder As New GarbeRen.Common.Views.RuleBuilder(lspecFile)
        ruleBuilder.Rule = New GarbeRen.Common.Models.OptRule(lspecFile, ls.Rule)
        ruleBuilder.OptGroups = GarbeRen.Common.GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True)
        If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(ruleBuilder) Then
            ls.Rule = ruleBuilder.Rule.GetRuleString
        End If
    End Sub


    Public ReadOnly Property AddLotSheetCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf AddLotSheetCommand_Execute, AddressOf AddLotSheetCommand_CanExecute)
        End Get
    End Property

    Private Function AddLotSheetCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Builds lot sheets from the chosen drawings without opening them in the editor. A drawing
    ''' with one layout becomes a row at once. A drawing with no layouts is skipped. Drawings with
    ''' several layouts are gathered and shown together in one SelectLayouts dialog.
    ''' </summary>
    Private Sub AddLotSheetCommand_Execute(ByVal obj As Object)
        Dim flags As Autodesk.AutoCAD.Windows.OpenFileDialog.OpenFileDialogFlags = Autodesk.AutoCAD.Windows.OpenFileDialog.OpenFileDialogFlags.AllowMultiple Or _
                                                            Autodesk.AutoCAD.Windows.OpenFileDialog.OpenFileDialogFlags.DoNotTransferRemoteFiles Or _
                                                            Autodesk.AutoCAD.Windows.OpenFileDialog.OpenFileDialogFlags.ForceDefaultFolder Or _
                                                            Autodesk.AutoCAD.Windows.OpenFileDialog.OpenFileDialogFlags.NoUrls
        Dim projFile As New FileInfo(Me.lspecFile)
        ' AutoCAD's file dialog, opened at the lspec file's folder, filtered to dwg and allowing
        ' several files to be picked.
        Dim ofd As New Autodesk.AutoCAD.Windows.OpenFileDialog("Add Lot Sheet(s)", projFile.DirectoryName, "dwg", "AddLotSheet", flags)
        If ofd.ShowDialog = Forms.DialogResult.OK Then
            'We need to gather information about each dwg selected so we can prompt the user for which layout(s) to add.
            Dim multiLayoutFiles As New List(Of FileModel)
            For Each dwgPath As String In ofd.GetFilenames
                ' A side database is created without default objects and without a document. It is
                ' read with shared read access so drawings open elsewhere can still be read. Using
                ' disposes it before the layout picker appears, so only the layout models are
                ' kept.
                Using db As New Database(False, True)
                    db.ReadDwgFile(dwgPath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                    Dim fm As New FileModel
                    ' Paths are stored relative to the lspec file, matching how FileModel paths
                    ' are used elsewhere in the lspec.
                    fm.FilePath = GarbeRen.Common.Tools.GetRelativePath(dwgPath, projFile.FullName)
                    Dim layouts = Common.DwgTools.GetDwgLayouts(db, fm)
                    If layouts.Count < 1 Then Continue For
                    ' E.g. A.dwg with only "Sheet1" adds one row right away, while B.dwg with "L1"
                    ' and "L2" waits for the picker. Each checked layout there becomes its own row
                    ' sharing B's FileModel.
                    If layouts.Count = 1 Then
                        Dim ls As New LotSheet(Nothing)
                        ls.FileModel = fm
                        ls.Layout = layouts(0).Name
                        Me.LotSheets.Add(ls)
                    Else
                        fm.Layouts = New ObservableCollection(Of LayoutModel)(layouts)
                        multiLayoutFiles.Add(fm)
                    End If
                End Using
            Next
            If multiLayoutFiles.Count > 0 Then
                Dim sl As New GarbeRen.Common.Views.SelectLayouts
                sl.FileModels = New ObservableCollection(Of FileModel)(multiLayoutFiles)
                If sl.ShowDialog Then
                    For Each fm In sl.FileModels
                        For Each lo In fm.Layouts
                            If lo.IsChecked Then
                                Dim ls As New LotSheet(Nothing)
                                ls.FileModel = fm
                                ls.Layout = lo.Name
                                Me.LotSheets.Add(ls)
                            End If
                        Next
                    Next
                End If
            End If
            ' Sorts by Sort using GarbeRenXml.SortOrder, then by layout name, then by file path.
            ' Assigning a new collection updates the grid, since OrderBy does not reorder the
            ' existing list in place.
            Me.LotSheets = New ObservableCollection(Of LotSheet)(Me.LotSheets.OrderBy(Function(ls) ls.Sort, GarbeRen.Common.GarbeRenXml.SortOrder).ThenBy(Function(ls) ls.Layout).ThenBy(Function(ls) ls.FileModel.FilePath))
        End If
    End Sub

    Public ReadOnly Property RemoveLotSheetCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf RemoveLotSheetCommand_Execute, AddressOf RemoveLotSheetCommand_CanExecute)
        End Get
    End Property

    Private Function RemoveLotSheetCommand_CanExecute(ByVal obj As Object) As Boolean
        If Me.dgLotSheets.SelectedItems.Count > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Selected rows are copied into a list first. Removing from LotSheets changes SelectedItems,
    ''' and doing that while enumerating it would throw.
    ''' </summary>
    Private Sub RemoveLotSheetCommand_Execute(ByVal obj As Object)
        Dim rmvList As New List(Of LotSheet)
        For Each ls In Me.dgLotSheets.SelectedItems
            rmvList.Add(CType(ls, LotSheet))
        Next
        For Each rls In rmvList
            Me.LotSheets.Remove(rls)
        Next
    End Sub

    Public ReadOnly Property EditLayerOptionCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf EditLayerOptionCommand_Execute, AddressOf EditLayerOptionCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' The Try turns a missing SelLayerOptionSetting or record into False. Layers that depend on an
    ''' external reference cannot be edited.
    ''' </summary>
    Private Function EditLayerOptionCommand_CanExecute(ByVal obj As Object) As Boolean
        Try
            If Me.SelLayerOptionSetting.SelLayer Is Nothing Then Return False
            If Me.SelLayerOptionSetting.SelLayer.LayerTableRecord.IsDependent Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub EditLayerOptionCommand_Execute(ByVal obj As Object)
        EditLayerOption()
    End Sub

    Public ReadOnly Property RemoveLayerOptionCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf RemoveLayerOptionCommand_Execute, AddressOf RemoveLayerOptionCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Also requires a non-empty LayerOptDescription, which EditLayerOption and RemoveLayerOption
    ''' keep in step with the stored option. A layer without a rule therefore cannot be targeted.
    ''' </summary>
    Private Function RemoveLayerOptionCommand_CanExecute(ByVal obj As Object) As Boolean
        Try
            If Me.SelLayerOptionSetting.SelLayer Is Nothing OrElse String.IsNullOrEmpty(Me.SelLayerOptionSetting.SelLayer.LayerOptDescription) Then Return False
            If Me.SelLayerOptionSetting.SelLayer.LayerTableRecord.IsDependent Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub RemoveLayerOptionCommand_Execute(ByVal obj As Object)
        RemoveLayerOption()
    End Sub

#End Region

End Class
End Namespace
