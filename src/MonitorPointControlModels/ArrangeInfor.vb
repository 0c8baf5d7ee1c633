Namespace MonitorPointControlModels
''' <summary>
''' Layout counts for the monitoring view; nothing in this class keeps the actual rows or columns
''' within the maximums.
''' </summary>
Public Class ArrangeInfor

    ''' <summary>
    ''' 能显示的最大列数
    ''' </summary>
    ''' <returns></returns>
    Public Property MaxNumberOfColumns As Integer


    ''' <summary>
    ''' 能显示的最大行数
    ''' </summary>
    ''' <returns></returns>
    Public Property MaxNumberOfRows As Integer


    ''' <summary>
    ''' 实际的列数
    ''' </summary>
    ''' <returns></returns>
    Public Property ActualNumberOfColumns As Integer


    ''' <summary>
    ''' 实际的行数
    ''' </summary>
    ''' <returns></returns>
    Public Property ActualNumberOfRows As Integer


    ''' <summary>
    ''' 实际的设备总数
    ''' </summary>
    ''' <returns></returns>
    Public Property ActualNumberOfTotal As Integer
End Class
End Namespace
