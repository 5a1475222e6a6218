Imports CommonLib = GarbeRen.Common
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports System.Xml.Linq
Imports Autodesk.Aec.Project
Imports GarbeRen.Acad.SSM.Models

Namespace Views
''' <summary>
''' The Quick Sheets palette: the project's sheet set as a tree, with copy, paste, delete and a
''' find and replace of option sets over the ticked sheets.
''' </summary>
Partial Public Class ucQuickSheets

    ''' <summary>
    ''' The sheets last copied; Paste puts copies of them into the chosen subset.
    ''' </summary>
    Private CopiedSheets As New List(Of SheetModel)

    ''' <summary>
    ''' Each list below is registered without a default. The constructor's RefreshAll fills them
    ''' before DataContext is set.
    ''' </summary>
    Public Shared ReadOnly SheetsProperty As DependencyProperty = DependencyProperty.Register("Sheets", GetType(SubsetModel), GetType(ucQuickSheets))
    ''' <summary>
    ''' Subsets is replaced as a whole on each refresh with what SheetTools.GetSubsets returns.
    ''' Bindings get the new list through SetValue rather than through change events.
    ''' </summary>
    Public Shared ReadOnly SubsetsProperty As DependencyProperty = DependencyProperty.Register("Subsets", GetType(List(Of SubsetModel)), GetType(ucQuickSheets))
    Public Shared ReadOnly PasteSubsetProperty As DependencyProperty = DependencyProperty.Register("PasteSubset", GetType(SubsetModel), GetType(ucQuickSheets))
    Public Shared ReadOnly OptSetsProperty As DependencyProperty = DependencyProperty.Register("OptSets", GetType(ObservableCollection(Of CommonLib.Models.OptSet)), GetType(ucQuickSheets))
    ''' <summary>
    ''' FindOptSet and ReplaceOptSet start as Nothing, and FindReplaceCommand stays disabled until
    ''' both are chosen.
    ''' </summary>
    Public Shared ReadOnly FindOptSetProperty As DependencyProperty = DependencyProperty.Register("FindOptSet", GetType(CommonLib.Models.OptSet), GetType(ucQuickSheets))
    Public Shared ReadOnly ReplaceOptSetProperty As DependencyProperty = DependencyProperty.Register("ReplaceOptSet", GetType(CommonLib.Models.OptSet), GetType(ucQuickSheets))

    ''' <summary>
    ''' The root subset of the tree. Its GetSelectedSheets feeds copy, delete and find and replace.
    ''' </summary>
    Public Property Sheets As SubsetModel
        Get
            Return GetValue(SheetsProperty)
        End Get
        Set(value As SubsetModel)
            SetValue(SheetsProperty, value)
        End Set
    End Property

    Public Property Subsets As List(Of SubsetModel)
        Get
            Return GetValue(SubsetsProperty)
        End Get
        Set(value As List(Of SubsetModel))
            SetValue(SubsetsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Nothing pastes at the root of the sheet set.
    ''' </summary>
    Public Property PasteSubset As SubsetModel
        Get
            ' RefreshAll does not clear PasteSubset, so it can still hold a model from the
            ' previous tree. Paste looks it up by Handle through SheetTools.GetSubset rather than
            ' using the model itself.
            Return GetValue(PasteSubsetProperty)
        End Get
        Set(value As SubsetModel)
            SetValue(PasteSubsetProperty, value)
        End Set
    End Property

    Public Property OptSets As ObservableCollection(Of CommonLib.Models.OptSet)
        Get
            Return GetValue(OptSetsProperty)
        End Get
        Set(value As ObservableCollection(Of CommonLib.Models.OptSet))
            SetValue(OptSetsProperty, value)
        End Set
    End Property

    Public Property FindOptSet As CommonLib.Models.OptSet
        Get
            Return GetValue(FindOptSetProperty)
        End Get
        Set(value As CommonLib.Models.OptSet)
            SetValue(FindOptSetProperty, value)
        End Set
    End Property

    Public Property ReplaceOptSet As CommonLib.Models.OptSet
        Get
            Return GetValue(ReplaceOptSetProperty)
        End Get
        Set(value As CommonLib.Models.OptSet)
            SetValue(ReplaceOptSetProperty, value)
        End Set
    End Property

#Region "Private Methods"

    ''' <summary>
    ''' Rereads the sheet set and the option sets from garberen.xml beside the project. With
    ''' IncludeXrefs each sheet also lists the option set drawings attached to it. With no project or
    ''' no garberen.xml the palette shows empty lists.
    ''' </summary>
    Public Sub RefreshAll(ByVal IncludeXrefs As Boolean)
        ' New instances, not cleared ones, so every tick and expansion state in the old tree is
        ' lost on each refresh.
        Sheets = New SubsetModel
        Subsets = New List(Of SubsetModel)
        OptSets = New ObservableCollection(Of CommonLib.Models.OptSet)
        If ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            ' Uses the folder of the project file; for example, a project file in C:\Jobs\P1 gives
            ' C:\Jobs\P1\garberen.xml.
            Dim fi As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            Dim lspecFile As String = fi.DirectoryName & "\garberen.xml"
            If File.Exists(lspecFile) Then
                ' One XDocument serves both the option sets and the sheet reading, so both see the
                ' same snapshot of the file.
                Dim xdoc As XDocument = XDocument.Load(lspecFile)
                OptSets = CommonLib.GarbeRenXml.GetOptSets(xdoc)
                Sheets = SheetTools.GetProjectSheets(xdoc, IncludeXrefs)
                Subsets = SheetTools.GetSubsets
            End If
        End If
    End Sub

#End Region

#Region "Commands"

    Public ReadOnly Property RefreshCommand As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf RefreshCommand_Execute)
        End Get
    End Property

    Private Sub RefreshCommand_Execute(obj As Object)
        ' Without xrefs, the sheets list no option set drawings.
        RefreshAll(False)
    End Sub

    Public ReadOnly Property RefreshWithOptionSetsCommand As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf RefreshWithOptionSetsCommand_Execute)
        End Get
    End Property

    Private Sub RefreshWithOptionSetsCommand_Execute(obj As Object)
        RefreshAll(True)
    End Sub

    Public ReadOnly Property CopyCommand As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf CopyCommand_Execute)
        End Get
    End Property

    Private Sub CopyCommand_Execute(obj As Object)
        ' Keeps references to the ticked sheet models as they are now. A later refresh builds new
        ' models, but CopiedSheets keeps the old ones, so Paste still works after a refresh. With
        ' nothing ticked, the list is empty.
        CopiedSheets = Sheets.GetSelectedSheets
    End Sub

    Public ReadOnly Property PasteCommand As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf PasteCommand_Execute)
        End Get
    End Property

    Private Sub PasteCommand_Execute(obj As Object)
        If PasteSubset Is Nothing Then
            SheetTools.PasteSheets(Nothing, CopiedSheets)
        Else
            ' The model only carries the subset's handle. GetSubset turns it back into the sheet
            ' set's subset for PasteSheets.
            SheetTools.PasteSheets(SheetTools.GetSubset(PasteSubset), CopiedSheets)
        End If
        ' Rereads without xrefs, so after a paste the tree no longer shows option set drawings,
        ' even if they were listed before.
        RefreshAll(False)
    End Sub

    Public ReadOnly Property DeleteCommand As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf DeleteCommand_Execute)
        End Get
    End Property

    Private Sub DeleteCommand_Execute(obj As Object)
        ' Answering No leaves the sheet set and the tree untouched, and no refresh runs.
        If MessageBox.Show("Delete the selected sheets?", "GarbeRen Quick Sheets", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            ' Ticked sheets are gathered from the whole tree, every subset included, before
            ' anything is deleted.
            SheetTools.DeleteSheets(Sheets.GetSelectedSheets)
            RefreshAll(False)
        End If
    End Sub

    Public ReadOnly Property FindReplaceCommand As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf FindReplaceCommand_Execute, AddressOf FindReplaceCommand_CanExecute)
        End Get
    End Property

    Private Function FindReplaceCommand_CanExecute(obj As Object) As Boolean
        ' Both picks are needed. Picking the same set for both is not prevented.
        Return FindOptSet IsNot Nothing AndAlso ReplaceOptSet IsNot Nothing
    End Function

    Private Sub FindReplaceCommand_Execute(obj As Object)
        ' FindeReplaceSheetOptSet takes lists, so each pick is wrapped as a one-item list.
        Dim findOptSets As New List(Of CommonLib.Models.OptSet) From {FindOptSet}
        Dim replaceOptSets As New List(Of CommonLib.Models.OptSet) From {ReplaceOptSet}
        SheetTools.FindeReplaceSheetOptSet(findOptSets, replaceOptSets, Sheets.GetSelectedSheets)
        ' Rereads with xrefs so that each sheet lists its option set drawings again and the
        ' replacement shows in the tree.
        RefreshAll(True)
    End Sub

#End Region

    ''' <summary>
    ''' RefreshAll runs before DataContext is set, so the first binding pass already sees the loaded
    ''' sheets and option sets.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        RefreshAll(False)
        DataContext = Me
    End Sub
End Class
End Namespace
