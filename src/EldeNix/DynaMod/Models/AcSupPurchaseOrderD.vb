' A plain data class with only auto-properties and no logic, holding one item line. Each line
' carries identifiers, quantity and price figures, discount and tax amounts in both item and local
' form, with-GST and without-GST variants, matching fields, account and location references, and
' create and edit audit fields. Nothing in the class computes or checks any figure, so callers
' must fill in and keep the related amounts consistent.
Namespace EldeNix.DynaMod.Models
    Public Class AcSupPurchaseOrderD
        Public Property AcSupPurchaseOrderDID As String
        Public Property AcSupPurchaseOrderMID As String
        ''' <summary>
        ''' ItemNo and ItemDisplaySeq are separate integers, both starting at 0, so the display
        ''' order can differ from the item number.
        ''' </summary>
        Public Property ItemNo As Integer
        Public Property ItemDisplaySeq As Integer
        Public Property AcCompanyID As String
        Public Property AcStockID As String
        Public Property AcStockUOMID As String
        Public Property ItemUnitPrice As Decimal
        Public Property ItemQuantity As Decimal
        Public Property ItemGrossTotal As Decimal
        Public Property ItemDiscountTotal As Decimal
        Public Property ItemDiscountType As String
        Public Property ItemDiscountAmount As Decimal
        ''' <summary>
        ''' Starts as an empty string, unlike the remark and flag strings below, which start as
        ''' Nothing until they are assigned.
        ''' </summary>
        Public Property ItemTaxInput As String = String.Empty
        Public Property ItemTaxAmount As Decimal = 0
        Public Property ItemTotalPrice As Decimal = 0
        ''' <summary>
        ''' Starts at 1, but no property here is derived from it, so the Local amounts below must be
        ''' set separately.
        ''' </summary>
        Public Property ItemCurrencyRate As Decimal = 1
        Public Property ItemLocalGrossTotal As Decimal = 0
        Public Property ItemLocalDiscountAmount As Decimal = 0
        Public Property ItemLocalTaxAmount As Decimal = 0
        Public Property ItemLocalTotalPrice As Decimal = 0
        Public Property ItemRemark1 As String
        Public Property ItemRemark2 As String
        Public Property ItemRemark3 As String
        Public Property MatchIsActive As String
        Public Property MatchType As String
        Public Property MatchDocumentNo As String
        ''' <summary>
        ''' The integer literal 0 is converted to text, so this string property starts as "0".
        ''' </summary>
        Public Property MatchItemNo As String = 0
        Public Property CreateBy As String
        ''' <summary>
        ''' Both audit dates are Nullable and stay Nothing until a caller assigns them.
        ''' </summary>
        Public Property CreateDate As Nullable(Of DateTime)
        Public Property EditBy As String
        Public Property EditDate As Nullable(Of DateTime)
        Public Property Stamp As String
        Public Property AcTaxID As String = String.Empty
        Public Property ItemIsGSTInclusive As String
        ''' <summary>
        ''' Starts as "N", while the flag ItemIsGSTInclusive has no default and stays Nothing.
        ''' </summary>
        Public Property ItemIsCapitalGoods As String = "N"
        ''' <summary>
        ''' The GST fields and the WithGST and WithoutGST pairs all start at 0, and nothing in this
        ''' class keeps one side of a pair in step with the other.
        ''' </summary>
        Public Property ItemGSTPercent As Decimal = 0
        Public Property ItemUnitPriceInput As Decimal = 0
        Public Property ItemUnitPriceWithGST As Decimal = 0
        Public Property ItemUnitPriceWithoutGST As Decimal = 0
        Public Property ItemGrossTotalWithGST As Decimal = 0
        Public Property ItemGrossTotalWithoutGST As Decimal = 0
        Public Property ItemDiscountAmountWithGST As Decimal = 0
        Public Property ItemDiscountAmountWithoutGST As Decimal = 0
        Public Property ItemTotalPriceWithGST As Decimal = 0
        Public Property ItemTotalPriceWithoutGST As Decimal = 0
        Public Property ItemGSTAmount As Decimal = 0
        Public Property ItemLocalGSTAmount As Decimal = 0
        Public Property ItemLocalGrossTotalWithGST As Decimal = 0
        Public Property ItemLocalGrossTotalWithoutGST As Decimal = 0
        Public Property ItemLocalDiscountAmountWithGST As Decimal = 0
        Public Property ItemLocalDiscountAmountWithoutGST As Decimal = 0
        Public Property ItemLocalTotalPriceWithGST As Decimal = 0
        Public Property ItemLocalTotalPriceWithoutGST As Decimal = 0
        Public Property AccountNoItem As String
        Public Property AccountNoGST As String = String.Empty
        Public Property StockBarcode As String
        Public Property SupplierSKU As String
        Public Property AcLocationID As String
        Public Property AcAccountJobID As String
        Public Property AcAccountDepartmentID As String
        Public Property AcAccountJobDesc As String
        Public Property AcAccountDepartmentDesc As String
        Public Property AcTariffID As String = String.Empty
        Public Property TaxType As String = String.Empty
    End Class
End Namespace
