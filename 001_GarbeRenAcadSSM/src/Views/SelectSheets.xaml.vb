Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Acad.SSM.Models

Namespace Views
''' <summary>
''' The project's sheet set as a tree of subsets with sheets to tick. After ShowDialog returns True,
''' the caller reads Sheets.GetSelectedSheets.
''' </summary>
Public Class SelectSheets
    Inherits Window

    Public Shared ReadOnly SheetsProperty As DependencyProperty = _
        DependencyProperty.Register("Sheets", GetType(SubsetModel), _
        GetType(SelectSheets))

    Public Property Sheets() As SubsetModel
        Get
            Return GetValue(SheetsProperty)
        End Get
        Set(ByVal value As SubsetModel)
            SetValue(SheetsProperty, value)
        End Set
    End Property

    Public ReadOnly Property OkCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf OkCommand_Execute)
        End Get
    End Property

    Private Sub OkCommand_Execute(ByVal obj As Object)
        Me.DialogResult = True
        Close()
    End Sub

    Public ReadOnly Property CancelCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf CancelCommand_Execute)
        End Get
    End Property

    Private Sub CancelCommand_Execute(ByVal obj As Object)
        Close()
    End Sub

    Public Sub New()
        Me.InitializeComponent()
        ' Without xrefs the option set file is not read, so no document is passed.
        Sheets = SheetTools.GetProjectSheets(Nothing, False)
        Me.DataContext = Me
    End Sub
End Class
End Namespace
