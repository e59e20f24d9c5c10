' Posts a POS token to the OMS receive endpoint and returns the parsed reply. DoRequest gets a
' client from QuavilorHttpClient using the stored access token, sends the sending system and token
' as JSON, rejects non-success statuses, then deserializes the body.
Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json
Imports ValbeRo.QuavilorOMSAPI
Imports ValbeRo.QuavilorOMSAPI.POCO

Namespace QuavilorOMSAPI.Request
    Public Class ReceivePOSTokenRequest : Inherits QuavilorOMSBaseRequest
        Private Const apiEndPoint As String = "/oms/bo/backendtoken/receive"

        Public Sub New(baseUrl As String, sendSystem As String, accessToken As String)
            MyBase.New(baseUrl, sendSystem, accessToken)
        End Sub

        ''' <summary>
        ''' Builds a client whose handler decompresses gzip and deflate responses and advertises
        ''' both encodings, with the token sent as a bearer header on every request; True makes
        ''' disposing the client dispose the handler too.
        ''' </summary>
        Public Shared Function GetHttpClientInstance(accessToken As String) As HttpClient
            Dim httpClientHandler As New HttpClientHandler() With {
            .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
        }
            Dim httpClient As New HttpClient(httpClientHandler, True)
            httpClient.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", accessToken)
            httpClient.DefaultRequestHeaders.Accept.Clear()
            httpClient.DefaultRequestHeaders.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("application/json"))
            httpClient.DefaultRequestHeaders.AcceptEncoding.Add(New Headers.StringWithQualityHeaderValue("gzip"))
            httpClient.DefaultRequestHeaders.AcceptEncoding.Add(New Headers.StringWithQualityHeaderValue("deflate"))
            Return httpClient
        End Function

        Public Async Function DoRequest(POS_Token As String) As Task(Of ReceivePOSToken_Response)
            Dim httpClient As HttpClient = QuavilorHttpClient.GetHttpClientInstance(Me.AccessToken)

            ' Plain concatenation, so a BaseUrl ending in a slash yields a double slash; New Uri
            ' throws UriFormatException if the result is not absolute.
            Dim Url As String = Me.BaseUrl + apiEndPoint
            Dim reqUri As New Uri(Url)

            Dim jsonBody As String = JsonConvert.SerializeObject(New ReceivePOSToken_RequestBody(Me.SendSystem, POS_Token))

            Dim httpRequest As New HttpRequestMessage(HttpMethod.Post, reqUri)
            httpRequest.Content = New StringContent(jsonBody, Text.Encoding.UTF8, "application/json")

            Dim httpResponse As HttpResponseMessage = Await httpClient.SendAsync(httpRequest)
            ' Non-success statuses throw before the body is read, carrying the response for the
            ' caller to inspect.
            If Not httpResponse.IsSuccessStatusCode() Then
                Throw New QuavilorOMSAPI_WebException("Failed to get all tokens", httpResponse)
            End If
            Dim responseBody As String = httpResponse.Content.ReadAsStringAsync().Result
            Dim response As ReceivePOSToken_Response
            Try
                response = JsonConvert.DeserializeObject(Of ReceivePOSToken_Response)(responseBody)
            Catch ex As JsonReaderException
                Throw New QuavilorOMSAPI_WebException("response body is not a valid JSON. See inner exception for detail.", httpResponse, ex)
            End Try

            Return response
        End Function

    End Class
End Namespace
