''' <summary>
''' Holds one received line of a stock transfer: the document and order type, the receipt and host
''' numbers, the company, the confirmation date, the item SKU with its received quantity and UOM,
''' and the company and user IDs.
''' </summary>
Public Class AcStockTransferD_IBTC

    Public Property DocumentType As String
    Public Property OrderType As String
    Public Property ReceiptNo As String
    Public Property HostHeaderNo As String
    Public Property CompanyCode As String
    Public Property GRNConfirmDt As Date
    Public Property HostDetailNo As Integer
    Public Property SKU As String
    Public Property Fullname As String
    Public Property ReceivedQty As Decimal
    Public Property UOM As String
    Public Property AcCompanyID As String
    Public Property UserID As String

End Class
