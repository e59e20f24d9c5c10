Imports System.Net.Http

Namespace QuavilorOMSAPI
''' <summary>
''' Copies every request and response passing through the shared client into the single info
''' container, so the last exchange can be logged.
''' </summary>
Friend Class HttpLoggingHandler
    Inherits DelegatingHandler

    Public Sub New(innerHandler As HttpMessageHandler)
        MyBase.New(innerHandler)
    End Sub

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?
    Protected Async Overrides Function SendAsync(request As HttpRequestMessage, cancellationToken As Threading.CancellationToken) As Task(Of HttpResponseMessage)

        Dim reqInfo = QuavilorOMS_WebRequestInfo_Container.GetInstance()
        reqInfo.RequestURL = request.RequestUri.ToString()
        If request.Content Is Nothing = False Then
            ' Buffering lets the body be read here for logging and read again when the request is
            ' sent.
            Await request.Content.LoadIntoBufferAsync()
            reqInfo.RequestBody = Await request.Content.ReadAsStringAsync()
        End If
        reqInfo.RequestMessageInfo = request

        ' If sending throws, the request fields already describe this call, but the response
        ' fields still hold the previous call's values.
        Dim response = Await MyBase.SendAsync(request, cancellationToken)
        reqInfo.ResponseMessageInfo = response
        If response.Content Is Nothing = False Then
            ' Buffered so the caller can still read the response body after it has been read here.
            Await response.Content.LoadIntoBufferAsync()
            reqInfo.ResponseBody = Await response.Content.ReadAsStringAsync()
        End If

        Return response
    End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42106 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?


End Class
End Namespace
