' Holds the base URL, bearer token and merchant ID that derived request services read when
' building their authenticated calls.
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers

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
