' Pairs a point with a page number as two public fields.
Imports System.Windows

Namespace MonitorPointControlModels
Public Class PositionInfor
    Public point As Point

    Public page As Integer

End Class
End Namespace
