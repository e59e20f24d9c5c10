''' <summary>
''' JSON shape of the token reply. The "error" key maps to _error, and data holds the access token,
''' its expiry and its type.
''' </summary>
Public Class POST_ApiAuthentication_Result
	Public Property success As Integer
	<Newtonsoft.Json.JsonProperty("error")>
	Public Property _error As Object
	Public Property data As TokenData

	Public Class TokenData
		Public Property access_token As String
		Public Property expires_in As Integer
		Public Property token_type As String
	End Class
End Class
