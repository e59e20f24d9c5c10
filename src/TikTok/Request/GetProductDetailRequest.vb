Imports System.Net
Imports ValbeRo.TikTok.POCO

Namespace TikTok.Request

    ''' <summary>
    ''' Reads one product's details with a signed GET.
    ''' </summary>
    Public Class GetProductDetailRequest
        Inherits TikTokRequestBase
        ''' <summary>
        ''' Path appended to BaseUrl for the call and also passed to GenerateSHA256, so the signed
        ''' path and the requested path come from this one value.
        ''' </summary>
        Private Const REQUEST_URL As String = "/api/products/details"
        ''' <summary>
        ''' Passes the base URL, store and debug holder to TikTokRequestBase, which supplies
        ''' BaseUrl, TikTokDebug, UnixTime and the signing and JSON helpers used below.
        ''' </summary>
        Public Sub New(baseUrl As String, MyStore As SmartTikTokStore, CalteVanERPDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
        End Sub
        ''' <summary>
        ''' The argument brings app_key, access_token and product_id in, and timestamp and sign are
        ''' written back onto it, so the caller's object is changed by the call.
        ''' </summary>
        Public Function DoRequest(paramAccessToken As GetProductDetail_RequestParam) As GetProductDetail_ResponseParam
            ' Stays Nothing unless deserialization finishes.
            Dim responeParam As GetProductDetail_ResponseParam = Nothing
            Try
                Using client As New WebClient()
                    client.Headers.Set("Content-Type", "application/json")
                    client.Headers.Set("Accept", "application/json")

                    Dim myDictionary As New Dictionary(Of String, String)
                    myDictionary.Add("app_key", paramAccessToken.app_key)
                    myDictionary.Add("product_id", paramAccessToken.product_id)
                    ' Only app_key, product_id and timestamp are signed. access_token is sent in
                    ' the query but is not part of the signature.
                    myDictionary.Add("timestamp", UnixTime)

                    'add mandatory GET parameters
                    Dim signature = GenerateSHA256(REQUEST_URL, myDictionary)
                    ' Timestamp and signature are stored on the parameter object so that the query
                    ' string and the debug JSON both take them from there.
                    paramAccessToken.timestamp = UnixTime
                    paramAccessToken.sign = signature

                    ' For example, app_key k and product_id 7 give
                    ' ?app_key=k&access_token=…&timestamp=…&sign=…&product_id=7.
                    Dim getParams = String.Format("?app_key={0}&access_token={1}&timestamp={2}&sign={3}&product_id={4}",
                                                  paramAccessToken.app_key,
                                                  paramAccessToken.access_token,
                                                  paramAccessToken.timestamp,
                                                  paramAccessToken.sign,
                                                  paramAccessToken.product_id)

                    Dim fullUrl = BaseUrl & REQUEST_URL & getParams
                    ' Stored before the call, so the URL is kept even when the request fails.
                    TikTokDebug.RequestUrl = fullUrl
                    ' Recorded for troubleshooting only. DownloadString sends no body.
                    Dim requestJson = DoJsonSerialize(paramAccessToken)

                    TikTokDebug.LastRequestJson = requestJson

                    ' A non-success HTTP status raises a WebException, which is handled below.
                    Dim responseJson = client.DownloadString(fullUrl)
                    TikTokDebug.LastResponseJson = responseJson

                    responeParam = DoJsonDeserialize(Of GetProductDetail_ResponseParam)(responseJson)
                End Using
            Catch ex As WebException
                ' If there is an HTTP error response, its body is kept as LastResponseJson so the
                ' server's error text survives. Otherwise, as with a timeout or a name lookup
                ' failure, only the exception message is kept.
                If ex.Response IsNot Nothing Then
                    Using reader As New System.IO.StreamReader(ex.Response.GetResponseStream())
                        TikTokDebug.LastResponseJson = reader.ReadToEnd()
                    End Using
                Else
                    TikTokDebug.LastResponseJson = ex.Message
                End If
            Catch ex As Exception
                ' Handles any other failure, such as a deserialization error, and records only its
                ' message.
                TikTokDebug.LastResponseJson = ex.Message
            End Try
            ' Returns Nothing on any network, HTTP or parsing failure, because all exceptions are
            ' caught.
            Return responeParam
        End Function
    End Class
End Namespace
