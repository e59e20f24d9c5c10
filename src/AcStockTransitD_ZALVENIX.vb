' Holds one stock transit detail row: the shipped order and its ship date, the warehouse and
' company codes, the item's host number, SKU, name, received quantity and unit, plus the company
' and user stamped on it.
Imports System.Data.SqlClient
Imports System.Net.Sockets
Imports DevExpress.XtraEditors
Imports FlexCel.Report
Imports FlexCel.XlsAdapter
Imports SmartAccLibrary

Public Class AcStockTransitD_ZALVENIX

    Public Property DocumentType As String
    Public Property OrderType As String
    Public Property SONo As String
    Public Property WarehouseCode As String
    Public Property CompanyCode As String
    Public Property ShippedDt As Date
    Public Property HostDetailNo As Integer
    Public Property SKU As String
    Public Property Fullname As String
    Public Property ReceivedQty As Decimal
    Public Property UOM As String
    Public Property AcCompanyID As String
    Public Property UserID As String

End Class
