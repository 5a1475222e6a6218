Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Models
''' <summary>
''' The rules of an option polyline: each condition moves (or with Stretch, stretches) what the
''' polyline encloses from its origin datum to its destination datum. Stored by DwgTools under
''' PolyOptDictName: "Common" holds Stretch, "Condition1".."ConditionN" the rules.
''' </summary>
Public Class PolyOpt
    Inherits GarbeRen.Common.Helpers.ObjectBase

    Private _Polyline As Polyline
    Public Property Polyline As Polyline
        Get
            Return _Polyline
        End Get
        Set(value As Polyline)
            _Polyline = value
            RaisePropertyChanged("Polyline")
        End Set
    End Property

    ''' <summary>
    ''' The polyline's area when the option was read; solving orders the polylines by it.
    ''' </summary>
    Public Property Area As Double

    Private _Stretch As Boolean
    Public Property Stretch As Boolean
        Get
            Return _Stretch
        End Get
        Set(value As Boolean)
            _Stretch = value
            RaisePropertyChanged("Stretch")
        End Set
    End Property

    Private _Conditions As New ObservableCollection(Of PolyOptCond)
    Public Property Conditions As ObservableCollection(Of PolyOptCond)
        Get
            Return _Conditions
        End Get
        Set(value As ObservableCollection(Of PolyOptCond))
            _Conditions = value
            RaisePropertyChanged("Conditions")
        End Set
    End Property

End Class

''' <summary>
''' A rule with the handles (hex strings) of its origin and destination datum blocks. The handles
''' stay Nothing until set, since DwgTools.GetObjectIdByHandle accepts Nothing but not "".
''' </summary>
Public Class PolyOptCond
    Inherits GarbeRen.Common.Helpers.ObjectBase

    Public Property PolyOpt As PolyOpt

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

    Public Sub New(parent As PolyOpt, rule As String)
        PolyOpt = parent
        _Rule = rule
    End Sub

End Class
End Namespace
