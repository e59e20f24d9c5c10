' Trades an authorization code for an access token with an unsigned GET to the token endpoint,
' carrying app_key, app_secret, auth_code and grant_type in the query string. The reply is parsed
' into GetAccessToken_ResponseParam. Any WebException, including an HTTP error status, reaches the
' caller unhandled.
Imports System.Net
Imports BoostApiSDK.Core
Imports BoostApiSDK.Core.Signer
Imports ValbeRo.TikTokV2.POCO

Namespace TikTokV2.Request
    Public Class GetAccessTokenRequest
        Inherits TikTokRequestBaseV2

        Sub New(baseUrl As String, MyStore As SmartTikTokStoreV2, CalteVanERPDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
        End Sub

        Private Const REQUEST_URL As String = "/api/v2/token/get"

        Public Function DoRequest(paramAccessToken As GetAccessToken_RequestParam) As GetAccessToken_ResponseParam
            Dim respObject As GetAccessToken_ResponseParam = Nothing

            Using wb As WebClient = New WebClient()
                wb.Headers.[Set]("Content-Type", "application/json")
                wb.Headers.[Set]("Accept", "application/json")

                Dim path As String = REQUEST_URL
                ' Values are placed as given, with no URL encoding, so an auth_code containing
                ' reserved characters must be encoded before it is passed in.
                Dim query As String = String.Format("?app_key={0}&app_secret={1}&auth_code={2}&grant_type={3}",
                                             paramAccessToken.app_key, paramAccessToken.app_secret, paramAccessToken.auth_code, paramAccessToken.grant_type)
                Dim url As String = BaseUrl + path + query

                TikTokDebug.RequestUrl = url

                ' This is serialized only for TikTokDebug, because the GET carries no body.
                Dim jsPayloadStr As String = DoJsonSerialize(paramAccessToken)
                TikTokDebug.LastRequestJson = jsPayloadStr

                Dim jsResultString As String = wb.DownloadString(url)
                TikTokDebug.LastResponseJson = (jsResultString)

                respObject = DoJsonDeserialize(Of GetAccessToken_ResponseParam)(jsResultString)
            End Using

            Return respObject
        End Function

    End Class

End Namespace
