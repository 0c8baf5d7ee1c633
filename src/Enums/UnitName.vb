' Measurement units numbered from None as 0. Each Description holds the display symbol, such as ℃
' for Temperature.
Imports System.ComponentModel

Namespace Enums
''' <summary>
''' 单位
''' </summary>
Public Enum UnitName
    <Description("无")>
    None = 0
    <Description("us")>
    Conductivity
    <Description("℃")>
    Temperature
    <Description("%RH")>
    Humidity
    <Description("kW")>
    Power
    <Description("度")>
    kilowatt_hour
End Enum
End Namespace
