Imports System.Collections.ObjectModel
Imports SSMCOMP = ACSMCOMPONENTSLib

Namespace Models
''' <summary>
''' One sheet of the sheet set: the layout of a drawing file, with its number and title.
''' </summary>
Public Class SheetModel
    Inherits GarbeRen.Common.Helpers.ObjectBase

#Region "Properties"

    ''' <summary>
    ''' Every property here stores its field and then raises PropertyChanged with its own name, so a
    ''' bound tree view refreshes. Values are not compared, so setting the same value still raises
    ''' the event.
    ''' </summary>
    Private _FilePath As String
    Public Property FilePath As String
        Set(ByVal value As String)
            _FilePath = value
            RaisePropertyChanged("FilePath")
        End Set
        Get
            Return _FilePath
        End Get
    End Property

    Private _LayoutName As String
    Public Property LayoutName As String
        Set(ByVal value As String)
            _LayoutName = value
            RaisePropertyChanged("LayoutName")
        End Set
        Get
            Return _LayoutName
        End Get
    End Property

    ''' <summary>
    ''' "&lt;number&gt; &lt;title&gt;", e.g. "A101 Plan".
    ''' </summary>
    Private _SheetName As String
    Public Property SheetName As String
        Set(ByVal value As String)
            _SheetName = value
            RaisePropertyChanged("SheetName")
        End Set
        Get
            Return _SheetName
        End Get
    End Property

    Private _SheetNumber As String
    Public Property SheetNumber As String
        Set(ByVal value As String)
            _SheetNumber = value
            RaisePropertyChanged("SheetNumber")
        End Set
        Get
            Return _SheetNumber
        End Get
    End Property

    Private _SheetTitle As String
    Public Property SheetTitle As String
        Set(ByVal value As String)
            _SheetTitle = value
            RaisePropertyChanged("SheetTitle")
        End Set
        Get
            Return _SheetTitle
        End Get
    End Property

    ''' <summary>
    ''' The sheet set's own name of the sheet, from GetName. It is kept apart from SheetName, which
    ''' is built from the number and title.
    ''' </summary>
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

    Private _IsExpanded As Boolean
    Public Property IsExpanded As Boolean
        Set(ByVal value As Boolean)
            _IsExpanded = value
            RaisePropertyChanged("IsExpanded")
        End Set
        Get
            Return _IsExpanded
        End Get
    End Property

    ''' <summary>
    ''' Ticked in the tree. SubsetModel.GetSelectedSheets collects the sheets that have this set,
    ''' and copy, delete and find and replace act on those sheets.
    ''' </summary>
    Private _IsSelected As Boolean
    Public Property IsSelected As Boolean
        Set(ByVal value As Boolean)
            _IsSelected = value
            RaisePropertyChanged("IsSelected")
        End Set
        Get
            Return _IsSelected
        End Get
    End Property

    ''' <summary>
    ''' The option set drawings attached to the sheet. Made on first use, so a sheet that never
    ''' lists them does not load SolveItem.
    ''' </summary>
    Private _SolveItems As ObservableCollection(Of GarbeRen.Common.Models.SolveItem)
    Public Property SolveItems As ObservableCollection(Of GarbeRen.Common.Models.SolveItem)
        Set(ByVal value As ObservableCollection(Of GarbeRen.Common.Models.SolveItem))
            _SolveItems = value
            RaisePropertyChanged("SolveItems")
        End Set
        Get
            ' Because the getter fills a missing list, it never returns Nothing, even after
            ' SolveItems was set to Nothing.
            If _SolveItems Is Nothing Then _SolveItems = New ObservableCollection(Of GarbeRen.Common.Models.SolveItem)
            Return _SolveItems
        End Get
    End Property

#End Region

#Region "New"

    ''' <summary>
    ''' Leaves every string Nothing and both flags False.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies the values out of the sheet set object once. Later changes in the sheet set are not
    ''' seen until a new model is built.
    ''' </summary>
    Public Sub New(ByVal sheet As SSMCOMP.AcSmSheet)
        ' The layout is fetched twice, once for its file and once for its name.
        FilePath = sheet.GetLayout.GetFileName
        LayoutName = sheet.GetLayout.GetName
        Name = sheet.GetName
        SheetNumber = sheet.GetNumber
        SheetTitle = sheet.GetTitle
        ' Runs after the number and title are set. The & operator treats Nothing as an empty
        ' string, so number A101 with no title gives "A101 " with a trailing space.
        SheetName = SheetNumber & " " & SheetTitle
    End Sub

#End Region

End Class
End Namespace
