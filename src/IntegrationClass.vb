' Plain Json.NET data classes for an order-creation response, covering member details, a payment
' record and line items, with every value held as a string.
Imports Newtonsoft.Json

#Region "Classes For TELRELOR Order API"

''' <summary>
''' No JsonProperty attributes here, so Json.NET matches JSON keys to these property names,
''' case-insensitively when reading.
''' </summary>
Public Class SmartIntegration_LANRONEX_OrderAPI_Create_Response_Data_Member
    Public Property Member As String
    Public Property MemberNo As String
    Public Property NRICNo As String
End Class

Public Class SmartIntegration_LANRONEX_OrderAPI_Create_Response_Data_Payment
    ''' <summary>
    ''' The JSON keys contain spaces, so these attributes alone bind keys such as "Receipt No" to
    ''' the properties. Without them the properties stay Nothing.
    ''' </summary>
    <JsonProperty("Receipt No")>
    Public Property ReceiptNo As String
    <JsonProperty("Settlement Date")>
    Public Property SettlementDate As String
    <JsonProperty("Settlement")>
    Public Property Settlement As String
    <JsonProperty("Settlement Media")>
    Public Property SettlementMedia As String
    <JsonProperty("Reference No")>
    Public Property ReferenceNo As String
    <JsonProperty("Settlement Amount")>
    Public Property SettlementAmount As String
End Class

''' <summary>
''' One instance per order line. Price, quantity, discount and tax figures are all strings and need
''' explicit conversion before arithmetic.
''' </summary>
Public Class SmartIntegration_LANRONEX_OrderAPI_Create_Response_Data_Items
    Public Property CompCode As String
    Public Property SalesOrderNo As String
    Public Property StkNo As String
    Public Property Description As String
    Public Property Price As String
    Public Property UOM As String
    Public Property PackQty As String
    Public Property SalesOrderQty As String
    Public Property DiscPer As String
    Public Property DiscAmt As String
    Public Property DiscPer2 As String
    ''' <summary>
    ''' Bound to the JSON key DiscAmt3. Renaming the property changes which key it reads.
    ''' </summary>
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

#End Region
