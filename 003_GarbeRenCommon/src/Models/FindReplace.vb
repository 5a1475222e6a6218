' Holds a find text and a replace text as WPF dependency properties, so both can be bound. The
' parameterless constructor starts both at empty strings; the other constructor stores the two
' arguments as given.
Imports System.Windows

Namespace Models
Public Class FindReplace : Inherits DependencyObject
    Public Property Find As String
        Get
            Return GetValue(FindProperty)
        End Get
        Set(value As String)
            SetValue(FindProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The registration gives no default, so the constructors' assignments are what keep Find and
    ''' Replace from starting as Nothing.
    ''' </summary>
    Public Shared FindProperty As DependencyProperty = DependencyProperty.Register("Find", GetType(String), GetType(FindReplace))

    Public Property Replace As String
        Get
            Return GetValue(ReplaceProperty)
        End Get
        Set(value As String)
            SetValue(ReplaceProperty, value)
        End Set
    End Property
    Public Shared ReplaceProperty As DependencyProperty = DependencyProperty.Register("Replace", GetType(String), GetType(FindReplace))

    Public Sub New()
        Find = ""
        Replace = ""
    End Sub

    Public Sub New(ByVal f As String, ByVal r As String)
        Find = f
        Replace = r
    End Sub
End Class
End Namespace
