Imports GalaSoft.MvvmLight
Imports Newtonsoft.Json
Imports Panuon.UI.Silver
Namespace GeneralModels

Public Class GeneralSettings
    Inherits ViewModelBase

    <JsonConverter(GetType(JsonStringArrayConverter))>
    Public Property SensorCategory As String()
    Public Sub New()
    End Sub

End Class
End Namespace
