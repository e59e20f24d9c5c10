''' <summary>
''' Plain data holders with only auto-implemented properties and no methods or shared state. Two
''' classes carry a nested list of the per-item classes declared beside them.
''' </summary>
Public Class SmartShopeeOP_DiscountAPI_GetDiscountsList_Params

    Public Property discount_status As String
    Public Property pagination_entries_per_page As UInt32
    Public Property pagination_offset As UInt32
    Public Property update_time_from As Long
    Public Property update_time_to As Long

    Public Property partner_id As UInt32
    Public Property shopid As UInt32
    Public Property timestamp As Long

End Class

Public Class SmartShopeeOP_DiscountAPI_UpdateDiscountItems

    Public Property discount_id As ULong
    ''' <summary>
    ''' The list is not created by the class and stays Nothing until a caller assigns one, so adding
    ''' items before assignment fails.
    ''' </summary>
    Public Property items As List(Of SmartShopeeOP_DiscountAPI_UpdateDiscountItems_Items)
    Public Property partner_id As UInt32
    Public Property shopid As UInt32
    Public Property timestamp As Long

End Class

Public Class SmartShopeeOP_DiscountAPI_UpdateDiscountItems_Items

    Public Property item_id As Long
    ''' <summary>
    ''' Decimal keeps prices exact in base ten, so a value such as 19.99 is stored without binary
    ''' rounding.
    ''' </summary>
    Public Property item_promotion_price As Decimal
    Public Property purchase_limit As Integer

End Class

Public Class SmartShopeeOP_DiscountAPI_GetDiscountsList_Discount

    Public Property status As String
    Public Property discount_name As String
    Public Property start_time As Int64
    Public Property discount_id As Int64
    Public Property source As Integer
    Public Property end_time As Int64

End Class

Public Class SmartShopeeOP_ItemAPI_UnlistItem

    Public Property shopid As ULong
    Public Property partner_id As ULong
    Public Property timestamp As Long

    ''' <summary>
    ''' Like the discount item list, this stays Nothing until assigned.
    ''' </summary>
    Public Property items As List(Of SmartShopeeOP_ItemAPI_UnlistItem_Items)

End Class

Public Class SmartShopeeOP_ItemAPI_UnlistItem_Items

    Public Property item_id As ULong
    ''' <summary>
    ''' This property defaults to False when it is not set.
    ''' </summary>
    Public Property unlist As Boolean

End Class
