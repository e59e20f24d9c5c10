' Holds one line item of a document as plain auto-properties with no methods, so nothing here
' computes, checks or links the cost, price, discount, tax, commission or e-invoice amounts.
' Whatever code fills an instance must keep those figures consistent. Fields that are left unset
' take their defaults: numbers read as zero, most strings read as Nothing, and a few fields start
' with fixed values.
Namespace EldeNix.DynaMod.Models
Public Class AcCSD
	Public Property DocumentNo As String
	''' <summary>
	''' ItemNo starts at 1 rather than 0, so any two lines left unset share item number 1; give each
	''' line its own number when several belong to one document.
	''' </summary>
	Public Property ItemNo As Integer = 1
	Public Property RecNo As String
	Public Property AcCompanyID As String
    Public Property AcStockID As String
    Public Property AcStockUOMID As String
    Public Property StockBarcode As String
    Public Property ItemNotes As String
    Public Property ItemCost As Decimal = 0
    Public Property ItemQuantity As Decimal = 0
    Public Property ItemPrice As Decimal = 0
    Public Property ItemAmount As Decimal = 0
    Public Property ItemDiscount1Amount As Decimal = 0
    Public Property ItemDiscount2Amount As Decimal = 0
    Public Property ItemDiscount3Amount As Decimal = 0
    Public Property ItemDiscount1Percent As Decimal = 0
    Public Property ItemDiscount2Percent As Decimal = 0
    Public Property ItemDiscount3Percent As Decimal = 0
    Public Property ItemTotal As Decimal = 0
    Public Property ItemPromotionPrice As Decimal = 0
    Public Property AcSalesmanID As String
    Public Property AcDiscountCode As String
    Public Property DiscountReason As String
    Public Property VoidReason As String
    Public Property CreateBy As String
    ''' <summary>
    ''' Only the two dates are nullable, so a line that was never saved or edited can carry no
    ''' timestamp. The numeric fields cannot say unset and just read as zero.
    ''' </summary>
    Public Property CreateDate As Nullable(Of DateTime)
    Public Property EditBy As String
    Public Property EditDate As Nullable(Of DateTime)
    Public Property Stamp As Integer = 0
    ''' <summary>
    ''' Yes/no flags here are strings, not Booleans, and most start as "N". ItemIsCapitalGoods has
    ''' no initializer and starts as Nothing, so compare it with care.
    ''' </summary>
    Public Property IsTradeIn As String = "N"
    Public Property AcTaxID As String
    ''' <summary>
    ''' ItemIsGSTExclusive and ItemIsGSTInclusive are separate flags that both start as "N". Nothing
    ''' in the class stops them from holding the same value at once.
    ''' </summary>
    Public Property ItemIsGSTExclusive As String = "N"
    Public Property ItemGSTPercent As Decimal = 0
	Public Property ItemPriceInput As Decimal = 0
	Public Property ItemPriceWithGST As Decimal = 0
    Public Property ItemPriceWithoutGST As Decimal = 0
    Public Property ItemDiscountType As String
    Public Property ItemDiscountAmount As Decimal = 0
	Public Property ItemDiscountAmountWithGST As Decimal = 0
	Public Property ItemDiscountAmountWithoutGST As Decimal = 0
	Public Property ItemTotalWithGST As Decimal = 0
    Public Property ItemGSTAmount As Decimal = 0
    Public Property ItemLocalGSTAmount As Decimal = 0
    Public Property MatchIsActive As String = "N"
	Public Property MatchType As String
	Public Property MatchDocumentNo As String
    Public Property MatchItemNo As Integer = 0
    ''' <summary>
    ''' ItemDisplaySeq is a Decimal starting at 1, so it can hold fractional values such as 1.5.
    ''' </summary>
    Public Property ItemDisplaySeq As Decimal = 1
    Public Property ItemIsGSTInclusive As String = "N"
    Public Property ItemIsCapitalGoods As String
    Public Property ItemTotalWithoutGST As Decimal = 0
    Public Property AccountNoItem As String
    Public Property AccountNoGST As String

    Public Property AcAccountDepartmentID As String
    Public Property AcAccountJobID As String
    Public Property AcDocumentChannelID As String
    Public Property AcSalesmanID02 As String
    Public Property SalesmanCommissionAmount As Decimal = 0
    Public Property SalesmanCommissionAmount02 As Decimal = 0
    Public Property AcTariffID As String
    Public Property ItemRemark3 As String
    Public Property AcCSDID As String
    ''' <summary>
    ''' PositionNo and AutoCouponFixDiscAmt have no initializer, but as value types they still start
    ''' at zero.
    ''' </summary>
    Public Property PositionNo As Integer
    Public Property AutoCouponFixDiscAmt As Decimal
    Public Property AutoCoupon As String


    Public Property AcEInvoiceItemClassificationID As String
    ''' <summary>
    ''' EInvoiceItemDescription starts as an empty string, not Nothing, so reading its length is
    ''' fine without a null check.
    ''' </summary>
    Public Property EInvoiceItemDescription As String = ""
    Public Property EInvoiceItemUnitPrice As Decimal = 0
    ''' <summary>
    ''' AcEInvoiceItemTaxTypeID starts with a fixed code, unlike the other ID strings, which start
    ''' as Nothing.
    ''' </summary>
    Public Property AcEInvoiceItemTaxTypeID As String = "06"
    Public Property EInvoiceItemTaxRate As Decimal = 0
    Public Property EInvoiceItemTaxAmount As Decimal = 0
    Public Property EInvoiceItemTaxExemptionDetails As String
    Public Property EInvoiceItemAmountExemptedFromTax As Decimal = 0
    Public Property EInvoiceItemSubTotal As Decimal = 0
    Public Property EInvoiceItemTotalExcludingTax As Decimal = 0
    Public Property EInvoiceItemQuantity As Decimal = 0
    Public Property EInvoiceItemMeasurement As String
    Public Property EInvoiceItemDiscountRate As Decimal = 0
    Public Property EInvoiceItemDiscountAmount As Decimal = 0
    Public Property EInvoiceItemFeeChargeRate As Decimal = 0
    Public Property EInvoiceItemFeeChargeAmount As Decimal = 0
    Public Property EInvoiceItemProductTariffCode As String
    Public Property AcEInvoiceItemOriginCountryID As String
    Public Property AcINCardPointExemptID As String
End Class
End Namespace
