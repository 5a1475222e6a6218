Imports System.Windows.Input

''' <summary>
''' Shows the wait cursor until disposed: Using New WaitCursor ... End Using.
''' </summary>
Public Class WaitCursor
    Implements IDisposable

    Private ReadOnly _Previous As Cursor

    Public Sub New()
        _Previous = Mouse.OverrideCursor
        Mouse.OverrideCursor = Cursors.Wait
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Mouse.OverrideCursor = _Previous
    End Sub
End Class
