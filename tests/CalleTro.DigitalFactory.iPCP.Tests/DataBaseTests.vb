Imports System.Data.SqlClient
Imports CalleTro.Common
Imports CalleTro.DigitalFactory.iPCP
Imports CalleTro.DigitalFactory.iPCP.DataBaseModules
Imports CalleTro.DigitalFactory.iPCP.MonitorPointModels
Imports Newtonsoft.Json

Public Class DataBaseTests
    Implements IDisposable

    Private ReadOnly _database As New TdsServer.TdsServer(0, "sa", "123456",
        File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DataBaseModules", "DigitalFactory.sql")))

    Public Sub New()
        Settings.Reset()
        _database.Start()
        ' This must come after Start: with port 0 the port is known only once the listener has
        ' started, and the settings carry that port in the server name.
        WriteDataBaseSettings("123456", 15)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _database.Stop()
    End Sub

    Private Sub WriteDataBaseSettings(password As String, cycle As Integer)
        Settings.Write("DataBaseSettings.json", JsonConvert.SerializeObject(New With {
            .DataBaseUserName = "sa", .dataBaseServerName = "127.0.0.1," & _database.Port, .DataBasePassWord = password, .DataSaveCycle = cycle}))
    End Sub

    Private Shared Function Connect() As SqlConnection
        Dim connection = SQLHelper.ConnectSQL(dataBaseInfor.getSQlConnectCMD())
        Assert.NotNull(connection)
        Return connection
    End Function

    <Fact>
    Public Sub AWrongPasswordGivesNoConnection()
        Assert.True(SQLHelper.IsConnectSQL(dataBaseInfor.getSQlConnectCMD()))
        WriteDataBaseSettings("654321", 15)
        Assert.Null(SQLHelper.ConnectSQL(dataBaseInfor.getSQlConnectCMD()))
        Assert.False(SQLHelper.IsConnectSQL(dataBaseInfor.getSQlConnectCMD()))
    End Sub

    <Fact>
    Public Sub ReadingsAreQueriedByPointAndCategoryOverWholeDays()
        ' There are five readings: the first two at the first and last second of today, the third
        ' one second before today, the fourth under another category and the fifth under another
        ' point.
        Dim rows = {("MP001", "水质", Today), ("MP001", "水质", Today.AddDays(1).AddSeconds(-1)), ("MP001", "水质", Today.AddSeconds(-1)),
                    ("MP001", "温度", Today.AddHours(12)), ("MP002", "水质", Today.AddHours(12))}
        Using connection = Connect()
            For Each row In rows
                ' With no column list, the eight values fill the columns after the identity column
                ' in order, so the id is column 0, the unit column 6 and the time column 8.
                Dim insert As New SqlCommand("insert into DigitalFactory.dbo.DigitalFactoryDatas values(@p,@pn,@s,@sn,@v,@u,@c,@t)", connection)
                For Each parameter In {("@p", CObj(row.Item1)), ("@pn", "点"), ("@s", "S1"), ("@sn", "传感器"), ("@v", 1.5), ("@u", "us"), ("@c", row.Item2), ("@t", row.Item3)}
                    insert.Parameters.AddWithValue(parameter.Item1, parameter.Item2)
                Next
                insert.ExecuteNonQuery()
            Next

            ' Both times lie on today, and the later one is passed first; whole-day matching must
            ' still give exactly rows 1 and 2.
            Dim found = SQLDataBase.GetDataFromSQL(connection, "MP001", "水质", Today.AddHours(14.5), Today.AddHours(9))

            Assert.Equal({1, 2}, found.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r.ItemArray(0))))
            ' The last-second time must come back unchanged, so whole seconds have to survive
            ' datetime's 1/300-second ticks.
            Assert.Equal(Today.AddDays(1).AddSeconds(-1), CDate(found.Rows(1).ItemArray(8)))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreInsertedThenUpdatedByIdAndReadBack()
        Dim points = MonitorStation.getMonitorPointsX()
        Using connection = Connect()
            Assert.True(SQLDataBase.SaveSettingsToSQL(connection, points))
            points(0).Name = "二号车间"
            ' A JSON round trip gives an independent copy, so removing this copy's first sensor
            ' does not touch the sensor list of MP001.
            Dim second = JsonConvert.DeserializeObject(Of MonitorPoint.MonitorPointInforX)(JsonConvert.SerializeObject(points(0)))
            second.ID = "MP002"
            second.SensorDeviceList.RemoveAt(0)
            points.Add(second)
            ' The second save must update MP001 by its id and insert only MP002, as the two stored
            ' rows checked below show.
            Assert.True(SQLDataBase.SaveSettingsToSQL(connection, points))

            Dim stored As New DataTable
            Call New SqlDataAdapter("SELECT * FROM DigitalFactory.dbo.DigitalFactorySettingsInfor", connection).Fill(stored)
            Assert.Equal({"MP001", "MP002"}, stored.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
            Assert.Equal("二号车间", SQLDataBase.getSettingsFromSQL(connection, "DigitalFactory", "MP001").Name)
            Assert.Equal(3, SQLDataBase.getSettingsFromSQL(connection, "DigitalFactory", "MP001").SensorDeviceList.Count)
            Assert.Equal({"温度", "湿度"}, SQLDataBase.getsensorCategorysFromSQL(connection, "DigitalFactory", "MP002"))
            ' A point with no stored settings gives an empty list, not an exception.
            Assert.Empty(SQLDataBase.getsensorCategorysFromSQL(connection, "DigitalFactory", "MP009"))
        End Using
    End Sub

    <Fact>
    Public Sub PowerAndKilowattHourReadingsAreStoredUnderTheirOwnUnits()
        Dim round As New MonitorPoint.DataOfMonitorPoint With {.ID = "MP001", .Name = "一号监测点", .DataOfSensors = New List(Of SensorDeviceModels.SensorDevice.DataOfSensor) From {
            New SensorDeviceModels.SensorDevice.DataOfSensor With {.ID = "P1", .Name = "功率", .Category = "电量", .Unit = Enums.UnitName.Power, .DataOfDec = 1.5, .ConnectStateOfDevice = Enums.ConnectState.Connect},
            New SensorDeviceModels.SensorDevice.DataOfSensor With {.ID = "E1", .Name = "电能", .Category = "电量", .Unit = Enums.UnitName.kilowatt_hour, .DataOfDec = 2.5, .ConnectStateOfDevice = Enums.ConnectState.Connect}}}
        Using connection = Connect()
            Assert.True(SQLDataBase.SaveDataToSQL(connection, round))
            ' Units are stored as these strings, in the order of DataOfSensors, and column 6 is
            ' the unit by the insert order used above.
            Assert.Equal({"kW", "度"}, SQLDataBase.GetDataFromSQL(connection, "MP001", "电量", Today, Today).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r.ItemArray(6))))
        End Using
    End Sub

    ''' <summary>
    ''' SerialServer.SaveToDatabase hands the write to a task whose error branch uses WPF, which
    ''' Mono cannot compile; so a round's own DataOfMonitorPoint goes to SaveDataToSQL, as that task does.
    ''' </summary>
    <Fact>
    Public Sub ARoundsConnectedReadingsAreStoredAndReadBack()
        Dim device As New SerialDeviceServer.SerialDeviceServer(0)
        device.SetRegister(1, 0, 1125)
        device.SetRegister(3, 0, 456)
        device.Start()
        ' This is written after device.Start, so the settings carry the port the free-port device
        ' actually got.
        Station.WriteSettings(device.Port)
        Dim round As MonitorPoint.DataOfMonitorPoint
        Using station As New Station()
            station.Start()
            station.WaitFor(Function(r) r("S1").ConnectStateOfDevice <> 0)
            ' Last is read only after disposing; End Using then disposes the station a second
            ' time, so Dispose must bear a second call.
            station.Dispose()
            round = station.Last
        End Using
        device.Stop()

        Using connection = Connect()
            Assert.True(SQLDataBase.SaveDataToSQL(connection, round))
            Dim row = Assert.Single(SQLDataBase.GetDataFromSQL(connection, "MP001", "水质", Today, Today).Rows.Cast(Of DataRow)())
            ' Skip(1) drops the id; the seven items are point, point name, sensor, sensor name,
            ' value, unit and category.
            Assert.Equal({"MP001", "一号监测点", "S1", "1号电导率", 12.0, "us", "水质"}, row.ItemArray.Skip(1).Take(7))
            Assert.Equal(Today, CDate(row.ItemArray(8)).Date)
            Assert.Empty(SQLDataBase.GetDataFromSQL(connection, "MP001", "温度", Today, Today).Rows)
            ' Precision 6 compares the value to six decimal places.
            Assert.Equal(45.6, CDbl(Assert.Single(SQLDataBase.GetDataFromSQL(connection, "MP001", "湿度", Today, Today).Rows.Cast(Of DataRow)()).ItemArray(5)), 6)
        End Using
    End Sub
End Class
