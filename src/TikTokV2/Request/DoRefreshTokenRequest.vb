' Exchanges a refresh token for new credentials with a GET to the refresh endpoint. app_key,
' app_secret, refresh_token and grant_type go straight into the query string, and no signature is
' computed. The reply is parsed into DoRefreshToken_ResponseParam, and any WebException, including
' an HTTP error status, reaches the caller unhandled.
Imports System.Net
Imports BoostApiSDK.Core
Imports BoostApiSDK.Core.Signer
Imports ValbeRo.TikTokV2.POCO

Namespace TikTokV2.Request
    Public Class DoRefreshTokenRequest
        Inherits TikTokRequestBaseV2

        Sub New(baseUrl As String, MyStore As SmartTikTokStoreV2, CalteVanERPDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
        End Sub

        Private Const REQUEST_URL As String = "/api/v2/token/refresh"

        Public Function DoRequest(paramAccessToken As DoRefreshToken_RequestParam) As DoRefreshToken_ResponseParam
            Dim respObject As DoRefreshToken_ResponseParam = Nothing

            Using wb As WebClient = New WebClient()
                wb.Headers.[Set]("Content-Type", "application/json")
                wb.Headers.[Set]("Accept", "application/json")

                Dim path As String = REQUEST_URL
                ' Values are inserted without URL encoding, so they must already be safe to place
                ' in a query string.
                Dim query As String = String.Format("?app_key={0}&app_secret={1}&refresh_token={2}&grant_type={3}",
                                             paramAccessToken.app_key, paramAccessToken.app_secret, paramAccessToken.refresh_token, paramAccessToken.grant_type)
                Dim url As String = BaseUrl + path + query

                TikTokDebug.RequestUrl = url

                ' This serialized copy only feeds the debug record. DownloadString sends no body,
                ' so every input reaches the server through the query alone.
                Dim jsPayloadStr As String = DoJsonSerialize(paramAccessToken)
                TikTokDebug.LastRequestJson = jsPayloadStr

                Dim jsResultString As String = wb.DownloadString(url)
                TikTokDebug.LastResponseJson = (jsResultString)

                respObject = DoJsonDeserialize(Of DoRefreshToken_ResponseParam)(jsResultString)
            End Using

            Return respObject
        End Function

    End Class

End Namespace
