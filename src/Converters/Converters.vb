' Five one-way WPF value converters that each map a Boolean binding value to a display value: a
' brush for a background or font color, a font size, a height, or a Visibility. Each Convert
' unboxes the value with DirectCast, so a value that is not a Boolean raises InvalidCastException.
' Each ConvertBack returns Binding.DoNothing, so a two-way binding never writes back to its
' source.
Imports CalleTro.Common
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

Namespace Converters
''' <summary>
''' Picks between two brushes parsed from hex color strings, and creates a new brush on every
''' conversion.
''' </summary>
Public Class BoolToColor
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If DirectCast(value, Boolean) Then
            Return New Media.SolidColorBrush(CType(Media.ColorConverter.ConvertFromString("#01fe13"), Media.Color))
        Else
            Return New Media.SolidColorBrush(CType(Media.ColorConverter.ConvertFromString("#fc3b00"), Media.Color))
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Binding.DoNothing tells the binding engine to leave the source unchanged, which makes
        ' this converter one-way.
        Return Binding.DoNothing
    End Function
End Class

''' <summary>
''' True gives a brush of the named color OrangeRed, and False a brush parsed from a hex string.
''' </summary>
Public Class BoolToFontColor
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If DirectCast(value, Boolean) Then
            Return New Media.SolidColorBrush(Media.Colors.OrangeRed)
        Else
            Return New Media.SolidColorBrush(CType(Media.ColorConverter.ConvertFromString("#00d0c9"), Media.Color))
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

''' <summary>
''' Returns Double literals because WPF font sizes are Double: True gives 18.0 and False gives 15.0.
''' </summary>
Public Class BoolToFontSize
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If DirectCast(value, Boolean) Then
            Return 18.0
        Else
            Return 15.0
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

''' <summary>
''' The larger value is for False: True yields 35.0 and False yields 45.0, both Double as WPF
''' lengths require.
''' </summary>
Public Class BoolToHeight
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If DirectCast(value, Boolean) Then
            Return 35.0
        Else
            Return 45.0
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class


''' <summary>
''' False maps to Collapsed rather than Hidden, so a hidden element takes no layout space.
''' </summary>
Public Class BoolToVisible
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If DirectCast(value, Boolean) Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

End Namespace
