' Reads a JSON value into a new T, except that a JSON array becomes Nothing instead of causing an
' error. It does this by loading the whole token first, checking its kind, and then either
' returning Nothing or populating a freshly created T. Writing hands the value straight back to
' the serializer.
Imports System.Text.UTF8Encoding
Imports System.Text.Encoding
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CalteVanERP
    Public Class NullResponseDeserializerJsonConverter(Of T)
        Inherits JsonConverter

        Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
            serializer.Serialize(writer, value)
        End Sub

        Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
            Dim retMember As Object
            ' Loading the full token moves the reader past the whole value, so the token can be
            ' checked and then read a second time.
            Dim item As JToken = JToken.Load(reader)
            ' For example, "response": [] gives Nothing, while "response": {"access_token":"x"}
            ' falls through to the Else branch.
            If item.Type = JTokenType.Array Then
                retMember = Nothing
            Else
                item.CreateReader()
                ' T needs a public parameterless constructor, because Activator.CreateInstance is
                ' used here.
                Dim obj As T = Activator.CreateInstance(GetType(T))
                serializer.Populate(item.CreateReader(), obj)
                retMember = obj
            End If
            Return retMember
        End Function

        Public Overrides Function CanConvert(objectType As Type) As Boolean
            ' Returns True when a T can be assigned to the requested type, which includes T itself
            ' and its base types.
            Return objectType.IsAssignableFrom(GetType(T))
        End Function

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return MyBase.CanWrite
            End Get
        End Property
    End Class
End Namespace
