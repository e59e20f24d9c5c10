''' <summary>
''' One item of a v1 payout or of one of its activities. Amounts come as text.
''' </summary>
Public Class SmartShopeeOP_OrdersAPI_Orders_GetEscrowDetails_Orders_Items
    Public Property item_id As Long
    Public Property item_name As String
    Public Property item_sku As String
    Public Property variation_id As Long
    Public Property variation_name As String
    Public Property variation_sku As String
    Public Property quantity_purchased As Integer
    ''' <summary>
    ''' Nothing here converts the amount strings to numbers, so each reader parses them itself and
    ''' must handle Nothing, which is their value until set.
    ''' </summary>
    Public Property original_price As String
    Public Property deal_price As String
    Public Property discounted_price As String
    Public Property discount_from_coin As String
    Public Property discount_from_voucher As String
    Public Property discount_from_voucher_seller As String
    Public Property seller_rebate As String
    Public Property credit_card_promotion As String
    Public Property is_main_item As Boolean
    Public Property is_add_on_deal As Boolean
    ''' <summary>
    ''' A Long cannot be Nothing, so this stays 0 unless set, and an absent id looks the same as 0.
    ''' </summary>
    Public Property add_on_deal_id As Long
End Class
