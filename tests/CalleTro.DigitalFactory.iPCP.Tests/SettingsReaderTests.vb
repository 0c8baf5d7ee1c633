Imports CalleTro.DigitalFactory.iPCP
Imports CalleTro.DigitalFactory.iPCP.DataBaseModules
Imports CalleTro.DigitalFactory.iPCP.GeneralModels
Imports CalleTro.DigitalFactory.iPCP.MonitorPointModels
Imports CalleTro.DigitalFactory.iPCP.TransportRuleModels
Imports Newtonsoft.Json

''' <summary>
''' Checks the settings readers against an empty settings folder, which the constructor recreates
''' before each test. Without files, some readers write their shipped defaults on first use, while
''' the transport rule reader returns zeros until its default is created. Other tests write JSON
''' with Settings.Write to check edge cases, filtering of disabled entries and sorting by Index.
''' </summary>
Public Class SettingsReaderTests
    Public Sub New()
        Settings.Reset()
    End Sub

    <Fact>
    Public Sub SensorCategoriesAreWrittenOnFirstUseAndReadBack()
        ' The first read writes GeneralSettings.json, which the next assertion reads back.
        Dim categories = GeneralSettings.getSensorCategorys().SensorCategory
        Assert.Equal({"水质", "温度", "湿度"}, categories)
        Assert.Contains("水质", Settings.Read("GeneralSettings.json"))
    End Sub

    <Fact>
    Public Sub SensorCategoriesAcceptASingleString()
        ' A plain string is accepted where an array is expected, and it becomes a one-item list.
        Settings.Write("GeneralSettings.json", "{""SensorCategory"":""电量""}")
        Assert.Equal({"电量"}, GeneralSettings.getSensorCategorys().SensorCategory)
    End Sub

    <Fact>
    Public Sub DataBaseSettingsDefaultGivesTheConnectionToTheLocalServer()
        Dim infor = dataBaseInfor.ReadDataBaseInfor()
        Assert.Equal(15, infor.DataSaveCycle)
        ' The connection string is parsed with SqlConnectionStringBuilder, so the test does not
        ' depend on key order or spelling.
        Dim builder As New System.Data.SqlClient.SqlConnectionStringBuilder(dataBaseInfor.getSQlConnectCMD())
        Assert.Equal("127.0.0.1", builder.DataSource)
        Assert.Equal("DigitalFactory", builder.InitialCatalog)
        Assert.Equal("sa", builder.UserID)
        Assert.Equal("123456", builder.Password)
    End Sub

    <Fact>
    Public Sub DataSaveCycleOfZeroIsReadAsFive()
        Settings.Write("DataBaseSettings.json", "{""DataBaseUserName"":""u"",""dataBaseServerName"":""h"",""DataBasePassWord"":""p"",""DataSaveCycle"":0}")
        ' A stored cycle of 0 comes back as 5.
        Assert.Equal(5, dataBaseInfor.ReadDataBaseInfor().DataSaveCycle)
    End Sub

    <Fact>
    Public Sub TransportRuleIsAllZerosWithoutAFileAndTheDefaultAfterCreating()
        ' Without comConfig.json every field is 0, and reading does not create the file.
        Dim none = TransportRule.getTransportRule()
        Assert.Equal({0, 0, 0, 0}, {none.DataSendNum, none.DataSendSpan, none.DataVerify, none.WaitForData})
        TransportRule.Create_DefaultTransportRuleSetting()
        Dim rule = TransportRule.getTransportRule()
        Assert.Equal({10, 2000, 2, 200}, {rule.DataSendNum, rule.DataSendSpan, rule.DataVerify, rule.WaitForData})
    End Sub

    <Fact>
    Public Sub ActivatedMonitorPointsDropDisabledPointsAndSensors()
        Dim points = MonitorStation.getMonitorPointsX()
        ' Disabling S2 of MP001 must remove it from the activated list.
        points(0).SensorDeviceList(1).IsEnable = False
        ' The JSON round trip makes an independent copy, which becomes the disabled point MP002.
        Dim disabled = JsonConvert.DeserializeObject(Of MonitorPoint.MonitorPointInforX)(JsonConvert.SerializeObject(points(0)))
        disabled.ID = "MP002"
        disabled.IsEnable = False
        points.Add(disabled)
        Settings.Write("MachineInforSettings.json", JsonConvert.SerializeObject(points))

        Dim active = MonitorStation.getActivatedMonitorPoints()

        Assert.Equal("MP001", Assert.Single(active).ID)
        Assert.Equal({"S1", "S3"}, active(0).SensorDeviceList.Select(Function(s) s.ID))
    End Sub

    <Fact>
    Public Sub ShippedMonitorPointIsActivatedWithItsThreeSensors()
        Dim point = Assert.Single(MonitorStation.getActivatedMonitorPoints())
        Assert.Equal(3, point.SensorDeviceList.Count)
        Assert.Equal(3, point.SensorDeviceList.Select(Function(s) s.Category).Distinct().Count())
    End Sub

    <Fact>
    Public Sub ConvertSortsPointsAndSensorsByIndex()
        Dim points = MonitorStation.getMonitorPoints()
        ' The copy gets Index 0, so it must sort before MP001.
        Dim second = JsonConvert.DeserializeObject(Of MonitorPoint.MonitorPointInfor)(JsonConvert.SerializeObject(points(0)))
        second.ID = "MP000"
        second.Index = 0
        points.Add(second)
        ' Giving S1 Index 9 moves it after S2 and S3.
        points(0).SensorDeviceList(0).Index = 9

        Dim converted = MonitorStation.ConvertMonitorPointToMonitorPointX(points)

        Assert.Equal({"MP000", "MP001"}, converted.Select(Function(p) p.ID))
        Assert.Equal({"S2", "S3", "S1"}, converted(1).SensorDeviceList.Select(Function(s) s.ID))
        ' The input list keeps its order; only the converted result is sorted.
        Assert.Equal({"S1", "S2", "S3"}, points(0).SensorDeviceList.Select(Function(s) s.ID))
        ' The ObservableCollection overload must sort the same way.
        Dim fromCollection = MonitorStation.ConvertMonitorPointToMonitorPointX(New ObjectModel.ObservableCollection(Of MonitorPoint.MonitorPointInfor)(points))
        Assert.Equal({"MP000", "MP001"}, fromCollection.Select(Function(p) p.ID))
        Assert.Equal({"S2", "S3", "S1"}, fromCollection(1).SensorDeviceList.Select(Function(s) s.ID))
    End Sub
End Class
