''' <summary>
''' Holds one line of a confirmed order as the service returns it. Every field is a string,
''' including prices, quantities, discounts and tax, so callers must parse these values before doing
''' arithmetic. A field the response leaves out stays Nothing rather than zero. The discount fields
''' come as two percent and amount pairs, and their names are used as they stand.
''' </summary>
Public Class SmartIntegration_LANRONEX_OrderAPI_Confirm_Response_Data_Items
    Public Property CompCode As String
    Public Property SalesOrderNo As String
    Public Property StkNo As String
    Public Property Description As String
    Public Property Price As String
    Public Property PackQty As String
    Public Property SalesOrderQty As String
    Public Property DiscPer As String
    Public Property DiscAmt As String
    Public Property DiscPer2 As String
    Public Property DiscAmt3 As String
    Public Property ItmTax As String
    Public Property TotalNetPrice As String
    Public Property ArticleNo As String
    Public Property Tag As String
    Public Property Description2 As String
    Public Property UOMDesc As String
    Public Property NetPrice As String
    Public Property HamperNo As String
    Public Property TaxCode As String
    Public Property UnitTax As String
    Public Property TotalTax As String
    Public Property TotalInclTax As String
    Public Property RetailPrice As String
    Public Property NetRetailPrice As String
    Public Property ScanIn As String

End Class
