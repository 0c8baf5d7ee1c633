Namespace Enums
''' <summary>
''' 设备下拉框更改来源
''' </summary>
Public Enum OperationSource
    ''' <summary>
    ''' Marks whether a device combo box change came from loading (0) or the user (1).
    ''' </summary>
    AutomaticLoaded = 0
    ManualChange = 1
End Enum
End Namespace
