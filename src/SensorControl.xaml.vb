' A WPF user control that shows one sensor's name, its criterion range, its current value with
' unit, and its connection state. Three dependency properties drive it. A new title brush repaints
' the title border at once, while new sensor info or new sensor data is queued onto the control's
' dispatcher before the text is updated. The value's colour is judged against the range held in
' the sensor info property at the moment the queued update runs, so info should be in place before
' data arrives. Font sizes are refitted on every resize and after every value update.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports CalleTro.Common
Imports CalleTro.DigitalFactory.iPCP.Enums
Imports CalleTro.DigitalFactory.iPCP.SensorDeviceModels.SensorDevice

''' <summary>
''' SensorControl.xaml 的交互逻辑
''' </summary>
Partial Public Class SensorControl
    Inherits UserControl

    Public Shared mTitleBackgroundColorProperty As DependencyProperty = DependencyProperty.Register(
        "mTitleBackgroundColor", GetType(Brush), GetType(SensorControl), New PropertyMetadata(New SolidColorBrush, AddressOf OnmTitleBackgroundColorChanged))

    ''' <summary>
    ''' The default is a single SensorDeviceInfor instance created at registration, so every control
    ''' that has not been assigned its own info shares that same object.
    ''' </summary>
    Public Shared mSensorInforProperty As DependencyProperty = DependencyProperty.Register(
        "mSensorInfor", GetType(SensorDeviceInfor), GetType(SensorControl), New PropertyMetadata(New SensorDeviceInfor, AddressOf OnmSensorInforChanged))

    Public Shared mDataOfSensorProperty As DependencyProperty = DependencyProperty.Register(
        "mDataOfSensor", GetType(DataOfSensor), GetType(SensorControl), New PropertyMetadata(New DataOfSensor, AddressOf OnmDataOfSensorChanged))

    ''' <summary>
    ''' These are per-control brushes that the data callback swaps between; the in-range colour is
    ''' parsed once from a hex string.
    ''' </summary>
    Private ReadOnly InRangeColor As New SolidColorBrush(CType(ColorConverter.ConvertFromString("#009600"), Color))
    Private ReadOnly OutRangeColor As New SolidColorBrush(System.Windows.Media.Colors.Red)

    Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

    End Sub

    Public Property mTitleBackgroundColor As Brush
        Get
            Return GetValue(mTitleBackgroundColorProperty)
        End Get
        Set(value As Brush)
            SetValue(mTitleBackgroundColorProperty, value)
        End Set
    End Property

    Public Property mSensorInfor As SensorDeviceInfor
        Get
            Return GetValue(mSensorInforProperty)
        End Get
        Set(value As SensorDeviceInfor)
            SetValue(mSensorInforProperty, value)
        End Set
    End Property

    Public Property mDataOfSensor As DataOfSensor
        Get
            Return GetValue(mDataOfSensorProperty)
        End Get
        Set(value As DataOfSensor)
            SetValue(mDataOfSensorProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' This runs on the thread that set the property, with no dispatcher hop, and assigns the new
    ''' value straight to the title border's background.
    ''' </summary>
    Private Shared Sub OnmTitleBackgroundColorChanged(sender As System.Windows.DependencyObject, e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim Sensor As SensorControl = TryCast(sender, SensorControl)
        Sensor.bd_TileBackground.Background = e.NewValue
    End Sub

    Private Shared Sub OnmSensorInforChanged(sender As System.Windows.DependencyObject, e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim Sensor As SensorControl = TryCast(sender, SensorControl)
        ' BeginInvoke queues the update asynchronously on the control's UI thread, so the labels
        ' change after the setter has already returned.
        Sensor.Dispatcher.BeginInvoke(
            Sub()
                Dim SensorInfor As SensorDeviceInfor = TryCast(e.NewValue, SensorDeviceInfor)
                Sensor.tb_Title.Text = SensorInfor.Name
                ' For example, a minimum of 0 and a maximum of 100 show as "范围：0 - 100".
                Sensor.tb_Range.Text = String.Format("范围：{0} - {1}", SensorInfor.MinRangeOfCriterionData, SensorInfor.MaxRangeOfCriterionData)
            End Sub)
    End Sub

    Private Shared Sub OnmDataOfSensorChanged(sender As System.Windows.DependencyObject, e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim Sensor As SensorControl = TryCast(sender, SensorControl)
        Sensor.Dispatcher.BeginInvoke(
            Sub()
                Dim DataOfSensor As DataOfSensor = TryCast(e.NewValue, DataOfSensor)
                Dim Unit As String = EnumHelper.GetDescriptionByEnum(DataOfSensor.Unit)
                ' Units whose description is the "无" placeholder get no suffix, so a reading of
                ' 12.5 shows as "12.5 " with a trailing space.
                If Unit = "无" Then Unit = ""
                Sensor.tb_SensorValue.Text = String.Format("{0} {1}", DataOfSensor.DataOfDec, Unit)
                ' The fit is recomputed here because a longer or shorter value string needs a
                ' different size within the same border.
                Sensor.tb_SensorValue.FontSize = Sensor.AutoFontSize(Sensor.tb_SensorValue, Sensor.bd_Value)

                ' Both comparisons are strict, so the bounds count as in range: with a range of
                ' 10–50, a reading of 50 turns green and 50.1 turns red.
                If DataOfSensor.DataOfDec > Sensor.mSensorInfor.MaxRangeOfCriterionData OrElse DataOfSensor.DataOfDec < Sensor.mSensorInfor.MinRangeOfCriterionData Then
                    Sensor.tb_SensorValue.Foreground = Sensor.OutRangeColor
                Else
                    Sensor.tb_SensorValue.Foreground = Sensor.InRangeColor
                    Sensor.tb_SensorValue.Visibility = Visibility.Visible
                End If

                ' Any connection state other than these two leaves the previous style in place;
                ' both styles are looked up by key through the resource tree.
                Select Case DataOfSensor.ConnectStateOfDevice
                    Case ConnectState.Connect
                        Sensor.tb_ConnectState.Style = TryCast(Sensor.FindResource("textBlockStyle_Connect"), Style)
                    Case ConnectState.UnConnect
                        Sensor.tb_ConnectState.Style = TryCast(Sensor.FindResource("textBlockStyle_UnConnect"), Style)
                End Select
            End Sub)
    End Sub


    ''' <summary>
    ''' Each text block is fitted to its own border, so resizing the control rescales all four
    ''' labels.
    ''' </summary>
    Private Sub UserControl_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        tb_Title.FontSize = AutoFontSize(tb_Title, bd_Title)
        tb_Range.FontSize = AutoFontSize(tb_Range, bd_Range)
        tb_SensorValue.FontSize = AutoFontSize(tb_SensorValue, bd_Value)

        Dim CalculateFontSize As Func(Of Double) =
            Function()
                Dim Height As Double = bd_ConnectState.ActualHeight
                Dim Width As Double = bd_ConnectState.ActualWidth

                ' The smaller side drives the size, giving MinSize × 0.6: a 30×80 border yields
                ' 18. Before layout both sides are 0, and the current size is kept.
                Dim MinSize As Double = If(Height <= Width, Height, Width)
                If MinSize > 0 Then
                    Return MinSize - MinSize / 2.5
                Else
                    Return tb_ConnectState.FontSize
                End If
            End Function
        tb_ConnectState.FontSize = CalculateFontSize.Invoke
    End Sub

    ''' <summary>
    ''' Seeds the block's size at half the border height, builds a matching GDI+ font, and returns
    ''' the size that TextHelper.FontResize computes for that text in the border's box. The Using
    ''' block disposes the font.
    ''' </summary>
    Private Function AutoFontSize(textBlock As TextBlock, border As Border) As Double
        textBlock.FontSize = border.ActualHeight / 2
        Dim contentSize As New System.Drawing.SizeF With {.Height = border.ActualHeight, .Width = border.ActualWidth}
        Using font As New System.Drawing.Font(textBlock.FontFamily.ToString(), textBlock.FontSize)
            Return CalleTro.Common.TextHelper.FontResize(contentSize, textBlock.Text, font)
        End Using
    End Function

    ''' <summary>
    ''' This is a fixed minimum height that the group control multiplies by its sensor count.
    ''' </summary>
    Public ReadOnly Property mMinHeight As Double
        Get
            Return 40
        End Get
    End Property

End Class
