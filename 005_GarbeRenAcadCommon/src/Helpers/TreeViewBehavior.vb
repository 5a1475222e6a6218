Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Helpers
    ''' <summary>
    ''' Attached HideSelection for a TreeView: when True the selected item is drawn like the others,
    ''' for trees whose selection only mirrors their check boxes.
    ''' </summary>
    Public Class TreeViewBehavior

        Public Shared ReadOnly HideSelectionProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "HideSelection", GetType(Boolean), GetType(TreeViewBehavior), New PropertyMetadata(False, AddressOf OnHideSelectionChanged))

        Public Shared Function GetHideSelection(obj As DependencyObject) As Boolean
            Return CBool(obj.GetValue(HideSelectionProperty))
        End Function

        Public Shared Sub SetHideSelection(obj As DependencyObject, value As Boolean)
            obj.SetValue(HideSelectionProperty, value)
        End Sub

        ''' <summary>
        ''' Only a change to True on a TreeView does anything; a change to False leaves the tree's
        ''' resources as they are.
        ''' </summary>
        Private Shared Sub OnHideSelectionChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim tv As TreeView = TryCast(d, TreeView)
            If tv Is Nothing OrElse Not CBool(e.NewValue) Then Return
            ' The brushes go into the tree's own resources, so its items find these system keys
            ' there before the system values. The selection background is transparent whether or
            ' not the tree has focus, and the selected text keeps the normal control text colour
            ' instead of the highlight text colour.
            tv.Resources(SystemColors.HighlightBrushKey) = Brushes.Transparent
            tv.Resources(SystemColors.InactiveSelectionHighlightBrushKey) = Brushes.Transparent
            tv.Resources(SystemColors.HighlightTextBrushKey) = SystemColors.ControlTextBrush
        End Sub

    End Class
End Namespace
