''' <summary>
''' Holds one TikTok store's settings and token state, built either with defaults or from a DataRow
''' whose column names match the property names. The parameterless constructor marks the store
''' inactive with "N", fills the service ID, app key and app secret with fixed text, empties the
''' code and token strings, zeroes both expire-in counts and sets each token date to 1 January 2000.
''' The DataRow constructor copies text columns with ToString, so a DBNull there becomes an empty
''' string, while the expire-in counts and the four token dates go through Convert, which throws on
''' DBNull or an unconvertible value. Access-token expire-in is read as an Integer but refresh-token
''' expire-in as a Long, so a row value beyond Int32 range overflows only for the access token.
''' </summary>
Public Class SmartTikTokStore
    Public Property AcTikTokStoreID As String
    Public Property AcTikTokStoreDesc As String
    Public Property AcCompanyID As String
    Public Property IsActive As String
    Public Property TikTokServiceID As String
    Public Property TikTokAppKey As String
    Public Property TikTokAppSecret As String
    Public Property TikTokAuthorizeCode As String
    Public Property TikTokAccessToken As String
    Public Property AccessTokenExpireIn As Integer
    Public Property AccessTokenDateGenerated As Date
    Public Property AccessTokenDateExpiry As Date
    Public Property RefreshToken As String
    Public Property RefreshTokenExpireIn As Long
    Public Property RefreshTokenDateGenerated As Date
    Public Property RefreshTokenExpiryDate As Date
    Public Property AcLocationID As String

    Sub New()
        Me.AcTikTokStoreID = String.Empty
        Me.AcTikTokStoreDesc = String.Empty
        Me.AcCompanyID = String.Empty
        Me.IsActive = "N"
        Me.TikTokServiceID = "YOUR_TIKTOK_SERVICE_ID"
        Me.TikTokAppKey = "YOUR_TIKTOK_APP_KEY"
        Me.TikTokAppSecret = "YOUR_TIKTOK_APP_SECRET"
        Me.TikTokAuthorizeCode = String.Empty
        Me.TikTokAccessToken = String.Empty
        Me.AccessTokenExpireIn = 0
        Me.AccessTokenDateGenerated = New Date(2000, 1, 1)
        Me.AccessTokenDateExpiry = New Date(2000, 1, 1)
        Me.RefreshToken = String.Empty
        Me.RefreshTokenExpireIn = 0
        Me.RefreshTokenDateGenerated = New Date(2000, 1, 1)
        Me.RefreshTokenExpiryDate = New Date(2000, 1, 1)
    End Sub

    Public Sub New(ByVal oRow As DataRow)
        Me.AcTikTokStoreID = oRow("AcTikTokStoreID").ToString
        Me.AcTikTokStoreDesc = oRow("AcTikTokStoreDesc").ToString
        Me.AcCompanyID = oRow("AcCompanyID").ToString
        Me.IsActive = oRow("IsActive").ToString
        Me.TikTokServiceID = oRow("TikTokServiceID").ToString
        Me.TikTokAppKey = oRow("TikTokAppKey").ToString
        Me.TikTokAppSecret = oRow("TikTokAppSecret").ToString
        Me.TikTokAuthorizeCode = oRow("TikTokAuthorizeCode").ToString
        Me.TikTokAccessToken = oRow("TikTokAccessToken").ToString
        Me.AccessTokenExpireIn = Convert.ToInt32(oRow("AccessTokenExpireIn"))
        Me.AccessTokenDateGenerated = Convert.ToDateTime(oRow("AccessTokenDateGenerated"))
        Me.AccessTokenDateExpiry = Convert.ToDateTime(oRow("AccessTokenDateExpiry"))
        Me.RefreshToken = oRow("RefreshToken").ToString
        Me.RefreshTokenExpireIn = Convert.ToInt64(oRow("RefreshTokenExpireIn"))
        Me.RefreshTokenDateGenerated = Convert.ToDateTime(oRow("RefreshTokenDateGenerated"))
        Me.RefreshTokenExpiryDate = Convert.ToDateTime(oRow("RefreshTokenExpiryDate"))
        Me.AcLocationID = oRow("AcLocationID").ToString
    End Sub

End Class
