''' <summary>
''' Holds document-level purchase requisition data, sharing WarehouseCode, DocNo, ShipToCode and
''' DBName with the line class, and adding ship-to name, date and file name.
''' </summary>
Public Class WMS_AcSupPurchaseRequisitionM_ORP
    Public Property WarehouseCode() As String
    Public Property DocNo() As String
    Public Property ShipToCode() As String
    Public Property ShipToFullName() As String
    Public Property DocDt() As Date
    Public Property DBName() As String
    Public Property FileName() As String

    Public Property AcCompanyID() As String
    Public Property UserID() As String
End Class
