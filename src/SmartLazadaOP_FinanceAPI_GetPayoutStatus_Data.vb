' Holds one payout statement as a flat set of String properties running from opening balance
' through two subtotals to closing balance, payout and paid flag, with no logic of its own.
Imports System.Web

Public Class SmartLazadaOP_FinanceAPI_GetPayoutStatus_Data

    Property Statement_Number As String
    Property Created_At As String
    Property Updated_At As String
    ''' <summary>
    ''' Every amount is text, so callers must parse it before doing arithmetic.
    ''' </summary>
    Property Opening_Balance As String
    Property Item_Revenue As String
    Property Shipment_Fee As String
    Property Shipment_Fee_Credit As String
    Property Other_Revenue_Total As String
    Property Fees_Total As String
    Property SubTotal1 As String
    Property Refunds As String
    Property Fees_On_Refunds_Total As String
    Property SubTotal2 As String
    Property Closing_Balance As String
    Property Guarantee_Deposit As String
    Property Payout As String
    Property Paid As String
End Class
