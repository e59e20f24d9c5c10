' Sends requests to an order-management HTTP API, with one class per call, and returns each JSON
' reply as a typed object. A shared base class holds the base URL, the sending-system identifier
' and an optional access token, and each subclass reads these to build its call. Every DoRequest
' takes the same path: get a client from the shared factory for a token, append a fixed endpoint
' to the base URL, serialize a JSON body, POST it, check the status and deserialize the reply. A
' non-success status and an unparseable reply both surface as QuavilorOMSAPI_WebException carrying
' the response.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json

Namespace QuavilorOMSAPI.Request

    ''' <summary>
    ''' Holds the connection settings that every subclass reads while building its request; nothing
    ''' here performs I/O.
    ''' </summary>
    Public MustInherit Class QuavilorOMSBaseRequest
        Implements ICommonHeaderRequest

        Public Property BaseUrl As String Implements ICommonHeaderRequest.BaseUrl

        Public Property SendSystem As String Implements ICommonHeaderRequest.SendSystem

        Public Property AccessToken As String Implements ICommonHeaderRequest.AccessToken
        ''' <summary>
        ''' AccessToken is left Nothing here, which suits calls that authenticate with a token
        ''' passed per call instead.
        ''' </summary>
        Public Sub New(baseUrl As String, sendSystem As String)
            Me.BaseUrl = baseUrl
            Me.SendSystem = sendSystem
        End Sub

        Public Sub New(baseUrl As String, sendSystem As String, accessToken As String)
            ' Chains to the two-argument constructor so the URL and system are set before the
            ' token is added.
            Me.New(baseUrl, sendSystem)
            Me.AccessToken = accessToken
        End Sub
    End Class
    Public Class SendAvailableStockRequest
        Inherits QuavilorOMSBaseRequest


        ''' <summary>
        ''' Appended to BaseUrl by plain string concatenation with no separator handling, so BaseUrl
        ''' must end with no trailing slash for a single-slash path.
        ''' </summary>
        Private Const apiEndPoint As String = "/oms/bo/availstock/send"

        Public Sub New(baseUrl As String, sendSystem As String)
            MyBase.New(baseUrl, sendSystem)
        End Sub

        Public Sub New(baseUrl As String, sendSystem As String, accessToken As String)
            MyBase.New(baseUrl, sendSystem, accessToken)
        End Sub

        ''' <summary>
        ''' The caller builds the whole body, and this method serializes it as is; authentication
        ''' uses the token stored on the instance.
        ''' </summary>
        Public Async Function DoRequest(requestBody As POCO.SendAvailableStock_RequestBody) As Task(Of POCO.SendAvailableStock_Response)
            Dim httpClient As HttpClient = QuavilorHttpClient.GetHttpClientInstance(Me.AccessToken)
            Dim url = Me.BaseUrl + SendAvailableStockRequest.apiEndPoint
            ' Throws UriFormatException before any network call if the concatenated string is not
            ' an absolute URI, for example when BaseUrl is empty.
            Dim uri As New Uri(url)

            Dim jsonStr = JsonConvert.SerializeObject(requestBody)
            Dim request = New HttpRequestMessage(HttpMethod.Post, uri)
            Dim reqContent = New StringContent(jsonStr)

            ' Replaces the text/plain type that StringContent sets by default, so the body is sent
            ' as JSON.
            reqContent.Headers.ContentType = New MediaTypeHeaderValue("application/json")
            request.Content = reqContent

            Dim response = Await httpClient.SendAsync(request)

            ' Any status outside 200–299 fails here, before the body is read, and the response is
            ' kept on the exception for inspection.
            If Not response.IsSuccessStatusCode Then
                Throw New QuavilorOMSAPI_WebException("Failed to send stock availability to OMS", response)
            End If

            Dim responseBodyStr = response.Content.ReadAsStringAsync.Result

            Dim responseBody As POCO.SendAvailableStock_Response
            ' Only JsonReaderException, meaning malformed JSON, is wrapped; other Newtonsoft
            ' exceptions, such as a type mismatch during binding, propagate unchanged.
            Try
                responseBody = JsonConvert.DeserializeObject(Of POCO.SendAvailableStock_Response)(responseBodyStr)
            Catch ex As JsonReaderException
                Throw New QuavilorOMSAPI_WebException("response body is not a valid JSON. See inner exception for detail. Error Sending Stock Avalability List.", response, ex)
            End Try

            Return responseBody
        End Function

    End Class

    Public Class RefreshTokenRequest
        Inherits QuavilorOMSBaseRequest


        ''' <summary>
        ''' Endpoint for obtaining an access token.
        ''' </summary>
        Private Const apiEndPoint As String = "/oms/certi/accesstoken"

        Public Sub New(baseUrl As String, sendSystem As String)
            MyBase.New(baseUrl, sendSystem)
        End Sub

        ''' <summary>
        ''' Authenticates with the refreshToken argument rather than AccessToken, which this class's
        ''' only constructor never sets; the returned object is the caller's to store for later
        ''' requests.
        ''' </summary>
        Public Async Function DoRequest(refreshToken As String) As Task(Of POCO.RefreshToken_Response)
            Dim httpClient As HttpClient = QuavilorHttpClient.GetHttpClientInstance(refreshToken)
            Dim url = Me.BaseUrl + RefreshTokenRequest.apiEndPoint
            Dim uri As New Uri(url)

            ' The body carries only the sending-system identifier; the credential travels through
            ' the client obtained above.
            Dim jsonStr = JsonConvert.SerializeObject(New POCO.RefreshToken_RequestBody(Me.SendSystem))

            Dim request = New HttpRequestMessage(HttpMethod.Post, uri)
            Dim reqContent = New StringContent(jsonStr)

            reqContent.Headers.ContentType = New MediaTypeHeaderValue("application/json")
            request.Content = reqContent

            Dim response = Await httpClient.SendAsync(request)

            If Not response.IsSuccessStatusCode Then
                Throw New QuavilorOMSAPI_WebException("Failed to get all tokens", response)
            End If

            Dim responseBodyStr = response.Content.ReadAsStringAsync.Result
            Dim responseBody As POCO.RefreshToken_Response
            Try
                responseBody = JsonConvert.DeserializeObject(Of POCO.RefreshToken_Response)(responseBodyStr)
            Catch ex As JsonReaderException
                Throw New QuavilorOMSAPI_WebException("response body is not a valid JSON. See inner exception for detail.", response, ex)
            End Try

            Return responseBody
        End Function

    End Class

    ''' <summary>
    ''' Offers only the three-argument constructor, so an access token must be supplied when the
    ''' request object is created.
    ''' </summary>
    Public Class ReceivePOSTokenRequest
        Inherits QuavilorOMSBaseRequest


        Private Const apiEndPoint As String = "/oms/bo/backendtoken/receive"


        Public Sub New(baseUrl As String, sendSystem As String, accessToken As String)
            MyBase.New(baseUrl, sendSystem, accessToken)
        End Sub

        Public Async Function DoRequest(POS_Token As String) As Task(Of POCO.ReceivePOSToken_Response)
            Dim httpClient As HttpClient = QuavilorHttpClient.GetHttpClientInstance(Me.AccessToken)
            Dim url = Me.BaseUrl + ReceivePOSTokenRequest.apiEndPoint
            Dim uri As New Uri(url)

            ' The body pairs the sending-system identifier with the POS token given to this call.
            Dim jsonStr = JsonConvert.SerializeObject(New POCO.ReceivePOSToken_RequestBody(Me.SendSystem, POS_Token))
            Dim request = New HttpRequestMessage(HttpMethod.Post, uri)
            Dim reqContent = New StringContent(jsonStr)

            reqContent.Headers.ContentType = New MediaTypeHeaderValue("application/json")
            request.Content = reqContent

            Dim response = Await httpClient.SendAsync(request)

            If Not response.IsSuccessStatusCode Then
                Throw New QuavilorOMSAPI_WebException("Failed to get all tokens", response)
            End If

            Dim responseBodyStr = response.Content.ReadAsStringAsync.Result
            Dim responseBody As POCO.ReceivePOSToken_Response
            Try
                responseBody = JsonConvert.DeserializeObject(Of POCO.ReceivePOSToken_Response)(responseBodyStr)
            Catch ex As JsonReaderException
                Throw New QuavilorOMSAPI_WebException("response body is not a valid JSON. See inner exception for detail.", response, ex)
            End Try

            Return responseBody
        End Function


    End Class

End Namespace
