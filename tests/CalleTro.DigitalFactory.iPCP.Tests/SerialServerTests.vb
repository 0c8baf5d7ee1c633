Imports System.Net
Imports System.Net.Sockets
Imports CalleTro.DigitalFactory.iPCP.Enums
Imports CalleTro.DigitalFactory.iPCP.SensorDeviceModels.SensorDevice
Imports Newtonsoft.Json

''' <summary>
''' Drives SerialServer against a SerialDeviceServer that answers as the sensors on a local port.
''' Each test puts raw register values per address into the device, starts it, writes settings that
''' point the shipped point at the device's port, and only then starts the Station, because
''' Station.Start reads the activated point. Handlers on the device's Answered event change
''' registers between reads to play back sequences of values. Tests then wait for rounds that meet a
''' condition and check the decoded values and connection states.
''' </summary>
Public Class SerialServerTests
    Implements IDisposable

    ''' <summary>
    ''' Built with port 0; every test reads the actual listening port from Port after calling Start.
    ''' </summary>
    Private ReadOnly _device As New SerialDeviceServer.SerialDeviceServer(0)
    Private ReadOnly _station As New Station()

    Public Sub New()
        Settings.Reset()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The station is stopped before the device; Station.Dispose does nothing when Start never
        ' ran and is harmless when called a second time, because it clears Server.
        _station.Dispose()
        _device.Stop()
    End Sub

    ''' <summary>Adds two sensors to the shipped three: a unitless one at address 4 and one at address 9, which no device holds.</summary>
    Private Sub AddSensors(point As CalleTro.DigitalFactory.iPCP.MonitorPointModels.MonitorPoint.MonitorPointInforX)
        For Each address In {4, 9}
            ' A JSON round trip copies the first sensor into new objects, so changing the copy's
            ' ID or command bytes leaves sensor 0 untouched.
            Dim sensor = JsonConvert.DeserializeObject(Of SensorDeviceInfor)(JsonConvert.SerializeObject(point.SensorDeviceList(0)))
            sensor.ID = "S" & address
            sensor.RS485Address = address
            sensor.Unit = UnitName.None
            ' These are the Modbus bytes for the address, function 3 (read holding registers),
            ' register 0 and count 1, followed by two placeholder bytes for the CRC.
            sensor.DeviceCommand.CommandCode = {CByte(address), 3, 0, 0, 0, 1, 0, 0}
            ' The CRC is computed over the first six bytes and its two bytes overwrite positions 6
            ' and 7.
            Dim crc = CalleTro.Common.CRC16.CalCRC16Code(CalleTro.Common.UnitConversion.Programmer.byteToHexStr(sensor.DeviceCommand.CommandCode.Take(6).ToArray()))
            CalleTro.Common.UnitConversion.Programmer.strHexToByte(crc).CopyTo(sensor.DeviceCommand.CommandCode, 6)
            point.SensorDeviceList.Add(sensor)
        Next
    End Sub

    <Fact>
    Public Sub ReadingsAreDecodedPerUnitAndASilentSensorReadsZeroUnConnected()
        ' As the asserts below show, 1125 reads as 12.0, &HFFE7 (signed -25) as -2.5, 456 as 45.6
        ' and 1234 for the unitless S4 as 12.34.
        _device.SetRegister(1, 0, 1125)
        _device.SetRegister(2, 0, &HFFE7)
        _device.SetRegister(3, 0, 456)
        _device.SetRegister(4, 0, 1234)
        _device.Start()
        Station.WriteSettings(_device.Port, AddressOf AddSensors)
        _station.Start()

        ' Waits for the first round in which S1's state is no longer the zero value.
        Dim round = _station.WaitFor(Function(r) r("S1").ConnectStateOfDevice <> 0)

        Assert.Equal(12.0, round("S1").DataOfDec)
        Assert.Equal(-2.5, round("S2").DataOfDec, 6)
        Assert.Equal(45.6, round("S3").DataOfDec, 6)
        Assert.Equal(12.34, round("S4").DataOfDec, 6)
        Assert.All({"S1", "S2", "S3", "S4"}, Sub(id) Assert.Equal(ConnectState.Connect, round(id).ConnectStateOfDevice))
        ' The sensor at address 9 gets no reply; it reads 0 and UnConnect while the other sensors
        ' still connect in the same round.
        Assert.Equal(0.0, round("S9").DataOfDec)
        Assert.Equal(ConnectState.UnConnect, round("S9").ConnectStateOfDevice)
    End Sub

    <Fact>
    Public Sub AZeroReadingAndAJumpAreReadAgainAndTheMiddleValueKept()
        Dim sequences As New Dictionary(Of Byte, Queue(Of UShort)) From {
            {1, New Queue(Of UShort)({30000US, 20000US, 9000US})},
            {3, New Queue(Of UShort)({50US, 40US})}}
        _device.SetRegister(1, 0, 1000)
        _device.SetRegister(2, 0, 250)
        _device.SetRegister(3, 0, 0)
        ' Runs after each reply from an address and loads that address's next queued value, so the
        ' n-th read sees the n-th value; once the queue is empty the register keeps its last
        ' value.
        AddHandler _device.Answered, Sub(address)
                                         If sequences.ContainsKey(address) AndAlso sequences(address).Count > 0 Then _device.SetRegister(address, 0, sequences(address).Dequeue())
                                     End Sub
        _device.Start()
        Station.WriteSettings(_device.Port)
        _station.Start()

        Dim first = _station.WaitFor(Function(r) r("S1").ConnectStateOfDevice <> 0)
        Assert.Equal(10.0, first("S1").DataOfDec)
        ' 0 is read again twice (5.0 and 4.0) and the lower middle value kept.
        Assert.Equal(4.0, first("S3").DataOfDec, 6)
        ' 300 jumps past the tolerance of 50: read again as 200 and 90, and 200 kept.
        Assert.Equal(200.0, _station.WaitFor(Function(r) r("S1").DataOfDec <> 10.0)("S1").DataOfDec)
    End Sub

    <Fact>
    Public Sub WithoutRereadsAZeroReadingIsKeptAndPollingGoesOn()
        _device.SetRegister(1, 0, 1125)
        _device.SetRegister(2, 0, 250)
        _device.SetRegister(3, 0, 0)
        _device.Start()
        Station.WriteSettings(_device.Port)
        ' This must come after WriteSettings, which writes comConfig.json itself; the new file
        ' turns rereads off by setting DataVerify to 0.
        Settings.Write("comConfig.json", "{""DataSendNum"":2,""DataSendSpan"":2000,""DataVerify"":0,""WaitForData"":50}")
        _station.Start()

        Dim first = _station.WaitFor(Function(r) r("S1").ConnectStateOfDevice <> 0, 10)
        Assert.Equal(0.0, first("S3").DataOfDec)
        Assert.Equal(ConnectState.Connect, first("S3").ConnectStateOfDevice)
        ' A later round with S3 connected proves that polling went on after the zero reading.
        _station.WaitFor(Function(r) r("S3").ConnectStateOfDevice = ConnectState.Connect, 10)
    End Sub

    <Fact>
    Public Sub TheSaveTakesTheMiddleValueOfTheBufferedRoundsAndASingleRoundItsOwn()
        ' After the initial 500, S3 reads 900, 520 and 910; once the queue runs out, the handler
        ' sets IsStop so that polling ends.
        Dim steps As New Queue(Of UShort)({900US, 520US, 910US})
        _device.SetRegister(1, 0, 1125)
        _device.SetRegister(2, 0, 250)
        _device.SetRegister(3, 0, 500)
        AddHandler _device.Answered, Sub(address)
                                         If address <> 3 Then Return
                                         If steps.Count > 0 Then _device.SetRegister(3, 0, steps.Dequeue()) Else _station.Server.State = SoftState.IsStop
                                     End Sub
        _device.Start()
        ' With tolerance 0, the jumps between 50 and 90 are stored as read, as the buffered values
        ' asserted below show.
        Station.WriteSettings(_device.Port, Sub(point) point.SensorDeviceList(2).ToleranceOfData = 0)
        _station.Start()
        ' 90 does not exceed 90.5, so this waits for the final reading, 91.
        _station.WaitFor(Function(r) r("S3").DataOfDec > 90.5)
        Dim server = _station.Server
        server.StopRun()

        ' What SaveToDatabase does: the buffered rounds through DataOptimization.
        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        ' The private member names must match SerialServer exactly; GetField and GetMethod return
        ' Nothing otherwise, and the next call would throw.
        Dim buffer = GetType(SerialServer).GetField("PreSaveData", flags).GetValue(server)
        Dim optimize = GetType(SerialServer).GetMethod("DataOptimization", flags, Nothing, {buffer.GetType()}, Nothing)
        ' S3 read 50, 90, 52 and 91: the lower middle value is 52.
        Assert.Equal(52.0, CDbl(optimize.Invoke(server, {buffer}).DataOfSensors(2).DataOfDec), 6)
        ' Only the last buffered round is kept, so the optimised value becomes that round's own
        ' 91.
        buffer.RemoveRange(0, buffer.Count - 1)
        Assert.Equal(91.0, CDbl(optimize.Invoke(server, {buffer}).DataOfSensors(2).DataOfDec), 6)
    End Sub

    <Fact>
    Public Sub WithTheDeviceServerDownEveryChannelIsUnConnectedUntilTheHeartbeatReconnects()
        ' Nothing listens on this port yet, so the station starts with the device down.
        Dim port = Station.FreePort()
        Station.WriteSettings(port)
        _station.Start()

        Dim down = _station.WaitFor(Function(r) True)
        Assert.All(down.Values, Sub(s) Assert.Equal(ConnectState.UnConnect, s.ConnectStateOfDevice))

        ' The device is started afterwards on the same port; the station must reconnect without a
        ' restart, within 30 seconds.
        Dim device As New SerialDeviceServer.SerialDeviceServer(port)
        device.SetRegister(1, 0, 1125)
        device.SetRegister(2, 0, 250)
        device.SetRegister(3, 0, 456)
        device.Start()
        Try
            Dim up = _station.WaitFor(Function(r) r("S1").ConnectStateOfDevice = ConnectState.Connect, 30)
            Assert.Equal(25.0, up("S2").DataOfDec, 6)
        Finally
            _station.Dispose()
            device.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AfterAStopAndAStartALostLinkIsConnectedAgain()
        Dim port = Station.FreePort()
        Dim device As New SerialDeviceServer.SerialDeviceServer(port)
        For Each address In {1, 2, 3}
            device.SetRegister(address, 0, 250)
        Next
        device.Start()
        Station.WriteSettings(port)
        _station.Start()
        _station.WaitFor(Function(r) r("S1").ConnectStateOfDevice = ConnectState.Connect)
        ' The server is stopped and restarted while the link is up; the test checks that a lost
        ' link is still recovered after such a restart.
        _station.Server.StopRun()
        _station.Server.StartRun()

        device.Stop()
        _station.WaitFor(Function(r) r("S1").ConnectStateOfDevice = ConnectState.UnConnect)
        ' The new device answers only at address 2, so the test waits on S2 alone.
        device = New SerialDeviceServer.SerialDeviceServer(port)
        device.SetRegister(2, 0, 250)
        device.Start()
        Try
            Assert.Equal(25.0, _station.WaitFor(Function(r) r("S2").ConnectStateOfDevice = ConnectState.Connect, 30)("S2").DataOfDec, 6)
        Finally
            _station.Dispose()
            device.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub EachRoundIsSentToTheClientDisplayAsAJsonArray()
        ' The listener stands in for the client display; the port it is assigned is written into
        ' the point's settings.
        Dim display As New TcpListener(IPAddress.Loopback, 0)
        display.Start()
        _device.SetRegister(1, 0, 1125)
        _device.SetRegister(2, 0, 250)
        _device.SetRegister(3, 0, 456)
        _device.Start()
        Station.WriteSettings(_device.Port, Sub(point)
                                                 point.ClientDisplayIsEnable = True
                                                 point.IPAddressOfClientDisplay = "127.0.0.1"
                                                 point.PortOfClientDisplay = CType(display.LocalEndpoint, IPEndPoint).Port.ToString()
                                             End Sub)
        _station.Start()

        Dim received As List(Of DataOfSensor)
        Using client = display.AcceptTcpClient(), reader As New StreamReader(client.GetStream())
            ' ReadToEnd returns only when the station closes the connection, so the whole text of
            ' that connection must be a single JSON array.
            received = JsonConvert.DeserializeObject(Of List(Of DataOfSensor))(reader.ReadToEnd())
        End Using
        display.Stop()

        Assert.Equal({"S1", "S2", "S3"}, received.Select(Function(s) s.ID))
        Assert.Equal({12.0, 25.0, 45.6}, received.Select(Function(s) s.DataOfDec))
        Assert.All(received, Sub(s) Assert.Equal(ConnectState.Connect, s.ConnectStateOfDevice))
    End Sub
End Class
