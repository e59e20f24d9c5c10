''' <summary>
''' Stores the base URL, bearer token and merchant ID that derived services read to build each
''' merchant-scoped bearer request.
''' </summary>
Public MustInherit Class BillXBearerAPIBaseService
    Protected _bearerToken As String
    Protected _baseApiUrl As String
    Protected _merchantID As String

    Public Sub New(BaseApiUrl As String, BearerToken As String, MerchantID As String)
        _bearerToken = BearerToken
        _baseApiUrl = BaseApiUrl
        _merchantID = MerchantID
    End Sub

End Class
