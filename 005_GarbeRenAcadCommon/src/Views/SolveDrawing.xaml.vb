' Shows a modal WPF dialog where the user picks options, an option set and cross-reference files,
' with the window acting as its own DataContext. The caller fills lspecFile and the collections,
' shows the window with ShowDialog and reads the outcome from DialogResult. On load, and whenever
' an option is checked, EvalSelections.EvalOptions re-evaluates OptGroups against Mirror. Choosing
' an option set first applies that set to the groups and then also checks every selection whose
' code is in the file's default option set.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models

Namespace Views
Public Class SolveDrawing
    ''' <summary>
    ''' Path of the option XML file that LoadOptSet_SelectionChanged reads defaults from; nothing in
    ''' this class assigns it, so the caller must set it before a set is chosen.
    ''' </summary>
    Public lspecFile As String

    ''' <summary>
    ''' Registered without metadata, so the default is False; the other dependency properties here
    ''' default to Nothing until the constructor fills them.
    ''' </summary>
    Public Shared ReadOnly MirrorProperty As DependencyProperty =
        DependencyProperty.Register(
            "Mirror",
            GetType(Boolean),
            GetType(SolveDrawing))

    Public Property Mirror() As Boolean
        Get
            Return GetValue(MirrorProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(MirrorProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OptGroupsProperty As DependencyProperty =
    DependencyProperty.Register(
        "OptGroups",
        GetType(ObservableCollection(Of GarbeRen.Common.Models.OptGroup)),
        GetType(SolveDrawing))

    Public Property OptGroups() As ObservableCollection(Of GarbeRen.Common.Models.OptGroup)
        Get
            Return GetValue(OptGroupsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of GarbeRen.Common.Models.OptGroup))
            SetValue(OptGroupsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OptSetsProperty As DependencyProperty =
        DependencyProperty.Register(
            "OptSets",
            GetType(ObservableCollection(Of OptSet)),
            GetType(SolveDrawing))

    Public Property OptSets() As ObservableCollection(Of OptSet)
        Get
            Return GetValue(OptSetsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of OptSet))
            SetValue(OptSetsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly LoadOptSetProperty As DependencyProperty =
    DependencyProperty.Register(
        "LoadOptSet",
        GetType(GarbeRen.Common.Models.OptSet),
        GetType(SolveDrawing))

    Public Property LoadOptSet() As GarbeRen.Common.Models.OptSet
        Get
            Return GetValue(LoadOptSetProperty)
        End Get
        Set(ByVal value As GarbeRen.Common.Models.OptSet)
            SetValue(LoadOptSetProperty, value)
        End Set
    End Property

    Public Shared ReadOnly XrefsProperty As DependencyProperty =
        DependencyProperty.Register(
            "Xrefs",
            GetType(FolderModel),
            GetType(SolveDrawing))

    Public Property Xrefs() As FolderModel
        Get
            Return GetValue(XrefsProperty)
        End Get
        Set(ByVal value As FolderModel)
            SetValue(XrefsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Runs EvalOptions once with a Nothing sender so the initial state of OptGroups is evaluated
    ''' before the user checks anything.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        tvOptions_Checked(Nothing, Nothing)
    End Sub

    Private Sub LoadOptSet_SelectionChanged(sender As Object, e As EventArgs)

        ' Both operands of And are evaluated, but they are only Is Nothing tests, so neither can
        ' throw.
        If Not OptGroups Is Nothing And Not LoadOptSet Is Nothing Then
            LoadOptSet.SelOptsFromGroups(OptGroups)

            Dim defSelOptSels = GarbeRenXml.GetDefaultOptSetOptSels(lspecFile, True)

            ' Check all that match
            For Each tmpOptGroup In OptGroups
                For Each tmpOptSel In tmpOptGroup.OptSels
                    ' Matching is by Code only and never clears a selection, e.g. defaults {A, B}
                    ' against selections A and C sets A and leaves C as it was.
                    Dim matchOptSels = defSelOptSels.Where(Function(tmpOS) tmpOS.Code = tmpOptSel.Code)
                    If matchOptSels.Count > 0 Then
                        tmpOptSel.IsSelected = True
                    End If
                Next
            Next

        End If

    End Sub

    Private Sub tvOptions_Checked(sender As Object, e As RoutedEventArgs)
        GarbeRen.Common.EvalSelections.EvalOptions(sender, OptGroups, Mirror)
    End Sub

    Public ReadOnly Property OkCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    Private Function OkCommand_CanExecute(obj As Object) As Boolean

        Return True

    End Function
    Private Sub OkCommand_Execute(po As PolyOpt)

        ' Setting DialogResult requires the window to have been opened with ShowDialog; True is
        ' what the caller reads as acceptance.
        Me.DialogResult = True
        Me.Close()

    End Sub

    Public ReadOnly Property CancelCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property
    Private Function CancelCommand_CanExecute(obj As Object) As Boolean

        Return True

    End Function
    Private Sub CancelCommand_Execute(po As PolyOpt)

        ' DialogResult is left unset, so ShowDialog returns False to the caller.
        Me.Close()

    End Sub

    Public ReadOnly Property FolderClickCommand As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf FolderClickCommand_Execute, AddressOf FolderClickCommand_CanExecute)
        End Get
    End Property

    Private Function FolderClickCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub FolderClickCommand_Execute(fm As FolderModel)
        ' Copies the folder's own checked state onto all of its files.
        If fm.IsSelected Then

            fm.SelAllFiles(True)
        Else
            fm.SelAllFiles(False)
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
        ' Each instance gets fresh collections here, so windows never share one list and bindings
        ' never see Nothing.
        OptGroups = New ObservableCollection(Of GarbeRen.Common.Models.OptGroup)
        OptSets = New ObservableCollection(Of OptSet)
        Xrefs = New FolderModel
        Me.DataContext = Me
    End Sub
End Class
End Namespace
