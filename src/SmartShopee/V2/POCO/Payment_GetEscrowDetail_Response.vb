' Holds the escrow-detail reply for one order as plain nested data with no logic. The inherited
' base carries whatever it defines, and response holds a ResponseResult. That result links the
' order number to an Order_Income breakdown and a BuyerPaymentInfo breakdown, and Order_Income in
' turn holds an array of Item lines. Values are only stored and read, so any totals or
' cross-checks between fields are left to the code that consumes them.
Namespace SmartShopee.V2.POCO
Public Class Payment_GetEscrowDetail_Response
    Inherits BaseShopeeV2ResponsePOCO


    ''' <summary>
    ''' Starts as Nothing until assigned, so callers must check it before reaching order_income or
    ''' buyer_payment_info.
    ''' </summary>
    Public Property response As ResponseResult

    Public Class ResponseResult
        Public Property order_sn As String
        Public Property buyer_user_name As String
        ''' <summary>
        ''' This array and the two nested objects below default to Nothing rather than empty, so an
        ''' unset list and an empty one are distinguishable.
        ''' </summary>
        Public Property return_order_sn_list As String()
        Public Property order_income As Order_Income
        Public Property buyer_payment_info As BuyerPaymentInfo
    End Class

    Public Class BuyerPaymentInfo
        Public Property buyer_payment_method As String
        ''' <summary>
        ''' Every Decimal here is a value type defaulting to 0, so a fee that was never set reads
        ''' the same as a real zero; Decimal keeps base-10 amounts exact, e.g. 0.1 + 0.2 gives
        ''' exactly 0.3, unlike Double.
        ''' </summary>
        Public Property buyer_service_fee As Decimal
        Public Property buyer_tax_amount As Decimal
        Public Property buyer_total_amount As Decimal
        Public Property credit_card_promotion As Decimal
        Public Property icms_tax_amount As Decimal
        Public Property import_tax_amount As Decimal
        Public Property import_duty_and_excise_tax As Decimal
        Public Property initial_buyer_txn_fee As Decimal
        Public Property insurance_premium As Decimal
        Public Property iof_tax_amount As Decimal
        Public Property is_paid_by_credit_card As Boolean
        Public Property merchant_subtotal As Decimal
        Public Property seller_voucher As Decimal
        Public Property shipping_fee As Decimal
        Public Property shipping_fee_sst_amount As Decimal
        Public Property shopee_voucher As Decimal
        Public Property shopee_coins_redeemed As Decimal
        Public Property shopeevip_subtotal As Decimal
    End Class

    Public Class Order_Income
        Public Property escrow_amount As Decimal
        ''' <summary>
        ''' Separate from BuyerPaymentInfo.buyer_total_amount; nothing in these classes ties the two
        ''' together, so they can differ.
        ''' </summary>
        Public Property buyer_total_amount As Decimal
        Public Property original_price As Decimal
        Public Property seller_discount As Decimal
        Public Property shopee_discount As Decimal
        Public Property voucher_from_seller As Decimal
        Public Property voucher_from_shopee As Decimal
        Public Property coins As Decimal
        Public Property buyer_paid_shipping_fee As Decimal
        Public Property buyer_transaction_fee As Decimal
        Public Property cross_border_tax As Decimal
        Public Property payment_promotion As Decimal
        Public Property commission_fee As Decimal
        Public Property service_fee As Decimal
        Public Property seller_transaction_fee As Decimal
        Public Property seller_lost_compensation As Decimal
        Public Property seller_coin_cash_back As Decimal
        Public Property escrow_tax As Decimal
        Public Property final_shipping_fee As Decimal
        Public Property actual_shipping_fee As Decimal
        ''' <summary>
        ''' Integer, unlike the Decimal money fields around it, so it cannot hold a fractional
        ''' weight.
        ''' </summary>
        Public Property order_chargeable_weight As Integer
        Public Property shopee_shipping_rebate As Decimal
        Public Property shipping_fee_discount_from_3pl As Decimal
        Public Property seller_shipping_discount As Decimal
        Public Property estimated_shipping_fee As Decimal
        Public Property seller_voucher_code As String()
        Public Property drc_adjustable_refund As Decimal
        Public Property cost_of_goods_sold As Decimal
        Public Property original_cost_of_goods_sold As Decimal
        Public Property original_shopee_discount As Decimal
        Public Property seller_return_refund As Decimal
        Public Property reverse_shipping_fee As Decimal
        ''' <summary>
        ''' Per-line breakdown of the order; Nothing when unset, so loops over it need a null check
        ''' first.
        ''' </summary>
        Public Property items As Item()
        ''' <summary>
        ''' The *_pri amounts sit beside pri_currency, aff_currency and exchange_rate, but no
        ''' conversion happens in this class, so any relation between an amount and its *_pri twin
        ''' exists only in the data received.
        ''' </summary>
        Public Property escrow_amount_pri As Decimal
        Public Property buyer_total_amount_pri As Decimal
        Public Property original_price_pri As Decimal
        Public Property seller_return_refund_pri As Decimal
        Public Property commission_fee_pri As Decimal
        Public Property service_fee_pri As Decimal
        Public Property drc_adjustable_refund_pri As Decimal
        Public Property aff_currency As String
        Public Property pri_currency As String
        Public Property exchange_rate As Decimal
        Public Property final_product_protection As Decimal
        Public Property credit_card_promotion As Decimal
        Public Property final_product_vat_tax As Decimal
    End Class

    Public Class Item
        ''' <summary>
        ''' ULong ids are unsigned 64-bit, so they cannot be negative, and converting one to Long
        ''' overflows above Long.MaxValue.
        ''' </summary>
        Public Property item_id As ULong
        Public Property item_name As String
        Public Property item_sku As String
        Public Property model_id As ULong
        Public Property model_name As String
        Public Property model_sku As String
        Public Property original_price As Decimal
        Public Property discounted_price As Decimal
        Public Property discount_from_coin As Decimal
        Public Property discount_from_voucher_shopee As Decimal
        Public Property discount_from_voucher_seller As Decimal
        Public Property activity_type As String
        ''' <summary>
        ''' Boolean defaults to False, so an unset flag reads as not the main item.
        ''' </summary>
        Public Property is_main_item As Boolean
        Public Property activity_id As ULong
        ''' <summary>
        ''' Integer count that reads 0 when never set.
        ''' </summary>
        Public Property quantity_purchased As Integer
    End Class

End Class
End Namespace
