' Fetches the shops the app is authorized for by sending a GET request with app_key, timestamp and
' sign in the query string, then deserializes the reply. The sign comes from the base class's
' GenerateSHA256 over the endpoint path, app_key and timestamp. The request URL, the serialized
' parameters and the raw response are recorded on the shared debug object as each is produced. It
' returns Nothing after an HTTP error or when the reply cannot be parsed, and an HTTP error body
' is also shown in a message box.
Imports ValbeRo.TikTokV2.POCO

Namespace TikTokV2.Request
Public Class GetAuthorizedShopRequest
    Inherits TikTokRequestBaseV2
    Private Const REQUEST_URL As String = "/authorization/202309/shops"
    Public Sub New(ByVal baseUrl As String, ByVal MyStore As SmartTikTokStoreV2, ByVal CalteVanERPDebug As TikTok_RequestDebugInfo)
        MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
    End Sub
    Public Function DoRequest(ByVal paramAccessToken As GetAuthorizedShop_RequestParam) As GetAuthorizedShop_ResponseParam
        Dim ret As GetAuthorizedShop_ResponseParam = Nothing
        Try
            Using paramWebClient As New Net.WebClient
                ' The access token travels only in the x-tts-access-token header set here, because
                ' the query string carries just app_key, timestamp and sign.
                SetDefaultHeader(paramWebClient)

                Dim queries As New Dictionary(Of String, String)
                queries.Add("app_key", paramAccessToken.app_key)
                queries.Add("timestamp", UnixTime)
                ' The signed timestamp and the one placed in the URL are both UnixTime, which is
                ' fixed when the instance is built, so they always match.
                Dim sign As String = Me.GenerateSHA256(REQUEST_URL, queries)

                paramAccessToken.timestamp = UnixTime
                paramAccessToken.sign = sign
                Dim requestQueries As String = $"?app_key={paramAccessToken.app_key}&timestamp={paramAccessToken.timestamp}&sign={paramAccessToken.sign}"
                Dim RequestUrl As String = Me.BaseUrl & REQUEST_URL & requestQueries
                TikTokDebug.RequestUrl = RequestUrl

                ' The parameters are serialized only for the debug record, because DownloadString
                ' sends a GET with no body.
                Dim requestBodyJson As String = Me.DoJsonSerialize(paramAccessToken)
                TikTokDebug.LastRequestJson = requestBodyJson

                Dim responseResult As String = paramWebClient.DownloadString(RequestUrl)
                TikTokDebug.LastResponseJson = responseResult

                ret = DoJsonDeserialize(Of GetAuthorizedShop_ResponseParam)(responseResult)
            End Using
        Catch ex As Net.WebException
            ' Only WebException is caught, so other exceptions reach the caller; when there is no
            ' response, such as after a connection failure, nothing is recorded and Nothing is
            ' returned.
            If ex.Response IsNot Nothing Then
                Using responseStream As IO.Stream = ex.Response.GetResponseStream()
                    Using reader As New IO.StreamReader(responseStream)
                        Dim responseContent As String = reader.ReadToEnd()

                        MessageBox.Show(responseContent, "Error retrieve warehousee list", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        TikTokDebug.LastResponseJson = responseContent
                    End Using
                End Using
            End If
        End Try
        Return ret
    End Function

End Class
End Namespace
