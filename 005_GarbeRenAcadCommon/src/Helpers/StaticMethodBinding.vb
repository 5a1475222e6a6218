Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media

Namespace Helpers
    ''' <summary>
    ''' A command for key bindings in XAML: it calls the Shared method MethodName of this class with
    ''' the focused element, when that element is a TargetType. For example, TargetType TreeViewItem
    ''' and MethodName "ToggleCheck" make Space tick the focused item's check box.
    ''' </summary>
    Public Class StaticMethodBinding
        Implements ICommand

        Public Property TargetType As Type
        Public Property MethodName As String

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return True
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            Dim target As Object = Keyboard.FocusedElement
            If target Is Nothing OrElse TargetType Is Nothing OrElse Not TargetType.IsInstanceOfType(target) Then Return
            GetType(StaticMethodBinding).GetMethod(MethodName).Invoke(Nothing, New Object() {target})
        End Sub

        ''' <summary>
        ''' Flips the first check box inside the element, so its Checked/Unchecked handlers run as on
        ''' a click.
        ''' </summary>
        Public Shared Sub ToggleCheck(element As Object)
            Dim cb As CheckBox = FindCheckBox(TryCast(element, DependencyObject))
            If cb IsNot Nothing Then cb.IsChecked = Not cb.IsChecked.GetValueOrDefault
        End Sub

        Private Shared Function FindCheckBox(d As DependencyObject) As CheckBox
            If d Is Nothing Then Return Nothing
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(d) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(d, i)
                If TypeOf child Is CheckBox Then Return CType(child, CheckBox)
                Dim found As CheckBox = FindCheckBox(child)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

    End Class
End Namespace
