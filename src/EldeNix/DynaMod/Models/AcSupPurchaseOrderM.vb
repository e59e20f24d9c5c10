' Plain data holder for one supplier purchase order header, carrying keys, dates, approval fields,
' document-currency and local-currency totals, tax splits, ship-to details, audit fields and
' descriptive names, with no logic of its own.
Namespace EldeNix.DynaMod.Models
Public Class AcSupPurchaseOrderM
    Public Property AcSupPurchaseOrderMID As String
    Public Property AcSupplierID As String
    Public Property AcCompanyID As String
    Public Property AcLocationID As String
    ''' <summary>
    ''' Nullable, so an unset date stays Nothing rather than falling back to DateTime.MinValue.
    ''' </summary>
    Public Property DocumentDate As Nullable(Of DateTime)
    Public Property DeliveryDate As Nullable(Of DateTime)
    Public Property AcTermID As String
    ''' <summary>
    ''' Flag kept as a string and starts as "N" on every new instance.
    ''' </summary>
    Public Property IsConsignmentINStockOnly As String = "N"
    Public Property SSTExemptionCertNumber As String = String.Empty
    ''' <summary>
    ''' These five properties have no As clause, so they are typed Object; they start out holding a
    ''' string ("Approved" or an empty string) but can be given a value of any type.
    ''' </summary>
    Public Property ApprovalStatus = "Approved"
    Public Property ApprovalAcUserID = String.Empty
    Public Property ApprovalAcUserName = String.Empty
    Public Property ApprovalRemark = String.Empty
    Public Property AcSupApprovalID = String.Empty

    ''' <summary>
    ''' Also typed Object and, with no initializer, starts as Nothing.
    ''' </summary>
    Public Property AcPurchaseGroupMID

    ''' <summary>
    ''' Every Decimal total starts at 0; nothing in this class computes them or keeps them
    ''' consistent with one another.
    ''' </summary>
    Public Property DocumentItemGrossTotal As Decimal
    Public Property DocumentItemDiscountTotal As Decimal
    Public Property DocumentTaxTotal As Decimal
    Public Property DocumentItemTotalPrice As Decimal
    Public Property DocumentDiscountType As String
    Public Property DocumentDiscountAmount As Decimal
    Public Property DocumentNetAmount As Decimal
    Public Property DocumentCentBalance As Decimal
    Public Property DocumentFinalAmount As Decimal
    Public Property AcCurrencyID As String
    ''' <summary>
    ''' Starts at 0 like the other decimals, and no conversion between the document and Local
    ''' amounts happens here.
    ''' </summary>
    Public Property CurrencyRate As Decimal

    ''' <summary>
    ''' Local-prefixed amounts are a second set of totals that sits beside the document-currency
    ''' set; each must be assigned separately.
    ''' </summary>
    Public Property DocumentLocalItemTaxTotal As Decimal
    Public Property DocumentLocalItemTotalPrice As Decimal
    Public Property DocumentLocalDiscountAmount As Decimal
    Public Property DocumentLocalNetAmount As Decimal
    Public Property DocumentLocalCentBalance As Decimal
    Public Property DocumentLocalFinalAmount As Decimal

    Public Property DocumentItemTaxTotal As Decimal

    ''' <summary>
    ''' The WithGST and WithoutGST pairs are stored independently of the combined totals above, so a
    ''' caller that changes one must update the others itself.
    ''' </summary>
    Public Property DocumentItemGrossTotalWithGST As Decimal
    Public Property DocumentItemGrossTotalWithoutGST As Decimal
    Public Property DocumentItemDiscountAmountWithGST As Decimal
    Public Property DocumentItemDiscountAmountWithoutGST As Decimal
    Public Property DocumentItemTotalPriceWithGST As Decimal
    Public Property DocumentItemTotalPriceWithoutGST As Decimal
    Public Property DocumentItemGSTAmount As Decimal
    Public Property DocumentItemLocalGSTAmount As Decimal

    Public Property DocumentLocalItemGrossTotal As Decimal
    Public Property DocumentLocalItemGrossTotalWithGST As Decimal
    Public Property DocumentLocalItemGrossTotalWithoutGST As Decimal
    Public Property DocumentLocalItemDiscountTotalWithGST As Decimal
    Public Property DocumentLocalItemDiscountTotalWithoutGST As Decimal

    ''' <summary>
    ''' Only these two remarks start as an empty string; the extra remarks, note and ship-to strings
    ''' below start as Nothing.
    ''' </summary>
    Public Property RefDocumentNo As String = String.Empty
    Public Property DocumentRemark As String = String.Empty
    Public Property ExtraRemark1 As String
    Public Property ExtraRemark2 As String
    Public Property ExtraRemark3 As String
    Public Property ExtraRemark4 As String
    Public Property DocumentNote As String
    Public Property IsCancel As String
    Public Property ShipToShipVia As String
    Public Property ShipToAddress1 As String
    Public Property ShipToAddress2 As String
    Public Property ShipToAddress3 As String
    Public Property ShipToAddress4 As String
    Public Property ShipToPhone1 As String
    Public Property ShipToPhone2 As String
    Public Property ShipToFax As String
    Public Property ShipToContact1 As String
    Public Property ShipToContact2 As String
    Public Property ShipToAttention As String

    Public Property ImportDeclarationNumber As String
    Public Property CreateBy As String
    Public Property CreateDate As Nullable(Of DateTime)
    Public Property EditBy As String
    Public Property EditDate As Nullable(Of DateTime)
    Public Property Stamp As String
    ''' <summary>
    ''' Supplier name and term description sit beside their IDs but are not looked up from them
    ''' here.
    ''' </summary>
    Public Property AcSupplierName As String
    Public Property AcTermDesc As String
    Public Property AcAccountDepartmentID As String
    Public Property AcAccountDepartmentDesc As String
    Public Property AcAccountJobID As String

    Public Property AccountNoTrade As String
    Public Property AccountNoDiscount As String
    Public Property AccountNoTax As String

    ''' <summary>
    ''' Tax switches are strings with no default, so each starts as Nothing.
    ''' </summary>
    Public Property IsEnableGST As String
    Public Property IsEnableSLT As String
    Public Property IsEnableSVT As String

End Class
End Namespace
