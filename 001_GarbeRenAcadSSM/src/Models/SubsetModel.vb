Imports System.Collections.ObjectModel
Imports SSMCOMP = ACSMCOMPONENTSLib

Namespace Models
''' <summary>
''' A subset of the sheet set with the subsets and sheets under it. Handle is the subset's handle
''' in the sheet set, which SheetTools.GetSubset matches.
''' </summary>
Public Class SubsetModel
    Inherits GarbeRen.Common.Helpers.ObjectBase

#Region "Properties"

    Private _Name As String
    Public Property Name As String
        Set(ByVal value As String)
            _Name = value
            RaisePropertyChanged("Name")
        End Set
        Get
            Return _Name
        End Get
    End Property

    Private _Handle As String
    Public Property Handle As String
        Set(ByVal value As String)
            _Handle = value
            RaisePropertyChanged("Handle")
        End Set
        Get
            Return _Handle
        End Get
    End Property

    Private _Subsets As New ObservableCollection(Of SubsetModel)
    Public Property Subsets As ObservableCollection(Of SubsetModel)
        Set(ByVal value As ObservableCollection(Of SubsetModel))
            _Subsets = value
            RaisePropertyChanged("Subsets")
        End Set
        Get
            Return _Subsets
        End Get
    End Property

    Private _Sheets As New ObservableCollection(Of SheetModel)
    Public Property Sheets As ObservableCollection(Of SheetModel)
        Set(ByVal value As ObservableCollection(Of SheetModel))
            _Sheets = value
            RaisePropertyChanged("Sheets")
        End Set
        Get
            Return _Sheets
        End Get
    End Property

    ''' <summary>
    ''' Subsets are listed before sheets, as the tree shows them. A new list is built on every read.
    ''' </summary>
    Public ReadOnly Property Children As IList
        Get
            Return Subsets.Cast(Of Object).Concat(Sheets).ToList
        End Get
    End Property

#End Region

#Region "Functions"

    ''' <summary>
    ''' The selected sheets of this subset and every subset under it, in the order of Children.
    ''' </summary>
    Public Function GetSelectedSheets() As List(Of SheetModel)
        Dim tmpSelSheets As New List(Of SheetModel)
        RecursiveGetSelSheets(tmpSelSheets, Me)
        Return tmpSelSheets
    End Function

    Private Sub RecursiveGetSelSheets(ByRef SelSheets As List(Of SheetModel), ByVal ss As SubsetModel)
        For Each subSs As SubsetModel In ss.Subsets
            RecursiveGetSelSheets(SelSheets, subSs)
        Next
        For Each sht As SheetModel In ss.Sheets
            If sht.IsSelected Then
                SelSheets.Add(sht)
            End If
        Next
    End Sub

#End Region

#Region "New"

    Public Sub New()

    End Sub

    Public Sub New(ByVal subset As SSMCOMP.AcSmSubset)
        Name = subset.GetName
        Handle = subset.GetObjectId.GetHandle
    End Sub

#End Region

End Class
End Namespace
