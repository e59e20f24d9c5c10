''' <summary>
''' One Lazada store row of AcLazadaStore: app key and secret, tokens and the region whose API host
''' SmartLazadaOPManager calls.
''' </summary>
Public Class SmartLazadaOPStore
    Public Property AcLazadaStoreID As String
    Public Property AcLazadaStoreDesc As String
    Public Property LazadaAppKey As String
    Public Property LazadaAppSecret As String
    Public Property LazadaAuthorizeCode As String
    Public Property LazadaAccessToken As String
    Public Property RefreshToken As String
    ''' <summary>
    ''' Taken from the country code that the token calls store in AccessTokenCountry ("my", "sg",
    ''' ...); an empty or unknown code gives Malaysia, as GetServiceEndPointRegionByString does.
    ''' </summary>
    Public Property ServiceEndPointRegion As SmartLazadaOPManager.ServiceEndPointRegion

    ''' <summary>
    ''' DBNull in a column becomes an empty string through ToString.
    ''' </summary>
    Public Sub New(ByVal oRow As DataRow)
        Me.AcLazadaStoreID = oRow("AcLazadaStoreID").ToString
        Me.AcLazadaStoreDesc = oRow("AcLazadaStoreDesc").ToString
        Me.LazadaAppKey = oRow("LazadaAppKey").ToString
        Me.LazadaAppSecret = oRow("LazadaAppSecret").ToString
        Me.LazadaAuthorizeCode = oRow("LazadaAuthorizeCode").ToString
        Me.LazadaAccessToken = oRow("LazadaAccessToken").ToString
        Me.RefreshToken = oRow("RefreshToken").ToString
        Me.ServiceEndPointRegion = SmartLazadaOPManager.GetServiceEndPointRegionByString(oRow("AccessTokenCountry").ToString)
    End Sub

End Class
