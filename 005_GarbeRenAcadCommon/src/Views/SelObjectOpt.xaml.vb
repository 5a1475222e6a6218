' Code-behind for a WPF window that lists the object options found on a set of drawing entities
' and lets the user pick, inspect or strip one of them. The caller fills ObjectOpts before the
' window loads, and the first entry is then selected. Each later selection refreshes that option's
' label and moves the entity highlight in the drawing from the previous option to the new one.
' Delete removes the stored option dictionary from the selected option's entities and regroups
' them under an option with no rule. OK and Select close with DialogResult True, while Cancel
' closes without setting it.
Imports System.Windows
Imports System.Windows.Media

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models

Namespace Views
Public Class SelObjectOpt
    ''' <summary>
    ''' Option whose entities are currently highlighted, kept so the next selection change can
    ''' unhighlight them. It stays Nothing until the first selection.
    ''' </summary>
    Dim LastSelObjOpt As ObjectOpt = Nothing

#Region "Selected Object/s Info - SelEntCount"
    ''' <summary>
    ''' Registered as a dependency property so XAML bindings can show the count. Nothing in this
    ''' class sets it.
    ''' </summary>
    Public Shared ReadOnly SelEntCountProperty As DependencyProperty = DependencyProperty.Register(
        "SelEntCount",
        GetType(Integer), GetType(SelObjectOpt))
    Public Property SelEntCount() As Integer
        Get
            Return GetValue(SelEntCountProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(SelEntCountProperty, value)
        End Set
    End Property
#End Region

#Region "Object Option Dependency Property - ObjectOpts"
    Public Shared ReadOnly ObjectOptsProperty As DependencyProperty = DependencyProperty.Register(
        "ObjectOpts",
        GetType(Collections.ObjectModel.ObservableCollection(Of ObjectOpt)), GetType(SelObjectOpt))
    Public Property ObjectOpts() As Collections.ObjectModel.ObservableCollection(Of ObjectOpt)
        Get
            Return GetValue(ObjectOptsProperty)
        End Get
        Set(ByVal value As Collections.ObjectModel.ObservableCollection(Of ObjectOpt))
            SetValue(ObjectOptsProperty, value)
        End Set
    End Property
#End Region

#Region "Selected Object Option Dependency Property - SelObjOpt"
    Public Shared ReadOnly SelObjOptProperty As DependencyProperty = DependencyProperty.Register(
        "SelObjOpt",
        GetType(ObjectOpt), GetType(SelObjectOpt))
    Public Property SelObjOpt() As ObjectOpt
        Get
            Return GetValue(SelObjOptProperty)
        End Get
        Set(ByVal value As ObjectOpt)
            SetValue(SelObjOptProperty, value)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' The previous option's entities are unhighlighted and the editor regenerated before the newly
    ''' selected option's entities are highlighted. Only then is the new option remembered in
    ''' LastSelObjOpt.
    ''' </summary>
    Private Sub ListBox_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        Dim l As New List(Of ObjectOpt) From {
            SelObjOpt
        }
        DwgTools.RefreshObjectOptLabels(l)

        If LastSelObjOpt IsNot Nothing Then DwgTools.HighlightEnts(LastSelObjOpt.Ents.ToList, False)

        Core.Application.DocumentManager.MdiActiveDocument.Editor.Regen()

        DwgTools.HighlightEnts(SelObjOpt.Ents.ToList(), True)

        LastSelObjOpt = SelObjOpt
    End Sub

    Private Sub Select_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Public ReadOnly Property OkCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    Private Function OkCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub OkCommand_Execute(obj As Object)
        DialogResult = True
        Close()
    End Sub

    Public ReadOnly Property CancelCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property
    Private Function CancelCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub CancelCommand_Execute(obj As Object)
        Close()
    End Sub

    Public ReadOnly Property DeleteCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf DeleteCommand_Execute, AddressOf DeleteCommand_CanExecute)
        End Get
    End Property
    Private Function DeleteCommand_CanExecute(obj As Object) As Boolean
        ' Only options carrying a rule can be deleted, which also guarantees that the selected
        ' option is never among the empty-rule options gathered in DeleteCommand_Execute.
        If String.IsNullOrEmpty(SelObjOpt.Rule) Then Return False
            Return True
    End Function
    Private Sub DeleteCommand_Execute(obj As Object)
        If MessageBox.Show("Remove Object Option from (" & SelObjOpt.Ents.Count & ") object(s)?", "Remove Object Option(S)?",
                           MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then

            ' Removing the ObjectOptDictName extension dictionary strips the stored option from
            ' each entity in the drawing. The list changes below only regroup the in-memory
            ' options.
            For Each ent In SelObjOpt.Ents
                DwgTools.RemoveExtDict(ent, GarbeRenDefaults.ObjectOptDictName)
            Next

            ' The entities join the first option whose rule is empty, or a new option if none
            ' exists. For example, deleting an option over 3 entities while an empty-rule option
            ' holds 2 leaves that option with 5. With no such option, a new one holding the same 3
            ' entities in a fresh collection is appended.
            Dim emptyRuleOpts As List(Of ObjectOpt) = ObjectOpts.Where(Function(ObjOpt) String.IsNullOrEmpty(ObjOpt.Rule)).ToList
            Dim newObjOpt As ObjectOpt
            If emptyRuleOpts.Count > 0 Then
                newObjOpt = emptyRuleOpts(0)
                For Each ent In SelObjOpt.Ents
                    newObjOpt.Ents.Add(ent)
                Next
            Else
                newObjOpt = New ObjectOpt
                newObjOpt.Ents = New Collections.ObjectModel.ObservableCollection(Of Entity)(SelObjOpt.Ents.ToList)
                ObjectOpts.Add(newObjOpt)
            End If
            Dim prevObjOpt As ObjectOpt = SelObjOpt
            ' The selection moves to the receiving option before the old one is removed, so
            ' SelObjOpt keeps pointing at an item still in ObjectOpts.
            SelObjOpt = newObjOpt
            ObjectOpts.Remove(prevObjOpt)
        End If
	End Sub

    Public Sub New()
        InitializeComponent()

        Dim v As Version = Core.Application.Version
        ' True for major version 24 and above, or for major 23 with minor 1 or more. For example,
        ' 23.1 and 24.0 pass, while 23.0 and 22.5 do not. Matching versions get a fixed background
        ' brush.
        Dim isAcad2016OrNewer = (v.Major >= 24 OrElse (v.Major >= 23 AndAlso v.Minor >= 1))
        If isAcad2016OrNewer Then
            ' Add Style.
            Dim bc As New BrushConverter
            Background = CType(bc.ConvertFrom("#3B4453"), SolidColorBrush)
        End If

        ' Bindings in the XAML resolve against the window's own dependency properties.
        DataContext = Me
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' ObjectOpts must be set and non-empty before the window is shown, since index 0 is read
        ' here.
        SelObjOpt = ObjectOpts(0)

    End Sub

    Private Sub Zoom_Click(sender As Object, e As RoutedEventArgs)
        ' The window is hidden while a string prompt holds the editor, leaving the user free to
        ' zoom and pan. The entered text is ignored. Because spaces are not allowed, a space,
        ' Enter or Escape ends the prompt and the window returns.
        Using Core.Application.DocumentManager.MdiActiveDocument.Editor.StartUserInteraction(Me)
            Dim ed As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
            Dim pso As New PromptStringOptions(vbLf & "Zoom...(Escape to return)")
            pso.AllowSpaces = False

            ed.GetString(pso)
        End Using
    End Sub

End Class
End Namespace
