' Stand-in for the maker's CalleTro.Common library (not served by any registry): EnumHelper.
Imports System.ComponentModel
Imports System.Reflection

Public Class EnumHelper
    ''' <summary>The DescriptionAttribute text of an enum value, or its name when it has none.</summary>
    Public Shared Function GetDescriptionByEnum(value As [Enum]) As String
        Dim field As FieldInfo = value.GetType().GetField(value.ToString())
        If field Is Nothing Then Return value.ToString()
        Dim attribute = field.GetCustomAttribute(Of DescriptionAttribute)()
        Return If(attribute Is Nothing, value.ToString(), attribute.Description)
    End Function

    ''' <summary>The enum value whose description (or name) is the given text; the default value when none is.</summary>
    Public Shared Function GetEnumValueByDescription(Of T)(description As String) As T
        For Each value As [Enum] In [Enum].GetValues(GetType(T))
            If GetDescriptionByEnum(value) = description Then Return CType(CObj(value), T)
        Next
        Return Nothing
    End Function
End Class
