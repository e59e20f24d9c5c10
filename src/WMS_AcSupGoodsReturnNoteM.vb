''' <summary>
''' Data holder for a goods return note header. It carries document, order, warehouse, ship-to and
''' shipped-date fields, free-form user-defined fields, the total price, the source file name, and
''' the company and user IDs.
''' </summary>
Public Class WMS_AcSupGoodsReturnNoteM
    Public Property DocumentType As String
    Public Property OrderType As String
    Public Property SONo As String
    Public Property HostHeaderNo As String
    Public Property WarehouseCode As String
    Public Property CompanyCode As String
    Public Property ShippedDt As Date
    Public Property ShipToCode As String
    Public Property ShipToFullName As String
    Public Property SpecialInstruction As String
    Public Property UserDef1 As String
    Public Property UserDef2 As String
    Public Property UserDef3 As String
    Public Property UserDef4 As String
    Public Property UserDef5 As String
    Public Property TotalPrice As Decimal
    Public Property FileName As String
    Public Property AcCompanyID As String
    Public Property UserID As String
End Class
