' Two bindable WPF model types live here: FailureMessage keeps an error's stack trace and message
' as dependency properties, and FileModel describes one file together with its view data,
' cross-references, layouts and collections of solve items and option sets and selections. Each
' FileModel setter stores its backing field and then calls the inherited RaisePropertyChanged with
' the property's name, so bound views refresh. Both constructors swap in fresh empty collections
' through those setters. The path-taking constructor also reads the disk once, for existence and
' last write time, and nothing here reads it again afterwards.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports GarbeRen.Common.Helpers

Namespace Models
    ''' <summary>
    ''' As a DependencyObject, an instance can only be read or written on the thread that created
    ''' it, so build it on the UI thread if it will be bound.
    ''' </summary>
    Public Class FailureMessage
        Inherits DependencyObject

        ''' <summary>
        ''' The name registered here must match the CLR property name, or bindings and XAML cannot
        ''' find the property.
        ''' </summary>
        Public Shared StackTraceProperty As DependencyProperty = _
            DependencyProperty.Register("StackTrace", GetType(String), GetType(FailureMessage))
        Public Property StackTrace() As String
            Get
                ' WPF bindings call GetValue and SetValue directly and skip this wrapper, so any
                ' logic added to the getter or setter will not run for binding updates.
                Return GetValue(StackTraceProperty)
            End Get
            Set(ByVal value As String)
                SetValue(StackTraceProperty, value)
            End Set
        End Property

        Public Shared MessageProperty As DependencyProperty = _
           DependencyProperty.Register("Message", GetType(String), GetType(FailureMessage))
        Public Property Message() As String
            Get
                Return GetValue(MessageProperty)
            End Get
            Set(ByVal value As String)
                SetValue(MessageProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Setting through the wrappers stores both values as local values on this instance.
        ''' </summary>
        Public Sub New(_stacktrace As String, _msg As String)
            StackTrace = _stacktrace
            Message = _msg
        End Sub
    End Class

    ''' <summary>
    ''' Bindable file record; every setter raises PropertyChanged even when the new value equals the
    ''' old one.
    ''' </summary>
    Public Class FileModel
        Inherits ObjectBase

        Private _FileInfo As IO.FileInfo
        Public Property FileInfo() As IO.FileInfo
            Get
                Return Me._FileInfo
            End Get
            Set(ByVal value As IO.FileInfo)
                Me._FileInfo = value
                ' The notified name is a literal string, so renaming a property without changing
                ' this string leaves bound views stale.
                Me.RaisePropertyChanged("FileInfo")
            End Set
        End Property
        Private _Name As String
        Public Property Name() As String
            Get
                Return Me._Name
            End Get
            Set(ByVal value As String)
                Me._Name = value
                Me.RaisePropertyChanged("Name")
            End Set
        End Property
        Private _Description As String
        Public Property Description() As String
            Get
                Return Me._Description
            End Get
            Set(ByVal value As String)
                Me._Description = value
                Me.RaisePropertyChanged("Description")
            End Set
        End Property
        Private _Category As String
        Public Property Category() As String
            Get
                Return Me._Category
            End Get
            Set(ByVal value As String)
                Me._Category = value
                Me.RaisePropertyChanged("Category")
            End Set
        End Property
        ''' <summary>
        ''' Filled from the fcat argument of the path constructor and left at 0 by the parameterless
        ''' one.
        ''' </summary>
        Private _FileCat As Integer
        Public Property FileCat() As Integer
            Get
                Return Me._FileCat
            End Get
            Set(ByVal value As Integer)
                Me._FileCat = value
                Me.RaisePropertyChanged("FileCat")
            End Set
        End Property
        Private _FilePath As String
        Public Property FilePath() As String
            Get
                Return Me._FilePath
            End Get
            Set(ByVal value As String)
                Me._FilePath = value
                Me.RaisePropertyChanged("FilePath")
            End Set
        End Property
        Private _ViewId As Integer
        Public Property ViewId() As Integer
            Get
                Return Me._ViewId
            End Get
            Set(ByVal value As Integer)
                Me._ViewId = value
                Me.RaisePropertyChanged("ViewId")
            End Set
        End Property
        Private _ViewName As String
        Public Property ViewName() As String
            Get
                Return Me._ViewName
            End Get
            Set(ByVal value As String)
                Me._ViewName = value
                Me.RaisePropertyChanged("ViewName")
            End Set
        End Property
        Private _ViewTitle As String
        Public Property ViewTitle() As String
            Get
                Return Me._ViewTitle
            End Get
            Set(ByVal value As String)
                Me._ViewTitle = value
                Me.RaisePropertyChanged("ViewTitle")
            End Set
        End Property
        Private _ViewFamilyAndType As String
        Public Property ViewFamilyAndType() As String
            Get
                Return Me._ViewFamilyAndType
            End Get
            Set(ByVal value As String)
                Me._ViewFamilyAndType = value
                Me.RaisePropertyChanged("ViewFamilyAndType")
            End Set
        End Property
        Private _ViewType As Integer
        Public Property ViewType() As Integer
            Get
                Return Me._ViewType
            End Get
            Set(ByVal value As Integer)
                Me._ViewType = value
                Me.RaisePropertyChanged("ViewType")
            End Set
        End Property
        Private _ViewScale As Integer
        Public Property ViewScale() As Integer
            Get
                Return Me._ViewScale
            End Get
            Set(ByVal value As Integer)
                Me._ViewScale = value
                Me.RaisePropertyChanged("ViewScale")
            End Set
        End Property
        ''' <summary>
        ''' Holds a FolderModel, while XrefsFlat below is a separate flat list; no code in this
        ''' class keeps the two in step, and neither constructor sets this one, so it starts as
        ''' Nothing.
        ''' </summary>
        Private _Xrefs As FolderModel
        Public Property Xrefs() As FolderModel
            Get
                Return Me._Xrefs
            End Get
            Set(ByVal value As FolderModel)
                Me._Xrefs = value
                Me.RaisePropertyChanged("Xrefs")
            End Set
        End Property
        ''' <summary>
        ''' Each constructor replaces this with a new empty list, so code that kept a reference to
        ''' an earlier list will not see items added to the new one.
        ''' </summary>
        Private _XrefsFlat As ObservableCollection(Of FileModel)
        Public Property XrefsFlat() As ObservableCollection(Of FileModel)
            Get
                Return Me._XrefsFlat
            End Get
            Set(ByVal value As ObservableCollection(Of FileModel))
                Me._XrefsFlat = value
                Me.RaisePropertyChanged("XrefsFlat")
            End Set
        End Property
        Private _Layouts As ObservableCollection(Of LayoutModel)
        Public Property Layouts() As ObservableCollection(Of LayoutModel)
            Get
                Return Me._Layouts
            End Get
            Set(ByVal value As ObservableCollection(Of LayoutModel))
                Me._Layouts = value
                Me.RaisePropertyChanged("Layouts")
            End Set
        End Property
        Private _IsSelected As Boolean
        Public Property IsSelected() As Boolean
            Get
                Return Me._IsSelected
            End Get
            Set(ByVal value As Boolean)
                Me._IsSelected = value
                Me.RaisePropertyChanged("IsSelected")
            End Set
        End Property
        Private _IsExpanded As Boolean
        Public Property IsExpanded() As Boolean
            Get
                Return Me._IsExpanded
            End Get
            Set(ByVal value As Boolean)
                Me._IsExpanded = value
                Me.RaisePropertyChanged("IsExpanded")
            End Set
        End Property
        Private _IsOpened As Boolean
        Public Property IsOpened() As Boolean
            Get
                Return Me._IsOpened
            End Get
            Set(ByVal value As Boolean)
                Me._IsOpened = value
                Me.RaisePropertyChanged("IsOpened")
            End Set
        End Property
        Private _Exists As Boolean
        Public Property Exists() As Boolean
            Get
                Return Me._Exists
            End Get
            Set(ByVal value As Boolean)
                Me._Exists = value
                Me.RaisePropertyChanged("Exists")
            End Set
        End Property
        ''' <summary>
        ''' Nothing for a Date means 1/1/0001 00:00:00 (Date.MinValue), and the value stays there
        ''' for the parameterless constructor or a path that did not exist.
        ''' </summary>
        Private _DateModified As Date = Nothing
        Public Property DateModified() As Date
            Get
                Return Me._DateModified
            End Get
            Set(ByVal value As Date)
                Me._DateModified = value
                Me.RaisePropertyChanged("DateModified")
            End Set
        End Property
        ''' <summary>
        ''' The initializer creates one collection, and the constructors then replace it with
        ''' another through the setter; listeners should rebind when the SolveItems change notice
        ''' fires.
        ''' </summary>
        Private _SolveItems As New ObservableCollection(Of SolveItem)
        Public Property SolveItems() As ObservableCollection(Of SolveItem)
            Get
                Return Me._SolveItems
            End Get
            Set(ByVal value As ObservableCollection(Of SolveItem))
                Me._SolveItems = value
                Me.RaisePropertyChanged("SolveItems")
            End Set
        End Property
        Private _OptSets As New ObservableCollection(Of OptSet)
        Public Property OptSets() As ObservableCollection(Of OptSet)
            Get
                Return Me._OptSets
            End Get
            Set(ByVal value As ObservableCollection(Of OptSet))
                Me._OptSets = value
                Me.RaisePropertyChanged("OptSets")
            End Set
        End Property
        Private _OptSels As New ObservableCollection(Of OptSel)
        Public Property OptSels() As ObservableCollection(Of OptSel)
            Get
                Return Me._OptSels
            End Get
            Set(ByVal value As ObservableCollection(Of OptSel))
                Me._OptSels = value
                Me.RaisePropertyChanged("OptSels")
            End Set
        End Property
        ''' <summary>
        ''' Neither constructor assigns this, so callers must allow for Nothing.
        ''' </summary>
        Private _FileOpt As FileOpt = Nothing
        Public Property FileOpt() As FileOpt
            Get
                Return Me._FileOpt
            End Get
            Set(ByVal value As FileOpt)
                Me._FileOpt = value
                Me.RaisePropertyChanged("FileOpt")
            End Set
        End Property
        ''' <summary>
        ''' Sets IsSelected on every item currently in SolveItems; an empty collection makes no
        ''' changes. SolveItems must not have been set to Nothing, because For Each over Nothing
        ''' throws.
        ''' </summary>
        Public Sub SelAllSolveItems(ByVal sel As Boolean)
            For Each item As SolveItem In Me.SolveItems
                item.IsSelected = sel
            Next
        End Sub
        ''' <summary>
        ''' Name, Category and FilePath start as empty strings, while Description and the view
        ''' strings stay Nothing, numbers stay 0 and flags stay False.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Name = ""
            Category = ""
            FilePath = ""
            XrefsFlat = New ObservableCollection(Of FileModel)
            Layouts = New ObservableCollection(Of LayoutModel)
            SolveItems = New ObservableCollection(Of SolveItem)
            OptSets = New ObservableCollection(Of OptSet)
            OptSels = New ObservableCollection(Of OptSel)
        End Sub
        ''' <summary>
        ''' The FilePath, Exists and DateModified values are captured once here; later changes to
        ''' the file on disk do not update them.
        ''' </summary>
        Public Sub New(nm As String, cat As String, fpath As String, fcat As Integer, Optional IsSel As Boolean = False)
            MyBase.New()
            Name = nm
            Category = cat
            FilePath = fpath
            FileCat = fcat
            ' IsSel is optional, so a caller that omits it gets an unselected file.
            IsSelected = IsSel
            ' File.Exists returns False rather than throwing for an empty or invalid path or one
            ' the process cannot access, so such files look missing.
            Exists = IO.File.Exists(fpath)
            ' The write time is read only when the file was found, so a missing file keeps
            ' Date.MinValue, and the value comes back in local time.
            If Exists Then DateModified = System.IO.File.GetLastWriteTime(fpath)
            ' These five are the same assignments as in the parameterless constructor; keep both
            ' lists in step when adding a collection property.
            XrefsFlat = New ObservableCollection(Of FileModel)
            Layouts = New ObservableCollection(Of LayoutModel)
            SolveItems = New ObservableCollection(Of SolveItem)
            OptSets = New ObservableCollection(Of OptSet)
            OptSels = New ObservableCollection(Of OptSel)
        End Sub
    End Class

End Namespace
