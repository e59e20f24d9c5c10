''' <summary>
''' Holds the group, category, user-defined group, e-invoice tax type and user identifiers for an
''' imported stock item, each starting from a fixed default.
''' </summary>
Public Class ImportStockHierarchy
    Public Property AcStockGroupID As String = "NA"
    Public Property AcStockCategoryID As String = "NA"
    Public Property AcStockUDGroup1ID As String = "NA"
    Public Property AcStockUDGroup2ID As String = "NA"
    Public Property AcStockUDGroup3ID As String = "NA"
    Public Property AcEInvoiceItemTaxTypeID As String = "06"
    Public Property AcUserID As String = "PROCESS MANAGER"
End Class
