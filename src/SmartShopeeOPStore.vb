''' <summary>
''' Holds the settings of one Shopee store. Setting AcShopeeStoreID through the property also
''' overwrites ShopeePartnerID and ShopeePartnerKey: an ID containing "***SANDBOX***" selects the
''' sandbox pair, and any other ID selects the production pair. A Nothing ID throws before any field
''' changes. Both constructors write FAcShopeeStoreID directly and so bypass that setter. The empty
''' constructor leaves the partner fields empty and IsActive "N". The DataRow constructor takes the
''' partner ID and key from the row's own columns. It needs all ten columns to exist, and ToString
''' turns DBNull into an empty string.
''' </summary>
Public Class SmartShopeeOPStore
    Private FAcShopeeStoreID As String
    Public Property AcShopeeStoreID() As String
        Get
            Return FAcShopeeStoreID
        End Get
        Set(value As String)
            If value.Contains("***SANDBOX***") Then
                ShopeePartnerID = "<SHOPEE_SANDBOX_PARTNER_ID>"
                ShopeePartnerKey = "<SHOPEE_SANDBOX_PARTNER_KEY>"
            Else
                ShopeePartnerID = "<SHOPEE_PARTNER_ID>"
                ShopeePartnerKey = "<SHOPEE_PARTNER_KEY>"
            End If
            FAcShopeeStoreID = value
        End Set
    End Property
    Private _ACShopeeStoreDesc As String
    Public Property ACShopeeStoreDesc() As String
        Get
            Return _ACShopeeStoreDesc
        End Get
        Set(value As String)
            _ACShopeeStoreDesc = value
        End Set
    End Property
    Private _IsActive As String
    Public Property IsActive() As String
        Get
            Return _IsActive
        End Get
        Set(value As String)
            _IsActive = value
        End Set
    End Property
    Private FShopeePartnerID As String
    Public Property ShopeePartnerID() As String
        Get
            Return FShopeePartnerID
        End Get
        Set(value As String)
            FShopeePartnerID = value
        End Set
    End Property
    Private FShopeePartnerKey As String
    Public Property ShopeePartnerKey() As String
        Get
            Return FShopeePartnerKey
        End Get
        Set(value As String)
            FShopeePartnerKey = value
        End Set
    End Property
    Private _ShopeeShopID As String
    Public Property ShopeeShopID() As String
        Get
            Return _ShopeeShopID
        End Get
        Set(value As String)
            _ShopeeShopID = value
        End Set
    End Property
    Private _ShopeeShopName As String
    Public Property ShopeeShopName() As String
        Get
            Return _ShopeeShopName
        End Get
        Set(value As String)
            _ShopeeShopName = value
        End Set
    End Property
    Private _ShopeeShopCountry As String
    Public Property ShopeeShopCountry() As String
        Get
            Return _ShopeeShopCountry
        End Get
        Set(value As String)
            _ShopeeShopCountry = value
        End Set
    End Property
    Private _ShopeeShopDescription As String
    Public Property ShopeeShopDescription() As String
        Get
            Return _ShopeeShopDescription
        End Get
        Set(value As String)
            _ShopeeShopDescription = value
        End Set
    End Property
    Private FShopeeAPIURL As String
    ''' <summary>
    ''' Host of the Shopee Open Platform (AcShopeeStore.ShopeeAPIURL) that SmartShopeeOPManager calls.
    ''' </summary>
    Public Property ShopeeAPIURL() As String
        Get
            Return FShopeeAPIURL
        End Get
        Set(value As String)
            FShopeeAPIURL = value
        End Set
    End Property
    Public Sub New()
        FAcShopeeStoreID = String.Empty
        FShopeePartnerID = String.Empty
        FShopeePartnerKey = String.Empty
        Me.ACShopeeStoreDesc = String.Empty
        Me.IsActive = "N"
        Me.ShopeeShopID = String.Empty
        Me.ShopeeShopName = String.Empty
        Me.ShopeeShopCountry = String.Empty
        Me.ShopeeShopDescription = String.Empty
        FShopeeAPIURL = String.Empty
    End Sub
    Public Sub New(ByVal oRow As DataRow)
        FAcShopeeStoreID = oRow("AcShopeeStoreID").ToString()
        ACShopeeStoreDesc = oRow("ACShopeeStoreDesc").ToString()
        IsActive = oRow("IsActive").ToString()
        ShopeePartnerID = oRow("ShopeePartnerID").ToString()
        ShopeePartnerKey = oRow("ShopeePartnerKey").ToString()
        ShopeeShopID = oRow("ShopeeShopID").ToString()
        ShopeeShopName = oRow("ShopeeShopName").ToString()
        ShopeeShopDescription = oRow("ShopeeShopDescription").ToString()
        ShopeeShopCountry = oRow("ShopeeShopCountry").ToString()
        ShopeeAPIURL = oRow("ShopeeAPIURL").ToString()
    End Sub

End Class
