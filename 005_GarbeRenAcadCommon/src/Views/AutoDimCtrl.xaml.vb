' Selects the whole text of any text box that raises this handler on focus, so typing replaces the
' value instead of adding to it.
Imports System.Windows

Namespace Views
Class AutoDimCtrl

    Private Sub TextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        Dim tb As Controls.TextBox = CType(sender, Controls.TextBox)
        tb.SelectAll()
    End Sub

End Class
End Namespace
