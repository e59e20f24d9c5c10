Imports System.Net

Public Module WebClientExtension
    ''' <summary>
    ''' Add the bearer token "Authorization: Bearer {token}" header to the webclient's header
    ''' </summary>
    ''' <param name="webClient">Webclient to add authentication header</param>
    ''' <param name="bearerToken">Bearer token value</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub AddBearerTokenAuthentication(webClient As WebClient, bearerToken As String)
        ' If the token is Nothing or empty, the header is still sent as "Bearer " with nothing
        ' after it.
        webClient.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & bearerToken)
    End Sub

End Module
