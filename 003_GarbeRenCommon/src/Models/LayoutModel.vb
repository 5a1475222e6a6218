Namespace Models
''' <summary>
''' A layout of a drawing; IsChecked marks it for adding.
''' </summary>
Public Class LayoutModel
    Inherits Helpers.ObjectBase

    Public Property FileModel As FileModel
    Public Property Name As String
    Private _IsChecked As Boolean
    ''' <summary>
    ''' Only IsChecked raises PropertyChanged, so a bound view sees check changes but not a
    ''' reassigned Name or FileModel.
    ''' </summary>
    Public Property IsChecked() As Boolean
        Get
            Return _IsChecked
        End Get
        Set(ByVal value As Boolean)
            _IsChecked = value
            RaisePropertyChanged("IsChecked")
        End Set
    End Property

    ''' <summary>
    ''' Nothing here checks the name against the file's layouts.
    ''' </summary>
    Public Sub New(ByVal fm As FileModel, ByVal _name As String)
        FileModel = fm
        Name = _name
    End Sub
End Class
End Namespace
