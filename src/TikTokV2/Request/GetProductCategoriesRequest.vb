' Fetches the store's product categories from the TikTok shop API with a signed GET request,
' recording the URL, request JSON and reply in the shared debug object.
Imports System.Net

Namespace TikTokV2.Request
    Public Class GetProductCategoriesRequest
        Inherits TikTokRequestBaseV2
        Private Const REQUEST_URL As String = "/product/202309/categories"

        Public Sub New(baseUrl As String, MyStore As SmartTikTokStoreV2, TikTokDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, TikTokDebug)
        End Sub

        Public Function DoRequest(paramAccessToken As POCO.GetProductCategories_RequestParam) As POCO.GetProductCategories_ResponseParam
            Dim oResult As POCO.GetProductCategories_ResponseParam = Nothing

            Try
                Using wClient As New WebClient()
                    SetDefaultHeader(wClient)

                    Dim parameters As New Dictionary(Of String, String) From {
                        {"app_key", paramAccessToken.app_key},
                        {"shop_cipher", MyStore.TikTokShopCipher},
                        {"timestamp", UnixTime}
                    }

                    ' Only the app key, shop cipher and timestamp are signed; the access token is
                    ' added to the query afterwards, outside the signed set. The timestamp and
                    ' signature are then written back into the caller's request object.
                    Dim signature As String = GenerateSignature(REQUEST_URL, parameters, Nothing)
                    paramAccessToken.timestamp = UnixTime
                    paramAccessToken.sign = signature

                    Dim queryString As String = $"?app_key={paramAccessToken.app_key}&access_token={paramAccessToken.access_token}&shop_cipher={MyStore.TikTokShopCipher}&timestamp={paramAccessToken.timestamp}&sign={paramAccessToken.sign}"

                    Dim fullUrl As String = BaseUrl & REQUEST_URL & queryString

                    TikTokDebug.RequestUrl = fullUrl
                    Dim Request As String = DoJsonSerialize(paramAccessToken)
                    TikTokDebug.LastRequestJson = Request

                    Dim response As String = wClient.DownloadString(fullUrl)
                    TikTokDebug.LastResponseJson = response
                    oResult = DoJsonDeserialize(Of POCO.GetProductCategories_ResponseParam)(response)
                End Using
            Catch ex As Exception
            End Try

            ' The empty Catch swallows every exception, so Nothing is the only sign of failure,
            ' and any debug fields set before the failure remain.
            Return oResult
        End Function
    End Class
End Namespace
