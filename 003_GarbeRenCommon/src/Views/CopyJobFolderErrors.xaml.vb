' A WPF dialog that shows the failures from copying a source folder into a job folder and lets the
' user choose whether to retry. The constructor stores both folders and the failure list in
' dependency properties, then makes the window its own data context so the markup can bind to
' them. Retry closes with DialogResult True, while Cancel closes without setting it, so a caller
' using ShowDialog can tell the two apart.
Imports System.Collections.Generic
Imports System.IO
Imports System.Windows

Namespace Views

Public Class CopyJobFolderErrors

#Region " Properties "

    Public Shared ReadOnly SourceFolderProperty As DependencyProperty = DependencyProperty.Register("SourceFolder", GetType(DirectoryInfo), GetType(CopyJobFolderErrors))
    Public Shared ReadOnly JobFolderProperty As DependencyProperty = DependencyProperty.Register("JobFolder", GetType(DirectoryInfo), GetType(CopyJobFolderErrors))
    Public Shared ReadOnly ErrorListProperty As DependencyProperty = DependencyProperty.Register("ErrorList", GetType(List(Of GarbeRen.Common.Models.FailureMessage)), GetType(CopyJobFolderErrors))

    Public Property SourceFolder As DirectoryInfo
        Get
            Return DirectCast(GetValue(SourceFolderProperty), DirectoryInfo)
        End Get
        Set(ByVal value As DirectoryInfo)
            SetValue(SourceFolderProperty, value)
        End Set
    End Property

    Public Property JobFolder As DirectoryInfo
        Get
            Return DirectCast(GetValue(JobFolderProperty), DirectoryInfo)
        End Get
        Set(ByVal value As DirectoryInfo)
            SetValue(JobFolderProperty, value)
        End Set
    End Property

    Public Property ErrorList As List(Of GarbeRen.Common.Models.FailureMessage)
        Get
            Return DirectCast(GetValue(ErrorListProperty), List(Of GarbeRen.Common.Models.FailureMessage))
        End Get
        Set(ByVal value As List(Of GarbeRen.Common.Models.FailureMessage))
            SetValue(ErrorListProperty, value)
        End Set
    End Property

#End Region

#Region " Buttons "

    Private Sub Retry_Click(sender As Object, e As RoutedEventArgs)
        ' True signals to the ShowDialog caller that the copy should be attempted again.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        ' Leaving DialogResult unset makes ShowDialog return False.
        Me.Close()
    End Sub

#End Region

#Region " Constructors "

    Public Sub New(ByVal _SourceFolder As DirectoryInfo, ByVal _JobFolder As DirectoryInfo, ByVal _ErrorList As List(Of Models.FailureMessage))
        InitializeComponent()

        Me.SourceFolder = _SourceFolder
        Me.JobFolder = _JobFolder
        Me.ErrorList = _ErrorList

        ' With the window as its own data context, XAML bindings can reach SourceFolder, JobFolder
        ' and ErrorList by property name alone.
        Me.DataContext = Me 'I think this is to make the source root node for the UI
    End Sub

#End Region

End Class

End Namespace
