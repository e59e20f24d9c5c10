' Obtains an access token. DoAPIRequest posts an empty JSON body to
' oauth2/token/client_credentials under ApiUrl with a Basic authorization header, then
' deserializes the reply into BillX_POST_ApiAuthentication_Result, whose data holds the token, its
' lifetime and its type. A constructor must set ApiUrl and ApiKey first, and no state is kept
' between calls.
Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers

''' <summary>
''' Requests an OAuth2 client-credentials token. Only ApiKey goes into the request; the username
''' and password constructor builds it from them.
''' </summary>
Public Class BillXAuthenticationAPIService
    Property Username As String
    Property Password As String
    Property ApiKey As String
    Property ApiUrl As String

    Public Sub New(pApiUrl As String, pUsername As String, pPassword As String)
        Me.ApiUrl = pApiUrl
        Me.Username = pUsername
        Me.Password = pPassword
        ' Example: user "a" and password "b" give the UTF-8 bytes of "a:b" in Base64, and that
        ' text follows "Basic " in the header.
        Me.ApiKey = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(pUsername & ":" & pPassword))
    End Sub

    Public Sub New(pApiUrl As String, pApiKey As String)
        Me.ApiUrl = pApiUrl
        Me.ApiKey = pApiKey
        Me.Username = String.Empty
        Me.Password = String.Empty
    End Sub

    Public Function DoAPIRequest() As BillX_POST_ApiAuthentication_Result
        Dim b As BillX_POST_ApiAuthentication_Result = JsonConvert.DeserializeObject(Of BillX_POST_ApiAuthentication_Result)(DoAuthenticationRequest(Me.ApiUrl))

        Return b
    End Function

    Private Function DoAuthenticationRequest(baseApiUrl As String) As String
        Using client As New WebClient With {.BaseAddress = baseApiUrl}

            ' This sets TLS 1.2 for the whole process through ServicePointManager, so it also
            ' affects every other connection the application opens.
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim action As String = "oauth2/token/client_credentials"
            Dim body As String = ""
            client.Headers.Add(HttpRequestHeader.ContentType, "application/json")
            client.Headers.Add(HttpRequestHeader.Authorization, "Basic " & Me.ApiKey)
            Dim result As String = client.UploadString(action, body)

            Return result
        End Using
    End Function
End Class

Public Class BillX_POST_ApiAuthentication_Result
    Property success As Integer
    ''' <summary>
    ''' Maps the JSON key "error" onto _error, because Error is a reserved word in VB.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("error")>
    Property _error As Object
    Property data As TokenData

    Class TokenData
        Property access_token As String
        Property expires_in As Integer
        Property token_type As String
    End Class
End Class
