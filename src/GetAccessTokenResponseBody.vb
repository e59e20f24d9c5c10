''' <summary>
''' Holds the token and clientId read from the auth endpoint's JSON reply.
''' </summary>
Public Class GetAccessTokenResponseBody
    Public Property token As String
    Public Property clientId As String
End Class
