' Defines sensor-device configuration objects for data binding through MvvmLight's ViewModelBase,
' where most setters raise PropertyChanged with the property's name. SensorDeviceInfor holds
' identity, category, enable flag, unit, the valid and criterion ranges, a tolerance, an RS485
' address and the MODBUS command and reply-format objects. DataOfSensor is a plain record for one
' reading, with no change notification. getSensorDeviceInforOfCategory selects the devices of one
' category from a monitor point.
Imports CalleTro.DigitalFactory.iPCP.Enums
Imports CalleTro.DigitalFactory.iPCP.MonitorPointModels.MonitorPoint
Imports GalaSoft.MvvmLight

Namespace SensorDeviceModels.SensorDevice

    Public Class SensorDeviceInfor
        Inherits ViewModelBase
        ''' <summary>
        ''' Creates both nested MODBUS objects so a new device never starts with them as Nothing.
        ''' Json.NET calls this constructor, so JSON that lacks those fields keeps these empty
        ''' objects.
        ''' </summary>
        Sub New()
            DeviceCommand = New MODBUSCommand
            DataCodeFormat = New MODBUSReturnedDataFormat
        End Sub

        ''' <summary>
        ''' Compares Category with string equality and keeps the point's device order; no match
        ''' gives an empty list.
        ''' </summary>
        Shared Function getSensorDeviceInforOfCategory(MonitorPoint As MonitorPointInforX, CategoryName As String) As List(Of SensorDeviceInfor)
            Dim SensorDeviceList As New List(Of SensorDeviceInfor)
            For c = 0 To MonitorPoint.SensorDeviceList.Count - 1
                If MonitorPoint.SensorDeviceList(c).Category = CategoryName Then
                    SensorDeviceList.Add(MonitorPoint.SensorDeviceList(c))
                End If
            Next
            Return SensorDeviceList
        End Function

        ''' <summary>
        ''' Declared without a type, so it is Object.
        ''' </summary>
        Public Property Tag
        Public Property ParentID As String
        Public Property ID As String

        ''' <summary>
        ''' MonitorStation's converters sort devices by this value.
        ''' </summary>
        Public Property Index As Integer
            Get
                Return _Index
            End Get
            Set(value As Integer)
                _Index = value
                ' The string must equal the property name; renaming the property without updating
                ' it silently breaks bindings.
                RaisePropertyChanged("Index")
            End Set
        End Property
        Private _Index As Integer
        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(value As String)
                _Name = value
                RaisePropertyChanged("Name")
            End Set
        End Property
        Private _Name As String
        ''' <summary>
        ''' This is the key that getSensorDeviceInforOfCategory matches against.
        ''' </summary>
        Public Property Category As String
            Get
                Return _Category
            End Get
            Set(value As String)
                _Category = value
                RaisePropertyChanged("Category")
            End Set
        End Property
        Private _Category As String
        ''' <summary>
        ''' getActivatedMonitorPoints drops devices whose flag is False.
        ''' </summary>
        Public Property IsEnable As Boolean
            Get
                Return _IsEnable
            End Get
            Set(value As Boolean)
                _IsEnable = value
                RaisePropertyChanged("IsEnable")
            End Set
        End Property
        Private _IsEnable As Boolean
        Public Property Unit As UnitName
            Get
                Return _Unit
            End Get
            Set(value As UnitName)
                _Unit = value
                RaisePropertyChanged("Unit")
            End Set
        End Property
        Private _Unit As UnitName
        ''' <summary>
        ''' This setting and the three range settings after it are stored as they are given; no
        ''' setter checks that a minimum is below its maximum.
        ''' </summary>
        Public Property MinRangeOfValidData As Double
            Get
                Return _MinRangeOfValidData
            End Get
            Set(value As Double)
                _MinRangeOfValidData = value
                RaisePropertyChanged("MinRangeOfValidData")
            End Set
        End Property

        Private _MinRangeOfValidData As Double

        Public Property MaxRangeOfValidData As Double
            Get
                Return _MaxRangeOfValidData
            End Get
            Set(value As Double)
                _MaxRangeOfValidData = value
                RaisePropertyChanged("MaxRangeOfValidData")
            End Set
        End Property

        Private _MaxRangeOfValidData As Double

        Public Property MinRangeOfCriterionData As Double
            Get
                Return _MinRangeOfCriterionData
            End Get
            Set(value As Double)
                _MinRangeOfCriterionData = value
                RaisePropertyChanged("MinRangeOfCriterionData")
            End Set
        End Property

        Private _MinRangeOfCriterionData As Double

        Public Property MaxRangeOfCriterionData As Double
            Get
                Return _MaxRangeOfCriterionData
            End Get
            Set(value As Double)
                _MaxRangeOfCriterionData = value
                RaisePropertyChanged("MaxRangeOfCriterionData")
            End Set
        End Property

        Private _MaxRangeOfCriterionData As Double

        Public Property ToleranceOfData As Double
            Get
                Return _ToleranceOfData
            End Get
            Set(value As Double)
                _ToleranceOfData = value
                RaisePropertyChanged("ToleranceOfData")
            End Set
        End Property

        Private _ToleranceOfData As Double


        Public Property RS485Address As Integer
            Get
                Return _RS485Address
            End Get
            Set(value As Integer)
                _RS485Address = value
                RaisePropertyChanged("RS485Address")
            End Set
        End Property
        Private _RS485Address As Integer
        ''' <summary>
        ''' An auto-property that raises no change notification, unlike the properties above it.
        ''' </summary>
        Public Property RS485IsRepeat As Boolean
        ''' <summary>
        ''' These two are set in the constructor but raise no notification when replaced.
        ''' </summary>
        Public Property DeviceCommand As MODBUSCommand
        Public Property DataCodeFormat As MODBUSReturnedDataFormat

    End Class

    ''' <summary>
    ''' Holds a reading in both decimal and hex-string form, together with the device's connection
    ''' state.
    ''' </summary>
    Public Class DataOfSensor
        Public Property ID As String
        Public Property Index As Integer
        Public Property Category As String
        Public Property Name As String
        Public Property DataOfDec As Double
        Public Property DataOfHex As String
        Public Property Unit As UnitName
        Public Property ConnectStateOfDevice As ConnectState
    End Class

    ''' <summary>
    ''' Stores the command bytes as an array and the register address and data count as strings,
    ''' with notification only on the two strings.
    ''' </summary>
    Public Class MODBUSCommand
        Inherits ViewModelBase
        ''' <summary>
        ''' 命令码
        ''' </summary>
        Public Property CommandCode() As Byte()
        ''' <summary>
        ''' 寄存器地址
        ''' </summary>
        Public Property RegisterAddress() As String
            Get
                Return _RegisterAddress
            End Get
            Set(value As String)
                _RegisterAddress = value
                RaisePropertyChanged("RegisterAddress")
            End Set
        End Property

        Private _RegisterAddress As String
        ''' <summary>
        ''' 测点数据个数
        ''' </summary>
        Public Property DataAmount() As String
            Get
                Return _DataAmount
            End Get
            Set(value As String)
                _DataAmount = value
                RaisePropertyChanged("DataAmount")
            End Set
        End Property

        Private _DataAmount As String
    End Class

    ''' <summary>
    ''' The byte size is a notifying string; datasLength is a plain integer with no notification.
    ''' </summary>
    Public Class MODBUSReturnedDataFormat
        Inherits ViewModelBase
        ''' <summary>
        ''' 测量数据所占字节数
        ''' </summary>
        Public Property DefMeasureDataSize() As String
            Get
                Return _DefMeasureDataSize
            End Get
            Set(value As String)
                _DefMeasureDataSize = value
                RaisePropertyChanged("DefMeasureDataSize")
            End Set
        End Property

        Private _DefMeasureDataSize As String
        Public Property datasLength As Integer
    End Class
End Namespace
