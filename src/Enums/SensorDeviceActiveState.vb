Namespace Enums
''' <summary>
''' 传感器设备上线状态
''' </summary>
Public Enum SensorDeviceActiveState
    ''' <summary>
    ''' IsAll is 0, IsPart 1 and IsNothing 2; StateToColor maps each to a fill.
    ''' </summary>
    IsAll = 0
    IsPart
    IsNothing
End Enum
End Namespace
