' Shows the option groups and option selections stored in an option link file and lets the user
' add, edit, copy, import and delete them. The view binds to the window itself, and its tree
' displays OptGroups. Each command passes the selected item and OptionLinkFile to EditOptionTools,
' then calls RefreshAll, which rebuilds OptGroups from the file. When an option selection is
' edited and a lspec file path was given, GarbeRenXml.FindReplaceOptSet is called on that file,
' and the find/replace records it returns are appended to FindReplaceResults.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GarbeRen.Common.Helpers
Imports GarbeRen.Common.Models

Public Class EditOptionLink


    ''' <summary>
    ''' Path of the lspec file. The constructor's default of an empty string turns off the
    ''' find/replace step in EditOpt.
    ''' </summary>
    Public Shared ReadOnly lspecFileProperty As DependencyProperty =
        DependencyProperty.Register("lspecFile", GetType(String), GetType(EditOptionLink))
    Public Property lspecFile As String
        Get
            Return GetValue(lspecFileProperty)
        End Get
        Set(value As String)
            SetValue(lspecFileProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Path used by every load and by every EditOptionTools call. If no file exists at this path,
    ''' RefreshAll leaves OptGroups empty.
    ''' </summary>
    Public Shared ReadOnly OptionLinkFileProperty As DependencyProperty =
        DependencyProperty.Register("OptionLinkFile", GetType(String), GetType(EditOptionLink))
    Public Property OptionLinkFile As String
        Get
            Return GetValue(OptionLinkFileProperty)
        End Get
        Set(value As String)
            SetValue(OptionLinkFileProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' RefreshAll replaces this collection rather than clearing it, so bindings are handed a new
    ''' instance on every refresh.
    ''' </summary>
    Public Shared ReadOnly OptGroupsProperty As DependencyProperty =
        DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(EditOptionLink))
    Public Property OptGroups As ObservableCollection(Of OptGroup)
        Get
            Return GetValue(OptGroupsProperty)
        End Get
        Set(value As ObservableCollection(Of OptGroup))
            SetValue(OptGroupsProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Starts as an empty list in the constructor and is only appended to. Results from several
    ''' edits in one session therefore pile up. Because it is a plain List, bound views are not told
    ''' about the additions.
    ''' </summary>
    Public Shared ReadOnly FindReplaceResultsProperty As DependencyProperty =
        DependencyProperty.Register("FindReplaceResults", GetType(List(Of FindReplace)), GetType(EditOptionLink))
    Public Property FindReplaceResults As List(Of FindReplace)
        Get
            Return GetValue(FindReplaceResultsProperty)
        End Get
        Set(value As List(Of FindReplace))
            SetValue(FindReplaceResultsProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Fills the tree for the first time once the window has loaded.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As Windows.RoutedEventArgs)
        RefreshAll()
    End Sub

    Private Sub Close_Click(sender As Object, e As Windows.RoutedEventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Resetting to an empty collection first means a missing file gives an empty tree instead of
    ''' leaving the previous groups on screen.
    ''' </summary>
    Sub RefreshAll()
        OptGroups = New Collections.ObjectModel.ObservableCollection(Of OptGroup)
        If IO.File.Exists(OptionLinkFile) Then
            OptGroups = GarbeRenXml.GetOptGroups(OptionLinkFile, Nothing, Nothing, True)
            ' Runs the selection evaluation over the freshly loaded groups with no sender, just as
            ' if a checkbox had changed.
            tvOptions_Checked(Nothing, Nothing)
        End If
    End Sub

    Sub tvOptions_Checked(sender As Object, e As Windows.RoutedEventArgs)
        EvalSelections.EvalOptions(sender, OptGroups, False)
    End Sub

    Private Sub tvOptions_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim tv As TreeView = sender
        EditOpt(tv.SelectedItem)
    End Sub

    ''' <summary>
    ''' Shared by double-click and EditOptCommand. Items that are neither a group nor a selection
    ''' fall through to the refresh.
    ''' </summary>
    Private Sub EditOpt(ByVal obj As Object)
        If TypeOf obj Is OptGroup Then
            EditOptionTools.EditOptGroup(obj, OptionLinkFile)
        ElseIf TypeOf obj Is OptSel Then
            Dim osOld As OptSel = obj
            Dim osNew As OptSel = EditOptionTools.EditOptSel(osOld, OptionLinkFile)

            If Not String.IsNullOrEmpty(lspecFile) Then
                ' This fires when any of Code, Name or Abbr differs. For example, old (Code "A",
                ' Name "X", Abbr "a") and new (Code "A", Name "X", Abbr "b") pass the test only
                ' because the Abbr changed.
                If Not (osOld.Code = osNew.Code AndAlso osOld.Name = osNew.Name) OrElse osOld.Abbr <> osNew.Abbr Then 'Code/Name change or Abbr change
                    ' Finds the option selections in the lspec file whose Code equals the old
                    ' code. Replacements are collected only when there are none.
                    Dim optsels = GarbeRenXml.GetOptSels(lspecFile, False).Where(Function(osMain) osMain.Code = osOld.Code)
                    If optsels.Count < 1 Then
                        For Each fr In GarbeRenXml.FindReplaceOptSet(lspecFile, osOld, osNew)
                            FindReplaceResults.Add(fr)
                        Next
                    End If
                End If
            End If
        End If

        ' Reloads after every edit so the tree shows what was saved, even when nothing was edited.
        RefreshAll()
    End Sub

#Region "Commands"
    ''' <summary>
    ''' Each read builds a new RelayCommand. This is harmless because the command holds only
    ''' delegates to this window.
    ''' </summary>
    Public ReadOnly Property AddOptGroupCommand As ICommand
        Get
            Return New RelayCommand(
                AddressOf AddOptGroupCommand_Execute,
                AddressOf AddOptGroupCommand_CanExecute)
        End Get
    End Property
    Private Function AddOptGroupCommand_CanExecute(ByVal obj As [Object]) As Boolean
        Return True
    End Function
    Private Sub AddOptGroupCommand_Execute(ByVal obj As [Object])
        EditOptionTools.AddOptGroup(OptionLinkFile)

        RefreshAll()
    End Sub

    Public ReadOnly Property AddOptSelCommand As ICommand
        Get
            Return New RelayCommand(
                AddressOf AddOptSelCommand_Execute,
                AddressOf AddOptSelCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Adding a selection is enabled only after at least one group has loaded.
    ''' </summary>
    Private Function AddOptSelCommand_CanExecute(ByVal obj As [Object]) As Boolean
        If OptGroups.Count > 0 Then
            Return True
        End If

        Return False
    End Function
    Private Sub AddOptSelCommand_Execute(ByVal obj As [Object])
        ' Stays Nothing when the parameter is neither a group nor a selection. AddOptSel then
        ' receives Nothing.
        Dim og As OptGroup = Nothing
        If TypeOf obj Is OptGroup Then
            og = obj
        ElseIf TypeOf obj Is OptSel Then
            Dim os As OptSel = obj
            og = os.OptGroup
        End If

        EditOptionTools.AddOptSel(og, OptionLinkFile)

        RefreshAll()
    End Sub

    Public ReadOnly Property EditOptCommand As ICommand
        Get
            Return New RelayCommand(
                AddressOf EditOptCommand_Execute,
                AddressOf EditOptCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Edit and copy need the command parameter to be a group or a selection.
    ''' </summary>
    Private Function EditOptCommand_CanExecute(ByVal obj As [Object]) As Boolean
        If TypeOf obj Is OptGroup Or TypeOf obj Is OptSel Then
            Return True
        End If

        Return False
    End Function
    Private Sub EditOptCommand_Execute(ByVal obj As [Object])
        EditOpt(obj)
    End Sub

    Public ReadOnly Property CopyOptCommand As ICommand
        Get
            Return New RelayCommand(
                AddressOf CopyOptCommand_Execute,
                AddressOf CopyOptCommand_CanExecute)
        End Get
    End Property
    Private Function CopyOptCommand_CanExecute(ByVal obj As [Object]) As Boolean
        If TypeOf obj Is OptGroup Or TypeOf obj Is OptSel Then
            Return True
        End If

        Return False
    End Function
    Private Sub CopyOptCommand_Execute(ByVal obj As [Object])
        If TypeOf obj Is OptGroup Then
            Dim og As OptGroup = obj
            EditOptionTools.CopyOptGroup(og, OptionLinkFile)
        ElseIf TypeOf obj Is OptSel Then
            Dim os As OptSel = obj
            EditOptionTools.CopyOptSel(os, OptionLinkFile)
        End If

        RefreshAll()
    End Sub

    Public ReadOnly Property ImportOptCommand As ICommand
        Get
            Return New RelayCommand(
                AddressOf ImportOptCommand_Execute,
                AddressOf ImportOptCommand_CanExecute)
        End Get
    End Property
    Private Function ImportOptCommand_CanExecute(ByVal obj As [Object]) As Boolean
        Return True
    End Function
    Private Sub ImportOptCommand_Execute(ByVal obj As [Object])
        ' Passes a snapshot list of the groups currently loaded, not the bound collection.
        EditOptionTools.ImportOpt(OptGroups.ToList, OptionLinkFile)

        RefreshAll()
    End Sub

    Public ReadOnly Property DeleteOptCommand As ICommand
        Get
            Return New RelayCommand(
                AddressOf DeleteOptCommand_Execute,
                AddressOf DeleteOptCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Groups can always be deleted. Selections flagged IsDefault cannot.
    ''' </summary>
    Private Function DeleteOptCommand_CanExecute(ByVal obj As [Object]) As Boolean
        If TypeOf obj Is OptGroup Or TypeOf obj Is OptSel Then
            If TypeOf obj Is OptSel Then
                Dim os As OptSel = obj
                If os.IsDefault = True Then
                    Return False
                End If
            End If

            Return True
        End If
        Return False
    End Function
    Private Sub DeleteOptCommand_Execute(ByVal obj As [Object])
        If TypeOf obj Is OptGroup Then
            Dim og As OptGroup = obj
            EditOptionTools.DelOptGroup(og, OptionLinkFile)
        ElseIf TypeOf obj Is OptSel Then
            Dim os As OptSel = obj
            EditOptionTools.DelOptSel(os, OptionLinkFile)
        End If

        RefreshAll()
    End Sub
#End Region

    ''' <summary>
    ''' The lspec path is optional. Leaving it empty turns off the find/replace step.
    ''' </summary>
    Public Sub New(ByVal _linkfile As String, Optional _lspecfile As String = "")

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        OptionLinkFile = _linkfile
        lspecFile = _lspecfile
        OptGroups = New ObservableCollection(Of OptGroup)
        FindReplaceResults = New List(Of FindReplace)

        ' Binding the window to itself lets XAML reach the dependency properties and command
        ' properties declared here.
        Me.DataContext = Me
    End Sub


End Class
