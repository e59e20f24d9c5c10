''' <summary>
''' Nests a stock quantity under a stockItem member, so this object serializes as a wrapper around
''' the qty value rather than as a bare number. The accessors only read and write their fields, so
''' stockItem stays Nothing until a caller assigns it.
''' </summary>
Public Class SmartMagento_ProductAPI_UpdateProductQuantity
    Public Property stockItem() As SmartMagento_ProductAPI_UpdateProductQuantity_StockItem
        Get
            Return _stockItem
        End Get
        Set(value As SmartMagento_ProductAPI_UpdateProductQuantity_StockItem)
            _stockItem = value
        End Set
    End Property
    Private _stockItem As SmartMagento_ProductAPI_UpdateProductQuantity_StockItem
End Class

Public Class SmartMagento_ProductAPI_UpdateProductQuantity_StockItem
    Public Property qty() As Integer
        Get
            Return _qty
        End Get
        Set(value As Integer)
            _qty = value
        End Set
    End Property
    Private _qty As Integer
End Class
