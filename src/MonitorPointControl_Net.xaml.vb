' Shows one monitor point as a grid of sensor readings that a TCP client keeps up to date. The
' constructor runs a chain of background tasks: it waits for the server address to answer, then
' waits for SQL, then loads the monitor point's settings and builds one SensorGroupControl per
' sensor category. Next it fits the font sizes and opens a TCP listener on the point's display
' address and port. Each accepted client sends JSON arrays of DataOfSensor, and these are pushed
' on the UI thread into the SensorControl whose element name matches each ID. A one-second
' DispatcherTimer blinks values drawn in the out-of-range color, and a double-click opens a modal
' DataReport.
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Threading.Thread
Imports System.Text
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Controls
Imports CalleTro.Common.SQLHelper
Imports CalleTro.DigitalFactory.iPCP.DataBaseModules.SQLDataBase
Imports CalleTro.DigitalFactory.iPCP.SensorDeviceModels.SensorDevice
Imports CalleTro.Common.TextHelper
Imports CalleTro.Common.NetworkHelper
Imports CalleTro.DigitalFactory.iPCP.SensorDeviceModels
Imports CalleTro.DigitalFactory.iPCP.MonitorPointModels.MonitorPoint
Imports CalleTro.DigitalFactory.iPCP.Colors
Imports Panuon.UI.Silver
Imports System.Windows.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports Newtonsoft.Json
Imports System.ComponentModel

''' <summary>
''' The control's contents are built by the constructor's background chain, not at load, so until
''' that chain finishes mMPInfor and dBInfor stay Nothing and the grid is empty.
''' </summary>
Public Class MonitorPointControl_Net
    ''' <summary>
    ''' Height is the sum of every sensor group's minimum height plus the name border's MinHeight;
    ''' width is taken from the last group only. Both are set in AddMonitorPoint.
    ''' </summary>
    Private _mMinSize As SizeF
    ''' <summary>
    ''' Assigned on the background task from getMonitorPointInfor; it is Nothing if the database
    ''' read failed, and OpenChart then does nothing.
    ''' </summary>
    Friend ReadOnly Property mMPInfor As MonitorPointInforX
    Friend ReadOnly Property dBInfor As DataBaseInfor

    ''' <summary>
    ''' InitializeComponent runs on the caller's thread, then the constructor returns at once. Each
    ''' ContinueWith starts only after the previous task ends, so the SQL check begins once the
    ''' server address answers and loading begins once SQL connects. Both waits poll every 5 seconds
    ''' with no limit and show status text through Dispatcher.Invoke, because they run off the UI
    ''' thread.
    ''' </summary>
    Public Sub New(ByVal dataBaseInfor As DataBaseInfor, ByVal MonitorPointID As String)
        Me.InitializeComponent()
        Task.Factory.StartNew(Sub()
                                  While Not IsNetworkConnect(dataBaseInfor.IPaddress)
                                      Me.Dispatcher.Invoke(Sub() tb_MonitorPointName.Text = "正在连接服务器...")
                                      System.Threading.Thread.Sleep(5000)
                                  End While
                              End Sub).ContinueWith(Sub()
                                                        While Not IsConnectSQL(getSQLConnectCommand(dataBaseInfor))
                                                            Me.Dispatcher.Invoke(Sub() tb_MonitorPointName.Text = "正在连接数据库...")
                                                            System.Threading.Thread.Sleep(5000)
                                                        End While
                                                    End Sub).ContinueWith(Sub()
                                                                              ' dBInfor is kept because OpenChart reads it back
                                                                              ' through the sender to build the report's
                                                                              ' connection string.
                                                                              Me._dBInfor = dataBaseInfor
                                                                              Dim MPInfor = Me.getMonitorPointInfor(dataBaseInfor, MonitorPointID)
                                                                              Me._mMPInfor = MPInfor
                                                                              ' AddMonitorPoint must run before ChangeFontSize,
                                                                              ' because the font sizing reads the rows and
                                                                              ' children it creates and the layout pass it forces.
                                                                              Me.AddMonitorPoint(MPInfor)
                                                                              ' The blink timer only acts on the sensors list,
                                                                              ' which AddMonitorPoint has just filled.
                                                                              Me.Tick_Start()
                                                                              ' The handler is attached only after loading, so a
                                                                              ' double-click during the connection waits opens
                                                                              ' nothing.
                                                                              AddHandler Me.MouseDoubleClick, AddressOf Me.OpenChart
                                                                              Me.ChangeFontSize(MPInfor)
                                                                              ' The listener address and port come from the
                                                                              ' monitor point's own settings; the port is
                                                                              ' converted with CInt.
                                                                              Me.TcpServerInit(MPInfor.IPAddressOfClientDisplay, CInt(MPInfor.PortOfClientDisplay))
                                                                          End Sub)
    End Sub
    ''' <summary>
    ''' Stops the blink timer and closes the listener. Closing makes a blocked Accept throw, which
    ''' ends the accept loop through its empty catch. Any exception here is swallowed so unloading
    ''' never fails. The theme table is a shared MessageBoxX dictionary, so clearing it affects
    ''' every instance.
    ''' </summary>
    Private Sub UserControl_Unloaded(sender As Object, e As RoutedEventArgs)
        Try
            MessageBoxX.MessageBoxXConfigurations.Clear()
            Me.Tick_Stop()
            If Me.tcpServer IsNot Nothing Then
                Me.tcpServer.Close()
                Me.tcpServer.Dispose()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Clears the shared MessageBoxX table and registers four themes by key. Right after Clear the
    ''' ContainsKey checks always pass, but they stop Add from throwing on a duplicate key if
    ''' another instance registers the same names first.
    ''' </summary>
    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)
        MessageBoxX.MessageBoxXConfigurations.Clear()
        If Not MessageBoxX.MessageBoxXConfigurations.ContainsKey("WarningTheme") Then
            MessageBoxX.MessageBoxXConfigurations.Add("WarningTheme",
                                          New Panuon.UI.Silver.Core.MessageBoxXConfigurations With {
                                            .MessageBoxIcon = Panuon.UI.Silver.MessageBoxIcon.Warning,
                                            .ShowInTaskbar = False})
        End If
        If Not MessageBoxX.MessageBoxXConfigurations.ContainsKey("ErrorTheme") Then
            MessageBoxX.MessageBoxXConfigurations.Add("ErrorTheme",
                                           New Panuon.UI.Silver.Core.MessageBoxXConfigurations With {
                                            .MessageBoxIcon = Panuon.UI.Silver.MessageBoxIcon.Error,
                                            .ShowInTaskbar = False})
        End If
        If Not MessageBoxX.MessageBoxXConfigurations.ContainsKey("SuccessTheme") Then
            MessageBoxX.MessageBoxXConfigurations.Add("SuccessTheme",
                                           New Panuon.UI.Silver.Core.MessageBoxXConfigurations With {
                                             .MessageBoxIcon = Panuon.UI.Silver.MessageBoxIcon.Success,
                                             .ShowInTaskbar = False})
        End If
        If Not MessageBoxX.MessageBoxXConfigurations.ContainsKey("InfoTheme") Then
            MessageBoxX.MessageBoxXConfigurations.Add("InfoTheme",
                                           New Panuon.UI.Silver.Core.MessageBoxXConfigurations With {
                                             .MessageBoxIcon = Panuon.UI.Silver.MessageBoxIcon.Info,
                                             .ShowInTaskbar = False})
        End If

    End Sub
    ''' <summary>
    ''' Called from the background task, so all work goes through Dispatcher.Invoke. Every size
    ''' comes from laid-out ActualHeight and ActualWidth. Where a value is still 0, the method keeps
    ''' the old size or returns early. With no settings or no sensor devices, nothing changes.
    ''' </summary>
    Private Sub ChangeFontSize(ByVal mMonitorPointInfor As MonitorPointInforX)
        If mMonitorPointInfor Is Nothing Then
            Exit Sub
        End If
        Me.Dispatcher.Invoke(Sub()
                                 If mMonitorPointInfor.SensorDeviceList.Count > 0 Then
                                     ' The name starts at half the border height: a border 60 high
                                     ' gives 30. A height of 0, meaning no layout yet, keeps the
                                     ' current size. FontResize then adjusts the size against the
                                     ' border's full size.
                                     Me.tb_MonitorPointName.FontSize = If(Me.bd_MonitorPoint.ActualHeight / 2 = 0, Me.tb_MonitorPointName.FontSize, Me.bd_MonitorPoint.ActualHeight / 2)
                                     Dim mSize = New SizeF With {.Height = Me.bd_MonitorPoint.ActualHeight, .Width = Me.bd_MonitorPoint.ActualWidth}
                                     Dim mFontsize = FontResize(mSize, Me.tb_MonitorPointName.Text, New Font(Me.tb_MonitorPointName.FontFamily.ToString, CSng(Me.tb_MonitorPointName.FontSize)))
                                     Me.tb_MonitorPointName.FontSize = mFontsize
                                     ' One unit is the group grid height divided by the total
                                     ' number of sensor devices, so a group of n sensors gets n
                                     ' units. For example, 300 high with 6 devices gives 50 per
                                     ' sensor, and a group of 2 gets a row of 100.
                                     Dim mGroupRowHeight = Me.grid_SensorsGroup.ActualHeight / mMonitorPointInfor.SensorDeviceList.Count
                                     If mGroupRowHeight > 0 Then
                                         ' Row index and child index are used together. This works
                                         ' because AddMonitorPoint adds one group per row, in row
                                         ' order.
                                         For item = 0 To Me.grid_SensorsGroup.RowDefinitions.Count - 1
                                             Dim sensorGroup = TryCast(Me.grid_SensorsGroup.Children.Item(item), SensorGroupControl)
                                             If sensorGroup IsNot Nothing Then
                                                 Me.grid_SensorsGroup.RowDefinitions.Item(item).Height = New GridLength(mGroupRowHeight * sensorGroup.mSensorsInfor.Count)
                                                 Dim gridSensors = TryCast(sensorGroup.FindName("grid_Sensors"), Grid)
                                                 ' Inside a group, each sensor row gets one unit, so
                                                 ' the group's rows add up to its own row height.
                                                 For fItem = 0 To gridSensors.RowDefinitions.Count - 1
                                                     Dim sensorItem = TryCast(gridSensors.Children.Item(fItem), SensorControl)
                                                     If sensorItem IsNot Nothing Then
                                                         gridSensors.RowDefinitions.Item(fItem).Height = New GridLength(mGroupRowHeight)
                                                     End If
                                                 Next
                                             End If
                                         Next
                                     End If
                                     ' Category labels start at width / 2.5, for example 40 wide
                                     ' gives 16. When the border is taller than wide, the text is
                                     ' made vertical and the size becomes width / 2, which is 20.
                                     ' Each label is fitted with FontResize, then every label gets
                                     ' the smallest result so all of them match.
                                     Dim fontSizes As New List(Of Double)
                                     For item = 0 To Me.grid_SensorsGroup.Children.Count - 1
                                         Dim sensorGroup = DirectCast(Me.grid_SensorsGroup.Children.Item(item), SensorGroupControl)
                                         Dim tb_SensorGroupName = TryCast(sensorGroup.FindName("tb_SensorCategory"), TextBlock)
                                         Dim bd_SensorGroupName = TryCast(sensorGroup.FindName("bd_SensorCategory"), Border)
                                         ' One unlaid-out border stops the whole method, leaving
                                         ' every label at its earlier size.
                                         If bd_SensorGroupName.ActualHeight = 0 Then Exit Sub
                                         tb_SensorGroupName.FontSize = bd_SensorGroupName.ActualWidth / 2.5
                                         If bd_SensorGroupName.ActualWidth < bd_SensorGroupName.ActualHeight Then
                                             tb_SensorGroupName.Text = HorizontalTextToVerticalText(sensorGroup.mSensorCategory)
                                             tb_SensorGroupName.FontSize = bd_SensorGroupName.ActualWidth / 2
                                         End If
                                         mSize = New SizeF With {.Height = bd_SensorGroupName.ActualHeight, .Width = bd_SensorGroupName.ActualWidth}
                                         Dim categoryFontSize = FontResize(mSize, tb_SensorGroupName.Text, New Font(tb_SensorGroupName.FontFamily.ToString, CSng(tb_SensorGroupName.FontSize)))
                                         fontSizes.Add(categoryFontSize)
                                     Next
                                     ' SensorDeviceList.Count > 0 guarantees at least one category
                                     ' and therefore one group, so fontSizes is never empty here
                                     ' and Min does not throw.
                                     Dim MinSize = fontSizes.Min
                                     For item = 0 To Me.grid_SensorsGroup.Children.Count - 1
                                         Dim sensorGroup = DirectCast(Me.grid_SensorsGroup.Children.Item(item), SensorGroupControl)
                                         Dim tb_SensorGroupName = TryCast(sensorGroup.FindName("tb_SensorCategory"), TextBlock)
                                         tb_SensorGroupName.FontSize = MinSize
                                     Next
                                 End If
                             End Sub)
    End Sub
    ''' <summary>
    ''' Opens a connection, reads the settings for the given ID through getSettingsFromSQL, and
    ''' closes the connection. If no connection is returned, it shows a failure text and returns
    ''' Nothing, which AddMonitorPoint and ChangeFontSize both treat as no data.
    ''' </summary>
    Private Function getMonitorPointInfor(ByVal mDataBaseInfor As DataBaseInfor, ByVal MonitorPointID As String) As MonitorPointInforX
        Dim mConnection = ConnectSQL(getSQLConnectCommand(mDataBaseInfor))
        If mConnection IsNot Nothing Then
            Dim monitorPointInfor = getSettingsFromSQL(mConnection, mDataBaseInfor.DataBaseName, MonitorPointID)
            closeSQL(mConnection)
            Return monitorPointInfor
        Else
            Me.Dispatcher.Invoke(Sub() Me.tb_MonitorPointName.Text = "数据库链接失败！")
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Builds the grid on the UI thread. It creates one row and one SensorGroupControl per distinct
    ''' category, each given that category's devices. It then walks the SensorControls inside each
    ''' group to collect them into sensors and to give each one a title color.
    ''' </summary>
    Private Sub AddMonitorPoint(ByVal mMonitorPointInfor As MonitorPointInforX)
        Me.Dispatcher.Invoke(Sub()
                                 If mMonitorPointInfor Is Nothing Then
                                     Me.tb_MonitorPointName.Text = "获取检测点信息失败！"
                                     Exit Sub
                                 Else
                                     Me.tb_MonitorPointName.Text = mMonitorPointInfor.Name
                                     ' Devices A:Temp, B:Humid and C:Temp give two categories,
                                     ' Temp and Humid, so one group holds A and C and the other
                                     ' holds B.
                                     Dim sensorCategoryList = Me.getSensorCategoryList(mMonitorPointInfor)
                                     ' SensorDeviceListGroup sets only how many groups the next
                                     ' loop creates; each group's device list is read again with
                                     ' getSensorGroup.
                                     Dim SensorDeviceListGroup As New List(Of List(Of SensorDeviceInfor))
                                     For item As Integer = 0 To sensorCategoryList.Count - 1
                                         SensorDeviceListGroup.Add(Me.getSensorGroup(mMonitorPointInfor, sensorCategoryList.Item(item)))
                                     Next
                                     ' Only the children are cleared. Row definitions stay, and
                                     ' addGrid appends to whatever rows already exist.
                                     Me.grid_SensorsGroup.Children.Clear()
                                     Me.addGrid(Me.grid_SensorsGroup, 1, sensorCategoryList.Count)
                                     Dim mMinSize = New SizeF()
                                     For item = 0 To SensorDeviceListGroup.Count - 1
                                         Dim sensorGroup = New SensorGroupControl
                                         Me.grid_SensorsGroup.Children.Add(sensorGroup)
                                         ' Setting row = item keeps child order equal to row
                                         ' order, which ChangeFontSize relies on when it pairs
                                         ' rows with children by index.
                                         Grid.SetRow(sensorGroup, item)
                                         sensorGroup.mSensorCategory = sensorCategoryList.Item(item)
                                         sensorGroup.mSensorsInfor = getSensorGroup(mMonitorPointInfor, sensorCategoryList.Item(item))
                                         ' Heights add up across groups, while the width is
                                         ' overwritten on each pass, so the last group's width is
                                         ' the one kept.
                                         mMinSize.Height = mMinSize.Height + sensorGroup.mMinSize.Height
                                         mMinSize.Width = sensorGroup.mMinSize.Width
                                     Next
                                     Dim colorNumber = 0
                                     Dim grid_SensorsGroup = TryCast(Me.FindName("grid_SensorsGroup"), Grid)
                                     For item = 0 To grid_SensorsGroup.Children.Count - 1
                                         Dim sensorGroup = DirectCast(grid_SensorsGroup.Children.Item(item), SensorGroupControl)
                                         Dim gridSensors = TryCast(sensorGroup.FindName("grid_Sensors"), Grid)
                                         ' Each child of a group's sensor grid is cast with
                                         ' TryCast and added to sensors. Colors cycle through
                                         ' LightColors.ColorArray: with 4 colors, the fifth sensor
                                         ' gets index 0 again.
                                         For fItem = 0 To gridSensors.Children.Count - 1
                                             Dim sensorItem = TryCast(gridSensors.Children.Item(fItem), SensorControl)
                                             Me.sensors.Add(sensorItem)
                                             If colorNumber > LightColors.ColorArray.Count - 1 Then
                                                 colorNumber = 0
                                             End If
                                             sensorItem.mTitleBackgroundColor = LightColors.ColorArray(colorNumber)
                                             colorNumber = colorNumber + 1
                                         Next
                                     Next
                                     Me._mMinSize.Height = CSng(mMinSize.Height + Me.bd_MonitorPoint.MinHeight)
                                     Me._mMinSize.Width = mMinSize.Width
                                     ' Forces a layout pass so ActualHeight and ActualWidth hold
                                     ' real values when ChangeFontSize runs next in the
                                     ' constructor chain.
                                     Me.UpdateLayout()
                                 End If
                             End Sub)
    End Sub
    ''' <summary>
    ''' Filled once in AddMonitorPoint; the blink timer walks it every second.
    ''' </summary>
    Private sensors As New List(Of SensorControl)
    ''' <summary>
    ''' Filters the device list by exact category match and keeps device order. An unknown category
    ''' gives an empty list.
    ''' </summary>
    Public Function getSensorGroup(ByVal monitorPointInfor As MonitorPointInforX, ByVal Category As String) As List(Of SensorDeviceInfor)
        Dim SensorDeviceInforList As New List(Of SensorDeviceInfor)
        For item As Integer = 0 To monitorPointInfor.SensorDeviceList.Count - 1
            Dim deviceInfor = monitorPointInfor.SensorDeviceList.Item(item)
            If deviceInfor.Category = Category Then
                SensorDeviceInforList.Add(deviceInfor)
            End If
        Next
        Return SensorDeviceInforList
    End Function

    ''' <summary>
    ''' Distinct compares the strings with the default equality, which is case-sensitive, so "Temp"
    ''' and "temp" become separate groups.
    ''' </summary>
    Private Function getSensorCategoryList(ByVal monitorPointInfor As MonitorPointInforX) As List(Of String)
        Dim categoryList As New List(Of String)
        For item As Integer = 0 To monitorPointInfor.SensorDeviceList.Count - 1
            Dim Category = monitorPointInfor.SensorDeviceList.Item(item).Category
            categoryList.Add(Category)
        Next
        Return categoryList.Distinct.ToList
    End Function
    ''' <summary>
    ''' Appends column and row definitions without removing any. AddMonitorPoint calls it with 1
    ''' column and one row per category.
    ''' </summary>
    Private Sub addGrid(ByRef targetGrid As Grid, ColumnGridNum As Integer, RowGridNum As Integer)
        For item = 1 To ColumnGridNum
            targetGrid.ColumnDefinitions.Add(New ColumnDefinition())
        Next
        For item = 1 To RowGridNum
            targetGrid.RowDefinitions.Add(New RowDefinition())
        Next
    End Sub
    ''' <summary>
    ''' Called from the receive task. BeginInvoke queues the update on the UI thread and returns at
    ''' once, so the reader goes on reading. Each entry is matched to a SensorControl by ID, and
    ''' entries with no match are skipped. The control gets a new DataOfSensor holding the listed
    ''' fields.
    ''' </summary>
    Private Sub OnmMonitorPointDataChanged(sensorsData As List(Of DataOfSensor))
        Me.Dispatcher.BeginInvoke(Sub()
                                      For item = 0 To sensorsData.Count - 1
                                          Dim sensorItem = Me.getSensorControl(Me.grid_SensorsGroup, sensorsData.Item(item).ID)
                                          If sensorItem Is Nothing Then
                                              Continue For
                                          End If
                                          Dim mDataOfSensor As New DataOfSensor With {
                                              .ID = sensorsData.Item(item).ID,
                                              .ConnectStateOfDevice = sensorsData.Item(item).ConnectStateOfDevice,
                                              .DataOfDec = sensorsData.Item(item).DataOfDec,
                                              .DataOfHex = sensorsData.Item(item).DataOfHex,
                                              .Index = sensorsData.Item(item).Index,
                                              .Name = sensorsData.Item(item).Name,
                                              .Unit = sensorsData.Item(item).Unit}
                                          sensorItem.mDataOfSensor = mDataOfSensor
                                      Next
                                  End Sub)
    End Sub

    ''' <summary>
    ''' Looks through the container's direct visual children and calls FindName(ID) on each one,
    ''' late-bound through Object. A SensorControl is found only if it is registered under that ID
    ''' in a child's name scope. The method returns the first match, or Nothing if there is none.
    ''' </summary>
    Private Function getSensorControl(ByVal container As Object, ByVal ID As String) As SensorControl
        Dim count = Media.VisualTreeHelper.GetChildrenCount(TryCast(container, DependencyObject))
        For item = 0 To count - 1
            Dim sensorGroup As Object = Media.VisualTreeHelper.GetChild(TryCast(container, DependencyObject), item)
            Dim element = sensorGroup.FindName(ID)
            If TypeOf element Is SensorControl Then
                Return TryCast(element, SensorControl)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' The sender is this control, because the handler is attached to its own MouseDoubleClick.
    ''' ShowDialog blocks until the report window closes.
    ''' </summary>
    Private Sub OpenChart(sender As Object, e As Input.MouseButtonEventArgs)
        Dim monitorPointControl = TryCast(sender, MonitorPointControl_Net)
        If monitorPointControl.mMPInfor Is Nothing Then Exit Sub
        Dim dataReportWindow = New DataReport(getSQLConnectCommand(monitorPointControl.dBInfor), monitorPointControl.mMPInfor)
        dataReportWindow.ShowDialog()
    End Sub
    ''' <summary>
    ''' Each instance of this control has its own listener on its monitor point's display address
    ''' and port, and its own timer.
    ''' </summary>
    Private tcpServer As Socket
    ''' <summary>
    ''' Created once per control. While tcpServer is Nothing, each tick tries to bind again.
    ''' </summary>
    Private heartTimer As Timer
    ''' <summary>
    ''' If a listener already exists, it is closed and cleared, and the method calls itself once to
    ''' reach the Else branch. The new socket binds ip:port with a backlog of 100 and accepts on a
    ''' long-running task. Each client is handed to ReceiveMessage, which reads on its own task, so
    ''' accepting does not wait for a client.
    ''' </summary>
    Private Sub TcpServerInit(ByVal ip As String, ByVal port As Integer)
        If Me.tcpServer IsNot Nothing Then
            Me.tcpServer.Close()
            Me.tcpServer.Dispose()
            Me.tcpServer = Nothing
            Me.TcpServerInit(ip, port)
        Else
            If Me.tcpServer Is Nothing Then
                Try
                    Me.tcpServer = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    Me.tcpServer.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 15000)
                    ' IPAddress.Parse throws on a malformed address, and Bind throws if the port
                    ' is taken. Both go to the catch below.
                    Dim endPoint As New IPEndPoint(IPAddress.Parse(ip), port)
                    Me.tcpServer.Bind(endPoint)
                    Me.tcpServer.Listen(100)
                    If Me.tcpServer IsNot Nothing Then
                        Console.WriteLine("server is initing ...")
                        Task.Factory.StartNew(
                            Sub()
                                Try
                                    Dim client As Socket
                                    ' Accept blocks, so the loop really ends when Accept throws,
                                    ' for example after Close in UserControl_Unloaded or during a
                                    ' rebuild. The empty catch then ends the task quietly.
                                    While Me.tcpServer IsNot Nothing
                                        client = Me.tcpServer.Accept
                                        Console.WriteLine(String.Format("client:{0} online!", client.RemoteEndPoint))
                                        '进入处理数据函数
                                        Me.ReceiveMessage(client)
                                    End While
                                Catch ex As Exception

                                End Try

                            End Sub, TaskCreationOptions.LongRunning)
                        ' On a rebuild the timer already exists. It is reset to fire now and then
                        ' every 5 s, and that first tick only logs because tcpServer is set.
                        If Me.heartTimer IsNot Nothing Then
                            Console.WriteLine("heart timer is restarting ...")
                            Me.heartTimer.Change(0, 5000)
                        End If
                    End If
                Catch ex As Exception
                    ' A listener that failed to bind is dropped, so the heart timer binds again.
                    Console.WriteLine(String.Format("server init failed: {0}", ex.Message))
                    Me.tcpServer.Close()
                    Me.tcpServer = Nothing
                End Try
            End If
            ' Made only on the first call. It runs on a thread-pool thread, first after 1 s and
            ' then every 5 s, so a failed bind is retried every 5 seconds until it succeeds.
            If Me.heartTimer Is Nothing Then
                Console.WriteLine("heart timer is initing ...")
                Me.heartTimer = New Timer(Sub(o)
                                              If Me.tcpServer Is Nothing Then
                                                  Me.TcpServerInit(ip, port)
                                                  Exit Sub
                                              Else
                                                  Console.WriteLine("server is working ...")
                                              End If

                                          End Sub, Nothing, 1000, 5000)
            End If
        End If
    End Sub

    ''' <summary>
    ''' 接收客户端发来的信息，客户端使用 Send 函数发送的所有信息都会在这里接收
    ''' </summary>
    ''' <param name="client">客户端连接</param>
    Private Sub ReceiveMessage(ByVal client As Socket)
        ' The connection is read as a sequence of JSON arrays of DataOfSensor, each parsed once it
        ' is whole, however the sends are split or joined across reads. Text that does not parse
        ' goes to the general catch and closes the connection.
        Task.Factory.StartNew(Sub()
                                  ' SupportMultipleContent lets the reader continue past the first
                                  ' top-level value, so several arrays sent on one connection are
                                  ' read one after another. Bytes are decoded as UTF-8 from a
                                  ' NetworkStream over the client socket.
                                  Dim reader As New JsonTextReader(New IO.StreamReader(New NetworkStream(client), Encoding.UTF8)) With {.SupportMultipleContent = True}
                                  While True
                                      Try
                                          ' False at the end of the stream: the peer closed the
                                          ' connection, so the task closes it without calling Shutdown.
                                          If reader.Read() Then
                                              ' Read has moved onto the array's start token, and
                                              ' Deserialize consumes up to the matching end:
                                              ' [{...},{...}] yields a list of two.
                                              Dim dataOfSensors = JsonSerializer.CreateDefault().Deserialize(Of List(Of DataOfSensor))(reader)
                                              Console.WriteLine(String.Format("receive data: {0} sensors", dataOfSensors.Count))
                                              ' The UI update is only queued, so the next Read can
                                              ' start before it runs.
                                              Me.OnmMonitorPointDataChanged(dataOfSensors)
                                          Else
                                              '也可用 client.Connected 来判断，这样方便一点
                                              Console.WriteLine(String.Format("client:{0} offline!", client.RemoteEndPoint))
                                              client.Close()
                                              Return
                                          End If
                                      Catch ex As SocketException
                                          '针对 Socket 操作中发生的错误：.ErrorCode 获取错误代码。这与 Windows Sockets 2 的错误代码对应。
                                          Console.WriteLine(String.Format("socket exception: {0} ", ex.Message))
                                          ' 禁用 Socket 上的发送和接收（连接已断开时不必）
                                          If client.Connected Then client.Shutdown(SocketShutdown.Both)
                                          ' 关闭 Socket 连接并释放所有有关资源
                                          client.Close()
                                          Return
                                      Catch ex As Exception '接收过程中发生异常，应关闭 Socket 连接
                                          '除 Sockets 外的操作错误
                                          Console.WriteLine(String.Format("exception: {0} ", ex.Message))
                                          ' 禁用 Socket 上的发送和接收（连接已断开时不必）
                                          If client.Connected Then client.Shutdown(SocketShutdown.Both)
                                          ' 关闭 Socket 连接并释放所有有关资源
                                          client.Close()
                                          Return
                                      End Try
                                  End While
                              End Sub)
    End Sub

    ''' <summary>
    ''' Created with the control, so it uses the constructing thread's dispatcher and Tick runs on
    ''' that thread.
    ''' </summary>
    Private SensorData_timer As DispatcherTimer = New DispatcherTimer
    ''' <summary>
    ''' Removing the handler lets a later Tick_Start add it again without attaching it twice.
    ''' </summary>
    Private Sub Tick_Stop()
        ' 停用方法
        Me.SensorData_timer.Stop() ' 停止计时器
        RemoveHandler Me.SensorData_timer.Tick, AddressOf SensorData_Tick ' Tick 计时器事件
    End Sub
    ''' <summary>
    ''' Each call adds the handler again, so calling it twice without Tick_Stop in between would run
    ''' SensorData_Tick twice per second.
    ''' </summary>
    Private Sub Tick_Start()
        ' 启用方法
        AddHandler Me.SensorData_timer.Tick, AddressOf SensorData_Tick
        Me.SensorData_timer.Interval = TimeSpan.FromSeconds(1) ' 设置时间间隔
        Me.SensorData_timer.Start() ' 开始计时器
    End Sub
    ''' <summary>
    ''' True means the next tick shows out-of-range values; False means it hides them.
    ''' </summary>
    Private bool_timer As Boolean = True ' 用于判断显示或隐藏
    ''' <summary>
    ''' Each tick flips bool_timer once, so an out-of-range value is shown for one second and hidden
    ''' for the next, a 2-second blink. Values in any other color are never touched. The match
    ''' compares brush ToString, which is the color's text, so any solid brush with the same color
    ''' matches, not only this instance.
    ''' </summary>
    Private Sub SensorData_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Me.Dispatcher.BeginInvoke(Sub()
                                      If Me.sensors.Count > 0 Then
                                          If Me.bool_timer Then
                                              For Each sensor In Me.sensors
                                                  sensor.Dispatcher.BeginInvoke(Sub()
                                                                                    If sensor.tb_SensorValue.Foreground.ToString = Me.OutRangeColor.ToString Then
                                                                                        sensor.tb_SensorValue.Visibility = Visibility.Visible
                                                                                    End If
                                                                                End Sub)

                                              Next
                                              Me.bool_timer = False
                                          Else
                                              For Each sensor In Me.sensors
                                                  sensor.Dispatcher.BeginInvoke(Sub()
                                                                                    If sensor.tb_SensorValue.Foreground.ToString = Me.OutRangeColor.ToString Then
                                                                                        sensor.tb_SensorValue.Visibility = Visibility.Hidden
                                                                                    End If
                                                                                End Sub)
                                              Next
                                              Me.bool_timer = True
                                          End If

                                      End If
                                  End Sub)

    End Sub

    Private ReadOnly InRangeColor As New System.Windows.Media.SolidColorBrush(System.Windows.Media.ColorConverter.ConvertFromString("#009600"))
    ''' <summary>
    ''' The brush whose color marks a value as out of range; the blink compares every sensor's value
    ''' foreground against it.
    ''' </summary>
    Private ReadOnly OutRangeColor As New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Red)
#Region "接口"
    Public Event udpServerReConnect(ByVal Port As Integer)
#End Region
End Class
