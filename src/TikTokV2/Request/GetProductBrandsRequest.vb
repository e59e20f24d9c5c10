' Requests one page of the brand list from the TikTok shop API, in a blocking form and an
' awaitable form that use the same signing steps. Each builds a parameter set from the request's
' app key and page size, the store's shop cipher and a timestamp, and adds the page token only
' when one is given. It signs that set with GenerateSignature, writes the timestamp and signature
' back into the caller's request object, and issues a GET. Replies and error bodies go to the
' shared debug object, and an HTTP error shows its body in a dialog and returns Nothing.
Imports System.IO
Imports System.Net

Namespace TikTokV2.Request
    Public Class GetProductBrandsRequest
        Inherits TikTokRequestBaseV2
        Private Const REQUEST_URL As String = "/product/202309/brands"

        Public Sub New(baseUrl As String, MyStore As SmartTikTokStoreV2, CalteVanERPDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
        End Sub

        Public Function DoRequest(paramAccessToken As POCO.GetProductBrands_RequestParam) As POCO.GetProductBrands_ResponseParam
            Dim oResult As POCO.GetProductBrands_ResponseParam = Nothing

            Try
                Using wClient As New WebClient()
                    SetDefaultHeader(wClient)

                    Dim parameters As New Dictionary(Of String, String) From {
                        {"app_key", paramAccessToken.app_key},
                        {"shop_cipher", MyStore.TikTokShopCipher},
                        {"timestamp", UnixTime.ToString()},
                        {"page_size", paramAccessToken.page_size.ToString()}
                    }

                    ' A blank token means the first page; the key is added before signing so the
                    ' signed set and the query carry the same keys.
                    If Not String.IsNullOrEmpty(paramAccessToken.next_page_token) Then
                        parameters.Add("page_token", paramAccessToken.next_page_token)
                    End If

                    Dim signature As String = GenerateSignature(REQUEST_URL, parameters, Nothing)
                    ' The caller's request object is changed here, so after the call it holds the
                    ' timestamp and signature of the last request made with it.
                    paramAccessToken.timestamp = UnixTime
                    paramAccessToken.sign = signature

                    ' The query is built from the same dictionary that was signed, so its keys
                    ' always match the signature; values are joined without URL escaping.
                    Dim fullUrl As String = $"{BaseUrl}{REQUEST_URL}?{String.Join("&", parameters.Select(Function(kvp) $"{kvp.Key}={kvp.Value}"))}&sign={signature}"

                    TikTokDebug.RequestUrl = fullUrl
                    Dim response As String = wClient.DownloadString(fullUrl)
                    TikTokDebug.LastResponseJson = response

                    ' Unlike the async form, this path does not record the request JSON in the
                    ' debug object.
                    oResult = DoJsonDeserialize(Of POCO.GetProductBrands_ResponseParam)(response)

                End Using
            Catch ex As WebException
                ' Handle the exception
                HandleWebException(ex)
            End Try

            Return oResult
        End Function

        Private Sub HandleWebException(ex As WebException)
            If ex.Response IsNot Nothing Then
                Using stream As Stream = ex.Response.GetResponseStream()
                    Using reader As New StreamReader(stream)
                        Dim errorResponse As String = reader.ReadToEnd()
                        TikTokDebug.LastResponseJson = errorResponse
                        MessageBox.Show(errorResponse, "Error Fetching Product Brands", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Using
                End Using
            End If
        End Sub

        Public Async Function DoRequestAsync(paramAccessToken As POCO.GetProductBrands_RequestParam) As Threading.Tasks.Task(Of POCO.GetProductBrands_ResponseParam)
            Dim oResult As POCO.GetProductBrands_ResponseParam = Nothing

            Try
                Using wClient As New WebClient()
                    SetDefaultHeader(wClient)

                    Dim parameters As New Dictionary(Of String, String) From {
                        {"app_key", paramAccessToken.app_key},
                        {"shop_cipher", MyStore.TikTokShopCipher},
                        {"timestamp", UnixTime.ToString()},
                        {"page_size", paramAccessToken.page_size.ToString()}
                    }

                    If Not String.IsNullOrEmpty(paramAccessToken.next_page_token) Then
                        parameters.Add("page_token", paramAccessToken.next_page_token)
                    End If

                    Dim signature As String = GenerateSignature(REQUEST_URL, parameters, Nothing)
                    paramAccessToken.timestamp = UnixTime
                    paramAccessToken.sign = signature

                    ' Hand-built query listing the same keys as the signed dictionary, in a
                    ' different order, with the page token added only under the same condition
                    ' that signed it.
                    Dim queryString As String = $"?app_key={paramAccessToken.app_key}&timestamp={paramAccessToken.timestamp}&sign={paramAccessToken.sign}&shop_cipher={MyStore.TikTokShopCipher}&page_size={paramAccessToken.page_size}"
                    If Not String.IsNullOrEmpty(paramAccessToken.next_page_token) Then
                        queryString &= $"&page_token={paramAccessToken.next_page_token}"
                    End If

                    Dim fullUrl As String = BaseUrl & REQUEST_URL & queryString

                    TikTokDebug.RequestUrl = fullUrl
                    TikTokDebug.LastRequestJson = DoJsonSerialize(paramAccessToken)

                    ' Task.Run moves the blocking download onto a thread-pool thread; the
                    ' WebClient is not disposed until the await finishes because the Using block
                    ' encloses it.
                    Dim response As String = Await Threading.Tasks.Task.Run(Function() wClient.DownloadString(fullUrl))
                    TikTokDebug.LastResponseJson = response
                    oResult = DoJsonDeserialize(Of POCO.GetProductBrands_ResponseParam)(response)
                    ' The raw reply text is kept in JSONResult alongside the parsed fields.
                    If response IsNot Nothing Then
                        oResult.JSONResult = response
                    End If

                End Using
            Catch ex As WebException
                If ex.Response IsNot Nothing Then
                    Using stream As Stream = ex.Response.GetResponseStream()
                        Using reader As New StreamReader(stream)
                            Dim errorResponse As String = reader.ReadToEnd()
                            MessageBox.Show(errorResponse, "Error Fetching Product Brands", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            TikTokDebug.LastResponseJson = errorResponse
                        End Using
                    End Using
                End If
            End Try

            Return oResult
        End Function

    End Class
End Namespace
