' Maps a SensorDeviceActiveState to a fill brush for the device graphic, with one fixed hex color
' per state. Any other value yields Nothing, and ConvertBack is not supported.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports CalleTro.DigitalFactory.iPCP.Enums

Namespace Converters
''' <summary>
''' 设备图形填充颜色状态转换
''' </summary>
Public Class StateToColor
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A new SolidColorBrush is created on every call from its hex string through
        ' ColorConverter.ConvertFromString.
        Select Case value
            Case SensorDeviceActiveState.IsAll
                Return New SolidColorBrush(ColorConverter.ConvertFromString("#01fe13"))
            Case SensorDeviceActiveState.IsPart
                Return New SolidColorBrush(ColorConverter.ConvertFromString("#ffa201"))
            Case SensorDeviceActiveState.IsNothing
                Return New SolidColorBrush(ColorConverter.ConvertFromString("#fc3b00"))
            ' Values outside the three listed states produce no brush.
            Case Else
                Return Nothing
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
End Namespace
