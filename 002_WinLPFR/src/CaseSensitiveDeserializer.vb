''' <summary>
''' Json.NET converter that, on read, keeps only JSON properties whose names exactly match a public
''' property of the target type and binds those through ToObject; on write it turns the value into a
''' JObject and writes it unchanged.
''' </summary>
Public Class CaseSensitiveDeserializer
    Inherits Newtonsoft.Json.JsonConverter

    Public Overrides Function CanConvert(objectType As Type) As Boolean
        Return True
    End Function


    Public Overrides Function ReadJson(ByVal reader As Newtonsoft.Json.JsonReader, ByVal objectType As Type, ByVal existingValue As Object, ByVal serializer As Newtonsoft.Json.JsonSerializer) As Object
        ' A JSON null yields Nothing without reading further.
        If reader.TokenType = Newtonsoft.Json.JsonToken.Null Then Return Nothing
        Dim joResult As Newtonsoft.Json.Linq.JObject = New Newtonsoft.Json.Linq.JObject()

        For Each o As Newtonsoft.Json.Linq.JProperty In Newtonsoft.Json.Linq.JToken.Load(reader).Children()
            ' GetProperty matches case-sensitively, so a key "name" is dropped for a property
            ' Name, and unknown keys never reach ToObject.
            If objectType.GetProperty(o.Name) IsNot Nothing Then
                joResult.Add(o)
            End If
        Next
        Return joResult.ToObject(objectType)
    End Function


    ''' <summary>
    ''' The value must serialize to a JSON object, or the cast to JObject fails.
    ''' </summary>
    Public Overrides Sub WriteJson(ByVal writer As Newtonsoft.Json.JsonWriter, ByVal value As Object, ByVal serializer As Newtonsoft.Json.JsonSerializer)
        Dim jo_result As Newtonsoft.Json.Linq.JObject = CType(Newtonsoft.Json.Linq.JToken.FromObject(value), Newtonsoft.Json.Linq.JObject)
        jo_result.WriteTo(writer)
    End Sub


End Class
