' Groups project detail entries under a category name, with both held as dependency properties for
' binding. The only constructor sets the name and starts an empty observable collection, so
' entries added later notify bound views.
Imports System.Collections.ObjectModel
Imports System.Windows

Namespace Models
Public Class ProjectDetailsCategory : Inherits DependencyObject

    Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(ProjectDetailsCategory))
    Public Property Name As String
        Get
            Return GetValue(NameProperty)
        End Get
        Set(value As String)
            SetValue(NameProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' The registration has no default, so the constructor's new collection is what lets callers
    ''' add entries straight away.
    ''' </summary>
    Public Shared EntriesProperty As DependencyProperty = DependencyProperty.Register("Entries", GetType(ObservableCollection(Of ProjectDetailsEntry)), GetType(ProjectDetailsCategory))
    Public Property Entries As ObservableCollection(Of ProjectDetailsEntry)
        Get
            Return GetValue(EntriesProperty)
        End Get
        Set(value As ObservableCollection(Of ProjectDetailsEntry))
            SetValue(EntriesProperty, value)
        End Set
    End Property


    Public Sub New(ByVal _name As String)
        Name = _name
        Entries = New ObservableCollection(Of ProjectDetailsEntry)
    End Sub
End Class
End Namespace
