' Pushes stock levels for a product's SKUs by sending the caller's body with an HTTP PUT to the
' stocks path. Unlike the other requests, the app key and access token come from the store held by
' the base class, not from a parameter object. Only the app key and timestamp are signed. The body
' is serialized as given, without timestamp or sign fields.
Imports System.Net

Namespace TikTok.Request

    Public Class UpdateProductStockRequest
        Inherits TikTokRequestBase
        Private Const REQUEST_URL As String = "/api/products/stocks"
        Public Sub New(baseUrl As String, MyStore As SmartTikTokStore, CalteVanERPDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
        End Sub

        Public Function DoRequest(requestBody As POCO.Product_SyncQuantity_RequestBody) As TikTok.POCO.Product_SyncQuantity_Response
            Dim responeParam As TikTok.POCO.Product_SyncQuantity_Response = Nothing
            Using client As New WebClient()
                client.Headers.Set("Content-Type", "application/json")
                client.Headers.Set("Accept", "application/json")
                'add mandatory GET parameters
                Dim myDictionary As New Dictionary(Of String, String)
                ' The same MyStore.TikTokAppKey is read for the signature and for the URL, so the
                ' two match.
                myDictionary.Add("app_key", MyStore.TikTokAppKey)
                myDictionary.Add("timestamp", UnixTime)
                Dim signature = GenerateSHA256(REQUEST_URL, myDictionary)

                Dim getParams = String.Format("?app_key={0}&access_token={1}&sign={2}&timestamp={3}",
                                              MyStore.TikTokAppKey,
                                              MyStore.TikTokAccessToken,
                                              signature,
                                              UnixTime)
                Dim fullUrl = BaseUrl & REQUEST_URL & getParams
                TikTokDebug.RequestUrl = fullUrl
                Dim requestJson = DoJsonSerialize(requestBody)

                TikTokDebug.LastRequestJson = requestJson
                ' The three-argument UploadString overload sets the method to PUT instead of the
                ' default POST.
                Dim responseJson = client.UploadString(fullUrl, "PUT", requestJson)
                TikTokDebug.LastResponseJson = responseJson
                ' The reply is read into Product_SyncQuantity_Response, whose data holds an array
                ' of failed_skus entries, each with an id and an array of warehouse ids.
                responeParam = DoJsonDeserialize(Of TikTok.POCO.Product_SyncQuantity_Response)(responseJson)
            End Using
            Return responeParam
        End Function
    End Class
End Namespace
