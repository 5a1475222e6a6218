' Stands in for the animated-GIF library for WPF images, which the package registry here doesn't
' serve. Only the member MyPlugin reads is declared.

Imports System.Windows

Namespace WpfAnimatedGif

Public Class ImageBehavior

    Public Shared ReadOnly AutoStartProperty As DependencyProperty = DependencyProperty.RegisterAttached("AutoStart", GetType(Boolean), GetType(ImageBehavior))

End Class

End Namespace
