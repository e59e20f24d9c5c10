' Retrieves full details for a batch of orders with a signed asynchronous GET. The order ids
' travel as one comma-separated ids parameter, alongside app_key, shop_cipher, timestamp and sign.
' The reply is parsed leniently, so a member the model lacks, a null or a bad value does not abort
' the whole parse. A WebException is not thrown: its error body or message is appended to the
' caller's StringBuilder and Nothing is returned, so callers should check both.
Imports System.IO
Imports System.Net
Imports System.Text
Imports BoostApiSDK.Core
Imports BoostApiSDK.Core.Signer
Imports ValbeRo.TikTokV2.POCO
Imports Newtonsoft.Json

Namespace TikTokV2.Request
    Public Class GetOrderDetailRequest
        Inherits TikTokRequestBaseV2

        Sub New(baseUrl As String, MyStore As SmartTikTokStoreV2, CalteVanERPDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
        End Sub

        Private Const REQUEST_URL As String = "/order/202309/orders"
        ''' <summary>
        ''' This is the lenient parse. Unknown JSON members and nulls are skipped. Each per-member
        ''' error is printed and marked handled so Newtonsoft.Json carries on, leaving that member
        ''' at its default. Any exception that still escapes is printed and turns into Nothing.
        ''' </summary>
        Private Function DoJsonDeserializeLoose(Of T)(jsonString As String) As T
            Try
                Dim settings As New JsonSerializerSettings With {
                    .MissingMemberHandling = MissingMemberHandling.Ignore, ' Ignore JSON properties that aren't in the target type
                    .NullValueHandling = NullValueHandling.Ignore,         ' Ignore null values in JSON during deserialization
                    .Error =
                    Sub(sender, args)
                        Console.WriteLine($"Deserialization error: {args.ErrorContext.Error.Message}")
                        args.ErrorContext.Handled = True ' Continue processing despite the error
                    End Sub
                }
                Return JsonConvert.DeserializeObject(Of T)(jsonString, settings)
            Catch ex As Exception
                Console.WriteLine($"Deserialization failed: {ex.Message}")
                Return Nothing
            End Try
        End Function


        Public Async Function DoRequestAsync(paramAccessToken As GetOrderDetail_RequestParam, sbError As StringBuilder) As Task(Of GetOrderDetail_ResponseParam)
            Dim respObject As GetOrderDetail_ResponseParam = Nothing

            Try
                Using wb As New WebClient()
                    SetDefaultHeader(wb)

                    ' For example, an order_id_list of 576 and 577 becomes the string 576,577.
                    ' That same string goes into both the signed set and the query.
                    Dim ids As String = String.Join(",", paramAccessToken.order_id_list)

                    Dim st As New Dictionary(Of String, String) From {
                    {"app_key", MyStore.TikTokAppKey},
                    {"ids", ids},
                    {"shop_cipher", MyStore.TikTokShopCipher},
                    {"timestamp", UnixTime}
                }

                    Dim sign As String = GenerateSHA256(REQUEST_URL, st)
                    ' The request object is updated in place, so after the call it holds the
                    ' timestamp and sign that were sent.
                    paramAccessToken.timestamp = UnixTime
                    paramAccessToken.sign = sign

                    Dim query As String = $"?app_key={MyStore.TikTokAppKey}&timestamp={paramAccessToken.timestamp}" &
                                     $"&sign={paramAccessToken.sign}&shop_cipher={MyStore.TikTokShopCipher}&ids={ids}"

                    Dim url As String = BaseUrl + REQUEST_URL + query
                    TikTokDebug.RequestUrl = url

                    ' This is serialized only for TikTokDebug, because the GET below sends no
                    ' body.
                    Dim jsPayloadStr As String = DoJsonSerialize(paramAccessToken)
                    TikTokDebug.LastRequestJson = jsPayloadStr

                    Dim jsResultString As String = Await wb.DownloadStringTaskAsync(url)
                    TikTokDebug.LastResponseJson = jsResultString

                    respObject = DoJsonDeserializeLoose(Of GetOrderDetail_ResponseParam)(jsResultString)
                End Using
            Catch ex As WebException
                ' For an HTTP error with a body, the body is recorded as the last response and
                ' handed to the caller through sbError, while respObject stays Nothing.
                If ex.Response IsNot Nothing Then
                    Using stream As Stream = ex.Response.GetResponseStream()
                        Using sr As New StreamReader(stream)
                            Dim strM As String = sr.ReadToEnd()
                            TikTokDebug.LastResponseJson = (strM)
                            sbError.AppendLine("Error Response: " & strM)
                        End Using
                    End Using
                Else
                    sbError.AppendLine("Error Response: " & ex.Message)
                End If
            End Try

            Return respObject
        End Function

    End Class

End Namespace
