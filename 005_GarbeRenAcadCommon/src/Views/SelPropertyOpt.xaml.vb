Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports GarbeRen.Acad.Common.Models

Namespace Views
''' <summary>
''' Lets the user pick one of the property options found on the selected objects; the picked
''' option's label is drawn and its objects highlighted while it is selected.
''' </summary>
Public Class SelPropertyOpt

    ''' <summary>
    ''' The option highlighted last, kept so its objects can lose their highlight when the choice
    ''' moves. It is Nothing until the first selection, so the first change skips that step.
    ''' </summary>
    Private LastSelOpt As PropertyOpt = Nothing

    Public Shared ReadOnly SelEntCountProperty As DependencyProperty = DependencyProperty.Register(
               "SelEntCount", GetType(Integer), GetType(SelPropertyOpt))
    Public Property SelEntCount As Integer
        Get
            Return GetValue(SelEntCountProperty)
        End Get
        Set(value As Integer)
            SetValue(SelEntCountProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The options the user chooses from. Window_Loaded reads item 0, so this must be set and hold
    ''' at least one option before the window loads.
    ''' </summary>
    Public Shared ReadOnly PropertyOptsProperty As DependencyProperty = DependencyProperty.Register(
               "PropertyOpts", GetType(ObservableCollection(Of PropertyOpt)), GetType(SelPropertyOpt))
    Public Property PropertyOpts As ObservableCollection(Of PropertyOpt)
        Get
            Return GetValue(PropertyOptsProperty)
        End Get
        Set(value As ObservableCollection(Of PropertyOpt))
            SetValue(PropertyOptsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelPropertyOptProperty As DependencyProperty = DependencyProperty.Register(
               "SelPropertyOpt", GetType(PropertyOpt), GetType(SelPropertyOpt))
    Public Property SelPropertyOpt As PropertyOpt
        Get
            Return GetValue(SelPropertyOptProperty)
        End Get
        Set(value As PropertyOpt)
            SetValue(SelPropertyOptProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Order matters: the new option's label is refreshed, the previous option's objects lose their
    ''' highlight, the drawing is regenerated, and only then are the new option's objects
    ''' highlighted. Picking A and then B un-highlights A's objects, highlights B's and leaves
    ''' LastSelOpt = B.
    ''' </summary>
    Private Sub ListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        DwgTools.RefreshPropertyOptLabels(New List(Of PropertyOpt) From {SelPropertyOpt})
        If LastSelOpt IsNot Nothing Then DwgTools.HighlightEnts(LastSelOpt.Ents.ToList, False)
        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.Regen()
        DwgTools.HighlightEnts(SelPropertyOpt.Ents.ToList, True)
        LastSelOpt = SelPropertyOpt
    End Sub

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub

    ''' <summary>
    ''' Makes the first option the chosen one as the window opens.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        SelPropertyOpt = PropertyOpts(0)
    End Sub

    ''' <summary>
    ''' DataContext = Me lets the XAML bind to SelEntCount, PropertyOpts and SelPropertyOpt by name.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        DataContext = Me
    End Sub

End Class
End Namespace
