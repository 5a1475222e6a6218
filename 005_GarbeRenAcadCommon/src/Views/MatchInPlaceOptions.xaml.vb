Imports System.Windows
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common.Models

Namespace Views
''' <summary>
''' Asks which of the source object's in-place options (object, property, text) are copied onto
''' the destination objects the user picks next.
''' </summary>
Public Class MatchInPlaceOptions

    ''' <summary>
    ''' The source object whose options are matched.
    ''' </summary>
    Private ReadOnly SourceEnt As Entity

    ''' <summary>
    ''' Nothing in this class assigns it, so it holds whatever the code that opens the window puts
    ''' there. Because it is a dependency property registered as ObjectOpt, it accepts only that
    ''' type and notifies the window's bindings when it changes.
    ''' </summary>
    Public Shared ReadOnly ObjectOptProperty As DependencyProperty = DependencyProperty.Register(
               "ObjectOpt", GetType(ObjectOpt), GetType(MatchInPlaceOptions))
    Public Property ObjectOpt As ObjectOpt
        Get
            Return GetValue(ObjectOptProperty)
        End Get
        Set(value As ObjectOpt)
            SetValue(ObjectOptProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as ObjectOpt, for the source object's property option.
    ''' </summary>
    Public Shared ReadOnly PropertyOptProperty As DependencyProperty = DependencyProperty.Register(
               "PropertyOpt", GetType(PropertyOpt), GetType(MatchInPlaceOptions))
    Public Property PropertyOpt As PropertyOpt
        Get
            Return GetValue(PropertyOptProperty)
        End Get
        Set(value As PropertyOpt)
            SetValue(PropertyOptProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Same pattern again, for the source object's text option.
    ''' </summary>
    Public Shared ReadOnly TextOptProperty As DependencyProperty = DependencyProperty.Register(
               "TextOpt", GetType(TextOpt), GetType(MatchInPlaceOptions))
    Public Property TextOpt As TextOpt
        Get
            Return GetValue(TextOptProperty)
        End Get
        Set(value As TextOpt)
            SetValue(TextOptProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Registered without metadata, so it starts False, as do the other two Match flags; an option
    ''' counts as chosen only if its flag is True when the window closes.
    ''' </summary>
    Public Shared ReadOnly MatchObjectOptProperty As DependencyProperty = DependencyProperty.Register(
               "MatchObjectOpt", GetType(Boolean), GetType(MatchInPlaceOptions))
    Public Property MatchObjectOpt As Boolean
        Get
            Return GetValue(MatchObjectOptProperty)
        End Get
        Set(value As Boolean)
            SetValue(MatchObjectOptProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MatchPropertyOptProperty As DependencyProperty = DependencyProperty.Register(
               "MatchPropertyOpt", GetType(Boolean), GetType(MatchInPlaceOptions))
    Public Property MatchPropertyOpt As Boolean
        Get
            Return GetValue(MatchPropertyOptProperty)
        End Get
        Set(value As Boolean)
            SetValue(MatchPropertyOptProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MatchTextOptProperty As DependencyProperty = DependencyProperty.Register(
               "MatchTextOpt", GetType(Boolean), GetType(MatchInPlaceOptions))
    Public Property MatchTextOpt As Boolean
        Get
            Return GetValue(MatchTextOptProperty)
        End Get
        Set(value As Boolean)
            SetValue(MatchTextOptProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' DialogResult True is the confirmed answer; closing the window any other way makes ShowDialog
    ''' return False, so a caller that checks it can ignore the flags.
    ''' </summary>
    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub

    ''' <summary>
    ''' The entity is stored first. DataContext = Me then lets the XAML bind to the properties above
    ''' by name, which is why each value is a dependency property rather than a plain field.
    ''' </summary>
    Public Sub New(ent As Entity)
        InitializeComponent()
        SourceEnt = ent
        DataContext = Me
    End Sub

End Class
End Namespace
