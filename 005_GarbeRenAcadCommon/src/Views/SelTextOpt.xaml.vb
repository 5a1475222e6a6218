' Code-behind for WPF windows and user controls that edit text options attached to AutoCAD
' entities. SelTextOpt lists TextOpt groups and highlights each group's entities in the drawing as
' the selection changes. It can also delete an option by removing its extension dictionary from
' the entities and moving them into the option that has no conditions. The property, file and text
' condition controls each read a spec file path from their hosting edit window, open a
' RuleBuilder, and write the confirmed rule string back to the bound condition. The windows set
' DataContext to themselves, so the XAML binds straight to their dependency properties and
' commands.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports Autodesk.AutoCAD.Windows
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.runtime
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.Helpers

Namespace Views

    Public Class SelTextOpt

        ''' <summary>
        ''' The option whose entities are currently highlighted, so the next selection change can
        ''' unhighlight them; Nothing until the first selection.
        ''' </summary>
        Private LastSelOpt As TextOpt = Nothing

#Region "DependencyProperties"

        ''' <summary>
        ''' Number of selected entities, exposed as a dependency property so the XAML can bind to
        ''' it.
        ''' </summary>
        Public Shared ReadOnly SelEntCountProperty As DependencyProperty = DependencyProperty.Register("SelEntCount", GetType(Integer), GetType(SelTextOpt))
        Public Property SelEntCount As Integer
            Get
                Return GetValue(SelEntCountProperty)
            End Get
            Set(value As Integer)
                SetValue(SelEntCountProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' All options shown in the list. It must be set and non-empty before the window loads,
        ''' because Window_Loaded selects its first item.
        ''' </summary>
        Public Shared ReadOnly OptsProperty As DependencyProperty = DependencyProperty.Register("Opts", GetType(ObservableCollection(Of TextOpt)), GetType(SelTextOpt))
        Public Property Opts As ObservableCollection(Of TextOpt)
            Get
                Return GetValue(OptsProperty)
            End Get
            Set(value As ObservableCollection(Of TextOpt))
                SetValue(OptsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The option selected in the list. The delete command reads it and, after a delete, moves
        ''' it to the base option.
        ''' </summary>
        Public Shared ReadOnly SelOptProperty As DependencyProperty = DependencyProperty.Register("SelOpt", GetType(TextOpt), GetType(SelTextOpt))
        Public Property SelOpt As TextOpt
            Get
                Return GetValue(SelOptProperty)
            End Get
            Set(value As TextOpt)
                SetValue(SelOptProperty, value)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Refreshes the label of the newly selected option only. It then unhighlights the previous
        ''' option's entities, regenerates the drawing and highlights the new option's entities. The
        ''' regen comes between the two highlight calls, so the old highlighting is cleared before
        ''' the new one is drawn.
        ''' </summary>
        Private Sub ListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

            Dim lst As New List(Of TextOpt)
            lst.Add(SelOpt)

            DwgTools.RefreshTextOptLabels(lst)
            If LastSelOpt IsNot Nothing Then
                DwgTools.HighlightEnts(LastSelOpt.Ents.ToList(), False)
            End If
            Application.DocumentManager.MdiActiveDocument.Editor.Regen()
            DwgTools.HighlightEnts(SelOpt.Ents.ToList(), True)

            ' Remembered here so the next change knows which entities to unhighlight.
            LastSelOpt = SelOpt

        End Sub

        ''' <summary>
        ''' Setting DialogResult to True makes ShowDialog return True to the caller. Cancel_Click
        ''' closes without setting it, so ShowDialog returns False.
        ''' </summary>
        Private Sub Select_Click(sender As Object, e As RoutedEventArgs)
            Me.DialogResult = True
            Me.Close()
        End Sub

        Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
            Me.Close()
        End Sub

        ''' <summary>
        ''' Each read builds a new RelayCommand bound to this window's handlers. The same pattern is
        ''' used for every command property in this file.
        ''' </summary>
        Public ReadOnly Property OkCommand As Input.ICommand
            Get
                Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
            End Get
        End Property

        Private Function OkCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Same effect as Select_Click, for callers that bind to the command instead of the click
        ''' event.
        ''' </summary>
        Private Sub OkCommand_Execute(obj As Object)
            Me.DialogResult = True
            Me.Close()
        End Sub

        Public ReadOnly Property CancelCommand As Input.ICommand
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

        Public ReadOnly Property DeleteCommand As Input.ICommand
            Get
                Return New RelayCommand(AddressOf DeleteCommand_Execute, AddressOf DeleteCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Disabled when nothing is selected or the selected option has no conditions, so the base
        ''' option that collects unconditioned entities can never be deleted.
        ''' </summary>
        Private Function DeleteCommand_CanExecute(obj As Object) As Boolean
            If SelOpt Is Nothing OrElse SelOpt.Conditions.Count < 1 Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' After confirmation, each entity of the selected option loses its text option dictionary.
        ''' The entities then join the first option without conditions, or a new one built from them
        ''' if none exists. Example: with Opts = [base (0 conditions, 3 entities), A (2 conditions,
        ''' 2 entities)], deleting A leaves Opts = [base] with 5 entities, and base becomes
        ''' selected.
        ''' </summary>
        Private Sub DeleteCommand_Execute(obj As Object)
            If MessageBox.Show("Remove Text Option from (" & SelOpt.Ents.Count & ") object(s)?", "Remove Text Option(s)?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                For Each ent As Entity In SelOpt.Ents
                    DwgTools.RemoveExtDict(ent, GarbeRenDefaults.TextOptDictName)
                Next

                ' Options with no conditions are base options; only the first one found receives
                ' the entities.
                Dim optList As List(Of TextOpt) = Opts.Where(Function(optTmp) optTmp.Conditions.Count < 1).ToList
                Dim baseOpt As TextOpt
                If optList.Count > 0 Then
                    baseOpt = optList(0)
                    For Each ent As Entity In SelOpt.Ents
                        baseOpt.Ents.Add(ent)
                    Next
                Else
                    ' This branch builds the new base option from the first entity, so it relies
                    ' on the deleted option holding at least one entity.
                    Dim ent As Entity = SelOpt.Ents(0)
                    baseOpt = New TextOpt(ent)
                    baseOpt.Ents = New ObservableCollection(Of Entity)(SelOpt.Ents.ToList)
                    Opts.Add(baseOpt)
                End If

                ' The selection moves to the base option before the old option is removed from
                ' Opts, so SelOpt never refers to an option that is no longer in the list.
                Dim delOpt As TextOpt = SelOpt
                SelOpt = baseOpt
                Opts.Remove(delOpt)

            End If
        End Sub

        Public Sub New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            Dim ver = Application.Version
            ' The background is changed only when the running version is at least 23.1. For
            ' example, 23.0 keeps the default background, while 23.1 and 24.0 both match.
            If ver.Major >= 24 OrElse (ver.Major >= 23 AndAlso ver.Minor >= 1) Then
                Dim bc As New System.Windows.Media.BrushConverter()
                Me.Background = bc.ConvertFrom("#3B4453")
            End If

            ' Binding to itself lets the XAML reach Opts, SelOpt and the command properties
            ' directly.
            Me.DataContext = Me

        End Sub

        Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
            ' Selecting the first option here raises the list's selection change, which highlights
            ' that option's entities as soon as the window opens.
            SelOpt = Opts(0)
        End Sub
    End Class

    Public Class PropertyOptCtrl

        Private Sub tbRule_LostFocus(sender As Object, e As RoutedEventArgs)
            Try
                Dim P As Common.Models.PropertyOptCond = DataContext
            Catch ex As System.Exception
            End Try
        End Sub

        ''' <summary>
        ''' Opens the AutoCAD color dialog on the ACI tab, seeded with the condition's current
        ''' color. The color is written back only when the dialog returns OK.
        ''' </summary>
        Private Sub Color_Click(sender As Object, e As RoutedEventArgs)

            Dim P As Common.Models.PropertyOptCond = DataContext
            Dim cd As New Autodesk.AutoCAD.Windows.ColorDialog
            cd.Color = P.OptValueAsColor
            cd.SetDialogTabs(Autodesk.AutoCAD.Windows.ColorDialog.ColorTabs.ACITab)
            If cd.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                P.OptValueAsColor = cd.Color
            End If

        End Sub

        Public ReadOnly Property RuleBuilderCommand As Input.ICommand
            Get
                Return New RelayCommand(AddressOf RuleBuilderCommand_Execute, AddressOf RuleBuilderCommand_CanExecute)
            End Get
        End Property

        Private Function RuleBuilderCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The command parameter arrives as the condition being edited. The spec file path comes
        ''' from the EditPropertyOpt window hosting this control. The existing rule string seeds the
        ''' RuleBuilder, and the condition's Rule is replaced only if the modal window returns True.
        ''' </summary>
        Private Sub RuleBuilderCommand_Execute(poc As Common.Models.PropertyOptCond)
            Dim pofm As EditPropertyOpt = TryCast(System.Windows.Window.GetWindow(Me), EditPropertyOpt)
            Dim lspecFile As String = pofm.lspecFile
            Dim frmRuleBuilder As New GarbeRen.Common.Views.RuleBuilder(lspecFile)
            frmRuleBuilder.Rule = New GarbeRen.Common.Models.OptRule(lspecFile, poc.Rule)
            frmRuleBuilder.OptGroups = GarbeRen.Common.GarbeRenXml.GetOptGroups(GarbeRenDefaults.GetGarbeRenXML(), Nothing, Nothing, True)
            If Application.ShowModalWindow(frmRuleBuilder) Then
                poc.Rule = frmRuleBuilder.Rule.GetRuleString
            End If
        End Sub

        ''' <summary>
        ''' Selecting all text on focus means typing replaces the current value instead of appending
        ''' to it.
        ''' </summary>
        Private Sub CurrentValue_GotFocus(sender As Object, e As RoutedEventArgs)
            Dim cv As TextBox = sender
            cv.SelectAll()
        End Sub

        Public Sub New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.

        End Sub

    End Class

    Public Class FileOptCtrl

        Private Sub tbRule_LostFocus(sender As Object, e As RoutedEventArgs)
            Try
                Dim P As GarbeRen.Common.Models.FileOptCond = DataContext
            Catch ex As System.Exception
            End Try
        End Sub

        Public ReadOnly Property RuleBuilderCommand As Input.ICommand
            Get
                Return New RelayCommand(AddressOf RuleBuilderCommand_Execute, AddressOf RuleBuilderCommand_CanExecute)
            End Get
        End Property

        Private Function RuleBuilderCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Works like the property control's rule builder, but the host window is EditFileOpt and
        ''' the rule is written to a FileOptCond.
        ''' </summary>
        Private Sub RuleBuilderCommand_Execute(foc As GarbeRen.Common.Models.FileOptCond)
            Dim focm As EditFileOpt = TryCast(System.Windows.Window.GetWindow(Me), EditFileOpt)
            Dim lspecFile As String = focm.lspecFile
            Dim frmRuleBuilder As New GarbeRen.Common.Views.RuleBuilder(lspecFile)
            frmRuleBuilder.Rule = New GarbeRen.Common.Models.OptRule(lspecFile, foc.Rule)
            frmRuleBuilder.OptGroups = GarbeRen.Common.GarbeRenXml.GetOptGroups(GarbeRenDefaults.GetGarbeRenXML(), Nothing, Nothing, True)
            If Application.ShowModalWindow(frmRuleBuilder) Then
                foc.Rule = frmRuleBuilder.Rule.GetRuleString
            End If
        End Sub

        Public Sub New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.

        End Sub

    End Class

#Region "UserControls"


    Public Class TextOptCtrl

        ''' <summary>
        ''' When ReplaceText is on and Text is empty, Text is filled only if every entity of the
        ''' option has the same text. For example, DBText "A-1" and MText "A-1" give "A-1", but
        ''' adding an MLeader reading "A-2" leaves Text empty. Turning ReplaceText off always clears
        ''' Text.
        ''' </summary>
        Private Sub ReplaceText_Checked(sender As Object, e As RoutedEventArgs)

            'When ReplaceText is checked and the Text property is null, fill text field with contents of the text.
            If Me.DataContext Is Nothing = False Then
                Dim tc As TextOptCond = DataContext
                If tc.ReplaceText Then
                    If String.IsNullOrEmpty(tc.Text) Then
                        ' The first entity's text is the reference that every entity, including
                        ' this one, is compared against.
                        Dim ent As Entity = tc.TextOpt.Ents(0)
                        Dim etxt As String = ""
                        If TypeOf ent Is DBText Then
                            etxt = CType(ent, DBText).TextString
                        ElseIf TypeOf ent Is MText Then
                            etxt = CType(ent, MText).Contents
                        ElseIf TypeOf ent Is MLeader Then
                            etxt = CType(ent, MLeader).MText.Contents
                        Else
                            ' Entities other than DBText, MText or MLeader count as empty text in
                            ' the comparison.
                            etxt = ""
                        End If
                        For Each lent As Entity In tc.TextOpt.Ents
                            Dim cmptxt As String = ""
                            If TypeOf lent Is DBText Then
                                cmptxt = CType(lent, DBText).TextString
                            ElseIf TypeOf lent Is MText Then
                                cmptxt = CType(lent, MText).Contents
                            ElseIf TypeOf lent Is MLeader Then
                                cmptxt = CType(lent, MLeader).MText.Contents
                            Else
                                cmptxt = ""
                            End If
                            If cmptxt <> etxt Then
                                tc.Text = ""
                                Return
                            End If
                        Next
                        tc.Text = etxt
                    End If
                Else
                    tc.Text = ""
                End If
            End If
        End Sub

        Public ReadOnly Property RuleBuilderCommand As Input.ICommand
            Get
                Return New RelayCommand(AddressOf RuleBuilderCommand_Execute, AddressOf RuleBuilderCommand_CanExecute)
            End Get
        End Property

        Private Function RuleBuilderCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Unlike the property and file controls, the option groups are loaded from the host
        ''' window's spec file rather than the default XML. The builder is shown with ShowDialog,
        ''' and focus returns to the rule text box afterwards, whether or not the dialog was
        ''' confirmed.
        ''' </summary>
        Private Sub RuleBuilderCommand_Execute(cond As Common.Models.TextOptCond)

            Dim tofm As EditTextOpt = TryCast(System.Windows.Window.GetWindow(Me), EditTextOpt)
            Dim lspecFile As String = tofm.lspecFile
            Dim frmRuleBuilder As New GarbeRen.Common.Views.RuleBuilder(lspecFile)
            frmRuleBuilder.Rule = New GarbeRen.Common.Models.OptRule(lspecFile, cond.Rule)
            frmRuleBuilder.OptGroups = GarbeRen.Common.GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True)
            If frmRuleBuilder.ShowDialog Then
                cond.Rule = frmRuleBuilder.Rule.GetRuleString
            End If
            tbRule.Focus()

        End Sub

        Public Sub New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.

        End Sub

    End Class


    Public Class SolveProjectProgress

        Public Shared ReadOnly IsSolvingProperty As DependencyProperty = DependencyProperty.Register("IsSolving", GetType(Boolean), GetType(SolveProjectProgress))
        Public Property IsSolving As Boolean
            Get
                Return GetValue(IsSolvingProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsSolvingProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The lambda drops the command parameter, because neither handler here takes one.
        ''' </summary>
        Public ReadOnly Property CloseCommand As Input.ICommand
            Get
                Return New RelayCommand(Sub(x) CloseCommand_Execute(), AddressOf CloseCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Closing is blocked while solving. Since the constructor sets IsSolving to True, the
        ''' close command stays disabled until something sets it back to False.
        ''' </summary>
        Private Function CloseCommand_CanExecute() As Boolean
            If IsSolving Then Return False
            Return True
        End Function

        Private Sub CloseCommand_Execute()
            Me.Close()
        End Sub

        Public Sub New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            IsSolving = True

            ' Binding to itself lets the XAML read IsSolving and CloseCommand.
            Me.DataContext = Me

        End Sub

    End Class
#End Region

End Namespace
