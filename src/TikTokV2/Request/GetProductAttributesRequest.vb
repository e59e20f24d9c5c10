' Fetches the attribute definitions of one product category from the TikTok shop API through a
' signed GET request. DoRequest checks the category ID and signs a parameter set made from the
' store's app key and shop cipher, the category and a timestamp. It then builds the query URL and
' records the URL, the request JSON and the raw reply in the shared debug object before
' deserializing the reply with Json.NET. An HTTP error shows its body in a dialog, and the call
' returns Nothing.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json

Namespace TikTokV2.Request
    Public Class GetProductAttributesRequest
        Inherits TikTokRequestBaseV2

        Private Const REQUEST_URL As String = "/api/products/attributes"

        Public Sub New(baseUrl As String, MyStore As SmartTikTokStoreV2, CalteVanERPDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
        End Sub

        Public Function DoRequest(paramAccessToken As POCO.GetCategoryAttributes_RequestParam) As POCO.GetCategoryAttributes_ResponseParam
            Dim oResult As POCO.GetCategoryAttributes_ResponseParam = Nothing

            Try
                Using wClient As New WebClient()
                    SetDefaultHeader(wClient)

                    ' The check sits inside Try, but only WebException is caught, so an empty or
                    ' missing category ID reaches the caller as an ArgumentException.
                    If String.IsNullOrEmpty(paramAccessToken.category_id) Then
                        Throw New ArgumentException("Category ID cannot be empty.")
                    End If

                    Dim PostTemplate As String = REQUEST_URL

                    ' REQUEST_URL contains no {0} placeholder, so the format call returns the path
                    ' unchanged and the category ID travels only in the query string.
                    Dim urlPath As String = String.Format(PostTemplate, paramAccessToken.category_id)

                    Dim parameters As New Dictionary(Of String, String) From {
                        {"app_key", MyStore.TikTokAppKey},
                        {"category_id", paramAccessToken.category_id},
                        {"shop_cipher", MyStore.TikTokShopCipher},
                        {"timestamp", UnixTime.ToString()}
                    }

                    Dim signature As String = GenerateSignature(urlPath, parameters, Nothing)

                    Dim fullUrl As String = $"{BaseUrl}{urlPath}?app_key={MyStore.TikTokAppKey}&category_id={Uri.EscapeDataString(paramAccessToken.category_id)}&timestamp={UnixTime.ToString()}&sign={signature}&shop_cipher={MyStore.TikTokShopCipher}"

                    TikTokDebug.RequestUrl = fullUrl
                    TikTokDebug.LastRequestJson = DoJsonSerialize(paramAccessToken)

                    Dim response As String = wClient.DownloadString(fullUrl)
                    TikTokDebug.LastResponseJson = response
                    oResult = JsonConvert.DeserializeObject(Of POCO.GetCategoryAttributes_ResponseParam)(response)

                End Using
            Catch ex As WebException
                ' When the failure has no HTTP response, such as a name resolution or connection
                ' error, nothing is shown or recorded and the method returns Nothing.
                If ex.Response IsNot Nothing Then
                    Using stream As Stream = ex.Response.GetResponseStream()
                        Using reader As New StreamReader(stream)
                            Dim errorResponse As String = reader.ReadToEnd()
                            MessageBox.Show(errorResponse, "Error Fetching Category Attributes", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            TikTokDebug.LastResponseJson = errorResponse
                        End Using
                    End Using
                End If
            End Try

            Return oResult

        End Function

    End Class
End Namespace
