Imports System.Collections.ObjectModel
Imports System.Windows
Imports GarbeRen.Common.Models

Namespace Views
''' <summary>
''' A tree of option groups and their options with check boxes, one per tree in AddOptSetWizard.
''' A group counts as selected while any of its options is.
''' </summary>
Public Class OptSelTreeCtrl

    Public Shared ReadOnly OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(OptSelTreeCtrl))

    Public Property OptGroups As ObservableCollection(Of OptGroup)
        Get
            Return GetValue(OptGroupsProperty)
        End Get
        Set(value As ObservableCollection(Of OptGroup))
            SetValue(OptGroupsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Ticking a group ticks all its options; unticking clears them.
    ''' </summary>
    Private Sub OptGroup_Click(sender As Object, e As RoutedEventArgs)
        Dim og As OptGroup = CType(sender, FrameworkElement).DataContext
        og.SelAllOpts(og.IsSelected)
    End Sub

    Private Sub OptSel_Click(sender As Object, e As RoutedEventArgs)
        Dim os As OptSel = CType(sender, FrameworkElement).DataContext
        os.OptGroup.IsSelected = os.OptGroup.OptSels.Any(Function(o) o.IsSelected)
    End Sub

    Public Sub New()
        Me.InitializeComponent()
    End Sub

End Class
End Namespace
