' Contract carrying base URL, send-system and access token strings.
Namespace QuavilorOMSAPI
Public Interface ICommonHeaderRequest
    Property BaseUrl As String
    Property SendSystem As String
    Property AccessToken As String
End Interface
End Namespace
