' Holds one purchase order record and its approval-workflow state as a plain property bag, with no
' behaviour beyond auto-implemented properties whose initializers run when an instance is
' constructed. Money values are Decimal and come in two parallel groups, one with plain names and
' one prefixed Request, each with document and Local amounts alongside a CurrencyRate that starts
' at 1. Flags are kept as strings such as "N" rather than Boolean, and dates are partly nullable
' Date and partly String. No member reads another, so properties may be set in any order and
' nothing is recalculated when one changes.
Namespace EldeNix.DynaMod.Models

    ''' <summary>
    ''' Most totals and approval counters start from a known default, so a new instance can be read
    ''' without assigning them; String, Object and Date? properties without an initializer start as
    ''' Nothing.
    ''' </summary>
    Public Class AcApprovalSupPurchaseOrderM
        ''' <summary>
        ''' Identifier fields are plain strings with no initializer, so they are Nothing until
        ''' assigned rather than empty.
        ''' </summary>
        Public Property AcApprovalSupPurchaseOrderMID As String
        Public Property AcSupplierID As String
        Public Property AcCompanyID As String
        Public Property AcLocationID As String
        ''' <summary>
        ''' Date? lets a missing date stay Nothing instead of falling back to Date.MinValue.
        ''' </summary>
        Public Property DocumentDate As Date?
        Public Property DeliveryDate As Date?
        Public Property AcTermID As String
        ''' <summary>
        ''' Flag kept as a string; "N" is the only value set here, and nothing in the class stops
        ''' other text from being stored.
        ''' </summary>
        Public Property IsConsignmentINStockOnly As String = "N"
        Public Property SSTExemptionCertNumber As String = String.Empty
        ''' <summary>
        ''' Typed as Object, so any value can be assigned without conversion, and readers must cast
        ''' it themselves.
        ''' </summary>
        Public Property AcPurchaseGroupMID As Object
        Public Property DocumentItemGrossTotal As Decimal = 0
        Public Property DocumentItemDiscountTotal As Decimal = 0
        Public Property DocumentItemTotalPrice As Decimal = 0
        Public Property DocumentDiscountType As String
        Public Property DocumentDiscountAmount As Decimal = 0
        Public Property DocumentNetAmount As Decimal = 0
        Public Property DocumentCentBalance As Decimal = 0
        Public Property DocumentFinalAmount As Decimal = 0
        Public Property AcCurrencyID As String
        ''' <summary>
        ''' Defaults to 1, a neutral factor, rather than the 0 that an uninitialised Decimal would
        ''' hold.
        ''' </summary>
        Public Property CurrencyRate As Decimal = 1
        Public Property DocumentLocalItemTaxTotal As Decimal = 0
        Public Property DocumentLocalItemTotalPrice As Decimal = 0
        Public Property DocumentLocalDiscountAmount As Decimal = 0
        Public Property DocumentLocalNetAmount As Decimal = 0
        ''' <summary>
        ''' Unlike its neighbours this has no initializer, but a Decimal still starts at 0, so a new
        ''' instance behaves the same.
        ''' </summary>
        Public Property DocumentLocalCentBalance As Decimal
        Public Property DocumentLocalFinalAmount As Decimal = 0
        Public Property DocumentItemTaxTotal As Decimal = 0
        Public Property DocumentItemGrossTotalWithGST As Decimal = 0
        Public Property DocumentItemGrossTotalWithoutGST As Decimal = 0
        Public Property DocumentItemDiscountAmountWithGST As Decimal = 0
        Public Property DocumentItemDiscountAmountWithoutGST As Decimal = 0
        Public Property DocumentItemTotalPriceWithGST As Decimal = 0
        Public Property DocumentItemTotalPriceWithoutGST As Decimal = 0
        Public Property DocumentItemGSTAmount As Decimal = 0
        Public Property DocumentItemLocalGSTAmount As Decimal = 0
        Public Property DocumentLocalItemGrossTotal As Decimal = 0
        Public Property DocumentLocalItemGrossTotalWithGST As Decimal = 0
        Public Property DocumentLocalItemGrossTotalWithoutGST As Decimal = 0
        Public Property DocumentLocalItemDiscountTotalWithGST As Decimal = 0
        Public Property DocumentLocalItemDiscountTotalWithoutGST As Decimal = 0
        ''' <summary>
        ''' These two start as String.Empty, so a new instance holds empty text here, while the four
        ''' extra remarks and the note below start as Nothing.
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
        ''' <summary>
        ''' Audit dates are nullable Date while the approval dates further down are String, so the
        ''' two groups need different handling when read or compared.
        ''' </summary>
        Public Property CreateDate As Date?
        Public Property EditBy As String
        Public Property EditDate As Date?
        Public Property Stamp As String

        Public Property AcSupplierName As String
        Public Property AcTermDesc As String


        Public Property AcAccountDepartmentID As String
        Public Property AcAccountDepartmentDesc As String
        Public Property AcAccountJobID As String
        Public Property AccountNoTrade As String
        Public Property AccountNoDiscount As String
        Public Property AccountNoTax As String

        ''' <summary>
        ''' Three flag strings with no default, so each is Nothing until assigned, unlike the "N"
        ''' defaults elsewhere.
        ''' </summary>
        Public Property IsEnableGST As String
        Public Property IsEnableSLT As String
        Public Property IsEnableSVT As String

        ''' <summary>
        ''' A new instance starts with the status "Pending" and empty approver fields; ApprovalDate
        ''' and ApprovalDateTime are strings with no default.
        ''' </summary>
        Public Property ApprovalStatus As String = "Pending"
        Public Property ApprovalAcUserID As String = String.Empty
        Public Property ApprovalAcUserName As String = String.Empty
        Public Property ApprovalRemark As String = String.Empty
        Public Property ApprovalDate As String
        Public Property ApprovalDateTime As String
        Public Property AcSupApprovalID As String = String.Empty

        Public Property AcShippingMethodID As String
        Public Property DocumentImportFileName As String = String.Empty

        ''' <summary>
        ''' Request-prefixed totals repeat the Decimal totals above name for name and start at 0;
        ''' the two sets are separate properties, so changing one never updates the other.
        ''' </summary>
        Public Property RequestDocumentItemGrossTotal As Decimal = 0
        Public Property RequestDocumentItemDiscountTotal As Decimal = 0
        Public Property RequestDocumentItemTaxTotal As Decimal = 0
        Public Property RequestDocumentItemTotalPrice As Decimal = 0
        Public Property RequestDocumentDiscountType As String
        Public Property RequestDocumentDiscountAmount As Decimal = 0
        Public Property RequestDocumentNetAmount As Decimal = 0
        Public Property RequestDocumentCentBalance As Decimal = 0
        Public Property RequestDocumentFinalAmount As Decimal = 0
        Public Property RequestDocumentLocalItemTaxTotal As Decimal = 0
        Public Property RequestDocumentLocalItemTotalPrice As Decimal = 0
        Public Property RequestDocumentLocalDiscountAmount As Decimal = 0
        Public Property RequestDocumentLocalNetAmount As Decimal = 0
        Public Property RequestDocumentLocalCentBalance As Decimal = 0
        Public Property RequestDocumentLocalFinalAmount As Decimal = 0
        Public Property RequestDocumentItemGrossTotalWithGST As Decimal = 0
        Public Property RequestDocumentItemGrossTotalWithoutGST As Decimal = 0
        Public Property RequestDocumentItemDiscountAmountWithGST As Decimal = 0
        Public Property RequestDocumentItemDiscountAmountWithoutGST As Decimal = 0
        Public Property RequestDocumentItemTotalPriceWithGST As Decimal = 0
        Public Property RequestDocumentItemTotalPriceWithoutGST As Decimal = 0
        Public Property RequestDocumentItemGSTAmount As Decimal = 0
        Public Property RequestDocumentItemLocalGSTAmount As Decimal = 0
        Public Property RequestDocumentLocalItemGrossTotal As Decimal = 0
        Public Property RequestDocumentLocalItemGrossTotalWithGST As Decimal = 0
        Public Property RequestDocumentLocalItemGrossTotalWithoutGST As Decimal = 0
        Public Property RequestDocumentLocalItemDiscountTotalWithGST As Decimal = 0
        Public Property RequestDocumentLocalItemDiscountTotalWithoutGST As Decimal = 0


        ''' <summary>
        ''' Defaults to the text "Not Applicable" rather than Nothing or empty, so a check for an
        ''' unset flow must compare against that text.
        ''' </summary>
        Public Property AcApprovalDocumentFlowID As String = "Not Applicable"
        Public Property DocumentApprovalStatus As String
        Public Property DocumentApprovalPerformedBy As String
        Public Property DocumentApprovalPerformedDate As String
        Public Property DocumentApprovalRemark As String = String.Empty
        ''' <summary>
        ''' Defaults to "NA", with the stock-department flag below at "N".
        ''' </summary>
        Public Property AcStockDepartmentID As String = "NA"
        Public Property IsEnableStockControlByStockDepartment As String = "N"
        Public Property AcApprovalFlowID As String
        Public Property AcApprovalFlowTierID As String
        Public Property AcApprovalFlowTierLevelID As String
        ''' <summary>
        ''' Tier counters start at 0, while ApprovalLevelRequired and ApprovalLevelCurrent start at
        ''' 1, so a new instance sits at level 1 of 1 with 0 of 0 users counted.
        ''' </summary>
        Public Property ApprovalTier As Integer = 0
        Public Property ApprovalTierAmountFrom As Integer = 0
        Public Property ApprovalTierAmountTo As Integer = 0
        Public Property ApprovalLevelRequired As Integer = 1
        Public Property ApprovalLevelCurrent As Integer = 1
        Public Property ApprovalUserCountRequired As Integer = 0
        Public Property ApprovalUserCountCurrent As Integer = 0
        ''' <summary>
        ''' Auto-approval is off ("N") by default, yet AutoApprovalAction already holds "Rejected",
        ''' so turning the flag on without setting an action leaves "Rejected" in place.
        ''' </summary>
        Public Property IsEnableAutoApproval As String = "N"
        Public Property AutoApprovalAction As String = "Rejected"
        ''' <summary>
        ''' Cut-off defaults are 0 grace hours, day ID 1 and hour ID 0; the day-of-week and time
        ''' fields below are strings left as Nothing.
        ''' </summary>
        Public Property AutoApprovalCutOffGracePeriodInHour As Integer = 0
        Public Property AutoApprovalCutOffDayID As Integer = 1
        Public Property AutoApprovalCutOffHourID As Integer = 0
        Public Property AutoApprovalCutOffDayOfWeek As String
        Public Property AutoApprovalCutOffTimeID As String
        ''' <summary>
        ''' Scheduled, performed and request dates stay Nothing until assigned.
        ''' </summary>
        Public Property AutoApprovalDateScheduled As Date?
        Public Property AutoApprovalDatePerformed As Date?
        Public Property ApprovalRequestDate As Date?

        ''' <summary>
        ''' Separate from AcApprovalSupPurchaseOrderMID at the top; both are strings with no
        ''' default, and nothing here ties their values together.
        ''' </summary>
        Public Property AcSupPurchaseOrderMID As String
    End Class

End Namespace
