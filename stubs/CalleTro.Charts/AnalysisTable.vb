' Stand-in for the maker's CalleTro.Charts library (not served by any registry): AnalysisTable.

''' <summary>Shows a series' title with its minimum, maximum and average.</summary>
Public Class AnalysisTable
    Inherits UserControl

    Private ReadOnly _title As New TextBlock With {.FontWeight = FontWeights.Bold}
    Private ReadOnly _min As New TextBlock
    Private ReadOnly _max As New TextBlock
    Private ReadOnly _average As New TextBlock

    Public Sub New()
        Dim panel As New StackPanel
        For Each block In {_title, _min, _max, _average}
            panel.Children.Add(block)
        Next
        Content = panel
    End Sub

    Public Property TitleName As String
        Get
            Return _title.Text
        End Get
        Set(value As String)
            _title.Text = value
        End Set
    End Property

    Public Property MinValue As String
        Get
            Return _min.Tag
        End Get
        Set(value As String)
            _min.Tag = value
            _min.Text = "最小值：" & value
        End Set
    End Property

    Public Property MaxValue As String
        Get
            Return _max.Tag
        End Get
        Set(value As String)
            _max.Tag = value
            _max.Text = "最大值：" & value
        End Set
    End Property

    Public Property AverageValue As String
        Get
            Return _average.Tag
        End Get
        Set(value As String)
            _average.Tag = value
            _average.Text = "平均值：" & value
        End Set
    End Property
End Class
