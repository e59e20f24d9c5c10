' Holds one customer refund note record as a flat set of auto-implemented properties with no
' behaviour of its own. Nothing in the class validates, computes or links any field, so every
' total, rate, flag and status is whatever callers assign. Construction sets the starting values:
' amounts are zero, CurrencyRate is one, Y/N flags are fixed one-letter strings, nullable
' date/times are Nothing, and strings without an initializer are Nothing. Amounts on the foreign
' and local sides, the with-tax and without-tax splits, and the many e-invoice request, response
' and output fields are independent properties that nothing here keeps in step.
Namespace EldeNix.DynaMod.Models
''' <summary>
''' No constructor is declared, so the compiler supplies a public parameterless one. Mappers and
''' serializers can therefore create an instance and fill properties by name, and every property
''' initializer below runs at that point.
''' </summary>
Public Class AcCusRefundNoteM

    ''' <summary>
    ''' Nothing here generates this identifier. It stays Nothing until a caller assigns it, as do
    ''' AcCustomerID and the other ID strings below.
    ''' </summary>
    Public Property AcCusRefundNoteMID As String
    Public Property AcCustomerID As String
    Public Property AcLocationID As String
    ''' <summary>
    ''' DocumentDate is a non-nullable Date, so an unset record holds Date.MinValue (1 January 0001,
    ''' midnight), not Nothing. A check for a missing date must compare against that value, unlike
    ''' CreateDate and the other Nullable(Of DateTime) fields, which start as Nothing.
    ''' </summary>
    Public Property DocumentDate As Date
    Public Property AcTermID As String
    Public Property AcSalesmanID As String
    ''' <summary>
    ''' The explicit zero matches the Decimal default, so an unset amount reads 0 and arithmetic on
    ''' it never meets Nothing. The same holds for every Decimal amount that follows.
    ''' </summary>
    Public Property DocumentItemGrossTotal As Decimal = 0
    Public Property DocumentItemDiscountTotal As Decimal = 0
    Public Property DocumentItemTotalPrice As Decimal = 0
    ''' <summary>
    ''' A free string with no default, and no allowed values are defined here. Any code that
    ''' branches on it must handle Nothing as well as whatever codes callers store.
    ''' </summary>
    Public Property DocumentDiscountType As String
    Public Property DocumentDiscountAmount As Decimal = 0
    Public Property DocumentNetAmount As Decimal = 0
    Public Property DocumentCentBalance As Decimal = 0
    Public Property DocumentFinalAmount As Decimal = 0
    Public Property AcCurrencyID As String
    ''' <summary>
    ''' Unlike the amounts around it, this rate starts at 1. If a caller multiplies by it before
    ''' setting it, 250.00 × 1 gives 250.00 back, and dividing by it cannot hit zero.
    ''' </summary>
    Public Property CurrencyRate As Decimal = 1
    ''' <summary>
    ''' The local-currency amounts are separate properties, not computed from CurrencyRate. Whoever
    ''' changes a foreign amount or the rate has to set the matching local value too.
    ''' </summary>
    Public Property DocumentLocalItemTotalPrice As Decimal = 0
    Public Property DocumentLocalDiscountAmount As Decimal = 0
    Public Property DocumentLocalNetAmount As Decimal = 0
    Public Property DocumentLocalCentBalance As Decimal = 0
    Public Property DocumentLocalFinalAmount As Decimal = 0
    Public Property AcCusInvoiceMID As String
    Public Property DocumentReason As String
    Public Property RefDocumentNo As String
    Public Property DocumentRemark As String
    Public Property ExtraRemark1 As String
    Public Property ExtraRemark2 As String
    Public Property ExtraRemark3 As String
    Public Property ExtraRemark4 As String
    Public Property DocumentNote As String
    ''' <summary>
    ''' IsCancel has no initializer, so an unset record holds Nothing, not "N". A test such as
    ''' IsCancel = "N" is False there, unlike the flags below that start as "N".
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
    Public Property CreateDate As Nullable(Of DateTime)
    Public Property EditBy As String
    Public Property EditDate As Nullable(Of DateTime)
    ''' <summary>
    ''' Starts at 0, and nothing in this class increments it. Any meaning it carries comes from the
    ''' code that reads and writes it.
    ''' </summary>
    Public Property Stamp As Integer = 0
    Public Property AcCountryID As String
    Public Property AcCompanyID As String
    ''' <summary>
    ''' Flags in this class are strings, not Booleans, and the enable flags start as "N". Callers
    ''' compare text, and any value other than the expected letters passes through unchecked.
    ''' </summary>
    Public Property IsEnableGST As String = "N"
    ''' <summary>
    ''' The with-GST, without-GST and GST-amount fields are stored separately. Nothing here enforces
    ''' any arithmetic relation among them or with DocumentItemGrossTotal.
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
    ''' Starts as "N". It has no link to DocumentCentBalance or DocumentLocalCentBalance, which keep
    ''' whatever values callers put there.
    ''' </summary>
    Public Property IsRoundCent As String = "N"
    Public Property ExportDeclarationNumber As String
    ''' <summary>
    ''' Both this flag and IsEnableSLT start as "N" independently. Nothing prevents both being "Y"
    ''' at once, or either being set alongside IsEnableGST.
    ''' </summary>
    Public Property IsEnableSVT As String = "N"
    Public Property IsEnableSLT As String = "N"
    Public Property SSTExemptionCertNumber As String
    Public Property AcShippingMethodID As String
    Public Property IsEnableEInvoiceMYS As String = "N"
    ''' <summary>
    ''' The default is the literal text "Not Applicable", not a short code. Code that matches on it
    ''' must use that exact string, spaces included.
    ''' </summary>
    Public Property AcEInvoiceDocumentFlowID As String = "Not Applicable"
    Public Property AcEInvoiceDocumentStatusID As String
    Public Property AcEInvoiceDocumentOverallStatusID As String
    ''' <summary>
    ''' Each From/To pair below is two independent nullable values. Nothing checks that From is
    ''' before To, or that one is set when the other is.
    ''' </summary>
    Public Property ConsolidatedEInvoiceEligibleSubmitDateFrom As Nullable(Of DateTime)
    Public Property ConsolidatedEInvoiceEligibleSubmitDateTo As Nullable(Of DateTime)
    Public Property ConsolidatedEInvoiceScheduledSubmitDate As Nullable(Of DateTime)
    Public Property EInvoiceEligibleSubmitDateFrom As Nullable(Of DateTime)
    Public Property EInvoiceEligibleSubmitDateTo As Nullable(Of DateTime)
    Public Property EInvoiceEligibleScheduledSubmitDate As Nullable(Of DateTime)
    Public Property EInvoiceEligibleRequestRejectDateFrom As Nullable(Of DateTime)
    Public Property EInvoiceEligibleRequestRejectDateTo As Nullable(Of DateTime)
    Public Property EInvoiceEligibleCancelDateFrom As Nullable(Of DateTime)
    Public Property EInvoiceEligibleCancelDateTo As Nullable(Of DateTime)
    Public Property IsConsolidatedEInvoice As String = "N"
    Public Property EInvoiceDocumentNumber_Consolidated As String
    Public Property EInvoiceRegName_Supplier As String
    Public Property EInvoiceRegName_Buyer As String
    Public Property EInvoiceRegTIN_Supplier As String
    Public Property EInvoiceRegNumber_Supplier As String
    ''' <summary>
    ''' The supplier defaults to "Y" and "BRN". The four per-type number fields below are separate,
    ''' and nothing here copies the one matching the registration type into
    ''' EInvoiceRegNumber_Supplier.
    ''' </summary>
    Public Property EInvoiceSupplierIsMalaysian As String = "Y"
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
    ''' The buyer side starts with the same "Y" and "BRN" defaults as the supplier side. Its fields
    ''' are again independent of one another.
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
    Public Property EInvoiceDate As Nullable(Of DateTime)
    Public Property EInvoiceDateTime As Nullable(Of DateTime)
    Public Property EInvoiceIssuerDigitalSignature As String
    Public Property AcEInvoiceCurrencyID As String
    ''' <summary>
    ''' Unlike CurrencyRate, this rate starts at 0, and the two rates are not linked. A caller
    ''' dividing a Decimal by it before it is set gets a DivideByZeroException.
    ''' </summary>
    Public Property EInvoiceCurrencyRate As Decimal = 0
    Public Property AcEInvoiceBillingFrequencyID As String
    Public Property EInvoiceBillingPeriodStartDate As Nullable(Of DateTime)
    Public Property EInvoiceBillingPeriodEndDate As Nullable(Of DateTime)
    ''' <summary>
    ''' The default "06" is kept as text so its leading zero survives. Stored as an integer it would
    ''' become 6 and no longer match a string comparison.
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
    Public Property AcEInvoicePaymentModeID As String
    Public Property EInvoiceSupplierBankAccountNumber As String
    Public Property EInvoicePaymentTerms As String
    Public Property EInvoicePrePaymentAmount As Decimal = 0
    Public Property EInvoicePrePaymentDate As Nullable(Of DateTime)
    Public Property EInvoicePrePaymentDateTime As Nullable(Of DateTime)
    Public Property EInvoicePrePaymentReferenceNumber As String
    Public Property EInvoiceBillReferenceNumber As String
    ''' <summary>
    ''' Shipping-recipient details start as not applicable ("N"), while billing-same-as-shipping
    ''' starts as "Y". The recipient fields below stay Nothing until set.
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
    ''' The recipient defaults to "Y" for Malaysian, but its registration type has no default. It
    ''' stays Nothing, unlike the supplier and buyer, which start as "BRN".
    ''' </summary>
    Public Property EInvoiceShippingRecipientIsMalaysian As String = "Y"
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
    ''' The enable flag, the amount and the reason are independent. An amount stored while the flag
    ''' is "N" is kept as is, with nothing zeroing it.
    ''' </summary>
    Public Property EInvoiceOtherChargesIsEnabled As String = "N"
    Public Property EInvoiceOtherChargesAmount As Decimal = 0
    Public Property EInvoiceOtherChargesReason As String
    ''' <summary>
    ''' Submission identifiers and the full request and response bodies are held as plain strings,
    ''' so a whole exchange can be stored with the record and read back later.
    ''' </summary>
    Public Property EInvoiceSubmissionUUID As String
    Public Property EInvoiceValidationUUID As String
    Public Property EInvoiceValidationDateTime As Nullable(Of DateTime)
    Public Property EInvoiceValidationDate As Nullable(Of DateTime)
    Public Property EInvoiceValidationLink As String
    Public Property EInvoiceSubmissionDocumentUUID As String
    Public Property EInvoiceSubmissionDocumentInvoiceCodeNumber As String
    Public Property EInvoiceSubmissionDocumentIsRejected As String = "N"
    Public Property EInvoiceSubmissionDocumentRejectedErrorCode As String
    Public Property EInvoiceSubmissionDocumentRejectedErrorMessage As String
    Public Property EInvoiceSubmissionDocumentRejectedErrorTarget As String
    Public Property EInvoiceSubmissionDocumentRejectedErrorDetails As String
    Public Property EInvoiceSubmissionRequestDate As Nullable(Of DateTime)
    Public Property EInvoiceSubmissionRequestBy As String
    Public Property EInvoiceSubmissionRequestBody As String
    Public Property EInvoiceSubmissionResponseDate As Nullable(Of DateTime)
    Public Property EInvoiceSubmissionResponseBy As String
    Public Property EInvoiceSubmissionResponseBody As String
    ''' <summary>
    ''' Starts as "N". The error status, code, message, target and details beside it are Nothing
    ''' until a caller fills them, and nothing clears them when this flag goes back to "N".
    ''' </summary>
    Public Property EInvoiceSubmissionResponseIsError As String = "N"
    Public Property EInvoiceSubmissionResponseErrorHttpStatusCode As String
    Public Property EInvoiceSubmissionResponseErrorCode As String
    Public Property EInvoiceSubmissionResponseErrorMessage As String
    Public Property EInvoiceSubmissionResponseErrorTarget As String
    Public Property EInvoiceSubmissionResponseErrorDetails As String
    Public Property EInvoiceGetSubmissionRequestDate As Nullable(Of DateTime)
    Public Property EInvoiceGetSubmissionRequestBy As String
    Public Property EInvoiceGetSubmissionRequestBody As String
    Public Property EInvoiceGetSubmissionResponseDate As Nullable(Of DateTime)
    Public Property EInvoiceGetSubmissionResponseBy As String
    Public Property EInvoiceGetSubmissionResponseBody As String
    ''' <summary>
    ''' The get-submission exchange keeps its own error flag and fields, separate from the
    ''' submission ones above. One call's failure does not mark the other.
    ''' </summary>
    Public Property EInvoiceGetSubmissionResponseIsError As String = "N"
    Public Property EInvoiceGetSubmissionResponseErrorHttpStatusCode As String
    Public Property EInvoiceGetSubmissionResponseErrorCode As String
    Public Property EInvoiceGetSubmissionResponseErrorMessage As String
    Public Property EInvoiceGetSubmissionResponseErrorTarget As String
    Public Property EInvoiceGetSubmissionResponseErrorDetails As String
    Public Property EInvoiceGetSubmissionOutputSubmissionUUID As String
    ''' <summary>
    ''' An Integer starting at 0. Because the output document fields below hold a single document's
    ''' values, a count above one still leaves room for only one set.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentCount As Integer = 0
    Public Property EInvoiceGetSubmissionOutputDateTimeReceived As Nullable(Of DateTime)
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
    Public Property EInvoiceGetSubmissionOutputDocumentDateTimeIssued As Nullable(Of DateTime)
    Public Property EInvoiceGetSubmissionOutputDocumentDateTimeReceived As Nullable(Of DateTime)
    Public Property EInvoiceGetSubmissionOutputDocumentDateTimeValidated As Nullable(Of DateTime)
    ''' <summary>
    ''' These output totals are stored as returned by the caller. Nothing compares them with
    ''' EInvoiceTotalPayableAmount or the document totals.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentTotalSales As Decimal = 0
    Public Property EInvoiceGetSubmissionOutputDocumentTotalDiscount As Decimal = 0
    Public Property EInvoiceGetSubmissionOutputDocumentNetAmount As Decimal = 0
    Public Property EInvoiceGetSubmissionOutputDocumentTotal As Decimal = 0
    Public Property EInvoiceGetSubmissionOutputDocumentStatus As String
    Public Property EInvoiceGetSubmissionOutputCancelDateTime As Nullable(Of DateTime)
    Public Property EInvoiceGetSubmissionOutputRejectRequestDateTime As Nullable(Of DateTime)
    Public Property EInvoiceGetSubmissionOutputDocumentStatusReason As String
    Public Property EInvoiceGetSubmissionOutputDocumentCreatedByUserID As String
    Public Property EInvoiceCancelRequestDate As Nullable(Of DateTime)
    Public Property EInvoiceCancelRequestBy As String
    Public Property EInvoiceCancelRequestBody As String
    Public Property EInvoiceCancelResponseDate As Nullable(Of DateTime)
    Public Property EInvoiceCancelResponseBy As String
    Public Property EInvoiceCancelResponseBody As String
    ''' <summary>
    ''' The cancel exchange has its own request, response and error fields, with the error flag
    ''' starting at "N" like the other two exchanges.
    ''' </summary>
    Public Property EInvoiceCancelResponseIsError As String = "N"
    Public Property EInvoiceCancelResponseErrorHttpStatusCode As String
    Public Property EInvoiceCancelResponseErrorCode As String
    Public Property EInvoiceCancelResponseErrorMessage As String
    Public Property EInvoiceCancelResponseErrorTarget As String
    Public Property EInvoiceCancelResponseErrorDetails As String
    ''' <summary>
    ''' A separate counter from Stamp, also starting at 0. Nothing here ties the two together or
    ''' increments either.
    ''' </summary>
    Public Property EInvoiceProcessStamp As Integer = 0
    Public Property EInvoiceProcessName As String
    Public Property EInvoiceProcessBy As String
    Public Property EInvoiceProcessStartDate As Nullable(Of DateTime)
    Public Property EInvoiceProcessEndDate As Nullable(Of DateTime)
    ''' <summary>
    ''' The process log is a single string. Any appending or trimming is done by callers.
    ''' </summary>
    Public Property EInvoiceProcessLog As String
    Public Property EInvoiceSEPSelfServiceUrl As String
    Public Property EInvoiceMatchType As String
    Public Property EInvoiceMatchDocumentNo As String
    Public Property EInvoiceMatchReferenceNumber As String
    ''' <summary>
    ''' Both payment amounts start at 0 and are not derived from DocumentFinalAmount or
    ''' DocumentLocalFinalAmount.
    ''' </summary>
    Public Property DocumentPaymentAmount As Decimal = 0
    Public Property DocumentPaymentCurrencyAmount As Decimal = 0

End Class
End Namespace
