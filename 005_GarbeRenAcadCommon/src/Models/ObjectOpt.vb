Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Common.Models

Namespace Models
''' <summary>
''' The keep rule of one object, with an else-if rule that moves it to ElseIfLayer and may release
''' its anchor. Stored by DwgTools in the entity's extension dictionary under ObjectOptDictName.
''' Ents holds every entity that shares this option, for labels and batch saves.
''' </summary>
Public Class ObjectOpt
    Inherits GarbeRen.Common.Helpers.ObjectBase

    Private _Ent As Entity
    Public Property Ent As Entity
        Get
            Return _Ent
        End Get
        Set(value As Entity)
            _Ent = value
            RaisePropertyChanged("Ent")
        End Set
    End Property

    Private _Ents As New ObservableCollection(Of Entity)
    Public Property Ents As ObservableCollection(Of Entity)
        Get
            Return _Ents
        End Get
        Set(value As ObservableCollection(Of Entity))
            _Ents = value
            RaisePropertyChanged("Ents")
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

    ''' <summary>
    ''' Starts as an empty LayerModel (no name), which the views show as "no layer".
    ''' </summary>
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

    Private _ReleaseAnchor As Boolean
    Public Property ReleaseAnchor As Boolean
        Get
            Return _ReleaseAnchor
        End Get
        Set(value As Boolean)
            _ReleaseAnchor = value
            RaisePropertyChanged("ReleaseAnchor")
        End Set
    End Property

    ''' <summary>
    ''' Returns the first option in opts with the same rules, else-if layer and anchor release, or
    ''' Nothing. With GroupInPlace, that option's entity must also lie within the project's label
    ''' grouping distance of this one (DwgTools.GroupInPlaceOptionLabels).
    ''' </summary>
    Public Function FindDuplicate(opts As List(Of ObjectOpt), GroupInPlace As Boolean, ps As ProjectSettings) As ObjectOpt
        For Each oo As ObjectOpt In opts
            If oo.Rule = Rule AndAlso oo.ElseIfRule = ElseIfRule AndAlso
               oo.ElseIfLayer.Name = ElseIfLayer.Name AndAlso oo.ReleaseAnchor = ReleaseAnchor Then
                If Not GroupInPlace OrElse DwgTools.GroupInPlaceOptionLabels(ps, oo.Ent, Ent) Then Return oo
            End If
        Next
        Return Nothing
    End Function

End Class
End Namespace
