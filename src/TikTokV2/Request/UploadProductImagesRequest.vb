' Uploads product images by POSTing the serialized request body, with app_key, access_token, sign
' and timestamp in the query string. The sign comes from GenerateSHA256 over the endpoint path,
' app_key and timestamp. The same timestamp and sign are also written into the body before it is
' serialized.
Imports ValbeRo.TikTokV2
Imports ValbeRo.TikTokV2.POCO
Namespace TikTokV2.Request
Public Class UploadProductImagesRequest
    Inherits TikTokRequestBaseV2
    Private Const REQUEST_URL As String = "/api/products/upload_imgs"
    Public Sub New(ByVal baseUrl As String, ByVal MyStore As SmartTikTokStoreV2, ByVal CalteVanERPDebug As TikTok_RequestDebugInfo)
        MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
    End Sub
    ''' <summary>
    ''' Any exception raised while sending or reading the request is passed on to the caller, so a
    ''' failure and its cause can be detected there.
    ''' </summary>
    Public Function DoRequest(ByVal requestBody As UploadProductImages_RequestBody) As UploadProductImages_ResponseParam
        ' This starts as an empty object, but a completed request replaces it with the
        ' deserialized result, which is Nothing when the reply cannot be parsed.
        Dim ret As New UploadProductImages_ResponseParam
        Try
            Using paramWebClient As New Net.WebClient
                ' Headers are set here instead of through SetDefaultHeader, so no
                ' x-tts-access-token header is sent; the token goes in the query string instead.
                paramWebClient.Headers.Set("Content-Type", "application/json")
                paramWebClient.Headers.Set("Accept", "application/json")
                Dim queries As New Dictionary(Of String, String)
                queries.Add("app_key", MyStore.TikTokAppKey)
                queries.Add("timestamp", UnixTime)
                Dim sign As String = Me.GenerateSHA256(REQUEST_URL, queries)

                ' These are set before DoJsonSerialize so that they also appear in the posted
                ' JSON.
                requestBody.timestamp = UnixTime
                requestBody.sign = sign

                Dim requestQueries As String = $"?app_key={MyStore.TikTokAppKey}&access_token={MyStore.TikTokAccessToken}&sign={sign}&timestamp={UnixTime}"

                Dim RequestUrl As String = Me.BaseUrl & REQUEST_URL & requestQueries
                TikTokDebug.RequestUrl = RequestUrl

                Dim requestBodyJson As String = Me.DoJsonSerialize(requestBody)
                TikTokDebug.LastRequestJson = requestBodyJson

                Dim responseResult As String = paramWebClient.UploadString(RequestUrl, "POST", requestBodyJson)
                TikTokDebug.LastResponseJson = responseResult

                ret = DoJsonDeserialize(Of UploadProductImages_ResponseParam)(responseResult)
            End Using
        Catch ex As Exception
            Throw

        End Try
        Return ret
    End Function
End Class
End Namespace
