Imports System.Net.Http.Headers

Namespace QuavilorOMSAPI
Public Class QuavilorHttpClient
    ''' <summary>
    ''' Created on first use and then shared by every request in the process.
    ''' </summary>
    Private Shared _HttpClient As Net.Http.HttpClient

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
        If (_HttpClient Is Nothing) Then
            _HttpClient = New Net.Http.HttpClient(New HttpLoggingHandler(New Net.Http.HttpClientHandler))
            _HttpClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json")) 'add the json as bodytype.
            _HttpClient.Timeout = TimeSpan.FromSeconds(120)
        End If

        ' Removing the old value first means the shared client carries only the latest token.
        If _HttpClient.DefaultRequestHeaders.Contains("Authorization") = True Then
            _HttpClient.DefaultRequestHeaders.Remove("Authorization")
        End If

        ' Being a default header, this token is also sent by later calls that use the
        ' parameterless overload.
        _HttpClient.DefaultRequestHeaders.Add("Authorization", "Bearer " & authentication)

        Return _HttpClient
    End Function

End Class
End Namespace
