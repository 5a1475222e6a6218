Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Models
''' <summary>
''' The moves of one object: the first condition whose rule holds moves it from its origin datum
''' to its destination datum; with none, Delete erases it. Stored by DwgTools under
''' LocationOptDictName: "Common" holds Delete, "Condition1".."ConditionN" the rules.
''' </summary>
Public Class LocationOpt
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

    Private _Conditions As New ObservableCollection(Of LocationOptCond)
    Public Property Conditions As ObservableCollection(Of LocationOptCond)
        Get
            Return _Conditions
        End Get
        Set(value As ObservableCollection(Of LocationOptCond))
            _Conditions = value
            RaisePropertyChanged("Conditions")
        End Set
    End Property

    Private _Delete As Boolean
    Public Property Delete As Boolean
        Get
            Return _Delete
        End Get
        Set(value As Boolean)
            _Delete = value
            RaisePropertyChanged("Delete")
        End Set
    End Property

End Class

''' <summary>
''' A rule with the handles of its origin and destination datum blocks (Nothing until set).
''' </summary>
Public Class LocationOptCond
    Inherits GarbeRen.Common.Helpers.ObjectBase

    Public Property LocationOpt As LocationOpt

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

    Private _OriginHandle As String
    Public Property OriginHandle As String
        Get
            Return _OriginHandle
        End Get
        Set(value As String)
            _OriginHandle = value
            RaisePropertyChanged("OriginHandle")
        End Set
    End Property

    Private _DestinationHandle As String
    Public Property DestinationHandle As String
        Get
            Return _DestinationHandle
        End Get
        Set(value As String)
            _DestinationHandle = value
            RaisePropertyChanged("DestinationHandle")
        End Set
    End Property

    Public Sub New(parent As LocationOpt, rule As String)
        LocationOpt = parent
        _Rule = rule
    End Sub

End Class
End Namespace
