Imports System.IO
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views

Namespace Views
Public Class ucEditOptions
    ''' <summary>
    ''' Full path of garberen.xml, or Nothing when no project is open; every edit command passes it
    ''' on as is.
    ''' </summary>
    Public lspecFile As String

    Public Shared ReadOnly OptGroupsProperty As DependencyProperty =
        DependencyProperty.Register(
            "OptGroups",
            GetType(ObservableCollection(Of GarbeRen.Common.Models.OptGroup)),
            GetType(ucEditOptions))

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
            GetType(ucEditOptions))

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
            GetType(ucEditOptions))

    Public Property LoadOptSet() As GarbeRen.Common.Models.OptSet
        Get
            Return GetValue(LoadOptSetProperty)
        End Get
        Set(ByVal value As GarbeRen.Common.Models.OptSet)
            SetValue(LoadOptSetProperty, value)
        End Set
    End Property

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)
        ' RefreshAll calls tvOptions_Checked only when the file exists, so this second call makes
        ' sure EvalOptions also runs when the collections stay empty.
        RefreshAll()
        tvOptions_Checked(Nothing, Nothing)
    End Sub

    Sub RefreshAll()
        ' Everything is reset first, so with no project or no file the tree shows empty and
        ' lspecFile stays Nothing.
        OptGroups = New ObservableCollection(Of GarbeRen.Common.Models.OptGroup)
        OptSets = New ObservableCollection(Of OptSet)
        lspecFile = Nothing
        If Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            ' Project Directory
            Dim fi As New FileInfo(Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)

            ' A project file in C:\Jobs\Lot1 gives C:\Jobs\Lot1\garberen.xml.
            lspecFile = fi.DirectoryName & "\garberen.xml"

            If File.Exists(lspecFile) Then
                Dim xdoc = XDocument.Load(lspecFile)
                OptGroups = GarbeRen.Common.GarbeRenXml.GetOptGroups(xdoc, Nothing, True)
                OptSets = GarbeRen.Common.GarbeRenXml.GetOptSets(xdoc)
                ' Re-evaluates the freshly loaded groups, because the new collection objects carry
                ' none of the previous evaluation.
                tvOptions_Checked(Nothing, Nothing)

                Try
                    ' Any exception while refreshing psGarbeRen.ucOptSets is swallowed, so the
                    ' data loaded above is kept either way.
                    psGarbeRen.ucOptSets.RefreshAll()
                Catch ex As Exception
                End Try
            End If
        End If

    End Sub

    Private Sub tvOptions_Checked(sender As Object, e As RoutedEventArgs)
        ' Always passes False as the mirror flag.
        GarbeRen.Common.EvalSelections.EvalOptions(sender, OptGroups, False)
    End Sub

    Private Sub tvOptions_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        ' The sender is the TreeView; if nothing is selected, EditOpt gets Nothing and does
        ' nothing, because neither type test matches.
        Dim selObj = CType(sender, TreeView).SelectedItem
        EditOpt(selObj)
    End Sub

    Private Sub EditOpt(obj As Object)
        If TypeOf obj Is OptGroup Then
            Dim og = CType(obj, OptGroup)
            ' Linked items are never edited, which matches EditOptCommand_CanExecute.
            If Not og.IsLinked Then
                Dim editOg = GarbeRen.Common.EditOptionTools.EditOptGroup(og, lspecFile)

                ' Rules are rewritten from the old lowercased group code to the new one, wrapped
                ' as OptSel values with an empty second argument; this happens even when the code
                ' did not change.
                GarbeRenXml.FindReplaceOptSelRules(lspecFile, New OptSel(og.Code.ToLower, ""), New OptSel(editOg.Code.ToLower, ""))

                RefreshAll()
            End If
        ElseIf TypeOf obj Is OptSel Then
            Dim os = CType(obj, OptSel)
            If Not os.IsLinked Then
                Dim editOs = GarbeRen.Common.EditOptionTools.EditOptSel(os, lspecFile)
                If Not String.IsNullOrEmpty(lspecFile) Then
                    ' Only a change to Code, Name or Abbr triggers rewriting, e.g. renaming "A1"
                    ' to "A2" does, while an edit that keeps all three does nothing here.
                    If os.Code <> editOs.Code OrElse os.Name <> editOs.Name OrElse os.Abbr <> editOs.Abbr Then
                        ' Option sets are rewritten first because that call returns the file
                        ' renames; the rules follow, and project files are renamed only when there
                        ' is at least one rename.
                        Dim finReps As List(Of FindReplace) = GarbeRenXml.FindReplaceOptSet(lspecFile, os, editOs)

                        GarbeRenXml.FindReplaceOptSelRules(lspecFile, os, editOs)

                        If finReps.Count > 0 Then
                            ProjectTools.RenameProjectFiles(finReps, True)
                        End If

                    End If
                End If

                RefreshAll()
            End If
        End If
    End Sub

    Private Sub DelOpt(obj As Object)
        If TypeOf obj Is OptGroup Then
            Dim og = CType(obj, OptGroup)
            ' Purging is offered only if the file deletion reports success, and only for the
            ' group's selections that are not linked.
            If GarbeRen.Common.EditOptionTools.DelOptGroup(og, lspecFile) Then
                Dim notLinked As List(Of OptSel) = og.OptSels.Where(Function(os) Not os.IsLinked).ToList
                If notLinked.Count > 0 Then
                    If MessageBox.Show("Purge Option Sets and Project Files?", "", MessageBoxButton.YesNo, MessageBoxImage.Question) = Windows.MessageBoxResult.Yes Then
                        If Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
                            ' Project Directory
                            Dim fi As New FileInfo(Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)

                            For Each os In notLinked
                                ' Each unlinked selection is purged separately, using the option
                                ' sets in the file that contain it and the full path of the
                                ' project file.
                                ProjectTools.PurgeOptionSets(lspecFile, fi.FullName, GarbeRenXml.GetOptSetsContaining(lspecFile, os))
                            Next
                        End If
                    End If
                End If
                ' Refreshes whether or not the user agreed to purge, as long as the deletion
                ' succeeded.
                RefreshAll()
            End If

        ElseIf TypeOf obj Is OptSel Then
            Dim os = CType(obj, OptSel)
            If GarbeRen.Common.EditOptionTools.DelOptSel(os, lspecFile) Then
                ' Unlike the group branch, this asks without checking whether the selection is
                ' linked, because DeleteOptCommand_CanExecute already blocks linked and default
                ' selections.
                If MessageBox.Show("Purge Option Sets and Project Files?", "", MessageBoxButton.YesNo, MessageBoxImage.Question) = Windows.MessageBoxResult.Yes Then
                    If Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
                        ' Project Directory
                        Dim fi As New FileInfo(Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)

                        ProjectTools.PurgeOptionSets(lspecFile, fi.FullName, GarbeRenXml.GetOptSetsContaining(lspecFile, os))
                    End If
                End If
                RefreshAll()
            End If
        End If
    End Sub

    Public ReadOnly Property AddOptGroupCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf AddOptGroupCommand_Execute, AddressOf AddOptGroupCommand_CanExecute)
        End Get
    End Property
    Private Function AddOptGroupCommand_CanExecute(obj As Object) As Boolean

        Return True

    End Function
    Private Sub AddOptGroupCommand_Execute(obj As Object)
        GarbeRen.Common.EditOptionTools.AddOptGroup(lspecFile)
        RefreshAll()
    End Sub

    Public ReadOnly Property AddOptSelCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf AddOptSelCommand_Execute, AddressOf AddOptSelCommand_CanExecute)
        End Get
    End Property
    Private Function AddOptSelCommand_CanExecute(obj As Object) As Boolean

        ' A selection needs a group to belong to, so this is disabled while the tree has no
        ' groups.
        If OptGroups.Count > 0 Then Return True
        Return False

    End Function
    Private Sub AddOptSelCommand_Execute(obj As Object)
        Dim og As OptGroup = Nothing
        If TypeOf obj Is OptGroup Then
            og = CType(obj, OptGroup)
        ElseIf TypeOf obj Is OptSel Then
            ' For a selection, the new selection goes into its parent group; for any other
            ' parameter og stays Nothing and is passed on that way.
            og = CType(obj, OptSel).OptGroup
        End If
        GarbeRen.Common.EditOptionTools.AddOptSel(og, lspecFile)
        RefreshAll()
    End Sub

    Public ReadOnly Property EditOptCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf EditOptCommand_Execute, AddressOf EditOptCommand_CanExecute)
        End Get
    End Property
    Private Function EditOptCommand_CanExecute(obj As Object) As Boolean

        ' Only unlinked groups and selections can be edited; any other parameter, including
        ' Nothing, disables the command.
        If TypeOf obj Is OptGroup Then
            If CType(obj, OptGroup).IsLinked Then Return False
            Return True
        ElseIf TypeOf obj Is OptSel Then
            If CType(obj, OptSel).IsLinked Then Return False
            Return True
        End If
        Return False

    End Function
    Private Sub EditOptCommand_Execute(obj As Object)
        EditOpt(obj)
    End Sub

    Public ReadOnly Property CopyOptCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf CopyOptCommand_Execute, AddressOf CopyOptCommand_CanExecute)
        End Get
    End Property
    Private Function CopyOptCommand_CanExecute(obj As Object) As Boolean

        ' Linked items can be copied, unlike edit and delete.
        If TypeOf obj Is OptGroup Or TypeOf obj Is OptSel Then Return (True)

        Return False

    End Function
    Private Sub CopyOptCommand_Execute(obj As Object)
        If TypeOf obj Is OptGroup Then
            GarbeRen.Common.EditOptionTools.CopyOptGroup(CType(obj, OptGroup), lspecFile)
        ElseIf TypeOf obj Is OptSel Then
            GarbeRen.Common.EditOptionTools.CopyOptSel(CType(obj, OptSel), lspecFile)
        End If

        RefreshAll()

    End Sub

    Public ReadOnly Property ImportOptCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf ImportOptCommand_Execute, AddressOf ImportOptCommand_CanExecute)
        End Get
    End Property
    Private Function ImportOptCommand_CanExecute(obj As Object) As Boolean

        Return True

    End Function
    Private Sub ImportOptCommand_Execute(obj As Object)
        ' Reads the current groups straight from the file, not from the bound OptGroups, and
        ' passes them to ImportOpt as a list.
        GarbeRen.Common.EditOptionTools.ImportOpt(GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, False).ToList, lspecFile)
        RefreshAll()
    End Sub

    Public ReadOnly Property DeleteOptCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf DeleteOptCommand_Execute, AddressOf DeleteOptCommand_CanExecute)
        End Get
    End Property
    Private Function DeleteOptCommand_CanExecute(obj As Object) As Boolean

        If TypeOf obj Is OptGroup Then
            If CType(obj, OptGroup).IsLinked Then Return False
            Return True
        ElseIf TypeOf obj Is OptSel Then
            ' Default selections are protected from deletion as well as linked ones.
            If CType(obj, OptSel).IsLinked OrElse CType(obj, OptSel).IsDefault Then Return False
            Return True
        End If
        Return False

    End Function
    Private Sub DeleteOptCommand_Execute(obj As Object)
        DelOpt(obj)
        Return
    End Sub

    Public ReadOnly Property ReloadCommand() As System.Windows.Input.ICommand
        Get
            Return New Common.Helpers.RelayCommand(AddressOf ReloadCommand_Execute, AddressOf ReloadCommand_CanExecute)
        End Get
    End Property
    Private Function ReloadCommand_CanExecute(obj As Object) As Boolean

        Return True

    End Function
    Private Sub ReloadCommand_Execute(obj As Object)
        RefreshAll()
    End Sub

    Public Sub New()
        InitializeComponent()
        Dim acadVersion As Version = Autodesk.AutoCAD.ApplicationServices.Core.Application.Version
        ' Version 23.1 or any 24.x or later passes, e.g. 23.0 fails, 23.1 passes and 25.0 passes
        ' through the first test.
        If acadVersion.Major >= 24 OrElse (acadVersion.Major >= 23 AndAlso acadVersion.Minor >= 1) Then
            Dim bC As New BrushConverter()
            Me.Background = CType(bC.ConvertFrom("#3B4453"), Brush)
        End If
        ' Empty collections give the bindings something to show until Loaded runs RefreshAll.
        OptGroups = New ObservableCollection(Of GarbeRen.Common.Models.OptGroup)
        OptSets = New ObservableCollection(Of OptSet)
        Me.DataContext = Me
    End Sub

End Class
End Namespace
