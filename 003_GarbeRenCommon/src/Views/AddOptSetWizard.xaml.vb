' A WPF window that builds option sets for the file in lspecFile and saves the ones the user
' ticks. Each set is a combination of options chosen across several selection trees. On load it
' builds one fixed tree per required group in tmpOptGroups, and later trees draw on the remaining
' groups. A new tree leaves out groups already selected in earlier trees. GenerateOptSets walks
' the trees recursively to form each combination, drops any that GarbeRenXml finds in the file,
' and hands the result to OptSetsGrouped for display under the levels in OptSetGroups. The window
' binds to itself, and lspecFile and tmpOptGroups must be set before it loads.
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Helpers
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Views
Public Class AddOptSetWizard : Inherits Window
    ''' <summary>
    ''' Path of the specification file passed to every GarbeRenXml call, both for reading groups and
    ''' existing sets and for saving new ones. It is read in Window_Loaded and copied into
    ''' OptSetsGrouped there.
    ''' </summary>
    Public lspecFile As String
    ''' <summary>
    ''' Number of trees built in Window_Loaded, one per required group. These trees sit at the front
    ''' of OptSelTrees, and RemoveTreeCommand never takes the count below this.
    ''' </summary>
    Public ReqCount As Integer

    ''' <summary>
    ''' Each value is a dependency property, so the XAML bindings follow it when the whole value is
    ''' replaced. GenerateOptSets does this with OptSets and Window_Loaded with OptSelTrees. The CLR
    ''' wrappers below only forward to GetValue and SetValue.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(AddOptSetWizard))
    Public Shared ReadOnly OptSelTreesProperty As DependencyProperty = DependencyProperty.Register("OptSelTrees", GetType(ObservableCollection(Of OptSelTreeCtrl)), GetType(AddOptSetWizard))
    Public Shared ReadOnly OptSetsProperty As DependencyProperty = DependencyProperty.Register("OptSets", GetType(ObservableCollection(Of OptSet)), GetType(AddOptSetWizard))
    Public Shared ReadOnly OptSetsGroupedProperty As DependencyProperty = DependencyProperty.Register("OptSetsGrouped", GetType(OptSetGroup), GetType(AddOptSetWizard))
    Public Shared ReadOnly OptSetGroupsProperty As DependencyProperty = DependencyProperty.Register("OptSetGroups", GetType(ObservableCollection(Of OptGroup)), GetType(AddOptSetWizard))
    ''' <summary>
    ''' The option groups supplied by the caller. Its required groups become the fixed trees, and
    ''' its count caps both trees and grouping levels. Its order names the grouping levels, and it
    ''' is passed to each OptSet to derive selections, code and name.
    ''' </summary>
    Public Shared ReadOnly tmpOptGroupsProperty As DependencyProperty = DependencyProperty.Register("tmpOptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(AddOptSetWizard))

    Public Property ErrorMessage() As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property
    Public Property OptSelTrees As ObservableCollection(Of OptSelTreeCtrl)
        Get
            Return GetValue(OptSelTreesProperty)
        End Get
        Set(value As ObservableCollection(Of OptSelTreeCtrl))
            SetValue(OptSelTreesProperty, value)
        End Set
    End Property
    Public Property OptSets As ObservableCollection(Of OptSet)
        Get
            Return GetValue(OptSetsProperty)
        End Get
        Set(value As ObservableCollection(Of OptSet))
            SetValue(OptSetsProperty, value)
        End Set
    End Property
    Public Property OptSetsGrouped As OptSetGroup
        Get
            Return GetValue(OptSetsGroupedProperty)
        End Get
        Set(value As OptSetGroup)
            SetValue(OptSetsGroupedProperty, value)
        End Set
    End Property
    Public Property OptSetGroups As ObservableCollection(Of OptGroup)
        Get
            Return GetValue(OptSetGroupsProperty)
        End Get
        Set(value As ObservableCollection(Of OptGroup))
            SetValue(OptSetGroupsProperty, value)
        End Set
    End Property
    Public Property tmpOptGroups As ObservableCollection(Of OptGroup)
        Get
            Return GetValue(tmpOptGroupsProperty)
        End Get
        Set(value As ObservableCollection(Of OptGroup))
            SetValue(tmpOptGroupsProperty, value)
        End Set
    End Property

    Private Sub tvOptions_Checked(sender As Object, e As RoutedEventArgs)

    End Sub
    ''' <summary>
    ''' Builds every combination of one selected option per tree. For example, 2 selected options in
    ''' tree 0 and 3 in tree 1 give 6 sets. With no tree, no sets are built. Each run replaces
    ''' OptSets with a new collection, so earlier ticks are lost and every new set starts ticked.
    ''' </summary>
    Private Sub GenerateOptSets()
        OptSets = New ObservableCollection(Of OptSet)
        If OptSelTrees.Count > 0 Then
            ' The first tree seeds the combinations: each selected option starts its own
            ' one-element list. The option is copied, so the new OptSel is not shared with the
            ' tree.
            Dim tree As OptSelTreeCtrl = OptSelTrees(0)
            For Each og As OptGroup In tree.OptGroups
                For Each optsel As OptSel In og.GetSelOpts
                    Dim tmpOptSels As New ObservableCollection(Of OptSel)
                    tmpOptSels.Add(New OptSel(optsel.Code, optsel.Name, optsel.Rule, optsel.Abbr, optsel.IsDefault, optsel.OptGroup))
                    If OptSelTrees.Count > 1 Then
                        ' Further trees extend the list recursively, and the set is then built at
                        ' the last level inside GetNextLevelOpts.
                        GetNextLevelOpts(tmpOptSels, 1)
                    Else
                        Dim ost As New OptSet
                        ost.IsSelected = True
                        ost.OptSels = tmpOptSels
                        ost.SelOptsFromGroups(tmpOptGroups)
                        ost.Code = ost.GetAutoCode(tmpOptGroups.ToList)
                        ost.Name = ost.GetAutoName(tmpOptGroups.ToList)
                        ' A combination is offered only when GetOptSet does not find it in the
                        ' file, so the list holds only sets the file lacks.
                        If GarbeRenXml.GetOptSet(lspecFile, ost, True) Is Nothing Then
                            OptSets.Add(ost)
                        End If
                    End If
                Next
            Next
        End If
        ' Runs even when no sets were built, so the grouped view is always rebuilt from the
        ' current OptSets and the levels in OptSetGroups.
        OptSetsGrouped.BuildOptSetTree(OptSets.ToList, OptSetGroups.ToList, True)
    End Sub
    ''' <summary>
    ''' Extends tmpOptSels with each selected option of tree c. For trees holding A,B and X,Y,Z, the
    ''' call for [A] with c = 1 yields [A,X], [A,Y] and [A,Z]. If more trees follow, each of these
    ''' recurses with c + 1, and only the last tree builds OptSets.
    ''' </summary>
    Private Sub GetNextLevelOpts(tmpOptSels As ObservableCollection(Of OptSel), c As Integer)
        Dim tree As OptSelTreeCtrl = OptSelTrees(c)
        For Each og As OptGroup In tree.OptGroups
            For Each optsel As OptSel In og.GetSelOpts
                ' A fresh copy of the prefix is made per option, so sibling branches never append
                ' to the same collection.
                Dim nextOptSels As New ObservableCollection(Of OptSel)
                For Each os As OptSel In tmpOptSels
                    nextOptSels.Add(New OptSel(os.Code, os.Name, os.Rule, os.Abbr, os.IsDefault, os.OptGroup))
                Next
                nextOptSels.Add(optsel)
                If c + 1 < OptSelTrees.Count Then
                    GetNextLevelOpts(nextOptSels, c + 1)
                Else
                    Dim ost As New OptSet
                    ost.IsSelected = True
                    ost.OptSels = nextOptSels
                    ost.SelOptsFromGroups(tmpOptGroups)
                    ost.Code = ost.GetAutoCode(tmpOptGroups.ToList)
                    ost.Name = ost.GetAutoName(tmpOptGroups.ToList)
                    If GarbeRenXml.GetOptSet(lspecFile, ost, True) Is Nothing Then
                        OptSets.Add(ost)
                    End If
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Each get returns a new RelayCommand over the paired methods; every command below follows the
    ''' same pattern.
    ''' </summary>
    Public ReadOnly Property OkCommand As ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' OK is enabled only while at least one generated set is ticked.
    ''' </summary>
    Private Function OkCommand_CanExecute(obj As Object) As Boolean
        Dim tmpOptSets As List(Of OptSet) = OptSets.Where(Function(ost) ost.IsSelected).ToList
        If tmpOptSets.Count > 0 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Saves the ticked sets, then regenerates so the list is rechecked against the updated file.
    ''' The window stays open afterwards, and only Cancel closes it.
    ''' </summary>
    Private Sub OkCommand_Execute(obj As Object)
        Dim tmpOptSets As List(Of OptSet) = OptSets.Where(Function(ost) ost.IsSelected).ToList
        If tmpOptSets.Count > 0 Then
            GarbeRenXml.AddOptSets(lspecFile, tmpOptSets)
        End If
        GenerateOptSets()
    End Sub
    Public ReadOnly Property CancelCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property
    Private Function CancelCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub CancelCommand_Execute(obj As Object)
        Me.Close()
    End Sub
    Public ReadOnly Property AddTreeCommand As ICommand
        Get
            Return New RelayCommand(AddressOf AddTreeCommand_Execute, AddressOf AddTreeCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' With no trees yet, a first tree may be added if any groups exist. Otherwise trees are capped
    ''' at the number of groups in tmpOptGroups, and each existing tree must have at least one
    ''' selected option. Example: 3 groups and 2 trees, both with a selection, gives True; at 3
    ''' trees it gives False.
    ''' </summary>
    Private Function AddTreeCommand_CanExecute(obj As Object) As Boolean
        'Cannot add a tree without restrictions, and if all of the available Option Groups that have restrictions are added.
        'Can add another tree WITH restrictions only if there is another Option Group added WITHOUT restrictions
        If OptSelTrees.Count < 1 And tmpOptGroups.Count > 0 Then
            Return True
        ElseIf OptSelTrees.Count < tmpOptGroups.Count Then
            For Each tree As OptSelTreeCtrl In OptSelTrees
                ' Reset per tree, and the inner loops stop at the first selected option found.
                Dim noneSelected As Boolean = True
                For Each og As OptGroup In tree.OptGroups
                    For Each osl As OptSel In og.OptSels
                        If osl.IsSelected Then
                            noneSelected = False
                            Exit For
                        End If
                    Next
                    If noneSelected = False Then
                        Exit For
                    End If
                Next
                If noneSelected Then
                    Return False
                End If
            Next
            Return True
        End If
        Return False
    End Function
    Private Sub AddTreeCommand_Execute(obj As Object)
        'Add a new tree
        Dim tree As New OptSelTreeCtrl
        ' The new tree loads its groups fresh from the file rather than sharing group objects with
        ' earlier trees.
        tree.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True)

        'Remove option groups from the tree which did not request more than one option (only auto-selected and required)
        Dim tmpOmitogs As List(Of OptGroup) = tree.OptGroups.Where(Function(og) og.RequireSel = True).ToList
        For Each tmpog As OptGroup In tmpOmitogs
            tree.OptGroups.Remove(tmpog)
        Next
        'Remove any option groups from the NEW tree that are already present in another tree
        For Each curTree As OptSelTreeCtrl In OptSelTrees
            ' Iterates over a copy because groups may be removed from curTree inside the loop.
            For Each curOptGroup As OptGroup In curTree.OptGroups.ToList
                'Find out if any have been selected, meaning remove these from all other trees
                If curOptGroup.IsSelected = True Then
                    For Each newOptGroup As OptGroup In tree.OptGroups.ToList
                        If newOptGroup.Name = curOptGroup.Name Then
                            tree.OptGroups.Remove(newOptGroup)
                        End If
                    Next
                Else
                    ' Adding a tree also prunes earlier trees down to their selected groups.
                    ' Removing the tree later does not restore what was pruned.
                    curTree.OptGroups.Remove(curOptGroup)
                End If
            Next
        Next
        Me.OptSelTrees.Add(tree)
    End Sub
    Public ReadOnly Property RemoveTreeCommand As ICommand
        Get
            Return New RelayCommand(AddressOf RemoveTreeCommand_Execute, AddressOf RemoveTreeCommand_CanExecute)
        End Get
    End Property
    Private Function RemoveTreeCommand_CanExecute(obj As Object) As Boolean
        If OptSelTrees.Count > Me.ReqCount Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Removes the last tree only; the required trees come first, so CanExecute keeps them. The
    ''' tree now last is re-enabled only when it lies beyond ReqCount, that is, when it is an added
    ''' tree.
    ''' </summary>
    Private Sub RemoveTreeCommand_Execute(obj As Object)
        OptSelTrees.RemoveAt(OptSelTrees.Count - 1)
        If OptSelTrees.Count > Me.ReqCount Then
            OptSelTrees(OptSelTrees.Count - 1).IsEnabled = True
        End If
    End Sub
    Public ReadOnly Property AddOptSetGroupCommand As ICommand
        Get
            Return New RelayCommand(AddressOf AddOptSetGroupCommand_Execute, AddressOf AddOptSetGroupCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Grouping levels need both groups and generated sets, and they cannot outnumber tmpOptGroups.
    ''' </summary>
    Private Function AddOptSetGroupCommand_CanExecute(obj As Object) As Boolean
        If tmpOptGroups.Count < 1 OrElse OptSets.Count < 1 Then
            Return False
        ElseIf OptSetGroups.Count >= tmpOptGroups.Count Then
            Return False
        Else
            Return True
        End If
    End Function
    Private Sub AddOptSetGroupCommand_Execute(obj As Object)
        Dim otg As New OptGroup
        Try
            ' The Nth level takes the name of the Nth group in tmpOptGroups. With groups [P, Q],
            ' the first add names P and the second Q, and a third is blocked by CanExecute. An
            ' index failure is swallowed, and the level is added with no name set.
            otg.Name = tmpOptGroups(OptSetGroups.Count).Name
        Catch ex As Exception
        End Try
        ' No regeneration happens here, so the new level shows in the grouped view at the next
        ' GenerateOptSets. Removal, by contrast, regenerates at once.
        OptSetGroups.Add(otg)
    End Sub
    Public ReadOnly Property RemoveOptSetGroupCommand As ICommand
        Get
            Return New RelayCommand(AddressOf RemoveOptSetGroupCommand_Execute, AddressOf RemoveOptSetGroupCommand_CanExecute)
        End Get
    End Property
    Private Function RemoveOptSetGroupCommand_CanExecute(obj As Object) As Boolean
        If tmpOptGroups.Count < 1 OrElse OptSets.Count < 1 Then
            Return False
        ElseIf OptSetGroups.Count > 0 Then
            Return True
        End If
        Return False
    End Function
    Private Sub RemoveOptSetGroupCommand_Execute(obj As Object)
        If OptSetGroups.Count > 0 Then
            OptSetGroups.RemoveAt(OptSetGroups.Count - 1)
        End If
        GenerateOptSets()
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
    ''' The command parameter must be an OptSetGroup. The group's current IsSelected value is copied
    ''' to all of its sets through SelAllSets.
    ''' </summary>
    Private Sub OptSetGroupClickCommand_Execute(osg As OptSetGroup)
        If osg.IsSelected Then
            osg.SelAllSets(True)
        Else
            osg.SelAllSets(False)
        End If
    End Sub
    Public ReadOnly Property GenerateOptSetsCommand As ICommand
        Get
            Return New RelayCommand(AddressOf GenerateOptSetsCommand_Execute, AddressOf GenerateOptSetsCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Every tree needs at least one selected option, the same test as in
    ''' AddTreeCommand_CanExecute. With no trees the loop is empty and it returns True, and
    ''' GenerateOptSets then builds no sets.
    ''' </summary>
    Private Function GenerateOptSetsCommand_CanExecute(obj As Object) As Boolean
        'If there is an option not checked (selected), do not allow a complete set to be generated.
        For Each tree As OptSelTreeCtrl In OptSelTrees
            Dim noneSelected As Boolean = True
            For Each og As OptGroup In tree.OptGroups
                For Each osl As OptSel In og.OptSels
                    If osl.IsSelected Then
                        noneSelected = False
                        Exit For
                    End If
                Next
                If noneSelected = False Then
                    Exit For
                End If
            Next
            If noneSelected Then
                Return False
            End If
        Next
        Return True
    End Function
    Private Sub GenerateOptSetsCommand_Execute(obj As Object)
        GenerateOptSets()
    End Sub
    Public ReadOnly Property CheckAllCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CheckAllCommand_Execute, AddressOf CheckAllCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' The handlers here and for UncheckAll take no parameter, which Visual Basic relaxed delegate
    ''' conversion allows, so the command parameter is ignored.
    ''' </summary>
    Private Function CheckAllCommand_CanExecute() As Boolean
        Return True
    End Function
    Private Sub CheckAllCommand_Execute()
        ' Ticking every set enables OkCommand whenever any sets exist, and UncheckAll below
        ' disables it.
        For Each os As OptSet In OptSets
            os.IsSelected = True
        Next
    End Sub
    Public ReadOnly Property UncheckAllCommand As ICommand
        Get
            Return New RelayCommand(AddressOf UncheckAllCommand_Execute, AddressOf UncheckAllCommand_CanExecute)
        End Get
    End Property
    Private Function UncheckAllCommand_CanExecute() As Boolean
        Return True
    End Function
    Private Sub UncheckAllCommand_Execute()
        For Each os As OptSet In OptSets
            os.IsSelected = False
        Next
    End Sub


    Public Sub New()
        Me.InitializeComponent()

        ' These collections are created before any binding reads them. tmpOptGroups is not created
        ' here and must come from the caller.
        OptSets = New ObservableCollection(Of OptSet)
        OptSetGroups = New ObservableCollection(Of OptGroup)
        OptSetsGrouped = New OptSetGroup
        OptSelTrees = New ObservableCollection(Of OptSelTreeCtrl)
        'Need to set the context to THIS so the datagrid gets the itemssource
        Me.DataContext = Me
    End Sub

    ''' <summary>
    ''' Builds one tree per required group. Each tree loads all groups from the file, keeps only the
    ''' one whose Name matches, and selects all of its options. With two required groups, two
    ''' single-group trees result and ReqCount becomes 2.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        OptSetsGrouped.lspecFile = Me.lspecFile
        Dim tmpTrees As New ObservableCollection(Of OptSelTreeCtrl)

        Dim tmpOGs As List(Of OptGroup) = tmpOptGroups.Where(Function(og) og.RequireSel = True).ToList
        For Each og As OptGroup In tmpOGs
            Dim tree As New OptSelTreeCtrl
            tree.IsEnabled = True
            tree.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True)


            tmpTrees.Add(tree)

            ' Iterates over a ToList copy because groups are removed from tree.OptGroups inside
            ' the loop.
            For Each otg As OptGroup In tree.OptGroups.ToList
                If otg.Name = og.Name Then
                    otg.SelAllOpts(True)
                Else
                    tree.OptGroups.Remove(otg)
                End If
            Next
        Next
        Me.ReqCount = tmpOGs.Count
        ' Assigned once all trees are built, replacing the constructor's empty collection in one
        ' step.
        OptSelTrees = tmpTrees
    End Sub


End Class
End Namespace
