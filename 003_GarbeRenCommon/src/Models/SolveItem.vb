' Tracks one item of a solve: its option set, source file, solved file, a FixedDocumentSequence
' and a list of sheet files, plus selection, solve-date, out-of-date and validity state. Values
' live in plain backing fields, and each property setter calls RaisePropertyChanged, inherited
' from Helpers.ObjectBase, with that property's name. The parameterized constructor writes the
' backing fields directly, so construction raises no such calls.
Imports System.Windows
Namespace Models
Public Class SolveItem
    Inherits Helpers.ObjectBase
    Private _OptSet As OptSet
    Public Property OptSet() As OptSet
        Get
            Return _OptSet
        End Get
        Set(ByVal value As OptSet)
            ' Raises on every set, even when the new value equals the old one.
            _OptSet = value
            RaisePropertyChanged("OptSet")
        End Set
    End Property
    Private _SourceFile As FileModel
    Public Property SourceFile() As FileModel
        Get
            Return _SourceFile
        End Get
        Set(ByVal value As FileModel)
            _SourceFile = value
            RaisePropertyChanged("SourceFile")
        End Set
    End Property
    Private _SolveFile As FileModel
    Public Property SolveFile() As FileModel
        Get
            Return _SolveFile
        End Get
        Set(ByVal value As FileModel)
            _SolveFile = value
            RaisePropertyChanged("SolveFile")
        End Set
    End Property
    Private _FixDocSeq As Documents.FixedDocumentSequence
    Public Property FixDocSeq() As Documents.FixedDocumentSequence
        Get
            Return _FixDocSeq
        End Get
        Set(ByVal value As Documents.FixedDocumentSequence)
            _FixDocSeq = value
            RaisePropertyChanged("FixDocSeq")
        End Set
    End Property
    ''' <summary>
    ''' Starts as an empty list, so Sheets is not Nothing after the parameterless constructor.
    ''' </summary>
    Private _Sheets As New List(Of FileModel)
    Public Property Sheets() As List(Of FileModel)
        Get
            Return _Sheets
        End Get
        Set(ByVal value As List(Of FileModel))
            _Sheets = value
            RaisePropertyChanged("Sheets")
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
    ''' <summary>
    ''' Holds DateTime.MinValue until a solve date is assigned.
    ''' </summary>
    Private _DateSolved As DateTime
    Public Property DateSolved() As DateTime
        Get
            Return _DateSolved
        End Get
        Set(ByVal value As DateTime)
            _DateSolved = value
            RaisePropertyChanged("DateSolved")
        End Set
    End Property
    Private _OutOfDate As Boolean
    Public Property OutOfDate() As Boolean
        Get
            Return _OutOfDate
        End Get
        Set(ByVal value As Boolean)
            _OutOfDate = value
            RaisePropertyChanged("OutOfDate")
        End Set
    End Property
    ''' <summary>
    ''' Starts True, so an item counts as valid until something sets it False.
    ''' </summary>
    Private _IsValid As Boolean = True
    Public Property IsValid() As Boolean
        Get
            Return _IsValid
        End Get
        Set(ByVal value As Boolean)
            _IsValid = value
            RaisePropertyChanged("IsValid")
        End Set
    End Property

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ost As OptSet, srcFile As FileModel, Optional slvFile As FileModel = Nothing, Optional shts As List(Of FileModel) = Nothing)
        MyBase.New()
        ' Backing fields are written directly, bypassing the setters and their
        ' RaisePropertyChanged calls.
        _OptSet = ost
        _SourceFile = srcFile
        _SolveFile = slvFile
        ' Replaces the initial empty list; when shts is omitted, Sheets becomes Nothing.
        _Sheets = shts
    End Sub
#End Region
#Region "Methods"
#End Region
End Class
End Namespace
