' Updates the prices of the SKUs under one product through the TikTok shop API with a signed POST.
' DoRequest puts the product ID in the path and serializes only the SKU list as the JSON body. It
' signs the path, parameters and body together, then posts that body and records the URL, body and
' reply in the shared debug object. An HTTP error shows its body in a dialog, and the call returns
' Nothing.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json

Namespace TikTokV2.Request
    Public Class UpdateProductPriceRequest
        Inherits TikTokRequestBaseV2

        ' Constructor calling the base class constructor
        Public Sub New(baseUrl As String, MyStore As SmartTikTokStoreV2, CalteVanERPDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
        End Sub

        ' Method to handle the update product price request
        Public Function DoRequest(requestBody As POCO.Product_UpdatePrice_RequestBody) As POCO.Product_UpdatePrice_Response
            ' Starts as Nothing and is replaced only by the parsed reply, so any caught failure
            ' returns Nothing.
            Dim response As POCO.Product_UpdatePrice_Response = Nothing

            Try
                Using wClient As New WebClient()
                    ' Set the default headers
                    SetDefaultHeader(wClient)

                    ' Construct query parameters
                    Dim parameters As New Dictionary(Of String, String) From {
                        {"app_key", MyStore.TikTokAppKey},
                        {"shop_cipher", MyStore.TikTokShopCipher},
                        {"timestamp", UnixTime}
                    }

                    ' Construct URL path
                    Dim urlPath As String = $"/product/202309/products/{requestBody.product_id}/prices/update"

                    ' Serialize request body to JSON
                    Dim jsonBody As String = JsonConvert.SerializeObject(New Dictionary(Of String, Object) From {{"skus", requestBody.skus}}, Formatting.None)

                    ' Generate signature
                    Dim signature As String = GenerateSignature(urlPath, parameters, jsonBody)

                    ' Construct final URL with signature
                    Dim finalUrl As String = $"?app_key={MyStore.TikTokAppKey}&timestamp={UnixTime}&shop_cipher={MyStore.TikTokShopCipher}&sign={signature}"

                    ' Construct full URL
                    Dim fullUrl As String = BaseUrl + urlPath + finalUrl

                    ' Debug information
                    TikTokDebug.RequestUrl = fullUrl
                    ' The signature covers this exact text, so the same string is logged and
                    ' uploaded; changing it after signing would leave it out of step with the
                    ' signature.
                    TikTokDebug.LastRequestJson = jsonBody

                    ' Make the POST request
                    Dim responseJson As String = wClient.UploadString(fullUrl, "POST", jsonBody)
                    TikTokDebug.LastResponseJson = responseJson

                    ' Deserialize the response JSON
                    response = DoJsonDeserialize(Of POCO.Product_UpdatePrice_Response)(responseJson)
                End Using
            Catch ex As WebException
                ' Without an HTTP response nothing is shown or recorded; exceptions other than
                ' WebException are not caught and reach the caller.
                If ex.Response IsNot Nothing Then
                    Using stream As Stream = ex.Response.GetResponseStream()
                        Using reader As StreamReader = New StreamReader(stream)
                            Dim error_Response As String = reader.ReadToEnd()
                            TikTokDebug.LastResponseJson = error_Response
                            MessageBox.Show(error_Response, "Error update products price", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Using
                    End Using
                End If

            End Try

            Return response
        End Function
    End Class
End Namespace
