Imports System.IO
Imports System.Net

Namespace TikTokV2.Request
    ''' <summary>
    ''' Posts the request object as JSON to fetch stock levels.
    ''' </summary>
    Public Class GetProductStockRequest
        Inherits TikTokRequestBaseV2

        Private Const REQUEST_URL As String = "/api/products/stock/list"

        Public Sub New(baseUrl As String, MyStore As SmartTikTokStoreV2, CalteVanERPDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
        End Sub

        Public Function DoRequest(paramAccessToken As POCO.GetProductStock_RequestParam) As POCO.GetProductStock_ResponseParam
            Dim oResult As POCO.GetProductStock_ResponseParam = Nothing

            Try
                Using wClient As New WebClient()
                    ' Set the content type and accept headers
                    wClient.Headers.Set("Content-Type", "application/json")
                    ' Headers are set here directly rather than through SetDefaultHeader.
                    ' Content-Type matches the JSON body sent below.
                    wClient.Headers.Set("Accept", "application/json")

                    ' Build the parameters dictionary for sign generation
                    Dim parameters As New Dictionary(Of String, String) From {
                        {"app_key", paramAccessToken.app_key},
                        {"timestamp", UnixTime}
                    }

                    ' Generate signature from URL path + parameters
                    Dim signature As String = GenerateSHA256(REQUEST_URL, parameters)

                    ' Assign the generated signature and timestamp to the parameters
                    paramAccessToken.timestamp = UnixTime
                    ' Timestamp and sign are set before serialization, so they appear both in the
                    ' query string and in the JSON body.
                    paramAccessToken.sign = signature

                    ' Construct the full URL
                    Dim queryString As String = $"?app_key={paramAccessToken.app_key}&access_token={paramAccessToken.access_token}&timestamp={paramAccessToken.timestamp}&sign={paramAccessToken.sign}"
                    Dim fullUrl As String = BaseUrl & REQUEST_URL & queryString

                    TikTokDebug.RequestUrl = fullUrl
                    ' Serialize the request parameters to JSON
                    Dim requestJson As String = DoJsonSerialize(paramAccessToken)
                    TikTokDebug.LastRequestJson = requestJson

                    ' UploadString sends this as a POST, with the serialized request as the body.
                    Dim response As String = wClient.UploadString(fullUrl, requestJson)
                    TikTokDebug.LastResponseJson = response

                    oResult = DoJsonDeserialize(Of POCO.GetProductStock_ResponseParam)(response)
                End Using
            Catch ex As WebException
                If ex.Response IsNot Nothing Then
                    Using reader As New StreamReader(ex.Response.GetResponseStream())
                        TikTokDebug.LastResponseJson = reader.ReadToEnd()
                    End Using
                Else
                    TikTokDebug.LastResponseJson = ex.Message
                End If
            Catch ex As Exception
                TikTokDebug.LastResponseJson = ex.Message
            End Try

            ' Exceptions are not rethrown; the error body or message is kept in the debug info.
            ' A Nothing result signals failure.
            Return oResult
        End Function

    End Class
End Namespace
