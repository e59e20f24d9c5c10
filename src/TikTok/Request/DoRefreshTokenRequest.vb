' Exchanges a refresh token for new tokens with a GET request whose parameters, app secret
' included, all sit in the query string. The URL is built from a fixed path and no signature is
' computed. The serialized request object is only recorded in the debug info and is not sent as a
' body. The raw response text is stored for debugging before it is deserialized into the response
' object.
Imports System.Net
Imports ValbeRo.TikTok.POCO

Namespace TikTok.Request

    Public Class DoRefreshTokenRequest
        Inherits TikTokRequestBase
        Private Const REQUEST_URL As String = "/api/v2/token/refresh"
        Public Sub New(baseUrl As String, MyStore As SmartTikTokStore, CalteVanERPDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
        End Sub
        Public Function DoRequest(paramAccessToken As DoRefreshToken_RequestParam) As DoRefreshToken_ResponseParam
            Dim responeParam As DoRefreshToken_ResponseParam = Nothing
            Using client As New WebClient()
                client.Headers.Set("Content-Type", "application/json")
                client.Headers.Set("Accept", "application/json")

                'no need to create signature with api/v2/token/refresh
                Dim url = REQUEST_URL

                'add mandatory GET parameters
                Dim getParams = String.Format("?app_key={0}&app_secret={1}&refresh_token={2}&grant_type={3}",
                                              paramAccessToken.app_key,
                                              paramAccessToken.app_secret,
                                              paramAccessToken.refresh_token,
                                              paramAccessToken.grant_type)

                Dim fullUrl = BaseUrl & url & getParams
                TikTokDebug.RequestUrl = fullUrl
                Dim refreshRequestJson = DoJsonSerialize(paramAccessToken)

                TikTokDebug.LastRequestJson = refreshRequestJson
                'no payload to be added
                Dim responseJson = client.DownloadString(fullUrl)
                TikTokDebug.LastResponseJson = responseJson
                ' Network, HTTP and parse failures are not caught here and reach the caller;
                ' responeParam stays Nothing only if deserialization itself returns Nothing.
                responeParam = DoJsonDeserialize(Of DoRefreshToken_ResponseParam)(responseJson)
            End Using
            Return responeParam
        End Function
    End Class
End Namespace
