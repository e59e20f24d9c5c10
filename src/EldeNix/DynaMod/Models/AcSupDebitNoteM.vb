' Holds one debit note's values as a plain data class. It has only auto-implemented properties and
' an empty constructor, with no logic. Nothing here computes, checks or links fields. Totals,
' local-currency amounts, flags and e-invoice results are whatever a caller assigns, so the code
' that fills the object must keep any relation between them. Property initializers set a new
' instance's state: Decimal amounts at 0, CurrencyRate at 1, some flag strings at "N" or "Y", and
' a few code strings preset. Other strings and the nullable dates start as Nothing. Instances
' share no state, so a caller can create one, set its fields in any order and read them back.
Namespace EldeNix.DynaMod.Models
''' <summary>
''' Table: AcSupDebitNoteM
''' </summary>
Public Class AcSupDebitNoteM
    ''' <summary>
    ''' The body is empty. The property initializers below run during construction, so New
    ''' AcSupDebitNoteM() already carries every default written on the properties, for example Stamp
    ''' 0, IsEnableGST "N" and CurrencyRate 1.
    ''' </summary>
    Public Sub New()

    End Sub

    ' AcSupDebitNoteM
    Public Property AcSupDebitNoteMID() As String

    Public Property AcSupplierID() As String

    Public Property AcLocationID() As String

    ''' <summary>
    ''' This is a non-nullable Date, so an unassigned instance holds Date.MinValue rather than
    ''' Nothing. Unlike CreateDate, EditDate and the other Date? fields, an unset document date
    ''' cannot be told apart from that value.
    ''' </summary>
    Public Property DocumentDate() As Date

    Public Property AcTermID() As String

    Public Property SupplierDONumber() As String

    Public Property SupplierInvoiceNumber() As String

    ''' <summary>
    ''' The item and document amounts are Decimals that start at 0, and the class never recomputes
    ''' one from another. Gross, discount, tax and total figures agree only if the caller sets them
    ''' together.
    ''' </summary>
    Public Property DocumentItemGrossTotal() As Decimal = 0

    Public Property DocumentItemDiscountTotal() As Decimal = 0

    Public Property DocumentItemTaxTotal() As Decimal = 0

    Public Property DocumentItemTotalPrice() As Decimal = 0

    ''' <summary>
    ''' This is a free string with no default and no check against allowed values, and nothing in
    ''' the class uses it to interpret DocumentDiscountAmount.
    ''' </summary>
    Public Property DocumentDiscountType() As String

    Public Property DocumentDiscountAmount() As Decimal = 0

    Public Property DocumentNetAmount() As Decimal = 0

    Public Property DocumentCentBalance() As Decimal = 0

    Public Property DocumentFinalAmount() As Decimal = 0

    Public Property AcCurrencyID() As String

    ''' <summary>
    ''' This starts at 1 while every amount starts at 0. The class holds both the document-currency
    ''' figures above and the Local-prefixed figures below, but nothing here derives one set from
    ''' the other through this rate.
    ''' </summary>
    Public Property CurrencyRate() As Decimal = 1

    ''' <summary>
    ''' The Local-prefixed amounts are separately stored values. Setting DocumentItemTaxTotal does
    ''' not change DocumentLocalItemTaxTotal, so both must be written whenever either changes.
    ''' </summary>
    Public Property DocumentLocalItemTaxTotal() As Decimal = 0

    Public Property DocumentLocalItemTotalPrice() As Decimal = 0

    Public Property DocumentLocalDiscountAmount() As Decimal = 0

    Public Property DocumentLocalNetAmount() As Decimal = 0

    Public Property DocumentLocalCentBalance() As Decimal = 0

    Public Property DocumentLocalFinalAmount() As Decimal = 0

    Public Property AcSupInvoiceMID() As String

    Public Property DocumentReason() As String

    Public Property RefDocumentNo() As String

    Public Property DocumentRemark() As String

    Public Property ExtraRemark1() As String

    Public Property ExtraRemark2() As String

    Public Property ExtraRemark3() As String

    Public Property ExtraRemark4() As String

    Public Property DocumentNote() As String

    ''' <summary>
    ''' This flag has no default, so it begins as Nothing, while several other flags in the class
    ''' start as "N" or "Y". Any string is accepted.
    ''' </summary>
    Public Property IsCancel() As String

    Public Property CreateBy() As String

    ''' <summary>
    ''' This is nullable, so a record with no creation data can carry Nothing here. EditDate works
    ''' the same way, and EditBy, a string with no default, starts as Nothing.
    ''' </summary>
    Public Property CreateDate() As Date?

    Public Property EditBy() As String

    Public Property EditDate() As Date?

    ''' <summary>
    ''' This is an Integer that starts at 0, and no member of this class changes it after
    ''' construction.
    ''' </summary>
    Public Property Stamp() As Integer = 0

    Public Property ImportDeclarationNumber() As String

    ' Tax Rate
    Public Property AcCompanyID() As String

    ''' <summary>
    ''' Y/N flags like this one are plain strings preset to "N". The setter neither trims nor
    ''' changes case, so any comparison must match the exact letters.
    ''' </summary>
    Public Property IsEnableGST() As String = "N"

    ''' <summary>
    ''' The WithGST and WithoutGST pairs are independent Decimals. For example, setting WithGST to
    ''' 80 and WithoutGST to 20 does not set DocumentItemGrossTotal to 100; that must be assigned
    ''' separately.
    ''' </summary>
    Public Property DocumentItemGrossTotalWithGST() As Decimal = 0

    Public Property DocumentItemGrossTotalWithoutGST() As Decimal = 0

    Public Property DocumentItemDiscountAmountWithGST() As Decimal = 0

    Public Property DocumentItemDiscountAmountWithoutGST() As Decimal = 0

    Public Property DocumentItemTotalPriceWithGST() As Decimal = 0

    Public Property DocumentItemTotalPriceWithoutGST() As Decimal = 0

    Public Property DocumentItemGSTAmount() As Decimal = 0

    Public Property DocumentItemLocalGSTAmount() As Decimal = 0

    Public Property DocumentLocalItemGrossTotal() As Decimal = 0

    Public Property DocumentLocalItemGrossTotalWithGST() As Decimal = 0

    Public Property DocumentLocalItemGrossTotalWithoutGST() As Decimal = 0

    Public Property DocumentLocalItemDiscountTotalWithGST() As Decimal = 0

    Public Property DocumentLocalItemDiscountTotalWithoutGST() As Decimal = 0

    Public Property AccountNoTrade() As String

    Public Property AcAccountDepartmentID() As String

    Public Property AcAccountJobID() As String

    Public Property AccountNoDiscount() As String

    Public Property AccountNoTax() As String

    ''' <summary>
    ''' This is another flag preset to "N". GSTDocumentDate next to it is nullable with no default,
    ''' so it stays Nothing until assigned, whatever this flag holds.
    ''' </summary>
    Public Property IsDeferredGST() As String = "N"

    Public Property GSTDocumentDate() As Date?

    ''' <summary>
    ''' The GST Adjustment and System amounts sit beside DocumentItemGSTAmount and its local
    ''' counterpart, each at 0 until set. The class enforces no relation among them.
    ''' </summary>
    Public Property DocumentItemGSTAdjustmentAmount() As Decimal = 0

    Public Property DocumentItemLocalGSTAdjustmentAmount() As Decimal = 0

    Public Property DocumentItemGSTSystemAmount() As Decimal = 0

    Public Property DocumentItemLocalGSTSystemAmount() As Decimal = 0

    'Purchase GST 
    Public Property AcPurchaseGroupMID() As String

    Public Property SSTExemptionCertNumber() As String

    ''' <summary>
    ''' IsEnableSVT, IsEnableSLT and IsEnableEInvoiceMYS all start as "N" and keep that value until
    ''' a caller assigns another.
    ''' </summary>
    Public Property IsEnableSVT() As String = "N"

    Public Property IsEnableSLT() As String = "N"

    Public Property IsEnableEInvoiceMYS() As String = "N"

    ''' <summary>
    ''' This flow ID has a preset text value, unlike the status IDs that follow, which start as
    ''' Nothing. Code that tests for an unset flow must compare against that text, not Nothing.
    ''' </summary>
    Public Property AcEInvoiceDocumentFlowID() As String = "Not Applicable"

    Public Property AcEInvoiceDocumentStatusID() As String

    Public Property AcEInvoiceDocumentOverallStatusID() As String

    ''' <summary>
    ''' Each eligibility window is a From/To pair of nullable dates. The class does not check that
    ''' From precedes To, and either end can be Nothing on its own.
    ''' </summary>
    Public Property ConsolidatedEInvoiceEligibleSubmitDateFrom() As Date?

    Public Property ConsolidatedEInvoiceEligibleSubmitDateTo() As Date?

    Public Property ConsolidatedEInvoiceScheduledSubmitDate() As Date?

    Public Property EInvoiceEligibleSubmitDateFrom() As Date?

    Public Property EInvoiceEligibleSubmitDateTo() As Date?

    Public Property EInvoiceEligibleScheduledSubmitDate() As Date?

    Public Property EInvoiceEligibleRequestRejectDateFrom() As Date?

    Public Property EInvoiceEligibleRequestRejectDateTo() As Date?

    Public Property EInvoiceEligibleCancelDateFrom() As Date?

    Public Property EInvoiceEligibleCancelDateTo() As Date?

    Public Property IsConsolidatedEInvoice() As String = "N"

    Public Property EInvoiceDocumentNumber_Consolidated() As String

    Public Property EInvoiceRegName_Supplier() As String

    Public Property EInvoiceRegName_Buyer() As String

    Public Property EInvoiceRegTIN_Supplier() As String

    Public Property EInvoiceRegNumber_Supplier() As String

    ''' <summary>
    ''' The supplier and buyer blocks each preset IsMalaysian to "Y" and RegType to "BRN". Each
    ''' keeps one number field per registration type (NRIC, PASSPORT, BRN, ARMY), and setting
    ''' RegType does not clear or copy the other per-type numbers.
    ''' </summary>
    Public Property EInvoiceSupplierIsMalaysian() As String = "Y"

    Public Property EInvoiceSupplierRegType() As String = "BRN"

    Public Property EInvoiceSupplierRegNumber_NRIC() As String

    Public Property EInvoiceSupplierRegNumber_PASSPORT() As String

    Public Property EInvoiceSupplierRegNumber_BRN() As String

    Public Property EInvoiceSupplierRegNumber_ARMY() As String

    Public Property EInvoiceRegSSTNumber_Supplier() As String

    Public Property EInvoiceRegTourismTaxRegNumber_Supplier() As String

    Public Property EInvoiceRegEmail_Supplier() As String

    Public Property AcEInvoiceSupplierMSICID_Supplier() As String

    Public Property EInvoiceRegBusinessActivityDescription_Supplier() As String

    Public Property EInvoiceRegTIN_Buyer() As String

    Public Property EInvoiceRegNumber_Buyer() As String

    Public Property EInvoiceBuyerIsMalaysian() As String = "Y"

    Public Property EInvoiceBuyerRegType() As String = "BRN"

    Public Property EInvoiceBuyerRegNumber_NRIC() As String

    Public Property EInvoiceBuyerRegNumber_PASSPORT() As String

    Public Property EInvoiceBuyerRegNumber_BRN() As String

    Public Property EInvoiceBuyerRegNumber_ARMY() As String

    Public Property EInvoiceRegSSTNumber_Buyer() As String

    Public Property EInvoiceRegEmail_Buyer() As String

    ''' <summary>
    ''' Address lines are numbered from 0, and state and country are held as identifiers. The buyer
    ''' and shipping-recipient addresses follow the same layout.
    ''' </summary>
    Public Property EInvoiceAddressLine0_Supplier() As String

    Public Property EInvoiceAddressLine1_Supplier() As String

    Public Property EInvoiceAddressLine2_Supplier() As String

    Public Property EInvoiceAddressPostalZone_Supplier() As String

    Public Property EInvoiceAddressCityName_Supplier() As String

    Public Property AcEInvoiceAddressStateID_Supplier() As String

    Public Property AcEInvoiceAddressCountryID_Supplier() As String

    Public Property EInvoiceAddressLine0_Buyer() As String

    Public Property EInvoiceAddressLine1_Buyer() As String

    Public Property EInvoiceAddressLine2_Buyer() As String

    Public Property EInvoiceAddressPostalZone_Buyer() As String

    Public Property EInvoiceAddressCityName_Buyer() As String

    Public Property AcEInvoiceAddressStateID_Buyer() As String

    Public Property AcEInvoiceAddressCountryID_Buyer() As String

    Public Property EInvoiceRegContactNumber_Supplier() As String

    Public Property EInvoiceRegContactNumber_Buyer() As String

    Public Property EInvoiceVersion() As String

    Public Property AcEInvoiceDocumentTypeID() As String

    Public Property EInvoiceDocumentNumber() As String

    Public Property EInvoiceValidationUUID_Original() As String

    Public Property EInvoiceCancelReason() As String

    Public Property EInvoiceDate() As Date?

    ''' <summary>
    ''' EInvoiceDate and EInvoicedatetime are both Date? and are set independently; neither is
    ''' derived from the other. The prepayment and validation date/datetime pairs further down
    ''' follow the same pattern.
    ''' </summary>
    Public Property EInvoicedatetime() As Date?

    Public Property EInvoiceIssuerDigitalSignature() As String

    Public Property AcEInvoiceCurrencyID() As String

    ''' <summary>
    ''' This defaults to 0, whereas CurrencyRate defaults to 1, so a new instance carries two
    ''' different rates until a caller sets this one.
    ''' </summary>
    Public Property EInvoiceCurrencyRate() As Decimal = 0

    Public Property AcEInvoiceBillingFrequencyID() As String

    Public Property EInvoiceBillingPeriodStartDate() As Date?

    Public Property EInvoiceBillingPeriodEndDate() As Date?

    ''' <summary>
    ''' This is preset to the code string "06". The per-tax-type amounts beside it start at 0 and
    ''' are not derived from the item tax fields above.
    ''' </summary>
    Public Property AcEInvoiceItemTaxTypeID_Document() As String = "06"

    Public Property EInvoiceDocumentTaxAmountPerTaxType() As Decimal = 0

    Public Property EInvoiceDocumentTotalTaxableAmountPerTaxType() As Decimal = 0

    Public Property EInvoiceDocumentTaxExemptionDetails() As String

    Public Property EInvoiceDocumentAmountExemptedFromTax() As Decimal = 0

    Public Property EInvoiceTotalExcludingTax() As Decimal = 0

    Public Property EInvoiceTotalIncludingTax() As Decimal = 0

    Public Property EInvoiceTotalNetAmount() As Decimal = 0

    Public Property EInvoiceTotalDiscountValue() As Decimal = 0

    Public Property EInvoiceTotalFeeChargeAmount() As Decimal = 0

    Public Property EInvoiceTotalTaxAmount() As Decimal = 0

    Public Property EInvoiceTotalPayableAmount() As Decimal = 0

    Public Property EInvoiceRoundingAmount() As Decimal = 0

    Public Property AcEInvoicePaymentModeID() As String

    Public Property EInvoiceSupplierBankAccountNumber() As String

    Public Property EInvoicePaymentTerms() As String

    Public Property EInvoicePrePaymentAmount() As Decimal = 0

    Public Property EInvoicePrePaymentDate() As Date?

    Public Property EInvoicePrePaymentdatetime() As Date?

    Public Property EInvoicePrePaymentReferenceNumber() As String

    Public Property EInvoiceBillReferenceNumber() As String

    ''' <summary>
    ''' By default the shipping-recipient flag is "N" and billing-same-as-shipping is "Y". The
    ''' recipient name and address fields below stay Nothing until filled.
    ''' </summary>
    Public Property EInvoiceIsShippingRecipientApplicable() As String = "N"

    Public Property EInvoiceIsBillingSameAsShipping() As String = "Y"

    Public Property EInvoiceShippingRecipientName() As String

    Public Property EInvoiceShippingRecipientAddressLine0() As String

    Public Property EInvoiceShippingRecipientAddressLine1() As String

    Public Property EInvoiceShippingRecipientAddressLine2() As String

    Public Property EInvoiceShippingRecipientAddressPostalZone() As String

    Public Property EInvoiceShippingRecipientAddressCityName() As String

    Public Property AcEInvoiceAddressStateID_ShippingRecipient() As String

    Public Property AcEInvoiceAddressCountryID_ShippingRecipient() As String

    Public Property EInvoiceShippingRecipientTIN() As String

    Public Property EInvoiceShippingRecipientRegNumber() As String

    Public Property EInvoiceShippingRecipientIsMalaysian() As String = "Y"

    ''' <summary>
    ''' This has no preset and starts as Nothing, unlike the supplier and buyer RegType, even though
    ''' the recipient IsMalaysian flag above it starts as "Y".
    ''' </summary>
    Public Property EInvoiceShippingRecipientRegType() As String

    Public Property EInvoiceShippingRecipientRegNumber_NRIC() As String

    Public Property EInvoiceShippingRecipientRegNumber_PASSPORT() As String

    Public Property EInvoiceShippingRecipientRegNumber_BRN() As String

    Public Property EInvoiceShippingRecipientRegNumber_ARMY() As String

    Public Property EInvoiceCustomsFormReferenceNumber() As String

    Public Property EInvoiceIncoterms() As String

    Public Property EInvoiceFreeTradeAgreement() As String

    Public Property EInvoiceAuthorisationNumberForCertifiedExporter() As String

    Public Property EInvoiceCustomsFormNo2ReferenceNumber() As String

    Public Property EInvoiceAdditionalDiscountAmount() As Decimal = 0

    Public Property EInvoiceAdditionalFeeAmount() As Decimal = 0

    Public Property EInvoiceOtherChargesIsEnabled() As String = "N"

    Public Property EInvoiceOtherChargesAmount() As Decimal = 0

    Public Property EInvoiceOtherChargesReason() As String

    ''' <summary>
    ''' Submission and validation identifiers, links and timestamps are stored as given. Among the
    ''' fields that follow, IsRejected starts as "N" and the rejection error fields start as
    ''' Nothing.
    ''' </summary>
    Public Property EInvoiceSubmissionUUID() As String

    Public Property EInvoiceValidationUUID() As String

    Public Property EInvoiceValidationdatetime() As Date?

    Public Property EInvoiceValidationDate() As Date?

    Public Property EInvoiceValidationLink() As String

    Public Property EInvoiceSubmissionDocumentUUID() As String

    Public Property EInvoiceSubmissionDocumentInvoiceCodeNumber() As String

    Public Property EInvoiceSubmissionDocumentIsRejected() As String = "N"

    Public Property EInvoiceSubmissionDocumentRejectedErrorCode() As String

    Public Property EInvoiceSubmissionDocumentRejectedErrorMessage() As String

    Public Property EInvoiceSubmissionDocumentRejectedErrorTarget() As String

    Public Property EInvoiceSubmissionDocumentRejectedErrorDetails() As String

    ''' <summary>
    ''' The submission, get-submission and cancel calls are each recorded with the same shape. Each
    ''' has a request date, user and body; a response date, user and body; an IsError flag preset to
    ''' "N"; and HTTP status, code, message, target and details strings.
    ''' </summary>
    Public Property EInvoiceSubmissionRequestDate() As Date?

    Public Property EInvoiceSubmissionRequestBy() As String

    Public Property EInvoiceSubmissionRequestBody() As String

    Public Property EInvoiceSubmissionResponseDate() As Date?

    Public Property EInvoiceSubmissionResponseBy() As String

    Public Property EInvoiceSubmissionResponseBody() As String

    Public Property EInvoiceSubmissionResponseIsError() As String = "N"

    Public Property EInvoiceSubmissionResponseErrorHttpStatusCode() As String

    Public Property EInvoiceSubmissionResponseErrorCode() As String

    Public Property EInvoiceSubmissionResponseErrorMessage() As String

    Public Property EInvoiceSubmissionResponseErrorTarget() As String

    Public Property EInvoiceSubmissionResponseErrorDetails() As String

    Public Property EInvoiceGetSubmissionRequestDate() As Date?

    Public Property EInvoiceGetSubmissionRequestBy() As String

    Public Property EInvoiceGetSubmissionRequestBody() As String

    Public Property EInvoiceGetSubmissionResponseDate() As Date?

    Public Property EInvoiceGetSubmissionResponseBy() As String

    Public Property EInvoiceGetSubmissionResponseBody() As String

    Public Property EInvoiceGetSubmissionResponseIsError() As String = "N"

    Public Property EInvoiceGetSubmissionResponseErrorHttpStatusCode() As String

    Public Property EInvoiceGetSubmissionResponseErrorCode() As String

    Public Property EInvoiceGetSubmissionResponseErrorMessage() As String

    Public Property EInvoiceGetSubmissionResponseErrorTarget() As String

    Public Property EInvoiceGetSubmissionResponseErrorDetails() As String

    Public Property EInvoiceGetSubmissionOutputSubmissionUUID() As String

    ''' <summary>
    ''' This Integer is 0 on a new instance and is stored as given. The output document fields below
    ''' are single values, so they hold one document's data whatever this count says.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentCount() As Integer = 0

    Public Property EInvoiceGetSubmissionOutputdatetimeReceived() As Date?

    Public Property EInvoiceGetSubmissionOutputOverallStatus() As String

    Public Property EInvoiceGetSubmissionOutputDocumentUUID() As String

    Public Property EInvoiceGetSubmissionOutputDocumentSubmissionUUID() As String

    Public Property EInvoiceGetSubmissionOutputDocumentLongID() As String

    Public Property EInvoiceGetSubmissionOutputDocumentInternalID() As String

    Public Property EInvoiceGetSubmissionOutputDocumentTypeName() As String

    Public Property EInvoiceGetSubmissionOutputDocumentTypeVersionName() As String

    Public Property EInvoiceGetSubmissionOutputDocumentIssuerTIN() As String

    Public Property EInvoiceGetSubmissionOutputDocumentIssuerName() As String

    Public Property EInvoiceGetSubmissionOutputDocumentReceiverID() As String

    Public Property EInvoiceGetSubmissionOutputDocumentReceiverName() As String

    Public Property EInvoiceGetSubmissionOutputDocumentdatetimeIssued() As Date?

    Public Property EInvoiceGetSubmissionOutputDocumentdatetimeReceived() As Date?

    Public Property EInvoiceGetSubmissionOutputDocumentdatetimeValidated() As Date?

    ''' <summary>
    ''' These totals from the get-submission output are kept apart from the document's own
    ''' EInvoiceTotal fields above, so writing one set does not overwrite the other.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentTotalSales() As Decimal = 0

    Public Property EInvoiceGetSubmissionOutputDocumentTotalDiscount() As Decimal = 0

    Public Property EInvoiceGetSubmissionOutputDocumentNetAmount() As Decimal = 0

    Public Property EInvoiceGetSubmissionOutputDocumentTotal() As Decimal = 0

    Public Property EInvoiceGetSubmissionOutputDocumentStatus() As String

    Public Property EInvoiceGetSubmissionOutputCanceldatetime() As Date?

    Public Property EInvoiceGetSubmissionOutputRejectRequestdatetime() As Date?

    Public Property EInvoiceGetSubmissionOutputDocumentStatusReason() As String

    Public Property EInvoiceGetSubmissionOutputDocumentCreatedByUserID() As String

    Public Property EInvoiceCancelRequestDate() As Date?

    Public Property EInvoiceCancelRequestBy() As String

    Public Property EInvoiceCancelRequestBody() As String

    Public Property EInvoiceCancelResponseDate() As Date?

    Public Property EInvoiceCancelResponseBy() As String

    Public Property EInvoiceCancelResponseBody() As String

    Public Property EInvoiceCancelResponseIsError() As String = "N"

    Public Property EInvoiceCancelResponseErrorHttpStatusCode() As String

    Public Property EInvoiceCancelResponseErrorCode() As String

    Public Property EInvoiceCancelResponseErrorMessage() As String

    Public Property EInvoiceCancelResponseErrorTarget() As String

    Public Property EInvoiceCancelResponseErrorDetails() As String

    ''' <summary>
    ''' This Integer starts at 0, and like Stamp no member of this class changes it. The process
    ''' name, user, start and end dates and log beside it are independent values.
    ''' </summary>
    Public Property EInvoiceProcessStamp() As Integer = 0

    Public Property EInvoiceProcessName() As String

    Public Property EInvoiceProcessBy() As String

    Public Property EInvoiceProcessStartDate() As Date?

    Public Property EInvoiceProcessEndDate() As Date?

    Public Property EInvoiceProcessLog() As String

    Public Property EInvoiceSEPSelfServiceUrl() As String

    ''' <summary>
    ''' The match type, document number and reference number are three independent strings with no
    ''' defaults.
    ''' </summary>
    Public Property EInvoiceMatchType() As String

    Public Property EInvoiceMatchDocumentNo() As String

    Public Property EInvoiceMatchReferenceNumber() As String

    ''' <summary>
    ''' The advance-cost amounts start at 0 like the other Decimals. The calculation method below
    ''' them is a plain string with no default, and nothing in this class applies it to these
    ''' amounts.
    ''' </summary>
    Public Property DocumentItemAdvanceCostAmount() As Decimal = 0

    Public Property DocumentItemLocalAdvanceCostAmount() As Decimal = 0

    Public Property AdvanceCostCalculationMethod() As String

End Class
End Namespace
