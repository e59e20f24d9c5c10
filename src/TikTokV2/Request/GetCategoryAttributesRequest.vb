' Fetches the attribute definitions for one product category with a signed GET. The signed set is
' app_key, category_id and timestamp. The query repeats these and adds access_token and the
' resulting sign. The reply is parsed into GetCategoryAttributes_ResponseParam. With no Try block
' here, an HTTP error status surfaces to the caller as a WebException.
Imports System.Net
Imports BoostApiSDK.Core
Imports BoostApiSDK.Core.Signer
Imports ValbeRo.TikTokV2.POCO

Namespace TikTokV2.Request
    Public Class GetCategoryAttributesRequest
        Inherits TikTokRequestBaseV2

        Sub New(baseUrl As String, MyStore As SmartTikTokStoreV2, CalteVanERPDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
        End Sub

        Private Const REQUEST_URL As String = "/api/products/attributes"

        Public Function DoRequest(requestParam As GetCategoryAttributes_RequestParam) As GetCategoryAttributes_ResponseParam
            Dim respObject As GetCategoryAttributes_ResponseParam = Nothing

            Using wb As WebClient = New WebClient()
                wb.Headers.[Set]("Content-Type", "application/json")
                wb.Headers.[Set]("Accept", "application/json")

                ' The sign is computed only from this dictionary, so category_id must carry the
                ' same value here and in the query string below.
                Dim st As Dictionary(Of String, String) = New Dictionary(Of String, String)() From {
                    {"app_key", MyStore.TikTokAppKey},
                    {"category_id", requestParam.category_id},
                    {"timestamp", UnixTime}
                    }
                Dim sign As String = GenerateSHA256(REQUEST_URL, st)

                Dim path As String = REQUEST_URL
                Dim query As String = String.Format("?app_key={0}&access_token={1}&sign={2}&timestamp={3}&category_id={4}",
                                            MyStore.TikTokAppKey, MyStore.TikTokAccessToken, sign, UnixTime, requestParam.category_id)
                Dim url As String = BaseUrl + path + query

                TikTokDebug.RequestUrl = (url)

                ' No request JSON is written to TikTokDebug here, so LastRequestJson keeps
                ' whatever value it held before this call.
                Dim jsResultString As String = wb.DownloadString(url)
                TikTokDebug.LastResponseJson = (jsResultString)

                ' [2] Convert it to a strong datatype for your code to interact
                '     with and use it.
                respObject = DoJsonDeserialize(Of GetCategoryAttributes_ResponseParam)(jsResultString)
            End Using

            Return respObject
        End Function
    End Class

End Namespace
