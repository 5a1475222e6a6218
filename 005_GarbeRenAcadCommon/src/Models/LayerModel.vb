Imports System.Windows.Media
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Models
''' <summary>
''' A layer as the views list it. New() gives the blank "no layer" entry.
''' </summary>
Public Class LayerModel
    Inherits GarbeRen.Common.Helpers.ObjectBase

    Public Property Name As String = ""
    Public Property LayerTableRecord As LayerTableRecord

    ' Kept as Object so that the class stays loadable where no WPF is present; nothing reads them.
    Private ReadOnly _LinetypeName As String
    Private ReadOnly _ColorName As String
    Private ReadOnly _Brush As Object

    ''' <summary>
    ''' The layer's option as text ("Keep If: ... Else If: ... Then: layer"), set by the settings
    ''' dialog and shown in its layer list.
    ''' </summary>
    Private _LayerOptDescription As String = ""
    Public Property LayerOptDescription As String
        Get
            Return _LayerOptDescription
        End Get
        Set(value As String)
            _LayerOptDescription = value
            RaisePropertyChanged("LayerOptDescription")
        End Set
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ltr As LayerTableRecord, name As String, linetypeName As String, colorName As String, brush As SolidColorBrush)
        LayerTableRecord = ltr
        Me.Name = name
        _LinetypeName = linetypeName
        _ColorName = colorName
        _Brush = brush
    End Sub

End Class

''' <summary>
''' A dimension style, by name.
''' </summary>
Public Class DimStyleModel
    Inherits GarbeRen.Common.Helpers.ObjectBase

    Public Property Name As String = ""

End Class
End Namespace
