Imports System.Windows
Imports System.Windows.Controls

Namespace Helpers
    ''' <summary>
    ''' Layout settings for a StackPanel, set in XAML through StackHelper.Orientation.
    ''' </summary>
    Public Class Orientation
        ''' <summary>
        ''' Vertical is the default, so a StackHelper.Orientation set in XAML without an Orientation
        ''' stacks its children top to bottom. Spacing stays 0 unless it is set, and 0 adds no
        ''' margins.
        ''' </summary>
        Public Property Orientation As System.Windows.Controls.Orientation = System.Windows.Controls.Orientation.Vertical
        Public Property Spacing As Double
        Public Property LastChildFill As Boolean
    End Class

    ''' <summary>
    ''' Attached Orientation for a StackPanel: sets the panel's Orientation and puts Spacing between
    ''' its children once it is loaded.
    ''' </summary>
    Public Class StackHelper

        Public Shared ReadOnly OrientationProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "Orientation", GetType(Orientation), GetType(StackHelper), New PropertyMetadata(Nothing, AddressOf OnOrientationChanged))

        Public Shared Function GetOrientation(obj As DependencyObject) As Orientation
            Return CType(obj.GetValue(OrientationProperty), Orientation)
        End Function

        Public Shared Sub SetOrientation(obj As DependencyObject, value As Orientation)
            obj.SetValue(OrientationProperty, value)
        End Sub

        ''' <summary>
        ''' Runs only when the new value is an Orientation object and the target is a StackPanel.
        ''' The panel's Orientation is set at once, but the spacing waits for Loaded and is read
        ''' again there.
        ''' </summary>
        Private Shared Sub OnOrientationChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim sp As StackPanel = TryCast(d, StackPanel)
            Dim o As Orientation = TryCast(e.NewValue, Orientation)
            If sp Is Nothing OrElse o Is Nothing Then Return
            sp.Orientation = o.Orientation
            AddHandler sp.Loaded, AddressOf Panel_Loaded
        End Sub

        Private Shared Sub Panel_Loaded(sender As Object, e As RoutedEventArgs)
            Dim sp As StackPanel = CType(sender, StackPanel)
            Dim o As Orientation = GetOrientation(sp)
            ' Spacing goes in front of every child except the first and is added to the child's
            ' own margin. With Spacing 8 and three vertical children, the second and third
            ' children each get Top +8, which gives two 8-unit gaps and none above the first
            ' child.
            If o Is Nothing OrElse o.Spacing = 0 Then Return
            For i As Integer = 1 To sp.Children.Count - 1
                Dim fe As FrameworkElement = TryCast(sp.Children(i), FrameworkElement)
                ' Children that are not FrameworkElements have no Margin and are skipped, and the
                ' next child still gets its spacing.
                If fe Is Nothing Then Continue For
                Dim m As Thickness = fe.Margin
                If o.Orientation = System.Windows.Controls.Orientation.Vertical Then m.Top += o.Spacing Else m.Left += o.Spacing
                fe.Margin = m
            Next
        End Sub

    End Class
End Namespace
