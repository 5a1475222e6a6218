Imports Autodesk.AutoCAD.DatabaseServices

Namespace Models
''' <summary>
''' The keep rule of a layer, with an else-if rule that moves the layer's objects to ElseIfLayer.
''' Stored by DwgTools in the layer's extension dictionary under LayerOptDictName.
''' </summary>
Public Class LayerOpt
    Inherits GarbeRen.Common.Helpers.ObjectBase

    Private _LayerTableRecord As LayerTableRecord
    Public Property LayerTableRecord As LayerTableRecord
        Get
            Return _LayerTableRecord
        End Get
        Set(value As LayerTableRecord)
            _LayerTableRecord = value
            RaisePropertyChanged("LayerTableRecord")
        End Set
    End Property

    Private _Rule As String = ""
    Public Property Rule As String
        Get
            Return _Rule
        End Get
        Set(value As String)
            _Rule = value
            RaisePropertyChanged("Rule")
        End Set
    End Property

    Private _ElseIfRule As String = ""
    Public Property ElseIfRule As String
        Get
            Return _ElseIfRule
        End Get
        Set(value As String)
            _ElseIfRule = value
            RaisePropertyChanged("ElseIfRule")
        End Set
    End Property

    Private _ElseIfLayer As New LayerModel
    Public Property ElseIfLayer As LayerModel
        Get
            Return _ElseIfLayer
        End Get
        Set(value As LayerModel)
            _ElseIfLayer = value
            RaisePropertyChanged("ElseIfLayer")
        End Set
    End Property

End Class
End Namespace
