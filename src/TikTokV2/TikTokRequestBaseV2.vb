' Provides the shared base for the request classes. It holds the store settings, the shared debug
' record, the base URL and a Unix timestamp taken once at construction, and supplies headers, JSON
' helpers and two HMAC-SHA256 signers. Subclasses use UnixTime in both the signed values and the
' URL, so every call through one instance sends the same timestamp. GenerateSHA256 signs a path
' with its queries, while GenerateSignature also drops access_token and sign, sorts by key and can
' include the body.
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace TikTokV2
Public MustInherit Class TikTokRequestBaseV2
    Public Property MyStore As SmartTikTokStoreV2
    Public Property TikTokDebug As TikTok_RequestDebugInfo


    Property BaseUrl As String
    Property UnixTime As Long
    Sub New(ByVal BaseUrl As String, ByVal MyStore As SmartTikTokStoreV2, ByVal TikTokDebug As TikTok_RequestDebugInfo)
        Me.MyStore = MyStore
        Me.TikTokDebug = TikTokDebug
        Me.BaseUrl = BaseUrl
        ' This counts whole seconds since the Unix epoch, rounded by CLng, and a long-lived
        ' instance keeps sending this same value.
        Me.UnixTime = CLng((DateTimeOffset.UtcNow - New DateTimeOffset(1970, 1, 1, 0, 0, 0, TimeSpan.Zero)).TotalSeconds)
    End Sub
    ''' <summary>
    ''' It returns the same client for chaining, and it needs MyStore to be set because the token is
    ''' read from it.
    ''' </summary>
    Protected Function SetDefaultHeader(ByVal paramWebClient As Net.WebClient) As Net.WebClient
        paramWebClient.Headers.Set("Content-Type", "application/json")
        paramWebClient.Headers.Set("x-tts-access-token", MyStore.TikTokAccessToken)
        paramWebClient.Headers.Set("Accept", "application/json")
        Return paramWebClient
    End Function
    ''' <summary>
    ''' Null properties are left out of the JSON, so unset optional fields are not sent.
    ''' </summary>
    Protected Function DoJsonSerialize(ByVal jsonObject As Object) As String
        Dim JsonSettings As JsonSerializerSettings = GetJsonSerializerSetting()
        Return JsonConvert.SerializeObject(jsonObject, JsonSettings)
    End Function
    ''' <summary>
    ''' Any parse failure yields Nothing, so by return value alone a caller cannot tell a bad reply
    ''' from a failed request.
    ''' </summary>
    Public Function DoJsonDeserialize(Of T)(jsonResponse As String) As T
        Try
            Return JsonConvert.DeserializeObject(Of T)(jsonResponse)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Private Function GetJsonSerializerSetting() As JsonSerializerSettings
        Dim JsonSettings As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore}
        Return JsonSettings
    End Function
    ''' <summary>
    ''' This builds secret + path + each key and value + secret, computes an HMAC of it keyed with
    ''' the same secret, and returns 64 lowercase hex characters.
    ''' </summary>
    Function GenerateSHA256(ByVal path As String, ByVal queries As Dictionary(Of String, String)) As String
        Dim keysList As List(Of String) = New List(Of String)(queries.Keys)
        keysList.Sort()

        Dim message As String = MyStore.TikTokAppSecret & path
        ' Concatenate queries with their values
        For Each key As KeyValuePair(Of String, String) In queries
            message = message & key.Key & key.Value
        Next

        ' Append secret at the end
        message += MyStore.TikTokAppSecret

        ' Create an HMACSHA256 object with the provided key
        Dim hashBytes As Byte()
        Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(MyStore.TikTokAppSecret))

            ' Compute the hash of the message
            hashBytes = hmac.ComputeHash(Encoding.UTF8.GetBytes(message))
        End Using

        ' Convert the hash bytes to a hex string
        Dim hashHex As String = BitConverter.ToString(hashBytes).Replace("-", "").ToLower()

        ' Return the computed SHA256 result
        Return hashHex
    End Function
    Function GenerateSignature(path As String, params As Dictionary(Of String, String), Optional body As String = Nothing) As String
        ' 1. Filter parameters
        Dim excludedKeys As New List(Of String) From {"access_token", "sign"}
        ' This removes access_token and sign, so a dictionary that already holds them still
        ' produces the same signature.
        Dim remainParams As Dictionary(Of String, String) = params.Where(Function(p) Not excludedKeys.Contains(p.Key)).ToDictionary(Function(p) p.Key, Function(p) p.Value)

        ' 2. Sort in alphabetical order
        Dim sortedParams As List(Of KeyValuePair(Of String, String)) = remainParams.OrderBy(Function(p) p.Key).ToList()

        ' Put api path
        Dim signString As String = path

        ' 3. Concatenate request parameters
        For Each kvp As KeyValuePair(Of String, String) In sortedParams
            ' For example, path /p with app_key=k and timestamp=1 gives "/papp_kkey" wait
            signString += kvp.Key & kvp.Value
        Next

        ' 4. Append the request body (except for multipart/form-data requests)
        If Not body Is Nothing Then
            ' The body is appended unchanged, so it must be exactly the string that is sent; when
            ' it is Nothing, only the path and parameters are signed.
            signString += body
        End If

        ' 5. Wrap the string with the app secret.
        signString = MyStore.TikTokAppSecret & signString & MyStore.TikTokAppSecret
        Dim sign As String

        ' 6. Calculate the digest with the HMAC_SHA256 algorithm.
        Using sha256 As New HMACSHA256(Encoding.UTF8.GetBytes(MyStore.TikTokAppSecret))
            Dim bytes As Byte() = sha256.ComputeHash(Encoding.UTF8.GetBytes(signString))
            ' Encode the digest bytes to hexadecimal string
            sign = BitConverter.ToString(bytes).Replace("-", "").ToLower()
        End Using

        ' Return the generated signature
        Return sign
    End Function
End Class
End Namespace
