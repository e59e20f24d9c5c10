' Holds one store's partner credentials, shop details and token state, filled either from a
' DataRow or property by property. Assigning AcShopeeStoreID picks the partner ID and key
' according to a sandbox marker and overwrites any earlier values. The DataRow constructor writes
' the backing field directly, so the row's own partner values survive. Date properties start at 1
' January 1899, meaning they have not been set.
Imports System
Imports SmartAccLibrary
Imports System.Data
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Public Class SmartShopeeOPStoreV2
#Region "Members"
    Private FAcShopeeStoreID As String = String.Empty
    Public Property AcShopeeStoreID As String
        Get
            Return FAcShopeeStoreID
        End Get
        Set(value As String)
            ' The marker may appear anywhere in the ID. A Nothing value throws a
            ' NullReferenceException here.
            If value.Contains("***SANDBOX***") Then
                ShopeePartnerID = "YOUR_SANDBOX_PARTNER_ID"
                ShopeePartnerKey = "YOUR_SANDBOX_PARTNER_KEY"
            Else
                ShopeePartnerID = "YOUR_PARTNER_ID"
                ShopeePartnerKey = "YOUR_PARTNER_KEY"
            End If
            ' The credentials are replaced before the ID is stored, so setting this property after
            ' ShopeePartnerID or ShopeePartnerKey discards those values.
            FAcShopeeStoreID = value
        End Set
    End Property
    Private FShopeePartnerID As String = String.Empty
    Public Property ACShopeeStoreDesc As String = String.Empty
    Public Property IsActive As String = "N"
    Public Property ShopeePartnerID As String
        Get
            Return FShopeePartnerID
        End Get
        Set(value As String)
            FShopeePartnerID = value
        End Set
    End Property
    Private FShopeePartnerKey As String = String.Empty
    Public Property ShopeePartnerKey As String
        Get
            Return FShopeePartnerKey
        End Get
        Set(value As String)
            FShopeePartnerKey = value
        End Set
    End Property


    Public Property ShopeeShopID As String = String.Empty
    Public Property ShopeeShopName As String = String.Empty
    Public Property ShopeeShopCountry As String = String.Empty
    Public Property ShopeeShopDescription As String = String.Empty

    Public Property ShopeeAccessToken As String = String.Empty
    Public Property RefreshToken As String = String.Empty
    Public Property RefreshTokenDateGenerated As DateTime = New DateTime(1899, 1, 1)
    Public Property RefreshTokenDateExpire As DateTime = New DateTime(1899, 1, 1)
    Public Property AccessTokenExpireIn As Integer = 0
    Public Property AccessTokenDateExpiry As DateTime = New DateTime(1899, 1, 1)
    Public Property AccessTokenDateGenerated As DateTime = New DateTime(1899, 1, 1)
    Public Property ShopeeAuthorizeCode As String = String.Empty
    Public Property ShopeeAPIURL As String = String.Empty

#End Region
#Region "Constructor"
    ''' <summary>
    ''' Leaves every property at its default, with IsActive set to "N" and all dates at 1899-01-01.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(oRow As DataRow)
        ' Assigning the field bypasses the setter, so the sandbox logic does not replace the
        ' partner ID and key read below.
        FAcShopeeStoreID = oRow("AcShopeeStoreID").ToString()
        ACShopeeStoreDesc = oRow("ACShopeeStoreDesc").ToString()
        IsActive = oRow("IsActive").ToString()
        ' Every column named here must exist, or the DataRow indexer throws. DBNull in a text
        ' column becomes an empty string through ToString.
        ShopeePartnerID = oRow("ShopeePartnerID").ToString()
        ShopeePartnerKey = oRow("ShopeePartnerKey").ToString()
        ShopeeShopID = oRow("ShopeeShopID").ToString()
        ShopeeShopName = oRow("ShopeeShopName").ToString()
        ShopeeShopDescription = oRow("ShopeeShopDescription").ToString()


        ShopeeShopCountry = oRow("ShopeeShopCountry").ToString()
        ShopeeAccessToken = oRow("ShopeeAccessToken").ToString()
        RefreshToken = oRow("RefreshToken").ToString()
        ' DBNull in any date column, or in AccessTokenExpireIn, throws an InvalidCastException.
        RefreshTokenDateGenerated = Convert.ToDateTime(oRow("RefreshTokenDateGenerated"))
        RefreshTokenDateExpire = Convert.ToDateTime(oRow("RefreshTokenDateExpire"))
        AccessTokenExpireIn = CInt(oRow("AccessTokenExpireIn"))
        AccessTokenDateExpiry = Convert.ToDateTime(oRow("AccessTokenDateExpiry"))
        AccessTokenDateGenerated = Convert.ToDateTime(oRow("AccessTokenDateGenerated"))
        ShopeeAuthorizeCode = oRow("ShopeeAuthorizeCode").ToString()
        ShopeeAPIURL = oRow("ShopeeAPIURL").ToString()
    End Sub
#End Region
End Class
