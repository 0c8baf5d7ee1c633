' Stand-in for the maker's CalleTro.Charts library (not served by any registry): AxisSettings.
Namespace DataType
    ''' <summary>Axis ranges of a chart and the two lines that bound the accepted range.</summary>
    Public Class AxisSettings
        Public Property xAxisMinimum As Double
        Public Property xAxisMaximum As Double
        Public Property xAxisInterval As Double
        Public Property yAxisMinimum As Double
        Public Property yAxisMaximum As Double
        Public Property yAxisInterval As Double
        Public Property yUnit As String
        Public Property RangeLineMinimum As Double
        Public Property RangeLineMaximum As Double
    End Class
End Namespace
