''' <summary>
''' Holds the configuration and token state for one store linked to a TikTok shop. It keeps app
''' credentials, the access and refresh tokens with their lifetimes and dates, and the store's
''' company, warehouse and location IDs. An instance is either built with default values or loaded
''' from one database row whose column names match the properties.
''' </summary>
Public Class SmartTikTokStoreV2
    Public Property AcTikTokStoreID As String
    Public Property AcTikTokStoreDesc As String
    Public Property AcCompanyID As String
    Public Property TikTokWareHouseID As String
    Public Property IsActive As String
    Public Property TikTokServiceID As String
    Public Property TikTokAppKey As String
    Public Property TikTokAppSecret As String
    Public Property TikTokAuthorizeCode As String
    Public Property TikTokAccessToken As String
    Public Property AccessTokenExpireIn As Long
    Public Property AccessTokenDateGenerated As Date
    Public Property AccessTokenDateExpiry As Date
    Public Property RefreshToken As String
    Public Property RefreshTokenExpireIn As Long
    Public Property RefreshTokenDateGenerated As Date
    Public Property RefreshTokenExpiryDate As Date
    Public Property TikTokShopCipher As String
    Public Property AcLocationID As String

    ''' <summary>
    ''' TikTokWareHouseID, TikTokShopCipher and AcLocationID are not set here, so they stay Nothing
    ''' rather than empty strings.
    ''' </summary>
    Public Sub New()
        AcTikTokStoreID = String.Empty
        AcTikTokStoreDesc = String.Empty
        AcCompanyID = String.Empty
        IsActive = "N"
        TikTokServiceID = "YOUR_TIKTOK_SERVICE_ID"
        TikTokAppKey = "YOUR_TIKTOK_APP_KEY"
        TikTokAppSecret = "YOUR_TIKTOK_APP_SECRET"
        TikTokAuthorizeCode = String.Empty
        TikTokAccessToken = String.Empty
        AccessTokenExpireIn = 0
        ' All four token dates start at the same fixed date, which is earlier than any current
        ' clock reading.
        AccessTokenDateGenerated = New Date(2000, 1, 1)
        AccessTokenDateExpiry = New Date(2000, 1, 1)
        RefreshToken = String.Empty
        RefreshTokenExpireIn = 0
        RefreshTokenDateGenerated = New Date(2000, 1, 1)
        RefreshTokenExpiryDate = New Date(2000, 1, 1)
    End Sub
    ''' <summary>
    ''' Every named column must exist in the row, or the indexer throws. Text columns go through
    ''' ToString, so a DBNull value becomes an empty string. The Int64 and date columns go through
    ''' Convert, which throws on DBNull, so those fields must hold values.
    ''' </summary>
    Public Sub New(ByVal oRow As DataRow)
        AcTikTokStoreID = oRow("AcTikTokStoreID").ToString
        AcTikTokStoreDesc = oRow("AcTikTokStoreDesc").ToString
        AcCompanyID = oRow("AcCompanyID").ToString
        ' This property is filled from the column TT_DefaultWarehouse_ID, not from a column with
        ' its own name.
        TikTokWareHouseID = oRow("TT_DefaultWarehouse_ID").ToString
        IsActive = oRow("IsActive").ToString
        TikTokServiceID = oRow("TikTokServiceID").ToString
        TikTokAppKey = oRow("TikTokAppKey").ToString
        TikTokAppSecret = oRow("TikTokAppSecret").ToString
        TikTokAuthorizeCode = oRow("TikTokAuthorizeCode").ToString
        TikTokAccessToken = oRow("TikTokAccessToken").ToString
        ' The stored ExpireIn lengths and the stored expiry dates are read separately, and this
        ' constructor does not check them against each other.
        AccessTokenExpireIn = Convert.ToInt64(oRow("AccessTokenExpireIn"))
        AccessTokenDateGenerated = Convert.ToDateTime(oRow("AccessTokenDateGenerated"))
        AccessTokenDateExpiry = Convert.ToDateTime(oRow("AccessTokenDateExpiry"))
        RefreshToken = oRow("RefreshToken").ToString
        RefreshTokenExpireIn = Convert.ToInt64(oRow("RefreshTokenExpireIn"))
        RefreshTokenDateGenerated = Convert.ToDateTime(oRow("RefreshTokenDateGenerated"))
        RefreshTokenExpiryDate = Convert.ToDateTime(oRow("RefreshTokenExpiryDate"))
        TikTokShopCipher = oRow("TikTokShopCipher").ToString
        AcLocationID = oRow("AcLocationID").ToString
    End Sub

End Class
