Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports CalleTro.DigitalFactory.iPCP
Imports CalleTro.DigitalFactory.iPCP.Enums
Imports CalleTro.DigitalFactory.iPCP.MonitorPointModels
Imports CalleTro.DigitalFactory.iPCP.SensorDeviceModels.SensorDevice
Imports Newtonsoft.Json

''' <summary>
''' Runs SerialServer as the station panel joins it: the first activated monitor point of the
''' settings file, init, StartRun, and a record of each round's readings.
''' </summary>
Public Class Station
    Implements IDisposable

    Public ReadOnly Rounds As New BlockingCollection(Of Dictionary(Of String, DataOfSensor))
    ''' <summary>The DataOfMonitorPoint that SerialServer raised last; stable once the station is disposed.</summary>
    Public Property Last As MonitorPoint.DataOfMonitorPoint
    Public Property Server As SerialServer

    ''' <summary>Writes the shipped monitor point pointed at the port, with a fast transport rule.</summary>
    Public Shared Sub WriteSettings(port As Integer, Optional change As Action(Of MonitorPoint.MonitorPointInforX) = Nothing)
        Dim points = MonitorStation.getMonitorPointsX()
        points(0).PortOfSerialServer = port
        If change IsNot Nothing Then change(points(0))
        Settings.Write("MachineInforSettings.json", JsonConvert.SerializeObject(points))
        Settings.Write("comConfig.json", "{""DataSendNum"":2,""DataSendSpan"":2000,""DataVerify"":2,""WaitForData"":50}")
    End Sub

    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Public Sub Start()
        Server = New SerialServer(MonitorStation.getActivatedMonitorPoints()(0))
        AddHandler Server.OnMonitorPointDataChanged,
            Sub(data)
                Last = data
                Rounds.Add(data.DataOfSensors.ToDictionary(Function(s) s.ID, Function(s) New DataOfSensor With {
                    .ID = s.ID, .Name = s.Name, .DataOfDec = s.DataOfDec, .ConnectStateOfDevice = s.ConnectStateOfDevice}))
            End Sub
        Assert.True(Server.init())
        Server.StartRun()
    End Sub

    ''' <summary>The first round, within the timeout, that meets the condition.</summary>
    Public Function WaitFor(condition As Func(Of Dictionary(Of String, DataOfSensor), Boolean), Optional seconds As Integer = 20) As Dictionary(Of String, DataOfSensor)
        Dim deadline = Now.AddSeconds(seconds)
        Dim round As Dictionary(Of String, DataOfSensor) = Nothing
        Do While Rounds.TryTake(round, Math.Max(0, CInt((deadline - Now).TotalMilliseconds)))
            If condition(round) Then Return round
        Loop
        Throw New TimeoutException("no round met the condition")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Server IsNot Nothing Then Server.StopRun()
        Server = Nothing
    End Sub
End Class
