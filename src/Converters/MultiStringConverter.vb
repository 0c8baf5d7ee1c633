' Joins several bound values into one string for a multi-binding: the first value, then two
' spaces, then every later value that is a String.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' 多绑定时，字符串合并转换
''' </summary>
Public Class MultiStringConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim str As String = $"{values(0)}  "
        If values.Count > 1 Then
            For i As Integer = 1 To values.Count - 1
                ' Null and non-string values after the first are skipped, so values ("A", 5, "B")
                ' give "A  B".
                If values(i) IsNot Nothing AndAlso values(i).GetType() Is GetType(String) Then
                    str &= values(i)
                End If
            Next
        End If
        Return str
    End Function
    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
End Namespace
