' Pushes inventory quantities for one product's SKUs. It builds a versioned path from the product
' id, serializes only the skus list as the body, and signs the path, the query values and the body
' with GenerateSignature before POSTing. The URL, body and response are recorded on the shared
' debug object. After an HTTP error or an unparseable reply it returns Nothing, and an error body
' is still kept in LastResponseJson.
Imports ValbeRo.TikTokV2.POCO
Imports Newtonsoft.Json

Namespace TikTokV2.Request
Public Class UpdateProductStockRequest
    Inherits TikTokRequestBaseV2
    Private Const REQUEST_URL As String = "/api/products/stocks"
    Public Sub New(ByVal baseUrl As String, ByVal MyStore As SmartTikTokStoreV2, ByVal CalteVanERPDebug As TikTok_RequestDebugInfo)
        MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
    End Sub
    Public Function DoRequest(ByVal requestBody As Product_SyncQuantity_RequestBody) As Product_SyncQuantity_Response
        Dim ret As Product_SyncQuantity_Response = Nothing
        Try


            Using paramWebClient As New Net.WebClient
                SetDefaultHeader(paramWebClient)
                Dim queries As New Dictionary(Of String, String)
                queries.Add("app_key", MyStore.TikTokAppKey)
                queries.Add("shop_cipher", MyStore.TikTokShopCipher)
                queries.Add("timestamp", UnixTime)
                ' For example, product_id 123 gives /product/202309/products/123/inventory/update,
                ' and this exact path is the one that gets signed.
                Dim requestPath As String = $"/product/202309/products/{requestBody.product_id}/inventory/update"
                ' Formatting.None keeps the JSON compact, and because the sign covers these exact
                ' characters, the posted string must be this same instance.
                Dim requestBodyJson As String = JsonConvert.SerializeObject(New Dictionary(Of String, Object) From {
                                                                            {"skus", requestBody.skus}
                                                                            },
                    Formatting.None)
                Dim sign As String = GenerateSignature(requestPath, queries, requestBodyJson)

                ' The values here must equal those in the queries dictionary, since the sign was
                ' computed from them; their order in the URL does not matter because
                ' GenerateSignature sorts keys.
                Dim requestQueries As String = $"?app_key={MyStore.TikTokAppKey}&timestamp={UnixTime}&shop_cipher={MyStore.TikTokShopCipher}&sign={sign}"

                Dim RequestUrl As String = BaseUrl & requestPath & requestQueries
                TikTokDebug.RequestUrl = RequestUrl

                TikTokDebug.LastRequestJson = requestBodyJson

                Dim responseResult As String = paramWebClient.UploadString(RequestUrl, "POST", requestBodyJson)
                TikTokDebug.LastResponseJson = responseResult

                ret = DoJsonDeserialize(Of Product_SyncQuantity_Response)(responseResult)
            End Using
        Catch ex As Net.WebException
            If ex.Response IsNot Nothing Then
                Using responseStream As IO.Stream = ex.Response.GetResponseStream()
                    Using reader As New IO.StreamReader(responseStream)
                        Dim responseContent As String = reader.ReadToEnd()
                        ' This keeps the server's error body for inspection, while ret stays
                        ' Nothing.
                        TikTokDebug.LastResponseJson = responseContent
                    End Using
                End Using
            End If
        End Try
        Return ret
    End Function
End Class
End Namespace
