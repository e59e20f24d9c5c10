' Plain data shapes for a marketplace inventory update: a request carrying channel IDs and
' SKU-quantity pairs, and a result carrying a success value plus the same pair type, with no logic
' of their own.
#Region "CalteVan"
Public Class SmartCalteVan_MarketplaceAPI_UpdateMarketplaceInventory
    Public Property channel_id As List(Of String)
    Public Property products As List(Of SmartCalteVan_MarketplaceAPI_UpdateMarketplaceInventory_Products)
    Public Sub New()
    End Sub
End Class
Public Class SmartCalteVan_MarketplaceAPI_UpdateMarketplaceInventory_Products
    Public Property sku As String
    Public Property quantity As Integer
    Public Sub New()
    End Sub
End Class
Public Class SmartCalteVan_MarketplaceAPI_UpdateMarketplaceInventory_Result
    Public Property success As String
    Public Property products As List(Of SmartCalteVan_MarketplaceAPI_UpdateMarketplaceInventory_Products)
    Public Sub New()
    End Sub
End Class
#End Region
