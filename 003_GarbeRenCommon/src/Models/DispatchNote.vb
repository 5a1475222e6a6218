Imports System.Collections.ObjectModel
Imports System.IO

Namespace Models
''' <summary>
''' A job in the dispatch queue, as DispatchTools.GetDispatchNote reads it from a note file.
''' </summary>
Public Class DispatchNote
    ''' <summary>
    ''' The text fields start as empty strings rather than Nothing, so reading an unset field needs
    ''' no null check.
    ''' </summary>
    Public Property JobId As String = ""
    Public Property JobName As String = ""
    Public Property JobNumber As String = ""
    Public Property JobType As JobType
    Public Property Source As JobSource
    Public Property IsRevitJob As Boolean
    Public Property ExportFBX As Boolean
    Public Property ExportIFC As Boolean
    Public Property ExportXray As Boolean
    Public Property MirrorPlan As Boolean
    Public Property ExecuteRoutines As Boolean
    Public Property NotifyEmailAddress As String = ""
    Public Property CreatedBy As String = ""
    Public Property DateCreated As String = ""
    ''' <summary>
    ''' The FileInfo and DirectoryInfo properties have no initializer and stay Nothing until
    ''' assigned.
    ''' </summary>
    Public Property DispatchNoteFile As FileInfo
    Public Property JobDirectory As DirectoryInfo
    Public Property JobFile As FileInfo
    Public Property JobOptionsFile As FileInfo
    Public Property JobDetailsFile As FileInfo
    Public Property GarbeRenFile As FileInfo
    ''' <summary>
    ''' NumFailed is a separate integer and is not derived from FailureMessages, so nothing here
    ''' keeps it equal to FailureMessages.Count.
    ''' </summary>
    Public Property NumFailed As Integer
    ''' <summary>
    ''' FailureMessages starts as an empty collection, unlike SolveItems, which stays Nothing unless
    ''' it is assigned.
    ''' </summary>
    Public Property FailureMessages As New ObservableCollection(Of FailureMessage)
    ''' <summary>
    ''' Set only for master-set jobs.
    ''' </summary>
    Public Property SolveItems As ObservableCollection(Of SolveItem)
End Class
End Namespace
