' Exchanges a refresh token for a new access token at the OMS certificate endpoint. DoRequest
' passes the refresh token, not AccessToken, to QuavilorHttpClient as the client credential, posts
' a body holding only the sending system, fails on any non-success status and deserializes the
' reply.
Imports System.Net.Http
Imports Newtonsoft.Json
Imports ValbeRo.QuavilorOMSAPI
Imports ValbeRo.QuavilorOMSAPI.POCO

Namespace QuavilorOMSAPI.Request
    Public Class RefreshTokenRequest : Inherits QuavilorOMSBaseRequest
        Private Const apiEndPoint As String = "/oms/certi/accesstoken"

        Public Sub New(baseUrl As String, sendSystem As String)
            MyBase.New(baseUrl, sendSystem)
        End Sub

        Public Async Function DoRequest(refreshToken As String) As Task(Of RefreshToken_Response)
            Dim httpClient As HttpClient = QuavilorHttpClient.GetHttpClientInstance(refreshToken)

            Dim Url As String = Me.BaseUrl + apiEndPoint
            Dim reqUri As New Uri(Url)

            Dim jsonBody As String = JsonConvert.SerializeObject(New RefreshToken_RequestBody(Me.SendSystem))

            Dim strContent As New StringContent(jsonBody, Text.Encoding.UTF8, "application/json")
            ' StringContent already set application/json with a charset=utf-8 parameter; this
            ' replacement drops the charset, so the body stays UTF-8 but is no longer labelled as
            ' such.
            strContent.Headers.ContentType = New Headers.MediaTypeHeaderValue("application/json")
            Dim httpRequest As New HttpRequestMessage(HttpMethod.Post, reqUri)
            httpRequest.Content = strContent

            Dim httpResponse As HttpResponseMessage = Await httpClient.SendAsync(httpRequest)
            If Not httpResponse.IsSuccessStatusCode() Then
                Throw New QuavilorOMSAPI_WebException("Failed to get all tokens", httpResponse)
            End If
            Dim responseBody As String = Await httpResponse.Content.ReadAsStringAsync().ConfigureAwait(False)
            Dim response As RefreshToken_Response
            Try
                response = JsonConvert.DeserializeObject(Of RefreshToken_Response)(responseBody)
            Catch ex As JsonReaderException
                Throw New QuavilorOMSAPI_WebException("response body is not a valid JSON. See inner exception for detail.", httpResponse, ex)
            End Try

            Return response
        End Function

    End Class
End Namespace
