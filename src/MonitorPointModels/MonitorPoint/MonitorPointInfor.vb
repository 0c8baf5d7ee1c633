' Holds the settings of one monitor point for WPF data binding: its identity and order, enable
' flag, sensor activation state, serial data server endpoint, LED display options, client display
' endpoint, and its sensor devices. Most properties keep a private backing field and call
' RaisePropertyChanged with their own name on every set, so bound controls refresh. Tag and ID are
' plain auto-properties and raise no change event, so bindings to them do not see later changes.
Imports GalaSoft.MvvmLight

Namespace MonitorPointModels.MonitorPoint

''' <summary>
''' With no constructor, strings start as Nothing, numbers at 0, flags at False and the enum at its
''' zero value.
''' </summary>
Public Class MonitorPointInfor
    Inherits ViewModelBase

    ''' <summary>
    ''' Setters write these fields and then notify. Assigning a field directly from inside the class
    ''' changes the value without a PropertyChanged, which leaves bound views stale.
    ''' </summary>
    Private _Name As String
    Private _IsEnable As Boolean
    Private _SensorActiveState As Enums.SensorDeviceActiveState
    Private _Index As Integer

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
        Set(value As Enums.SensorDeviceActiveState)
            ' The string must equal the property name exactly, because bindings match on it; a
            ' typo leaves the UI showing the old value. No equality check comes first, so setting
            ' the same value again still fires the event.
            _SensorActiveState = value
            RaisePropertyChanged("SensorActiveState")
        End Set
        Get
            Return _SensorActiveState
        End Get
    End Property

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
        Set(value As Integer)
            _Index = value
            RaisePropertyChanged("Index")
        End Set
        Get
            Return _Index
        End Get
    End Property
#End Region

    ''' <summary>
    ''' 监测点名称
    ''' </summary>
    ''' <returns></returns>
    Public Property Name As String
        Set(value As String)
            _Name = value
            RaisePropertyChanged("Name")
        End Set
        Get
            Return _Name
        End Get
    End Property
    ''' <summary>
    ''' 是否启用
    ''' </summary>
    ''' <returns></returns>
    Public Property IsEnable As Boolean
        Set(value As Boolean)
            _IsEnable = value
            RaisePropertyChanged("IsEnable")
        End Set
        Get
            Return _IsEnable
        End Get
    End Property

#Region "力科24串口数据服务器相关配置"

    ''' <summary>
    ''' Stored exactly as assigned; the address string is not parsed or checked.
    ''' </summary>
    Private _IPAddressOfSerialServer As String

    ''' <summary>
    ''' 串口数据服务器IP地址
    ''' </summary>
    ''' <returns></returns>
    Public Property IPAddressOfSerialServer As String
        Set(value As String)
            _IPAddressOfSerialServer = value
            RaisePropertyChanged("IPAddressOfSerialServer")
        End Set
        Get
            Return _IPAddressOfSerialServer
        End Get
    End Property

    ''' <summary>
    ''' Any Integer is accepted, including 0 or negative values; no port range is enforced.
    ''' </summary>
    Private _PortOfSerialServer As Integer

    ''' <summary>
    ''' 串口数据服务器开放端口
    ''' </summary>
    ''' <returns></returns>
    Public Property PortOfSerialServer As Integer
        Set(value As Integer)
            _PortOfSerialServer = value
            RaisePropertyChanged("PortOfSerialServer")
        End Set
        Get
            Return _PortOfSerialServer
        End Get
    End Property

    Private _LEDDisplayIsEnable As Boolean

    ''' <summary>
    ''' 串口数据服务器中LED显示器是否启用 
    ''' </summary>
    ''' <returns></returns>
    Public Property LEDDisplayIsEnable As Boolean
        Set(value As Boolean)
            _LEDDisplayIsEnable = value
            RaisePropertyChanged("LEDDisplayIsEnable")
        End Set
        Get
            Return _LEDDisplayIsEnable
        End Get
    End Property

    ''' <summary>
    ''' Stored as given with no lower bound, so 0 or a negative value passes through unchanged.
    ''' </summary>
    Private _DataSendCycleOfLEDDisplay As Integer

    ''' <summary>
    ''' 发送LED数据的间隔
    ''' </summary>
    ''' <returns></returns>
    Public Property DataSendCycleOfLEDDisplay As Integer
        Set(value As Integer)
            _DataSendCycleOfLEDDisplay = value
            RaisePropertyChanged("DataSendCycleOfLEDDisplay")
        End Set
        Get
            Return _DataSendCycleOfLEDDisplay
        End Get
    End Property

    ''' <summary>
    ''' Card type is free text and card ID an unchecked Integer; neither is validated against the
    ''' other.
    ''' </summary>
    Private _LEDDisplayCardType As String

    ''' <summary>
    ''' LED 显示卡类型
    ''' </summary>
    ''' <returns></returns>
    Public Property LEDDisplayCardType As String
        Set(value As String)
            _LEDDisplayCardType = value
            RaisePropertyChanged("LEDDisplayCardType")
        End Set
        Get
            Return _LEDDisplayCardType
        End Get
    End Property

    Private _LEDDisplayCardID As Integer

    ''' <summary>
    ''' LED 卡 ID
    ''' </summary>
    ''' <returns></returns>
    Public Property LEDDisplayCardID As Integer
        Set(value As Integer)
            _LEDDisplayCardID = value
            RaisePropertyChanged("LEDDisplayCardID")
        End Set
        Get
            Return _LEDDisplayCardID
        End Get
    End Property

    Private _IPAddressOfLEDDisplay As String
    ''' <summary>
    ''' LED 显示器IP地址
    ''' </summary>
    ''' <returns></returns>
    Public Property IPAddressOfLEDDisplay As String
        Set(value As String)
            _IPAddressOfLEDDisplay = value
            RaisePropertyChanged("IPAddressOfLEDDisplay")
        End Set
        Get
            Return _IPAddressOfLEDDisplay
        End Get
    End Property

    Private _TextOfLEDDisplay As String
    ''' <summary>
    ''' 在LED显示器上面显示的文本
    ''' </summary>
    ''' <returns></returns>
    Public Property TextOfLEDDisplay As String
        Set(value As String)
            _TextOfLEDDisplay = value
            RaisePropertyChanged("TextOfLEDDisplay")
        End Set
        Get
            Return _TextOfLEDDisplay
        End Get
    End Property

    ''' <summary>
    ''' Enable flag for the client display, which goes with the IP and port below. Nothing links the
    ''' three, so clearing this flag leaves the address values in place.
    ''' </summary>
    Private _ClientDisplayIsEnable As Boolean


    Public Property ClientDisplayIsEnable As Boolean
        Set(value As Boolean)
            _ClientDisplayIsEnable = value
            RaisePropertyChanged("ClientDisplayIsEnable")
        End Set
        Get
            Return _ClientDisplayIsEnable
        End Get
    End Property

    Private _IPAddressOfClientDisplay As String

    ''' <summary>
    ''' 客户端显示器IP地址
    ''' </summary>
    ''' <returns></returns>
    Public Property IPAddressOfClientDisplay As String
        Set(value As String)
            _IPAddressOfClientDisplay = value
            RaisePropertyChanged("IPAddressOfClientDisplay")
        End Set
        Get
            Return _IPAddressOfClientDisplay
        End Get
    End Property

    ''' <summary>
    ''' Unlike PortOfSerialServer, this port is a String, so nothing checks that it is numeric.
    ''' </summary>
    Private _PortOfClientDisplay As String

    ''' <summary>
    ''' 客户端显示器 端口
    ''' </summary>
    ''' <returns></returns>
    Public Property PortOfClientDisplay As String
        Set(value As String)
            _PortOfClientDisplay = value
            RaisePropertyChanged("PortOfClientDisplay")
        End Set
        Get
            Return _PortOfClientDisplay
        End Get
    End Property

#End Region

#Region "传感器设备列表"

    ''' <summary>
    ''' Starts with a ready instance, so it is not Nothing unless reassigned. The collection reports
    ''' its own adds and removals, but assigning a new collection raises no PropertyChanged, so
    ''' bindings keep the old one.
    ''' </summary>
    Public Property SensorDeviceList As New ObjectModel.ObservableCollection(Of SensorDeviceModels.SensorDevice.SensorDeviceInfor)

#End Region

End Class

End Namespace
