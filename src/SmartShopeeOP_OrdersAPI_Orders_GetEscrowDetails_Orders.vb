''' <summary>
''' The payout of one v1 order. Amounts come as text.
''' </summary>
Public Class SmartShopeeOP_OrdersAPI_Orders_GetEscrowDetails_Orders
    Public Property country As String
    Public Property escrow_currency As String
    Public Property escrow_channel As String
    ''' <summary>
    ''' Kept as text like the amounts; nothing here converts it to a number.
    ''' </summary>
    Public Property exchange_rate As String
    Public Property payee_id As String
    Public Property shipping_carrier As String
    ''' <summary>
    ''' Stays Nothing when the reply has no bank_account field.
    ''' </summary>
    Public Property bank_account As BankAccount
    Public Property income_details As IncomeDetails
    ''' <summary>
    ''' Created up front, so a reply without an activity field leaves an empty list.
    ''' </summary>
    Public Property activity As New List(Of SmartShopeeOP_OrdersAPI_Orders_GetEscrowDetails_Orders_Activity)
    ''' <summary>
    ''' Created up front, so a reply without an items field leaves an empty list instead of Nothing.
    ''' </summary>
    Public Property items As New List(Of SmartShopeeOP_OrdersAPI_Orders_GetEscrowDetails_Orders_Items)

    Public Class BankAccount
        Public Property bank_name As String
        Public Property bank_account_number As String
        Public Property bank_account_country As String
    End Class

    Public Class IncomeDetails
        Public Property local_currency As String
        ''' <summary>
        ''' Every amount in this class is text, so a caller must parse each one before adding or
        ''' comparing them.
        ''' </summary>
        Public Property total_amount As String
        Public Property coin As String
        Public Property voucher As String
        Public Property voucher_seller As String
        Public Property seller_rebate As String
        Public Property actual_shipping_cost As String
        Public Property shipping_fee_rebate As String
        Public Property commission_fee As String
        Public Property voucher_code As String
        Public Property voucher_name As String
        Public Property escrow_amount As String
        Public Property cross_border_tax As String
        Public Property credit_card_transaction_fee As String
        Public Property service_fee As String
        Public Property buyer_shopee_kredit As String
        Public Property seller_coin_cash_back As String
        Public Property final_shipping_fee As String
        Public Property seller_return_refund_amount As String
        Public Property credit_card_promotion As String
        ''' <summary>
        ''' This is the only Boolean in the income details; every other field here is read as text.
        ''' </summary>
        Public Property is_completed As Boolean
    End Class
End Class
