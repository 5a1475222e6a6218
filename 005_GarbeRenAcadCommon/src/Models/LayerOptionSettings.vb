Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.ApplicationServices

Namespace Models
''' <summary>
''' The layers of one drawing for the settings dialog's layer option list.
''' </summary>
Public Class LayerOptionSettings
    Inherits GarbeRen.Common.Helpers.ObjectBase

    Public Property Document As Document
    Public Property Layers As New ObservableCollection(Of LayerModel)

    Private _SelLayer As LayerModel
    Public Property SelLayer As LayerModel
        Get
            Return _SelLayer
        End Get
        Set(value As LayerModel)
            _SelLayer = value
            RaisePropertyChanged("SelLayer")
        End Set
    End Property

    Public Sub New(doc As Document)
        Document = doc
    End Sub

End Class
End Namespace
