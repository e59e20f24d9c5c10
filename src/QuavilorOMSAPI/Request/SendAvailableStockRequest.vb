' Sends a caller-built stock availability body to the OMS and returns its parsed reply. Unlike the
' token requests, DoRequest builds its own client through the shared GetHttpClientInstance and
' disposes it in a Using block once the call finishes, so each call opens a fresh client and
' handler. The bearer token comes from AccessToken, which only the three-argument constructor
' sets; the two-argument one leaves it Nothing.
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json
Imports ValbeRo.QuavilorOMSAPI
Imports ValbeRo.QuavilorOMSAPI.POCO

Namespace QuavilorOMSAPI.Request
    Public Class SendAvailableStockRequest : Inherits QuavilorOMSBaseRequest
        Private Const apiEndPoint As String = "/oms/bo/availstock/send"

        Public Sub New(baseUrl As String, sendSystem As String)
            MyBase.New(baseUrl, sendSystem)
        End Sub

        Public Sub New(baseUrl As String, sendSystem As String, accessToken As String)
            MyBase.New(baseUrl, sendSystem, accessToken)
        End Sub

        Public Shared Function GetHttpClientInstance(accessToken As String) As HttpClient
            Dim httpClientHandler As New HttpClientHandler() With {
            .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
        }
            ' Passing True ties the handler's lifetime to the client, so the Using in DoRequest
            ' releases both.
            Dim httpClient As New HttpClient(httpClientHandler, True)
            httpClient.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", accessToken)
            httpClient.DefaultRequestHeaders.Accept.Clear()
            httpClient.DefaultRequestHeaders.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("application/json"))
            httpClient.DefaultRequestHeaders.AcceptEncoding.Add(New Headers.StringWithQualityHeaderValue("gzip"))
            httpClient.DefaultRequestHeaders.AcceptEncoding.Add(New Headers.StringWithQualityHeaderValue("deflate"))
            Return httpClient
        End Function

        Public Async Function DoRequest(requestBody As SendAvailableStock_RequestBody) As Task(Of SendAvailableStock_Response)
            Using httpClient As HttpClient = SendAvailableStockRequest.GetHttpClientInstance(Me.AccessToken)

                Dim Url As String = Me.BaseUrl + apiEndPoint
                Dim reqUri As New Uri(Url)

                ' The body object is serialized as given with default Newtonsoft settings; this
                ' class adds nothing to it, not even SendSystem.
                Dim jsonBody As String = JsonConvert.SerializeObject(requestBody)

                ' With no encoding argument StringContent encodes UTF-8 and labels the content
                ' text/plain, which the next line replaces with bare application/json.
                Dim strContent As New StringContent(jsonBody)
                strContent.Headers.ContentType = New Headers.MediaTypeHeaderValue("application/json")

                Dim httpRequest As New HttpRequestMessage(HttpMethod.Post, reqUri)
                httpRequest.Content = strContent

                Dim httpResponse As HttpResponseMessage = Await httpClient.SendAsync(httpRequest)
                If Not httpResponse.IsSuccessStatusCode() Then
                    Throw New QuavilorOMSAPI_WebException("Failed to send stock availability to OMS", httpResponse)
                End If
                Dim responseBody As String = Await httpResponse.Content.ReadAsStringAsync().ConfigureAwait(False)
                Dim response As SendAvailableStock_Response
                Try
                    response = JsonConvert.DeserializeObject(Of SendAvailableStock_Response)(responseBody)
                Catch ex As JsonReaderException
                    Dim strb As New StringBuilder
                    ' AppendLine leaves a trailing newline at the end of the exception message.
                    strb.AppendLine("Response body is not a valid JSON. See inner exception for detail. Error Sending Stock Availability List.")
                    Throw New QuavilorOMSAPI_WebException(strb.ToString, httpResponse, ex)
                End Try

                ' Disposes the response after its body has been read and parsed; the Using then
                ' disposes the client on leaving.
                httpResponse.Dispose()
                Return response
            End Using
        End Function

    End Class
End Namespace
