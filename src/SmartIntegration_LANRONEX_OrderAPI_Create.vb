''' <summary>
''' Data-transfer classes for an order-create call that are serialized to and from JSON with
''' Newtonsoft.Json. A request carries header fields, a delivery target, a member, a list of items
''' and a list of payment entries. Each payment entry wraps a typed amount object under a JSON key
''' that contains a space. The response data class mirrors the created order, and its numeric values
''' such as totals and tax are stored as strings.
''' </summary>
Public Class SmartIntegration_LANRONEX_OrderAPI_Create_Request
    Public Property RefNo As String
    Public Property CompCode As String
    ''' <summary>
    ''' The name is bracketed because Date is a Visual Basic keyword. It is a String, so no date
    ''' format is checked here.
    ''' </summary>
    Public Property [Date] As String
    Public Property Remark As String
    ''' <summary>
    ''' The nested objects and lists start non-null, so callers can fill in fields or add items and
    ''' payments straight away.
    ''' </summary>
    Public Property DeliverTo As New SmartIntegration_LANRONEX_OrderAPI_Create_DeliverTo()
    Public Property Member As New SmartIntegration_LANRONEX_OrderAPI_Create_Member()
    Public Property Items As New List(Of SmartIntegration_LANRONEX_OrderAPI_Create_Items)
    Public Property Payment As New List(Of SmartIntegration_LANRONEX_OrderAPI_Create_Payment)
End Class

Public Class SmartIntegration_LANRONEX_OrderAPI_Create_Member
    Public Property Name As String
    Public Property MemberNo As String
End Class

Public Class SmartIntegration_LANRONEX_OrderAPI_Create_Payment
    ''' <summary>
    ''' The JSON key contains a space, so it cannot be a property name. Without this attribute,
    ''' Newtonsoft would write the key as "OnlineSales".
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("ONLINE SALES")>
    Public Property OnlineSales As SmartIntegration_LANRONEX_OrderAPI_Create_Payment_ONLINE_SALES
End Class

Public Class SmartIntegration_LANRONEX_OrderAPI_Create_Payment_CARD_AMEX
    Public Property Amount As Decimal
End Class

Public Class SmartIntegration_LANRONEX_OrderAPI_Create_Payment_CASH
    Public Property Amount As Decimal
End Class

Public Class SmartIntegration_LANRONEX_OrderAPI_Create_Payment_CARD_MASTER
    Public Property Amount As Decimal
End Class

Public Class SmartIntegration_LANRONEX_OrderAPI_Create_Payment_CARD_MYDEBIT
    Public Property Amount As Decimal
End Class

Public Class SmartIntegration_LANRONEX_OrderAPI_Create_Payment_CARD_VISA
    Public Property Amount As Decimal
End Class

Public Class SmartIntegration_LANRONEX_OrderAPI_Create_Payment_EWALLET_GRABPAY
    Public Property Amount As Decimal
End Class

Public Class SmartIntegration_LANRONEX_OrderAPI_Create_Payment_EWALLET_TOUCHNGO
    Public Property Amount As Decimal
End Class

Public Class SmartIntegration_LANRONEX_OrderAPI_Create_Payment_ONLINE_SALES
    Public Property Amount As Decimal
End Class

''' <summary>
''' Unlike the other payment amount classes, a voucher also carries an Id.
''' </summary>
Public Class SmartIntegration_LANRONEX_OrderAPI_Create_Payment_VOUCHER
    Public Property Id As String
    Public Property Amount As Decimal
End Class

''' <summary>
''' DeliverTo and Member are not initialized, so they stay Nothing when the JSON omits them. Items
''' and Payment start as empty lists. Totals such as TotalPrice arrive as strings and must be parsed
''' before any arithmetic.
''' </summary>
Public Class SmartIntegration_LANRONEX_OrderAPI_Create_Response_Data
    Public Property CompCode As String
    Public Property SalesOrderNo As String
    Public Property Status As String
    Public Property [Date] As String
    Public Property Remark As String
    Public Property DeliverTo As SmartIntegration_LANRONEX_OrderAPI_Create_Response_Data_DeliverTo
    Public Property Items As New List(Of SmartIntegration_LANRONEX_OrderAPI_Create_Response_Data_Items)
    Public Property TotalPrice As String
    Public Property CreateUser As String
    Public Property CreateDate As String
    Public Property CreateTime As String
    Public Property ModifyUser As String
    Public Property ModifyDate As String
    Public Property ModifyTime As String
    Public Property Payment As New List(Of SmartIntegration_LANRONEX_OrderAPI_Create_Response_Data_Payment)
    Public Property Cases As String
    Public Property RefNo As String
    Public Property CustomerNo As String
    Public Property TotalDisc As String
    Public Property Tax As String
    Public Property DepositAmt As String
    Public Property MediaNo As String
    Public Property PromoterNo As String
    Public Property QuotationNo As String
    Public Property DONo As String
    Public Property MediaType As String
    Public Property Paid As String
    Public Property PaidBy As String
    Public Property ShowItmDisc As String
    Public Property Member As SmartIntegration_LANRONEX_OrderAPI_Create_Response_Data_Member
    Public Property TypeNo As String
    Public Property PartialPymt As String
    Public Property ToLoc As String
    Public Property FromLoc As String
    Public Property TransBillDoc As String
    Public Property TaxAdj As String
    Public Property Cents As String
End Class
