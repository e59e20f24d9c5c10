' Creates a product by POSTing a JSON body built by the caller to the products endpoint, with the
' app key, access token, signature and timestamp in the query string. The inherited GenerateSHA256
' computes the signature from app_key and timestamp only. The URL, the JSON sent and the JSON
' received are all recorded on TikTokDebug. An HTTP error response that carries a body is read and
' parsed the same way as a normal reply.
Imports System.IO
Imports System.Net
Imports BoostApiSDK.Core
Imports BoostApiSDK.Core.Signer
Imports ValbeRo.TikTokV2.POCO

Namespace TikTokV2.Request
    Public Class CreateProductRequest
        Inherits TikTokRequestBaseV2

        Sub New(baseUrl As String, MyStore As SmartTikTokStoreV2, CalteVanERPDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
        End Sub

        Private Const REQUEST_URL As String = "/api/products"

        Public Function DoRequest(requestBody As CreateProduct_RequestBody) As CreateProduct_ResponseParam
            Dim respObject As CreateProduct_ResponseParam = Nothing

            Using wb As WebClient = New WebClient()
                wb.Headers.[Set]("Content-Type", "application/json")
                wb.Headers.[Set]("Accept", "application/json")

                ' This is the signed set: access_token travels in the query but is not part of
                ' what GenerateSHA256 hashes.
                Dim st As Dictionary(Of String, String) = New Dictionary(Of String, String)() From {
                    {"app_key", MyStore.TikTokAppKey},
                    {"timestamp", UnixTime}
                    }
                Dim sign As String = GenerateSHA256(REQUEST_URL, st)

                Dim path As String = REQUEST_URL
                Dim query As String = String.Format("?app_key={0}&access_token={1}&sign={2}&timestamp={3}",
                                            MyStore.TikTokAppKey, MyStore.TikTokAccessToken, sign, UnixTime)
                Dim url As String = BaseUrl + path + query

                TikTokDebug.RequestUrl = (url)

                Dim jsPayloadStr As String = DoJsonSerialize(requestBody)
                TikTokDebug.LastRequestJson = (jsPayloadStr)

                Dim jsResultString As String

                Try
                    ' [1] Make an HTTP request to the endpoint
                    jsResultString = wb.UploadString(url, "POST", jsPayloadStr)
                Catch ex As WebException
                    ' The server answered with an error status, so its body becomes the result and
                    ' the caller receives the parsed error object instead of an exception.
                    If ex.Response IsNot Nothing Then
                        Using stream As Stream = ex.Response.GetResponseStream()
                            Using sr As StreamReader = New StreamReader(stream)
                                jsResultString = sr.ReadToEnd()
                                Console.WriteLine(jsResultString)
                            End Using
                        End Using

                    Else
                        ' No response arrived at all, for example a timeout or a connection
                        ' failure. The status name is recorded and the original exception is
                        ' rethrown.
                        Console.WriteLine(ex.Status)
                        TikTokDebug.LastResponseJson = ex.Status.ToString()
                        Throw
                    End If
                End Try

                ' Both the success path and the error-body path reach this line, so the debug
                ' record holds whichever body was read.
                TikTokDebug.LastResponseJson = (jsResultString)

                ' [2] Convert it to a strong datatype for your code to interact
                '     with and use it.
                respObject = DoJsonDeserialize(Of CreateProduct_ResponseParam)(jsResultString)
            End Using

            Return respObject
        End Function
    End Class

End Namespace
