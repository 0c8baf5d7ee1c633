' Reads the database connection settings from a JSON file and reads and writes sensor readings and
' per-point settings in the DigitalFactory tables over a SqlConnection the caller supplies. The
' settings file is first created from the embedded default resource if it is missing. Then it is
' deserialized and mapped to the helper's connection info to build a connection string. Readings
' go to DigitalFactoryDatas, one row per connected sensor. Each monitoring point's settings are
' stored as one JSON text row in DigitalFactorySettingsInfor, keyed by dfMonitorPointID, and are
' read back by ID. The adapter Fill calls open a closed connection themselves, but ExecuteNonQuery
' needs the caller to have opened it.
Imports System.Data.SqlClient

Namespace DataBaseModules
Partial Public Class dataBaseInfor
    ''' <summary>
    ''' Each call rereads the file from disk, so edits to the settings file take effect on the next
    ''' read without a restart.
    ''' </summary>
    Public Shared Function ReadDataBaseInfor() As dataBaseInfor
        Create_DefaultDataBaseSetting()
        Dim str As String = IO.File.ReadAllText(ConfigFilePath.DataBaseInforSettingsPath.LocalPath)    '读取配置文件
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of dataBaseInfor)(str)
    End Function

    ''' <summary>
    ''' Returns Nothing rather than throwing when the settings cannot be read into an object, so
    ''' callers must check before connecting.
    ''' </summary>
    Public Shared Function getSQlConnectCMD() As String
        Dim infor = getSQLDataBaseInfor()
        Return If(infor Is Nothing, Nothing, Common.SQLHelper.getSQLConnectCommand(infor))
    End Function

    ''' <summary>
    ''' The connection settings of the settings file, for getSQlConnectCMD and the client display.
    ''' </summary>
    Public Shared Function getSQLDataBaseInfor() As Common.SQLHelper.DataBaseInfor
        Dim dbInfor As dataBaseInfor = ReadDataBaseInfor()
        If dbInfor IsNot Nothing Then
            ' The database name is fixed here; only the server, user and password come from the
            ' settings file.
            Return New Common.SQLHelper.DataBaseInfor With {.DataBaseName = "DigitalFactory",
                                                                             .IPaddress = dbInfor.dataBaseServerName,
                                                                             .UserName = dbInfor.DataBaseUserName,
                                                                             .PassWord = dbInfor.DataBasePassWord}
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Only writes when the file is absent, so an existing file is never overwritten by the
    ''' default.
    ''' </summary>
    Public Shared Sub Create_DefaultDataBaseSetting()
        If Not IO.File.Exists(ConfigFilePath.DataBaseInforSettingsPath.LocalPath) Then
            IO.File.WriteAllText(ConfigFilePath.DataBaseInforSettingsPath.LocalPath, My.Resources.DataBaseSettings)
        End If
    End Sub

End Class


''' <summary>
''' 所有与数据库相关的操作都在这个类里面
''' </summary>
Public Class SQLDataBase

    ''' <summary>
    ''' 获取指定日期范围内的数据
    ''' </summary>
    Public Shared Function GetDataFromSQL(ByVal myConnect As SqlConnection, ByVal MonitorPointID As String, CategoryName As String, StartTimer As Date, EndTimer As Date) As DataTable
        Dim dt As New DataTable
        Const DataBaseName As String = "DigitalFactory"
        ' Rows match only when the point ID, the category and the time window all match; a Nothing
        ' ID or category is sent as an empty string and so matches only empty values.
        Dim strCommand As String = $"SELECT * FROM {DataBaseName}.dbo.DigitalFactoryDatas where dfMonitorPointID =@dfMonitorPointID and dfSensorCategory=@dfSensorCategory and dfTime between @dfStartTime and @dfEndTime"
        Dim mySQLDataAdapter As SqlDataAdapter = New SqlDataAdapter(strCommand, myConnect)
        mySQLDataAdapter.SelectCommand.Parameters.AddWithValue("@dfMonitorPointID", If(MonitorPointID, ""))
        mySQLDataAdapter.SelectCommand.Parameters.AddWithValue("@dfSensorCategory", If(CategoryName, ""))
        ' The start is widened to midnight and the end to 23:59:59, so whole calendar days are
        ' returned inclusively; a start at 14:30 still includes that day's 09:00 readings.
        mySQLDataAdapter.SelectCommand.Parameters.AddWithValue("@dfStartTime", StartTimer.ToString("yyyy-MM-dd 00:00:00"))
        mySQLDataAdapter.SelectCommand.Parameters.AddWithValue("@dfEndTime", EndTimer.ToString("yyyy-MM-dd 23:59:59"))
        ' Fill opens and closes the connection itself if it is closed, and leaves an already open
        ' one open.
        mySQLDataAdapter.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' 保存数据到SQL
    ''' </summary>
    Public Shared Function SaveDataToSQL(ByVal myConnect As SqlConnection, ByVal data As MonitorPointModels.MonitorPoint.DataOfMonitorPoint) As Boolean
        Try
            Const DataBaseName As String = "DigitalFactory"

            If data IsNot Nothing Then

                ' A Nothing data object inserts nothing and still returns True.
                For idx As Integer = 0 To data.DataOfSensors.Count - 1
                    Dim dosData As SensorDeviceModels.SensorDevice.DataOfSensor = data.DataOfSensors(idx)
                    ' Sensors in any other connect state are skipped, so a disconnected device
                    ' leaves no row for that moment.
                    If dosData.ConnectStateOfDevice = Enums.ConnectState.Connect Then
                        Dim cmd As SqlCommand = myConnect.CreateCommand()
                        ' The VALUES list has no column names, so the eight parameters must stay
                        ' in the table's column order.
                        cmd.CommandText = $"insert into {DataBaseName}.dbo.DigitalFactoryDatas values(@dfMonitorPointID,@dfMonitorPointName,@dfSensorID,@dfSensorName,@dfSensorData,@dfUnitName,@dfSensorCategory,@dfTime)"
                        cmd.Parameters.AddWithValue("@dfMonitorPointID", data.ID)
                        cmd.Parameters.AddWithValue("@dfMonitorPointName", data.Name)
                        cmd.Parameters.AddWithValue("@dfSensorID", dosData.ID)
                        cmd.Parameters.AddWithValue("@dfSensorName", dosData.Name)
                        cmd.Parameters.AddWithValue("@dfSensorData", dosData.DataOfDec)
                        cmd.Parameters.AddWithValue("@dfUnitName", Common.EnumHelper.GetDescriptionByEnum(dosData.Unit))
                        cmd.Parameters.AddWithValue("@dfSensorCategory", dosData.Category)
                        ' The time is taken per row, so rows from one call can differ by a few
                        ' milliseconds and are not grouped by a shared stamp.
                        cmd.Parameters.AddWithValue("@dfTime", Now)
                        cmd.ExecuteNonQuery()
                    End If
                Next

            End If
            ' Rows inserted before an exception stay in the table, since no transaction wraps the
            ' loop; False only means the loop stopped somewhere.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 在SQL中保存配置信息
    ''' </summary>
    Public Shared Function SaveSettingsToSQL(ByVal myConnect As SqlConnection, ByVal MonitorPointInforList As List(Of MonitorPointModels.MonitorPoint.MonitorPointInforX)) As Boolean
        Try
            Const DataBaseName As String = "DigitalFactory"
            '从SQL中读取所有配置
            Dim allMPInfors As List(Of MonitorPointModels.MonitorPoint.MonitorPointInforX) = New List(Of MonitorPointModels.MonitorPoint.MonitorPointInforX)         '从数据库里面读出来的（原有的）
            Dim dtAllInfors As New DataTable
            ' Every stored settings row is loaded and deserialized once, then used only to decide
            ' between insert and update for each incoming ID.
            Dim strCommand As String = $"SELECT * FROM {DataBaseName}.dbo.DigitalFactorySettingsInfor"
            Dim dataadapter As SqlDataAdapter = New SqlDataAdapter(strCommand, myConnect)
            dataadapter.Fill(dtAllInfors)
            If dtAllInfors.Rows.Count > 0 Then
                Dim StrJsonArr = (From d In dtAllInfors Select d.Field(Of String)("dfSettingsInfor")).ToArray
                allMPInfors = (From s In StrJsonArr Select Newtonsoft.Json.JsonConvert.DeserializeObject(Of MonitorPointModels.MonitorPoint.MonitorPointInforX)(s)).ToList
            End If

            If MonitorPointInforList IsNot Nothing Then    '有传入
                If MonitorPointInforList.Count > 0 Then
                    For i As Integer = 0 To MonitorPointInforList.Count - 1
                        Dim Info As MonitorPointModels.MonitorPoint.MonitorPointInforX = MonitorPointInforList(i)
                        ' allMPInfors is not refreshed inside the loop, so two incoming entries
                        ' with the same new ID both take the insert branch.
                        Dim storedInfo As MonitorPointModels.MonitorPoint.MonitorPointInforX = allMPInfors.Find(Function(m) m.ID = Info.ID)
                        Dim cmd As SqlCommand = myConnect.CreateCommand()

                        If storedInfo Is Nothing Then       '没有找到，插入一条记录
                            cmd.CommandText = $"insert into {DataBaseName}.dbo.DigitalFactorySettingsInfor values(@dfMonitorPointID,
                                                                                                                    @dfMonitorPointName,
                                                                                                                    @dfSettingsInfor)"
                        Else     '找到了，仅更新JSON文本
                            ' The ID is both set and matched, so the key never changes; only the
                            ' name and the JSON text change.
                            cmd.CommandText = $"UPDATE {DataBaseName}.dbo.DigitalFactorySettingsInfor SET dfMonitorPointID=@dfMonitorPointID,
                                                                                                            dfMonitorPointName=@dfMonitorPointName,
                                                                                                            dfSettingsInfor=@dfSettingsInfor 
                                                                                                            WHERE dfMonitorPointID =@dfMonitorPointID"
                        End If

                        cmd.Parameters.AddWithValue("@dfMonitorPointID", Info.ID)
                        cmd.Parameters.AddWithValue("@dfMonitorPointName", Info.Name)
                        ' The whole object is stored as JSON, and getSettingsFromSQL rebuilds it
                        ' from this column.
                        cmd.Parameters.AddWithValue("@dfSettingsInfor", Newtonsoft.Json.JsonConvert.SerializeObject(Info))
                        cmd.ExecuteNonQuery()
                    Next
                End If
            End If
            ' A Nothing or empty list writes nothing and returns True.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 从SQL中获取配置信息
    ''' </summary>
    ''' <param name="MonitorPointId">监测点ID</param>
    Friend Shared Function getSettingsFromSQL(ByVal myConnect As SqlConnection, ByVal DataBaseName As String, ByVal MonitorPointId As String) As MonitorPointModels.MonitorPoint.MonitorPointInforX
        Dim datatab As DataTable = Nothing
        ' The database name is spliced into the text and only the ID is a parameter, so
        ' DataBaseName must be a plain identifier.
        Dim strCommand As String = $"SELECT * FROM {DataBaseName}.dbo.DigitalFactorySettingsInfor WHERE dfMonitorPointID =@dfMonitorPointID"
        Dim dataadapter As SqlDataAdapter = New SqlDataAdapter(strCommand, myConnect)
        dataadapter.SelectCommand.Parameters.AddWithValue("@dfMonitorPointID", If(MonitorPointId, ""))

        datatab = New DataTable
        dataadapter.Fill(datatab)

        If datatab.Rows.Count > 0 Then
            Dim StrJsonArr As List(Of String) = (From d In datatab Select d.Field(Of String)("dfSettingsInfor")).ToList
            ' Each matching row is deserialized again and compared on the JSON's own ID. The first
            ' row whose stored ID equals the argument wins.
            Dim searchStr As String = StrJsonArr.Find(Function(s As String) Newtonsoft.Json.JsonConvert.DeserializeObject(Of MonitorPointModels.MonitorPoint.MonitorPointInforX)(s).ID = MonitorPointId)
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of MonitorPointModels.MonitorPoint.MonitorPointInforX)(searchStr)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' 从SQL中读取数据类型字符串
    ''' </summary>
    Friend Shared Function getsensorCategorysFromSQL(ByVal myConnect As SqlConnection, ByVal DataBaseName As String, ByVal MonitorPointId As String) As String()
        ' When no settings row exists, MonitorPointInfor is Nothing and there are no categories.
        Dim MonitorPointInfor As MonitorPointModels.MonitorPoint.MonitorPointInforX = getSettingsFromSQL(myConnect, DataBaseName, MonitorPointId)
        If MonitorPointInfor Is Nothing Then Return New String() {}
        Dim listSensorDeviceInfor As List(Of SensorDeviceModels.SensorDevice.SensorDeviceInfor) = MonitorPointInfor.SensorDeviceList
        ' Distinct removes repeated categories, so two sensors of the same category yield one
        ' entry.
        Return (From s As SensorDeviceModels.SensorDevice.SensorDeviceInfor In listSensorDeviceInfor Select s.Category).ToArray.Distinct.ToArray
    End Function
End Class

End Namespace
