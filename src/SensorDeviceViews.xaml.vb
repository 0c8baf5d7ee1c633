' Code-behind for a sensor device settings view. The constructor fills its combo boxes with fixed
' code lists, sensor categories and unit enum values, and checking the enable box raises
' EnableIsChanged with the view's DataContext.
Imports CalleTro.Controls
Imports CalleTro.DigitalFactory.iPCP.SensorDeviceModels
Imports CalleTro.DigitalFactory.iPCP.GeneralModels

Public Class SensorDeviceViews
    Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()
        ' Must come after InitializeComponent, which creates the combo boxes that initialize
        ' fills.
        initialize()
        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    Private Sub initialize()
        cb_RegisterAddress.ItemsSource = New String() {"0000", "0001", "0002", "0003", "0004"}
        cb_RegisterAddress.SelectedIndex = 0
        cb_DataAmount.ItemsSource = New String() {"0001", "0002", "0003", "0004"}
        cb_DataAmount.SelectedIndex = 0
        cb_DefMeasureDataSize.ItemsSource = New String() {"02", "04", "06", "08"}
        cb_DefMeasureDataSize.SelectedIndex = 0
        '传感器类别
        cb_SensorCategory.ItemsSource = GeneralSettings.getSensorCategorys.SensorCategory
        '单位
        cb_Unit.ItemsSource = [Enum].GetValues(GetType(Enums.UnitName)).Cast(Of Enums.UnitName).ToList
    End Sub

    Public Event EnableIsChanged(ByVal SettingsValue As SensorDevice.SensorDeviceInfor)

    Private Sub cb_DeviceIsEnable_Checked(sender As Object, e As RoutedEventArgs)
        ' DataContext is passed as the SensorDeviceInfor argument, so it must hold that type or
        ' the conversion fails.
        RaiseEvent EnableIsChanged(Me.DataContext)
    End Sub
End Class
