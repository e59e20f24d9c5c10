''' <summary>
''' Header values for one intercompany delivery order file. One instance covers a whole file;
''' TotalCost and TotalPrice start at zero and are summed over the lines by the task.
''' </summary>
Public Class WMS_AcCusDeliveryOrderM
    Public Property DocumentType As String
    Public Property OrderType As String
    Public Property SONo As String
    Public Property HostHeaderNo As String
    Public Property WarehouseCode As String
    Public Property CompanyCode As String
    Public Property ShippedDt As DateTime
    Public Property FromLoc As String
    Public Property ShipToCode As String
    Public Property UserDef1 As String
    Public Property UserDef2 As String
    Public Property UserDef3 As String
    Public Property UserDef4 As String
    Public Property UserDef5 As String
    Public Property TotalCost As Decimal
    Public Property TotalPrice As Decimal
    Public Property FileName As String
    Public Property AcCompanyID As String
    Public Property UserID As String
End Class

''' <summary>
''' One line of an intercompany delivery order. It repeats the header's document and company
''' fields next to the line's own SKU, quantity and unit.
''' </summary>
Public Class WMS_AcCusDeliveryOrderD
    Public Property DocumentType As String
    Public Property SONo As String
    Public Property HostHeaderNo As String
    Public Property CompanyCode As String
    Public Property ShippedDt As DateTime
    Public Property ItemNo As Integer
    Public Property HostDetailNo As Integer
    Public Property SKU As String
    Public Property Fullname As String
    Public Property ShippedQty As Decimal
    Public Property UOM As String
    Public Property AcCompanyID As String
    Public Property UserID As String
End Class
