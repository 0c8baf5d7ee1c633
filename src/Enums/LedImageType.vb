' Two image modes labelled for showing or hiding over-limit data.
Imports System.ComponentModel

Namespace Enums
''' <summary>
''' 显示器图片类型
''' </summary>
Public Enum LedImageType
    <Description("显示超标数据")>
    normal
    <Description("不显示超标数据")>
    Exceeding
End Enum
End Namespace
