''' <summary>
''' Holds one purchase requisition line: warehouse, document and ship-to keys, line number, SKU,
''' quantity with its unit, plus company and user IDs.
''' </summary>
Public Class WMS_AcSupPurchaseRequisitionD_ORP
    Public Property WarehouseCode() As String
    Public Property DocNo() As String
    Public Property ShipToCode() As String
    Public Property DBName() As String
    Public Property LineNum() As Integer
    Public Property SKU() As String
    Public Property Qty() As Decimal
    Public Property UOM() As String

    Public Property AcCompanyID() As String
    Public Property UserID() As String
End Class
