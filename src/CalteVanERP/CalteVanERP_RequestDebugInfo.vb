' Plain data holder for a request URL and the last request and response JSON strings.
Namespace CalteVanERP
Public Class CalteVanERP_RequestDebugInfo
    Public Property RequestUrl As String
    Public Property LastRequestJson As String
    Public Property LastResponseJson As String
End Class
End Namespace
