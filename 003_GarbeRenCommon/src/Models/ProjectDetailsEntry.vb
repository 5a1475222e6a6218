' Holds one named text value of the project details as two dependency properties, so a view can
' bind to both. The constructor sets each from its arguments, and there is no parameterless
' constructor.
Imports System.Windows

Namespace Models
Public Class ProjectDetailsEntry : Inherits DependencyObject

    Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(ProjectDetailsEntry))
    Public Property Name As String
        Get
            Return GetValue(NameProperty)
        End Get
        Set(value As String)
            SetValue(NameProperty, value)
        End Set
    End Property

    Public Shared ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(String), GetType(ProjectDetailsEntry))
    Public Property Value As String
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(value As String)
            ' VB ignores case, so inside this setter value names the parameter, not the Value
            ' property; SetValue stores it under ValueProperty.
            SetValue(ValueProperty, value)
        End Set
    End Property

    Public Sub New(ByVal _name As String, ByVal _value As String)
        Name = _name
        Value = _value
    End Sub
End Class
End Namespace
