Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Common.Models

Namespace Models
''' <summary>
''' The text changes of one text object (DBText, MText or MLeader), one condition per rule.
''' Stored by DwgTools under TextOptDictName as Xrecords "Condition1".."ConditionN".
''' </summary>
Public Class TextOpt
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

    Private _Conditions As New ObservableCollection(Of TextOptCond)
    Public Property Conditions As ObservableCollection(Of TextOptCond)
        Get
            Return _Conditions
        End Get
        Set(value As ObservableCollection(Of TextOptCond))
            _Conditions = value
            RaisePropertyChanged("Conditions")
        End Set
    End Property

    ''' <summary>
    ''' Ents starts empty; callers add the entity themselves.
    ''' </summary>
    Public Sub New(ent As Entity)
        _Ent = ent
    End Sub

    ''' <summary>
    ''' Returns the first option in opts whose conditions match these one for one, or Nothing. With
    ''' GroupInPlace, its entity must also lie within the label grouping distance of this one.
    ''' </summary>
    Public Function FindDuplicate(opts As List(Of TextOpt), GroupInPlace As Boolean, ps As ProjectSettings) As TextOpt
        For Each tOpt As TextOpt In opts
            If tOpt.Conditions.Count <> Conditions.Count Then Continue For
            Dim same As Boolean = True
            For i As Integer = 0 To Conditions.Count - 1
                Dim a As TextOptCond = Conditions(i), b As TextOptCond = tOpt.Conditions(i)
                If a.Rule <> b.Rule OrElse a.Prefix <> b.Prefix OrElse a.Text <> b.Text OrElse
                   a.Suffix <> b.Suffix OrElse a.ReplaceText <> b.ReplaceText Then
                    same = False
                    Exit For
                End If
            Next
            If same AndAlso (Not GroupInPlace OrElse DwgTools.GroupInPlaceOptionLabels(ps, tOpt.Ent, Ent)) Then Return tOpt
        Next
        Return Nothing
    End Function

End Class

''' <summary>
''' If Rule holds, Prefix and Suffix are added to the text, and with ReplaceText the text itself
''' becomes Text.
''' </summary>
Public Class TextOptCond
    Inherits GarbeRen.Common.Helpers.ObjectBase

    Public Property TextOpt As TextOpt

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

    Private _Prefix As String = ""
    Public Property Prefix As String
        Get
            Return _Prefix
        End Get
        Set(value As String)
            _Prefix = value
            RaisePropertyChanged("Prefix")
        End Set
    End Property

    Private _Text As String = ""
    Public Property Text As String
        Get
            Return _Text
        End Get
        Set(value As String)
            _Text = value
            RaisePropertyChanged("Text")
        End Set
    End Property

    Private _Suffix As String = ""
    Public Property Suffix As String
        Get
            Return _Suffix
        End Get
        Set(value As String)
            _Suffix = value
            RaisePropertyChanged("Suffix")
        End Set
    End Property

    Private _ReplaceText As Boolean
    Public Property ReplaceText As Boolean
        Get
            Return _ReplaceText
        End Get
        Set(value As Boolean)
            _ReplaceText = value
            RaisePropertyChanged("ReplaceText")
        End Set
    End Property

    Public Sub New(parent As TextOpt, rule As String)
        TextOpt = parent
        _Rule = rule
    End Sub

End Class
End Namespace
