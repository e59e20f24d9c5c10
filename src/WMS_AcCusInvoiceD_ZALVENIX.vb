''' <summary>
''' Holds one invoice detail line: the header keys it shares with its master, shipping date, host
''' line number, SKU, description, quantity, unit, company id and user. It has no behaviour.
''' </summary>
Public Class WMS_AcCusInvoiceD_ZALVENIX

    Public Property DocumentType As String
    Public Property OrderType As String
    Public Property SONo As String
    Public Property HostHeaderNo As String
    Public Property WarehouseCode As String
    Public Property CompanyCode As String
    Public Property ShippedDt As Date
    Public Property HostDetailNo As Integer
    Public Property SKU As String
    Public Property Fullname As String
    Public Property ReceivedQty As Decimal
    Public Property UOM As String
    Public Property AcCompanyID As String
    Public Property UserID As String

End Class
