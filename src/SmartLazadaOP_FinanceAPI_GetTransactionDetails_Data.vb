' Holds one transaction detail row as String properties only; amounts, dates, statuses and
' identifiers are all kept unparsed, so conversion is left to whoever reads them.
Imports System.Web

Public Class SmartLazadaOP_FinanceAPI_GetTransactionDetails_Data

    Property Details As String
    Property Seller_SKU As String
    Property Lazada_SKU As String
    ''' <summary>
    ''' Held as text like the VAT and WHT amounts, so parse before comparing or summing.
    ''' </summary>
    Property Amount As String
    Property VAT_In_Amount As String
    Property WHT_Amount As String
    Property WHT_Included_In_Amount As String
    Property Statement As String
    Property Paid_Status As String
    Property Order_No As String
    Property OrderItem_No As String
    Property OrderItem_Status As String
    Property Shipping_Provider As String
    Property Shipping_Speed As String
    Property Shipment_Type As String
    Property Reference As String
    Property Comment As String
    Property Payment_Ref_ID As String
    Property Fee_Name As String
    Property Transaction_Date As String
    Property Transaction_Type As String


    Property Transaction_Number As String


End Class
