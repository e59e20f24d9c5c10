' Searches the store's products one page at a time through the TikTok shop API. DoRequest signs
' the app key, page size, optional page token, shop cipher and timestamp, and writes the timestamp
' and signature into the caller's request object. It then posts an empty body to the signed search
' URL. The reply is recorded in the shared debug object and deserialized; HTTP errors are appended
' to sbError, which therefore must not be Nothing.
Imports System.IO
Imports System.Net
Imports System.Text

Namespace TikTokV2.Request
    Public Class GetProductListRequest
        Inherits TikTokRequestBaseV2

        Private Const REQUEST_URL As String = "/product/202312/products/search"

        Public Sub New(baseUrl As String, MyStore As SmartTikTokStoreV2, CalteVanERPDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
        End Sub

        Public Function DoRequest(paramAccessToken As POCO.GetProductList_RequestParam, sbError As StringBuilder) As POCO.GetProductList_ResponseParam
            Dim oResult As POCO.GetProductList_ResponseParam = Nothing

            Try
                Using wClient As New WebClient()
                    SetDefaultHeader(wClient)

                    Dim parameters As New Dictionary(Of String, String) From {
                        {"app_key", paramAccessToken.app_key},
                        {"page_size", paramAccessToken.page_size}
                    }

                    ' The page token is signed and sent only when the caller passes one from a
                    ' previous page; a blank token requests the first page.
                    If Not String.IsNullOrEmpty(paramAccessToken.next_page_token) Then
                        parameters.Add("page_token", paramAccessToken.next_page_token)
                    End If

                    parameters.Add("shop_cipher", MyStore.TikTokShopCipher)

                    parameters.Add("timestamp", UnixTime)

                    Dim signature As String = GenerateSignature(REQUEST_URL, parameters, Nothing)
                    ' The request object keeps the values of this call, so its serialized form in
                    ' the debug log shows the timestamp and signature actually sent.
                    paramAccessToken.timestamp = UnixTime
                    paramAccessToken.sign = signature

                    ' Manually construct the query string
                    Dim queryString As String = $"?app_key={paramAccessToken.app_key}&page_size={paramAccessToken.page_size}&shop_cipher={MyStore.TikTokShopCipher}&sign={paramAccessToken.sign}&timestamp={paramAccessToken.timestamp}"

                    ' Appended after the other keys, but only under the same condition that added
                    ' it to the signed set, so both carry the same keys.
                    If Not String.IsNullOrEmpty(paramAccessToken.next_page_token) Then
                        queryString &= $"&page_token={paramAccessToken.next_page_token}"
                    End If

                    Dim fullUrl As String = BaseUrl & REQUEST_URL & queryString

                    TikTokDebug.RequestUrl = fullUrl
                    Dim Request As String = DoJsonSerialize(paramAccessToken)
                    TikTokDebug.LastRequestJson = Request

                    ' UploadString sends a POST; the paging values travel in the query and the
                    ' body is empty.
                    Dim response As String = wClient.UploadString(fullUrl, "")
                    TikTokDebug.LastResponseJson = response
                    oResult = DoJsonDeserialize(Of POCO.GetProductList_ResponseParam)(response)

                End Using
            Catch ex As WebException
                ' The error body, or the message when there is no response, is appended to
                ' sbError for the caller instead of being shown, so a batch run can continue.
                ' Other exception types are not caught.
                If ex.Response IsNot Nothing Then
                    Using stream As Stream = ex.Response.GetResponseStream()
                        Using reader As New StreamReader(stream)
                            Dim errorResponse As String = reader.ReadToEnd()
                            TikTokDebug.LastResponseJson = errorResponse
                            sbError.AppendLine("Error download products" & errorResponse)
                        End Using
                    End Using
                Else
                    sbError.AppendLine("Error: " & ex.Message)
                End If
            End Try

            Return oResult
        End Function

    End Class
End Namespace
