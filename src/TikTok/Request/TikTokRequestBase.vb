' Shared base for the TikTok request classes: it holds the store, the debug record and the base
' URL, and fixes one Unix timestamp per instance. It also supplies JSON helpers with lenient
' settings and the HMAC-SHA256 signer that subclasses call on their parameter dictionary before
' building the query.
Imports Newtonsoft.Json
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports ValbeRo.TikTok

Namespace TikTok.Request
Public MustInherit Class TikTokRequestBase
    Public Property MyStore As SmartTikTokStore
    Public Property TikTokDebug As TikTok_RequestDebugInfo
    Public Property BaseUrl As String

    Public Property UnixTime As Long
    Public Sub New(BaseUrl As String, MyStore As SmartTikTokStore, TikTokDebug As TikTok_RequestDebugInfo)
        Me.MyStore = MyStore
        Me.TikTokDebug = TikTokDebug
        Me.BaseUrl = BaseUrl
        ' Seconds since 1970-01-01 UTC, rounded by CLng to whole seconds; it is computed once, so
        ' every use within one request object carries the same timestamp.
        Me.UnixTime = CLng((CType(DateTime.UtcNow, DateTimeOffset) - New DateTimeOffset(1970, 1, 1, 0, 0, 0, TimeSpan.Zero)).TotalSeconds)
    End Sub

    Protected Function SetDefaultHeader(paramWebClient As WebClient) As WebClient
        paramWebClient.Headers.Set("Content-Type", "application/json")
        paramWebClient.Headers.Set("Access-Token", MyStore.TikTokAccessToken)
        paramWebClient.Headers.Set("Accept", "application/json")
        Return paramWebClient
    End Function

    Protected Function DoJsonSerialize(jsonObject As Object) As String
        Dim newJsonSetting As JsonSerializerSettings = GetJsonSerializerSetting()
        Dim Result As String = JsonConvert.SerializeObject(jsonObject, newJsonSetting)
        Return Result
    End Function

    Protected Function DoJsonDeserialize(Of T)(jsonString As String) As T
        Dim newJsonSetting As JsonSerializerSettings = GetJsonSerializerSetting()
        Dim newObj As T = JsonConvert.DeserializeObject(Of T)(jsonString, newJsonSetting)
        Return newObj
    End Function

    ''' <summary>
    ''' Null properties are left out of serialized JSON, and JSON members with no matching property
    ''' are ignored when reading.
    ''' </summary>
    Private Function GetJsonSerializerSetting() As JsonSerializerSettings
        Return New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore}
    End Function


    ''' <summary>
    ''' Keys are sorted, then the string secret + path + key1 + value1 + key2 + value2 ... + secret
    ''' is hashed with HMAC-SHA256 keyed by that same secret; for {timestamp, app_key} the order
    ''' becomes app_key, then timestamp.
    ''' </summary>
    Public Function GenerateSHA256(path As String, queries As Dictionary(Of String, String)) As String
        Dim sortedKeys As List(Of String) = New List(Of String)(queries.Keys)
        sortedKeys.Sort()

        Dim toSign = MyStore.TikTokAppSecret & path
        For Each key As String In sortedKeys
            toSign = toSign & key & queries(key)
        Next

        toSign = toSign & MyStore.TikTokAppSecret

        Dim secret = MyStore.TikTokAppSecret
        Using hmac = New HMACSHA256(Encoding.UTF8.GetBytes(secret))

            ' BitConverter gives the 32-byte hash as dash-separated hex; removing the dashes and
            ' lowercasing yields 64 lowercase hex characters.
            Return BitConverter.ToString(hmac.ComputeHash(Encoding.UTF8.GetBytes(toSign))).Replace("-", "").ToLower
        End Using
    End Function

End Class
End Namespace
