' Contract for a stock entry: string ID, storage location and integer quantity.
Namespace QuavilorOMS

Public Interface IQuavilorOMSStock

    Property AcStockID As String
    Property StorageLocation As String
    Property StockQuantity As Integer
End Interface

End Namespace
