''' <summary>
''' Reply of the v1 order income call (api/v1/orders/income).
''' </summary>
Public Class SmartShopeeOP_OrderAPI_MyIncome
    Public Property order_income As OrderIncome

    Public Class OrderIncome
        Public Property buyer_paid_shipping_fee As Decimal
    End Class
End Class
