Imports System.ComponentModel

Namespace Helpers
Public MustInherit Class ObjectBase
    Implements INotifyPropertyChanged, ICloneable
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    'Creates a new object that is a copy of the current instance.
    Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

End Class
End Namespace
