' A WPF user control that stacks one SensorControl per row for a list of sensor infos, beside a
' category label. Assigning a new list tears down the grid's children, their registered names and
' its row and column definitions. It then builds one row per sensor and registers each child under
' its sensor ID so it can be found by name. It also derives a minimum size from the children's
' minimums and the category border's minimum width. On resize, row heights are split evenly.
Imports System.Windows
Imports System.Windows.Controls
Imports CalleTro.DigitalFactory.iPCP.SensorDeviceModels.SensorDevice
Imports System.Drawing

''' <summary>
''' SensorGroupControl.xaml 的交互逻辑
''' </summary>
Partial Public Class SensorGroupControl

    ''' <summary>
    ''' This is set only by the list callback and exposed through the read-only mMinSize.
    ''' </summary>
    Dim _mMinSize As System.Drawing.SizeF

    Public Shared mSensorCategoryProperty As DependencyProperty = DependencyProperty.Register(
        "mSensorCategory", GetType(String), GetType(SensorGroupControl), New PropertyMetadata("", AddressOf OnmSensorCategoryChanged))

    Public Shared mSensorsInforProperty As DependencyProperty = DependencyProperty.Register(
        "mSensorsInfor", GetType(List(Of SensorDeviceInfor)), GetType(SensorGroupControl), New PropertyMetadata(New List(Of SensorDeviceInfor), AddressOf OnmSensorsInforChanged))


    Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The height is divided evenly, so 300 pixels with 3 children gives 100 per row; the Count
    ''' check avoids dividing by zero.
    ''' </summary>
    Private Sub UserControl_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        If grid_Sensors.Children.Count > 0 Then
            For Index As Integer = 0 To grid_Sensors.RowDefinitions.Count - 1
                grid_Sensors.RowDefinitions.Item(Index).Height = New GridLength(grid_Sensors.ActualHeight / grid_Sensors.Children.Count)
            Next
        End If
    End Sub

    Public Property mSensorCategory As String
        Get
            Return GetValue(mSensorCategoryProperty)
        End Get
        Set(value As String)
            SetValue(mSensorCategoryProperty, value)
        End Set
    End Property

    Public Property mSensorsInfor As List(Of SensorDeviceInfor)
        Get
            Return GetValue(mSensorsInforProperty)
        End Get
        Set(value As List(Of SensorDeviceInfor))
            SetValue(mSensorsInforProperty, value)
        End Set
    End Property

    Private Shared Sub OnmSensorCategoryChanged(sender As System.Windows.DependencyObject, e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim sc As SensorGroupControl = TryCast(sender, SensorGroupControl)
        sc.tb_SensorCategory.Text = e.NewValue
    End Sub

    Private Shared Sub OnmSensorsInforChanged(sender As System.Windows.DependencyObject, e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim SensorGroup As SensorGroupControl = TryCast(sender, SensorGroupControl)
        Dim SensorsInfor As List(Of SensorDeviceInfor) = TryCast(e.NewValue, List(Of SensorDeviceInfor))

        '清空控件：旧传感器的名称与行列定义一并清除
        For Each SensorCtr As SensorControl In SensorGroup.grid_Sensors.Children
            ' Old names must be unregistered first, because RegisterName throws if a name is
            ' already taken in the same namescope; for the same reason, IDs within one list must
            ' be distinct.
            SensorGroup.grid_Sensors.UnregisterName(SensorCtr.mSensorInfor.ID)
        Next
        SensorGroup.grid_Sensors.Children.Clear()
        SensorGroup.grid_Sensors.RowDefinitions.Clear()
        SensorGroup.grid_Sensors.ColumnDefinitions.Clear()

        '布置组件
        addGrid(SensorGroup.grid_Sensors, 1, SensorsInfor.Count)
        Dim MinSize As New SizeF

        For Index As Integer = 0 To SensorsInfor.Count - 1
            Dim SensorInfor = SensorsInfor.Item(Index)
            Dim SensorCtr As New SensorControl
            ' Every child reports the same minimums, so overwriting them on each pass leaves the
            ' right values after the loop.
            MinSize.Height = SensorCtr.mMinHeight
            MinSize.Width = SensorCtr.MinWidth
            SensorGroup.grid_Sensors.Children.Add(SensorCtr)
            SensorGroup.grid_Sensors.RegisterName(SensorInfor.ID, SensorCtr)
            Grid.SetRow(SensorCtr, Index)
            ' Assigned after the child has joined the grid; this fires the child's info callback,
            ' which fills its title and range.
            SensorCtr.mSensorInfor = SensorInfor
        Next

        ' With 4 sensors the minimum height is 4 × 40 = 160; an empty list leaves MinSize at zero,
        ' giving 0.
        SensorGroup._mMinSize.Height = SensorsInfor.Count * MinSize.Height
        SensorGroup._mMinSize.Width = MinSize.Width + SensorGroup.bd_SensorCategory.MinWidth
    End Sub

    ''' <summary>
    ''' Definitions are only appended, so the caller clears the collections beforehand.
    ''' </summary>
    Private Shared Sub addGrid(ByRef grid As Grid, ColumnGridNum As Integer, RowGridNum As Integer)
        For i = 1 To ColumnGridNum
            Dim col = New ColumnDefinition
            grid.ColumnDefinitions.Add(col)
        Next

        For j = 1 To RowGridNum
            Dim row = New RowDefinition
            grid.RowDefinitions.Add(row)
        Next
    End Sub

    Public ReadOnly Property mMinSize As System.Drawing.SizeF
        Get
            Return _mMinSize
        End Get
    End Property
End Class
