' Computes a left margin for tree rows so nested items indent. It walks from the TreeViewItem up
' the visual tree to the owning TreeView and widens the left side of the returned Thickness per
' enclosing item. ConvertBack is not supported.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Namespace Converters
''' <summary>
''' 报警管理 树列表 (子项自动缩进)
''' </summary>
Public Class IndentConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim step_t As Double = 10 '每次递增缩进量
        Dim indt As Double = 0    '初始缩进量
        Dim target As UIElement = TryCast(value, TreeViewItem)
        ' The item itself is not counted, only its TreeViewItem ancestors, so a top-level row gets
        ' 0 and a child of a child gets 10 + 10 = 20.
        While target.GetType IsNot GetType(TreeView)
            target = VisualTreeHelper.GetParent(target)
            If target.GetType Is GetType(TreeViewItem) Then
                indt += step_t
            End If
        End While
        Return New Thickness(indt, 0, 0, 0)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
End Namespace
