''' <summary>
''' Holds one invoice header: document, order and host numbers, warehouse, company, shipping date,
''' instructions, location, ship-to, vendor, two user-defined fields, discount and price totals,
''' source file name, company id and user. It has no behaviour or checks.
''' </summary>
Public Class WMS_AcCusInvoiceM_ZALVENIX

    Public Property DocumentType As String
    Public Property OrderType As String
    Public Property SONo As String
    Public Property HostHeaderNo As String
    Public Property WarehouseCode As String
    Public Property CompanyCode As String
    Public Property ShippedDt As Date
    Public Property SpecialInstruction As String
    Public Property FromLoc As String
    Public Property ShipToCode As String
    Public Property UserDef1 As String
    Public Property UserDef2 As String
    Public Property VendorCode As String
    Public Property TotalDiscount As Decimal
    Public Property TotalPrice As Decimal
    Public Property FileName As String
    Public Property AcCompanyID As String
    Public Property UserID As String

End Class
