' Holds the header data of one supplier credit note as plain auto-properties: party and location
' identifiers, item and document totals in document and local currency, GST and discount-tax
' breakdowns, currency variance, SST flags, e-invoice registration, submission, status-query and
' cancellation records, and advance cost figures. The class has no methods, so it derives nothing.
' Every total, local amount and status must be filled in by whatever code populates it, and no
' property constrains another. The initialisers only fix a new instance's starting state: most
' decimals start at zero, the currency rate at one, and yes/no flags as the strings "Y" or "N".
Namespace EldeNix.DynaMod.Models
Public Class AcSupCreditNoteM

    ''' <summary>
    ''' Identifier, supplier, location, term and currency keys are strings with no initial value, so
    ''' a new instance carries Nothing in each until a caller assigns it.
    ''' </summary>
    Public Property AcSupCreditNoteMID As String
    Public Property AcSupplierID As String
    Public Property AcLocationID As String
    ''' <summary>
    ''' DocumentDate is a non-nullable Date, so an unassigned instance holds Date.MinValue rather
    ''' than Nothing, unlike CreateDate and EditDate below.
    ''' </summary>
    Public Property DocumentDate As Date
    Public Property AcTermID As String
    Public Property SupplierCreditNoteNumber As String
    ''' <summary>
    ''' Item totals are stored side by side with no arithmetic linking them. Gross, discount, tax
    ''' and total price can disagree if a caller updates one without the others.
    ''' </summary>
    Public Property DocumentItemGrossTotal As Decimal = 0
    Public Property DocumentItemDiscountTotal As Decimal = 0
    Public Property DocumentItemTaxTotal As Decimal = 0
    Public Property DocumentItemTotalPrice As Decimal = 0
    Public Property DocumentDiscountType As String
    Public Property DocumentDiscountAmount As Decimal = 0
    Public Property DocumentNetAmount As Decimal = 0
    ''' <summary>
    ''' DocumentCentBalance and DocumentFinalAmount are independent stored values. Nothing here adds
    ''' the cent balance to the net amount.
    ''' </summary>
    Public Property DocumentCentBalance As Decimal = 0
    Public Property DocumentFinalAmount As Decimal = 0
    Public Property AcCurrencyID As String
    ''' <summary>
    ''' CurrencyRate starts at 1 rather than 0, so a fresh instance never carries a rate that would
    ''' zero any amount multiplied by it or make a division by it fail.
    ''' </summary>
    Public Property CurrencyRate As Decimal = 1
    ''' <summary>
    ''' Local-currency totals are separate stored fields. The class does not recompute them from the
    ''' document amounts and CurrencyRate, so both sets must be kept in step by the caller.
    ''' </summary>
    Public Property DocumentLocalItemTaxTotal As Decimal = 0
    Public Property DocumentLocalItemTotalPrice As Decimal = 0
    Public Property DocumentLocalDiscountAmount As Decimal = 0
    Public Property DocumentLocalNetAmount As Decimal = 0
    Public Property DocumentLocalCentBalance As Decimal = 0
    Public Property DocumentLocalFinalAmount As Decimal = 0
    ''' <summary>
    ''' Applied and unapplied amounts start at zero and are not tied to the final amount by any code
    ''' in this class.
    ''' </summary>
    Public Property DocumentItemAppliedAmount As Decimal = 0
    Public Property DocumentUnappliedAmount As Decimal = 0
    Public Property RefDocumentNo As String
    Public Property DocumentRemark As String
    Public Property ExtraRemark1 As String
    Public Property ExtraRemark2 As String
    Public Property ExtraRemark3 As String
    Public Property ExtraRemark4 As String
    Public Property DocumentNote As String
    ''' <summary>
    ''' IsCancel is a string with no default, so an unset instance holds Nothing, which is not equal
    ''' to "N" in a string comparison.
    ''' </summary>
    Public Property IsCancel As String
    Public Property CreateBy As String
    ''' <summary>
    ''' The audit dates are nullable, so Nothing distinguishes a record never created or edited from
    ''' one with a real timestamp.
    ''' </summary>
    Public Property CreateDate As Date?
    Public Property EditBy As String
    Public Property EditDate As Date?
    ''' <summary>
    ''' Stamp is an integer starting at zero. This class never changes it; any counting or
    ''' comparison happens in the code that uses the model.
    ''' </summary>
    Public Property Stamp As Integer = 0
    Public Property ImportDeclarationNumber As String
    Public Property AcCompanyID As String


    'GST
    Public Property IsEnableGST As String = "N"
    ''' <summary>
    ''' The GST block repeats each item total in with-GST and without-GST forms, plus local-currency
    ''' copies. None are computed here, and all start at zero.
    ''' </summary>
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
    Public Property AccountNoTrade As String
    Public Property AcAccountDepartmentID As String
    Public Property AcAccountJobID As String
    Public Property AccountNoDiscount As String
    Public Property AccountNoTax As String
    ''' <summary>
    ''' Adjustment and system GST amounts are held apart from DocumentItemGSTAmount, and no property
    ''' adds them together.
    ''' </summary>
    Public Property DocumentItemGSTAdjustmentAmount As Decimal = 0
    Public Property DocumentItemLocalGSTAdjustmentAmount As Decimal = 0
    Public Property DocumentItemGSTSystemAmount As Decimal = 0
    Public Property DocumentItemLocalGSTSystemAmount As Decimal = 0


    ''' <summary>
    ''' The document-level discount has its own tax key, percent and amounts.
    ''' DocumentDiscountGSTPercent is stored, not applied, so changing it does not alter
    ''' DocumentDiscountGSTAmount.
    ''' </summary>
    Public Property AcTaxIDDocumentDiscount As String
    ''' <summary>
    ''' DocumentDiscountIsGSTInclusive has no default, unlike the "N"-initialised flags, so an unset
    ''' instance holds Nothing here.
    ''' </summary>
    Public Property DocumentDiscountIsGSTInclusive As String
    Public Property DocumentDiscountGSTPercent As Decimal = 0
    Public Property DocumentDiscountGSTAmount As Decimal = 0
    Public Property DocumentLocalDiscountGSTAmount As Decimal = 0
    Public Property DocumentDiscountAmountWithGST As Decimal = 0
    Public Property DocumentDiscountAmountWithoutGST As Decimal = 0
    Public Property DocumentLocalDiscountAmountWithGST As Decimal = 0
    Public Property DocumentLocalDiscountAmountWithoutGST As Decimal = 0
    Public Property DocumentTotalGSTAmount As Decimal = 0
    Public Property DocumentTotalLocalGSTAmount As Decimal = 0
    Public Property AccountNoGSTForDiscount As String

    ''' <summary>
    ''' IsDeferredGST also starts as Nothing. GSTDocumentDate is a non-nullable Date and defaults to
    ''' Date.MinValue when unassigned.
    ''' </summary>
    Public Property IsDeferredGST As String
    Public Property GSTDocumentDate As Date

    'Currency Variance
    Public Property DocumentItemCurrencyAppliedAmount As Decimal = 0
    Public Property DocumentUnappliedCurrencyAmount As Decimal = 0
    ''' <summary>
    ''' Gain, loss and the combined gain/loss amount are three independent values. The combined
    ''' figure is not derived from the other two.
    ''' </summary>
    Public Property DocumentItemExchangeGainAmount As Decimal = 0
    Public Property DocumentItemExchangeLossAmount As Decimal = 0
    Public Property DocumentItemExchangeGainLossAmount As Decimal = 0

    ''' <summary>
    ''' Purchase group and bad-debt account keys are plain strings with no initial value.
    ''' </summary>
    Public Property AcPurchaseGroupMID As String
    Public Property AccountNoTradeBadDebt As String


    'SST
    Public Property SSTExemptionCertNumber As String
    ''' <summary>
    ''' The SVT and SLT flags start as "N", so a new instance has both switched off until a caller
    ''' sets "Y".
    ''' </summary>
    Public Property IsEnableSVT As String = "N"
    Public Property IsEnableSLT As String = "N"


    'EInvoice
    Public Property IsEnableEInvoiceMYS As String = "N"
    ''' <summary>
    ''' The document flow key starts as the text "Not Applicable" rather than Nothing, so a fresh
    ''' instance already carries a non-empty value here.
    ''' </summary>
    Public Property AcEInvoiceDocumentFlowID As String = "Not Applicable"
    Public Property AcEInvoiceDocumentStatusID As String
    Public Property AcEInvoiceDocumentOverallStatusID As String
    ''' <summary>
    ''' Each eligibility window is a nullable From/To pair. Nothing on either side means that bound
    ''' is unset, and no code checks that From precedes To.
    ''' </summary>
    Public Property ConsolidatedEInvoiceEligibleSubmitDateFrom As Date?
    Public Property ConsolidatedEInvoiceEligibleSubmitDateTo As Date?
    Public Property ConsolidatedEInvoiceScheduledSubmitDate As Date?
    Public Property EInvoiceEligibleSubmitDateFrom As Date?
    Public Property EInvoiceEligibleSubmitDateTo As Date?
    Public Property EInvoiceEligibleScheduledSubmitDate As Date?
    Public Property EInvoiceEligibleRequestRejectDateFrom As Date?
    Public Property EInvoiceEligibleRequestRejectDateTo As Date?
    Public Property EInvoiceEligibleCancelDateFrom As Date?
    Public Property EInvoiceEligibleCancelDateTo As Date?
    ''' <summary>
    ''' IsConsolidatedEInvoice starts as "N". The consolidated document number is a separate string
    ''' with no default.
    ''' </summary>
    Public Property IsConsolidatedEInvoice As String = "N"
    Public Property EInvoiceDocumentNumber_Consolidated As String

    Public Property EInvoiceRegName_Supplier As String
    Public Property EInvoiceRegName_Buyer As String
    Public Property EInvoiceRegTIN_Supplier As String
    Public Property EInvoiceRegNumber_Supplier As String
    ''' <summary>
    ''' The supplier is assumed local ("Y") with registration type "BRN" on a new instance. RegType
    ''' is free text, not an enumeration.
    ''' </summary>
    Public Property EInvoiceSupplierIsMalaysian As String = "Y"
    ''' <summary>
    ''' One number field exists per registration type (NRIC, PASSPORT, BRN, ARMY) alongside
    ''' EInvoiceRegNumber_Supplier. This class does not copy between them, so a caller must choose
    ''' and fill the one matching the type.
    ''' </summary>
    Public Property EInvoiceSupplierRegType As String = "BRN"
    Public Property EInvoiceSupplierRegNumber_NRIC As String
    Public Property EInvoiceSupplierRegNumber_PASSPORT As String
    Public Property EInvoiceSupplierRegNumber_BRN As String
    Public Property EInvoiceSupplierRegNumber_ARMY As String
    Public Property EInvoiceRegSSTNumber_Supplier As String
    Public Property EInvoiceRegTourismTaxRegNumber_Supplier As String
    Public Property EInvoiceRegEmail_Supplier As String
    Public Property AcEInvoiceSupplierMSICID_Supplier As String
    Public Property EInvoiceRegBusinessActivityDescription_Supplier As String

    Public Property EInvoiceRegTIN_Buyer As String
    Public Property EInvoiceRegNumber_Buyer As String
    ''' <summary>
    ''' The buyer flags mirror the supplier defaults, "Y" and "BRN", with the same
    ''' one-field-per-type layout and no synchronisation.
    ''' </summary>
    Public Property EInvoiceBuyerIsMalaysian As String = "Y"
    Public Property EInvoiceBuyerRegType As String = "BRN"
    Public Property EInvoiceBuyerRegNumber_NRIC As String
    Public Property EInvoiceBuyerRegNumber_PASSPORT As String
    Public Property EInvoiceBuyerRegNumber_BRN As String
    Public Property EInvoiceBuyerRegNumber_ARMY As String
    Public Property EInvoiceRegSSTNumber_Buyer As String
    Public Property EInvoiceRegEmail_Buyer As String

    Public Property EInvoiceAddressLine0_Supplier As String
    Public Property EInvoiceAddressLine1_Supplier As String
    Public Property EInvoiceAddressLine2_Supplier As String
    Public Property EInvoiceAddressPostalZone_Supplier As String
    Public Property EInvoiceAddressCityName_Supplier As String
    Public Property AcEInvoiceAddressStateID_Supplier As String
    Public Property AcEInvoiceAddressCountryID_Supplier As String

    Public Property EInvoiceAddressLine0_Buyer As String
    Public Property EInvoiceAddressLine1_Buyer As String
    Public Property EInvoiceAddressLine2_Buyer As String
    Public Property EInvoiceAddressPostalZone_Buyer As String
    Public Property EInvoiceAddressCityName_Buyer As String
    Public Property AcEInvoiceAddressStateID_Buyer As String
    Public Property AcEInvoiceAddressCountryID_Buyer As String

    Public Property EInvoiceRegContactNumber_Supplier As String
    Public Property EInvoiceRegContactNumber_Buyer As String

    Public Property EInvoiceVersion As String
    Public Property AcEInvoiceDocumentTypeID As String
    Public Property EInvoiceDocumentNumber As String
    Public Property EInvoiceValidationUUID_Original As String
    Public Property EInvoiceCancelReason As String
    Public Property EInvoiceDate As Date?
    Public Property EInvoiceDateTime As Date?
    Public Property EInvoiceIssuerDigitalSignature As String
    Public Property AcEInvoiceCurrencyID As String
    ''' <summary>
    ''' EInvoiceCurrencyRate starts at 0, unlike CurrencyRate's 1, so an unset instance carries no
    ''' usable e-invoice rate. Any division by it would fail until it is assigned.
    ''' </summary>
    Public Property EInvoiceCurrencyRate As Decimal = 0
    Public Property AcEInvoiceBillingFrequencyID As String
    Public Property EInvoiceBillingPeriodStartDate As Date?
    Public Property EInvoiceBillingPeriodEndDate As Date?

    ''' <summary>
    ''' The document-level tax type key defaults to the string "06". The tax and taxable amounts
    ''' that follow are stored per that one type only.
    ''' </summary>
    Public Property AcEInvoiceItemTaxTypeID_Document As String = "06"
    Public Property EInvoiceDocumentTaxAmountPerTaxType As Decimal = 0
    Public Property EInvoiceDocumentTotalTaxableAmountPerTaxType As Decimal = 0
    Public Property EInvoiceDocumentTaxExemptionDetails As String
    Public Property EInvoiceDocumentAmountExemptedFromTax As Decimal = 0
    Public Property EInvoiceTotalExcludingTax As Decimal = 0
    Public Property EInvoiceTotalIncludingTax As Decimal = 0
    Public Property EInvoiceTotalNetAmount As Decimal = 0
    Public Property EInvoiceTotalDiscountValue As Decimal = 0
    Public Property EInvoiceTotalFeeChargeAmount As Decimal = 0
    Public Property EInvoiceTotalTaxAmount As Decimal = 0
    Public Property EInvoiceTotalPayableAmount As Decimal = 0
    Public Property EInvoiceRoundingAmount As Decimal = 0
    ''' <summary>
    ''' Payment mode, bank account and payment terms are free strings. Prepayment has an amount that
    ''' starts at zero plus a nullable date, date-time and reference.
    ''' </summary>
    Public Property AcEInvoicePaymentModeID As String
    Public Property EInvoiceSupplierBankAccountNumber As String
    Public Property EInvoicePaymentTerms As String
    Public Property EInvoicePrePaymentAmount As Decimal = 0
    Public Property EInvoicePrePaymentDate As Date?
    Public Property EInvoicePrePaymentDateTime As Date?
    Public Property EInvoicePrePaymentReferenceNumber As String
    Public Property EInvoiceBillReferenceNumber As String
    ''' <summary>
    ''' A new instance marks a shipping recipient as not applicable ("N") and billing as the same as
    ''' shipping ("Y"). The recipient fields below then stay Nothing until set.
    ''' </summary>
    Public Property EInvoiceIsShippingRecipientApplicable As String = "N"
    Public Property EInvoiceIsBillingSameAsShipping As String = "Y"

    Public Property EInvoiceShippingRecipientName As String
    Public Property EInvoiceShippingRecipientAddressLine0 As String
    Public Property EInvoiceShippingRecipientAddressLine1 As String
    Public Property EInvoiceShippingRecipientAddressLine2 As String
    Public Property EInvoiceShippingRecipientAddressPostalZone As String
    Public Property EInvoiceShippingRecipientAddressCityName As String
    Public Property AcEInvoiceAddressStateID_ShippingRecipient As String
    Public Property AcEInvoiceAddressCountryID_ShippingRecipient As String
    Public Property EInvoiceShippingRecipientTIN As String
    Public Property EInvoiceShippingRecipientRegNumber As String
    ''' <summary>
    ''' The shipping recipient defaults to local ("Y"). Unlike the supplier and buyer, its RegType
    ''' has no default and starts as Nothing.
    ''' </summary>
    Public Property EInvoiceShippingRecipientIsMalaysian As String = "Y"
    Public Property EInvoiceShippingRecipientRegType As String
    Public Property EInvoiceShippingRecipientRegNumber_NRIC As String
    Public Property EInvoiceShippingRecipientRegNumber_PASSPORT As String
    Public Property EInvoiceShippingRecipientRegNumber_BRN As String
    Public Property EInvoiceShippingRecipientRegNumber_ARMY As String

    ''' <summary>
    ''' Customs, incoterm and trade agreement references are free strings with no defaults or
    ''' validation.
    ''' </summary>
    Public Property EInvoiceCustomsFormReferenceNumber As String
    Public Property EInvoiceIncoterms As String
    Public Property EInvoiceFreeTradeAgreement As String
    Public Property EInvoiceAuthorisationNumberForCertifiedExporter As String
    Public Property EInvoiceCustomsFormNo2ReferenceNumber As String

    ''' <summary>
    ''' Additional discount and fee amounts start at zero and are not folded into the e-invoice
    ''' totals above by any code here.
    ''' </summary>
    Public Property EInvoiceAdditionalDiscountAmount As Decimal = 0
    Public Property EInvoiceAdditionalFeeAmount As Decimal = 0
    ''' <summary>
    ''' The other-charges flag starts as "N". Its amount and reason are stored regardless of the
    ''' flag, with nothing clearing them when it is "N".
    ''' </summary>
    Public Property EInvoiceOtherChargesIsEnabled As String = "N"
    Public Property EInvoiceOtherChargesAmount As Decimal = 0
    Public Property EInvoiceOtherChargesReason As String

    ''' <summary>
    ''' Submission and validation identifiers and the validation link are stored as received. The
    ''' document-level rejection fields below start with IsRejected "N".
    ''' </summary>
    Public Property EInvoiceSubmissionUUID As String
    Public Property EInvoiceValidationUUID As String
    Public Property EInvoiceValidationDateTime As Date?
    Public Property EInvoiceValidationDate As Date?
    Public Property EInvoiceValidationLink As String
    Public Property EInvoiceSubmissionDocumentUUID As String
    Public Property EInvoiceSubmissionDocumentInvoiceCodeNumber As String
    Public Property EInvoiceSubmissionDocumentIsRejected As String = "N"
    Public Property EInvoiceSubmissionDocumentRejectedErrorCode As String
    Public Property EInvoiceSubmissionDocumentRejectedErrorMessage As String
    Public Property EInvoiceSubmissionDocumentRejectedErrorTarget As String
    Public Property EInvoiceSubmissionDocumentRejectedErrorDetails As String

    ''' <summary>
    ''' Each service exchange keeps the request date, user and raw body with the matching response
    ''' date, user and raw body as strings, so the full payloads can be kept with the document.
    ''' </summary>
    Public Property EInvoiceSubmissionRequestDate As Date?
    Public Property EInvoiceSubmissionRequestBy As String
    Public Property EInvoiceSubmissionRequestBody As String
    Public Property EInvoiceSubmissionResponseDate As Date?
    Public Property EInvoiceSubmissionResponseBy As String
    Public Property EInvoiceSubmissionResponseBody As String

    ''' <summary>
    ''' The error flag starts as "N". The HTTP status code is held as a string rather than a number,
    ''' together with code, message, target and details text.
    ''' </summary>
    Public Property EInvoiceSubmissionResponseIsError As String = "N"
    Public Property EInvoiceSubmissionResponseErrorHttpStatusCode As String
    Public Property EInvoiceSubmissionResponseErrorCode As String
    Public Property EInvoiceSubmissionResponseErrorMessage As String
    Public Property EInvoiceSubmissionResponseErrorTarget As String
    Public Property EInvoiceSubmissionResponseErrorDetails As String

    ''' <summary>
    ''' The status-query exchange repeats the submission layout: request, response, an error flag
    ''' starting at "N", and error detail strings.
    ''' </summary>
    Public Property EInvoiceGetSubmissionRequestDate As Date?
    Public Property EInvoiceGetSubmissionRequestBy As String
    Public Property EInvoiceGetSubmissionRequestBody As String
    Public Property EInvoiceGetSubmissionResponseDate As Date?
    Public Property EInvoiceGetSubmissionResponseBy As String
    Public Property EInvoiceGetSubmissionResponseBody As String
    Public Property EInvoiceGetSubmissionResponseIsError As String = "N"
    Public Property EInvoiceGetSubmissionResponseErrorHttpStatusCode As String
    Public Property EInvoiceGetSubmissionResponseErrorCode As String
    Public Property EInvoiceGetSubmissionResponseErrorMessage As String
    Public Property EInvoiceGetSubmissionResponseErrorTarget As String
    Public Property EInvoiceGetSubmissionResponseErrorDetails As String

    Public Property EInvoiceGetSubmissionOutputSubmissionUUID As String
    ''' <summary>
    ''' The output document count is an integer starting at zero. Nothing here checks it against the
    ''' single set of document fields that follows.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentCount As Integer = 0
    Public Property EInvoiceGetSubmissionOutputDateTimeReceived As Date?
    Public Property EInvoiceGetSubmissionOutputOverallStatus As String

    ''' <summary>
    ''' The output document fields describe one document. Monetary totals start at zero, and the
    ''' timestamps are nullable so an unanswered query leaves them as Nothing.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentUUID As String
    Public Property EInvoiceGetSubmissionOutputDocumentSubmissionUUID As String
    Public Property EInvoiceGetSubmissionOutputDocumentLongID As String
    Public Property EInvoiceGetSubmissionOutputDocumentInternalID As String
    Public Property EInvoiceGetSubmissionOutputDocumentTypeName As String
    Public Property EInvoiceGetSubmissionOutputDocumentTypeVersionName As String
    Public Property EInvoiceGetSubmissionOutputDocumentIssuerTIN As String
    Public Property EInvoiceGetSubmissionOutputDocumentIssuerName As String
    Public Property EInvoiceGetSubmissionOutputDocumentReceiverID As String
    Public Property EInvoiceGetSubmissionOutputDocumentReceiverName As String
    Public Property EInvoiceGetSubmissionOutputDocumentDateTimeIssued As Date?
    Public Property EInvoiceGetSubmissionOutputDocumentDateTimeReceived As Date?
    Public Property EInvoiceGetSubmissionOutputDocumentDateTimeValidated As Date?
    Public Property EInvoiceGetSubmissionOutputDocumentTotalSales As Decimal = 0
    Public Property EInvoiceGetSubmissionOutputDocumentTotalDiscount As Decimal = 0
    Public Property EInvoiceGetSubmissionOutputDocumentNetAmount As Decimal = 0
    Public Property EInvoiceGetSubmissionOutputDocumentTotal As Decimal = 0
    Public Property EInvoiceGetSubmissionOutputDocumentStatus As String
    ''' <summary>
    ''' Cancel and reject-request times are nullable and independent of EInvoiceCancelRequestDate
    ''' below.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputCancelDateTime As Date?
    Public Property EInvoiceGetSubmissionOutputRejectRequestDateTime As Date?
    Public Property EInvoiceGetSubmissionOutputDocumentStatusReason As String
    Public Property EInvoiceGetSubmissionOutputDocumentCreatedByUserID As String


    ''' <summary>
    ''' The cancellation exchange follows the same request, response and error pattern as the other
    ''' two exchanges.
    ''' </summary>
    Public Property EInvoiceCancelRequestDate As Date?
    Public Property EInvoiceCancelRequestBy As String
    Public Property EInvoiceCancelRequestBody As String
    Public Property EInvoiceCancelResponseDate As Date?
    Public Property EInvoiceCancelResponseBy As String
    Public Property EInvoiceCancelResponseBody As String
    ''' <summary>
    ''' EInvoiceCancelResponseIsError starts as "N", like the other response error flags.
    ''' </summary>
    Public Property EInvoiceCancelResponseIsError As String = "N"
    Public Property EInvoiceCancelResponseErrorHttpStatusCode As String
    Public Property EInvoiceCancelResponseErrorCode As String
    Public Property EInvoiceCancelResponseErrorMessage As String
    Public Property EInvoiceCancelResponseErrorTarget As String
    Public Property EInvoiceCancelResponseErrorDetails As String

    ''' <summary>
    ''' The process stamp starts at zero and is kept with a process name, user, nullable start and
    ''' end dates and a free-text log. This class never advances the stamp or fills the log.
    ''' </summary>
    Public Property EInvoiceProcessStamp As Integer = 0
    Public Property EInvoiceProcessName As String
    Public Property EInvoiceProcessBy As String
    Public Property EInvoiceProcessStartDate As Date?
    Public Property EInvoiceProcessEndDate As Date?
    Public Property EInvoiceProcessLog As String

    ''' <summary>
    ''' The self-service URL and the three match fields are plain strings with no defaults or format
    ''' checks.
    ''' </summary>
    Public Property EInvoiceSEPSelfServiceUrl As String
    Public Property EInvoiceMatchType As String
    Public Property EInvoiceMatchDocumentNo As String
    Public Property EInvoiceMatchReferenceNumber As String

    'Advance Cost
    Public Property DocumentItemAdvanceCostAmount As Decimal = 0
    Public Property DocumentItemLocalAdvanceCostAmount As Decimal = 0
    ''' <summary>
    ''' AdvanceCostCalculationMethod is free text with no default, so an unset instance holds
    ''' Nothing.
    ''' </summary>
    Public Property AdvanceCostCalculationMethod As String


End Class
End Namespace
