Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Common.Models

Namespace Models
''' <summary>
''' The property changes of one object, one condition per rule. Stored by DwgTools under
''' PropertyOptDictName as Xrecords "Condition1".."ConditionN". Properties holds the property
''' list of Ent for the editor.
''' </summary>
Public Class PropertyOpt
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

    Private _Conditions As New ObservableCollection(Of PropertyOptCond)
    Public Property Conditions As ObservableCollection(Of PropertyOptCond)
        Get
            Return _Conditions
        End Get
        Set(value As ObservableCollection(Of PropertyOptCond))
            _Conditions = value
            RaisePropertyChanged("Conditions")
        End Set
    End Property

    Private _Properties As New ObservableCollection(Of PropertyModel)
    Public Property Properties As ObservableCollection(Of PropertyModel)
        Get
            Return _Properties
        End Get
        Set(value As ObservableCollection(Of PropertyModel))
            _Properties = value
            RaisePropertyChanged("Properties")
        End Set
    End Property

    ''' <summary>
    ''' Set by the caller while it matches the stored conditions to the property list.
    ''' </summary>
    Public Property IsLoading As Boolean

    Public Sub New(ent As Entity)
        _Ent = ent
    End Sub

    ''' <summary>
    ''' Returns the first option in opts on the same entity type whose conditions match these one
    ''' for one (rule, property and value), or Nothing. With GroupInPlace, its entity must also lie
    ''' within the label grouping distance of this one.
    ''' </summary>
    Public Function FindDuplicate(opts As List(Of PropertyOpt), GroupInPlace As Boolean, ps As ProjectSettings) As PropertyOpt
        For Each pOpt As PropertyOpt In opts
            If pOpt.Ent.GetType IsNot Ent.GetType OrElse pOpt.Conditions.Count <> Conditions.Count Then Continue For
            Dim same As Boolean = True
            For i As Integer = 0 To Conditions.Count - 1
                Dim a As PropertyOptCond = Conditions(i), b As PropertyOptCond = pOpt.Conditions(i)
                If a.Rule <> b.Rule OrElse a.SelProperty.Name <> b.SelProperty.Name OrElse a.OptValue <> b.OptValue Then
                    same = False
                    Exit For
                End If
            Next
            If same AndAlso (Not GroupInPlace OrElse DwgTools.GroupInPlaceOptionLabels(ps, pOpt.Ent, Ent)) Then Return pOpt
        Next
        Return Nothing
    End Function

End Class

''' <summary>
''' If Rule holds, SelProperty gets OptValue: the text value, or for an object id property
''' OptValueAsObjectIdModel, or for a color property OptValueAsColor.
''' </summary>
Public Class PropertyOptCond
    Inherits GarbeRen.Common.Helpers.ObjectBase

    Public Property PropertyOpt As PropertyOpt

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

    Private _SelProperty As New PropertyModel("")
    Public Property SelProperty As PropertyModel
        Get
            Return _SelProperty
        End Get
        Set(value As PropertyModel)
            _SelProperty = value
            ' A property picked in the editor starts from the object's current value; while the
            ' caller matches stored conditions to the property list (IsLoading), the stored value stays.
            If value IsNot Nothing AndAlso PropertyOpt IsNot Nothing AndAlso Not PropertyOpt.IsLoading Then
                OptValue = value.Value
                OptValueAsObjectIdModel = value.ValueAsObjectIdModel
                If value.IsColor Then OptValueAsColor = CallByName(PropertyOpt.Ent, value.Name, CallType.Get)
            End If
            RaisePropertyChanged("SelProperty")
        End Set
    End Property

    Private _OptValue As String = ""
    Public Property OptValue As String
        Get
            Return _OptValue
        End Get
        Set(value As String)
            _OptValue = value
            RaisePropertyChanged("OptValue")
        End Set
    End Property

    Private _OptValueAsObjectIdModel As ObjectIdModel
    Public Property OptValueAsObjectIdModel As ObjectIdModel
        Get
            Return _OptValueAsObjectIdModel
        End Get
        Set(value As ObjectIdModel)
            _OptValueAsObjectIdModel = value
            RaisePropertyChanged("OptValueAsObjectIdModel")
        End Set
    End Property

    Private _OptValueAsColor As Color
    Public Property OptValueAsColor As Color
        Get
            Return _OptValueAsColor
        End Get
        Set(value As Color)
            _OptValueAsColor = value
            RaisePropertyChanged("OptValueAsColor")
        End Set
    End Property

    Public Sub New(parent As PropertyOpt, rule As String)
        PropertyOpt = parent
        _Rule = rule
    End Sub

End Class
End Namespace
