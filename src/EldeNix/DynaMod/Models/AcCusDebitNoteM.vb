' Carries the header values of one customer debit note: customer, currency, document totals, tax
' switches, shipping details and a large e-invoice block. That block holds supplier and buyer
' registration details, tax and payable totals, and the request and response records of
' submission, status query and cancellation calls. All defaults come from property initializers,
' so a new object starts with zeroed amounts, CurrencyRate 1, most yes/no flags at "N" and a few
' at "Y", and properties without an initializer stay Nothing. Its lines are AcCusDebitNoteD
' objects that share the AcCusDebitNoteMID name, but this class neither holds nor sums them, so
' each header total has to be assigned by the caller.
Namespace EldeNix.DynaMod.Models

''' <summary>
''' Customer debit note header, in the shape of AcCusInvoiceM.
''' Plain data holder with no logic of its own. Yes/no flags are String fields defaulted to "Y" or
''' "N" instead of Boolean. Under the default Option Compare Binary, a check against "Y" will not
''' match "y" or a padded value.
''' </summary>
Public Class AcCusDebitNoteM
    ' Properties
    Public Property AcCusDebitNoteMID As String
    ''' <summary>
    ''' The invoice this debit note is matched to ("NA" when none).
    ''' </summary>
    Public Property AcCusInvoiceMID As String
    Public Property DocumentReason As String
    Public Property AcCustomerID As String
    Public Property AcLocationID As String
    ''' <summary>
    ''' Date is a non-nullable structure. A debit note that was never dated holds Date's default
    ''' value, not Nothing. Check for that before comparing it or saving it.
    ''' </summary>
    Public Property DocumentDate As Date
    Public Property AcTermID As String
    Public Property AcSalesmanID As String
    ''' <summary>
    ''' Document totals start at 0 and are not computed from the lines, so two AcCusDebitNoteD lines
    ''' with ItemGrossTotal 50 each still leave this at 0 until the caller stores 100.
    ''' </summary>
    Public Property DocumentItemGrossTotal As Decimal = 0
    Public Property DocumentItemDiscountTotal As Decimal = 0
    Public Property DocumentItemTotalPrice As Decimal = 0
    ''' <summary>
    ''' It has no initializer, so it starts as Nothing while DocumentDiscountAmount starts at 0, and
    ''' the two are stored independently.
    ''' </summary>
    Public Property DocumentDiscountType As String
    Public Property DocumentDiscountAmount As Decimal = 0
    Public Property DocumentNetAmount As Decimal = 0
    ''' <summary>
    ''' Stored independently of IsRoundCent, and no code here rounds anything, so setting
    ''' IsRoundCent to "Y" leaves this at 0.
    ''' </summary>
    Public Property DocumentCentBalance As Decimal = 0
    Public Property DocumentFinalAmount As Decimal = 0
    Public Property AcCurrencyID As String
    ''' <summary>
    ''' Starts at 1, but the Local totals are not derived from it. With CurrencyRate 1 and
    ''' DocumentFinalAmount 100, DocumentLocalFinalAmount still reads 0 until assigned.
    ''' EInvoiceCurrencyRate is a separate field that starts at 0, not 1.
    ''' </summary>
    Public Property CurrencyRate As Decimal = 1
    Public Property DocumentLocalItemTotalPrice As Decimal = 0
    Public Property DocumentLocalDiscountAmount As Decimal = 0
    Public Property DocumentLocalNetAmount As Decimal = 0
    Public Property DocumentLocalCentBalance As Decimal = 0
    Public Property DocumentLocalFinalAmount As Decimal = 0
    Public Property RefDocumentNo As String
    Public Property DocumentRemark As String
    Public Property ExtraRemark1 As String
    Public Property ExtraRemark2 As String
    Public Property ExtraRemark3 As String
    Public Property ExtraRemark4 As String
    Public Property DocumentNote As String
    ''' <summary>
    ''' Unlike the other yes/no flags here, it has no initializer, so it starts as Nothing rather
    ''' than "N". A VB String = comparison treats Nothing like an empty string, so on a new object
    ''' IsCancel = "N" is False and IsCancel = "" is True.
    ''' </summary>
    Public Property IsCancel As String
    Public Property DocumentYourReference As String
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

    Public Property CreateBy As String
    ''' <summary>
    ''' Nullable, so it reads Nothing until set, while DocumentDate can never be Nothing.
    ''' </summary>
    Public Property CreateDate As Date?
    Public Property EditBy As String
    Public Property EditDate As Date?
    ''' <summary>
    ''' Starts at 0, and no code in this class changes it.
    ''' </summary>
    Public Property Stamp As Integer = 0
    Public Property AcCountryID As String
    Public Property AcCompanyID As String
    ''' <summary>
    ''' This flag drives nothing by itself. The WithGST, WithoutGST and GST amount totals below are
    ''' stored values, and with this at "N" they still hold whatever the caller assigned.
    ''' </summary>
    Public Property IsEnableGST As String = "N"
    Public Property DocumentItemGrossTotalWithGST As Decimal = 0
    Public Property DocumentItemGrossTotalWithoutGST As Decimal = 0
    Public Property DocumentItemDiscountAmountWithGST As Decimal = 0
    Public Property DocumentItemDiscountAmountWithoutGST As Decimal = 0
    Public Property DocumentItemTotalPriceWithGST As Decimal = 0
    Public Property DocumentItemTotalPriceWithoutGST As Decimal = 0
    Public Property DocumentItemGSTAmount As Decimal = 0
    Public Property DocumentItemLocalGSTAmount As Decimal = 0

    ''' <summary>
    ''' This Local gross total is kept apart from DocumentLocalItemTotalPrice above, and like every
    ''' total here it starts at 0 and is not derived.
    ''' </summary>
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
    Public Property IsRoundCent As String = "N"
    Public Property ExportDeclarationNumber As String

    ''' <summary>
    ''' IsEnableSVT and IsEnableSLT are independent String flags, each starting at "N". Nothing here
    ''' stops both from being "Y" at once or ties either one to IsEnableGST.
    ''' </summary>
    Public Property IsEnableSVT As String = "N"

    Public Property IsEnableSLT As String = "N"

    Public Property SSTExemptionCertNumber As String

    Public Property AcShippingMethodID As String

    ''' <summary>
    ''' Starts at "N", and the e-invoice fields that follow keep their own defaults whether this
    ''' flag is "Y" or "N".
    ''' </summary>
    Public Property IsEnableEInvoiceMYS As String = "N"

    ''' <summary>
    ''' Unlike the other Ac...ID properties, which start as Nothing, this one starts with a text
    ''' value. A check for Nothing or an empty string therefore will not show that no flow was
    ''' chosen.
    ''' </summary>
    Public Property AcEInvoiceDocumentFlowID As String = "Not Applicable"

    Public Property AcEInvoiceDocumentStatusID As String

    Public Property AcEInvoiceDocumentOverallStatusID As String

    ''' <summary>
    ''' Each From and To pair here is two independent nullable dates that both start as Nothing.
    ''' Nothing checks that a From date falls on or before its To date, or that both are set
    ''' together.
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
    ''' Starts at "N". EInvoiceDocumentNumber_Consolidated below stays Nothing, and this class does
    ''' not fill it when the flag changes.
    ''' </summary>
    Public Property IsConsolidatedEInvoice As String = "N"

    Public Property EInvoiceDocumentNumber_Consolidated As String

    Public Property EInvoiceRegName_Supplier As String

    Public Property EInvoiceRegName_Buyer As String

    Public Property EInvoiceRegTIN_Supplier As String

    Public Property EInvoiceRegNumber_Supplier As String

    ''' <summary>
    ''' Supplier and buyer default to "Y" and "BRN". A new debit note already carries these values
    ''' before any registration detail is entered.
    ''' </summary>
    Public Property EInvoiceSupplierIsMalaysian As String = "Y"

    ''' <summary>
    ''' The chosen RegType does not select a value. With EInvoiceSupplierRegType "BRN" and
    ''' EInvoiceSupplierRegNumber_BRN set, EInvoiceRegNumber_Supplier still reads Nothing until the
    ''' caller copies it. The buyer and shipping recipient fields follow the same pattern.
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
    ''' Starts at 0, unlike CurrencyRate, which starts at 1. An amount of 100 multiplied by this
    ''' default gives 0, so it has to be set before any conversion uses it.
    ''' </summary>
    Public Property EInvoiceCurrencyRate As Decimal = 0

    Public Property AcEInvoiceBillingFrequencyID As String

    Public Property EInvoiceBillingPeriodStartDate As Date?

    Public Property EInvoiceBillingPeriodEndDate As Date?

    ''' <summary>
    ''' The document-level tax type starts with the same "06" code that AcCusDebitNoteD gives
    ''' AcEInvoiceItemTaxTypeID, and neither is copied from the other here.
    ''' </summary>
    Public Property AcEInvoiceItemTaxTypeID_Document As String = "06"

    Public Property EInvoiceDocumentTaxAmountPerTaxType As Decimal = 0

    Public Property EInvoiceDocumentTotalTaxableAmountPerTaxType As Decimal = 0

    Public Property EInvoiceDocumentTaxExemptionDetails As String

    Public Property EInvoiceDocumentAmountExemptedFromTax As Decimal = 0

    ''' <summary>
    ''' These e-invoice totals are stored values that start at 0 and are never derived from each
    ''' other here. Setting EInvoiceTotalExcludingTax to 100 and EInvoiceTotalTaxAmount to 6 leaves
    ''' EInvoiceTotalIncludingTax at 0, not 106.
    ''' </summary>
    Public Property EInvoiceTotalExcludingTax As Decimal = 0

    Public Property EInvoiceTotalIncludingTax As Decimal = 0

    Public Property EInvoiceTotalNetAmount As Decimal = 0

    Public Property EInvoiceTotalDiscountValue As Decimal = 0

    Public Property EInvoiceTotalFeeChargeAmount As Decimal = 0

    Public Property EInvoiceTotalTaxAmount As Decimal = 0

    Public Property EInvoiceTotalPayableAmount As Decimal = 0

    Public Property EInvoiceRoundingAmount As Decimal = 0

    Public Property AcEInvoicePaymentModeID As String

    Public Property EInvoiceSupplierBankAccountNumber As String

    Public Property EInvoicePaymentTerms As String

    Public Property EInvoicePrePaymentAmount As Decimal = 0

    Public Property EInvoicePrePaymentDate As Date?

    Public Property EInvoicePrePaymentDateTime As Date?

    Public Property EInvoicePrePaymentReferenceNumber As String

    Public Property EInvoiceBillReferenceNumber As String

    Public Property EInvoiceIsShippingRecipientApplicable As String = "N"

    ''' <summary>
    ''' The defaults describe a new debit note with no separate shipping recipient and billing equal to
    ''' shipping. The recipient fields below stay Nothing until these flags change.
    ''' </summary>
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

    Public Property EInvoiceShippingRecipientIsMalaysian As String = "Y"

    ''' <summary>
    ''' Unlike the supplier and buyer RegType, which start at "BRN", this has no initializer and
    ''' starts as Nothing, even though EInvoiceShippingRecipientIsMalaysian starts at "Y".
    ''' </summary>
    Public Property EInvoiceShippingRecipientRegType As String

    Public Property EInvoiceShippingRecipientRegNumber_NRIC As String

    Public Property EInvoiceShippingRecipientRegNumber_PASSPORT As String

    Public Property EInvoiceShippingRecipientRegNumber_BRN As String

    Public Property EInvoiceShippingRecipientRegNumber_ARMY As String

    Public Property EInvoiceCustomsFormReferenceNumber As String

    Public Property EInvoiceIncoterms As String

    Public Property EInvoiceFreeTradeAgreement As String

    Public Property EInvoiceAuthorisationNumberForCertifiedExporter As String

    Public Property EInvoiceCustomsFormNo2ReferenceNumber As String

    Public Property EInvoiceAdditionalDiscountAmount As Decimal = 0

    Public Property EInvoiceAdditionalFeeAmount As Decimal = 0

    ''' <summary>
    ''' Starts at "N" alongside an amount of 0 and a reason of Nothing. The three are not linked, so
    ''' an amount set while this is "N" is kept as is.
    ''' </summary>
    Public Property EInvoiceOtherChargesIsEnabled As String = "N"

    Public Property EInvoiceOtherChargesAmount As Decimal = 0

    Public Property EInvoiceOtherChargesReason As String

    Public Property EInvoiceSubmissionUUID As String

    Public Property EInvoiceValidationUUID As String

    Public Property EInvoiceValidationDateTime As Date?

    Public Property EInvoiceValidationDate As Date?

    Public Property EInvoiceValidationLink As String

    Public Property EInvoiceSubmissionDocumentUUID As String

    Public Property EInvoiceSubmissionDocumentInvoiceCodeNumber As String

    ''' <summary>
    ''' The rejection flag starts at "N", and the error code, message, target and details beside it
    ''' stay Nothing until assigned.
    ''' </summary>
    Public Property EInvoiceSubmissionDocumentIsRejected As String = "N"

    Public Property EInvoiceSubmissionDocumentRejectedErrorCode As String

    Public Property EInvoiceSubmissionDocumentRejectedErrorMessage As String

    Public Property EInvoiceSubmissionDocumentRejectedErrorTarget As String

    Public Property EInvoiceSubmissionDocumentRejectedErrorDetails As String

    Public Property EInvoiceSubmissionRequestDate As Date?

    Public Property EInvoiceSubmissionRequestBy As String

    Public Property EInvoiceSubmissionRequestBody As String

    Public Property EInvoiceSubmissionResponseDate As Date?

    Public Property EInvoiceSubmissionResponseBy As String

    Public Property EInvoiceSubmissionResponseBody As String

    ''' <summary>
    ''' The submission, get-submission and cancel groups each keep a request date, by and body, then
    ''' a response date, by and body, an IsError flag starting at "N" and five error fields. The
    ''' HTTP status code in each group is held as a String, not an Integer.
    ''' </summary>
    Public Property EInvoiceSubmissionResponseIsError As String = "N"

    Public Property EInvoiceSubmissionResponseErrorHttpStatusCode As String

    Public Property EInvoiceSubmissionResponseErrorCode As String

    Public Property EInvoiceSubmissionResponseErrorMessage As String

    Public Property EInvoiceSubmissionResponseErrorTarget As String

    Public Property EInvoiceSubmissionResponseErrorDetails As String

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
    ''' Starts at 0, while the single set of Document fields below can hold only one document's
    ''' values.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentCount As Integer = 0

    Public Property EInvoiceGetSubmissionOutputDateTimeReceived As Date?

    Public Property EInvoiceGetSubmissionOutputOverallStatus As String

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

    Public Property EInvoiceGetSubmissionOutputCancelDateTime As Date?

    Public Property EInvoiceGetSubmissionOutputRejectRequestDateTime As Date?

    Public Property EInvoiceGetSubmissionOutputDocumentStatusReason As String

    Public Property EInvoiceGetSubmissionOutputDocumentCreatedByUserID As String

    Public Property EInvoiceCancelRequestDate As Date?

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

    ''' <summary>
    ''' Process bookkeeping starts with a stamp of 0 and Nothing for name, by, dates and log, and
    ''' this stamp is separate from Stamp above.
    ''' </summary>
    Public Property EInvoiceProcessStamp As Integer = 0

    Public Property EInvoiceProcessName As String

    Public Property EInvoiceProcessBy As String

    Public Property EInvoiceProcessStartDate As Date?

    Public Property EInvoiceProcessEndDate As Date?

    Public Property EInvoiceProcessLog As String

    Public Property EInvoiceSEPSelfServiceUrl As String

    ''' <summary>
    ''' EInvoiceMatchType and EInvoiceMatchDocumentNo are kept apart from the line-level MatchType
    ''' and MatchDocumentNo on AcCusDebitNoteD, and nothing here copies one to the other.
    ''' </summary>
    Public Property EInvoiceMatchType As String

    Public Property EInvoiceMatchDocumentNo As String

    Public Property EInvoiceMatchReferenceNumber As String
End Class
End Namespace
