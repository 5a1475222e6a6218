' Provides WPF value converters that turn a bound value into a Visibility, a Boolean, a brush, a
' font weight or a color string for XAML bindings. Each class stands alone, with no shared state,
' and tests its input in one way: a comparison with True, an integer compared with 1, a string
' checked for null or empty, or any object checked for Nothing. Every ConvertBack returns Nothing,
' so these converters carry values only from source to target.
Imports System.Windows.Data
Imports System.Windows

Namespace Converters

    ''' <summary>
    ''' Maps True to Visible and anything else to Collapsed. Collapsed, unlike Hidden, removes the
    ''' element from layout so it takes no space.
    ''' </summary>
    Public Class TrueToVisibleConverter
        Implements IValueConverter
        Public Function Convert(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.Convert
            ' The value is typed Object, so this is a late-bound comparison; a Boolean False, or
            ' any value that does not compare equal to True, gives Collapsed.
            If value = True Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Function

        Public Function ConvertBack(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.ConvertBack
            ' Nothing is converted back; a binding that tries to update its source through this
            ' converter receives Nothing.
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Hides an element while a bound count is below one, e.g. 0 or -2 gives Collapsed and 1 or 15
    ''' gives Visible.
    ''' </summary>
    Public Class LessThanOneToHideConverter
        Implements IValueConverter
        Public Function Convert(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.Convert
            ' CType turns Nothing into 0 and accepts numeric strings, so a null count also hides
            ' the element. A value that cannot become an Integer throws.
            Dim CountValue As Integer = CType(value, Integer)
            If CountValue < 1 Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Function

        Public Function ConvertBack(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Null and empty strings are treated alike and both hide the element. A string of only spaces
    ''' still counts as text and shows it.
    ''' </summary>
    Public Class EmptyStringToHideConverter
        Implements IValueConverter
        Public Function Convert(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal Culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.Convert
            ' CType to String converts a non-string value to its text, e.g. the number 5 becomes
            ' "5", which is not empty.
            Dim s As String = CType(value, String)
            If String.IsNullOrEmpty(s) Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Function

        Public Function ConvertBack(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' The exact inverse of EmptyStringToHideConverter, so two elements bound to the same string
    ''' always have opposite visibility.
    ''' </summary>
    Public Class EmptyStringToShowConverter
        Implements IValueConverter
        Public Function Convert(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.Convert
            Dim s As String = CType(value, String)
            If String.IsNullOrEmpty(s) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Function

        Public Function ConvertBack(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Returns a Boolean instead of a Visibility, for Boolean properties such as IsEnabled: null or
    ''' empty gives False, any text gives True.
    ''' </summary>
    Public Class EmptyStringToFalseConverter
        Implements IValueConverter
        Public Function Convert(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.Convert
            Dim s As String = CType(value, String)
            If String.IsNullOrEmpty(s) Then
                Return False
            Else
                Return True
            End If
        End Function

        Public Function ConvertBack(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Only Nothing gives False. An empty string, zero or False itself all give True, because the
    ''' value is never inspected beyond being present.
    ''' </summary>
    Public Class IsNothingToFalseConverter
        Implements IValueConverter
        Public Function Convert(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.Convert
            If value Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Function

        Public Function ConvertBack(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Collapses the element only when the bound object is Nothing; any instance, even an empty
    ''' one, shows it.
    ''' </summary>
    Public Class IsNothingToHideConverter
        Implements IValueConverter
        Public Function Convert(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.Convert
            If value Is Nothing Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Function

        Public Function ConvertBack(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' The inverse of IsNothingToHideConverter: the element is visible only while the bound object
    ''' is Nothing.
    ''' </summary>
    Public Class IsNothingToShowConverter
        Implements IValueConverter
        Public Function Convert(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.Convert
            If value Is Nothing Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Function

        Public Function ConvertBack(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Tests only whether the bound string is null or empty: empty gives a red brush and any text
    ''' gives a blue one. The text itself is not examined.
    ''' </summary>
    Public Class HandleToColorConverter
        Implements IValueConverter
        Public Function Convert(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.Convert
            Dim s As String = CType(value, String)
            If String.IsNullOrEmpty(s) Then
                Return System.Windows.Media.Brushes.Red
            Else
                Return System.Windows.Media.Brushes.Blue
            End If
        End Function

        Public Function ConvertBack(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Bold for True and Normal otherwise; the result is a FontWeight for FontWeight properties.
    ''' </summary>
    Public Class TrueToBoldConverter
        Implements IValueConverter
        Public Function Convert(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.Convert
            If value = True Then
                Return FontWeights.Bold
            Else
                Return FontWeights.Normal
            End If
        End Function

        Public Function ConvertBack(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' The same as TrueToBoldConverter, except that True gives ExtraBold.
    ''' </summary>
    Public Class TrueToExtraBoldConverter
        Implements IValueConverter
        Public Function Convert(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.Convert
            If value = True Then
                Return FontWeights.ExtraBold
            Else
                Return FontWeights.Normal
            End If
        End Function

        Public Function ConvertBack(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Returns different types per branch: True gives the hex color as a string, and anything else
    ''' gives a Transparent brush object.
    ''' </summary>
    Public Class TrueToGrayConverter
        Implements IValueConverter
        Public Function Convert(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.Convert
            If value = True Then
                Return "#E6E6E6"
            Else
                Return System.Windows.Media.Brushes.Transparent
            End If
        End Function

        Public Function ConvertBack(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Returns color names as strings: "Black" for True and an empty string for anything else.
    ''' </summary>
    Public Class TrueToHighlightConverter
        Implements IValueConverter
        Public Function Convert(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.Convert
            ' The same late-bound comparison with True as in the other True-based converters, so
            ' only a value equal to True gives "Black".
            If value = True Then
                Return "Black"
            Else
                Return ""
            End If
        End Function

        Public Function ConvertBack(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As System.Object, ByVal culture As System.Globalization.CultureInfo) As System.Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

End Namespace
