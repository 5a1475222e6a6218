' Implements a modal dialog for choosing option sets and project sheets to solve. It binds to
' itself, so the dependency properties below are the data the XAML shows and edits, and each
' command property hands the view a RelayCommand. On load it seeds one option-set group and reads
' the stored solve index from the project's database; the refresh button instead scans the sheets
' and overwrites that index. The caller must set lspecFile before the window loads. After
' ShowDialog returns, the caller reads DialogResult, SolveUsed, SolveOnServer, Mirror and the
' selections held in the trees.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports Autodesk.Aec.Project
Imports System.Windows.Input
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models

Namespace Views
Public Class SolveOptionSets
    Inherits Window

    ''' <summary>
    ''' Mirror is forced back to False by SolveOnServerCommand when solving on the server is turned
    ''' on, so the two options are never both left on by that command.
    ''' </summary>
    Public Shared ReadOnly MirrorProperty As _
         DependencyProperty = DependencyProperty.Register("Mirror", _
                    GetType(Boolean), _
                    GetType(SolveOptionSets))

    ''' <summary>
    ''' OptGroups is the ordered pool of group names; each new entry in OptSetGroups takes its name
    ''' from this pool by position, and the pool's size caps how many groups can be added.
    ''' </summary>
    Public Shared ReadOnly OptGroupsProperty As _
        DependencyProperty = DependencyProperty.Register("OptGroups", _
                        GetType(System.Collections.ObjectModel.ObservableCollection(Of OptGroup)), _
                        GetType(SolveOptionSets))

    Public Shared ReadOnly OptSetsProperty As _
        DependencyProperty = DependencyProperty.Register("OptSets", _
                        GetType(System.Collections.ObjectModel.ObservableCollection(Of OptSet)), _
                        GetType(SolveOptionSets))

    ''' <summary>
    ''' OptSetsGrouped holds the tree built from OptSets and OptSetGroups by ReloadOptSets; it also
    ''' receives lspecFile when the window loads.
    ''' </summary>
    Public Shared ReadOnly OptSetsGroupedProperty As _
        DependencyProperty = DependencyProperty.Register("OptSetsGrouped", _
                        GetType(OptSetGroup), _
                        GetType(SolveOptionSets))

    Public Shared ReadOnly OptSetGroupsProperty As _
        DependencyProperty = DependencyProperty.Register("OptSetGroups", _
                        GetType(System.Collections.ObjectModel.ObservableCollection(Of OptGroup)), _
                        GetType(SolveOptionSets))

    Public Shared ReadOnly ProjectFilesProperty As _
        DependencyProperty = DependencyProperty.Register("ProjectFiles", _
                        GetType(FolderModel), _
                        GetType(SolveOptionSets))

    ''' <summary>
    ''' RefreshSolveIndex replaces this whole tree rather than editing it in place, so anything
    ''' bound to the old instance is rebound through the property change.
    ''' </summary>
    Public Shared ReadOnly UsedProjectFilesProperty As _
        DependencyProperty = DependencyProperty.Register("UsedProjectFiles", _
                        GetType(FolderModel), _
                        GetType(SolveOptionSets))

    Public Shared ReadOnly SolveOnServerProperty As _
        DependencyProperty = DependencyProperty.Register("SolveOnServer", _
                        GetType(Boolean), _
                        GetType(SolveOptionSets))

    ''' <summary>
    ''' DispatchQueue holds a folder path read from the AutoCAD settings in the constructor;
    ''' SolveOnServerCommand is enabled only while this folder exists.
    ''' </summary>
    Public Shared ReadOnly DispatchQueueProperty As _
        DependencyProperty = DependencyProperty.Register("DispatchQueue", _
                        GetType(String), _
                        GetType(SolveOptionSets))

    Public Property Mirror As Boolean
        Get
            Return CType(Me.GetValue(MirrorProperty), Boolean)
        End Get
        Set(value As Boolean)
            Me.SetValue(MirrorProperty, value)
        End Set
    End Property

    Public Property OptGroups As Global.System.Collections.ObjectModel.ObservableCollection(Of OptGroup)
        Get
            Return CType(Me.GetValue(OptGroupsProperty), System.Collections.ObjectModel.ObservableCollection(Of OptGroup))
        End Get
        Set(value As Global.System.Collections.ObjectModel.ObservableCollection(Of OptGroup))
            Me.SetValue(OptGroupsProperty, value)
        End Set
    End Property

    Public Property OptSets As Global.System.Collections.ObjectModel.ObservableCollection(Of OptSet)
        Get
            Return CType(Me.GetValue(OptSetsProperty), System.Collections.ObjectModel.ObservableCollection(Of OptSet))
        End Get
        Set(value As Global.System.Collections.ObjectModel.ObservableCollection(Of OptSet))
            Me.SetValue(OptSetsProperty, value)
        End Set
    End Property

    Public Property OptSetsGrouped As OptSetGroup
        Get
            Return CType(Me.GetValue(OptSetsGroupedProperty), OptSetGroup)
        End Get
        Set(value As OptSetGroup)
            Me.SetValue(OptSetsGroupedProperty, value)
        End Set
    End Property

    Public Property OptSetGroups As Global.System.Collections.ObjectModel.ObservableCollection(Of OptGroup)
        Get
            Return CType(Me.GetValue(OptSetGroupsProperty), System.Collections.ObjectModel.ObservableCollection(Of OptGroup))
        End Get
        Set(value As Global.System.Collections.ObjectModel.ObservableCollection(Of OptGroup))
            Me.SetValue(OptSetGroupsProperty, value)
        End Set
    End Property

    Public Property ProjectFiles As FolderModel
        Get
            Return CType(Me.GetValue(ProjectFilesProperty), FolderModel)
        End Get
        Set(value As FolderModel)
            Me.SetValue(ProjectFilesProperty, value)
        End Set
    End Property

    Public Property UsedProjectFiles As FolderModel
        Get
            Return CType(Me.GetValue(UsedProjectFilesProperty), FolderModel)
        End Get
        Set(value As FolderModel)
            Me.SetValue(UsedProjectFilesProperty, value)
        End Set
    End Property

    Public Property SolveOnServer As Boolean
        Get
            Return CType(Me.GetValue(SolveOnServerProperty), Boolean)
        End Get
        Set(value As Boolean)
            Me.SetValue(SolveOnServerProperty, value)
        End Set
    End Property

    Public Property DispatchQueue As String
        Get
            Return CType(Me.GetValue(DispatchQueueProperty), String)
        End Get
        Set(value As String)
            Me.SetValue(DispatchQueueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the grouped tree from snapshot lists of the current sets and groups.
    ''' RemoveOptSetGroupCommand calls it, so the tree follows the shortened group list.
    ''' </summary>
    Private Sub ReloadOptSets()
        OptSetsGrouped.BuildOptSetTree(OptSets.ToList, OptSetGroups.ToList, False)
    End Sub

    ''' <summary>
    ''' Rescans the sheets and saves a fresh index, keeping the wait cursor up for the whole
    ''' operation, which can be slow.
    ''' </summary>
    Private Sub RefreshUsedProjectFiles_Click(sender As Object, e As RoutedEventArgs)
        Using New WaitCursor
            RefreshSolveIndex(False)
        End Using
    End Sub

    ''' <summary>
    ''' With FromDB True the index comes from the database file; with False every sheet is scanned
    ''' and the result is saved back, overwriting the stored index. Either way each item is then
    ''' stamped with its last solve date, and a new file tree is built with the items attached.
    ''' Needs an open project, since the database path comes from the current project file.
    ''' </summary>
    Public Sub RefreshSolveIndex(FromDB As Boolean)
        ' The database sits beside the project file, e.g. a project at X\job.apj uses
        ' X\garberen.s3db.
        Dim fi As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
        Dim dbFile As String = fi.DirectoryName & "\garberen.s3db"
        Dim soList As List(Of SolveItem)
        If FromDB Then
            soList = GarbeRenSQL.GetSolveIndex(dbFile, lspecFile)
        Else
            soList = ProjectTools.GetAllSheetSolveItems()
            GarbeRenSQL.SaveSolveIndex(dbFile, soList)
        End If

        ' One log lookup per solve item, so the number of database queries grows with the item
        ' count.
        For Each si In soList
            si.DateSolved = GarbeRenSQL.GetSolveLogDate(dbFile, si)
        Next
        ' The tree is rebuilt from scratch, so any checkboxes the user had ticked are lost on
        ' every refresh.
        UsedProjectFiles = ProjectTools.GetProjectFiles(lspecFile, fi.FullName, True, True, Nothing)
        UsedProjectFiles.AddSolveItems(soList)

        ' Everything starts unchecked and expanded, so the user has to pick files or items
        ' explicitly before solving.
        UsedProjectFiles.SelAllFiles(False)
        UsedProjectFiles.ExpandAllFiles(True)
    End Sub

    ''' <summary>
    ''' Each read of the property builds a new RelayCommand; the OK, OK-used and cancel commands can
    ''' always execute.
    ''' </summary>
    Public ReadOnly Property OkCommand As ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    Private Function OkCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub OkCommand_Execute(obj As Object)
        ' Setting DialogResult on a window shown with ShowDialog makes ShowDialog return True.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Public ReadOnly Property OkUsedCommand As ICommand
        Get
            Return New RelayCommand(AddressOf OkUsedCommand_Execute, AddressOf OkUsedCommand_CanExecute)
        End Get
    End Property
    Private Function OkUsedCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Tells the caller which OK button was used: it stays False for OkCommand and becomes True
    ''' only for OkUsedCommand.
    ''' </summary>
    Public SolveUsed As Boolean = False
    Private Sub OkUsedCommand_Execute(obj As Object)
        SolveUsed = True
        Me.DialogResult = True
        Me.Close()
    End Sub

    Public ReadOnly Property CancelCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property
    Private Function CancelCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Closes without setting DialogResult, so ShowDialog returns False and SolveUsed is left as it
    ''' was.
    ''' </summary>
    Private Sub CancelCommand_Execute(po As PolyOpt)
        Me.Close()
    End Sub

    Public ReadOnly Property SolveOnServerCommand As ICommand
        Get
            Return New RelayCommand(AddressOf SolveOnServerCommand_Execute, AddressOf SolveOnServerCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Enabled only when DispatchQueue names a folder that exists. A null, empty or malformed path
    ''' makes DirectoryInfo throw, and that exception is swallowed so the command simply stays
    ''' disabled.
    ''' </summary>
    Private Function SolveOnServerCommand_CanExecute(obj As Object) As Boolean
        Try
            Dim dir As New DirectoryInfo(DispatchQueue)
            If dir.Exists Then Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Only acts when SolveOnServer is already True, turning Mirror off; turning server solving off
    ''' leaves Mirror unchanged.
    ''' </summary>
    Private Sub SolveOnServerCommand_Execute(obj As Object)
        If SolveOnServer Then
            Mirror = False
        End If
    End Sub

    'OptSets and their groupings
    Public ReadOnly Property AddOptSetGroupCommand As ICommand
        Get
            Return New RelayCommand(AddressOf AddOptSetGroupCommand_Execute, AddressOf AddOptSetGroupCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Allows another group only while fewer groups have been added than names exist. For example,
    ''' with 3 OptGroups and 2 OptSetGroups one more may be added, and with 3 and 3 none can be.
    ''' </summary>
    Private Function AddOptSetGroupCommand_CanExecute(obj As Object) As Boolean
        If OptGroups.Count < 1 Then Return False
        If OptSetGroups.Count >= OptGroups.Count Then Return False
        Return True
    End Function
    Private Sub AddOptSetGroupCommand_Execute(obj As Object)
        Dim o As New OptGroup
        Try
            ' The new group takes the name at index equal to the current group count, so the names
            ' are used in pool order. With 2 groups already added it gets OptGroups(2).Name; if
            ' that index is out of range, the exception is swallowed and the default name is kept.
            o.Name = OptGroups(OptSetGroups.Count).Name
        Catch ex As Exception
        End Try
        ' Adding a group does not call ReloadOptSets, unlike removal.
        OptSetGroups.Add(o)
    End Sub

    Public ReadOnly Property RemoveOptSetGroupCommand As ICommand
        Get
            Return New RelayCommand(AddressOf RemoveOptSetGroupCommand_Execute, AddressOf RemoveOptSetGroupCommand_CanExecute)
        End Get
    End Property
    Private Function RemoveOptSetGroupCommand_CanExecute(obj As Object) As Boolean
        If OptSetGroups.Count > 0 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Removes only the most recently added group, then rebuilds the tree. The count check repeats
    ''' the CanExecute rule in case Execute is called directly.
    ''' </summary>
    Private Sub RemoveOptSetGroupCommand_Execute(obj As Object)
        If OptSetGroups.Count > 0 Then
            OptSetGroups.RemoveAt(OptSetGroups.Count - 1)
            ReloadOptSets()
        End If
    End Sub

    Public ReadOnly Property OptSetGroupClickCommand As ICommand
        Get
            Return New RelayCommand(AddressOf OptSetGroupClickCommand_Execute, AddressOf OptSetGroupClickCommand_CanExecute)
        End Get
    End Property
    Private Function OptSetGroupClickCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Cascades the group's own checkbox state to all of its sets, ticking or clearing every one of
    ''' them.
    ''' </summary>
    Private Sub OptSetGroupClickCommand_Execute(osg As OptSetGroup)
        If osg.IsSelected Then
            osg.SelAllSets(True)
        Else
            osg.SelAllSets(False)
        End If
    End Sub

    'checkbox commands
    Public ReadOnly Property CheckAllCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CheckAllCommand_Execute, AddressOf CheckAllCommand_CanExecute)
        End Get
    End Property
    Private Function CheckAllCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' The argument's runtime type chooses the tree: an option-set group ticks its sets, and a
    ''' folder ticks its files. Any other argument does nothing, and the uncheck, expand and
    ''' collapse commands below use the same dispatch.
    ''' </summary>
    Private Sub CheckAllCommand_Execute(obj As Object)
        If TypeOf obj Is OptSetGroup Then
            Dim osg As OptSetGroup = CType(obj, OptSetGroup)
            osg.SelAllSets(True)
        ElseIf TypeOf obj Is FolderModel Then
            Dim fm As FolderModel = CType(obj, FolderModel)
            fm.SelAllFiles(True)
        End If
    End Sub

    Public ReadOnly Property CheckOutOfDateCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CheckOutOfDateCommand_Execute, AddressOf CheckOutOfDateCommand_CanExecute)
        End Get
    End Property
    Private Function CheckOutOfDateCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Ignores its argument and always works on UsedProjectFiles, letting that model decide which
    ''' solve items count as out of date.
    ''' </summary>
    Private Sub CheckOutOfDateCommand_Execute(obj As Object)
        UsedProjectFiles.SelOutOfDatSolveItems()
    End Sub

    Public ReadOnly Property UncheckAllCommand As ICommand
        Get
            Return New RelayCommand(AddressOf UncheckAllCommand_Execute, AddressOf UncheckAllCommand_CanExecute)
        End Get
    End Property
    Private Function UncheckAllCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub UncheckAllCommand_Execute(obj As Object)
        If TypeOf obj Is OptSetGroup Then
            Dim osg As OptSetGroup = CType(obj, OptSetGroup)
            osg.SelAllSets(False)
        ElseIf TypeOf obj Is FolderModel Then
            Dim fm As FolderModel = CType(obj, FolderModel)
            fm.SelAllFiles(False)
        End If
    End Sub

    'expander commands
    Public ReadOnly Property ExpandAllCommand As ICommand
        Get
            Return New RelayCommand(AddressOf ExpandAllCommand_Execute, AddressOf ExpandAllCommand_CanExecute)
        End Get
    End Property
    Private Function ExpandAllCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub ExpandAllCommand_Execute(obj As Object)
        If TypeOf obj Is OptSetGroup Then
            Dim osg As OptSetGroup = CType(obj, OptSetGroup)
            osg.ExpandAllSets(True)
        ElseIf TypeOf obj Is FolderModel Then
            Dim fm As FolderModel = CType(obj, FolderModel)
            fm.ExpandAllFiles(True)
        End If
    End Sub

    Public ReadOnly Property CollapseAllCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CollapseAllCommand_Execute, AddressOf CollapseAllCommand_CanExecute)
        End Get
    End Property
    Private Function CollapseAllCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub CollapseAllCommand_Execute(obj As Object)
        If TypeOf obj Is OptSetGroup Then
            Dim osg As OptSetGroup = CType(obj, OptSetGroup)
            osg.ExpandAllSets(False)
        ElseIf TypeOf obj Is FolderModel Then
            Dim fm As FolderModel = CType(obj, FolderModel)
            fm.ExpandAllFiles(False)
        End If
    End Sub

    Public ReadOnly Property FolderClickCommand As ICommand
        Get
            Return New RelayCommand(AddressOf FolderClickCommand_Execute, AddressOf FolderClickCommand_CanExecute)
        End Get
    End Property
    Private Function FolderClickCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Cascades a folder's checkbox state to all the files beneath it.
    ''' </summary>
    Private Sub FolderClickCommand_Execute(fm As FolderModel)
        If fm.IsSelected Then
            fm.SelAllFiles(True)
        Else
            fm.SelAllFiles(False)
        End If
    End Sub

    Public ReadOnly Property FileClickCommand As ICommand
        Get
            Return New RelayCommand(AddressOf FileClickCommand_Execute, AddressOf FileClickCommand_CanExecute)
        End Get
    End Property
    Private Function FileClickCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Cascades a file's checkbox state to all of its solve items.
    ''' </summary>
    Private Sub FileClickCommand_Execute(f As FileModel)
        If f.IsSelected Then
            f.SelAllSolveItems(True)
        Else
            f.SelAllSolveItems(False)
        End If
    End Sub

    ''' <summary>
    ''' Creates every collection and tree before the XAML bindings and CanExecute checks read them;
    ''' AddOptSetGroupCommand_CanExecute, for example, reads OptGroups.Count and would throw on
    ''' Nothing. Setting DataContext to Me makes the XAML bind directly to this window's properties
    ''' and commands.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        OptGroups = New ObjectModel.ObservableCollection(Of OptGroup)
        OptSets = New ObjectModel.ObservableCollection(Of OptSet)
        OptSetGroups = New ObjectModel.ObservableCollection(Of OptGroup)
        OptSetsGrouped = New OptSetGroup()
        ProjectFiles = New FolderModel
        UsedProjectFiles = New FolderModel
        DispatchQueue = GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DispatchQueueFolderSettingName)
        Me.DataContext = Me
    End Sub

    ''' <summary>
    ''' Must be set by the caller before the window loads; Window_Loaded passes it to
    ''' OptSetsGrouped, and RefreshSolveIndex uses it to read the index and build the file tree.
    ''' </summary>
    Public lspecFile As String
    ''' <summary>
    ''' Seeds the first group with the same indexing rule as AddOptSetGroupCommand, so it takes
    ''' OptGroups(0).Name. If OptGroups is still empty, the group is added anyway with its default
    ''' name. It then loads the stored solve index instead of rescanning the sheets.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        'pass lspecfile to group
        OptSetsGrouped.lspecFile = lspecFile
        Dim o As New OptGroup
        Try
            o.Name = OptGroups(OptSetGroups.Count).Name
        Catch ex As Exception
        End Try
        OptSetGroups.Add(o)

        RefreshSolveIndex(True)
    End Sub


End Class
End Namespace
