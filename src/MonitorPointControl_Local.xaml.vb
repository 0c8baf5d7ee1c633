' Shows live sensor readings for the first activated monitor point and, when that point has an LED
' board enabled, drives the board with images and rotating captions. The constructor calls
' Initialization, which loads the configuration, starts the two LED timers and creates the
' SerialServer. Once a background loop has reached the SQL server, the continuation builds the
' sensor grid, sizes the fonts and calls StartWork. Readings arrive through the server's data
' event, are queued onto the UI thread, pushed into each SensorControl and used to redraw the LED
' images. txtList, bottomText, iNext and txtIsEndOfUse are written by the data path and read or
' changed by the System.Timers callbacks, and unloading stops both timers and the server.
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports CalleTro.Common
Imports CalleTro.DigitalFactory.iPCP.MonitorPointModels
Imports Panuon.UI.Silver

Public Class MonitorPointControl_Local

    ''' <summary>
    ''' Minimum size worked out by AddMonitorPoint: the height is the sum of every group's minimum
    ''' height plus the name border's MinHeight, and the width is the last group's minimum width.
    ''' </summary>
    Private _mMinSize As Drawing.SizeF

    ''' <summary>
    ''' Set only by Initialization, from the first activated monitor point; it stays Nothing if none
    ''' is configured or loading throws before the assignment.
    ''' </summary>
    Private _mMPInfor As MonitorPoint.MonitorPointInforX
    ''' <summary>
    ''' 必填参数：监测点信息
    ''' </summary>
    Friend ReadOnly Property mMPInfor As MonitorPoint.MonitorPointInforX
        Get
            Return _mMPInfor
        End Get
    End Property

    ''' <summary>
    ''' Filled by Initialization through ReadDataBaseInfor, and only after a monitor point has been
    ''' found.
    ''' </summary>
    Dim _dBInfor As DataBaseModules.dataBaseInfor
    ''' <summary>
    ''' 基本参数：数据库基本信息
    ''' </summary>
    Friend ReadOnly Property dBInfor As DataBaseModules.dataBaseInfor
        Get
            Return _dBInfor
        End Get
    End Property

#Region "数据共享"
    ''' <summary>
    ''' Created in Initialization for the loaded point. Its data event feeds
    ''' sendDataToMonitorPointControls and its state event can stop the whole control; StartWork
    ''' starts it and StopWork stops it.
    ''' </summary>
    Private serialServer As SerialServer
#End Region

#Region "LED数据定义"
    ''' <summary>
    ''' 内部变量：LED显示信息推送定时器类
    ''' </summary>
    Dim mImageTimer As ImageTimer = New ImageTimer()
    ''' <summary>
    ''' A System.Timers.Timer that also carries everything timer_DataImage needs, so the Elapsed
    ''' handler reads the card, address and both images from its sender. IsNormal flips on each
    ''' successful tick, so the two images alternate.
    ''' </summary>
    Private Class ImageTimer
        Inherits System.Timers.Timer
        ''' <summary>
        ''' LED显示卡ID 
        ''' </summary>
        Public Property CardID As String
        ''' <summary>
        ''' 正常状态图片
        ''' </summary>
        Public Property normalImage As Drawing.Bitmap
        ''' <summary>
        ''' 超标状态图片
        ''' </summary>
        Public Property ExceedingImage As Drawing.Bitmap
        ''' <summary>
        ''' 是否处于正常状态
        ''' </summary>
        Public Property IsNormal As Boolean
        ''' <summary>
        ''' led显示卡IP
        ''' </summary>
        Public Property LedIpAddress As String

    End Class

    ''' <summary>
    ''' 内部变量：LED显示状态文本行数
    ''' </summary>
    Const LEDtxtRowCount As Integer = 3

    Private _mMonitorPointInfor As MonitorPoint.MonitorPointInforX
    Public Event udpServerReConnect(ByVal Port As Integer)
#End Region


#Region "ui相关元素定义"
    ''' <summary>
    ''' Caption lines for the bottom of the LED image. Initialization seeds the list from the
    ''' configured text, OnmMonitorPointDataChanged replaces it whole, and timer_bottomTextChanged
    ''' picks one entry per tick.
    ''' </summary>
    Private txtList As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Caption passed to DrawImage.DrawDataImage on the next redraw; it is chosen by
    ''' timer_bottomTextChanged on a timer thread.
    ''' </summary>
    Private bottomText As String
    ''' <summary>
    ''' Index of the current caption in txtList; it wraps to 0 once it reaches the list length.
    ''' </summary>
    Private iNext As Integer = 0
    ''' <summary>
    ''' Pixel width limit for one caption line, measured by SplitText.
    ''' </summary>
    Const fontLength As Integer = 105
    ''' <summary>
    ''' Caption rotation timer; its interval is DataSendCycleOfLEDDisplay seconds.
    ''' </summary>
    Private mtxtChange As Timers.Timer = New Timers.Timer
    ''' <summary>
    ''' Set after a data update has redrawn the LED images. The next caption tick then moves to the
    ''' following caption; without a redraw it keeps the current one, so every caption gets drawn at
    ''' least once.
    ''' </summary>
    Private txtIsEndOfUse As Boolean = False

#End Region

    Private Shared LockState As Object = New Object()

#Region "构造函数"
    ''' <summary>
    ''' 本地提供API：继承至MonitorPointAPI的构造函数
    ''' </summary>
    Public Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        If Initialization() = True Then
            ' The connection test runs on a background task. Each failed attempt shows the waiting
            ' text through the Dispatcher, then pauses 5 seconds on the task before retrying. The
            ' continuation runs only after a connection succeeds, and it runs off the UI thread,
            ' so AddMonitorPoint and ChangeFontSize go through the Dispatcher.
            Task.Factory.StartNew(Sub()
                                      ' The connection string is read once, so every retry tests
                                      ' the same settings.
                                      Dim sqlcmd As String = DataBaseModules.dataBaseInfor.getSQlConnectCMD()
                                      Do While (SQLHelper.IsConnectSQL(sqlcmd) = False)
                                          Me.Dispatcher.Invoke(New Action(Sub()
                                                                              tb_MonitorPointName.Text = "正在连接数据库..."
                                                                          End Sub))
                                          System.Threading.Thread.Sleep(5000)
                                      Loop
                                  End Sub).ContinueWith(Sub()
                                                            ' AddMonitorPoint must run before ChangeFontSize,
                                                            ' because ChangeFontSize sizes the rows and labels
                                                            ' of the groups that AddMonitorPoint creates.
                                                            AddMonitorPoint(_mMPInfor)
                                                            ' The double-click handler is attached only after a
                                                            ' connection succeeds, so the report window cannot
                                                            ' open before the database is reachable.
                                                            AddHandler Me.MouseDoubleClick, AddressOf OpenChart
                                                            ChangeFontSize(_mMPInfor)
                                                            ' Starts the serial server and the one-second UI
                                                            ' blink timer.
                                                            StartWork()
                                                        End Sub)
        Else
            ' Reached when Initialization returns False; any LED timers it had already started
            ' keep running.
            tb_MonitorPointName.Text = "系统初始化失败！"
        End If
    End Sub

    ''' <summary>
    ''' Both LED timers are stopped and their handlers detached before the server and UI timer are
    ''' stopped, so the timers raise no new ticks into the unloading control.
    ''' </summary>
    Private Sub UserControl_Unloaded(sender As Object, e As RoutedEventArgs)
        mImageTimer.Stop()
        RemoveHandler mImageTimer.Elapsed, AddressOf timer_DataImage

        mtxtChange.Stop()
        RemoveHandler mtxtChange.Elapsed, AddressOf timer_bottomTextChanged

        StopWork()
    End Sub

    ''' <summary>
    ''' Walks up the visual tree from the resized element until it finds a MonitorPointControl_Net,
    ''' then resizes fonts from that control's monitor point, but only once sensor groups exist. If
    ''' the walk reaches the root without a match, the access on con throws and the empty Catch ends
    ''' the handler.
    ''' </summary>
    Private Sub tb_MonitorPointName_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        Try
            Dim parent As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
            While parent IsNot Nothing AndAlso Not parent.GetType() Is GetType(MonitorPointControl_Net)
                parent = System.Windows.Media.VisualTreeHelper.GetParent(parent)
            End While
            Dim con As MonitorPointControl_Net = TryCast(parent, MonitorPointControl_Net)
            If con.mMPInfor IsNot Nothing Then
                ' IsNot compares references, not contents.
                If con.mMPInfor.Name IsNot String.Empty Then
                    If grid_SensorsGroup.Children.Count > 0 Then
                        ChangeFontSize(con.mMPInfor)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Fits the name text, the row heights and the category labels to the current layout. It runs
    ''' through Dispatcher.Invoke, so it can be called from the background continuation, and it
    ''' changes nothing when the point has no sensors.
    ''' </summary>
    Private Sub ChangeFontSize(ByVal mMonitorPointInfor As MonitorPoint.MonitorPointInforX)
        If mMonitorPointInfor Is Nothing Then
            Return
        End If
        Dispatcher.Invoke(Sub()
                              If mMonitorPointInfor.SensorDeviceList.Count > 0 Then
                                  ' The name font starts at half the border's height, or keeps its
                                  ' current size while the border is unmeasured; FontResize then
                                  ' fits it to the whole border. Example: a border 80 high starts
                                  ' the font at 40.
                                  Me.tb_MonitorPointName.FontSize = If(Me.bd_MonitorPoint.ActualHeight / 2 = 0, Me.tb_MonitorPointName.FontSize, Me.bd_MonitorPoint.ActualHeight / 2)
                                  Dim m_SizeF As New System.Drawing.SizeF()
                                  m_SizeF.Height = Me.bd_MonitorPoint.ActualHeight
                                  m_SizeF.Width = Me.bd_MonitorPoint.ActualWidth
                                  Using mFont As New System.Drawing.Font(Me.tb_MonitorPointName.FontFamily.ToString(), Me.tb_MonitorPointName.FontSize)
                                      Me.tb_MonitorPointName.FontSize = TextHelper.FontResize(m_SizeF, Me.tb_MonitorPointName.Text, mFont)
                                  End Using

                                  Dim mTitleHeight As Double
                                  ' Every sensor gets an equal share of the group grid's height.
                                  ' Example: a grid 300 high with 6 sensors gives 50 per sensor,
                                  ' so a group of 2 sensors gets a row 100 high.
                                  mTitleHeight = Me.grid_SensorsGroup.ActualHeight / mMonitorPointInfor.SensorDeviceList.Count
                                  If mTitleHeight > 0 Then
                                      ' Children are read by the same index as RowDefinitions,
                                      ' which relies on AddMonitorPoint adding one group per row
                                      ' in order.
                                      For n As Integer = 0 To Me.grid_SensorsGroup.RowDefinitions.Count - 1
                                          Dim g_SensorGroup As SensorGroupControl = TryCast(Me.grid_SensorsGroup.Children(n), SensorGroupControl)
                                          If g_SensorGroup IsNot Nothing Then
                                              Me.grid_SensorsGroup.RowDefinitions(n).Height = New GridLength(mTitleHeight * g_SensorGroup.mSensorsInfor.Count)
                                              Dim g_Sensors As Grid = TryCast(g_SensorGroup.FindName("grid_Sensors"), Grid)
                                              ' Inside a group, each sensor row gets the same
                                              ' per-sensor height, so group rows and sensor rows
                                              ' add up to the same total.
                                              For m As Integer = 0 To g_Sensors.RowDefinitions.Count - 1
                                                  Dim g_Sensor As SensorControl = TryCast(g_Sensors.Children(m), SensorControl)
                                                  If g_Sensor IsNot Nothing Then
                                                      g_Sensors.RowDefinitions(m).Height = New GridLength(mTitleHeight)
                                                  End If
                                              Next
                                          End If
                                      Next
                                  End If

                                  '调整SensorCategory字体大小
                                  Dim mList = New List(Of Double)
                                  ' Each category label is fitted on its own. A tall, narrow
                                  ' border switches the label to vertical text and a start size of
                                  ' width/2 instead of width/2.5. Example: a border 40 wide and
                                  ' 120 high starts at 20 rather than 16.
                                  For n As Integer = 0 To Me.grid_SensorsGroup.Children.Count - 1
                                      Dim m_SensorGroup As SensorGroupControl = Me.grid_SensorsGroup.Children(n)
                                      Dim m_SensorCategory As TextBlock = TryCast(m_SensorGroup.FindName("tb_SensorCategory"), TextBlock)
                                      Dim m_SensorCategoryBorder As Border = TryCast(m_SensorGroup.FindName("bd_SensorCategory"), Border)
                                      ' Return leaves the whole dispatched lambda, so while any
                                      ' category border is unmeasured no category font changes;
                                      ' the name and row sizes set above stay.
                                      If m_SensorCategoryBorder.ActualHeight = 0 Then
                                          Return
                                      End If
                                      m_SensorCategory.FontSize = m_SensorCategoryBorder.ActualWidth / 2.5
                                      If m_SensorCategoryBorder.ActualWidth < m_SensorCategoryBorder.ActualHeight Then
                                          m_SensorCategory.Text = TextHelper.HorizontalTextToVerticalText(m_SensorGroup.mSensorCategory)
                                          m_SensorCategory.FontSize = m_SensorCategoryBorder.ActualWidth / 2
                                      End If
                                      Dim m_SizeF_SensorCategory As New System.Drawing.SizeF()
                                      m_SizeF_SensorCategory.Height = m_SensorCategoryBorder.ActualHeight
                                      m_SizeF_SensorCategory.Width = m_SensorCategoryBorder.ActualWidth
                                      Using mFont As New System.Drawing.Font(m_SensorCategory.FontFamily.ToString(), m_SensorCategory.FontSize)
                                          mList.Add(TextHelper.FontResize(m_SizeF_SensorCategory, m_SensorCategory.Text, mFont))
                                      End Using
                                  Next

                                  ' Every label takes the smallest fitted size, so the label that
                                  ' needs the most shrinking sets the size for all groups.
                                  Dim mFontSize_SensorCategoryTemp = mList.Min
                                  For n As Integer = 0 To Me.grid_SensorsGroup.Children.Count - 1
                                      Dim m_SensorGroup As SensorGroupControl = Me.grid_SensorsGroup.Children(n)
                                      Dim m_SensorCategory As TextBlock = TryCast(m_SensorGroup.FindName("tb_SensorCategory"), TextBlock)
                                      m_SensorCategory.FontSize = mFontSize_SensorCategoryTemp
                                  Next
                              End If
                          End Sub)

    End Sub

    ''' <summary>
    ''' Resets Panuon's shared MessageBoxX theme table and registers warning, error, success and
    ''' info themes, then starts the serial server and the UI timer. Failures are logged under
    ''' 0x040001 and not rethrown.
    ''' </summary>
    Private Sub StartWork()
        Try
            ' MessageBoxXConfigurations is reached through the type, so Clear empties a table
            ' shared across the process, including entries added elsewhere.
            MessageBoxX.MessageBoxXConfigurations.Clear()
            If Not MessageBoxX.MessageBoxXConfigurations.ContainsKey("WarningTheme") Then
                MessageBoxX.MessageBoxXConfigurations.Add("WarningTheme", New Panuon.UI.Silver.Core.MessageBoxXConfigurations With {
                    .MessageBoxIcon = MessageBoxIcon.Warning,
                    .ShowInTaskbar = False
                })
            End If
            If Not MessageBoxX.MessageBoxXConfigurations.ContainsKey("ErrorTheme") Then
                MessageBoxX.MessageBoxXConfigurations.Add("ErrorTheme", New Panuon.UI.Silver.Core.MessageBoxXConfigurations With {
                    .MessageBoxIcon = MessageBoxIcon.Error,
                    .ShowInTaskbar = False
                })
            End If
            If Not MessageBoxX.MessageBoxXConfigurations.ContainsKey("SuccessTheme") Then
                MessageBoxX.MessageBoxXConfigurations.Add("SuccessTheme", New Panuon.UI.Silver.Core.MessageBoxXConfigurations With {
                    .MessageBoxIcon = MessageBoxIcon.Success,
                    .ShowInTaskbar = False
                })
            End If
            If Not MessageBoxX.MessageBoxXConfigurations.ContainsKey("InfoTheme") Then
                MessageBoxX.MessageBoxXConfigurations.Add("InfoTheme", New Panuon.UI.Silver.Core.MessageBoxXConfigurations With {
                    .MessageBoxIcon = MessageBoxIcon.Info,
                    .ShowInTaskbar = False
                })
            End If

            ' The data handler was attached in Initialization, so readings reach the control from
            ' the first one the server raises.
            serialServer.StartRun()
            ' start ui update timer
            Tick_Start()


        Catch ex As Exception
            Log.ErrorLog.WriteErrorLog("0x040001", ex.Message & ex.StackTrace, "DigitalFactory")
        End Try
    End Sub

    ''' <summary>
    ''' Clears the message box themes, detaches from the state event, stops the server, detaches the
    ''' data handler and stops the UI timer. Because the state handler is removed first, a stop
    ''' notification raised during StopRun cannot call back into StopWork.
    ''' </summary>
    Private Sub StopWork()
        Try
            MessageBoxX.MessageBoxXConfigurations.Clear()
            RemoveHandler serialServer.OnStateChanged, AddressOf StopWork
            serialServer.StopRun()
            RemoveHandler serialServer.OnMonitorPointDataChanged, AddressOf sendDataToMonitorPointControls

            '停止定时器
            Tick_Stop()
        Catch ex As Exception
            Log.ErrorLog.WriteErrorLog("0x040001", ex.Message & ex.StackTrace, "DigitalFactory")
        End Try
    End Sub
    ''' <summary>
    ''' Matches the server's state event signature; any state other than IsStop is ignored.
    ''' </summary>
    Private Sub StopWork(ByVal ServerID As String, ByVal state As Enums.SoftState)
        If state = Enums.SoftState.IsStop Then
            StopWork()
        End If
    End Sub

    ''' <summary>
    ''' Loads the first activated monitor point, starts the LED timers when it has a board, reads
    ''' the database info, then creates and initializes the serial server. Returns False when no
    ''' point is configured, when init fails or when any step throws; an exception here is not
    ''' logged.
    ''' </summary>
    Private Function Initialization() As Boolean
        Dim result As Boolean
        Try
            Dim listMP = MonitorStation.getActivatedMonitorPoints()
            If listMP.Count > 0 Then
                _mMPInfor = listMP.Item(0)
                If _mMPInfor.LEDDisplayIsEnable Then
                    ' IsNot compares references, so this test passes for any string object other
                    ' than String.Empty itself.
                    If _mMPInfor.TextOfLEDDisplay IsNot String.Empty Then
                        ' Captions are separated by "/": "A/B/C" gives three captions, and "A"
                        ' becomes the first bottom text.
                        txtList = _mMPInfor.TextOfLEDDisplay.Split("/").ToList
                        If txtList.Count > 0 Then
                            bottomText = txtList(0)
                        End If
                    End If

                    AddHandler mImageTimer.Elapsed, AddressOf timer_DataImage
                    ' The image timer ticks every second, so each image stays on the board for one
                    ' second before the other is sent.
                    mImageTimer.Interval = 1000
                    ' With IsNormal False, the first tick sends the normal image.
                    mImageTimer.IsNormal = False
                    ' Stored as text; timer_DataImage turns it back into a number with CInt before
                    ' sending.
                    mImageTimer.CardID = CStr(_mMPInfor.LEDDisplayCardID)
                    mImageTimer.LedIpAddress = _mMPInfor.IPAddressOfLEDDisplay
                    mImageTimer.Start()

                    AddHandler mtxtChange.Elapsed, AddressOf timer_bottomTextChanged
                    ' The cycle is in seconds: 5 gives 5000 ms. A cycle of 0 gives an interval
                    ' System.Timers.Timer rejects, and the resulting exception makes
                    ' Initialization return False.
                    mtxtChange.Interval = _mMPInfor.DataSendCycleOfLEDDisplay * 1000
                    mtxtChange.Start()
                End If
            Else
                ' The constructor then shows its initialization failure text.
                MessageBoxX.Show("未获取到传感器配置信息，请先配置传感器！", "错误", Nothing, MessageBoxButton.OK, "ErrorTheme")
                Return False
            End If

            _dBInfor = DataBaseModules.dataBaseInfor.ReadDataBaseInfor()

            ' The server gets the whole monitor point. Both handlers are attached before init, and
            ' they stay attached if init fails.
            serialServer = New SerialServer(_mMPInfor)
            AddHandler serialServer.OnMonitorPointDataChanged, AddressOf sendDataToMonitorPointControls
            AddHandler serialServer.OnStateChanged, AddressOf StopWork
            If serialServer.init() <> True Then
                Return False
            End If

            result = True
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Called from the server's data event. It moves to a pool thread and queues the update on the
    ''' UI thread with BeginInvoke, so the caller never waits for the UI, and data for other point
    ''' IDs is dropped there. The copy shares the DataOfSensors list with the incoming data rather
    ''' than cloning it.
    ''' </summary>
    Private Sub sendDataToMonitorPointControls(ByVal data As MonitorPoint.DataOfMonitorPoint)
        Task.Run(Sub()
                     Try
                         Dispatcher.BeginInvoke(Sub()
                                                    If _mMPInfor.ID = data.ID Then
                                                        Try
                                                            Dim mMonitorPointData = New MonitorPoint.DataOfMonitorPoint()
                                                            mMonitorPointData.Name = data.Name
                                                            mMonitorPointData.ID = data.ID
                                                            mMonitorPointData.LastSavedTime = data.LastSavedTime
                                                            mMonitorPointData.DataOfSensors = data.DataOfSensors

                                                            OnmMonitorPointDataChanged(mMonitorPointData)
                                                        Catch ex As Exception
                                                            Log.ErrorLog.WriteErrorLog("0x040011", ex.Message & ex.StackTrace, "DigitalFactory")
                                                        End Try
                                                    End If
                                                End Sub)

                     Catch ex As Exception
                         ' Only failures in queuing land here; errors inside the queued work are
                         ' logged separately under 0x040011.
                         Log.ErrorLog.WriteErrorLog("0x040010", ex.Message & ex.StackTrace, "DigitalFactory")
                     End Try
                 End Sub)

    End Sub

    ''' <summary>
    ''' 获取监测点信息
    ''' </summary>
    ''' <param name="mMonitorPointInfor"></param>
    Private Sub AddMonitorPoint(ByVal mMonitorPointInfor As MonitorPoint.MonitorPointInforX)
        ' Invoke is needed because the caller is the background continuation.
        Dispatcher.Invoke(Sub()
                              If mMonitorPointInfor Is Nothing Then
                                  tb_MonitorPointName.Text = "获取检测点信息失败！"
                              Else
                                  ' Without a board, the board border and its text are
                                  ' unregistered and child 1 and column 1 of their parent grid are
                                  ' removed, which needs the board to sit at that child index and
                                  ' column.
                                  If _mMPInfor.LEDDisplayIsEnable = False Then
                                      Dim g_ledDisplay As Grid = TryCast(bd_LedDisplay.Parent, Grid)
                                      bd_LedDisplay.UnregisterName("bd_LedDisplay")
                                      tb_LedDisplay.UnregisterName("tb_LedDisplay")
                                      g_ledDisplay.Children.RemoveAt(1)
                                      g_ledDisplay.ColumnDefinitions.RemoveAt(1)
                                  End If

                                  tb_MonitorPointName.Text = mMonitorPointInfor.Name

                                  ' sensors is rebuilt here, and SensorData_Tick walks it every
                                  ' second.
                                  sensors.Clear()
                                  ' Categories keep the order in which they first appear, with
                                  ' duplicates removed. Example: sensors of categories A, B, A
                                  ' give row A then row B.
                                  Dim mSensorCategoryList As List(Of String) = getSensorCategoryList(mMonitorPointInfor)
                                  Dim mSensorGroupList As List(Of List(Of SensorDeviceModels.SensorDevice.SensorDeviceInfor)) = New List(Of List(Of SensorDeviceModels.SensorDevice.SensorDeviceInfor))()
                                  For n As Integer = 0 To mSensorCategoryList.Count - 1
                                      mSensorGroupList.Add(getSensorGroup(mMonitorPointInfor, mSensorCategoryList(n)))
                                  Next
                                  Me.grid_SensorsGroup.Children.Clear()
                                  ' Adds one column and one row per category.
                                  addGrid(Me.grid_SensorsGroup, 1, mSensorCategoryList.Count)

                                  Dim msize_gridSensorsGroup As New Drawing.SizeF()
                                  For m As Integer = 0 To mSensorGroupList.Count - 1
                                      ' 将传感器按类别分组
                                      Dim grid_SensorGroup = New SensorGroupControl()
                                      Me.grid_SensorsGroup.Children.Add(grid_SensorGroup)
                                      Grid.SetRow(grid_SensorGroup, m)
                                      grid_SensorGroup.mSensorCategory = mSensorCategoryList(m)
                                      grid_SensorGroup.mSensorsInfor = getSensorGroup(mMonitorPointInfor, mSensorCategoryList(m))
                                      ' Group heights add up because the groups stack vertically;
                                      ' the width is simply that of the last group.
                                      msize_gridSensorsGroup.Height += grid_SensorGroup.mMinSize.Height
                                      msize_gridSensorsGroup.Width = grid_SensorGroup.mMinSize.Width
                                  Next

                                  ' Title colours are handed out round-robin across all sensors of
                                  ' all groups. Example: with four colours, the fifth sensor gets
                                  ' colour 0 again.
                                  Dim colorNumber As Integer = 0
                                  Dim g_SensorsGroup As Grid = TryCast(FindName("grid_SensorsGroup"), Grid)
                                  For m As Integer = 0 To g_SensorsGroup.Children.Count - 1
                                      Dim grid_SensorGroup As SensorGroupControl = g_SensorsGroup.Children(m)
                                      Dim grid_Sensors As Grid = TryCast(grid_SensorGroup.FindName("grid_Sensors"), Grid)
                                      For n As Integer = 0 To grid_Sensors.Children.Count - 1
                                          Dim grid_SensorControl As SensorControl = TryCast(grid_Sensors.Children(n), SensorControl)
                                          sensors.Add(grid_SensorControl)
                                          If colorNumber > Colors.LightColors.ColorArray.Count - 1 Then
                                              colorNumber = 0
                                          End If
                                          grid_SensorControl.mTitleBackgroundColor = Colors.LightColors.ColorArray(colorNumber)
                                          colorNumber = colorNumber + 1
                                      Next
                                  Next
                                  '计算控件最小值
                                  _mMinSize.Height = msize_gridSensorsGroup.Height + bd_MonitorPoint.MinHeight
                                  _mMinSize.Width = msize_gridSensorsGroup.Width

                                  ' Forces a layout pass, so the ActualHeight and ActualWidth
                                  ' values that ChangeFontSize reads next are filled in.
                                  Me.UpdateLayout()
                              End If
                          End Sub)
    End Sub
    ''' <summary>
    ''' Returns the sensors of one category in list order, or an empty list if none match. Matching
    ''' is exact string equality, so categories that differ only in case or spacing form separate
    ''' groups.
    ''' </summary>
    Public Function getSensorGroup(ByVal monitorPointInfor As MonitorPoint.MonitorPointInforX, ByVal Category As String) As List(Of SensorDeviceModels.SensorDevice.SensorDeviceInfor)
        Dim list As List(Of SensorDeviceModels.SensorDevice.SensorDeviceInfor) = New List(Of SensorDeviceModels.SensorDevice.SensorDeviceInfor)()
        For n As Integer = 0 To monitorPointInfor.SensorDeviceList.Count - 1
            Dim sensorDevice As SensorDeviceModels.SensorDevice.SensorDeviceInfor = monitorPointInfor.SensorDeviceList(n)
            If sensorDevice.Category = Category Then
                list.Add(sensorDevice)
            End If
        Next
        Return list
    End Function
    ''' <summary>
    ''' Distinct keeps first-seen order, and the row order of the groups depends on it.
    ''' </summary>
    Private Function getSensorCategoryList(ByVal monitorPointInfor As MonitorPoint.MonitorPointInforX) As List(Of String)
        Dim list As List(Of String) = New List(Of String)()
        For n As Integer = 0 To monitorPointInfor.SensorDeviceList.Count - 1
            Dim SensorCategory As String = monitorPointInfor.SensorDeviceList(n).Category
            list.Add(SensorCategory)
        Next
        Return list.Distinct().ToList()
    End Function
    ''' <summary>
    ''' Adds ColumnGridNum columns and RowGridNum rows to the grid; a count of 0 adds none.
    ''' </summary>
    Private Sub addGrid(ByRef grid As Grid, ByVal ColumnGridNum As Integer, ByVal RowGridNum As Integer)
        For m As Integer = 1 To ColumnGridNum
            Dim gridColumnDefinition As New ColumnDefinition()
            grid.ColumnDefinitions.Add(gridColumnDefinition)
        Next
        For n As Integer = 1 To RowGridNum
            Dim gridRowDefinition As New RowDefinition()
            grid.RowDefinitions.Add(gridRowDefinition)
        Next
    End Sub
    ''' <summary>
    ''' Runs on the UI thread, queued from sendDataToMonitorPointControls. It pushes each reading
    ''' into its SensorControl and evens out the value font sizes. When the board is enabled and
    ''' answers, it also rebuilds the captions and redraws the two images the image timer
    ''' alternates.
    ''' </summary>
    Private Sub OnmMonitorPointDataChanged(ByVal monitorPointData As MonitorPoint.DataOfMonitorPoint)
        ' 显示传感器数据
        ' 更新监测点运行状态
        Dim fontsize_sensorValue As List(Of Double) = New List(Of Double)
        Dim dataOfSensors As List(Of SensorDeviceModels.SensorDevice.DataOfSensor)
        Dim fontsize As Double
        dataOfSensors = monitorPointData.DataOfSensors
        For m As Integer = 0 To dataOfSensors.Count - 1
            ' A reading whose ID matches no control is skipped.
            Dim sensorControl As SensorControl = getSensorControl(grid_SensorsGroup, dataOfSensors(m).ID)
            If sensorControl IsNot Nothing Then
                ' Only these seven fields are copied into the new object the control receives.
                Dim s_mDataOfSensor As New SensorDeviceModels.SensorDevice.DataOfSensor()
                s_mDataOfSensor.ID = dataOfSensors(m).ID
                s_mDataOfSensor.ConnectStateOfDevice = dataOfSensors(m).ConnectStateOfDevice
                s_mDataOfSensor.DataOfDec = dataOfSensors(m).DataOfDec
                s_mDataOfSensor.DataOfHex = dataOfSensors(m).DataOfHex
                s_mDataOfSensor.Index = dataOfSensors(m).Index
                s_mDataOfSensor.Name = dataOfSensors(m).Name
                s_mDataOfSensor.Unit = dataOfSensors(m).Unit

                sensorControl.mDataOfSensor = s_mDataOfSensor
                fontsize_sensorValue.Add(sensorControl.tb_SensorValue.FontSize)
            End If
        Next
        ' Every matched value gets the average size. Example: sizes 20, 24 and 28 give 24. With no
        ' matched reading the list is empty, Average throws, and the error is logged under
        ' 0x040011.
        fontsize = fontsize_sensorValue.Average
        ' The code is already on the UI thread, so Invoke runs the loop at once.
        Me.Dispatcher.Invoke(Sub()
                                 ' 调用主程序调整字体
                                 For m As Integer = 0 To dataOfSensors.Count - 1
                                     Dim sensorControl As SensorControl = getSensorControl(grid_SensorsGroup, dataOfSensors(m).ID)
                                     If sensorControl IsNot Nothing Then
                                         sensorControl.tb_SensorValue.FontSize = fontsize
                                     End If

                                 Next
                             End Sub)

        '数据刷新处，检查当前数据是否超标，并显示图片
        Dim IsExceeding As Func(Of Boolean) = Function()
                                                  ' Only the first three readings, those drawn on the
                                                  ' board, are tested. Readings past index 2 never mark
                                                  ' the point as exceeding.
                                                  For n As Integer = 0 To Math.Min(LEDtxtRowCount, monitorPointData.DataOfSensors.Count) - 1
                                                      ' Each reading is matched to its configuration by
                                                      ' ID; a reading with no configured sensor does not
                                                      ' count.
                                                      Dim mDataOfSensor = monitorPointData.DataOfSensors(n)
                                                      Dim mSensorInfor = _mMPInfor.SensorDeviceList.Find(Function(x)
                                                                                                             If x.ID = mDataOfSensor.ID Then
                                                                                                                 Return True
                                                                                                             Else
                                                                                                                 Return False
                                                                                                             End If
                                                                                                         End Function)
                                                      ' Only a value strictly above the maximum or below
                                                      ' the minimum counts. Example: with a range of 0 to
                                                      ' 50, a reading of 50 is normal and 50.1 exceeds.
                                                      If mSensorInfor IsNot Nothing AndAlso (mDataOfSensor.DataOfDec > mSensorInfor.MaxRangeOfCriterionData Or mDataOfSensor.DataOfDec < mSensorInfor.MinRangeOfCriterionData) Then
                                                          Return True
                                                      End If
                                                  Next
                                                  Return False



                                              End Function

        ' 更新LED字幕屏信息
        Dim isStandardExceedingExist As Boolean
        If _mMPInfor.LEDDisplayIsEnable Then
            ' The board is pinged first. If it does not answer, only the status style changes, and
            ' the images and captions stay as they were.
            If CalleTro.Common.NetworkHelper.IsNetworkConnect(_mMPInfor.IPAddressOfLEDDisplay) Then
                Me.tb_LedDisplay.Style = TryCast(Me.FindResource("LedDisplay_Connect"), Style)
                ' Captions are rebuilt from the configured "/"-separated text on every update, so
                ' live values never pile up. The text timer sees the new list only once it is built.
                Dim txtList = New List(Of String)()
                If Me._mMPInfor.TextOfLEDDisplay IsNot String.Empty Then
                    txtList = Me._mMPInfor.TextOfLEDDisplay.Split("/").ToList()
                End If
                ' Sensors after the first LEDtxtRowCount (3) are not drawn on the board, so their
                ' live values become extra captions. Example: five sensors add two captions after
                ' the configured text.
                If _mMPInfor.SensorDeviceList.Count > LEDtxtRowCount Then '添加传感器实时数值
                    For n As Integer = LEDtxtRowCount To _mMPInfor.SensorDeviceList.Count - 1
                        Dim s_SensorDevice As SensorDeviceModels.SensorDevice.SensorDeviceInfor = _mMPInfor.SensorDeviceList(n)
                        Dim unit As String = EnumHelper.GetDescriptionByEnum(s_SensorDevice.Unit)
                        ' A unit whose description is "无" appends nothing after the value.
                        If unit = "无" Then
                            unit = ""
                        End If
                        ' A sensor with no reading in this update shows 0.
                        Dim getSensorValue As Func(Of Double) = Function()
                                                                    For Each s_MonitorPointData As SensorDeviceModels.SensorDevice.DataOfSensor In dataOfSensors
                                                                        If s_MonitorPointData.ID = s_SensorDevice.ID Then
                                                                            Return s_MonitorPointData.DataOfDec
                                                                        End If
                                                                    Next
                                                                    Return 0
                                                                End Function
                        Dim value As Double = getSensorValue()

                        ' Example: category Temp, name A, value 23.5 and unit °C give
                        ' "TempA：23.5°C".
                        Dim m_txt As String = $"{ s_SensorDevice.Category }{ s_SensorDevice.Name }：{ value }{ unit }"
                        txtList.Add(m_txt)
                    Next
                End If

                ' Every caption is cut to one board-width line before the list is published to the
                ' text timer.
                Call OptimizeText(txtList)
                Me.txtList = txtList

                ' Both images are drawn with the caption the text timer had chosen at this moment.
                isStandardExceedingExist = IsExceeding.Invoke()
                ' When nothing exceeds, both slots hold the same bitmap, so the alternating timer
                ' keeps showing one image; otherwise it alternates the normal and exceeding images
                ' every second.
                If Not isStandardExceedingExist Then
                    Dim image As Drawing.Bitmap = DrawImage.DrawDataImage(_mMPInfor, monitorPointData, bottomText, Enums.LedImageType.normal)
                    mImageTimer.normalImage = image
                    mImageTimer.ExceedingImage = image

                Else
                    mImageTimer.normalImage = DrawImage.DrawDataImage(_mMPInfor, monitorPointData, bottomText, Enums.LedImageType.normal)
                    mImageTimer.ExceedingImage = DrawImage.DrawDataImage(_mMPInfor, monitorPointData, bottomText, Enums.LedImageType.Exceeding)

                End If
                ' Marks the current caption as drawn, so the next caption tick moves on.
                txtIsEndOfUse = True
            Else
                Me.tb_LedDisplay.Style = TryCast(Me.FindResource("LedDisplay_UnConnect"), Style)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Resolves the sensor ID as a registered name through each direct visual child of control and
    ''' returns the first SensorControl found. Returns Nothing when no child resolves the ID to a
    ''' SensorControl.
    ''' </summary>
    Private Function getSensorControl(ByVal control As Object, ByVal ID As String) As SensorControl
        Dim mChildrenCount As Integer = System.Windows.Media.VisualTreeHelper.GetChildrenCount(TryCast(control, DependencyObject))
        For position As Integer = 0 To mChildrenCount - 1
            Dim m_parent As Object = System.Windows.Media.VisualTreeHelper.GetChild(TryCast(control, DependencyObject), position)
            Dim m_sensorControl = m_parent.FindName(ID)
            If TypeOf m_sensorControl Is SensorControl Then
                Return TryCast(m_sensorControl, SensorControl)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' 优化字符串以适应字幕屏宽度
    ''' </summary>
    ''' <param name="txtList"></param>
    Private Shared Sub OptimizeText(ByRef txtList As List(Of String))
        ' Replaces the list through ByRef with one holding zero or one line per caption; a caption
        ' for which SplitText adds nothing is dropped.
        Dim temptxtList As List(Of String) = New List(Of String)
        For i As Integer = 0 To txtList.Count - 1
            Dim TempStrList As List(Of String) = New List(Of String)
            SplitText(txtList.Item(i), TempStrList)
            For j As Integer = 0 To TempStrList.Count - 1
                temptxtList.Add(TempStrList.Item(j))
            Next
        Next
        txtList = temptxtList
    End Sub

    ''' <summary>
    ''' 将字符串按长度分割为字符串列表
    ''' </summary>
    ''' <param name="strTxt"></param>
    ''' <param name="strTxtList"></param>
    Private Shared Sub SplitText(ByVal strTxt As String, ByRef strTxtList As List(Of String))
        ' Is compares references, so only the String.Empty object itself returns early.
        If strTxt Is String.Empty Then
            Return
        End If
        ' All widths are measured with WinForms TextRenderer in this 8-point font, which is
        ' disposed at the end.
        Dim drawFont As Drawing.Font = New Drawing.Font("宋体", 8, Drawing.FontStyle.Regular)
        Dim ln As Integer = System.Windows.Forms.TextRenderer.MeasureText(strTxt, drawFont).Width
        If ln > fontLength Then
            Dim strTemp As String = ""
            Dim k As Integer = 0
            Dim sTEx As Integer = 0
            ' The width is measured after each character is appended, so the loop ends with the
            ' first prefix that reaches fontLength. If "ABCDE" measures 105, the kept text is
            ' "ABCDE". The loop always ends because the whole string is already known to be wider
            ' than fontLength.
            While sTEx < fontLength
                If k < strTxt.Length Then
                    strTemp += strTxt.Substring(k, 1)
                End If
                k = k + 1
                sTEx = System.Windows.Forms.TextRenderer.MeasureText(strTemp, drawFont).Width
            End While
            ' Only the first prefix that fills the width is kept; the characters after it are not
            ' added as further lines.
            strTxtList.Add(strTemp)
        Else
            strTxtList.Add(strTxt)
        End If
        drawFont.Dispose()
    End Sub

    ''' <summary>
    ''' Runs on a pool thread every second. When the board does not answer, the tick is skipped
    ''' without flipping IsNormal, so the same image is tried next time. Otherwise one image is sent
    ''' by card ID and IsNormal flips even when that image is missing. Any exception, such as CInt
    ''' failing on the card ID, is swallowed.
    ''' </summary>
    Private Sub timer_DataImage(sender As Object, e As Timers.ElapsedEventArgs)
        Try
            Dim ImageTimer As ImageTimer = TryCast(sender, ImageTimer)
            Dim IsConnect As Boolean = Common.NetworkHelper.IsNetworkConnect(ImageTimer.LedIpAddress)
            If Not IsConnect Then
                Exit Sub
            End If
            If ImageTimer.IsNormal = False Then
                If ImageTimer.normalImage IsNot Nothing Then
                    EQ2008_DLL.SendImage(CInt(ImageTimer.CardID), ImageTimer.normalImage)
                End If
                ImageTimer.IsNormal = True
            Else
                If ImageTimer.ExceedingImage IsNot Nothing Then
                    EQ2008_DLL.SendImage(CInt(ImageTimer.CardID), ImageTimer.ExceedingImage)
                End If
                ImageTimer.IsNormal = False
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Picks the caption for the next redraw. Example: with three captions, iNext at 2 and a redraw
    ''' since the last tick, iNext becomes 3, wraps to 0, and caption 0 is chosen. The first check
    ''' also pulls iNext back to 0 when a new list is shorter than the old one.
    ''' </summary>
    Private Sub timer_bottomTextChanged(sender As Object, e As Timers.ElapsedEventArgs)
        ' One list is read throughout, even if a data update replaces txtList meanwhile.
        Dim txtList = Me.txtList
        If txtList.Count > 0 Then
            Dim txtCount = txtList.Count
            If iNext >= txtCount Then
                iNext = 0
            End If

            If txtIsEndOfUse Then
                iNext = iNext + 1
                If iNext >= txtCount Then
                    iNext = 0
                End If
                bottomText = txtList(iNext)
                txtIsEndOfUse = False
            Else
                bottomText = txtList(iNext)
            End If


        End If
    End Sub
    ''' <summary>
    ''' 打开数据查询窗口
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub OpenChart(sender As Object, e As Input.MouseButtonEventArgs)
        ' The handler is attached to this control's own MouseDoubleClick, so sender is the
        ' control. The report opens modally with a freshly read connection string.
        Dim mMonitorPointControl_Local = TryCast(sender, MonitorPointControl_Local)
        If mMonitorPointControl_Local.mMPInfor IsNot Nothing Then
            Dim sqlCmd As String = DataBaseModules.dataBaseInfor.getSQlConnectCMD
            Dim window As New DataReport(sqlCmd, mMonitorPointControl_Local.mMPInfor)
            window.ShowDialog()
        End If

    End Sub

#Region "NEWUI更新部分"
    ''' <summary>
    ''' A DispatcherTimer, so its ticks run on the UI thread.
    ''' </summary>
    Dim SensorData_timer As System.Windows.Threading.DispatcherTimer = New System.Windows.Threading.DispatcherTimer
    Private sensors As List(Of SensorControl) = New List(Of SensorControl)()
    ''' <summary>
    ''' 停止UI刷新定时器
    ''' </summary>
    Private Sub Tick_Stop()
        ' Removing the handler lets Tick_Start add it again without doubling the ticks.
        SensorData_timer.Stop()
        RemoveHandler SensorData_timer.Tick, AddressOf SensorData_Tick
    End Sub

    ''' <summary>
    ''' 启动UI刷新定时器
    '''  </summary>
    Private Sub Tick_Start()
        ' Each call adds another handler, so every Tick_Start must be paired with a Tick_Stop, or
        ' the blink runs twice per second.
        AddHandler SensorData_timer.Tick, AddressOf SensorData_Tick
        SensorData_timer.Interval = TimeSpan.FromSeconds(1)
        SensorData_timer.Start()
    End Sub

    ''' <summary>
    ''' Blink phase: True means the next tick shows the out-of-range values, False means it hides
    ''' them.
    ''' </summary>
    Dim bool_timer As Boolean = True
    ''' <summary>
    ''' UI刷新定时器绑定事件 ,控制该监测点下所有的传感器交替显示
    ''' </summary>
    Private Sub SensorData_Tick(sender As Object, e As EventArgs)
        ' Blinks out-of-range values. A value is toggled only when its text brush prints the same
        ' as OutRangeColor, so in-range values stay visible. Brushes are compared by their string
        ' form because they are different objects with the same colour.
        Me.Dispatcher.BeginInvoke(Sub()
                                      If sensors.Count > 0 Then
                                          If bool_timer Then
                                              '第二位显示传感器异常状态图标
                                              For Each Sensor As SensorControl In sensors
                                                  Sensor.Dispatcher.BeginInvoke(Sub()
                                                                                    If Sensor.tb_SensorValue.Foreground.ToString() = OutRangeColor.ToString() Then
                                                                                        Sensor.tb_SensorValue.Visibility = Visibility.Visible
                                                                                    End If
                                                                                End Sub)
                                              Next
                                              bool_timer = False
                                          Else
                                              '第一张显示传感器当前的温度
                                              For Each Sensor As SensorControl In sensors
                                                  Sensor.Dispatcher.BeginInvoke(Sub()
                                                                                    If Sensor.tb_SensorValue.Foreground.ToString() = OutRangeColor.ToString() Then
                                                                                        Sensor.tb_SensorValue.Visibility = Visibility.Hidden
                                                                                    End If
                                                                                End Sub)
                                              Next
                                              bool_timer = True
                                          End If
                                      End If
                                  End Sub)

    End Sub

    Private ReadOnly InRangeColor As System.Windows.Media.SolidColorBrush = New System.Windows.Media.SolidColorBrush(CType(System.Windows.Media.ColorConverter.ConvertFromString("#009600"), System.Windows.Media.Color))
    ''' <summary>
    ''' Only its colour string is used, to recognise values already painted red.
    ''' </summary>
    Private ReadOnly OutRangeColor As System.Windows.Media.SolidColorBrush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Red)

#End Region

#End Region

End Class
