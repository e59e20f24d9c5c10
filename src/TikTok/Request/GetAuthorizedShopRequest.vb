' Calls the authorized-shop endpoint with a signed GET request and parses the JSON reply into a
' response object. Along the way it records the URL, the serialized parameters and the reply, or
' an error message, in the shared debug info. The signature and the query both use the timestamp
' fixed in the base constructor.
Imports ValbeRo.TikTok.POCO
Imports System.Net
Imports ValbeRo.TikTok

Namespace TikTok.Request
Public Class GetAuthorizedShopRequest
    Inherits TikTokRequestBase

    Private Const REQUEST_URL As String = "/api/shop/get_authorized_shop"

    Public Sub New(baseUrl As String, MyStore As SmartTikTokStore, CalteVanERPDebug As TikTok_RequestDebugInfo)
        MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
    End Sub

    Public Function DoRequest(paramAccessToken As POCO.GetAuthorizedShop_RequestParam) As POCO.GetAuthorizedShop_ResponseParam
        Dim Result As POCO.GetAuthorizedShop_ResponseParam = Nothing

        Try
            Using client As New WebClient
                client.Headers.Set("Content-Type", "application/json")
                client.Headers.Set("Accept", "application/json")

                Dim paramList As New Dictionary(Of String, String)
                paramList.Add("app_key", paramAccessToken.app_key)
                paramList.Add("timestamp", UnixTime)

                ' Only app_key and timestamp are signed; access_token goes into the query but not
                ' into the signature input.
                Dim signature As String = GenerateSHA256(REQUEST_URL, paramList)

                paramAccessToken.timestamp = UnixTime
                paramAccessToken.sign = signature

                Dim myAccessTokenQuery As String = $"?app_key={paramAccessToken.app_key}&access_token={paramAccessToken.access_token}&timestamp={paramAccessToken.timestamp}&sign={paramAccessToken.sign}"
                Dim myAccessTokenURL As String = $"{BaseUrl}{REQUEST_URL}{myAccessTokenQuery}"
                TikTokDebug.RequestUrl = myAccessTokenURL

                Dim myAccessTokenBody As String = DoJsonSerialize(paramAccessToken)
                TikTokDebug.LastRequestJson = myAccessTokenBody

                ' DownloadString issues a GET, so the parameters reach the server only through the
                ' query string.
                Dim myDownloadString As String = client.DownloadString(myAccessTokenURL)
                TikTokDebug.LastResponseJson = myDownloadString

                Result = DoJsonDeserialize(Of GetAuthorizedShop_ResponseParam)(myDownloadString)

            End Using

        Catch ex As Exception
            ' On any failure the exception message takes the place of the response text and Result
            ' stays Nothing, so callers must check for Nothing.
            TikTokDebug.LastResponseJson = ex.Message
        End Try

        Return Result
    End Function
End Class
End Namespace
