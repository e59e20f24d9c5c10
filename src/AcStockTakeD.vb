''' <summary>
''' Holds one line of a stock take; during import its four header keys and DocDt are copied from the
''' header, and ItemNo comes from the running row counter.
''' </summary>
Public Class AcStockTakeD
    Public Property DocumentType As String
    Public Property StockTakeNo As String
    Public Property WarehouseCode As String
    Public Property CompanyCode As String
    Public Property DocDt As Date
    Public Property ItemNo As Integer
    Public Property SKU As String
    Public Property Fullname As String
    Public Property Qty As Decimal
    Public Property UOM As String
    Public Property AcCompanyID As String
    Public Property UserID As String

End Class
