''' <summary>
''' Holds the header of one imported stock transfer. The import fills it from the file's first
''' record and adds each accepted line's cost and price to TotalCost and TotalPrice.
''' AddToDocumentMaster then passes it to the master stored procedure.
''' </summary>
Public Class AcStockTransferM_ZALVENIX
    Public Property DocumentType As String
    Public Property OrderType As String
    Public Property SONo As String
    Public Property WarehouseCode As String
    Public Property CompanyCode As String
    Public Property ShippedDt As Date
    Public Property SpecialInstruction As String
    Public Property FromLoc As String
    Public Property ShipToCode As String
    Public Property TotalCost As Decimal
    Public Property TotalPrice As Decimal
    Public Property FileName As String
    Public Property AcCompanyID As String
    Public Property UserID As String

End Class
