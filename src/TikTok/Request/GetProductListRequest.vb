' Fetches one page of products by signing the app key, page number, page size and timestamp, then
' POSTing the parameter object as JSON to the search path. The same values, the access token and
' the signature go in the query string. The URL, request body and raw response are written to the
' debug info before the response is deserialized.
Imports System.Net
Imports ValbeRo.TikTok.POCO

Namespace TikTok.Request

    Public Class GetProductListRequest
        Inherits TikTokRequestBase
        Private Const REQUEST_URL As String = "/api/products/search"
        Public Sub New(baseUrl As String, MyStore As SmartTikTokStore, CalteVanERPDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
        End Sub
        Public Function DoRequest(paramAccessToken As GetProductList_RequestParam) As GetProductList_ResponseParam
            Dim responeParam As GetProductList_ResponseParam = Nothing
            Try
                Using client As New WebClient()
                    client.Headers.Set("Content-Type", "application/json")
                    client.Headers.Set("Accept", "application/json")

                    Dim myDictionary As New Dictionary(Of String, String)
                    ' Only app_key, page_number, page_size and timestamp are signed; access_token
                    ' goes into the query string alone.
                    myDictionary.Add("app_key", paramAccessToken.app_key)
                    myDictionary.Add("page_number", paramAccessToken.page_number)
                    myDictionary.Add("page_size", paramAccessToken.page_size)
                    myDictionary.Add("timestamp", UnixTime)

                    'add mandatory GET parameters
                    Dim signature = GenerateSHA256(REQUEST_URL, myDictionary)
                    ' Stamping the timestamp and signature onto the parameter object before
                    ' serialization makes the JSON body carry the same values as the URL.
                    paramAccessToken.timestamp = UnixTime
                    paramAccessToken.sign = signature

                    Dim getParams = String.Format("?app_key={0}&access_token={1}&timestamp={2}&sign={3}&page_number={4}&page_size={5}",
                                                  paramAccessToken.app_key,
                                                  paramAccessToken.access_token,
                                                  paramAccessToken.timestamp,
                                                  paramAccessToken.sign,
                                                  paramAccessToken.page_number,
                                                  paramAccessToken.page_size)

                    Dim fullUrl = BaseUrl & REQUEST_URL & getParams
                    TikTokDebug.RequestUrl = fullUrl
                    Dim requestJson = DoJsonSerialize(paramAccessToken)

                    TikTokDebug.LastRequestJson = requestJson

                    Dim responseJson = client.UploadString(fullUrl, requestJson)
                    TikTokDebug.LastResponseJson = responseJson

                    ' The result is Nothing only if deserialization itself returns Nothing; a
                    ' failing call never gets this far.
                    responeParam = DoJsonDeserialize(Of GetProductList_ResponseParam)(responseJson)
                End Using
            Catch ex As Exception
                Throw
            End Try
            ' Any network, HTTP or parsing failure is passed on to the caller as an exception.
            Return responeParam
        End Function
    End Class
End Namespace
