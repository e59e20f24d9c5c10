' A stock record contract: a stock ID, an integer quantity and a storage location.
Namespace QuavilorOMS
Public Interface IQuavilorOMSStock
    Property AcStockID As String
    Property StockQuantity As Integer
    Property StorageLocation As String
End Interface
End Namespace
