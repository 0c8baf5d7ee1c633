' Polls the sensors of one monitor point through a TCP socket to a serial server, keeps the latest
' readings, periodically writes a median snapshot to SQL Server and pushes each round to an
' optional client display. The caller builds the object, calls init to load database and transport
' settings, pick the enabled sensors and make the first connection, then StartRun to launch a
' background polling loop and StopRun to end it and wait for it. Each round sends every sensor's
' command, checks the reply length and CRC16, converts the measurement by unit and smooths zero or
' jumping values with re-reads and a median; a deep copy of the round is buffered until the save
' cycle elapses. A System.Threading.Timer keeps reconnecting while the socket is down, and the
' loop reads only while the connected flag is set. Results leave through OnMonitorPointDataChanged
' and state changes through OnStateChanged.
Imports System.Net.Sockets
Imports CalleTro.DigitalFactory.iPCP.Enums
Imports CalleTro.DigitalFactory.iPCP.DataBaseModules
Imports CalleTro.DigitalFactory.iPCP.SensorDeviceModels
Imports CalleTro.DigitalFactory.iPCP.TransportRuleModels
Imports CalleTro.DigitalFactory.iPCP.MonitorPointModels
Imports System.Threading
Imports System.Windows
Imports CalleTro.Common
Imports CalleTro.Log
Imports Panuon.UI.Silver
Imports System.Net

Public Class SerialServer
    ''' <summary>
    ''' Replaced on every reconnect by ConnectSerialServer and used by the polling task for each
    ''' command and reply; between attempts it can be Nothing or a socket whose Connect failed.
    ''' </summary>
    Private tcpServer As Socket  '服务器串口连接
    Private mpInfor As MonitorPoint.MonitorPointInforX    '监测点基础信息
    ''' <summary>
    ''' The live readings: the polling task overwrites its sensor values each round, and this same
    ''' object, not a copy, is handed to OnMonitorPointDataChanged, so handlers see later rounds
    ''' change it.
    ''' </summary>
    Private dataofMonitorPoint As MonitorPoint.DataOfMonitorPoint  '监测点数据
    Private _State As SoftState   '工作状态


    ''' <summary>
    ''' Handshake between the polling task and StopRun: the task sets it on every exit from its
    ''' loop, and StopRun does not return until it is True.
    ''' </summary>
    Private OperationIsFinished As Boolean

    ''' <summary>
    ''' Deep copies of each round's snapshot, added by the polling task and emptied by
    ''' SaveToDatabase once it has taken their median.
    ''' </summary>
    Private PreSaveData As List(Of MonitorPoint.DataOfMonitorPoint)    '等待存入数据库的数据

    Private dataBaseInfor As dataBaseInfor

    Private transportRule As TransportRule

    Private ReadOnly _ID As String

    Private heartTimer As Timer

    ''' <summary>
    ''' Serialises timer-driven reconnects with each other and with StopRun's disposal of the timer.
    ''' </summary>
    Private ReadOnly ConnectLock As New Object

    ''' <summary>
    ''' Set False at the start of every connect attempt and True only after Connect succeeds; the
    ''' polling loop reads sensors only while it is True.
    ''' </summary>
    Private SerialServerIsConnect As Boolean = False


    ''' <summary>
    ''' 实例化SerialServer对象。
    ''' </summary>
    ''' <param name="monitorInfor">监测点的基础信息。</param>
    Public Sub New(ByVal monitorInfor As MonitorPoint.MonitorPointInforX)
        mpInfor = monitorInfor
        _ID = mpInfor.ID
    End Sub


    ''' <summary>
    ''' 初始化程序各个模块，该方法应首先被执行。
    ''' </summary>
    ''' <returns></returns>
    Public Function init() As Boolean
        ' Must run before StartRun, since it creates the buffer, settings and sensor list the loop
        ' uses. An exception while loading settings returns False, but a failed connection does
        ' not, because ConnectSerialServer absorbs its own errors.
        Try

            PreSaveData = New List(Of MonitorPoint.DataOfMonitorPoint)

            dataBaseInfor = DataBaseModules.dataBaseInfor.ReadDataBaseInfor  '加载数据库信息

            transportRule = TransportRuleModels.TransportRule.getTransportRule  '加载传输规则

            '获取传感器集合
            Dim sensorList As New List(Of SensorDevice.DataOfSensor)
            For i As Integer = 0 To mpInfor.SensorDeviceList.Count - 1    '循环提取传感器信息
                ' Disabled sensors are left out of dataofMonitorPoint, so they are never polled,
                ' saved or displayed; they stay in mpInfor, where getSensorInfor can still find
                ' them.
                If mpInfor.SensorDeviceList(i).IsEnable = True Then '只记录勾选的传感器
                    ' Only identity fields are copied and DataOfHex is not set here;
                    ' refreshSensorData runs its tolerance check only once the stored hex is
                    ' non-empty.
                    Dim sensordata As New SensorDevice.DataOfSensor With {
                       .ID = mpInfor.SensorDeviceList(i).ID,
                       .Index = mpInfor.SensorDeviceList(i).Index,
                       .Category = mpInfor.SensorDeviceList(i).Category,
                       .Name = mpInfor.SensorDeviceList(i).Name,
                       .Unit = mpInfor.SensorDeviceList(i).Unit
                    }
                    sensorList.Add(sensordata)  '将该传感器添加到集合中
                End If
            Next

            ' LastSavedTime starts at Now, so the first save happens one DataSaveCycle (in
            ' minutes) after init rather than on the first round.
            dataofMonitorPoint = New MonitorPoint.DataOfMonitorPoint() With {
                .ID = mpInfor.ID,
                .Name = mpInfor.Name,
                .DataOfSensors = sensorList,
                .LastSavedTime = Now
            }
            ' This also creates the heartbeat timer, so StartRun skips its own connect after init.
            ConnectSerialServer()
            init = True

        Catch ex As Exception

            Return False
        End Try
    End Function


    ''' <summary>
    ''' 开始运行程序，获取数据并将之存入数据库（循环执行）。
    ''' </summary>
    Public Sub StartRun()
        ' After a StopRun the link is built again, and with it the heartbeat timer.
        If heartTimer Is Nothing Then ConnectSerialServer()
        ' The setter raises OnStateChanged; the flag below is cleared before the task starts, so a
        ' StopRun issued right away still waits for the new loop.
        State = SoftState.IsStart
        OperationIsFinished = False
        ' Every sensor read inside the loop blocks this task's thread with Thread.Sleep, so a
        ' round lasts at least as long as the WaitForData of the sensors it reads, plus up to
        ' DataSendNum attempts each with 100 ms between failures.
        Task.Factory.StartNew(Sub()
                                  Try
                                      Dim i As Integer = 0
                                      Do While State = SoftState.IsStart   '程序处于运行状态时循环执行
                                          If SerialServerIsConnect Then
                                              i += 1
                                              ' Results are copied field by field onto the stored
                                              ' entry instead of replacing it, so identity fields
                                              ' stay put and the stored entry serves as the
                                              ' previous reading for refreshSensorData's tolerance
                                              ' check.
                                              For j As Integer = 0 To dataofMonitorPoint.DataOfSensors.Count - 1    '循环提取传感器数据
                                                  Dim SensorData As SensorDevice.DataOfSensor = dataofMonitorPoint.DataOfSensors(j)
                                                  Dim t As SensorDevice.DataOfSensor = refreshSensorData(SensorData)  '采集数据并处理
                                                  dataofMonitorPoint.DataOfSensors(j).ConnectStateOfDevice = t.ConnectStateOfDevice  '获取连接状态
                                                  dataofMonitorPoint.DataOfSensors(j).DataOfDec = t.DataOfDec  '获取测量值(10进制)
                                                  dataofMonitorPoint.DataOfSensors(j).DataOfHex = t.DataOfHex  '获取测量值(16进制)
                                              Next
                                              ' The JSON round trip makes a deep copy, so later
                                              ' rounds changing dataofMonitorPoint do not alter
                                              ' buffered snapshots; because the add comes before
                                              ' the save check, SaveToDatabase always receives at
                                              ' least this round.
                                              PreSaveData.Add(Newtonsoft.Json.JsonConvert.DeserializeObject(Of MonitorPoint.DataOfMonitorPoint)(Newtonsoft.Json.JsonConvert.SerializeObject(dataofMonitorPoint)))   '将采集到的数据添加到预存数据集合中
                                              ' Example: with DataSaveCycle 5, the first round at
                                              ' least 5 minutes after LastSavedTime saves the
                                              ' median of everything buffered since the previous
                                              ' save.
                                              If (Now - dataofMonitorPoint.LastSavedTime).TotalMinutes >= dataBaseInfor.DataSaveCycle Then  '达到存储时间，则将数据存入数据库
                                                  SaveToDatabase()
                                                  dataofMonitorPoint.LastSavedTime = Now
                                              End If
                                              RaiseEvent OnMonitorPointDataChanged(dataofMonitorPoint)  '触发"监测点数据改变"事件
                                              ' Runs synchronously in the loop, so an unreachable
                                              ' display can add about a second to each round.
                                              SendToClientDisplay()
                                          Else
                                              '如果数采未建立，则将所有通道的数值设置为未连接
                                              For j As Integer = 0 To dataofMonitorPoint.DataOfSensors.Count - 1
                                                  ' The stored hex becomes "00", which is non-empty,
                                                  ' so the first reading after reconnecting is
                                                  ' compared with 0 by the tolerance check.
                                                  dataofMonitorPoint.DataOfSensors(j).ConnectStateOfDevice = ConnectState.UnConnect  '设置连接状态
                                                  dataofMonitorPoint.DataOfSensors(j).DataOfDec = 0
                                                  dataofMonitorPoint.DataOfSensors(j).DataOfHex = "00"
                                              Next
                                              RaiseEvent OnMonitorPointDataChanged(dataofMonitorPoint)  '触发"监测点数据改变"事件
                                              SendToClientDisplay()
                                              ' Reconnecting is left to the heartbeat timer; with
                                              ' the 10 ms sleep below, each disconnected round
                                              ' lasts about 5 s.
                                              Thread.Sleep(5000)  '此时每5秒判断一次串口服务器连接状态
                                          End If
                                          Thread.Sleep(10)
                                      Loop
                                      OperationIsFinished = True
                                  Catch ex As Exception
                                      ' Set before calling StopRun, which would otherwise wait
                                      ' forever for this same thread to finish the loop.
                                      OperationIsFinished = True
                                      ' Any exception in a round ends polling: State moves to
                                      ' IsStop and then IsComplete, and the timer is disposed
                                      ' before the error is logged.
                                      StopRun()
                                      ErrorLog.WriteErrorLog("0x010004", ex.Message & ex.StackTrace, "DigitalFactory")
                                  End Try
                              End Sub)
    End Sub

    ''' <summary>
    ''' 暂停程序
    ''' </summary>
    Public Sub StopRun()
        ' The loop sees IsStop only at its next condition check, which can come after a full round
        ' or a 5 s wait; this thread checks once a second and returns only after a loop started by
        ' StartRun has set OperationIsFinished.
        State = SoftState.IsStop
        Do Until OperationIsFinished
            Thread.Sleep(1000)
        Loop
        ' OnStateChanged fires again here, so every stop produces two state events, IsStop then
        ' IsComplete.
        State = SoftState.IsComplete
        ' Disposing the timer stops reconnect attempts after a stop; StartRun makes a new one.
        ' The lock waits for a connect in progress, which would otherwise make a new timer.
        SyncLock ConnectLock
            If (heartTimer IsNot Nothing) Then
                heartTimer.Dispose()
                heartTimer = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' 连接串口服务器，包括心跳包连接。
    ''' </summary>
    Private Sub ConnectSerialServer()
        ' Called from init, StartRun and timer ticks. It tears down any existing socket first,
        ' then makes one connect attempt; failures only leave SerialServerIsConnect False for the
        ' timer to retry and are never reported to the caller.
        Dim serverAddress As String = mpInfor.IPAddressOfSerialServer
        '开始连接程序：

        Dim portNumber As Integer = mpInfor.PortOfSerialServer
        ' Clearing the flag first sends the polling loop to its disconnected branch for as long as
        ' a reconnect is under way.
        SerialServerIsConnect = False
        If tcpServer IsNot Nothing Then
            tcpServer.Close()
            tcpServer.Dispose()
            tcpServer = Nothing
            ' The recursive call sees tcpServer as Nothing and takes the Else branch once, which
            ' also handles the timer; the outer call does nothing more after it returns.
            ConnectSerialServer()
        Else
            If tcpServer Is Nothing Then
                Try
                    ' When NetworkHelper.IsNetworkConnect returns False, no socket is made,
                    ' tcpServer stays Nothing and a later tick tries again.
                    If NetworkHelper.IsNetworkConnect(serverAddress) Then
                        tcpServer = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                        ' The address must be a literal IP, since it goes through IPAddress.Parse.
                        ' If Connect throws, tcpServer keeps the unconnected socket, and the
                        ' timer's Connected check then triggers the teardown path on its next
                        ' tick.
                        tcpServer.Connect(New IPEndPoint(IPAddress.Parse(serverAddress), portNumber))
                        SerialServerIsConnect = True
                        If tcpServer IsNot Nothing Then
                            If heartTimer IsNot Nothing Then
                                ' A due time of 0 fires a tick at once; that tick either finds the
                                ' socket connected and returns, or is skipped by TryEnter while
                                ' the current tick still holds the lock.
                                heartTimer.Change(0, 5000)
                            End If
                        End If
                    End If

                Catch ex As Exception

                End Try

            End If

            ' The timer is created when there is none, whether or not the connect worked. It first
            ' fires after 1 s and then every 5 s, and it stays the only reconnect path while
            ' the loop waits.
            If (heartTimer Is Nothing) Then
                heartTimer = New Timer(Sub(o)
                                           ' A tick that comes while another is still connecting
                                           ' is skipped, so one connect runs at a time.
                                           If Not Monitor.TryEnter(ConnectLock) Then Exit Sub
                                           Try
                                               ' A socket that exists and reports Connected needs
                                               ' nothing. Nothing, or a socket whose last operation
                                               ' failed, leads to a full reconnect.
                                               If tcpServer IsNot Nothing Then
                                                   If tcpServer.Connected Then
                                                       Exit Sub
                                                   End If
                                               Else

                                               End If
                                               ConnectSerialServer()
                                           Finally
                                               Monitor.Exit(ConnectLock)
                                           End Try
                                       End Sub, Nothing, 1000, 5000)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each getSensorData call can itself take DataSendNum attempts, and when both checks below
    ''' fire a sensor costs up to 1 + 2 × DataVerify reads in one round.
    ''' </summary>
    Private Function refreshSensorData(ByVal old_sensorData As SensorDevice.DataOfSensor) As SensorDevice.DataOfSensor
        Dim sensorInfor As SensorDevice.SensorDeviceInfor = getSensorInfor(old_sensorData)  '获取传感器信息
        Dim new_sensorData As SensorDevice.DataOfSensor = getSensorData(old_sensorData, sensorInfor)  '获取传感器数据
        ' Exactly 0 counts as doubtful, so both a failed read and a genuine zero reading
        ' trigger DataVerify extra reads and a median; with DataVerify 0 the reading is kept.
        If new_sensorData.DataOfDec = 0 AndAlso transportRule.DataVerify > 0 Then  '如果数据校验为0，则表示没有进行数据有效性校验
            '开始进行数据发送次数及传感器误差
            Dim DataOfSensors_RereadTemp As New List(Of SensorDevice.DataOfSensor)
            ' The zero first read is discarded; only the re-reads go into the median.
            For j As Integer = 0 To transportRule.DataVerify - 1
                Dim data As SensorDevice.DataOfSensor = getSensorData(old_sensorData, sensorInfor)
                DataOfSensors_RereadTemp.Add(data)
            Next
            new_sensorData = DataOptimization(DataOfSensors_RereadTemp)
        End If

        ' The check needs a valid new frame and a non-empty stored hex; a failed read, whose hex
        ' is String.Empty, skips it.
        If (Not new_sensorData.DataOfHex Is String.Empty) And (Not String.IsNullOrEmpty(old_sensorData.DataOfHex)) Then
            If sensorInfor.ToleranceOfData > 0 Then
                ' Example: previous 20.0, new 25.0, tolerance 2, DataVerify 2. The re-reads 20.1
                ' and 20.2 give [20.1, 20.2, 25.0], and the median 20.2 is kept. With DataVerify 0
                ' the list holds only the first read, which is returned unchanged.
                If ((old_sensorData.DataOfDec - new_sensorData.DataOfDec > sensorInfor.ToleranceOfData) OrElse (new_sensorData.DataOfDec - old_sensorData.DataOfDec > sensorInfor.ToleranceOfData)) Then
                    Dim DataOfSensors_RereadTemp As New List(Of SensorDevice.DataOfSensor)  '如果需要再次读取的话，需要保存第一次读取的数据
                    DataOfSensors_RereadTemp.Add(new_sensorData)  '保存第一次读取的数据

                    If transportRule.DataVerify > 0 Then
                        For j = 0 To transportRule.DataVerify - 1
                            Dim data As SensorDevice.DataOfSensor = getSensorData(old_sensorData, sensorInfor)
                            DataOfSensors_RereadTemp.Add(data)
                        Next
                    End If
                    new_sensorData = DataOptimization(DataOfSensors_RereadTemp)
                End If
            End If
        End If
        Return new_sensorData
    End Function

    ''' <summary>
    ''' 获取传感器数据。
    ''' </summary>
    ''' <param name="sensorData">需要取的传感器的Data.</param>
    ''' <param name="sensorInfor">需要取的传感器的设备信息.</param>
    ''' <returns></returns>
    Private Function getSensorData(ByVal sensorData As SensorDevice.DataOfSensor, ByVal sensorInfor As SensorDevice.SensorDeviceInfor) As SensorDevice.DataOfSensor
        ' Starts from a blank reading that keeps the sensor's identity and previous connect state;
        ' if DataSendNum is below 1, no attempt is made and this blank with empty hex is returned.
        getSensorData = New SensorDevice.DataOfSensor() With {
                .Category = sensorData.Category,
                .ConnectStateOfDevice = sensorData.ConnectStateOfDevice,
                .DataOfDec = 0,
                .DataOfHex = "",
                .ID = sensorData.ID,
                .Index = sensorData.Index,
                .Name = sensorData.Name,
                .Unit = sensorData.Unit
        }
        ' The first reply that passes ValidityOfData ends the loop. Each failed attempt resets the
        ' reading to UnConnect and waits 100 ms, so the worst case is DataSendNum × (WaitForData +
        ' 100) ms.
        For DataSendNum As Integer = 1 To transportRule.DataSendNum '开始进行数据发送次数、数据有效性、传感器误差保证
            Dim ReceiveDatas As Byte() = getSensorData(sensorInfor.DeviceCommand.CommandCode, sensorInfor.DataCodeFormat.datasLength, transportRule.WaitForData)   '获取所有数据
            If ValidityOfData(ReceiveDatas, sensorInfor.DataCodeFormat.datasLength) = True Then  '数据有效，则继续执行
                getSensorData.DataOfHex = UnitConversion.Programmer.byteToHexStr(ReceiveDatas)
                ' Example: if DefMeasureDataSize converts to 2, frame bytes 3 and 4 (zero-based)
                ' become the measurement hex.
                Dim NeedDataLength As Integer = UnitConversion.Programmer.strHexToDec(sensorInfor.DataCodeFormat.DefMeasureDataSize)
                Dim hexData As String = InterceptDatas(ReceiveDatas, 3, NeedDataLength)    '测量数据为第4-5个字节，第4个字节为测量数据的大小，第5个字节为测量数据
                ' UnitConvert sets DataOfDec from that hex; a unit it does not list leaves
                ' DataOfDec at 0.
                UnitConvert(getSensorData, hexData)  '单位转化。将16进制的数据转换成相应通道的单位
                getSensorData.ConnectStateOfDevice = ConnectState.Connect  '成功获取数据后，设置连接状态为已连接
                Exit For   '跳出循环
            End If
            getSensorData.DataOfHex = String.Empty   '如果数据无效，则16进制数据为空
            getSensorData.DataOfDec = 0
            getSensorData.ConnectStateOfDevice = ConnectState.UnConnect  '连接状态为未连接
            Thread.Sleep(100)
        Next

    End Function

    ''' <summary>
    ''' 获取传感器数据。
    ''' </summary>
    ''' <returns></returns>
    Private Function getSensorData(ByVal SendCMDs As Byte(), ByVal dataLength As Integer, ByVal waitForData As Integer) As Byte()
        ' Sends one command and reads the reply once after a fixed wait, with no framing. Any
        ' received bytes return the whole dataLength buffer, zero-padded if the reply was short,
        ' so a partial reply passes the length check in ValidityOfData and is rejected only by its
        ' CRC. No reply, an empty command or any socket error, including tcpServer being Nothing,
        ' returns an empty array.
        Try
            If SendCMDs.Count > 0 Then  '指令数量大于0
                tcpServer.Send(SendCMDs)
                Thread.Sleep(waitForData)  '等待传感器返还信息的最长时长
                Dim ReceiveDatas As Byte() = New Byte(dataLength - 1) {}    '预计收到的数值的数量
                Dim DataCount As Integer = 0    '实际接收到的数值的数量
                ' Receive is called only when bytes are already waiting, so it does not block; it
                ' reads at most dataLength bytes.
                If tcpServer.Available > 0 Then DataCount = tcpServer.Receive(ReceiveDatas, SocketFlags.None)
                If DataCount > 0 Then  '收到数值的数量大于0
                    Return ReceiveDatas
                End If
                Return New Byte() {}
            End If
            Return New Byte() {}
        Catch ex As Exception
            Return New Byte() {}
        End Try
    End Function

    ''' <summary>
    ''' 截取字符串。
    ''' </summary>
    ''' <param name="data">原始数据.</param>
    ''' <param name="StartIndex">起始截取序数，序数从0开始.</param>
    ''' <param name="Length">截取的长度.</param>
    ''' <returns></returns>
    Private Function InterceptDatas(ByVal data As Byte(), ByVal StartIndex As Integer, ByVal Length As Integer) As String
        ' Returns Length bytes from StartIndex as hex; when data holds fewer than Length bytes,
        ' the result is the hex of Length zero bytes instead.
        Dim returnData(Length - 1) As Byte
        If Not data.Length < Length Then  '长度不足则返回0
            For i As Integer = 0 To Length - 1
                returnData(i) = data(i + StartIndex)  '截取想要的数据
            Next
        End If
        Return UnitConversion.Programmer.byteToHexStr(returnData)
    End Function

    ''' <summary>
    ''' Decodes a sign-magnitude value in tenths: spaces are removed, an odd-length string gives 0,
    ''' the binary form is padded to 16 bits, the first bit is the sign and the rest is the
    ''' magnitude. Example: sign bit 0 followed by 000000011111010 gives 250 × 0.1 = 25.0. A
    ''' negative value's magnitude first goes through funcBM.
    ''' </summary>
    Private Function analysisTemperature(ByVal HEXStr As String) As Double
        HEXStr = HEXStr.Replace(" ", "")
        If HEXStr.Length Mod 2 <> 0 Then  '16进制字符串长度不能为奇数
            HEXStr = " "
            Return 0
        End If
        Dim binvalue As String = UnitConversion.Programmer.HexStrToBinStr(HEXStr)   '将16进制字符串转换成二进制字符串
        binvalue = AddLackBinValue(binvalue, 16)   '如果二进制数有缺少的位数，则补0
        Dim Symbol As Integer = CInt(Left(binvalue, 1))   '正负符号
        Dim Temp As String = binvalue.Substring(1)   '温度值，去除正负符号
        If Symbol = 0 Then '大于零的值
            Return CType(UnitConversion.Programmer.BinStrToDec(Temp), Double) * 0.1
        Else
            Return CType(UnitConversion.Programmer.BinStrToDec(UnitConversion.Programmer.funcBM(Temp)), Double) * -1 * 0.1
        End If
    End Function

    ''' <summary>
    ''' 如果二进制数有缺少的位数，则补0。
    ''' </summary>
    ''' <param name="BinStr"></param>
    ''' <param name="Number"></param>
    ''' <returns></returns>
    Private Function AddLackBinValue(ByVal BinStr As String, ByVal Number As Integer) As String
        ' Each character is converted to an integer digit, so any non-digit throws. Zeros are then
        ' prepended up to Number digits, e.g. "11111010" with 16 becomes "0000000011111010"; a
        ' string already that long is returned unchanged.
        Dim ListInt As New List(Of Integer)
        For i As Integer = 0 To BinStr.Count - 1
            ListInt.Add(CType(BinStr.Substring(i, 1), Integer))
        Next
        Do Until ListInt.Count >= Number
            ListInt.Insert(0, 0)
        Loop
        Dim returnBin As String = ""
        For i = 0 To ListInt.Count - 1
            returnBin = returnBin + CType(ListInt(i), String)
        Next
        Return returnBin
    End Function

    ''' <summary>
    ''' 解析CRC16
    ''' </summary>
    ''' <param name="data"></param>
    ''' <returns></returns>
    Private Function analysisCRC16(ByVal data As Byte()) As String
        ' Returns the hex of the frame's last two bytes in their original order; an empty array
        ' gives the hex of two zero bytes.
        Dim Arr As Byte() = New Byte(1) {}
        Dim t As Integer = 1
        If data.Length > 0 Then
            For i = data.Length - 1 To data.Length - 2 Step -1
                Arr(t) = data(i)
                t = t - 1
            Next
        End If
        Return UnitConversion.Programmer.byteToHexStr(Arr)
    End Function

    ''' <summary>
    ''' 获取传感器智能设备信息结构。
    ''' </summary>
    ''' <param name="sensorData"></param>
    ''' <returns></returns>
    Private Function getSensorInfor(ByVal sensorData As SensorDevice.DataOfSensor) As SensorDevice.SensorDeviceInfor
        ' Searches every configured sensor, enabled or not, and returns the first ID match.
        ' Nothing is returned when no ID matches, which can make the read path throw and end the
        ' polling loop.
        For i As Integer = 0 To mpInfor.SensorDeviceList.Count - 1  '遍历所有传感器信息
            Dim sensorInfor As SensorDevice.SensorDeviceInfor = mpInfor.SensorDeviceList(i)
            If sensorInfor.ID = sensorData.ID Then
                Return sensorInfor
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' 将传感器数据的单位进行转换。
    ''' </summary>
    ''' <param name="tempsensorData"></param>
    ''' <param name="hexData"></param>
    Private Sub UnitConvert(ByRef tempsensorData As SensorDevice.DataOfSensor, ByVal hexData As String)
        ' Example: if strHexToDec gives 1234, None yields 12.34, Conductivity rounds 12.34 up to
        ' 13 and Humidity yields 123.4.
        Select Case tempsensorData.Unit
            Case UnitName.None : tempsensorData.DataOfDec = UnitConversion.Programmer.strHexToDec(hexData) / 100
            Case UnitName.Conductivity : tempsensorData.DataOfDec = Math.Ceiling(UnitConversion.Programmer.strHexToDec(hexData) / 100) '测量的是电导率(μs / cm），需要转化为毫升级别的
            Case UnitName.Temperature : tempsensorData.DataOfDec = analysisTemperature(hexData)
            Case UnitName.Humidity : tempsensorData.DataOfDec = UnitConversion.Programmer.strHexToDec(hexData) / 10
        End Select
    End Sub

    ''' <summary>
    ''' 进行数据优化，防止制定范围之外的干扰数据。其方法是。
    ''' 从传感器中取出一定数量的输出值，排序，取中间值
    ''' </summary>
    ''' <param name="datas"></param>
    ''' <returns></returns>
    Private Function DataOptimization(ByVal datas As List(Of SensorDevice.DataOfSensor)) As SensorDevice.DataOfSensor
        ' Sorts the caller's list in place and returns the element at index ceil(n/2) − 1, the
        ' lower median; for 3 or 4 readings that is index 1. The whole reading is returned, so its
        ' hex and connect state come from that same read, and the list must not be empty.
        datas.Sort(Function(x, y) (x.DataOfDec.CompareTo(y.DataOfDec)))
        Dim IntermediateIndex As Integer = CInt(Math.Ceiling(datas.Count / 2))
        DataOptimization = datas(IntermediateIndex - 1)
    End Function

    ''' <summary>
    ''' 进行数据优化，防止制定范围之外的干扰数据。其方法是
    ''' 从传感器中取出一定数量的输出值，排序，取中间值
    ''' </summary>
    ''' <param name="datas"></param>
    ''' <returns></returns>
    Private Function DataOptimization(ByVal datas As List(Of MonitorPoint.DataOfMonitorPoint)) As MonitorPoint.DataOfMonitorPoint
        ' Builds one value list per sensor of the first snapshot, fills each from every snapshot,
        ' sorts it and writes its lower median into datas(0), which is changed and returned; hex
        ' and connect state therefore come from the first snapshot. Example: values 3, 1, 2, 9, 4
        ' sort to 1, 2, 3, 4, 9, and index ceil(2.5) − 1 = 2 gives 3.
        If datas.Count > 0 Then
            Dim mainData As List(Of List(Of Double)) = New List(Of List(Of Double))
            For i As Integer = 0 To datas(0).DataOfSensors.Count - 1
                Dim d As New List(Of Double)()
                mainData.Add(d)

            Next

            For i As Integer = 0 To datas.Count - 1
                Dim t As MonitorPoint.DataOfMonitorPoint = datas(i)

                For j As Integer = 0 To t.DataOfSensors.Count - 1
                    mainData(j).Add(t.DataOfSensors(j).DataOfDec)
                Next
            Next

            For i As Integer = 0 To mainData.Count - 1
                Dim li As List(Of Double) = mainData(i)
                li.Sort(Function(x, y) (x.CompareTo(y)))
            Next

            DataOptimization = datas(0)

            For i As Integer = 0 To mainData.Count - 1
                DataOptimization.DataOfSensors(i).DataOfDec = mainData(i)(CInt(Math.Ceiling(mainData(i).Count / 2)) - 1)
            Next

        Else
            Return New MonitorPoint.DataOfMonitorPoint
        End If
    End Function

    ''' <summary>
    ''' 验证数据的有效性
    ''' </summary>
    ''' <param name="ReceiveData"></param>
    ''' <param name="datasLength"></param>
    ''' <returns></returns>
    Private Function ValidityOfData(ByVal ReceiveData As Byte(), ByVal datasLength As Integer) As Boolean
        If Not ReceiveData Is Nothing Then
            If ReceiveData.Length = datasLength Then
                If analysisCRC16(ReceiveData) = CRC16.CalCRC16Code(InterceptDatas(ReceiveData, 0, datasLength - 2)) Then
                    Return True
                End If
            End If
        End If
        Return False

    End Function


    ''' <summary>
    ''' 存储到数据库
    ''' </summary>
    Private Sub SaveToDatabase()
        ' DataOfMP references the buffer's first snapshot with medians written in, and it outlives
        ' the Clear below because the list only drops its references.
        Dim DataOfMP As MonitorPoint.DataOfMonitorPoint = DataOptimization(PreSaveData)  '存储数据优化

        ' The buffer is cleared before the zero check and before the write, so a skipped or
        ' failed save drops this window; a failed write is logged.
        PreSaveData.Clear()   '清空预存数据集合
        If (DataOfMP.DataOfSensors.Sum(Function(x) x.DataOfDec) = 0) Then
            Exit Sub  '如果传感器数据都为0，则退出程序不并记入数据库
        End If
        ' The write runs on its own task, so the polling loop never waits on SQL; each save opens
        ' its own connection and closes it in Finally.
        Task.Run(Sub()
                     Dim connetsql As System.Data.SqlClient.SqlConnection = SQLHelper.ConnectSQL(DataBaseModules.dataBaseInfor.getSQlConnectCMD)  '连接数据库
                     Try
                         If connetsql IsNot Nothing Then
                             If DataBaseModules.SQLDataBase.SaveDataToSQL(connetsql, DataOfMP) = False Then  '存储数据到数据库
                                 ErrorLog.WriteErrorLog("0x010005", "数据存储失败！", "DigitalFactory")
                             End If
                         Else
                             ' The message box goes through the WPF dispatcher because it must be
                             ' shown on the UI thread; BeginInvoke does not block this task.
                             Application.Current.Dispatcher.BeginInvoke(Sub() MessageBoxX.Show("数据库连接失败！无法存储数据！请检查数据库连接地址或数据库服务器是否开启！", "错误", Application.Current.MainWindow, MessageBoxButton.OK, "ErrorTheme"))
                         End If
                     Catch ex As Exception
                         ErrorLog.WriteErrorLog("0x010005", ex.Message & ex.StackTrace, "DigitalFactory")
                     Finally
                         SQLHelper.closeSQL(connetsql)
                     End Try

                 End Sub)

    End Sub


    ''' <summary>
    ''' 将本轮数据发送到客户端显示器：每轮一个连接，一个 DataOfSensor 的 JSON 数组。
    ''' A display that does not answer within a second is skipped for this round.
    ''' </summary>
    Private Sub SendToClientDisplay()
        ' Any connect or write error, including a refused connection surfacing as an exception
        ' from Wait, is swallowed so the polling loop continues.
        If Not mpInfor.ClientDisplayIsEnable Then Return
        Try
            Using client As New TcpClient()
                If client.ConnectAsync(mpInfor.IPAddressOfClientDisplay, CInt(mpInfor.PortOfClientDisplay)).Wait(1000) Then
                    ' Only the sensor list is sent, without the monitor point's ID or name,
                    ' serialized from the live object each round.
                    Dim bytes = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(dataofMonitorPoint.DataOfSensors))
                    client.GetStream().Write(bytes, 0, bytes.Length)
                End If
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' 软件状态
    ''' </summary>
    ''' <returns></returns>
    Public Property State As Enums.SoftState
        Get
            Return _State
        End Get
        Set(value As Enums.SoftState)
            ' Raises OnStateChanged on every assignment, even when the value is unchanged, on
            ' whichever thread sets it: the caller's, or the polling task's when it stops after an
            ' error.
            _State = value
            RaiseEvent OnStateChanged(ID, value)  '触发"软件状态改变"事件
        End Set
    End Property

    ''' <summary>
    ''' 串口服务器ID
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ID As String
        Get
            Return _ID
        End Get
    End Property

    ''' <summary>
    ''' Raised from the polling task's thread every round, whether connected or not, so handlers
    ''' that touch WPF controls must dispatch to the UI thread.
    ''' </summary>
    Public Event OnMonitorPointDataChanged(ByVal data As MonitorPoint.DataOfMonitorPoint)
    Public Event OnStateChanged(ByVal ServerID As String, ByVal RunState As Enums.SoftState)
End Class
