Imports System.Windows
Imports System.Windows.Controls

Namespace Helpers
    ''' <summary>
    ''' Attached FreezeCols for a DataGrid: the number of leading columns that stay in place when
    ''' the grid scrolls sideways.
    ''' </summary>
    Public Class ItemsProperties

        Public Shared ReadOnly FreezeColsProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "FreezeCols", GetType(Integer), GetType(ItemsProperties), New PropertyMetadata(0, AddressOf OnFreezeColsChanged))

        Public Shared Function GetFreezeCols(obj As DependencyObject) As Integer
            Return CInt(obj.GetValue(FreezeColsProperty))
        End Function

        Public Shared Sub SetFreezeCols(obj As DependencyObject, value As Integer)
            obj.SetValue(FreezeColsProperty, value)
        End Sub

        Private Shared Sub OnFreezeColsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim dg As DataGrid = TryCast(d, DataGrid)
            If dg IsNot Nothing Then dg.FrozenColumnCount = CInt(e.NewValue)
        End Sub

    End Class
End Namespace
