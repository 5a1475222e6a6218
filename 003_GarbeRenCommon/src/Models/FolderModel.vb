' Models a folder tree for a WPF view: each FolderModel holds child folders and files in
' observable collections, and ObjectBase's RaisePropertyChanged announces every property change.
' Every public operation hands the root to a private recursive helper that walks depth-first,
' descending into each subfolder before touching the current folder's own files. Selection,
' expansion and solve-item state live on FolderModel, FileModel and SolveItem and are only read or
' written by these walks. AddSolveItems loads solve results, flags stale ones and prunes files
' that got none; the selection helpers then work on the pruned tree.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows.Data

Namespace Models
Public Class FolderModel
    Inherits GarbeRen.Common.Helpers.ObjectBase

#Region "Properties"

    Private _DirInfo As DirectoryInfo
    Public Property DirInfo As DirectoryInfo
        Set(ByVal value As DirectoryInfo)
            _DirInfo = value
            RaisePropertyChanged("DirInfo")
        End Set
        Get
            Return _DirInfo
        End Get
    End Property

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

    ''' <summary>
    ''' Folders and Files start as empty collections, so the recursive walks can enumerate any node
    ''' without a null check; replacing either one leaves any Children collection already handed out
    ''' still wrapping the old instance.
    ''' </summary>
    Private _Folders As New ObservableCollection(Of FolderModel)
    Public Property Folders As ObservableCollection(Of FolderModel)
        Set(ByVal value As ObservableCollection(Of FolderModel))
            _Folders = value
            RaisePropertyChanged("Folders")
        End Set
        Get
            Return _Folders
        End Get
    End Property

    Private _Files As New ObservableCollection(Of FileModel)
    Public Property Files As ObservableCollection(Of FileModel)
        Set(ByVal value As ObservableCollection(Of FileModel))
            _Files = value
            RaisePropertyChanged("Files")
        End Set
        Get
            Return _Files
        End Get
    End Property

    ''' <summary>
    ''' Builds a new CompositeCollection on every read, with folders first and then files, so a tree
    ''' view lists subfolders above files; the containers wrap the live collections, so items added
    ''' or removed later still show through.
    ''' </summary>
    Public ReadOnly Property Children As IList
        Get
            Dim fldrContainer As New CollectionContainer With {.Collection = Folders}
            Dim fileContainer As New CollectionContainer With {.Collection = Files}
            Dim c As CompositeCollection = New CompositeCollection
            c.Add(fldrContainer)
            c.Add(fileContainer)
            Return c
        End Get
    End Property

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
    ''' Starts True, so a newly built tree shows fully open until ExpandAllFiles or the view changes
    ''' it.
    ''' </summary>
    Private _IsExpanded As Boolean = True
    Public Property IsExpanded As Boolean
        Set(ByVal value As Boolean)
            _IsExpanded = value
            RaisePropertyChanged("IsExpanded")
        End Set
        Get
            Return _IsExpanded
        End Get
    End Property

#End Region

#Region "Functions"

    Public Function GetSelectedFiles() As List(Of FileModel)
        Dim tmpSelFiles As New List(Of FileModel)
        RecursiveGetSelFiles(tmpSelFiles, Me)
        Return tmpSelFiles
    End Function

    ''' <summary>
    ''' Depth-first order puts a subfolder's files before this folder's own, so a root with file A
    ''' and a subfolder holding B yields B then A; only the file's IsSelected counts, not its
    ''' folder's.
    ''' </summary>
    Private Sub RecursiveGetSelFiles(ByRef SelFiles As List(Of FileModel), ByVal fldr As FolderModel)
        For Each subFldr As FolderModel In fldr.Folders
            RecursiveGetSelFiles(SelFiles, subFldr)
        Next
        For Each fl As FileModel In fldr.Files
            If fl.IsSelected Then
                SelFiles.Add(fl)
            End If
        Next
    End Sub

    Public Function GetSelectedSolveItems() As List(Of SolveItem)
        Dim tmpSelSolveItems As New List(Of SolveItem)
        RecursiveGetSelSolveItems(tmpSelSolveItems, Me)
        Return tmpSelSolveItems
    End Function

    ''' <summary>
    ''' An item is collected only when both IsValid and IsSelected are true; the selection state of
    ''' its file and folders is not consulted.
    ''' </summary>
    Private Sub RecursiveGetSelSolveItems(ByRef SelSolveItems As List(Of SolveItem), ByVal fldr As FolderModel)
        For Each subFldr As FolderModel In fldr.Folders
            RecursiveGetSelSolveItems(SelSolveItems, subFldr)
        Next
        For Each fl As FileModel In fldr.Files
            For Each tmpSolveItem As SolveItem In fl.SolveItems
                If tmpSolveItem.IsValid AndAlso tmpSolveItem.IsSelected Then
                    SelSolveItems.Add(tmpSolveItem)
                End If
            Next
        Next
    End Sub

    Public Sub SelAllFiles(ByVal sel As Boolean)
        RecursiveSelAllFiles(Me, sel)
    End Sub

    ''' <summary>
    ''' Sets every descendant folder, file and solve item to sel, but leaves the IsSelected of the
    ''' folder the call started on unchanged.
    ''' </summary>
    Private Sub RecursiveSelAllFiles(ByVal fldr As FolderModel, ByVal sel As Boolean)
        For Each subFldr As FolderModel In fldr.Folders
            subFldr.IsSelected = sel
            RecursiveSelAllFiles(subFldr, sel)
        Next
        For Each fl As FileModel In fldr.Files
            fl.IsSelected = sel
            For Each tmpSolveItem As SolveItem In fl.SolveItems
                tmpSolveItem.IsSelected = sel
            Next
        Next
    End Sub

    Public Sub SelFiles(ByVal files As List(Of String))
        RecursiveSelFiles(Me, files)
    End Sub

    ''' <summary>
    ''' Returns True only when one of fldr's own files matched, so a subfolder whose matches sit
    ''' only in deeper folders is marked unselected; every file not in the list is deselected, so
    ''' the call replaces the earlier selection instead of adding to it.
    ''' </summary>
    Private Function RecursiveSelFiles(ByVal fldr As FolderModel, ByVal files As List(Of String)) As Boolean
        Dim anyFileSelected As Boolean = False
        For Each subFolder As FolderModel In fldr.Folders
            If RecursiveSelFiles(subFolder, files) Then
                subFolder.IsSelected = True
            Else
                subFolder.IsSelected = False
            End If
        Next
        For Each fl As FileModel In fldr.Files
            ' A file matches only an entry equal to Category & "\" & Name, so category "Parts"
            ' with name "a.dat" needs the entry "Parts\a.dat".
            Dim tmpFiles = From eachFile In files Where eachFile = fl.Category & "\" & fl.Name
            If tmpFiles.Count > 0 Then
                fl.IsSelected = True
                anyFileSelected = True
            Else
                fl.IsSelected = False
            End If
        Next
        Return anyFileSelected
    End Function

    Public Sub SelOutOfDatSolveItems()
        RecursiveSelOutOfDateSolveItems(Me)
    End Sub

    ''' <summary>
    ''' Clears folder and file selection across the subtree and leaves each solve item selected
    ''' exactly when its OutOfDate flag is true.
    ''' </summary>
    Private Sub RecursiveSelOutOfDateSolveItems(ByVal fldr As FolderModel)
        For Each subFldr As FolderModel In fldr.Folders
            subFldr.IsSelected = False
            RecursiveSelOutOfDateSolveItems(subFldr)
        Next
        For Each fl As FileModel In fldr.Files
            fl.IsSelected = False
            For Each tmpSolveItem As SolveItem In fl.SolveItems
                tmpSolveItem.IsSelected = tmpSolveItem.OutOfDate
            Next
        Next
    End Sub

    Public Sub ExpandAllFiles(ByVal exp As Boolean)
        RecursiveExpandAllFiles(Me, exp)
    End Sub

    Private Sub RecursiveExpandAllFiles(ByVal fldr As FolderModel, ByVal exp As Boolean)
        For Each subFldr As FolderModel In fldr.Folders
            subFldr.IsExpanded = exp
            RecursiveExpandAllFiles(subFldr, exp)
        Next
        For Each fl As FileModel In fldr.Files
            fl.IsExpanded = exp
        Next
    End Sub

    Public Sub AddSolveItems(ByVal SolveItems As List(Of SolveItem))
        RecursiveAddSolveItems(Me, SolveItems)
    End Sub

    ''' <summary>
    ''' A SolveItem is attached to a file when its SourceFile path equals the file's path once both
    ''' are lowercased; files with no match are removed from their folder, and items are added
    ''' without checking for ones already attached.
    ''' </summary>
    Private Sub RecursiveAddSolveItems(ByVal fldr As FolderModel, ByVal SolveItems As List(Of SolveItem))
        For Each subFldr As FolderModel In fldr.Folders
            RecursiveAddSolveItems(subFldr, SolveItems)
        Next
        ' The ToList snapshot lets fldr.Files.Remove run inside this loop without breaking the
        ' enumeration.
        For Each fl As FileModel In fldr.Files.ToList
            Dim tmpSIs = From siTmp In SolveItems Where siTmp.SourceFile.FilePath.ToLower = fl.FilePath.ToLower
            If tmpSIs.Count > 0 Then
                For Each si As SolveItem In tmpSIs
                    ' OutOfDate is only ever raised here, never cleared; it flags an item solved
                    ' before the file was last modified.
                    If si.DateSolved < fl.DateModified Then
                        si.OutOfDate = True
                    End If
                    fl.SolveItems.Add(si)
                Next
            Else
                fldr.Files.Remove(fl)
            End If
            ' Booleans sort False before True, so Descending puts out-of-date items first, then
            ' orders by OptSet.Code ascending; out-of-date B with current A and C gives B, A, C; a
            ' new collection instance replaces the old one.
            fl.SolveItems = New ObservableCollection(Of SolveItem)((From si In fl.SolveItems Order By si.OutOfDate Descending, si.OptSet.Code).ToList)
        Next
    End Sub

#End Region

#Region "New"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Only Name is set; DirInfo stays Nothing.
    ''' </summary>
    Public Sub New(ByVal FolderName As String)
        Me.Name = FolderName
    End Sub

#End Region

End Class
End Namespace
