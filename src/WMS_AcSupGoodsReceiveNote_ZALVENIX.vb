''' <summary>
''' Holds a goods receive note header as plain auto-properties with no logic or validation, next to
''' a line type below that repeats the header's keys.
''' </summary>
Public Class WMS_AcSupGoodsReceiveNoteM_ZALVENIX
#Region "WMS_AcSupGoodsReceiveNoteM"
    Public Property DocumentType As String
    Public Property OrderType As String
    Public Property SONo As String
    Public Property HostHeaderNo As String
    Public Property WarehouseCode As String
    Public Property CompanyCode As String
    ''' <summary>
    ''' DateTime is a value type, so an unset date is DateTime.MinValue rather than Nothing.
    ''' </summary>
    Public Property ShippedDt As DateTime
    Public Property SpecialInstruction As String
    Public Property FromLoc As String
    Public Property ShipToCode As String
    Public Property UserDef1 As String
    Public Property UserDef2 As String
    Public Property VendorCode As String
    ''' <summary>
    ''' Both totals are Decimal and read zero until something sets them.
    ''' </summary>
    Public Property TotalDiscount As Decimal
    Public Property TotalPrice As Decimal
    Public Property FileName As String
    Public Property AcCompanyID As String
    Public Property UserID As String
#End Region
End Class

''' <summary>
''' One line of a goods receive note. Its first six fields repeat the header's values, and its
''' quantity is ReceivedQty.
''' </summary>
Public Class WMS_AcSupGoodsReceiveNoteD_ZALVENIX
#Region "WMS_AcSupGoodsReceiveNoteD"
    Public Property DocumentType As String
    Public Property OrderType As String
    Public Property SONo As String
    Public Property HostHeaderNo As String
    Public Property WarehouseCode As String
    Public Property CompanyCode As String
    Public Property ShippedDt As DateTime
    ''' <summary>
    ''' Reads zero until assigned.
    ''' </summary>
    Public Property HostDetailNo As Integer
    Public Property SKU As String
    Public Property Fullname As String
    Public Property ReceivedQty As Decimal
    Public Property UOM As String
    Public Property AcCompanyID As String
    Public Property UserID As String
#End Region
End Class
