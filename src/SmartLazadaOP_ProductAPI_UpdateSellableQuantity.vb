''' <summary>
''' Holds one sellable-quantity update for an item: its numeric item and SKU IDs, the seller's SKU
''' text and the new quantity. Each property just reads or writes its backing field with no checks,
''' so unset IDs and quantity stay 0 and SellerSku stays Nothing.
''' </summary>
Public Class SmartLazadaOP_ProductAPI_UpdateSellableQuantity
    Public Property ItemID() As Long
        Get
            Return _ItemID
        End Get
        Set(value As Long)
            _ItemID = value
        End Set
    End Property
    Private _ItemID As Long

    Public Property SKUID() As Long
        Get
            Return _SKUID
        End Get
        Set(value As Long)
            _SKUID = value
        End Set
    End Property
    Private _SKUID As Long

    Public Property SellerSku() As String
        Get
            Return _SellerSku
        End Get
        Set(value As String)
            _SellerSku = value
        End Set
    End Property
    Private _SellerSku As String

    Public Property SellableQuantity() As Integer
        Get
            Return _SellableQuantity
        End Get
        Set(value As Integer)
            _SellableQuantity = value
        End Set
    End Property
    Private _SellableQuantity As Integer
End Class
