' Searches orders page by page with a signed POST. The paging and shop parameters go in the query
' string. The creation-time window is sent as the JSON body and is also fed into the signature. A
' non-empty next_page_token adds page_token to both the signed set and the URL to continue the
' listing. Transport and HTTP failures are reported through the caller's StringBuilder rather than
' thrown, and Nothing is then returned.
Imports System.IO
Imports System.Net
Imports System.Text
Imports BoostApiSDK.Core
Imports BoostApiSDK.Core.Signer
Imports ValbeRo.TikTokV2.POCO

Namespace TikTokV2.Request
    Public Class GetOrderListRequest
        Inherits TikTokRequestBaseV2

        Sub New(baseUrl As String, MyStore As SmartTikTokStoreV2, CalteVanERPDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
        End Sub

        Private Const REQUEST_URL As String = "/order/202309/orders/search"

        Public Function DoRequest(paramAccessToken As GetOrderList_RequestParam, sbError As StringBuilder) As GetOrderList_ResponseParam
            Dim respObject As GetOrderList_ResponseParam = Nothing

            Try
                Using wb As WebClient = New WebClient()
                    SetDefaultHeader(wb)

                    Dim st As New Dictionary(Of String, String) From {
                        {"app_key", paramAccessToken.app_key},
                        {"page_size", paramAccessToken.page_size},
                        {"shop_cipher", MyStore.TikTokShopCipher},
                        {"timestamp", UnixTime.ToString}
                    }

                    ' On the first page there is no token, so page_token is absent from both the
                    ' signature and the URL, since both are built from this one dictionary.
                    If (Not String.IsNullOrEmpty(paramAccessToken.next_page_token)) Then
                        st.Add("page_token", paramAccessToken.next_page_token)
                    End If

                    Dim otherParams As New Dictionary(Of String, Object) From {
                        {"create_time_ge", paramAccessToken.create_time_from},
                        {"create_time_lt", paramAccessToken.create_time_to}
                    }

                    ' This one JSON string serves as both the POST body and the body argument to
                    ' GenerateSignature, so the two must stay identical text.
                    Dim otherParamJson As String = DoJsonSerialize(otherParams)

                    Dim sign As String = GenerateSignature(REQUEST_URL, st, otherParamJson)

                    paramAccessToken.timestamp = UnixTime
                    paramAccessToken.sign = sign

                    ' Example:
                    ' ?app_key=..&page_size=..&shop_cipher=..&timestamp=..&page_token=..&sign=...
                    ' The sign is appended last because it is not part of the set it was computed
                    ' from.
                    Dim fullUrlQuery As String = "?" & String.Join("&", st.Select(Function(kv) $"{kv.Key}={kv.Value}")) & $"&sign={paramAccessToken.sign}"

                    Dim url As String = BaseUrl + REQUEST_URL + fullUrlQuery

                    TikTokDebug.RequestUrl = url

                    ' The request JSON recorded here is the body actually sent, not the serialized
                    ' request object.
                    TikTokDebug.LastRequestJson = otherParamJson

                    Dim jsResultString As String = wb.UploadString(url, "POST", otherParamJson)
                    TikTokDebug.LastResponseJson = jsResultString

                    respObject = DoJsonDeserialize(Of GetOrderList_ResponseParam)(jsResultString)
                End Using
            Catch ex As WebException
                ' For an HTTP error with a body, the body is kept for debugging and passed on in
                ' sbError, and the method then returns Nothing.
                If ex.Response IsNot Nothing Then
                    Using stream As Stream = ex.Response.GetResponseStream()
                        Using sr As StreamReader = New StreamReader(stream)
                            Dim strM As String = sr.ReadToEnd()
                            TikTokDebug.LastResponseJson = (strM)
                            sbError.AppendLine("Error Response: " & strM)
                        End Using
                    End Using
                Else
                    sbError.AppendLine("Error: " & ex.Message)
                End If
            End Try

            Return respObject
        End Function
    End Class

End Namespace
