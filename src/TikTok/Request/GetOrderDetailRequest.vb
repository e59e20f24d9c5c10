' Queries order details by signing the app key, the JSON-encoded list of order ids and a
' timestamp, then POSTing to the detail path with those values and the access token in the query
' string. The parameter object is stamped with the timestamp and signature before it is
' serialized, so the JSON body and the debug record carry the same values as the URL. The URL,
' request body and raw response are all stored in the debug info.
Imports System.Net
Imports ValbeRo.TikTok.POCO

Namespace TikTok.Request

    Public Class GetOrderDetailRequest
        Inherits TikTokRequestBase
        Private Const REQUEST_URL As String = "/api/orders/detail/query"
        Public Sub New(baseUrl As String, MyStore As SmartTikTokStore, CalteVanERPDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
        End Sub
        Public Function DoRequest(paramAccessToken As GetOrderDetail_RequestParam) As GetOrderDetail_ResponseParam
            Dim responeParam As GetOrderDetail_ResponseParam = Nothing
            Try
                Using client As New WebClient()
                    client.Headers.Set("Content-Type", "application/json")
                    client.Headers.Set("Accept", "application/json")


                    ' The id list is serialized once, and that same string goes both into the
                    ' signed dictionary and into the query string, so the signature and the URL
                    ' describe the same value.
                    Dim orderIdListStr = DoJsonSerialize(paramAccessToken.order_id_list)

                    Dim myDictionary As New Dictionary(Of String, String)
                    myDictionary.Add("app_key", paramAccessToken.app_key)
                    myDictionary.Add("order_id_list", orderIdListStr)
                    ' access_token is left out of the signed parameters; only app_key,
                    ' order_id_list and timestamp feed the signature.
                    myDictionary.Add("timestamp", UnixTime)

                    'add mandatory GET parameters
                    Dim signature = GenerateSHA256(REQUEST_URL, myDictionary)
                    paramAccessToken.timestamp = UnixTime
                    paramAccessToken.sign = signature

                    Dim getParams = String.Format("?app_key={0}&access_token={1}&timestamp={2}&sign={3}&order_id_list={4}",
                                      paramAccessToken.app_key,
                                      paramAccessToken.access_token,
                                      paramAccessToken.timestamp,
                                      paramAccessToken.sign,
                                      orderIdListStr)

                    Dim fullUrl = BaseUrl & REQUEST_URL & getParams
                    TikTokDebug.RequestUrl = fullUrl
                    Dim requestJson = DoJsonSerialize(paramAccessToken)

                    TikTokDebug.LastRequestJson = requestJson

                    ' UploadString with no method argument sends a POST whose body is the JSON
                    ' request.
                    Dim responseJson = client.UploadString(fullUrl, requestJson)
                    TikTokDebug.LastResponseJson = responseJson
                    Try
                        responeParam = DoJsonDeserialize(Of GetOrderDetail_ResponseParam)(responseJson)
                    Catch ex As Exception
                        Throw
                    End Try


                End Using
            Catch ex As Exception
                Throw
            End Try
            ' Failures of the call or the parsing reach the caller as exceptions.
            Return responeParam
        End Function
    End Class
End Namespace
