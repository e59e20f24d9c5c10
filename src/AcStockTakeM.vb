''' <summary>
''' Holds a stock take header; during import TotalCost and TotalPrice are summed from the lines, and
''' FileName is the import file's name without extension.
''' </summary>
Public Class AcStockTakeM
    Public Property DocumentType As String
    Public Property StockTakeNo As String
    Public Property WarehouseCode As String
    Public Property CompanyCode As String
    Public Property DocDt As Date
    Public Property TotalCost As Decimal
    Public Property TotalPrice As Decimal
    Public Property FileName As String
    Public Property UserID As String


End Class
