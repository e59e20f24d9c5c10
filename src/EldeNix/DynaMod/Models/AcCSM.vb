' Holds one sales document's header as a flat set of auto-implemented properties: identifiers,
' payment and tax amounts, ledger account numbers, ship-to details, and a large block of e-invoice
' data. The e-invoice block covers supplier, buyer and shipping-recipient registration, totals,
' and the request and response records of submission, status lookup, cancellation, processing and
' matching. No method reads or writes these values, so every relation between them is kept by the
' code that fills the object, such as how the amounts add up or which registration number goes
' with which type. Initializers set the starting state of each new instance: amounts and counts at
' zero, yes/no flags as one-letter strings, a few code fields preset, and every other string and
' date left as Nothing.
Namespace EldeNix.DynaMod.Models

    ''' <summary>
    ''' The class has no constructor logic, validation or Equals override, so two instances compare
    ''' equal only by reference, and copying or persisting one is done elsewhere.
    ''' </summary>
    Public Class AcCSM

        'Document
        Public Property DocumentNo As String
        ''' <summary>
        ''' The Ac-prefixed ID properties have no initializer, so they start as Nothing rather than
        ''' an empty string; calling a String method such as Trim on one that was never assigned
        ''' throws NullReferenceException.
        ''' </summary>
        Public Property AcCompanyID As String
        Public Property AcLocationID As String
        Public Property AcTerminalID As String
        Public Property AcCustomerID As String
        Public Property AcSalesmanID As String
        ''' <summary>
        ''' DocumentDate and DocumentTime are separate nullable Date values, so the date and the
        ''' time of day can be set independently; HasValue tells an unset value apart from a real
        ''' Date.MinValue.
        ''' </summary>
        Public Property DocumentDate As Date?
        Public Property DocumentTime As Date?
        ''' <summary>
        ''' Every new instance starts with the single letter "O" as its status; any string is
        ''' accepted afterwards, so the set of allowed status codes is defined by callers.
        ''' </summary>
        Public Property DocumentStatus As String = "O"
        Public Property AcPersonalID As String
        Public Property DocumentRemark As String
        Public Property TableNo As String
        ''' <summary>
        ''' PaxCount is a plain Integer starting at zero, so an unrecorded count cannot be told
        ''' apart from a recorded zero.
        ''' </summary>
        Public Property PaxCount As Integer = 0
        ''' <summary>
        ''' Each amount is a Decimal starting at zero, which keeps cent values exact in sums.
        ''' Nothing here computes AmountNet, AmountFinal or the GST totals from the other amounts,
        ''' so after one amount changes, the dependent totals stay as they were until recalculated
        ''' outside this class.
        ''' </summary>
        Public Property AmountCash As Decimal = 0.0
        Public Property AmountCard As Decimal = 0.0
        Public Property AmountOther As Decimal = 0.0
        Public Property AmountChange As Decimal = 0.0
        Public Property AmountGross As Decimal = 0.0
        Public Property AmountDiscount As Decimal = 0.0
        Public Property AmountGovernmentTax As Decimal = 0.0
        Public Property AmountServiceCharge As Decimal = 0.0
        Public Property AmountBankCharge As Decimal = 0.0
        Public Property AmountCentBalance As Decimal = 0.0
        Public Property AmountNet As Decimal = 0.0
        Public Property AcDiscountCode As String
        Public Property DiscountReason As String
        Public Property RefundReceiptNo As String
        Public Property CreateBy As String
        Public Property CreateDate As Date?
        Public Property EditBy As String
        Public Property EditDate As Date?
        ''' <summary>
        ''' Stamp starts at zero and nothing here increments or compares it; any use of it as a
        ''' counter happens outside this class.
        ''' </summary>
        Public Property Stamp As Integer = 0
        Public Property AmountFinal As Decimal = 0.0
        ''' <summary>
        ''' Flags are strings rather than Booleans, with "Y" or "N" as their defaults, so tests must
        ''' compare text. Any other value, including Nothing or lower case, passes through
        ''' unchecked. Deposit, GST, compound service-charge tax, full tax invoice and cent rounding
        ''' all start as "N".
        ''' </summary>
        Public Property IsDepositTransaction As String = "N"
        Public Property IsEnableGST As String = "N"
        Public Property AmountGST As Decimal = 0.0
        Public Property AmountLocalGST As Decimal = 0.0
        Public Property AmountGSTExclusive As Decimal = 0.0
        Public Property AmountLocalGSTExclusive As Decimal = 0.0
        Public Property AcTaxIDServiceCharge As String
        ''' <summary>
        ''' Setting this flag does not change any of the three service-charge GST amounts below;
        ''' they are independent stored figures.
        ''' </summary>
        Public Property IsServiceChargeCompoundTax As String = "N"
        Public Property AmountServiceChargeGSTAmount As Decimal = 0.0
        Public Property AmountServiceChargeWithGSTAmount As Decimal = 0.0
        Public Property AmountServiceChargeWithoutGSTAmount As Decimal = 0.0
        Public Property AcCountryID As String
        Public Property AmountItemAmountTotal As Decimal = 0.0
        Public Property AmountItemDiscountTotal As Decimal = 0.0
        Public Property AmountGSTTotal As Decimal = 0.0
        Public Property AmountOtherBalance As Decimal = 0.0
        Public Property AcAccountDepartmentID As String
        Public Property AcAccountJobID As String
        ''' <summary>
        ''' Each AccountNo field holds one account number string for the amount kind named in its
        ''' suffix. All of them start as Nothing, so code that reads one must handle the unassigned
        ''' case.
        ''' </summary>
        Public Property AccountNoBankCharge As String
        Public Property AccountNoServiceCharge As String
        Public Property AccountNoDiscount As String
        Public Property AccountNoTax As String
        Public Property AccountNoRoundCent As String
        Public Property AccountNoOtherBalance As String
        Public Property AccountNoSalesCashCollect As String
        Public Property AccountNoServiceChargeGST As String
        Public Property IsGSTFullTaxInv As String = "N"
        ''' <summary>
        ''' The ship-to fields are free text and start as Nothing. They are separate from the
        ''' e-invoice shipping-recipient fields further down, and nothing copies one set into the
        ''' other.
        ''' </summary>
        Public Property ShipToRemark As String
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
        Public Property IsRoundCent As String = "N"
        Public Property ExportDeclarationNumber As String
        Public Property AcDocumentChannelID As String
        Public Property AcDocumentChannelOrderID As String
        ''' <summary>
        ''' The SVT, SLT and e-invoice switches start as "N" like the other flags, so a new document
        ''' reads as not enabled for them until a caller stores "Y".
        ''' </summary>
        Public Property IsEnableSVT As String = "N"
        Public Property IsEnableSLT As String = "N"
        Public Property SSTExemptionCertNumber As String
        Public Property AcShippingMethodID As String
        Public Property IsEnableEInvoiceMYS As String = "N"
        ''' <summary>
        ''' The document flow ID is the only e-invoice ID with a readable text default, "Not
        ''' Applicable", so unlike the others it is never Nothing on a fresh instance.
        ''' </summary>
        Public Property AcEInvoiceDocumentFlowID As String = "Not Applicable"
        Public Property AcEInvoiceDocumentStatusID As String
        Public Property AcEInvoiceDocumentOverallStatusID As String
        ''' <summary>
        ''' These From and To pairs are independent nullable dates. Nothing checks that a From value
        ''' precedes its To value, or that a scheduled date falls between them.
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

        '20240911
        Public Property IsConsolidatedEInvoice As String = "N"
        ''' <summary>
        ''' This number sits beside IsConsolidatedEInvoice, which starts as "N"; no code here keeps
        ''' the two in step.
        ''' </summary>
        Public Property EInvoiceDocumentNumber_Consolidated As String

        Public Property EInvoiceRegName_Supplier As String
        Public Property EInvoiceRegName_Buyer As String

        Public Property EInvoiceRegTIN_Supplier As String
        ''' <summary>
        ''' The combined registration number sits beside four per-type fields, one for each value
        ''' listed for the registration type. The class neither copies between them nor clears the
        ''' unused ones, so the combined field and the field matching the type are kept consistent
        ''' by callers.
        ''' </summary>
        Public Property EInvoiceRegNumber_Supplier As String ' same as EInvoiceRegNumber Include Alphabet
        ''' <summary>
        ''' On a new instance the supplier is marked Malaysian ("Y") with type "BRN", so a party of
        ''' another kind needs both values overwritten.
        ''' </summary>
        Public Property EInvoiceSupplierIsMalaysian As String = "Y"
        Public Property EInvoiceSupplierRegType As String = "BRN" 'NRIC | PASSPORT | BRN | ARMY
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
        Public Property EInvoiceRegNumber_Buyer As String 'same as EInvoiceRegNumber Include Alphabet
        ''' <summary>
        ''' The buyer defaults mirror the supplier's: "Y" and "BRN".
        ''' </summary>
        Public Property EInvoiceBuyerIsMalaysian As String = "Y"
        Public Property EInvoiceBuyerRegType As String = "BRN" 'NRIC | PASSPORT | BRN | ARMY
        Public Property EInvoiceBuyerRegNumber_NRIC As String
        Public Property EInvoiceBuyerRegNumber_PASSPORT As String
        Public Property EInvoiceBuyerRegNumber_BRN As String
        Public Property EInvoiceBuyerRegNumber_ARMY As String
        Public Property EInvoiceRegSSTNumber_Buyer As String
        Public Property EInvoiceRegEmail_Buyer As String

        ''' <summary>
        ''' The trailing comments give the unsuffixed name each supplier address field corresponds
        ''' to. The buyer and shipping-recipient blocks repeat the layout with their own suffix,
        ''' holding state and country as separate ID strings.
        ''' </summary>
        Public Property EInvoiceAddressLine0_Supplier As String            ' EInvoiceAddressLine0
        Public Property EInvoiceAddressLine1_Supplier As String            ' EInvoiceAddressLine1
        Public Property EInvoiceAddressLine2_Supplier As String              ' EInvoiceAddressLine2
        Public Property EInvoiceAddressPostalZone_Supplier As String      ' EInvoiceAddressPostalZone
        Public Property EInvoiceAddressCityName_Supplier As String        ' EInvoiceAddressCityName
        Public Property AcEInvoiceAddressStateID_Supplier As String         '' EInvoiceAddressStateID
        Public Property AcEInvoiceAddressCountryID_Supplier As String

        Public Property EInvoiceAddressLine0_Buyer As String
        Public Property EInvoiceAddressLine1_Buyer As String
        Public Property EInvoiceAddressLine2_Buyer As String
        Public Property EInvoiceAddressPostalZone_Buyer As String
        Public Property EInvoiceAddressCityName_Buyer As String
        Public Property AcEInvoiceAddressStateID_Buyer As String
        Public Property AcEInvoiceAddressCountryID_Buyer As String

        Public Property EInvoiceRegContactNumber_Supplier As String            ' EInvoiceContactNumber
        Public Property EInvoiceRegContactNumber_Buyer As String

        Public Property EInvoiceVersion As String
        Public Property AcEInvoiceDocumentTypeID As String
        Public Property EInvoiceDocumentNumber As String
        ''' <summary>
        ''' This UUID is kept apart from EInvoiceValidationUUID further down, and the class never
        ''' links or copies one to the other.
        ''' </summary>
        Public Property EInvoiceValidationUUID_Original As String
        Public Property EInvoiceCancelReason As String
        ''' <summary>
        ''' The date-only and full date-time values here are separate properties, as are the
        ''' validation and pre-payment pairs below, so they can disagree if only one of them is
        ''' updated.
        ''' </summary>
        Public Property EInvoiceDate As Date?
        Public Property EInvoiceDateTime As Date?
        Public Property EInvoiceIssuerDigitalSignature As String
        Public Property AcEInvoiceCurrencyID As String
        ''' <summary>
        ''' The currency rate starts at zero rather than one. Multiplying by it before it is set
        ''' gives 0 (100 × 0 = 0), and dividing a Decimal by it throws DivideByZeroException.
        ''' </summary>
        Public Property EInvoiceCurrencyRate As Decimal = 0.0
        Public Property AcEInvoiceBillingFrequencyID As String
        Public Property EInvoiceBillingPeriodStartDate As Date?
        Public Property EInvoiceBillingPeriodEndDate As Date?
        ''' <summary>
        ''' The tax amount, taxable amount and exempted amount beside this preset code start at
        ''' zero. They are derived neither from each other nor from any item lines.
        ''' </summary>
        Public Property AcEInvoiceItemTaxTypeID_Document As String = "06" 'Document level tax
        Public Property EInvoiceDocumentTaxAmountPerTaxType As Decimal = 0.0
        Public Property EInvoiceDocumentTotalTaxableAmountPerTaxType As Decimal = 0.0
        Public Property EInvoiceDocumentTaxExemptionDetails As String
        Public Property EInvoiceDocumentAmountExemptedFromTax As Decimal = 0.0
        ''' <summary>
        ''' The e-invoice totals are stored, not computed. For example, setting
        ''' EInvoiceTotalExcludingTax to 100 and EInvoiceTotalTaxAmount to 6 leaves
        ''' EInvoiceTotalIncludingTax and EInvoiceTotalPayableAmount at 0 until a caller sets them.
        ''' </summary>
        Public Property EInvoiceTotalExcludingTax As Decimal = 0.0
        Public Property EInvoiceTotalIncludingTax As Decimal = 0.0
        Public Property EInvoiceTotalNetAmount As Decimal = 0.0
        Public Property EInvoiceTotalDiscountValue As Decimal = 0.0
        Public Property EInvoiceTotalFeeChargeAmount As Decimal = 0.0
        Public Property EInvoiceTotalTaxAmount As Decimal = 0.0
        Public Property EInvoiceTotalPayableAmount As Decimal = 0.0
        Public Property EInvoiceRoundingAmount As Decimal = 0.0

        Public Property AcEInvoicePaymentModeID As String
        Public Property EInvoiceSupplierBankAccountNumber As String
        Public Property EInvoicePaymentTerms As String
        Public Property EInvoicePrePaymentAmount As Decimal = 0.0
        Public Property EInvoicePrePaymentDate As Date?
        Public Property EInvoicePrePaymentDateTime As Date?
        Public Property EInvoicePrePaymentReferenceNumber As String
        Public Property EInvoiceBillReferenceNumber As String
        ''' <summary>
        ''' A new document starts with the shipping recipient marked not applicable ("N") and
        ''' billing marked as the same as shipping ("Y").
        ''' </summary>
        Public Property EInvoiceIsShippingRecipientApplicable As String = "N"
        Public Property EInvoiceIsBillingSameAsShipping As String = "Y"
        Public Property EInvoiceShippingRecipientName As String
        Public Property EInvoiceShippingRecipientAddressLine0 As String      '  EInvoiceShippingRecipientAddressLine0
        Public Property EInvoiceShippingRecipientAddressLine1 As String      ' EInvoiceShippingRecipientAddressLine1
        Public Property EInvoiceShippingRecipientAddressLine2 As String       ' EInvoiceShippingRecipientAddressLine2
        Public Property EInvoiceShippingRecipientAddressPostalZone As String      '  EInvoiceShippingRecipientAddressPostalZone
        Public Property EInvoiceShippingRecipientAddressCityName As String       '  EInvoiceShippingRecipientAddressCityName
        Public Property AcEInvoiceAddressStateID_ShippingRecipient As String
        Public Property AcEInvoiceAddressCountryID_ShippingRecipient As String
        Public Property EInvoiceShippingRecipientTIN As String       ' EInvoiceShippingRecipientRegTin
        Public Property EInvoiceShippingRecipientRegNumber As String    'EInvoiceShippingRecipientRegNumber
        Public Property EInvoiceShippingRecipientIsMalaysian As String = "Y"
        ''' <summary>
        ''' Unlike the supplier and buyer types, this registration type has no default. It is
        ''' Nothing on a new instance even though the IsMalaysian flag above already reads "Y".
        ''' </summary>
        Public Property EInvoiceShippingRecipientRegType As String    'EInvoiceShippingRecipientRegType NRIC, PASSPORT, BRN, ARMY
        Public Property EInvoiceShippingRecipientRegNumber_NRIC As String
        Public Property EInvoiceShippingRecipientRegNumber_PASSPORT As String
        Public Property EInvoiceShippingRecipientRegNumber_BRN As String
        Public Property EInvoiceShippingRecipientRegNumber_ARMY As String
        Public Property EInvoiceCustomsFormReferenceNumber As String     '' EInvoiceCustomsFormReferenceNumber
        Public Property EInvoiceIncoterms As String
        Public Property EInvoiceFreeTradeAgreement As String
        Public Property EInvoiceAuthorisationNumberForCertifiedExporter As String    '' EInvoiceAuthorisationNumberForCertifiedExporter
        Public Property EInvoiceCustomsFormNo2ReferenceNumber As String      '' EInvoiceCustomsFormNo2ReferenceNumber
        ''' <summary>
        ''' The additional discount, additional fee and other charges start at zero. Setting
        ''' EInvoiceOtherChargesAmount does not switch EInvoiceOtherChargesIsEnabled from its "N"
        ''' default.
        ''' </summary>
        Public Property EInvoiceAdditionalDiscountAmount As Decimal = 0.0       '' AdditionalDiscount
        Public Property EInvoiceAdditionalFeeAmount As Decimal = 0.0        '' AdditionalFee
        Public Property EInvoiceOtherChargesIsEnabled As String = "N"
        Public Property EInvoiceOtherChargesAmount As Decimal = 0.0
        Public Property EInvoiceOtherChargesReason As String
        ''' <summary>
        ''' The submission UUID, validation UUID, validation times and link all start as Nothing and
        ''' are plain strings or dates, with no format check.
        ''' </summary>
        Public Property EInvoiceSubmissionUUID As String
        Public Property EInvoiceValidationUUID As String
        Public Property EInvoiceValidationDateTime As Date?
        Public Property EInvoiceValidationDate As Date?
        Public Property EInvoiceValidationLink As String

        'EInvoiceSubmissionDocumentRejectedError
        Public Property EInvoiceSubmissionDocumentUUID As String
        ''' <summary>
        ''' These hold the rejection details for one submitted document. IsRejected starts as "N",
        ''' and the code, message, target and details strings stay Nothing until assigned.
        ''' </summary>
        Public Property EInvoiceSubmissionDocumentInvoiceCodeNumber As String
        Public Property EInvoiceSubmissionDocumentIsRejected As String = "N"
        Public Property EInvoiceSubmissionDocumentRejectedErrorCode As String
        Public Property EInvoiceSubmissionDocumentRejectedErrorMessage As String
        Public Property EInvoiceSubmissionDocumentRejectedErrorTarget As String
        Public Property EInvoiceSubmissionDocumentRejectedErrorDetails As String
        'EInvoiceSubmissionError
        Public Property EInvoiceSubmissionRequestDate As Date?
        ''' <summary>
        ''' Each exchange group here (submission, get-submission, cancel) has the same shape:
        ''' request date, by and body; response date, by and body; an IsError flag starting at "N";
        ''' then the HTTP status code and the error strings. The status code is text, so a numeric
        ''' comparison needs a parse first.
        ''' </summary>
        Public Property EInvoiceSubmissionRequestBy As String
        Public Property EInvoiceSubmissionRequestBody As String
        Public Property EInvoiceSubmissionResponseDate As Date?
        Public Property EInvoiceSubmissionResponseBy As String
        Public Property EInvoiceSubmissionResponseBody As String
        Public Property EInvoiceSubmissionResponseIsError As String = "N"
        Public Property EInvoiceSubmissionResponseErrorHttpStatusCode As String
        Public Property EInvoiceSubmissionResponseErrorCode As String
        Public Property EInvoiceSubmissionResponseErrorMessage As String
        Public Property EInvoiceSubmissionResponseErrorTarget As String
        Public Property EInvoiceSubmissionResponseErrorDetails As String

        'EInvoiceGetSubmissionError
        Public Property EInvoiceGetSubmissionRequestDate As Date?
        ''' <summary>
        ''' These have the same layout as the submission group but are separate properties, so
        ''' recording a lookup's response leaves the submission's response fields untouched.
        ''' </summary>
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

        'EInvoiceGetSubmissionOutput
        Public Property EInvoiceGetSubmissionOutputSubmissionUUID As String
        ''' <summary>
        ''' The count starts at zero, so a lookup that has not run cannot be told apart from one
        ''' that reported no documents; the received time and the overall status stay Nothing until
        ''' assigned.
        ''' </summary>
        Public Property EInvoiceGetSubmissionOutputDocumentCount As Integer = 0
        Public Property EInvoiceGetSubmissionOutputDateTimeReceived As Date?
        Public Property EInvoiceGetSubmissionOutputOverallStatus As String
        'EInvoiceGetSubmissionOutputDocumentSummary
        Public Property EInvoiceGetSubmissionOutputDocumentUUID As String
        ''' <summary>
        ''' The summary fields hold one document's values, not a list, while the Integer count above
        ''' can exceed one.
        ''' </summary>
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
        ''' <summary>
        ''' The summary amounts start at zero and are independent of the EInvoiceTotal fields above;
        ''' nothing compares or copies between the two sets.
        ''' </summary>
        Public Property EInvoiceGetSubmissionOutputDocumentTotalSales As Decimal = 0.0
        Public Property EInvoiceGetSubmissionOutputDocumentTotalDiscount As Decimal = 0.0
        Public Property EInvoiceGetSubmissionOutputDocumentNetAmount As Decimal = 0.0
        Public Property EInvoiceGetSubmissionOutputDocumentTotal As Decimal = 0.0
        Public Property EInvoiceGetSubmissionOutputDocumentStatus As String
        Public Property EInvoiceGetSubmissionOutputCancelDateTime As Date?
        Public Property EInvoiceGetSubmissionOutputRejectRequestDateTime As Date?
        Public Property EInvoiceGetSubmissionOutputDocumentStatusReason As String
        Public Property EInvoiceGetSubmissionOutputDocumentCreatedByUserID As String

        'EInvoiceCancelError
        Public Property EInvoiceCancelRequestDate As Date?
        ''' <summary>
        ''' This cancel group is laid out like the submission group. EInvoiceCancelReason, declared
        ''' earlier, is a separate field that none of these properties fill.
        ''' </summary>
        Public Property EInvoiceCancelRequestBy As String
        Public Property EInvoiceCancelRequestBody As String
        Public Property EInvoiceCancelResponseDate As Date?
        Public Property EInvoiceCancelResponseBy As String
        Public Property EInvoiceCancelResponseBody As String
        Public Property EInvoiceCancelResponseIsError As String = "N"
        Public Property EInvoiceCancelResponseErrorHttpStatusCode As String
        Public Property EInvoiceCancelResponseErrorCode As String
        Public Property EInvoiceCancelResponseErrorMessage As String
        Public Property EInvoiceCancelResponseErrorTarget As String
        Public Property EInvoiceCancelResponseErrorDetails As String

        'EInvoiceProcess
        Public Property EInvoiceProcessStamp As Integer = 0
        ''' <summary>
        ''' These record a named run: who ran it, its start and end dates, and a free-text log.
        ''' EInvoiceProcessStamp starts at zero and is independent of the document's Stamp.
        ''' </summary>
        Public Property EInvoiceProcessName As String
        Public Property EInvoiceProcessBy As String
        Public Property EInvoiceProcessStartDate As Date?
        Public Property EInvoiceProcessEndDate As Date?
        Public Property EInvoiceProcessLog As String
        Public Property EInvoiceSEPSelfServiceUrl As String

        ' EInvoiceMatch
        Public Property EInvoiceMatchType As String
        ''' <summary>
        ''' The match type, document number and reference number are free strings starting as
        ''' Nothing, with no link to DocumentNo or to any reference field above.
        ''' </summary>
        Public Property EInvoiceMatchDocumentNo As String
        Public Property EInvoiceMatchReferenceNumber As String

    End Class


#Region "ResponseError"

#End Region

#Region "EInvoiceSubmission"


#End Region

#Region "EInvoiceGetRejectRequest"
#End Region

#Region "EInvoiceGetSubmission"

#End Region

#Region "EInvoiceCancel"

#End Region

#Region "EInvoiceProcess"

#End Region

#Region "EInvoiceMatch"

#End Region

End Namespace
