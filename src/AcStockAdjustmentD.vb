''' <summary>
''' Holds one line of a stock adjustment document: the header keys (document type, AdjNo, warehouse,
''' company, date) repeated with a line number, SKU, adjusted quantity, UOM and reason code.
''' </summary>
Public Class AcStockAdjustmentD
    Public Property DocumentType As String
    Public Property AdjNo As String
    Public Property WarehouseCode As String
    Public Property CompanyCode As String
    Public Property AdjDt As Date
    Public Property AdjLineNum As Integer
    Public Property SKU As String
    Public Property Fullname As String
    Public Property AdjustedQty As Decimal
    Public Property UOM As String
    Public Property ReasonCode As String
    Public Property AcCompanyID As String
    Public Property UserID As String
End Class
