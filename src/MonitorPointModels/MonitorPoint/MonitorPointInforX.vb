Namespace MonitorPointModels.MonitorPoint

''' <summary>
''' Plain data twin of MonitorPointInfor, with the same property names and types but no change
''' notification, and a List in place of an ObservableCollection.
''' </summary>
Public Class MonitorPointInforX

#Region "传感器设置相关属性"

    ''' <summary>
    ''' 用于绑定UI时 绑定附加数据
    ''' </summary>
    ''' <returns></returns>
    Public Property Tag As Object

#End Region

#Region "判断相关属性"

    ''' <summary>
    ''' 传感器的激活状态
    ''' </summary>
    ''' <returns></returns>
    Public Property SensorActiveState As Enums.SensorDeviceActiveState

    ''' <summary>
    ''' 用于判断同一个监测点对象是同一个
    ''' </summary>
    ''' <returns></returns>
    Public Property ID As String

    ''' <summary>
    ''' 用于监测点的排序
    ''' </summary>
    ''' <returns></returns>
    Public Property Index As Integer
#End Region

    ''' <summary>
    ''' 监测点名称
    ''' </summary>
    ''' <returns></returns>
    Public Property Name As String
    ''' <summary>
    ''' 是否启用
    ''' </summary>
    ''' <returns></returns>
    Public Property IsEnable As Boolean

#Region "力科24串口数据服务器相关配置"

    ''' <summary>
    ''' 串口数据服务器IP地址
    ''' </summary>
    ''' <returns></returns>
    Public Property IPAddressOfSerialServer As String

    ''' <summary>
    ''' 串口数据服务器开放端口
    ''' </summary>
    ''' <returns></returns>
    Public Property PortOfSerialServer As Integer

    ''' <summary>
    ''' 串口数据服务器中LED显示器是否启用 
    ''' </summary>
    ''' <returns></returns>
    Public Property LEDDisplayIsEnable As Boolean
    ''' <summary>
    ''' 发送LED数据的间隔
    ''' </summary>
    ''' <returns></returns>
    Public Property DataSendCycleOfLEDDisplay As Integer

    ''' <summary>
    ''' LED 显示卡类型
    ''' </summary>
    ''' <returns></returns>
    Public Property LEDDisplayCardType As String

    ''' <summary>
    ''' LED 卡 ID
    ''' </summary>
    ''' <returns></returns>
    Public Property LEDDisplayCardID As Integer

    ''' <summary>
    ''' LED 显示器IP地址
    ''' </summary>
    ''' <returns></returns>
    Public Property IPAddressOfLEDDisplay As String

    ''' <summary>
    ''' 在LED显示器上面显示的文本
    ''' </summary>
    ''' <returns></returns>
    Public Property TextOfLEDDisplay As String

    ''' <summary>
    ''' Changing a name or type here without changing MonitorPointInfor breaks the one-for-one match
    ''' between the two classes.
    ''' </summary>
    Public Property ClientDisplayIsEnable As Boolean

    ''' <summary>
    ''' 客户端显示器IP地址
    ''' </summary>
    ''' <returns></returns>
    Public Property IPAddressOfClientDisplay As String

    ''' <summary>
    ''' 客户端显示器 端口
    ''' </summary>
    ''' <returns></returns>
    Public Property PortOfClientDisplay As String

#End Region

#Region "传感器设备列表"

    ''' <summary>
    ''' The list starts empty, not Nothing; editing it raises no events, unlike the
    ''' ObservableCollection in MonitorPointInfor.
    ''' </summary>
    Public Property SensorDeviceList As New List(Of SensorDeviceModels.SensorDevice.SensorDeviceInfor)

#End Region

End Class
End Namespace
