Imports System.Collections.ObjectModel
Imports System.Windows
Imports GarbeRen.Common.Models

Namespace Views
''' <summary>
''' Lists the layouts of each drawing in FileModels with a check box; the caller reads IsChecked
''' on the layouts after an Ok.
''' </summary>
Public Class SelectLayouts
    Inherits Window

    Public Shared ReadOnly FileModelsProperty As DependencyProperty = DependencyProperty.Register("FileModels", GetType(ObservableCollection(Of FileModel)), GetType(SelectLayouts))

    Public Property FileModels As ObservableCollection(Of FileModel)
        Get
            Return GetValue(FileModelsProperty)
        End Get
        Set(value As ObservableCollection(Of FileModel))
            SetValue(FileModelsProperty, value)
        End Set
    End Property

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
        Close()
    End Sub

    Public Sub New()
        Me.InitializeComponent()
        Me.DataContext = Me
    End Sub
End Class
End Namespace
