' Fetches the full record of one product from the TikTok shop API with an awaitable signed GET
' request. DoRequestAsync signs the product-specific path with the app key, shop cipher and
' timestamp and sends it through DownloadStringTaskAsync. It records the URL, request JSON and
' reply in the shared debug object and deserializes the reply. Errors are reported through the
' optional sbError builder.
Imports System.IO
Imports System.Net
Imports System.Text

Namespace TikTokV2.Request
    Public Class GetProductDetailRequest
        Inherits TikTokRequestBaseV2

        Private Const REQUEST_URL As String = "/product/202309/products/"

        Public Sub New(baseUrl As String, MyStore As SmartTikTokStoreV2, CalteVanERPDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
        End Sub

        Public Async Function DoRequestAsync(paramAccessToken As POCO.GetProductDetail_RequestParam, sbError As StringBuilder) As Threading.Tasks.Task(Of POCO.GetProductDetail_ResponseParam)
            Dim oResult As POCO.GetProductDetail_ResponseParam = Nothing

            Try
                Using wClient As New WebClient()
                    SetDefaultHeader(wClient)
                    ' The shop cipher here comes from the request object, not from the store as in
                    ' the other requests, so the caller must fill it in.
                    Dim parameters As New Dictionary(Of String, String) From {
                        {"app_key", paramAccessToken.app_key},
                        {"shop_cipher", paramAccessToken.shop_cipher},
                        {"timestamp", UnixTime}
                    }

                    ' Generate signature using GenerateSHA256 function
                    Dim urlPath As String = $"{REQUEST_URL}{paramAccessToken.product_id.ToString()}"
                    ' The product ID is part of the path that is signed, so the signature is
                    ' computed over that one product's path.
                    Dim signature As String = GenerateSHA256(urlPath, parameters)
                    ' Writes the timestamp and signature back into the caller's request object
                    ' before it is serialized for the debug log.
                    paramAccessToken.timestamp = UnixTime
                    paramAccessToken.sign = signature

                    ' Build the full URL
                    Dim queryString As String = $"?app_key={paramAccessToken.app_key}&timestamp={paramAccessToken.timestamp}&sign={paramAccessToken.sign}&shop_cipher={paramAccessToken.shop_cipher}"
                    Dim fullUrl As String = $"{BaseUrl}{urlPath}{queryString}"

                    TikTokDebug.RequestUrl = fullUrl
                    Dim Request As String = DoJsonSerialize(paramAccessToken)
                    TikTokDebug.LastRequestJson = Request

                    ' Make the asynchronous request
                    Dim response As String = Await wClient.DownloadStringTaskAsync(fullUrl)
                    TikTokDebug.LastResponseJson = response
                    oResult = DoJsonDeserialize(Of POCO.GetProductDetail_ResponseParam)(response)

                End Using
            Catch ex As WebException
                ' The error goes to sbError, and the error body also to the console and the debug
                ' info, with no dialog. The method then returns Nothing.
                sbError?.AppendLine(ex.Message)
                If ex.Response IsNot Nothing Then
                    Using stream As Stream = ex.Response.GetResponseStream()
                        Using reader As StreamReader = New StreamReader(stream)
                            Dim errorResponse As String = reader.ReadToEnd()
                            TikTokDebug.LastResponseJson = errorResponse
                            Console.WriteLine("Error Response: " & errorResponse)
                            sbError?.AppendLine(errorResponse)
                        End Using
                    End Using
                End If
            End Try

            ' Exceptions other than WebException are not caught and reach the caller through the
            ' returned task.
            Return oResult
        End Function

    End Class
End Namespace
