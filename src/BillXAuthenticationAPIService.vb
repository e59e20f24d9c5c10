' Obtains an OAuth2 client-credentials token. DoAPIRequest posts an empty body to the token
' endpoint under ApiUrl, sending an HTTP Basic header built from ApiKey, and then deserializes the
' JSON reply into the result type. ApiKey is either derived from a username and password or
' supplied ready-made, depending on which constructor is used.
Imports Newtonsoft.Json
Imports System.Net

Public Class BillXAuthenticationAPIService 
    Public Property Username As String
    Public Property Password As String
    Public Property ApiKey As String
    Public Property ApiUrl As String

    Public Sub New(pApiUrl As String, pUsername As String, pPassword As String)
        Me.ApiUrl = pApiUrl
        Username = pUsername
        Password = pPassword
        ' ApiKey is the Base64 of the UTF-8 text "user:password". For example, username "a" and
        ' password "b" give "YTpi".
        ApiKey = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(pUsername & ":" & pPassword))
    End Sub

    Public Sub New(pApiUrl As String, pApiKey As String)
        Me.ApiUrl = pApiUrl
        ApiKey = pApiKey
        Username = String.Empty
        Password = String.Empty
    End Sub

    Public Function DoAPIRequest() As BillX_POST_ApiAuthentication_Result
        Dim jsonResult As String = DoAuthenticationRequest(Me.ApiUrl)

        Return JsonConvert.DeserializeObject(Of BillX_POST_ApiAuthentication_Result)(jsonResult)
    End Function

    Private Function DoAuthenticationRequest(baseApiUrl As String) As String
        Using api = New Net.WebClient With {
            .BaseAddress = baseApiUrl
        }

            ' SecurityProtocol is a static, process-wide setting, so it also governs later
            ' requests made anywhere in the process.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim relativeApiUrl As String = "oauth2/token/client_credentials"
            Dim body As String = ""

            '======================================
            'Add headers to the HTTP request
            '======================================
            api.Headers.Add(System.Net.HttpRequestHeader.ContentType, "application/json")
            ' The key is sent exactly as stored after "Basic ", so the key-only constructor
            ' expects an already encoded value.
            api.Headers.Add(System.Net.HttpRequestHeader.Authorization, "Basic " & ApiKey)

            ' Get response
            Return api.UploadString(relativeApiUrl, body)
        End Using
    End Function

End Class
