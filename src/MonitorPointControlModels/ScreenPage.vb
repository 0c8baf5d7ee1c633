' Pairs a WPF Grid with a flag recording whether it is shown.
Imports System.Windows.Controls

Namespace MonitorPointControlModels
Public Class ScreenPage

    ''' <summary>
    ''' 是否可见
    ''' </summary>
    ''' <returns></returns>
    Public Property IsView As Boolean

    Public Property grid_Page() As Grid

End Class
End Namespace
