''' <summary>
''' Header of one ZALVENIX transit file. The import adds to TotalCost and TotalPrice for every detail
''' line and takes TransitLoc from the company settings.
''' </summary>
Public Class AcStockTransitM_ZALVENIX

    Public Property DocumentType As String
    Public Property OrderType As String
    Public Property SONo As String
    Public Property WarehouseCode As String
    Public Property CompanyCode As String
    Public Property ShippedDt As Date
    Public Property SpecialInstruction As String
    Public Property FromLoc As String
    Public Property ShipToCode As String
    Public Property TransitLoc As String
    Public Property TotalCost As Decimal
    Public Property TotalPrice As Decimal
    Public Property FileName As String
    Public Property AcCompanyID As String
    Public Property UserID As String

End Class
