' Display card models keyed by explicit codes 7 and 22.
Imports System.ComponentModel

Namespace Enums
''' <summary>
''' 设备显示器类型
''' </summary>
Public Enum DisplayCardType
    <Description("I型")>
    EQ2011 = 7
    <Description("II型")>
    EQ2023 = 22
End Enum
End Namespace
