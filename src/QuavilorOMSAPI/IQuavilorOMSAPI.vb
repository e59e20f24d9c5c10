' A request header contract: a base URL, a sending system name and an access token.
Namespace QuavilorOMSAPI
Public Interface ICommonHeaderRequest
    Property BaseUrl As String
    Property SendSystem As String
    Property AccessToken As String
End Interface
End Namespace
