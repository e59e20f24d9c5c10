''' <summary>
''' Holds the header of a stock adjustment document: its keys, date, special instruction, default
''' adjustment type, cost and price totals, source file name and user.
''' </summary>
Public Class AcStockAdjustmentM
    Public Property DocumentType As String
    Public Property AdjNo As String
    Public Property WarehouseCode As String
    Public Property CompanyCode As String
    Public Property AdjDt As Date
    Public Property SpecialInstruction As String
    Public Property DefaultAcStockAdjustmentTypeID As String
    Public Property TotalCost As Decimal
    Public Property TotalPrice As Decimal
    Public Property FileName As String
    Public Property UserID As String


End Class
