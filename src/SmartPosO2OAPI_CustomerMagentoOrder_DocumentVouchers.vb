''' <summary>
''' Holds one voucher applied to an order: its ID, code, amount and approval number, tied to a
''' store, company, order number and item number. It also has stock and unit IDs, a bonus-buy
''' number, create and edit audit fields, and an integer stamp. Nothing here sets defaults, so the
''' amount starts at zero.
''' </summary>
Public Class SmartPosO2OAPI_CustomerMagentoOrder_DocumentVouchers
    Public Property AcMagentoOrderVoucherID As String
    ''' <summary>
    ''' MagentoStoreCompanySetup.MagentoStoreID
    ''' </summary>
    Public Property AcMagentoStoreID As String

    Public Property AcCompanyID As String

    ''' <summary>
    ''' MagentoOrderHeader.MG_Order_ID
    ''' </summary>
    Public Property MG_Order_ID As Int64

    Public Property ItemNo As Integer

    Public Property MG_Voucher_ID As String
    Public Property MG_Voucher_Code As String
    Public Property MG_Voucher_Amount As Decimal
    Public Property MG_Voucher_ApprovalNo As String

    Public Property AcStockID As String
    Public Property AcStockUOMID As String
    Public Property BonusBuyNumber As String
    Public Property CreateBy As String
    Public Property CreateDate As DateTime
    Public Property EditBy As String
    Public Property EditDate As DateTime
    Public Property Stamp As Integer
End Class
