''' <summary>
''' Data holder for one goods return note detail line. It carries header keys such as document,
''' order and warehouse, plus the line's SKU, shipped quantity and UOM, and the company and user
''' IDs.
''' </summary>
Public Class WMS_AcSupGoodsReturnNoteD

    Public Property DocumentType As String
    Public Property OrderType As String
    Public Property SONo As String
    Public Property HostHeaderNo As String
    Public Property WarehouseCode As String
    Public Property CompanyCode As String
    Public Property ShippedDt As Date
    Public Property ShipToCode As String
    Public Property ShipToFullName As String
    Public Property HostDetailNo As Integer
    Public Property SKU As String
    Public Property Fullname As String
    Public Property ShippedQty As Decimal
    Public Property UOM As String
    Public Property Remark As String
    Public Property AcCompanyID As String
    Public Property UserID As String

End Class
