''' <summary>
''' Holds the base URL and bearer token that the derived upload services use for each request.
''' </summary>
Public MustInherit Class BearerAPIBaseService
	Protected _bearerToken As String
	Protected _baseApiUrl As String

	Public Sub New(BaseApiUrl As String, BearerToken As String)
		_bearerToken = BearerToken
		_baseApiUrl = BaseApiUrl
	End Sub
End Class
