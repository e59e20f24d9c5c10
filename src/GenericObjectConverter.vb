Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Reads a value of type T that the API may send in another JSON form, such as "12" or "" for a
''' number. Null, an empty string or a value that cannot be converted gives T's default.
''' </summary>
Public Class GenericObjectConverter(Of T)
    Inherits JsonConverter

    Public Overrides Function CanConvert(objectType As Type) As Boolean
        Return objectType Is GetType(T)
    End Function

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        Dim myDefault As T = Nothing
        Dim myToken As JToken = JToken.Load(reader)
        If myToken.Type = JTokenType.Null OrElse myToken.Type = JTokenType.Undefined OrElse myToken.ToString = String.Empty Then Return myDefault
        Try
            Return myToken.ToObject(Of T)(serializer)
        Catch ex As Exception
            Try
                Return CType(Convert.ChangeType(myToken.ToString, GetType(T), Globalization.CultureInfo.InvariantCulture), T)
            Catch ex2 As Exception
                Return myDefault
            End Try
        End Try
    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        serializer.Serialize(writer, value)
    End Sub
End Class
