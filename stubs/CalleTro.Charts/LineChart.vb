' Stand-in for the maker's CalleTro.Charts library (not served by any registry): LineChart.
Imports System.Globalization
Imports System.Windows.Input
Imports CalleTro.Charts.DataType

''' <summary>Draws one series as a line (a single reading as a dot) over its y range, with y labels every
''' yAxisInterval, x labels every xAxisInterval points, the two range lines and the hovered section.</summary>
Public Class LineChart
    Inherits FrameworkElement

    Public Class chartDatas
        Public Property xAxisDatas As List(Of String)
        Public Property yAxisDatas As List(Of Double)
    End Class

    Public Class PointData
        Public Property number As Integer
        Public Property xAxisLable As String
    End Class

    Private ReadOnly _axis As AxisSettings
    Private _basedatas As chartDatas
    Private _sectionValue As Integer = -1

    Public Event OnMouseMoveGetPointData(sender As Object, data As PointData)

    Public Sub New(axis As AxisSettings)
        _axis = axis
        LineColor = Brushes.Green
    End Sub

    Public Property LineColor As Brush
    Public Property TitleName As String

    Public Property Basedatas As chartDatas
        Get
            Return _basedatas
        End Get
        Set(value As chartDatas)
            _basedatas = value
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>Index of the point marked by the vertical section line.</summary>
    Public Property SectionValue As Integer
        Get
            Return _sectionValue
        End Get
        Set(value As Integer)
            _sectionValue = value
            InvalidateVisual()
        End Set
    End Property

    Private Function XOf(index As Integer) As Double
        Dim span = Math.Max(_axis.xAxisMaximum - _axis.xAxisMinimum, 1)
        Return (index - _axis.xAxisMinimum) / span * ActualWidth
    End Function

    Private Function YOf(value As Double) As Double
        Dim span = _axis.yAxisMaximum - _axis.yAxisMinimum
        If span = 0 Then Return ActualHeight / 2
        Return ActualHeight - (value - _axis.yAxisMinimum) / span * ActualHeight
    End Function

    Protected Overrides Sub OnRender(dc As DrawingContext)
        dc.DrawRectangle(Brushes.Transparent, Nothing, New Rect(0, 0, ActualWidth, ActualHeight))
        Dim rangePen As New Pen(Brushes.OrangeRed, 1) With {.DashStyle = DashStyles.Dash}
        For Each limit In {_axis.RangeLineMinimum, _axis.RangeLineMaximum}
            dc.DrawLine(rangePen, New Point(0, YOf(limit)), New Point(ActualWidth, YOf(limit)))
        Next
        If TitleName IsNot Nothing Then
            dc.DrawText(LabelText($"{TitleName} ({_axis.yUnit})", 12, LineColor), New Point(2, 2))
        End If
        If _axis.yAxisInterval > 0 Then
            For k = 0 To CInt(Math.Floor((_axis.yAxisMaximum - _axis.yAxisMinimum) / _axis.yAxisInterval + 0.000001))
                Dim value = _axis.yAxisMinimum + k * _axis.yAxisInterval
                dc.DrawText(LabelText(value.ToString(CultureInfo.CurrentCulture), 10, Brushes.Gray), New Point(2, YOf(value) - 12))
            Next
        End If
        If _basedatas Is Nothing OrElse _basedatas.yAxisDatas Is Nothing Then Return
        Dim values = _basedatas.yAxisDatas
        Dim xStep = CInt(_axis.xAxisInterval)
        If _basedatas.xAxisDatas IsNot Nothing AndAlso xStep > 0 Then
            For i = 0 To _basedatas.xAxisDatas.Count - 1 Step xStep
                dc.DrawText(LabelText(_basedatas.xAxisDatas(i), 10, Brushes.Gray), New Point(XOf(i), ActualHeight - 14))
            Next
        End If
        Dim linePen As New Pen(LineColor, 1.5)
        For i = 1 To values.Count - 1
            dc.DrawLine(linePen, New Point(XOf(i - 1), YOf(values(i - 1))), New Point(XOf(i), YOf(values(i))))
        Next
        If values.Count = 1 Then dc.DrawEllipse(LineColor, Nothing, New Point(XOf(0), YOf(values(0))), 3, 3)
        If _sectionValue >= 0 AndAlso _sectionValue < values.Count Then
            dc.DrawLine(New Pen(Brushes.Gray, 1), New Point(XOf(_sectionValue), 0), New Point(XOf(_sectionValue), ActualHeight))
            dc.DrawEllipse(LineColor, Nothing, New Point(XOf(_sectionValue), YOf(values(_sectionValue))), 3, 3)
        End If
    End Sub

    Private Function LabelText(value As String, size As Double, brush As Brush) As FormattedText
        Return New FormattedText(value, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("Microsoft YaHei UI"), size, brush, VisualTreeHelper.GetDpi(Me).PixelsPerDip)
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _basedatas Is Nothing OrElse _basedatas.yAxisDatas Is Nothing OrElse _basedatas.yAxisDatas.Count = 0 Then Return
        Dim x = e.GetPosition(Me).X
        Dim nearest = 0
        For i = 1 To _basedatas.yAxisDatas.Count - 1
            If Math.Abs(XOf(i) - x) < Math.Abs(XOf(nearest) - x) Then nearest = i
        Next
        Dim label = If(_basedatas.xAxisDatas IsNot Nothing AndAlso nearest < _basedatas.xAxisDatas.Count, _basedatas.xAxisDatas(nearest), "")
        RaiseEvent OnMouseMoveGetPointData(Me, New PointData With {.number = nearest, .xAxisLable = label})
    End Sub
End Class
