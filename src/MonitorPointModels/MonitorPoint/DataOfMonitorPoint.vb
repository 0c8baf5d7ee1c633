' Groups an ID, a name and a DataOfSensor list; LastSavedTime starts at local time on
' construction.
Namespace MonitorPointModels.MonitorPoint
Public Class DataOfMonitorPoint

    Public Property ID As String

    Public Property Name As String

    Public Property LastSavedTime As Date = Now()

    Public Property DataOfSensors As New List(Of SensorDeviceModels.SensorDevice.DataOfSensor)


End Class
End Namespace
