' Code-behind for a WPF panel that lists the option sets stored in garberen.xml beside the current
' project and lets the user add, copy, edit, delete, batch-edit and batch-copy them. RefreshAll
' finds the file and fills four dependency-property collections: the option groups, the flat
' option-set list, the grouping levels the user picks, and a root OptSetGroup tree built from the
' list and those levels. Each action opens a modal dialog, writes through GarbeRenXml or
' ProjectTools, and then calls ReloadOptSets, which rereads the file and rebuilds the same tree
' object. All of these read the shared lspecFile, so RefreshAll must have run with a project open
' before any action can load the file.
Imports AcadLib = GarbeRen.Acad.Common
Imports CommonLib = GarbeRen.Common
Imports System.Xml
Imports System.Xml.Linq
Imports System.Linq
Imports System.Collections.ObjectModel
Imports Autodesk.Aec.ApplicationServices
Imports Autodesk.Aec.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.GraphicsInterface
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Color

Imports Autodesk.Aec.Project
Imports Autodesk.Aec.Project.ProjectBaseServices
Imports System.IO
Imports System.CodeDom

Namespace Views
Partial Public Class ucOptionSets
    ''' <summary>
    ''' Path of garberen.xml next to the current project file. Only RefreshAll assigns it, and only
    ''' when a project is open. The other methods load it without checking.
    ''' </summary>
    Public lspecFile As String

    ''' <summary>
    ''' Registered with no metadata, so bindings see a change only when the whole collection is
    ''' replaced. RefreshAll and ReloadOptSets therefore assign new collections instead of clearing
    ''' the old ones.
    ''' </summary>
    Public Shared ReadOnly OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of CommonLib.Models.OptGroup)), GetType(ucOptionSets))
    Public Shared ReadOnly OptSetsProperty As DependencyProperty = DependencyProperty.Register("OptSets", GetType(ObservableCollection(Of CommonLib.Models.OptSet)), GetType(ucOptionSets))
    ''' <summary>
    ''' A single root node rather than a collection. The tree view shows its children, and the
    ''' delete and check commands query it for selected sets.
    ''' </summary>
    Public Shared ReadOnly OptSetsGroupedProperty As DependencyProperty = DependencyProperty.Register("OptSetsGrouped", GetType(CommonLib.Models.OptSetGroup), GetType(ucOptionSets))
    ''' <summary>
    ''' The grouping levels for the tree. They are typed as OptGroup, and each entry names one group
    ''' to nest by. The add and remove level commands grow and shrink this list from the end.
    ''' </summary>
    Public Shared ReadOnly OptSetGroupsProperty As DependencyProperty = DependencyProperty.Register("OptSetGroups", GetType(ObservableCollection(Of CommonLib.Models.OptGroup)), GetType(ucOptionSets))

    Public Property OptGroups As ObservableCollection(Of CommonLib.Models.OptGroup)
        Get
            Return GetValue(OptGroupsProperty)
        End Get
        Set(value As ObservableCollection(Of CommonLib.Models.OptGroup))
            SetValue(OptGroupsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The flat list of every option set in the file. The batch commands read IsSelected from these
    ''' objects, not from the tree.
    ''' </summary>
    Public Property OptSets As ObservableCollection(Of CommonLib.Models.OptSet)
        Get
            Return GetValue(OptSetsProperty)
        End Get
        Set(value As ObservableCollection(Of CommonLib.Models.OptSet))
            SetValue(OptSetsProperty, value)
        End Set
    End Property

    Public Property OptSetsGrouped As CommonLib.Models.OptSetGroup
        Get
            Return GetValue(OptSetsGroupedProperty)
        End Get
        Set(value As CommonLib.Models.OptSetGroup)
            SetValue(OptSetsGroupedProperty, value)
        End Set
    End Property

    Public Property OptSetGroups As ObservableCollection(Of CommonLib.Models.OptGroup)
        Get
            Return GetValue(OptSetGroupsProperty)
        End Get
        Set(value As ObservableCollection(Of CommonLib.Models.OptGroup))
            SetValue(OptSetGroupsProperty, value)
        End Set
    End Property

#Region "Private Methods"
    Public Sub RefreshAll()

        ' All four collections are replaced before the project check. With no open project or no
        ' garberen.xml the panel shows empty lists, not the previous project's data. CanExecute
        ' checks that read .Count also never meet Nothing.
        OptSetGroups = New ObservableCollection(Of CommonLib.Models.OptGroup)
        ' A new root each refresh. ReloadOptSets reuses this instance, so the lspecFile assigned
        ' to it below stays valid until the next refresh.
        OptSetsGrouped = New CommonLib.Models.OptSetGroup
        OptGroups = New ObservableCollection(Of CommonLib.Models.OptGroup)
        OptSets = New ObservableCollection(Of CommonLib.Models.OptSet)
        lspecFile = Nothing
        ' Without a current project, lspecFile stays Nothing and the collections stay empty.
        If ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            Dim fi As System.IO.FileInfo = New System.IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            ' The spec file is expected beside the project file. A project at
            ' C:\Projects\P1\P1.apj gives C:\Projects\P1\garberen.xml.
            lspecFile = fi.DirectoryName & "\garberen.xml"
            If System.IO.File.Exists(lspecFile) Then
                Dim xdoc As XDocument = XDocument.Load(lspecFile)

                ' Loads every option group from the parsed document. These are the groups that
                ' AddOptSetGroupCommand offers as levels.
                OptGroups = CommonLib.GarbeRenXml.GetOptGroups(xdoc, Nothing, True)
                OptSets = CommonLib.GarbeRenXml.GetOptSets(xdoc)

                ' Gives the tree root the spec path before it is built, so the tree holds the same
                ' file path as the panel.
                OptSetsGrouped.lspecFile = lspecFile
                ' OptSetGroups was reset above, so the tree is always built here with an empty
                ' level list. The user-chosen levels only take effect on a later ReloadOptSets.
                OptSetsGrouped.BuildOptSetTree(OptSets.ToList, OptSetGroups.ToList, False)
            Else

            End If
        End If

    End Sub

    ''' <summary>
    ''' Rereads the spec file instead of using in-memory objects, so everything the GarbeRenXml calls
    ''' wrote is shown. OptGroups is left as loaded. The tree is regrouped by the levels now in
    ''' OptSetGroups, which is why the level ComboBoxes call this when their selection changes.
    ''' </summary>
    Private Sub ReloadOptSets()
        ' When lspecFile is Nothing, Load throws. The callers that wrap this call in Try report
        ' that as a message box.
        Dim xdoc As XDocument = XDocument.Load(lspecFile)

        ' Replaces OptSets with new objects, so any list taken from the old collection still
        ' refers to the objects it had before the reload.
        OptSets = CommonLib.GarbeRenXml.GetOptSets(xdoc)

        ' Rebuilds into the existing root instead of assigning a new OptSetGroup, so the tree's
        ' binding to OptSetsGrouped stays on the same object.
        OptSetsGrouped.BuildOptSetTree(OptSets.ToList, OptSetGroups.ToList, False)

    End Sub

    Private Sub tvOptSets_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        Try

            ' The sender is the tree itself, and SelectedItem can be a group node or an option
            ' set. Only an option set opens the editor, and any exception is discarded.
            Dim tv As TreeView = CType(sender, TreeView)
            Dim o As Object = tv.SelectedItem
            If TypeOf (o) Is CommonLib.Models.OptSet Then
                EditOptSet(o)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Creates a new set. OriginalOptSet and tmpOptSet are both blank, so the dialog starts empty,
    ''' and only the edited tmpOptSet is written.
    ''' </summary>
    Private Sub AddOptSet()
        Try
            Dim xdoc As XDocument = XDocument.Load(lspecFile)
            Dim win As New CommonLib.Views.EditOptSet
            win.lspecFile = lspecFile
            win.OriginalOptSet = New CommonLib.Models.OptSet
            win.tmpOptSet = New CommonLib.Models.OptSet
            ' Passing Nothing as the selection list gives the dialog the full group list with no
            ' existing choices.
            win.OptGroups = CommonLib.GarbeRenXml.GetOptGroups(xdoc, Nothing, True)

            ' ShowModalWindow returns True only when the dialog is accepted. On cancel nothing is
            ' written or reloaded.
            If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(win) Then
                ' Appended as a new entry, then the file is reread so the list shows what was
                ' actually stored.
                CommonLib.GarbeRenXml.AddOptSet(lspecFile, win.tmpOptSet)
                ReloadOptSets()

                Try
                Catch ex As Exception
                End Try
            Else
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new set that starts from an existing one. OriginalOptSet stays blank, so the
    ''' dialog treats the result as a new set and the source entry is never changed.
    ''' </summary>
    Private Sub CopyOptSet(ost As CommonLib.Models.OptSet)
        Try
            Dim xdoc As XDocument = XDocument.Load(lspecFile)
            Dim win As New CommonLib.Views.EditOptSet
            win.lspecFile = lspecFile
            win.OriginalOptSet = New CommonLib.Models.OptSet
            win.tmpOptSet = New CommonLib.Models.OptSet
            ' Only Code and Name are taken from the source. Its option choices reach the dialog
            ' through GetOptGroups below.
            Dim tmpOpt As CommonLib.Models.OptSet = New CommonLib.Models.OptSet(ost.Code, ost.Name)
            win.tmpOptSet = tmpOpt
            ' Passing the source set's OptSels lets the group list carry that set's current
            ' choices into the dialog.
            win.OptGroups = CommonLib.GarbeRenXml.GetOptGroups(xdoc, ost.OptSels.ToList, True)

            If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(win) Then
                ' Written with AddOptSet, not EditOptSet, so the source stays in the file beside
                ' the copy.
                CommonLib.GarbeRenXml.AddOptSet(lspecFile, win.tmpOptSet)
                ReloadOptSets()
            Else
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Edits an existing set in place. The dialog gets the live set as OriginalOptSet but edits
    ''' only tmpOpt, a separate object with the same code and name, so a cancel leaves the list
    ''' unchanged.
    ''' </summary>
    Private Sub EditOptSet(ost As CommonLib.Models.OptSet)

        Try
            Dim xdoc As XDocument = XDocument.Load(lspecFile)
            Dim win As New CommonLib.Views.EditOptSet
            win.lspecFile = lspecFile
            win.OriginalOptSet = ost
            Dim tmpOpt As CommonLib.Models.OptSet = New CommonLib.Models.OptSet(ost.Code, ost.Name)
            win.tmpOptSet = tmpOpt
            win.OptGroups = CommonLib.GarbeRenXml.GetOptGroups(xdoc, ost.OptSels.ToList, True)

            If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(win) Then

                Try
                    ' The stored entry for ost is replaced by tmpOpt. The reload follows at once,
                    ' so the panel shows the new values before any file renaming starts.
                    CommonLib.GarbeRenXml.EditOptSet(lspecFile, ost, tmpOpt)
                    ReloadOptSets()

                    ' Project files follow the set code. For example, a code changed from A1 to A2
                    ' queues one FindReplace from A1 to A2. An unchanged code renames nothing.
                    If ost.Code <> tmpOpt.Code Then
                        Dim furs As List(Of CommonLib.Models.FindReplace) = New List(Of CommonLib.Models.FindReplace)
                        furs.Add(New CommonLib.Models.FindReplace(ost.Code, tmpOpt.Code))
                        ProjectTools.RenameProjectFiles(furs, True)
                    End If

                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

            Else
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Two prompts. A first No does nothing. A second Yes purges through ProjectTools, which also
    ''' gets the project path. A second No removes the entry from the spec file only.
    ''' </summary>
    Private Sub DelOptSet(ost As CommonLib.Models.OptSet)
        If MessageBox.Show("Delete Option Set?", "", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then

            Try
                If MessageBox.Show("Purge Project Files?", "", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    Dim mgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
                    ' When purge is chosen but no project is current, neither removal runs, and
                    ' the reload below shows the set still in place.
                    If mgr.HasCurrentProject Then

                        Dim fi As FileInfo = New FileInfo(mgr.CurrentProjectFileName.Path)
                        Dim osts As List(Of CommonLib.Models.OptSet) = New List(Of CommonLib.Models.OptSet)
                        osts.Add(ost)
                        ProjectTools.PurgeOptionSets(lspecFile, fi.FullName, osts)
                    End If
                Else
                    CommonLib.GarbeRenXml.DelOptSet(lspecFile, ost)
                End If

                ' Runs after either path, so the list matches the file whichever removal ran.
                ReloadOptSets()

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Cuts an option list down to the codes used by at least one of the given sets. It changes the
    ''' passed collection in place. For example, sets {x,y} and {y,z} applied to the list {x,y,z,w}
    ''' leave {x,y,z}.
    ''' </summary>
    Private Sub LimitOptSelList(ByRef OptSels As ObservableCollection(Of CommonLib.Models.OptSel), ostList As List(Of CommonLib.Models.OptSet))
        ' Removals are collected first because removing from OptSels while For Each walks it would
        ' throw.
        Dim remList As List(Of CommonLib.Models.OptSel) = New List(Of CommonLib.Models.OptSel)
        For Each os As CommonLib.Models.OptSel In OptSels
            Dim found As Boolean = False
            For Each ost As CommonLib.Models.OptSet In ostList
                For Each os2 As CommonLib.Models.OptSel In ost.OptSels
                    If os2.Code = os.Code Then
                        found = True
                        ' Leaves only the inner loop over one set's options. The remaining sets
                        ' are still scanned, but found stays True once any match is seen.
                        Exit For
                    End If
                Next
            Next
            If found = False Then
                remList.Add(os)
            End If
        Next

        For Each os As CommonLib.Models.OptSel In remList

            OptSels.Remove(os)
        Next
    End Sub

    ''' <summary>
    ''' Adds one chosen option to every selected set, or removes it (RemoveOpt True). Each set is
    ''' rewritten under a code and name that may change, and project files are renamed when the code
    ''' changes. The current project is needed because the rename queue file is found beside it.
    ''' </summary>
    Private Sub BatchEditAddRemoveOption(ostList As List(Of CommonLib.Models.OptSet), RemoveOpt As Boolean)
        '------------------------------------------------Base Project
        Dim mgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim basePrj As Project
        Dim baseFi As FileInfo
        Dim rpqFi As FileInfo
        If mgr.HasCurrentProject Then
            basePrj = mgr.OpenProject(OpenMode.ForRead, mgr.CurrentProjectFileName.Path)
            baseFi = New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            ' The queue file's path comes from the project path by text replacement. For example,
            ' C:\P\P1.apj gives C:\P\P1.rpq.
            rpqFi = New FileInfo(baseFi.FullName.Replace(".apj", ".rpq"))
        Else
            MsgBox("No active Project found.")
            Exit Sub
        End If

        '------------------------------------------------------
        Dim win As BatchAddEditOptSet = New BatchAddEditOptSet

        win.OptSels = CommonLib.GarbeRenXml.GetOptSels(lspecFile, True)
        If RemoveOpt Then
            ' For removal, the dialog offers only options that at least one selected set actually
            ' has.
            LimitOptSelList(win.OptSels, ostList)
        End If
        If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(win) Then

            ' The total counts every selected set. The edited count below counts only the sets
            ' that pass the empty-field and existence checks, so the two can differ.
            Dim totostCnt As Integer = ostList.Count
            Dim editostCnt As Integer = 0

            For Each ost As CommonLib.Models.OptSet In ostList
                '1---------------------Define model osts
                Dim modelost As CommonLib.Models.OptSet = New CommonLib.Models.OptSet(ost.Code, ost.Name)
                modelost.IsSelected = True

                '2---------------------Copy in all the existing OptSels
                Dim optSels As ObservableCollection(Of CommonLib.Models.OptSel) = New ObservableCollection(Of CommonLib.Models.OptSel)
                For Each os As CommonLib.Models.OptSel In ost.OptSels
                    ' Copies only the codes into new OptSel objects, so adding or removing below
                    ' never changes ost.OptSels.
                    optSels.Add(New CommonLib.Models.OptSel(os.Code, ""))
                Next

                '3---------------------Add in the new selected OptSel
                If win.SelOptSel IsNot Nothing Then
                    ' Gathers every existing entry with the chosen code. Add uses it to skip a
                    ' duplicate, and remove deletes each entry in it.
                    Dim oslist As List(Of CommonLib.Models.OptSel) = optSels.Where(Function(os) os.Code = win.SelOptSel.Code).ToList
                    If RemoveOpt = False Then
                        'Add selOpt
                        If oslist.Count < 1 Then
                            ' Only added when no entry has this code, so repeating the batch does
                            ' not add the option twice.
                            optSels.Add(win.SelOptSel)
                        End If
                    Else
                        'Remove selOpt
                        If oslist.Count > 0 Then
                            For Each os As CommonLib.Models.OptSel In oslist
                                optSels.Remove(os)
                            Next
                        End If
                    End If
                End If

                '4---------------------Validate Options and Get OptGroups
                Dim ogList As ObservableCollection(Of CommonLib.Models.OptGroup) = CommonLib.GarbeRenXml.GetOptGroups(lspecFile, optSels.ToList, Nothing, True)

                '5---------------------Setup osts
                modelost.OptSels = optSels

                ' Without AutoCode and without CodeTxt, the working copy keeps the original code.
                ' In that case the file is rewritten but nothing is renamed.
                If win.AutoCode Then
                    modelost.Code = modelost.GetAutoCode(ogList.ToList)
                Else
                    If Not String.IsNullOrEmpty(win.CodeTxt) Then
                        If RemoveOpt = False Then
                            ' Add appends the text. Remove deletes every occurrence of it. For
                            ' example, with CodeTxt "-G", adding to B2 gives B2-G, and removing
                            ' from B2-G gives B2.
                            modelost.Code = ost.Code & win.CodeTxt
                        Else
                            modelost.Code = ost.Code.Replace(win.CodeTxt, "")
                        End If
                    End If
                End If

                If win.AutoName Then
                    modelost.Name = modelost.GetAutoName(ogList.ToList)
                Else
                    If Not String.IsNullOrEmpty(win.NameTxt) Then
                        If RemoveOpt = False Then
                            modelost.Name = ost.Name & win.NameTxt
                        Else
                            modelost.Name = ost.Name.Replace(win.NameTxt, "")
                        End If
                    End If
                End If
                'Make sure Code or Name fields are populated
                If String.IsNullOrEmpty(modelost.Code) = True Or String.IsNullOrEmpty(modelost.Name) = True Then

                Else
                    'Make sure the OptSet does not already exists
                    Dim existingOst As CommonLib.Models.OptSet = CommonLib.GarbeRenXml.GetOptSet(lspecFile, modelost, True)
                    ' When the code changed and GetOptSet finds a match, the set is skipped so
                    ' that two entries do not end up with one code. When the code is unchanged,
                    ' any match is ignored and the set is still rewritten.
                    If ost.Code <> modelost.Code And Not existingOst Is Nothing Then
                    Else

                        ' Written through the same EditOptSet call as a single edit, with ost as
                        ' the entry to replace.
                        CommonLib.GarbeRenXml.EditOptSet(lspecFile, ost, modelost)
                        '7------------------------------------Rename all project files in Pat directory
                        If ost.Code <> modelost.Code Then
                            Dim furs As List(Of CommonLib.Models.FindReplace) = New List(Of CommonLib.Models.FindReplace)
                            furs.Add(New CommonLib.Models.FindReplace(ost.Code, modelost.Code))
                            ' Passes False where a single edit passes True. The flag is decided
                            ' per caller.
                            ProjectTools.RenameProjectFiles(furs, False)
                        End If

                        ' Counts the sets that were written. The message after the loop reports
                        ' this count against the total, for example (3) of (5).
                        editostCnt += 1
                    End If
                End If

            Next

            ' One reload after the whole batch instead of one per set.
            ReloadOptSets()

            MsgBox("(" & editostCnt & ") of (" & totostCnt & ") Option Sets edited.")

            ' Checks whether the rename queue beside the project now holds items and, if so,
            ' prompts the user to check it. A missing file skips the check. A missing
            ' RepathQueueItems element throws, and that exception is discarded, so no prompt
            ' appears.
            If rpqFi.Exists Then
                Try

                    Dim xdoc As XDocument = XDocument.Load(rpqFi.FullName)
                    Dim rpqList As IEnumerable(Of XElement) = xdoc.Root.Element("RepathQueueItems").Elements.Select(Function(xelem) xelem)

                    If rpqList.Count > 0 Then
                        Windows.MessageBox.Show("Please check the 'Repath Que' in Project Navigator.", "Project Files Have Been Renamed", MessageBoxButton.OK, MessageBoxImage.Information)
                    End If

                Catch ex As Exception

                End Try
            End If

            ' A failed project refresh is discarded here, after the file writes and renames are
            ' already done.
            Try
                ProjectTools.RefreshActiveProject()
            Catch ex As Exception
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Replaces one option with another in every selected set that has it. Code and name text can
    ''' be replaced on the same pass, with the same write, rename and queue steps as the add and
    ''' remove batch edit.
    ''' </summary>
    Private Sub BatchEditFindReplaceOption(ostList As List(Of CommonLib.Models.OptSet))
        '------------------------------------------------Base Project
        Dim mgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim basePrj As Project
        Dim baseFi As FileInfo
        Dim rpqFi As FileInfo
        If mgr.HasCurrentProject Then
            basePrj = mgr.OpenProject(OpenMode.ForRead, mgr.CurrentProjectFileName.Path)
            baseFi = New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            rpqFi = New FileInfo(baseFi.FullName.Replace(".apj", ".rpq"))
        Else
            MsgBox("No active Project found.")
            Exit Sub
        End If


        Dim win As BatchFindReplaceOptSet = New BatchFindReplaceOptSet
        win.FindOptSels = CommonLib.GarbeRenXml.GetOptSels(lspecFile, True)
        win.ReplaceOptSels = CommonLib.GarbeRenXml.GetOptSels(lspecFile, True)
        ' The find list is limited to options present in the selected sets. The replace list keeps
        ' every option.
        LimitOptSelList(win.FindOptSels, ostList)
        If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(win) Then

            Dim totostCnt As Integer = ostList.Count
            Dim editostCnt As Integer = 0

            For Each ost As CommonLib.Models.OptSet In ostList
                '1---------------------Define model osts
                Dim modelost As CommonLib.Models.OptSet = New CommonLib.Models.OptSet(ost.Code, ost.Name)
                modelost.IsSelected = True

                '2---------------------Copy in all the existing OptSels
                Dim optSels As ObservableCollection(Of CommonLib.Models.OptSel) = New ObservableCollection(Of CommonLib.Models.OptSel)
                For Each os As CommonLib.Models.OptSel In ost.OptSels
                    optSels.Add(New CommonLib.Models.OptSel(os.Code, ""))
                Next

                '3---------------------Add in the new selected OptSel
                If win.SelFindOpt IsNot Nothing And win.SelReplaceOpt IsNot Nothing Then

                    ' Sets without the find option keep their options unchanged. The code and name
                    ' text replacement below can still rename them.
                    Dim oslist As List(Of CommonLib.Models.OptSel) = optSels.Where(Function(os) os.Code = win.SelFindOpt.Code).ToList
                    If oslist.Count > 0 Then
                        For Each os As CommonLib.Models.OptSel In oslist
                            optSels.Remove(os)
                        Next
                        ' Checked after the removal, so the replacement is not added twice when
                        ' the set already has it.
                        Dim rOslist As List(Of CommonLib.Models.OptSel) = optSels.Where(Function(os) os.Code = win.SelReplaceOpt.Code).ToList
                        If rOslist.Count < 1 Then
                            optSels.Add(win.SelReplaceOpt)
                        End If
                    End If

                End If


                '4---------------------Validate Options and Get OptGroups
                Dim ogList As ObservableCollection(Of CommonLib.Models.OptGroup) = CommonLib.GarbeRenXml.GetOptGroups(lspecFile, optSels.ToList, Nothing, True)

                '5---------------------Setup osts
                modelost.OptSels = optSels

                If win.AutoCode Then
                    modelost.Code = modelost.GetAutoCode(ogList.ToList)
                Else
                    ' Both strings must be non-empty, so this path cannot delete text. For
                    ' example, find "-G" and replace "-H" turn B2-G into B2-H.
                    If Not String.IsNullOrEmpty(win.FindCodeTxt) And Not String.IsNullOrEmpty(win.ReplaceCodeTxt) Then
                        modelost.Code = ost.Code.Replace(win.FindCodeTxt, win.ReplaceCodeTxt)
                    End If

                End If

                If win.AutoName Then
                    modelost.Name = modelost.GetAutoName(ogList.ToList)
                Else
                    If Not String.IsNullOrEmpty(win.FindNameTxt) And Not String.IsNullOrEmpty(win.ReplaceNameTxt) Then
                        modelost.Name = ost.Name.Replace(win.FindNameTxt, win.ReplaceNameTxt)
                    End If
                End If

                'Make sure Code or Name fields are populated
                If String.IsNullOrEmpty(modelost.Code) = True Or String.IsNullOrEmpty(modelost.Name) = True Then

                Else

                    'Make sure the OptSet does not already exists
                    Dim existingOst As CommonLib.Models.OptSet = CommonLib.GarbeRenXml.GetOptSet(lspecFile, modelost, True)
                    ' A changed code that collides with a stored set is skipped. An unchanged code
                    ' is rewritten in place, as in the add and remove batch edit.
                    If ost.Code <> modelost.Code And Not existingOst Is Nothing Then
                    Else

                        CommonLib.GarbeRenXml.EditOptSet(lspecFile, ost, modelost)
                        '7------------------------------------Rename all project files in Pat directory
                        If ost.Code <> modelost.Code Then
                            Dim furs As List(Of CommonLib.Models.FindReplace) = New List(Of CommonLib.Models.FindReplace)
                            furs.Add(New CommonLib.Models.FindReplace(ost.Code, modelost.Code))
                            ProjectTools.RenameProjectFiles(furs, False)
                        End If

                        editostCnt += 1
                    End If
                End If


            Next


            ReloadOptSets()

            MsgBox("(" & editostCnt & ") of (" & totostCnt & ") Option Sets edited.")

            ' The queue check works as in the add and remove batch edit. A missing queue element
            ' is discarded quietly.
            If rpqFi.Exists Then
                Try

                    Dim xdoc As XDocument = XDocument.Load(rpqFi.FullName)
                    Dim rpqList As IEnumerable(Of XElement) = xdoc.Root.Element("RepathQueueItems").Elements.Select(Function(xelem) xelem)

                    If rpqList.Count > 0 Then
                        Windows.MessageBox.Show("Please check the 'Repath Que' in Project Navigator.", "Project Files Have Been Renamed", MessageBoxButton.OK, MessageBoxImage.Information)
                    End If

                Catch ex As Exception

                End Try
            End If
            ' Not wrapped in Try here, so a failed refresh reaches
            ' BatchEditFindReplaceOptionCommand_Execute, which shows the message.
            ProjectTools.RefreshActiveProject()

        End If
    End Sub

    ''' <summary>
    ''' Creates new sets instead of editing: each selected set is copied with one option added or
    ''' removed. The sources stay in the file, and no project files are renamed or refreshed.
    ''' </summary>
    Private Sub BatchCopyAddRemoveOption(ostList As List(Of CommonLib.Models.OptSet), RemoveOpt As Boolean)

        Dim win As BatchAddEditOptSet = New BatchAddEditOptSet

        win.OptSels = CommonLib.GarbeRenXml.GetOptSels(lspecFile, True)
        If RemoveOpt Then
            LimitOptSelList(win.OptSels, ostList)
        End If
        If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(win) Then
            ' Loaded once before the loop and passed to every GetOptGroups call in it, instead of
            ' passing Nothing.
            Dim xdoc As XDocument = CommonLib.GarbeRenXml.GetXdoc(lspecFile)
            Dim totostCnt As Integer = ostList.Count
            Dim editostCnt As Integer = 0

            For Each ost As CommonLib.Models.OptSet In ostList
                '2---------------------Copy in all the existing OptSels
                Dim optSels As ObservableCollection(Of CommonLib.Models.OptSel) = New ObservableCollection(Of CommonLib.Models.OptSel)
                For Each os As CommonLib.Models.OptSel In ost.OptSels
                    ' Adds the source's own OptSel objects, not new ones. The new collection is
                    ' separate, so adding or removing entries does not change ost.OptSels.
                    optSels.Add(os)
                Next

                '3---------------------Add in the new selected OptSel
                If win.SelOptSel IsNot Nothing Then
                    If RemoveOpt = False Then
                        ' Same rule as the batch edit: add only when the code is missing, and
                        ' remove every entry with the code.
                        Dim oslist As List(Of CommonLib.Models.OptSel) = optSels.Where(Function(os) os.Code = win.SelOptSel.Code).ToList
                        If oslist.Count < 1 Then
                            optSels.Add(win.SelOptSel)
                        End If
                    Else
                        Dim oslist As List(Of CommonLib.Models.OptSel) = optSels.Where(Function(os) os.Code = win.SelOptSel.Code).ToList
                        If oslist.Count > 0 Then
                            For Each os As CommonLib.Models.OptSel In oslist
                                optSels.Remove(os)
                            Next
                        End If
                    End If
                End If

                ' Starts from the parameterless constructor, not from the source code and name.
                ' Code and Name are set only by the auto or text rules below, and an empty result
                ' skips the set.
                Dim newOst As CommonLib.Models.OptSet = New CommonLib.Models.OptSet
                newOst.IsSelected = True
                newOst.OptSels = optSels

                '4---------------------Validate Options and Get OptGroups
                Dim ogList As ObservableCollection(Of CommonLib.Models.OptGroup) = CommonLib.GarbeRenXml.GetOptGroups(lspecFile, newOst.OptSels.ToList, xdoc, True)

                If win.AutoCode Then
                    newOst.Code = newOst.GetAutoCode(ogList.ToList)
                Else
                    If Not String.IsNullOrEmpty(win.CodeTxt) Then
                        If RemoveOpt = False Then
                            ' For example, source code B2 and CodeTxt "-G" give a copy with code
                            ' B2-G.
                            newOst.Code = ost.Code & win.CodeTxt
                        Else
                            newOst.Code = ost.Code.Replace(win.CodeTxt, "")
                        End If
                    End If
                End If

                If win.AutoName Then
                    newOst.Name = newOst.GetAutoName(ogList.ToList)
                Else
                    If Not String.IsNullOrEmpty(win.NameTxt) Then
                        If RemoveOpt = False Then
                            newOst.Name = ost.Name & win.NameTxt
                        Else
                            newOst.Name = ost.Name.Replace(win.NameTxt, "")
                        End If
                    End If
                End If

                'Make sure Code or Name fields are populated
                If String.IsNullOrEmpty(newOst.Code) = True Or String.IsNullOrEmpty(newOst.Name) = True Then

                Else
                    'Make sure the OptSet does not already exists
                    Dim existingOst As CommonLib.Models.OptSet = CommonLib.GarbeRenXml.GetOptSet(lspecFile, newOst, True)
                    ' Any match skips the copy, including one with the source's own code, because
                    ' a copy must add a new entry.
                    If Not existingOst Is Nothing Then
                    Else
                        ' Appends the new entry. The count now means sets created, which the
                        ' message after the loop reports.
                        CommonLib.GarbeRenXml.AddOptSet(lspecFile, newOst)
                        editostCnt += 1
                    End If

                End If


            Next


            ' Rereads the file once so all created copies appear together.
            ReloadOptSets()

            MsgBox("(" & editostCnt & ") of (" & totostCnt & ") Option Sets created.")
        Else
        End If
    End Sub

    ''' <summary>
    ''' Creates copies of the selected sets with one option swapped for another and the code and
    ''' name text replaced. The sources and project files are left untouched.
    ''' </summary>
    Private Sub BatchCopyFindReplaceOption(ostList As List(Of CommonLib.Models.OptSet))


        Dim win As BatchFindReplaceOptSet = New BatchFindReplaceOptSet
        win.FindOptSels = CommonLib.GarbeRenXml.GetOptSels(lspecFile, True)
        win.ReplaceOptSels = CommonLib.GarbeRenXml.GetOptSels(lspecFile, True)
        ' As in the batch edit, the find choices are limited to options used by the selected sets.
        LimitOptSelList(win.FindOptSels, ostList)
        If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(win) Then
            Dim totostCnt As Integer = ostList.Count
            Dim editostCnt As Integer = 0

            For Each ost As CommonLib.Models.OptSet In ostList
                '1---------------------Define model osts
                Dim modelost As CommonLib.Models.OptSet = New CommonLib.Models.OptSet(ost.Code, ost.Name)
                modelost.IsSelected = True

                '2---------------------Copy in all the existing OptSels
                Dim optSels As ObservableCollection(Of CommonLib.Models.OptSel) = New ObservableCollection(Of CommonLib.Models.OptSel)
                ' New OptSel objects carrying only the code, so the swap never changes the
                ' source's list.
                For Each os As CommonLib.Models.OptSel In ost.OptSels
                    optSels.Add(New CommonLib.Models.OptSel(os.Code, ""))
                Next

                '3---------------------Add in the new selected OptSel
                If win.SelFindOpt IsNot Nothing And win.SelReplaceOpt IsNot Nothing Then

                    ' The replacement is added only to sets that had the find option, and only
                    ' when the set does not already hold it.
                    Dim oslist As List(Of CommonLib.Models.OptSel) = optSels.Where(Function(os) os.Code = win.SelFindOpt.Code).ToList
                    If oslist.Count > 0 Then
                        For Each os As CommonLib.Models.OptSel In oslist
                            optSels.Remove(os)
                        Next
                        Dim rOslist As List(Of CommonLib.Models.OptSel) = optSels.Where(Function(os) os.Code = win.SelReplaceOpt.Code).ToList
                        If rOslist.Count < 1 Then
                            optSels.Add(win.SelReplaceOpt)
                        End If
                    End If

                End If


                '4---------------------Validate Options and Get OptGroups
                Dim ogList As ObservableCollection(Of CommonLib.Models.OptGroup) = CommonLib.GarbeRenXml.GetOptGroups(lspecFile, optSels.ToList, Nothing, True)

                '5---------------------Setup osts
                modelost.OptSels = optSels

                If win.AutoCode Then
                    modelost.Code = modelost.GetAutoCode(ogList.ToList)
                Else
                    ' Both texts must be non-empty. For example, find "-G" and replace "-H" give a
                    ' copy of B2-G coded B2-H.
                    If Not String.IsNullOrEmpty(win.FindCodeTxt) And Not String.IsNullOrEmpty(win.ReplaceCodeTxt) Then
                        modelost.Code = ost.Code.Replace(win.FindCodeTxt, win.ReplaceCodeTxt)
                    End If

                End If

                If win.AutoName Then
                    modelost.Name = modelost.GetAutoName(ogList.ToList)
                Else
                    If Not String.IsNullOrEmpty(win.FindNameTxt) And Not String.IsNullOrEmpty(win.ReplaceNameTxt) Then
                        modelost.Name = ost.Name.Replace(win.FindNameTxt, win.ReplaceNameTxt)
                    End If
                End If

                'Make sure Code or Name fields are populated
                If String.IsNullOrEmpty(modelost.Code) = True Or String.IsNullOrEmpty(modelost.Name) = True Then

                Else

                    'Make sure the OptSet does not already exists
                    Dim existingOst As CommonLib.Models.OptSet = CommonLib.GarbeRenXml.GetOptSet(lspecFile, modelost, True)
                    ' A copy is added only when GetOptSet finds no stored match.
                    If Not existingOst Is Nothing Then
                    Else

                        ' Appended as a new set. The source entry in the file is left unchanged.
                        CommonLib.GarbeRenXml.AddOptSet(lspecFile, modelost)
                        editostCnt += 1

                    End If
                End If


            Next


            ' One reload covers all copies created in the loop.
            ReloadOptSets()

            MsgBox("(" & editostCnt & ") of (" & totostCnt & ") Option Sets created.")
        Else
        End If

    End Sub


    ''' <summary>
    ''' Opens the wizard with the full group list and the spec path. The wizard gets the path, so it
    ''' can write sets to the file itself.
    ''' </summary>
    Private Sub OptSetWizard()
        Try
            Dim xdoc As XDocument = XDocument.Load(lspecFile)
            Dim win As CommonLib.Views.AddOptSetWizard = New CommonLib.Views.AddOptSetWizard
            win.lspecFile = lspecFile
            win.tmpOptGroups = CommonLib.GarbeRenXml.GetOptGroups(xdoc, Nothing, True)
            ' Uses ShowDialog instead of ShowModalWindow and ignores its result. The list is
            ' reread whether the wizard was finished or closed.
            win.ShowDialog()
            ReloadOptSets()
            ' Clears the closed window's DataContext once the reload is done.
            win.DataContext = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

#Region "Commands"

#Region "Edit Option Set Commands"
    Public ReadOnly Property AddOptSetCommand As ICommand
        Get
            ' Each read of the property builds a new RelayCommand around the same pair of methods.
            Return New AcadLib.Helpers.RelayCommand(AddressOf AddOptSetCommand_Execute, AddressOf AddOptSetCommand_CanExecute)
        End Get
    End Property

    Private Function AddOptSetCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub AddOptSetCommand_Execute(obj As Object)
        AddOptSet()
    End Sub

    Public ReadOnly Property EditOptSetCommand As ICommand
        Get
            Return New AcadLib.Helpers.RelayCommand(AddressOf EditOptSetCommand_Execute, AddressOf EditOptSetCommand_CanExecute)
        End Get
    End Property

    Private Function EditOptSetCommand_CanExecute(obj As Object) As Boolean
        ' Execute receives the parameter typed as OptSet. This check makes sure the command is
        ' enabled only for an OptSet, so the conversion on Execute succeeds.
        If TypeOf (obj) Is CommonLib.Models.OptSet Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reached from the tree's command binding. A double-click reaches the same editor through
    ''' tvOptSets_MouseDoubleClick.
    ''' </summary>
    Private Sub EditOptSetCommand_Execute(ost As CommonLib.Models.OptSet)
        EditOptSet(ost)
    End Sub

    Public ReadOnly Property CopyOptSetCommand As ICommand
        Get
            Return New AcadLib.Helpers.RelayCommand(AddressOf CopyOptSetCommand_Execute, AddressOf CopyOptSetCommand_CanExecute)
        End Get
    End Property

    Private Function CopyOptSetCommand_CanExecute(obj As Object) As Boolean
        If TypeOf (obj) Is CommonLib.Models.OptSet Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub CopyOptSetCommand_Execute(ost As CommonLib.Models.OptSet)
        CopyOptSet(ost)
    End Sub

    Public ReadOnly Property DeleteOptSetCommand As ICommand
        Get
            Return New AcadLib.Helpers.RelayCommand(AddressOf DeleteOptSetCommand_Execute, AddressOf DeleteOptSetCommand_CanExecute)
        End Get
    End Property

    Private Function DeleteOptSetCommand_CanExecute(obj As Object) As Boolean
        If TypeOf (obj) Is CommonLib.Models.OptSet Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub DeleteOptSetCommand_Execute(ost As CommonLib.Models.OptSet)
        DelOptSet(ost)
    End Sub

    Public ReadOnly Property DeleteOptSetsCommand As ICommand
        Get
            Return New AcadLib.Helpers.RelayCommand(AddressOf DeleteOptSetsCommand_Execute, AddressOf DeleteOptSetsCommand_CanExecute)
        End Get
    End Property

    Private Function DeleteOptSetsCommand_CanExecute(obj As Object) As Boolean
        ' Counts the sets checked in the tree, through the root node. The batch commands count
        ' IsSelected in the flat OptSets list instead.
        If OptSetsGrouped.GetSelectedOptSets.Count < 1 Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub DeleteOptSetsCommand_Execute(obj As Object)
        If MessageBox.Show("Delete Option Set(s)?", "", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            ' Taken before the purge prompt, so both branches act on the same list.
            Dim ostList As List(Of CommonLib.Models.OptSet) = OptSetsGrouped.GetSelectedOptSets
            If MessageBox.Show("Purge Project Files?", "", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then

                Dim mgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
                If mgr.HasCurrentProject Then
                    Dim fi As FileInfo = New FileInfo(mgr.CurrentProjectFileName.Path)
                    ' Sends the whole list to one purge call, as DelOptSet does for a single set.
                    ' With no current project nothing is removed.
                    ProjectTools.PurgeOptionSets(lspecFile, fi.FullName, ostList)
                End If
            Else
                ' Removes all listed sets from the spec file in one call, without touching project
                ' files.
                CommonLib.GarbeRenXml.DelOptSets(lspecFile, ostList)
            End If

            ReloadOptSets()
        End If


    End Sub


    Public ReadOnly Property AddOptSetGroupCommand As ICommand
        Get
            Return New AcadLib.Helpers.RelayCommand(AddressOf AddOptSetGroupCommand_Execute, AddressOf AddOptSetGroupCommand_CanExecute)
        End Get
    End Property

    Private Function AddOptSetGroupCommand_CanExecute(obj As Object) As Boolean
        ' Disabled when no groups are loaded, or when there are already as many levels as groups.
        ' For example, with groups A to D and four levels, no fifth level can be added.
        If OptGroups.Count < 1 Then
            Return False
        ElseIf OptSetGroups.Count >= OptGroups.Count Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub AddOptSetGroupCommand_Execute(obj As Object)
        Dim newOSG As CommonLib.Models.OptGroup = New CommonLib.Models.OptGroup
        Try
            ' Uses the group at the index equal to the current level count. For example, with two
            ' levels and groups [A,B,C,D], the new level is named C. The Try leaves the name unset
            ' if the index is out of range.
            newOSG.Name = OptGroups(OptSetGroups.Count).Name
        Catch ex As Exception

        End Try

        ' Adding a level does not rebuild the tree here. Removing a level does.
        OptSetGroups.Add(newOSG)
    End Sub


    Public ReadOnly Property RemoveOptSetGroupCommand As ICommand
        Get
            Return New AcadLib.Helpers.RelayCommand(AddressOf RemoveOptSetGroupCommand_Execute, AddressOf RemoveOptSetGroupCommand_CanExecute)
        End Get
    End Property

    Private Function RemoveOptSetGroupCommand_CanExecute(obj As Object) As Boolean
        If OptSetGroups.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub RemoveOptSetGroupCommand_Execute(obj As Object)
        If OptSetGroups.Count > 0 Then
            ' Always removes the deepest level and then regroups the tree with the levels that
            ' remain.
            OptSetGroups.RemoveAt(OptSetGroups.Count - 1)
            ReloadOptSets()
        End If
    End Sub


    Public ReadOnly Property OptSetGroupClickCommand As ICommand
        Get
            Return New AcadLib.Helpers.RelayCommand(AddressOf OptSetGroupClickCommand_Execute, AddressOf OptSetGroupClickCommand_CanExecute)
        End Get
    End Property

    Private Function OptSetGroupClickCommand_CanExecute(obj As Object) As Boolean

        Return True
    End Function

    Private Sub OptSetGroupClickCommand_Execute(osg As CommonLib.Models.OptSetGroup)
        If osg.IsSelected Then
            ' Applies the group node's checkbox state to every set under that node.
            osg.SelAllSets(True)
        Else
            osg.SelAllSets(False)
        End If
    End Sub

    Public ReadOnly Property CheckAllCommand As ICommand
        Get
            Return New AcadLib.Helpers.RelayCommand(AddressOf CheckAllCommand_Execute, AddressOf CheckAllCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' The check and expand commands use parameterless delegates, so any command parameter from the
    ''' view is ignored.
    ''' </summary>
    Private Function CheckAllCommand_CanExecute() As Boolean
        Return True
    End Function

    Private Sub CheckAllCommand_Execute()
        ' Works through the root node, so every set in the tree is checked, whatever its grouping.
        OptSetsGrouped.SelAllSets(True)
    End Sub

    Public ReadOnly Property UncheckAllCommand As ICommand
        Get
            Return New AcadLib.Helpers.RelayCommand(AddressOf UncheckAllCommand_Execute, AddressOf UncheckAllCommand_CanExecute)
        End Get
    End Property

    Private Function UncheckAllCommand_CanExecute() As Boolean
        Return True
    End Function

    Private Sub UncheckAllCommand_Execute()
        OptSetsGrouped.SelAllSets(False)
    End Sub

    Public ReadOnly Property ExpandAllCommand As ICommand
        Get
            Return New AcadLib.Helpers.RelayCommand(AddressOf ExpandAllCommand_Execute, AddressOf ExpandAllCommand_CanExecute)
        End Get
    End Property

    Private Function ExpandAllCommand_CanExecute() As Boolean
        Return True
    End Function

    Private Sub ExpandAllCommand_Execute()
        ' Expands or collapses every node below the root. The selection state is not changed.
        OptSetsGrouped.ExpandAllSets(True)
    End Sub

    Public ReadOnly Property CollapseAllCommand As ICommand
        Get
            Return New AcadLib.Helpers.RelayCommand(AddressOf CollapseAllCommand_Execute, AddressOf CollapseAllCommand_CanExecute)
        End Get
    End Property

    Private Function CollapseAllCommand_CanExecute() As Boolean
        Return True
    End Function

    Private Sub CollapseAllCommand_Execute()
        OptSetsGrouped.ExpandAllSets(False)
    End Sub

#End Region

#Region "Batch Editing Option Set Commands"

    Public ReadOnly Property BatchEditAddOptionCommand As ICommand
        Get
            Return New AcadLib.Helpers.RelayCommand(AddressOf BatchEditAddOptionCommand_Execute, AddressOf BatchEditAddOptionCommand_CanExecute)
        End Get
    End Property

    Private Function BatchEditAddOptionCommand_CanExecute(obj As Object) As Boolean
        ' Enabled when at least one option set in the flat list has IsSelected set. The same test
        ' enables every batch command.
        Dim tmpostList = From ost As CommonLib.Models.OptSet In OptSets Where ost.IsSelected = True
        If tmpostList.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub BatchEditAddOptionCommand_Execute(obj As Object)
        Try
            ' ToList takes a fixed list before the batch starts. ReloadOptSets replaces OptSets
            ' during the batch, and the list still holds the sets that were selected at the start.
            Dim tmpostList = (From ost As CommonLib.Models.OptSet In OptSets Where ost.IsSelected = True).ToList
            BatchEditAddRemoveOption(tmpostList, False)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Public ReadOnly Property BatchEditRemoveOptionCommand As ICommand
        Get
            Return New AcadLib.Helpers.RelayCommand(AddressOf BatchEditRemoveOptionCommand_Execute, AddressOf BatchEditRemoveOptionCommand_CanExecute)
        End Get
    End Property

    Private Function BatchEditRemoveOptionCommand_CanExecute(obj As Object) As Boolean
        Dim tmpostList = From ost As CommonLib.Models.OptSet In OptSets Where ost.IsSelected = True
        If tmpostList.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub BatchEditRemoveOptionCommand_Execute(obj As Object)
        Try
            Dim tmpostList = (From ost As CommonLib.Models.OptSet In OptSets Where ost.IsSelected = True).ToList
            BatchEditAddRemoveOption(tmpostList, True)
        Catch ex As Exception

        End Try
    End Sub

    Public ReadOnly Property BatchEditFindReplaceOptionCommand As ICommand
        Get
            Return New AcadLib.Helpers.RelayCommand(AddressOf BatchEditFindReplaceOptionCommand_Execute, AddressOf BatchEditFindReplaceOptionCommand_CanExecute)
        End Get
    End Property

    Private Function BatchEditFindReplaceOptionCommand_CanExecute(obj As Object) As Boolean
        Dim tmpostList = From ost As CommonLib.Models.OptSet In OptSets Where ost.IsSelected = True
        If tmpostList.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub BatchEditFindReplaceOptionCommand_Execute(obj As Object)
        Try
            ' Errors are shown here, including a failed project refresh, which
            ' BatchEditFindReplaceOption does not catch.
            Dim tmpostList = (From ost As CommonLib.Models.OptSet In OptSets Where ost.IsSelected = True).ToList
            BatchEditFindReplaceOption(tmpostList)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

#Region "Batch Copy/Create Option Set Commands"

    Public ReadOnly Property BatchCopyAddOptionCommand As ICommand
        Get
            Return New AcadLib.Helpers.RelayCommand(AddressOf BatchCopyAddOptionCommand_Execute, AddressOf BatchCopyAddOptionCommand_CanExecute)
        End Get
    End Property

    Private Function BatchCopyAddOptionCommand_CanExecute(obj As Object) As Boolean
        Dim tmpostList = From ost As CommonLib.Models.OptSet In OptSets Where ost.IsSelected = True
        If tmpostList.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub BatchCopyAddOptionCommand_Execute(obj As Object)
        Try
            ' Any exception from the copy batch is discarded here without a message.
            Dim tmpostList = (From ost As CommonLib.Models.OptSet In OptSets Where ost.IsSelected = True).ToList
            BatchCopyAddRemoveOption(tmpostList, False)
        Catch ex As Exception

        End Try
    End Sub

    Public ReadOnly Property BatchCopyRemoveOptionCommand As ICommand
        Get
            Return New AcadLib.Helpers.RelayCommand(AddressOf BatchCopyRemoveOptionCommand_Execute, AddressOf BatchCopyRemoveOptionCommand_CanExecute)
        End Get
    End Property

    Private Function BatchCopyRemoveOptionCommand_CanExecute(obj As Object) As Boolean
        Dim tmpostList = From ost As CommonLib.Models.OptSet In OptSets Where ost.IsSelected = True
        If tmpostList.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub BatchCopyRemoveOptionCommand_Execute(obj As Object)
        Try
            Dim tmpostList = (From ost As CommonLib.Models.OptSet In OptSets Where ost.IsSelected = True).ToList
            BatchCopyAddRemoveOption(tmpostList, True)
        Catch ex As Exception

        End Try
    End Sub

    Public ReadOnly Property BatchCopyFindReplaceOptionCommand As ICommand
        Get
            Return New AcadLib.Helpers.RelayCommand(AddressOf BatchCopyFindReplaceOptionCommand_Execute, AddressOf BatchCopyFindReplaceOptionCommand_CanExecute)
        End Get
    End Property

    Private Function BatchCopyFindReplaceOptionCommand_CanExecute(obj As Object) As Boolean
        Dim tmpostList = From ost As CommonLib.Models.OptSet In OptSets Where ost.IsSelected = True
        If tmpostList.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub BatchCopyFindReplaceOptionCommand_Execute(obj As Object)
        Try
            Dim tmpostList = (From ost As CommonLib.Models.OptSet In OptSets Where ost.IsSelected = True).ToList
            BatchCopyFindReplaceOption(tmpostList)
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Use the Option Set Wizard"
    Public ReadOnly Property AddOptSetWizardCommand As ICommand
        Get
            Return New AcadLib.Helpers.RelayCommand(AddressOf AddOptSetWizardCommand_Execute, AddressOf AddOptSetWizardCommand_CanExecute)
        End Get
    End Property

    Private Function AddOptSetWizardCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub AddOptSetWizardCommand_Execute(obj As Object)
        OptSetWizard()
    End Sub
#End Region

#Region "Import Option Set"
    Public ReadOnly Property ImportOptSetCommand As ICommand
        Get
            Return New AcadLib.Helpers.RelayCommand(AddressOf ImportOptSetCommand_Execute, AddressOf ImportOptSetCommand_CanExecute)
        End Get
    End Property

    Private Function ImportOptSetCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub ImportOptSetCommand_Execute(obj As Object)
        ' Imports into the current spec file and then runs a full RefreshAll instead of
        ' ReloadOptSets. That also clears the user's grouping levels.
        CommonLib.EditOptionTools.ImportOptSet(lspecFile)
        RefreshAll()
    End Sub
#End Region

#End Region

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        Dim acadVer = Autodesk.AutoCAD.ApplicationServices.Core.Application.Version
        ' AndAlso binds before OrElse. The test is therefore true for major 24 and later, or for
        ' major 23 with a minor version of at least 1. For example, 23.0 is false and 23.1 is
        ' true.
        If acadVer.Major >= 24 OrElse acadVer.Major >= 23 AndAlso Not acadVer.Minor < 1 Then
            Dim bc As New BrushConverter
            ' Background is set from the brush converted from the hex color string. Earlier
            ' versions keep the background defined in XAML.
            Background = bc.ConvertFrom("#3B4453")
        End If

        ' Runs before DataContext is set, so when the bindings attach, the four collections
        ' already hold the loaded data instead of Nothing.
        RefreshAll()
        DataContext = Me
    End Sub

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)

    End Sub
End Class
End Namespace
