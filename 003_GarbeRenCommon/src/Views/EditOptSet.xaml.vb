Imports System.Collections.ObjectModel
Imports System.Windows
Imports GarbeRen.Common.Models

Namespace Views
''' <summary>
''' Edits tmpOptSet, while OriginalOptSet keeps the set as it was. Before showing the dialog, the
''' caller sets lspecFile, OriginalOptSet, tmpOptSet and OptGroups (with the set's options
''' selected). On Ok, tmpOptSet takes the options ticked in OptGroups.
''' </summary>
Public Class EditOptSet
    Inherits Window

    Public Shared ReadOnly OriginalOptSetProperty As DependencyProperty = DependencyProperty.Register("OriginalOptSet", GetType(OptSet), GetType(EditOptSet))
    Public Shared ReadOnly tmpOptSetProperty As DependencyProperty = DependencyProperty.Register("tmpOptSet", GetType(OptSet), GetType(EditOptSet))
    Public Shared ReadOnly OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(EditOptSet))

    Public Property OriginalOptSet As OptSet
        Get
            Return GetValue(OriginalOptSetProperty)
        End Get
        Set(value As OptSet)
            SetValue(OriginalOptSetProperty, value)
        End Set
    End Property

    Public Property tmpOptSet As OptSet
        Get
            Return GetValue(tmpOptSetProperty)
        End Get
        Set(value As OptSet)
            SetValue(tmpOptSetProperty, value)
        End Set
    End Property

    Public Property OptGroups As ObservableCollection(Of OptGroup)
        Get
            Return GetValue(OptGroupsProperty)
        End Get
        Set(value As ObservableCollection(Of OptGroup))
            SetValue(OptGroupsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The ticked options are taken group by group, as AddOptSetWizard builds its sets.
    ''' </summary>
    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        tmpOptSet.OptSels = New ObservableCollection(Of OptSel)(OptGroups.SelectMany(Function(og) og.GetSelOpts))
        Me.DialogResult = True
        Close()
    End Sub

    ''' <summary>
    ''' The caller seeds tmpOptSet with the code and name only; the description is taken from the
    ''' set as it was, so OK keeps it unless it is edited.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        If OriginalOptSet IsNot Nothing AndAlso tmpOptSet IsNot Nothing Then tmpOptSet.Description = OriginalOptSet.Description
    End Sub

    Public lspecFile As String
    Public Sub New()
        Me.InitializeComponent()
        Me.DataContext = Me
    End Sub
End Class
End Namespace
