Imports System.Collections.ObjectModel

Namespace Models
''' <summary>
''' A named combination of options. Stored as OptSets/OptSet[@Code,@Name,@Description]/OptSels/OptSel
''' with the option code as the element text.
''' </summary>
Public Class OptSet
    Inherits Helpers.ObjectBase

    Private _Code As String = ""
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal value As String)
            _Code = value
            RaisePropertyChanged("Code")
        End Set
    End Property
    Private _Name As String = ""
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
            RaisePropertyChanged("Name")
        End Set
    End Property
    Private _Description As String = ""
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
            RaisePropertyChanged("Description")
        End Set
    End Property
    Private _OptSels As New ObservableCollection(Of OptSel)
    Public Property OptSels() As ObservableCollection(Of OptSel)
        Get
            Return _OptSels
        End Get
        Set(ByVal value As ObservableCollection(Of OptSel))
            _OptSels = value
            RaisePropertyChanged("OptSels")
        End Set
    End Property
    Private _IsSelected As Boolean
    Public Property IsSelected() As Boolean
        Get
            Return _IsSelected
        End Get
        Set(ByVal value As Boolean)
            _IsSelected = value
            RaisePropertyChanged("IsSelected")
        End Set
    End Property

#Region "Methods"
    ''' <summary>
    ''' Checks every option of the groups whose code is in this set and unchecks the rest.
    ''' </summary>
    Public Sub SelOptsFromGroups(ByVal groups As IEnumerable(Of OptGroup))
        For Each og As OptGroup In groups
            For Each os As OptSel In og.OptSels
                os.IsSelected = HasOptSel(os)
            Next
        Next
    End Sub

    ''' <summary>
    ''' The abbreviations of the set's options in group order joined with ".", e.g. "BR.GR".
    ''' </summary>
    Public Function GetAutoCode(ByVal groups As List(Of OptGroup)) As String
        Return String.Join(".", (From os In GroupOrder(groups) Where Not String.IsNullOrEmpty(os.Abbr) Select os.Abbr))
    End Function

    ''' <summary>
    ''' The names of the set's options in group order joined with ", ".
    ''' </summary>
    Public Function GetAutoName(ByVal groups As List(Of OptGroup)) As String
        Return String.Join(", ", (From os In GroupOrder(groups) Select os.Name))
    End Function

    Private Function GroupOrder(ByVal groups As List(Of OptGroup)) As List(Of OptSel)
        Dim result As New List(Of OptSel)
        For Each og As OptGroup In groups
            result.AddRange(og.OptSels.Where(Function(os) HasOptSel(os)))
        Next
        Return result
    End Function

    Private Function HasOptSel(ByVal os As OptSel) As Boolean
        Return OptSels.Any(Function(s) s.Code = os.Code)
    End Function
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal _code As String, Optional ByVal _name As String = "")
        MyBase.New()
        Code = _code
        Name = _name
    End Sub
#End Region
End Class
End Namespace
