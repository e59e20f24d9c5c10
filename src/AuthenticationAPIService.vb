' Obtains an OAuth2 client-credentials token. DoAPIRequest posts an empty body to
' oauth2/token/client_credentials under ApiUrl, with a Basic header built from Username and
' Password, and then deserializes the reply into POST_ApiAuthentication_Result. The credentials
' are read when the request is made, so changing the properties after construction affects the
' next call.
Imports System.Net
Imports Newtonsoft.Json

Public Class AuthenticationAPIService
	Public Property Username As String
	Public Property Password As String

	Public Property ApiUrl As String

	Public Sub New(pApiUrl As String, pUsername As String, pPassword As String)
		Me.ApiUrl = pApiUrl
		Me.Username = pUsername
		Me.Password = pPassword
	End Sub

	Public Function DoAPIRequest() As POST_ApiAuthentication_Result
		Dim jsonResult = DoAuthenticationRequest(Me.ApiUrl)
		Dim serviceResult = JsonConvert.DeserializeObject(Of POST_ApiAuthentication_Result)(jsonResult)

		Return serviceResult
	End Function

	Private Function DoAuthenticationRequest(baseApiUrl As String) As String
		Using client As New Net.WebClient With {
			.BaseAddress = baseApiUrl
		}

			' ServicePointManager is shared by the whole process, so this setting also switches
			' every later connection to TLS 1.2.
			System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
			Dim url As String = "oauth2/token/client_credentials"
			Dim data As String = ""
			client.Headers.Add(HttpRequestHeader.ContentType, "application/json")
			client.Headers.Add(HttpRequestHeader.Authorization, "Basic " & GetBased64AuthCode())
			Return client.UploadString(url, data)
		End Using
	End Function

	Private Function GetBased64AuthCode() As String
		Dim sep As String = ":"
		Dim usr As String = Me.Username
		Dim pswd As String = Me.Password
		' For user "user" and password "pass", the joined string "user:pass" encodes to
		' "dXNlcjpwYXNz", which gives the header "Basic dXNlcjpwYXNz".
		Dim credentials As String = usr & sep & pswd

		Dim byteArray = System.Text.Encoding.UTF8.GetBytes(credentials)
		Dim based64AuthCode As String
		based64AuthCode = System.Convert.ToBase64String(byteArray)

		Return based64AuthCode
	End Function
End Class
