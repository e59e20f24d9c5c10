''' <summary>
''' Reply of /auth/token/refresh: the same fields as the token create reply.
''' </summary>
Public Class SmartLazadaOP_SystemAPI_RefreshAccessToken
    Inherits SmartLazadaOP_SystemAPI_GenerateAccessToken
End Class
