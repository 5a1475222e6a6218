Namespace Helpers
    ''' <summary>
    ''' The views of this assembly name the command as Common.Helpers.RelayCommand (inside
    ''' GarbeRen.Acad.Common that is this namespace); the class itself is GarbeRen.Common's.
    ''' </summary>
    Public Class RelayCommand
        Inherits GarbeRen.Common.Helpers.RelayCommand

        Public Sub New(ByVal execute As Action(Of Object), ByVal canExecute As Predicate(Of Object))
            MyBase.New(execute, canExecute)
        End Sub
    End Class
End Namespace
