' Data holder for one stock item's ID, quantity and storage location, filled by
' QuavilorStockHelper through IQuavilorOMSStock.
Namespace QuavilorOMS
Public Class QuavilorOMS_SH_Stock
    Implements IQuavilorOMSStock
    Public Property AcStockID As String Implements IQuavilorOMSStock.AcStockID
    Public Property StockQuantity As Integer Implements IQuavilorOMSStock.StockQuantity
    Public Property StorageLocation As String Implements IQuavilorOMSStock.StorageLocation
End Class
End Namespace
