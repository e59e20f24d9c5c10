' Searches orders in a creation-time window, one page at a time, by signing the query parameters
' and POSTing to the search path. The optional cursor is handled in two places that must agree: it
' joins the signed parameters, and it selects the longer query-string format, only when it is not
' Nothing. After the timestamp and signature are written back onto the parameter object, that
' object is serialized as the body. The URL, body and raw response are kept in the debug info.
Imports System.Net
Imports ValbeRo.TikTok.POCO

Namespace TikTok.Request

    Public Class GetOrderListRequest
        Inherits TikTokRequestBase
        Private Const REQUEST_URL As String = "/api/orders/search"
        Public Sub New(baseUrl As String, MyStore As SmartTikTokStore, CalteVanERPDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
        End Sub
        Public Function DoRequest(paramAccessToken As GetOrderList_RequestParam) As GetOrderList_ResponseParam
            Dim responeParam As GetOrderList_ResponseParam = Nothing
            Try
                Using client As New WebClient()
                    client.Headers.Set("Content-Type", "application/json")
                    client.Headers.Set("Accept", "application/json")

                    Dim myDictionary As New Dictionary(Of String, String)
                    myDictionary.Add("app_key", paramAccessToken.app_key)
                    myDictionary.Add("create_time_from", paramAccessToken.create_time_from)
                    myDictionary.Add("create_time_to", paramAccessToken.create_time_to)
                    ' A cursor of Nothing is left out of the signature, and the same test at the
                    ' query-string step keeps the URL matching the signed set; the access token is
                    ' never signed.
                    If paramAccessToken.cursor IsNot Nothing Then myDictionary.Add("cursor", paramAccessToken.cursor)
                    myDictionary.Add("page_size", paramAccessToken.page_size)
                    myDictionary.Add("timestamp", UnixTime)

                    'add mandatory GET parameters
                    Dim signature = GenerateSHA256(REQUEST_URL, myDictionary)
                    ' These are set after signing so that the serialized body below includes the
                    ' timestamp and sign.
                    paramAccessToken.timestamp = UnixTime
                    paramAccessToken.sign = signature

                    Dim getParams = String.Format("?access_token={0}&app_key={1}&create_time_from={2}&create_time_to={3}&page_size={4}&timestamp={5}&sign={6}",
                                                  paramAccessToken.access_token,
                                                  paramAccessToken.app_key,
                                                  paramAccessToken.create_time_from,
                                                  paramAccessToken.create_time_to,
                                                  paramAccessToken.page_size,
                                                  paramAccessToken.timestamp,
                                                  paramAccessToken.sign)
                    ' With cursor c1, for example, the query becomes
                    ' ...&create_time_to=T&cursor=c1&page_size=P&timestamp=..., with the cursor
                    ' placed between create_time_to and page_size; without a cursor the first
                    ' format is kept.
                    If paramAccessToken.cursor IsNot Nothing Then
                        getParams = String.Format("?access_token={0}&app_key={1}&create_time_from={2}&create_time_to={3}&cursor={4}&page_size={5}&timestamp={6}&sign={7}",
                                      paramAccessToken.access_token,
                                      paramAccessToken.app_key,
                                      paramAccessToken.create_time_from,
                                      paramAccessToken.create_time_to,
                                      paramAccessToken.cursor,
                                      paramAccessToken.page_size,
                                      paramAccessToken.timestamp,
                                      paramAccessToken.sign)
                    End If
                    Dim fullUrl = BaseUrl & REQUEST_URL & getParams
                    TikTokDebug.RequestUrl = fullUrl
                    Dim requestJson = DoJsonSerialize(paramAccessToken)

                    TikTokDebug.LastRequestJson = requestJson

                    ' UploadString with no method argument sends a POST whose body is the
                    ' serialized parameter object, now including timestamp and sign.
                    Dim responseJson = client.UploadString(fullUrl, requestJson)
                    TikTokDebug.LastResponseJson = responseJson

                    responeParam = DoJsonDeserialize(Of GetOrderList_ResponseParam)(responseJson)
                End Using
            Catch ex As Exception
                Throw
            End Try
            ' Failures of the call or the parsing reach the caller as exceptions.
            Return responeParam
        End Function
    End Class
End Namespace
