' Builds a report window for one monitor point: it fills the sensor-category list, queries stored
' readings for the chosen category and date range, and draws one statistics table, one line chart
' and one status-bar cell per sensor that returned rows. The constructor stores the connection
' string and point, then Initialization checks the database, sets default dates and runs the first
' query; the query button reruns DynamicallyDrawingReport. Querying and statistics run on a worker
' task, and the grids are rebuilt on the UI thread. Hovering a chart drives
' LineChartPointData_MoveGet, which relies on the status-bar cells matching the chart rows by
' index.
Imports System.Windows
Imports System.Windows.Controls
Imports CalleTro.Charts
Imports CalleTro.Charts.DataType
Imports CalleTro.Common
Imports CalleTro.DigitalFactory.iPCP.DataBaseModules
Imports CalleTro.DigitalFactory.iPCP.GeneralModels
Imports CalleTro.DigitalFactory.iPCP.MonitorPointModels.MonitorPoint
Imports CalleTro.DigitalFactory.iPCP.SensorDeviceModels.SensorDevice
Imports Panuon.UI.Silver

Public Class DataReport
    Private dfTimes() As Date
    Private _mMonitorPointInfor As MonitorPointInforX
    ''' <summary>
    ''' Connection string passed to SQLHelper.ConnectSQL; the startup check and each query open
    ''' their own connection from it.
    ''' </summary>
    Private _dbConnectCmd As String
    Friend ReadOnly Property mMonitorPointInfor As MonitorPointInforX
        Get
            Return _mMonitorPointInfor
        End Get
    End Property
    ''' <summary>
    ''' The fields must be set before Initialization runs, because it reads both the point and the
    ''' connection string.
    ''' </summary>
    Sub New(dbConnectCmd As String, MonitorPointInfor As MonitorPointInforX)
        InitializeComponent()
        _mMonitorPointInfor = MonitorPointInfor
        _dbConnectCmd = dbConnectCmd
        Call Initialization()
    End Sub

    ''' <summary>
    ''' When a point is given, the point list holds only its name and is locked, so every query is
    ''' for that point. The connection opened here only checks that the database is reachable and is
    ''' closed straight after the category list is filled.
    ''' </summary>
    Private Sub Initialization()
        If mMonitorPointInfor IsNot Nothing Then
            cb_MonitorPointList.ItemsSource = {mMonitorPointInfor.Name}
            cb_MonitorPointList.SelectedIndex = 0
            cb_MonitorPointList.IsEnabled = False
        End If
        Dim mSqlCon = SQLHelper.ConnectSQL(_dbConnectCmd)
        If mSqlCon IsNot Nothing Then
            Dim mSensorCategorys = GeneralSettings.getSensorCategorys.SensorCategory
            If mSensorCategorys IsNot Nothing Then
                If mSensorCategorys.Count > 0 Then
                    cb_SensorCategory.ItemsSource = mSensorCategorys
                    cb_SensorCategory.SelectedIndex = 0
                End If
            End If
            SQLHelper.closeSQL(mSqlCon)
        Else
            MessageBoxX.Show("由于无法连接数据库，初始化失败！", "错误", Nothing, MessageBoxButton.OK, "ErrorTheme")
            ' Closed once shown: a window closed in its constructor cannot be shown by the caller.
            Dispatcher.BeginInvoke(New Action(AddressOf Me.Close))
            Return
        End If
        ' Default range runs from the first day of the current month to now; the query below
        ' widens the stop day to its last second.
        datePickerCtStart.SelectedDate = New Date(Today.Year, Today.Month, 1)
        datePickerCtStop.SelectedDate = Now
        Call DynamicallyDrawingReport()
    End Sub
    ''' <summary>
    ''' Reruns the query with the current category and picker values; the previous report stays
    ''' until new charts are ready.
    ''' </summary>
    Private Sub bt_query_Click(sender As Object, e As RoutedEventArgs)
        Call DynamicallyDrawingReport()
    End Sub
    ''' <summary>
    ''' Reads the inputs on the UI thread, then hands the query and chart preparation to a task.
    ''' </summary>
    Private Sub DynamicallyDrawingReport()
        Try
            Dim SqlStartTime As Date = datePickerCtStart.SelectedDate.Value.Date
            Dim SqlStopTime As Date = datePickerCtStop.SelectedDate.Value.Date
            ' Takes whole days: a stop day picked at any hour becomes that day at 23:59:59, so its
            ' readings are included.
            SqlStopTime = SqlStopTime.AddDays(1).AddSeconds(-1)
            Dim mSqlCon As SqlClient.SqlConnection = SQLHelper.ConnectSQL(_dbConnectCmd)
            Dim SensorCategory As String = cb_SensorCategory.SelectedItem
            ' The category's sensor devices are resolved here, before the task starts, and later
            ' decide which charts are drawn and in what order.
            Dim mSensorDeviceInfor = SensorDeviceInfor.getSensorDeviceInforOfCategory(mMonitorPointInfor, SensorCategory)
            If mSqlCon IsNot Nothing Then
                ' The query and statistics run off the UI thread, and every change to the window
                ' goes back through Dispatcher.BeginInvoke.
                ' A failure in the task is shown to the user.
                Task.Run(Sub()
                             Dim dt As DataTable
                             Try
                                 dt = SQLDataBase.GetDataFromSQL(mSqlCon, mMonitorPointInfor.ID, SensorCategory, SqlStartTime, SqlStopTime)
                             Finally
                                 ' The connection opened above belongs to this task, which closes it
                                 ' once the query has run, whether or not it succeeded.
                                 SQLHelper.closeSQL(mSqlCon)
                             End Try
                             ' An empty result only shows a notice; the existing charts are left
                             ' in place.
                             If dt.Rows.Count = 0 Then
                                 Dispatcher.BeginInvoke(Sub()
                                                            MessageBoxX.Show("从数据库中未获取到任何数据！", "注意", Nothing, MessageBoxButton.OK, "ErrorTheme")
                                                        End Sub)
                             Else
                                 Dim mChartInfors As New List(Of ChartInfor)
                                 For i = 0 To mSensorDeviceInfor.Count - 1
                                     ' Picks this sensor's rows by matching the dfSensorID column;
                                     ' a sensor with no rows gets no chart, so chart indexes can
                                     ' differ from sensor indexes.
                                     Dim mDRs = dt.Select(String.Format("{0} = '{1}' ", "dfSensorID", mSensorDeviceInfor.Item(i).ID))
                                     If mDRs.Count > 0 Then
                                         ' Column 5 of each row is parsed as the reading, column 6
                                         ' holds the unit and column 8 the time. The value list
                                         ' and time list come from the same rows, so their counts
                                         ' match.
                                         Dim mValues = (From d In mDRs Select CDbl(d.ItemArray(5))).ToList
                                         ' A unit equal to the marker string is shown as empty;
                                         ' the unit text is also used to look up the unit enum by
                                         ' its description.
                                         Dim mUnit As String = If(mDRs(0).ItemArray(6) = "无", String.Empty, mDRs(0).ItemArray(6))
                                         ' Formats each time with the culture's first general
                                         ' ("g") date-and-time pattern for the x-axis labels.
                                         Dim mTimes = (From d In mDRs Select time = d.ItemArray(8).GetDateTimeFormats("g"c)(0).ToString).ToList
                                         ' The y-axis widens the sensor's valid range to include
                                         ' the data. For example, a valid range of 0 to 100 with
                                         ' readings from -3 to 80 gives an axis from -3 to 100.
                                         ' The tick interval is computed from a fifth of the valid
                                         ' maximum (20 for a maximum of 100), passed through
                                         ' UnitModels.DataUnit.
                                         Dim mAxisSettings As New AxisSettings With {.xAxisMinimum = 0, .xAxisMaximum = mValues.Count, .xAxisInterval = 50,
                                            .yAxisMinimum = If(mSensorDeviceInfor.Item(i).MinRangeOfValidData > mValues.Min, mValues.Min, mSensorDeviceInfor.Item(i).MinRangeOfValidData), .yAxisMaximum = If(mSensorDeviceInfor.Item(i).MaxRangeOfValidData < mValues.Max, mValues.Max, mSensorDeviceInfor.Item(i).MaxRangeOfValidData), .yAxisInterval = UnitModels.DataUnit(EnumHelper.GetEnumValueByDescription(Of Enums.UnitName)(mUnit), mSensorDeviceInfor.Item(i).MaxRangeOfValidData / 5),
                                             .yUnit = mUnit, .RangeLineMinimum = mSensorDeviceInfor.Item(i).MinRangeOfCriterionData, .RangeLineMaximum = mSensorDeviceInfor.Item(i).MaxRangeOfCriterionData}
                                         ' Column 4 of the first row becomes the chart title.
                                         ' Minimum and maximum are shown raw with the unit, and
                                         ' the average goes through DataUnit first.
                                         Dim Ct As New ChartInfor() With {.TitleName = mDRs(0).ItemArray(4), .yAxisDatas = mValues, .xAxisLables = mTimes,
                                             .MinValue = String.Format("{0} {1}", mValues.Min, mUnit), .MaxValue = String.Format("{0} {1}", mValues.Max, mUnit), .AverageValue = String.Format("{0} {1}", UnitModels.DataUnit(EnumHelper.GetEnumValueByDescription(Of Enums.UnitName)(mUnit), mValues.Average), mUnit), .AxisSettings = mAxisSettings}
                                         mChartInfors.Add(Ct)
                                     End If
                                 Next
                                 ' When no sensor matched any row, nothing is redrawn.
                                 If mChartInfors.Count > 0 Then
                                     Dispatcher.BeginInvoke(Sub()
                                                                ' All three grids are cleared together, because
                                                                ' their children are later matched by position.
                                                                Me.grid_AnalysisTables.Children.Clear()
                                                                Me.grid_AnalysisTables.ColumnDefinitions.Clear()
                                                                Me.grid_LineCharts.Children.Clear()
                                                                Me.grid_LineCharts.RowDefinitions.Clear()
                                                                Me.grid_StatusBar.Children.Clear()
                                                                Me.grid_StatusBar.ColumnDefinitions.Clear()
                                                                ' Column 2 of the first row gives the point name
                                                                ' shown in the header.
                                                                tb_MonitorPointName.Text = dt.Rows(0).ItemArray(2)
                                                                ' The reading count in the header comes from the
                                                                ' first chart only.
                                                                tb_AddonsText.Text = String.Format("时间区间为({0}-{1}），共{2}条统计数据", SqlStartTime, SqlStopTime, mChartInfors(0).yAxisDatas.Count)
                                                                For i = 0 To mChartInfors.Count - 1
                                                                    Dim AnalysisTable As New AnalysisTable With {.TitleName = mChartInfors(i).TitleName, .MinValue = mChartInfors(i).MinValue, .MaxValue = mChartInfors(i).MaxValue, .AverageValue = mChartInfors(i).AverageValue}
                                                                    AnalysisTable.Margin = New Thickness(2, 2, 2, 2)
                                                                    grid_AnalysisTables.Children.Add(AnalysisTable)
                                                                    grid_AnalysisTables.ColumnDefinitions.Add(New ColumnDefinition)
                                                                    Grid.SetColumn(AnalysisTable, i)
                                                                    ' Line colour is chosen by chart index from the
                                                                    ' shared palette. Each chart's hover event feeds the
                                                                    ' shared status bar.
                                                                    Dim LineChart As New LineChart(mChartInfors(i).AxisSettings) With {.LineColor = Colors.MainColors.ColorArray(i), .TitleName = mChartInfors(i).TitleName}
                                                                    AddHandler LineChart.OnMouseMoveGetPointData, AddressOf LineChartPointData_MoveGet
                                                                    LineChart.Margin = New Thickness(0, 2, 2, 2)
                                                                    grid_LineCharts.Children.Add(LineChart)
                                                                    grid_LineCharts.RowDefinitions.Add(New RowDefinition)
                                                                    Grid.SetRow(LineChart, i)
                                                                    ' Status-bar cell i belongs to chart i;
                                                                    ' LineChartPointData_MoveGet writes into it by that
                                                                    ' index.
                                                                    Dim statusBar As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center, .HorizontalAlignment = HorizontalAlignment.Left}
                                                                    grid_StatusBar.Children.Add(statusBar)
                                                                    grid_StatusBar.ColumnDefinitions.Add(New ColumnDefinition)
                                                                    Grid.SetColumn(statusBar, i)
                                                                    ' Forces a layout pass, so the newly added chart is
                                                                    ' measured and arranged before its data is assigned.
                                                                    grid_LineCharts.UpdateLayout()
                                                                    LineChart.Basedatas = New LineChart.chartDatas With {.xAxisDatas = mChartInfors(i).xAxisLables, .yAxisDatas = mChartInfors(i).yAxisDatas}
                                                                Next
                                                                ' One extra cell, placed after the per-chart cells
                                                                ' at index equal to the chart count, holds the
                                                                ' hovered time.
                                                                Dim timeStatusBar As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center, .HorizontalAlignment = HorizontalAlignment.Left}
                                                                grid_StatusBar.Children.Add(timeStatusBar)
                                                                grid_StatusBar.ColumnDefinitions.Add(New ColumnDefinition)
                                                                Grid.SetColumn(timeStatusBar, grid_LineCharts.Children.Count)
                                                            End Sub)
                                 End If
                             End If
                         End Sub).ContinueWith(Sub(t) Dispatcher.BeginInvoke(Sub() MessageBoxX.Show("查询数据失败！" & t.Exception.InnerException.Message, "错误", Nothing, MessageBoxButton.OK, "ErrorTheme")), TaskContinuationOptions.OnlyOnFaulted)
            Else
                MessageBoxX.Show("数据库连接失败！请检查数据库连接地址或数据库服务器是否开启！", "错误", Nothing, MessageBoxButton.OK, "ErrorTheme")
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Handles hover from any chart: it shows each chart's value at the same index and moves every
    ''' chart's section marker there, so all charts follow the mouse together.
    ''' </summary>
    Private Sub LineChartPointData_MoveGet(sender As Object, dataPoint As LineChart.PointData)
        ' The worker task only posts the update back to the UI thread, so the chart's event
        ' returns before the grids are touched.
        Task.Run(Sub()
                     Me.Dispatcher.BeginInvoke(Sub()
                                                   Try
                                                       ' The hovered index is applied to every chart, which
                                                       ' assumes the charts share row positions, as they do
                                                       ' when every sensor reports at the same times.
                                                       Dim index As Integer = dataPoint.number
                                                       Dim xAxisLable As String = String.Format("{0}   {1}", "时间：", dataPoint.xAxisLable)
                                                       For i = 0 To Me.grid_LineCharts.Children.Count - 1
                                                           Dim mLineChart = TryCast(Me.grid_LineCharts.Children(i), CalleTro.Charts.LineChart)
                                                           ' A chart with fewer readings than the hovered index keeps its cell.
                                                           If mLineChart IsNot Nothing AndAlso index < mLineChart.Basedatas.yAxisDatas.Count Then
                                                               TryCast(Me.grid_StatusBar.Children(i), TextBlock).Text = String.Format("{0}   {1}", mLineChart.TitleName, mLineChart.Basedatas.yAxisDatas(index))
                                                               mLineChart.SectionValue = index
                                                           End If
                                                       Next
                                                       ' Writes the time label into the extra cell after
                                                       ' the per-chart cells.
                                                       TryCast(Me.grid_StatusBar.Children(Me.grid_LineCharts.Children.Count), TextBlock).Text = xAxisLable
                                                   Catch ex As Exception

                                                   End Try
                                               End Sub)
                 End Sub)
    End Sub

    Private Sub bt_Close_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub


    ''' <summary>
    ''' Holds one sensor's prepared series, labels, statistics text and axis settings. It is built
    ''' on the worker task and read on the UI thread to create the table and chart.
    ''' </summary>
    Public Class ChartInfor
        Public Property TitleName As String
        ''' <summary>
        ''' Minimum, maximum and average are stored as display text with the unit already appended.
        ''' </summary>
        Public Property MinValue As String
        Public Property MaxValue As String
        Public Property AverageValue As String
        Public Property yAxisDatas As List(Of Double) '数据集
        Public Property AxisSettings As AxisSettings = New AxisSettings 'X\Y轴标尺等自定规格
        Public Property xAxisLables As List(Of String) '文字标尺List，数量必须和数据集一致
    End Class
End Class
