Imports System.Net.Http.Headers

Namespace QuavilorOMSAPI
Public Class QuavilorHttpClient
    ''' <summary>
    ''' Created on first use and then shared by every call of the overload without a token.
    ''' </summary>
    Private Shared _HttpClient As Net.Http.HttpClient

    ''' <summary>
    ''' Handler shared by the per-token clients so connections are still pooled.
    ''' </summary>
    Private Shared _AuthHandler As Net.Http.HttpMessageHandler

    Friend Shared Function GetHttpClientInstance()
        If (_HttpClient Is Nothing) Then
            _HttpClient = New Net.Http.HttpClient(New HttpLoggingHandler(New Net.Http.HttpClientHandler))
            _HttpClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json")) 'add the json as bodytype.
            ' This 120-second timeout applies to every request made through the shared client.
            _HttpClient.Timeout = TimeSpan.FromSeconds(120)
        End If


        Return _HttpClient
    End Function

    Friend Shared Function GetHttpClientInstance(authentication As String)
        If (_AuthHandler Is Nothing) Then
            _AuthHandler = New HttpLoggingHandler(New Net.Http.HttpClientHandler)
        End If
        Dim client = New Net.Http.HttpClient(_AuthHandler, False)
        client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json")) 'add the json as bodytype.
        client.Timeout = TimeSpan.FromSeconds(120)

        ' This token is a default header of this client only, so other calls do not share it.
        client.DefaultRequestHeaders.Add("Authorization", "Bearer " & authentication)

        Return client
    End Function

End Class
End Namespace
