''' <summary>
''' Describes one line of an order to be created. Unlike the confirm response, its quantities and
''' amounts are Decimal, so they serialize as JSON numbers and default to zero when not set.
''' </summary>
Public Class SmartIntegration_LANRONEX_OrderAPI_Create_Items
    Public Property StkNo As String
    Public Property ArticleNo As String
    Public Property Price As Decimal
    Public Property UOM As String
    Public Property PackQty As Decimal
    Public Property SalesOrderQty As Decimal
    Public Property DiscAmt As Decimal
    Public Property NetPrice As Decimal
    Public Property TotalNetPrice As Decimal
End Class
