''' <summary>
''' Request body serialized to JSON for the token endpoint, so its property names become the JSON
''' keys.
''' </summary>
Public Class GetSuduAuthToken_RequestParam
    Public Property clientId As String
    Public Property password As String
End Class
