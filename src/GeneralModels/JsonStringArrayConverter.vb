Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace GeneralModels
''' <summary>
''' Reads a string array from a JSON array, or from a single string as a one-item array; writes it
''' as a JSON array.
''' </summary>
Public Class JsonStringArrayConverter
    Inherits JsonConverter

    Public Overrides Function CanConvert(objectType As Type) As Boolean
        Return objectType Is GetType(String())
    End Function

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        Dim token = JToken.Load(reader)
        Select Case token.Type
            Case JTokenType.Null : Return Nothing
            Case JTokenType.Array : Return token.ToObject(Of String())()
            Case Else : Return New String() {token.ToString()}
        End Select
    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        JToken.FromObject(value).WriteTo(writer)
    End Sub
End Class
End Namespace
