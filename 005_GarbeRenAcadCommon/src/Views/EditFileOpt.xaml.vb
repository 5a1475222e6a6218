Imports System.Collections.ObjectModel
Imports System.Windows
Imports GarbeRen.Common.Models

Namespace Views
''' <summary>
''' Edits a file option: the project file, its rule and its named conditions (the selected one in
''' FileOptCtrl). The caller saves FileOpt when the window returns True.
''' </summary>
Public Class EditFileOpt

    ''' <summary>
    ''' The project's garberen.xml; FileOptCtrl reads it for the rule builder.
    ''' </summary>
    Public lspecFile As String

    ''' <summary>
    ''' Files lists the project files the option may refer to; it is set from outside, and nothing
    ''' in this window fills it.
    ''' </summary>
    Public Shared ReadOnly FilesProperty As DependencyProperty = DependencyProperty.Register(
               "Files", GetType(ObservableCollection(Of FileModel)), GetType(EditFileOpt))
    Public Property Files As ObservableCollection(Of FileModel)
        Get
            Return GetValue(FilesProperty)
        End Get
        Set(value As ObservableCollection(Of FileModel))
            SetValue(FilesProperty, value)
        End Set
    End Property

    Public Shared ReadOnly FileOptProperty As DependencyProperty = DependencyProperty.Register(
               "FileOpt", GetType(FileOpt), GetType(EditFileOpt))
    Public Property FileOpt As FileOpt
        Get
            Return GetValue(FileOptProperty)
        End Get
        Set(value As FileOpt)
            SetValue(FileOptProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' SelCond is the condition currently selected in the list; a newly added condition becomes
    ''' SelCond at once, so the user can edit it straight away.
    ''' </summary>
    Public Shared ReadOnly SelCondProperty As DependencyProperty = DependencyProperty.Register(
               "SelCond", GetType(FileOptCond), GetType(EditFileOpt))
    Public Property SelCond As FileOptCond
        Get
            Return GetValue(SelCondProperty)
        End Get
        Set(value As FileOptCond)
            SetValue(SelCondProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The new condition takes FileOpt as its parent and two empty strings; it is made SelCond
    ''' before it is appended to FileOpt.Conditions.
    ''' </summary>
    Private Sub AddCondition_Click(sender As Object, e As RoutedEventArgs)
        SelCond = New FileOptCond(FileOpt, "", "")
        FileOpt.Conditions.Add(SelCond)
    End Sub

    ''' <summary>
    ''' With nothing selected this does nothing; after a removal, SelCond is not cleared here and
    ''' may still refer to the removed condition.
    ''' </summary>
    Private Sub RemoveCondition_Click(sender As Object, e As RoutedEventArgs)
        If SelCond IsNot Nothing Then FileOpt.Conditions.Remove(SelCond)
    End Sub

    ''' <summary>
    ''' The caller saves FileOpt only when this returns True, and the conditions were already
    ''' changed in place in FileOpt.Conditions while the window was open.
    ''' </summary>
    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub

    Public Sub New()
        InitializeComponent()
        DataContext = Me
    End Sub

End Class
End Namespace
