Namespace EldeNix.DynaMod.Models
''' <summary>
''' Header record of a supplier purchase invoice. It is a plain property bag: each getter returns
''' its backing field and each setter stores the value as given. Nothing here validates, rounds,
''' converts currency or recomputes totals, so every amount, local amount and flag holds exactly
''' what a caller last assigned. Yes/no flags are Strings holding "Y" or "N", not Booleans, and
''' their setters accept any text, including Nothing.
''' </summary>
Public Class AcSupInvoiceM
    ''' <summary>
    ''' Gives a new record its defaults. Only the fields assigned here get a value. Every other
    ''' String field starts as Nothing, every Nullable(Of Date) field starts as Nothing, and
    ''' DocumentDate starts as Date's default value because it is a plain Date. Code reading a field
    ''' not listed here must allow for Nothing.
    ''' </summary>
    Public Sub New()
        ' The Decimal and Integer zeros here equal what those fields would hold anyway, so
        ' dropping one changes nothing. The String assignments further down do matter, because an
        ' unassigned String is Nothing, not "N".
        _DocumentItemGrossTotal = 0
        ' Each assignment writes its own field and reads no other, so the order of these
        ' statements is free. Moving one above another changes no resulting value.
        _DocumentItemDiscountTotal = 0
        _DocumentItemTaxTotal = 0
        ' The Integer literal 0 becomes a Decimal with no decimal places. A new record's totals
        ' therefore format as "0", while a caller who assigns 0.00 gets "0.00" from ToString,
        ' though the two compare equal.
        _DocumentItemTotalPrice = 0
        _DocumentDiscountAmount = 0
        _DocumentNetAmount = 0
        ' DocumentFinalAmount is not rebuilt from the net amount and this balance. A caller who
        ' later sets a net of 99.98 and a balance of 0.02 still reads a final amount of 0 until
        ' 100.00 is assigned there.
        _DocumentCentBalance = 0
        _DocumentFinalAmount = 0
        ' The rate starts at 1, unlike the zero amounts around it and unlike EInvoiceCurrencyRate.
        ' Any amount multiplied by it keeps its value, e.g. 250.00 * 1 = 250.00, whereas a 0 rate
        ' would give 0.00.
        _CurrencyRate = 1
        ' This block zeroes six local amounts. DocumentLocalItemGrossTotal and the local discount
        ' parts are zeroed further down among the GST defaults, and all of them would be 0 without
        ' any assignment.
        _DocumentLocalItemTaxTotal = 0
        _DocumentLocalItemTotalPrice = 0
        _DocumentLocalDiscountAmount = 0
        _DocumentLocalNetAmount = 0
        _DocumentLocalCentBalance = 0
        ' After construction both DocumentFinalAmount and DocumentLocalFinalAmount read 0.
        ' Assigning 500.00 to the first later leaves the second at 0.
        _DocumentLocalFinalAmount = 0
        ' Stamp starts at 0, and nothing in this class ever changes it. Any increment or
        ' comparison is left to the caller.
        _Stamp = 0
        ' The GST switches default to "N". DocumentDiscountIsGSTInclusive below is the one GST
        ' flag that defaults to "Y".
        _DocumentIsGSTSelfBilled = "N"
        ' IsEnableGST gates none of the GST fields zeroed next. They take their defaults whatever
        ' this flag holds, and they keep their values when it changes.
        _IsEnableGST = "N"
        ' With both halves at 0, the split already adds up to DocumentItemGrossTotal on a new
        ' record (0 + 0 = 0). After any later assignment, that sum holds only if the caller keeps
        ' it so.
        _DocumentItemGrossTotalWithGST = 0
        _DocumentItemGrossTotalWithoutGST = 0
        _DocumentItemDiscountAmountWithGST = 0
        _DocumentItemDiscountAmountWithoutGST = 0
        _DocumentItemTotalPriceWithGST = 0
        _DocumentItemTotalPriceWithoutGST = 0
        ' Item GST amounts start at 0 while GST is off. Switching IsEnableGST back to "N" later
        ' does not return them to 0.
        _DocumentItemGSTAmount = 0
        _DocumentItemLocalGSTAmount = 0
        ' DocumentLocalItemGrossTotal is zeroed here among the GST fields rather than with the
        ' local amounts above. Both places run in the same constructor, so moving it would change
        ' nothing.
        _DocumentLocalItemGrossTotal = 0
        _DocumentLocalItemGrossTotalWithGST = 0
        _DocumentLocalItemGrossTotalWithoutGST = 0
        _DocumentLocalItemDiscountTotalWithGST = 0
        _DocumentLocalItemDiscountTotalWithoutGST = 0
        ' The adjustment amount and its local counterpart both start at 0 and are set separately
        ' afterwards. Assigning 1.50 to one leaves the other at 0.
        _DocumentItemGSTAdjustmentAmount = 0
        _DocumentItemLocalGSTAdjustmentAmount = 0
        ' The system and adjustment amounts are not combined into DocumentItemGSTAmount. With
        ' 10.00 and 0.50 stored here, DocumentItemGSTAmount still reads 0 on a new record.
        _DocumentItemGSTSystemAmount = 0
        _DocumentItemLocalGSTSystemAmount = 0
        ' This discount flag starts as "Y" while AcTaxIDDocumentDiscount stays Nothing. A new
        ' record can therefore say its discount includes GST while naming no tax ID for it.
        _DocumentDiscountIsGSTInclusive = "Y"
        ' With the percent at 0 and the inclusive flag at "Y", a new record's discount carries a 0
        ' GST amount. The percent is not applied to DocumentDiscountAmount anywhere in this class.
        _DocumentDiscountGSTPercent = 0
        _DocumentDiscountGSTAmount = 0
        _DocumentLocalDiscountGSTAmount = 0
        ' The discount's with-GST and without-GST parts start at 0 + 0, which matches a
        ' DocumentDiscountAmount of 0. The class keeps no such sum after later assignments.
        _DocumentDiscountAmountWithGST = 0
        _DocumentDiscountAmountWithoutGST = 0
        _DocumentLocalDiscountAmountWithGST = 0
        _DocumentLocalDiscountAmountWithoutGST = 0
        ' Both document GST totals start at 0 and stay at 0 until assigned, even when item GST
        ' amounts and discount GST amounts are filled in.
        _DocumentTotalGSTAmount = 0
        _DocumentTotalLocalGSTAmount = 0
        ' IsDeferredGST gets "N" like the other GST switches. A Nothing check on it is therefore
        ' False on a new record, unlike IsCancel.
        _IsDeferredGST = "N"
        ' These two adjustment amounts are kept apart from DocumentItemGSTAdjustmentAmount and its
        ' local counterpart set above. The class neither sums nor links the two pairs.
        _DocumentItemGSTAdjustmentAmount_SRCA_C = 0
        ' Only the document-currency and local adjustment amounts of this pair get a default. Any
        ' relation between the two is left to the caller.
        _DocumentItemLocalGSTAdjustmentAmount_SRCA_C = 0
        ' SVT and SLT start as "N" independently of each other and of IsEnableGST. No flag here
        ' switches another.
        _IsEnableSVT = "N"
        ' IsEnableSLT is set last among the tax switches. Moving it earlier or later changes
        ' nothing, because no assignment in this constructor reads it.
        _IsEnableSLT = "N"
        ' E-invoicing starts switched off. Every e-invoice field below still receives its default
        ' regardless. A record with this flag at "N" therefore still carries "Y" party flags,
        ' "BRN" registration types and the tax type code.
        _IsEnableEInvoiceMYS = "N"
        ' The flow ID starts as the text "Not Applicable", not "N" and not Nothing. A test for an
        ' empty or missing flow ID does not match a new record. Both status IDs are left unset and
        ' stay Nothing.
        _AcEInvoiceDocumentFlowID = "Not Applicable"
        ' Only the flag gets a default. EInvoiceDocumentNumber_Consolidated and the three
        ' consolidated dates stay Nothing, so a later "Y" here finds them empty until a caller
        ' fills them.
        _IsConsolidatedEInvoice = "N"
        ' Supplier and buyer both start as Malaysian, with "BRN" as the registration type. Each
        ' party has four per-type number fields (_NRIC, _PASSPORT, _BRN, _ARMY) plus a general
        ' registration number. Nothing here checks that the field matching the type is filled, or
        ' that the others are empty.
        _EInvoiceSupplierIsMalaysian = "Y" : _EInvoiceSupplierRegType = "BRN"
        ' The buyer defaults mirror the supplier's on the line above. Changing one pair leaves the
        ' other as it is, and the shipping recipient gets IsMalaysian but no registration type.
        _EInvoiceBuyerIsMalaysian = "Y" : _EInvoiceBuyerRegType = "BRN"
        ' This rate starts at 0, whereas CurrencyRate starts at 1. Until a caller sets it, any
        ' amount multiplied by it comes out as 0, e.g. 250.00 * 0 = 0.00.
        _EInvoiceCurrencyRate = 0
        ' The document tax type starts as the code "06" rather than Nothing, so a new record
        ' already carries a tax type. The setter accepts any text, and no check against a list of
        ' codes happens here.
        _AcEInvoiceItemTaxTypeID_Document = "06"
        ' All e-invoice tax and total amounts start at 0, and no relation among them is kept. For
        ' example, EInvoiceTotalIncludingTax is not recomputed from EInvoiceTotalExcludingTax plus
        ' EInvoiceTotalTaxAmount, and EInvoiceTotalPayableAmount is not recomputed from
        ' EInvoiceRoundingAmount.
        _EInvoiceDocumentTaxAmountPerTaxType = 0
        ' The per-tax-type amount and taxable amount both start at 0, as does the exempted amount
        ' after them. None is derived from the item totals.
        _EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
        _EInvoiceDocumentAmountExemptedFromTax = 0
        _EInvoiceTotalExcludingTax = 0
        _EInvoiceTotalIncludingTax = 0
        ' EInvoiceTotalNetAmount is separate from DocumentNetAmount. Both start at 0, and setting
        ' DocumentNetAmount to 1000.00 leaves this one at 0.
        _EInvoiceTotalNetAmount = 0
        _EInvoiceTotalDiscountValue = 0
        _EInvoiceTotalFeeChargeAmount = 0
        _EInvoiceTotalTaxAmount = 0
        ' EInvoiceTotalPayableAmount is separate from DocumentFinalAmount in the same way. A
        ' caller filling one must fill the other itself.
        _EInvoiceTotalPayableAmount = 0
        _EInvoiceRoundingAmount = 0
        ' The prepayment amount starts at 0 while its date, date-time and reference stay Nothing.
        ' A 0 amount therefore does not show whether prepayment data was ever given.
        _EInvoicePrePaymentAmount = 0
        ' These defaults are: shipping recipient not applicable, billing same as shipping, and
        ' recipient Malaysian. EInvoiceShippingRecipientRegType is not set and stays Nothing. This
        ' differs from the supplier and buyer types, which start as "BRN".
        _EInvoiceIsShippingRecipientApplicable = "N" : _EInvoiceIsBillingSameAsShipping = "Y" : _EInvoiceShippingRecipientIsMalaysian = "Y"
        ' These two start at 0 beside EInvoiceTotalDiscountValue and EInvoiceTotalFeeChargeAmount,
        ' which are zeroed above and are never derived from them.
        _EInvoiceAdditionalDiscountAmount = 0
        _EInvoiceAdditionalFeeAmount = 0
        ' Other charges start disabled, with an amount of 0, while EInvoiceOtherChargesReason
        ' stays Nothing. Setting the flag back to "N" later does not clear a stored amount or
        ' reason.
        _EInvoiceOtherChargesIsEnabled = "N"
        ' A 0 amount with the flag at "N" is the only state a new record has for other charges.
        ' Any other combination comes from a caller.
        _EInvoiceOtherChargesAmount = 0
        ' The rejected flag and the three response error flags start as "N". Their code, message,
        ' target, details and HTTP status fields stay Nothing until a caller fills them.
        _EInvoiceSubmissionDocumentIsRejected = "N"
        ' The submission and get-submission error flags start at "N" separately. Setting one to
        ' "Y" leaves the other, and the rejected flag, unchanged.
        _EInvoiceSubmissionResponseIsError = "N"
        _EInvoiceGetSubmissionResponseIsError = "N"
        ' The count and totals read back from a get-submission call start at 0. A 0 here does not
        ' by itself show whether any response was ever stored.
        _EInvoiceGetSubmissionOutputDocumentCount = 0
        ' These read-back totals start at 0 and are not seeded from the record's own totals. A
        ' comparison with DocumentFinalAmount on a new record sees 0 on this side.
        _EInvoiceGetSubmissionOutputDocumentTotalSales = 0
        _EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
        _EInvoiceGetSubmissionOutputDocumentNetAmount = 0
        _EInvoiceGetSubmissionOutputDocumentTotal = 0
        ' The cancel error flag starts at "N" here, after the two other error flags. No cancel
        ' field is set from any submission field.
        _EInvoiceCancelResponseIsError = "N"
        ' EInvoiceProcessStamp is a separate counter from Stamp. Both start at 0, and this class
        ' never changes either one.
        _EInvoiceProcessStamp = 0
        ' The advance cost amounts start at 0, while AdvanceCostCalculationMethod is left unset
        ' and stays Nothing.
        _DocumentItemAdvanceCostAmount = 0
        ' Both advance cost amounts start at 0. DocumentItemTotalPrice and DocumentItemGrossTotal
        ' are not adjusted by them.
        _DocumentItemLocalAdvanceCostAmount = 0
    End Sub

    ''' <summary>
    ''' Key of this header. It is not set by the constructor, so a new record holds Nothing here
    ''' until a caller assigns one.
    ''' </summary>
    Private _AcSupInvoiceMID As String
    ''' <summary>
    ''' Supplier key as text, Nothing on a new record. The e-invoice supplier name, TIN and address
    ''' fields are not filled from it here.
    ''' </summary>
    Private _AcSupplierID As String
    ''' <summary>
    ''' Location key, stored as given. An empty string and Nothing are both accepted and kept
    ''' distinct, though Visual Basic's = operator treats them as equal.
    ''' </summary>
    Private _AcLocationID As String
    ''' <summary>
    ''' A plain Date, unlike CreateDate, EditDate, GSTDocumentDate and the e-invoice dates, which
    ''' are Nullable(Of Date). It can never hold Nothing.
    ''' </summary>
    Private _DocumentDate As Date
    ''' <summary>
    ''' Term key. EInvoicePaymentTerms is a separate free-text field and is not filled from this
    ''' one.
    ''' </summary>
    Private _AcTermID As String
    ''' <summary>
    ''' The delivery order number and the invoice number are stored independently. Neither gets a
    ''' uniqueness or format check.
    ''' </summary>
    Private _SupplierDONumber As String
    Private _SupplierInvoiceNumber As String
    ''' <summary>
    ''' Amounts in the document's own currency. Most of them have a Local counterpart declared
    ''' below, such as DocumentFinalAmount and DocumentLocalFinalAmount. Setting one of the pair
    ''' does not update the other.
    ''' </summary>
    Private _DocumentItemGrossTotal As Decimal
    ''' <summary>
    ''' DocumentItemGrossTotal minus this discount total is not stored into DocumentItemTotalPrice.
    ''' For example, 100.00 and 5.00 leave the total price at 0 until it is assigned.
    ''' </summary>
    Private _DocumentItemDiscountTotal As Decimal
    Private _DocumentItemTaxTotal As Decimal
    Private _DocumentItemTotalPrice As Decimal
    ''' <summary>
    ''' A String rather than an enumeration, so any text is kept. DocumentDiscountAmount is stored
    ''' the same way whatever type text is held.
    ''' </summary>
    Private _DocumentDiscountType As String
    Private _DocumentDiscountAmount As Decimal
    Private _DocumentNetAmount As Decimal
    Private _DocumentCentBalance As Decimal
    Private _DocumentFinalAmount As Decimal
    ''' <summary>
    ''' Currency key for the document amounts. AcEInvoiceCurrencyID is a separate field and is not
    ''' copied from this one.
    ''' </summary>
    Private _AcCurrencyID As String
    ''' <summary>
    ''' Pairs with AcCurrencyID. Changing the currency or the rate leaves every stored local amount
    ''' as it was.
    ''' </summary>
    Private _CurrencyRate As Decimal
    ''' <summary>
    ''' Local counterpart of DocumentItemTaxTotal. The item discount total has no single local
    ''' field, only the WithGST and WithoutGST parts declared further down.
    ''' </summary>
    Private _DocumentLocalItemTaxTotal As Decimal
    Private _DocumentLocalItemTotalPrice As Decimal
    Private _DocumentLocalDiscountAmount As Decimal
    Private _DocumentLocalNetAmount As Decimal
    Private _DocumentLocalCentBalance As Decimal
    Private _DocumentLocalFinalAmount As Decimal
    ''' <summary>
    ''' Reference number held as text. Nothing links it to another record or checks that such a
    ''' record exists.
    ''' </summary>
    Private _RefDocumentNo As String
    Private _DocumentRemark As String
    ''' <summary>
    ''' The four numbered extra remarks are independent Strings. None is filled from DocumentRemark
    ''' or DocumentNote, and each may hold Nothing.
    ''' </summary>
    Private _ExtraRemark1 As String
    Private _ExtraRemark2 As String
    Private _ExtraRemark3 As String
    Private _ExtraRemark4 As String
    ''' <summary>
    ''' The note is separate from DocumentRemark. Assigning one never changes the other.
    ''' </summary>
    Private _DocumentNote As String
    ''' <summary>
    ''' IsCancel gets no default, so on a new record it is Nothing rather than "N". A comparison
    ''' against "N" is then False, and so is a comparison against "Y".
    ''' </summary>
    Private _IsCancel As String
    ''' <summary>
    ''' Creator name as text, Nothing until a caller fills it. CreateDate is not stamped when this
    ''' is set.
    ''' </summary>
    Private _CreateBy As String
    ''' <summary>
    ''' Both audit dates are nullable and stay Nothing until a caller stamps them. CreateBy and
    ''' EditBy are likewise Nothing on a new record.
    ''' </summary>
    Private _CreateDate As Nullable(Of Date)
    Private _EditBy As String
    Private _EditDate As Nullable(Of Date)
    ''' <summary>
    ''' Stamp is an Integer and starts at 0.
    ''' </summary>
    Private _Stamp As Integer
    ''' <summary>
    ''' Defaults to "N". DocumentGSTSelfBilledApprovalNumber beside it is neither required when this
    ''' is "Y" nor cleared when it is "N".
    ''' </summary>
    Private _DocumentIsGSTSelfBilled As String
    Private _DocumentGSTSelfBilledApprovalNumber As String
    ''' <summary>
    ''' Free text, Nothing on a new record. It is kept whatever IsEnableGST holds.
    ''' </summary>
    Private _ImportDeclarationNumber As String
    ''' <summary>
    ''' Company key, Nothing until set. AcLocationID and AcSupplierID are not checked against it.
    ''' </summary>
    Private _AcCompanyID As String
    Private _IsEnableGST As String
    ''' <summary>
    ''' These fields split the item totals into with-GST and without-GST parts. The two parts are
    ''' not checked against the item total. For example, 80.00 + 20.00 is never compared with a
    ''' DocumentItemGrossTotal of 100.00.
    ''' </summary>
    Private _DocumentItemGrossTotalWithGST As Decimal
    Private _DocumentItemGrossTotalWithoutGST As Decimal
    Private _DocumentItemDiscountAmountWithGST As Decimal
    Private _DocumentItemDiscountAmountWithoutGST As Decimal
    Private _DocumentItemTotalPriceWithGST As Decimal
    Private _DocumentItemTotalPriceWithoutGST As Decimal
    Private _DocumentItemGSTAmount As Decimal
    ''' <summary>
    ''' Local comes after Item in this name, but after Document in DocumentLocalItemTaxTotal and its
    ''' neighbours. A search by one pattern misses the other.
    ''' </summary>
    Private _DocumentItemLocalGSTAmount As Decimal
    Private _DocumentLocalItemGrossTotal As Decimal
    Private _DocumentLocalItemGrossTotalWithGST As Decimal
    Private _DocumentLocalItemGrossTotalWithoutGST As Decimal
    ''' <summary>
    ''' The local discount parts are named Total, while the document-currency parts above are named
    ''' DocumentItemDiscountAmountWithGST and WithoutGST. The pairs match by meaning, not by name.
    ''' </summary>
    Private _DocumentLocalItemDiscountTotalWithGST As Decimal
    Private _DocumentLocalItemDiscountTotalWithoutGST As Decimal
    ''' <summary>
    ''' Account numbers are plain text. The class does not check that AccountNoTrade,
    ''' AccountNoDiscount, AccountNoTax and AccountNoGSTForDiscount differ from one another, or that
    ''' any of them is filled.
    ''' </summary>
    Private _AccountNoTrade As String
    ''' <summary>
    ''' Department and job keys start as Nothing and are stored independently of the account
    ''' numbers.
    ''' </summary>
    Private _AcAccountDepartmentID As String
    Private _AcAccountJobID As String
    Private _AccountNoDiscount As String
    Private _AccountNoTax As String
    ''' <summary>
    ''' Each GST adjustment amount and each GST system amount has a local counterpart. This class
    ''' stores all four values independently.
    ''' </summary>
    Private _DocumentItemGSTAdjustmentAmount As Decimal
    Private _DocumentItemLocalGSTAdjustmentAmount As Decimal
    Private _DocumentItemGSTSystemAmount As Decimal
    Private _DocumentItemLocalGSTSystemAmount As Decimal
    ''' <summary>
    ''' Tax ID for the document discount, Nothing on a new record. DocumentDiscountGSTPercent is not
    ''' looked up from it.
    ''' </summary>
    Private _AcTaxIDDocumentDiscount As String
    Private _DocumentDiscountIsGSTInclusive As String
    ''' <summary>
    ''' The discount GST percent is a bare Decimal. It has no range check, so 0, negative or very
    ''' large values are stored as given.
    ''' </summary>
    Private _DocumentDiscountGSTPercent As Decimal
    ''' <summary>
    ''' Not derived from DocumentDiscountGSTPercent. With a percent of 10 and a discount of 100.00,
    ''' this still reads 0 until it is assigned.
    ''' </summary>
    Private _DocumentDiscountGSTAmount As Decimal
    Private _DocumentLocalDiscountGSTAmount As Decimal
    ''' <summary>
    ''' The with-GST and without-GST discount parts are not checked against DocumentDiscountAmount.
    ''' A 60.00 and 50.00 split beside a discount of 100.00 is stored as given.
    ''' </summary>
    Private _DocumentDiscountAmountWithGST As Decimal
    Private _DocumentDiscountAmountWithoutGST As Decimal
    Private _DocumentLocalDiscountAmountWithGST As Decimal
    Private _DocumentLocalDiscountAmountWithoutGST As Decimal
    ''' <summary>
    ''' The document-level GST totals are stored, not derived. They are not recomputed from the item
    ''' GST amount and the discount GST amount.
    ''' </summary>
    Private _DocumentTotalGSTAmount As Decimal
    Private _DocumentTotalLocalGSTAmount As Decimal
    ''' <summary>
    ''' Account for the discount's GST, kept apart from AccountNoDiscount and AccountNoTax. All
    ''' three may hold the same text.
    ''' </summary>
    Private _AccountNoGSTForDiscount As String
    Private _IsDeferredGST As String
    ''' <summary>
    ''' GSTDocumentDate is separate from DocumentDate and may be Nothing. Nothing here keeps the two
    ''' equal.
    ''' </summary>
    Private _GSTDocumentDate As Nullable(Of Date)
    ''' <summary>
    ''' Purchase group key, stored as text with no lookup. It is Nothing on a new record.
    ''' </summary>
    Private _AcPurchaseGroupMID As String
    Private _DocumentItemGSTAdjustmentAmount_SRCA_C As Decimal
    Private _DocumentItemLocalGSTAdjustmentAmount_SRCA_C As Decimal
    ''' <summary>
    ''' Free text, Nothing on a new record. IsEnableSVT and IsEnableSLT do not depend on whether it
    ''' is filled.
    ''' </summary>
    Private _SSTExemptionCertNumber As String
    Private _IsEnableSVT As String
    Private _IsEnableSLT As String
    ''' <summary>
    ''' Defaults to "N", yet the e-invoice fields after it still get their own defaults in the
    ''' constructor.
    ''' </summary>
    Private _IsEnableEInvoiceMYS As String
    Private _AcEInvoiceDocumentFlowID As String
    ''' <summary>
    ''' Both status IDs start as Nothing, unlike the flow ID. Under Visual Basic's = operator,
    ''' AcEInvoiceDocumentStatusID = "" is True on a new record while AcEInvoiceDocumentFlowID = ""
    ''' is False.
    ''' </summary>
    Private _AcEInvoiceDocumentStatusID As String
    Private _AcEInvoiceDocumentOverallStatusID As String
    ''' <summary>
    ''' Each eligibility window is a From/To pair of nullable dates. Either end may be Nothing, and
    ''' nothing checks that From is not later than To.
    ''' </summary>
    Private _ConsolidatedEInvoiceEligibleSubmitDateFrom As Nullable(Of Date)
    Private _ConsolidatedEInvoiceEligibleSubmitDateTo As Nullable(Of Date)
    ''' <summary>
    ''' The consolidated scheduled date is not checked to fall inside the consolidated From/To
    ''' window above it.
    ''' </summary>
    Private _ConsolidatedEInvoiceScheduledSubmitDate As Nullable(Of Date)
    Private _EInvoiceEligibleSubmitDateFrom As Nullable(Of Date)
    Private _EInvoiceEligibleSubmitDateTo As Nullable(Of Date)
    ''' <summary>
    ''' The scheduled submit date is not checked to fall inside the submit window above it either. A
    ''' date past the To end is stored as given.
    ''' </summary>
    Private _EInvoiceEligibleScheduledSubmitDate As Nullable(Of Date)
    ''' <summary>
    ''' The reject-request window and the cancel window are separate pairs. Filling one leaves the
    ''' other at Nothing.
    ''' </summary>
    Private _EInvoiceEligibleRequestRejectDateFrom As Nullable(Of Date)
    Private _EInvoiceEligibleRequestRejectDateTo As Nullable(Of Date)
    Private _EInvoiceEligibleCancelDateFrom As Nullable(Of Date)
    Private _EInvoiceEligibleCancelDateTo As Nullable(Of Date)
    ''' <summary>
    ''' Starts as "N". EInvoiceDocumentNumber_Consolidated is stored separately from
    ''' EInvoiceDocumentNumber, whatever this flag holds.
    ''' </summary>
    Private _IsConsolidatedEInvoice As String
    ''' <summary>
    ''' The consolidated document number is accepted even while IsConsolidatedEInvoice is "N", and
    ''' it is not cleared when the flag changes.
    ''' </summary>
    Private _EInvoiceDocumentNumber_Consolidated As String
    ''' <summary>
    ''' The registered names of supplier and buyer are free text. Neither is taken from AcSupplierID
    ''' or AcCompanyID.
    ''' </summary>
    Private _EInvoiceRegName_Supplier As String
    Private _EInvoiceRegName_Buyer As String
    ''' <summary>
    ''' TIN as text with no format check. A TIN with surrounding spaces is kept with its spaces.
    ''' </summary>
    Private _EInvoiceRegTIN_Supplier As String
    ''' <summary>
    ''' Supplier registration numbers are stored twice: once in this general field and once in the
    ''' per-type fields below. The class does not copy one into the other.
    ''' </summary>
    Private _EInvoiceRegNumber_Supplier As String
    Private _EInvoiceSupplierIsMalaysian As String
    ''' <summary>
    ''' Registration type as text. It defaults to "BRN", and any other text is accepted.
    ''' </summary>
    Private _EInvoiceSupplierRegType As String
    ''' <summary>
    ''' The four supplier per-type numbers are separate Strings. Several may be filled at once, and
    ''' none is copied into EInvoiceRegNumber_Supplier.
    ''' </summary>
    Private _EInvoiceSupplierRegNumber_NRIC As String
    Private _EInvoiceSupplierRegNumber_PASSPORT As String
    Private _EInvoiceSupplierRegNumber_BRN As String
    Private _EInvoiceSupplierRegNumber_ARMY As String
    ''' <summary>
    ''' The supplier SST number is text and does not depend on IsEnableSVT or IsEnableSLT.
    ''' </summary>
    Private _EInvoiceRegSSTNumber_Supplier As String
    ''' <summary>
    ''' Only the supplier has a tourism tax number. The buyer side has no such field.
    ''' </summary>
    Private _EInvoiceRegTourismTaxRegNumber_Supplier As String
    ''' <summary>
    ''' Stored with no format check, so any text is kept as given, including text without an @ sign.
    ''' </summary>
    Private _EInvoiceRegEmail_Supplier As String
    ''' <summary>
    ''' Stored as a key only. EInvoiceRegBusinessActivityDescription_Supplier beside it is not
    ''' looked up or filled from it.
    ''' </summary>
    Private _AcEInvoiceSupplierMSICID_Supplier As String
    Private _EInvoiceRegBusinessActivityDescription_Supplier As String
    ''' <summary>
    ''' The buyer TIN is stored apart from EInvoiceShippingRecipientTIN. Neither is copied into the
    ''' other.
    ''' </summary>
    Private _EInvoiceRegTIN_Buyer As String
    ''' <summary>
    ''' The buyer's general registration number sits beside the per-type fields below. Like the
    ''' supplier's, it is not kept in step with them.
    ''' </summary>
    Private _EInvoiceRegNumber_Buyer As String
    Private _EInvoiceBuyerIsMalaysian As String
    ''' <summary>
    ''' The buyer registration type starts as "BRN", and the buyer per-type numbers below start as
    ''' Nothing.
    ''' </summary>
    Private _EInvoiceBuyerRegType As String
    Private _EInvoiceBuyerRegNumber_NRIC As String
    Private _EInvoiceBuyerRegNumber_PASSPORT As String
    Private _EInvoiceBuyerRegNumber_BRN As String
    Private _EInvoiceBuyerRegNumber_ARMY As String
    ''' <summary>
    ''' The buyer has an SST number and an email but no tourism tax, MSIC or business activity
    ''' field. Those exist only for the supplier.
    ''' </summary>
    Private _EInvoiceRegSSTNumber_Buyer As String
    Private _EInvoiceRegEmail_Buyer As String
    ''' <summary>
    ''' Each party's address uses lines numbered 0, 1 and 2, then postal zone, city name, and state
    ''' and country keys. No line is required here.
    ''' </summary>
    Private _EInvoiceAddressLine0_Supplier As String
    Private _EInvoiceAddressLine1_Supplier As String
    Private _EInvoiceAddressLine2_Supplier As String
    Private _EInvoiceAddressPostalZone_Supplier As String
    Private _EInvoiceAddressCityName_Supplier As String
    ''' <summary>
    ''' State and country are stored as keys, so the class does not check that the state belongs to
    ''' the country.
    ''' </summary>
    Private _AcEInvoiceAddressStateID_Supplier As String
    Private _AcEInvoiceAddressCountryID_Supplier As String
    ''' <summary>
    ''' The buyer address lines are independent of the supplier's and of the shipping recipient's.
    ''' None is filled from another.
    ''' </summary>
    Private _EInvoiceAddressLine0_Buyer As String
    Private _EInvoiceAddressLine1_Buyer As String
    Private _EInvoiceAddressLine2_Buyer As String
    Private _EInvoiceAddressPostalZone_Buyer As String
    Private _EInvoiceAddressCityName_Buyer As String
    Private _AcEInvoiceAddressStateID_Buyer As String
    Private _AcEInvoiceAddressCountryID_Buyer As String
    ''' <summary>
    ''' Contact numbers are text, so leading zeros and a plus sign are kept as typed.
    ''' </summary>
    Private _EInvoiceRegContactNumber_Supplier As String
    Private _EInvoiceRegContactNumber_Buyer As String
    ''' <summary>
    ''' Stored as text. Nothing here parses or compares it.
    ''' </summary>
    Private _EInvoiceVersion As String
    ''' <summary>
    ''' Document type key, Nothing until set. It does not select which other fields must be filled.
    ''' </summary>
    Private _AcEInvoiceDocumentTypeID As String
    ''' <summary>
    ''' The e-invoice document number is separate from SupplierInvoiceNumber and RefDocumentNo. It
    ''' is not copied from either of them.
    ''' </summary>
    Private _EInvoiceDocumentNumber As String
    ''' <summary>
    ''' The original validation UUID is held apart from EInvoiceValidationUUID. Setting either one
    ''' never changes the other.
    ''' </summary>
    Private _EInvoiceValidationUUID_Original As String
    ''' <summary>
    ''' The cancel reason is free text, Nothing until set. It is kept separately from
    ''' EInvoiceCancelRequestBody, which is not built from it here.
    ''' </summary>
    Private _EInvoiceCancelReason As String
    ''' <summary>
    ''' EInvoiceDate and EInvoiceDateTime are separate nullable fields. Nothing keeps the date part
    ''' of one equal to the other.
    ''' </summary>
    Private _EInvoiceDate As Nullable(Of Date)
    Private _EInvoiceDateTime As Nullable(Of Date)
    ''' <summary>
    ''' Held as one String. This class neither produces nor verifies it, and changing any other
    ''' field leaves it as stored.
    ''' </summary>
    Private _EInvoiceIssuerDigitalSignature As String
    Private _AcEInvoiceCurrencyID As String
    ''' <summary>
    ''' Stored independently of CurrencyRate and with a different default. The two rates can differ
    ''' on the same record.
    ''' </summary>
    Private _EInvoiceCurrencyRate As Decimal
    ''' <summary>
    ''' Billing frequency key. The billing period dates after it are not checked against it.
    ''' </summary>
    Private _AcEInvoiceBillingFrequencyID As String
    ''' <summary>
    ''' The billing period start and end are nullable and unchecked, so an end before the start is
    ''' stored as given.
    ''' </summary>
    Private _EInvoiceBillingPeriodStartDate As Nullable(Of Date)
    Private _EInvoiceBillingPeriodEndDate As Nullable(Of Date)
    ''' <summary>
    ''' One tax type ID covers the whole document in this header, and the amount fields beside it
    ''' each hold a single Decimal.
    ''' </summary>
    Private _AcEInvoiceItemTaxTypeID_Document As String
    ''' <summary>
    ''' Despite PerTaxType in their names, each of these is a single Decimal. The header therefore
    ''' holds one tax amount and one taxable amount, matching the single tax type ID.
    ''' </summary>
    Private _EInvoiceDocumentTaxAmountPerTaxType As Decimal
    Private _EInvoiceDocumentTotalTaxableAmountPerTaxType As Decimal
    Private _EInvoiceDocumentTaxExemptionDetails As String
    ''' <summary>
    ''' The exempted amount is not checked against the taxable amount. Both may be filled, or
    ''' neither.
    ''' </summary>
    Private _EInvoiceDocumentAmountExemptedFromTax As Decimal
    Private _EInvoiceTotalExcludingTax As Decimal
    Private _EInvoiceTotalIncludingTax As Decimal
    Private _EInvoiceTotalNetAmount As Decimal
    Private _EInvoiceTotalDiscountValue As Decimal
    Private _EInvoiceTotalFeeChargeAmount As Decimal
    Private _EInvoiceTotalTaxAmount As Decimal
    Private _EInvoiceTotalPayableAmount As Decimal
    Private _EInvoiceRoundingAmount As Decimal
    ''' <summary>
    ''' Payment mode key as text. EInvoiceSupplierBankAccountNumber is not required by any mode
    ''' here.
    ''' </summary>
    Private _AcEInvoicePaymentModeID As String
    ''' <summary>
    ''' Kept as text, so leading zeros in an account number survive, which a numeric type would
    ''' drop.
    ''' </summary>
    Private _EInvoiceSupplierBankAccountNumber As String
    Private _EInvoicePaymentTerms As String
    ''' <summary>
    ''' The prepayment amount, its date, its date-time and its reference are independent of one
    ''' another. An amount can be stored with no date, and a date with a 0 amount.
    ''' </summary>
    Private _EInvoicePrePaymentAmount As Decimal
    Private _EInvoicePrePaymentDate As Nullable(Of Date)
    Private _EInvoicePrePaymentDateTime As Nullable(Of Date)
    ''' <summary>
    ''' The prepayment reference and the bill reference are separate Strings, and neither is checked
    ''' for uniqueness.
    ''' </summary>
    Private _EInvoicePrePaymentReferenceNumber As String
    Private _EInvoiceBillReferenceNumber As String
    ''' <summary>
    ''' The shipping recipient fields are stored whatever this flag holds. Setting it to "N" does
    ''' not clear them.
    ''' </summary>
    Private _EInvoiceIsShippingRecipientApplicable As String
    ''' <summary>
    ''' Starts as "Y". It copies nothing: the shipping recipient name and address stay as stored,
    ''' and the buyer address is not read.
    ''' </summary>
    Private _EInvoiceIsBillingSameAsShipping As String
    Private _EInvoiceShippingRecipientName As String
    Private _EInvoiceShippingRecipientAddressLine0 As String
    Private _EInvoiceShippingRecipientAddressLine1 As String
    Private _EInvoiceShippingRecipientAddressLine2 As String
    Private _EInvoiceShippingRecipientAddressPostalZone As String
    Private _EInvoiceShippingRecipientAddressCityName As String
    Private _AcEInvoiceAddressStateID_ShippingRecipient As String
    Private _AcEInvoiceAddressCountryID_ShippingRecipient As String
    ''' <summary>
    ''' The recipient TIN is text and does not depend on EInvoiceIsShippingRecipientApplicable.
    ''' </summary>
    Private _EInvoiceShippingRecipientTIN As String
    Private _EInvoiceShippingRecipientRegNumber As String
    Private _EInvoiceShippingRecipientIsMalaysian As String
    Private _EInvoiceShippingRecipientRegType As String
    Private _EInvoiceShippingRecipientRegNumber_NRIC As String
    Private _EInvoiceShippingRecipientRegNumber_PASSPORT As String
    Private _EInvoiceShippingRecipientRegNumber_BRN As String
    Private _EInvoiceShippingRecipientRegNumber_ARMY As String
    ''' <summary>
    ''' The customs form references, Incoterms, free trade agreement and exporter authorisation are
    ''' independent text fields, all Nothing on a new record.
    ''' </summary>
    Private _EInvoiceCustomsFormReferenceNumber As String
    Private _EInvoiceIncoterms As String
    Private _EInvoiceFreeTradeAgreement As String
    Private _EInvoiceAuthorisationNumberForCertifiedExporter As String
    Private _EInvoiceCustomsFormNo2ReferenceNumber As String
    ''' <summary>
    ''' The additional discount and fee amounts are stored alongside EInvoiceTotalDiscountValue and
    ''' EInvoiceTotalFeeChargeAmount. The totals are not derived from them here.
    ''' </summary>
    Private _EInvoiceAdditionalDiscountAmount As Decimal
    Private _EInvoiceAdditionalFeeAmount As Decimal
    Private _EInvoiceOtherChargesIsEnabled As String
    Private _EInvoiceOtherChargesAmount As Decimal
    ''' <summary>
    ''' The reason is kept as free text whatever EInvoiceOtherChargesIsEnabled holds.
    ''' </summary>
    Private _EInvoiceOtherChargesReason As String
    ''' <summary>
    ''' The submission UUID, the validation UUID and the submission document UUID are three distinct
    ''' fields. Each one is filled independently.
    ''' </summary>
    Private _EInvoiceSubmissionUUID As String
    Private _EInvoiceValidationUUID As String
    ''' <summary>
    ''' Like EInvoiceDate and EInvoiceDateTime, the validation date and date-time are separate
    ''' nullable fields and are not kept in step.
    ''' </summary>
    Private _EInvoiceValidationDateTime As Nullable(Of Date)
    Private _EInvoiceValidationDate As Nullable(Of Date)
    ''' <summary>
    ''' Text only. Nothing here builds it from EInvoiceValidationUUID or checks that it is a
    ''' well-formed URI.
    ''' </summary>
    Private _EInvoiceValidationLink As String
    Private _EInvoiceSubmissionDocumentUUID As String
    ''' <summary>
    ''' The invoice code number is stored apart from EInvoiceDocumentNumber. The two may differ.
    ''' </summary>
    Private _EInvoiceSubmissionDocumentInvoiceCodeNumber As String
    Private _EInvoiceSubmissionDocumentIsRejected As String
    ''' <summary>
    ''' The four rejected error fields are filled independently of the rejected flag above. A "Y"
    ''' there with these left as Nothing is accepted.
    ''' </summary>
    Private _EInvoiceSubmissionDocumentRejectedErrorCode As String
    Private _EInvoiceSubmissionDocumentRejectedErrorMessage As String
    Private _EInvoiceSubmissionDocumentRejectedErrorTarget As String
    Private _EInvoiceSubmissionDocumentRejectedErrorDetails As String
    ''' <summary>
    ''' The request date, request by and request body are filled separately. A body may be stored
    ''' with no date.
    ''' </summary>
    Private _EInvoiceSubmissionRequestDate As Nullable(Of Date)
    Private _EInvoiceSubmissionRequestBy As String
    ''' <summary>
    ''' Request and response bodies are held as whole strings, with no size limit or format check in
    ''' this class.
    ''' </summary>
    Private _EInvoiceSubmissionRequestBody As String
    Private _EInvoiceSubmissionResponseDate As Nullable(Of Date)
    ''' <summary>
    ''' The response by and response body are stored separately from the request fields, and neither
    ''' side is derived from the other.
    ''' </summary>
    Private _EInvoiceSubmissionResponseBy As String
    Private _EInvoiceSubmissionResponseBody As String
    Private _EInvoiceSubmissionResponseIsError As String
    ''' <summary>
    ''' The HTTP status code is a String, not an Integer. Compare it as text, e.g. "400" rather than
    ''' 400.
    ''' </summary>
    Private _EInvoiceSubmissionResponseErrorHttpStatusCode As String
    ''' <summary>
    ''' Error code, message, target and details are separate Strings. None is parsed out of
    ''' EInvoiceSubmissionResponseBody here.
    ''' </summary>
    Private _EInvoiceSubmissionResponseErrorCode As String
    Private _EInvoiceSubmissionResponseErrorMessage As String
    Private _EInvoiceSubmissionResponseErrorTarget As String
    Private _EInvoiceSubmissionResponseErrorDetails As String
    ''' <summary>
    ''' The get-submission request and response fields mirror the submission ones one for one but
    ''' are separate storage. Filling one set leaves the other unchanged.
    ''' </summary>
    Private _EInvoiceGetSubmissionRequestDate As Nullable(Of Date)
    Private _EInvoiceGetSubmissionRequestBy As String
    Private _EInvoiceGetSubmissionRequestBody As String
    Private _EInvoiceGetSubmissionResponseDate As Nullable(Of Date)
    Private _EInvoiceGetSubmissionResponseBy As String
    Private _EInvoiceGetSubmissionResponseBody As String
    Private _EInvoiceGetSubmissionResponseIsError As String
    Private _EInvoiceGetSubmissionResponseErrorHttpStatusCode As String
    Private _EInvoiceGetSubmissionResponseErrorCode As String
    Private _EInvoiceGetSubmissionResponseErrorMessage As String
    Private _EInvoiceGetSubmissionResponseErrorTarget As String
    Private _EInvoiceGetSubmissionResponseErrorDetails As String
    ''' <summary>
    ''' The submission UUID read back here is a separate field from EInvoiceSubmissionUUID and is
    ''' not compared with it.
    ''' </summary>
    Private _EInvoiceGetSubmissionOutputSubmissionUUID As String
    ''' <summary>
    ''' The document count is the only Integer among the get-submission outputs. Every identifier
    ''' and status beside it is a String.
    ''' </summary>
    Private _EInvoiceGetSubmissionOutputDocumentCount As Integer
    Private _EInvoiceGetSubmissionOutputDateTimeReceived As Nullable(Of Date)
    ''' <summary>
    ''' The overall status text read back is kept apart from AcEInvoiceDocumentOverallStatusID.
    ''' Neither is set from the other.
    ''' </summary>
    Private _EInvoiceGetSubmissionOutputOverallStatus As String
    ''' <summary>
    ''' The document UUID read back is stored beside EInvoiceSubmissionDocumentUUID. A mismatch
    ''' between the two is kept as given.
    ''' </summary>
    Private _EInvoiceGetSubmissionOutputDocumentUUID As String
    Private _EInvoiceGetSubmissionOutputDocumentSubmissionUUID As String
    ''' <summary>
    ''' The long ID is held as text with no length or format check.
    ''' </summary>
    Private _EInvoiceGetSubmissionOutputDocumentLongID As String
    ''' <summary>
    ''' The internal ID read back is not compared with EInvoiceDocumentNumber or
    ''' SupplierInvoiceNumber.
    ''' </summary>
    Private _EInvoiceGetSubmissionOutputDocumentInternalID As String
    Private _EInvoiceGetSubmissionOutputDocumentTypeName As String
    Private _EInvoiceGetSubmissionOutputDocumentTypeVersionName As String
    ''' <summary>
    ''' The issuer and receiver details read back are stored beside the supplier and buyer
    ''' registration fields, and they do not overwrite them.
    ''' </summary>
    Private _EInvoiceGetSubmissionOutputDocumentIssuerTIN As String
    Private _EInvoiceGetSubmissionOutputDocumentIssuerName As String
    Private _EInvoiceGetSubmissionOutputDocumentReceiverID As String
    Private _EInvoiceGetSubmissionOutputDocumentReceiverName As String
    ''' <summary>
    ''' The issued, received and validated times read back are three nullable fields. Their order is
    ''' not checked.
    ''' </summary>
    Private _EInvoiceGetSubmissionOutputDocumentDateTimeIssued As Nullable(Of Date)
    Private _EInvoiceGetSubmissionOutputDocumentDateTimeReceived As Nullable(Of Date)
    Private _EInvoiceGetSubmissionOutputDocumentDateTimeValidated As Nullable(Of Date)
    ''' <summary>
    ''' These are the totals as read back from get-submission. They are stored beside this record's
    ''' own totals and are never compared with them.
    ''' </summary>
    Private _EInvoiceGetSubmissionOutputDocumentTotalSales As Decimal
    Private _EInvoiceGetSubmissionOutputDocumentTotalDiscount As Decimal
    Private _EInvoiceGetSubmissionOutputDocumentNetAmount As Decimal
    Private _EInvoiceGetSubmissionOutputDocumentTotal As Decimal
    ''' <summary>
    ''' The document status read back is text beside AcEInvoiceDocumentStatusID. The class does not
    ''' translate one into the other.
    ''' </summary>
    Private _EInvoiceGetSubmissionOutputDocumentStatus As String
    ''' <summary>
    ''' Cancel and reject-request times reported by get-submission are nullable, and they stay
    ''' Nothing when none was stored.
    ''' </summary>
    Private _EInvoiceGetSubmissionOutputCancelDateTime As Nullable(Of Date)
    Private _EInvoiceGetSubmissionOutputRejectRequestDateTime As Nullable(Of Date)
    ''' <summary>
    ''' The status reason is free text, Nothing until a response is stored.
    ''' </summary>
    Private _EInvoiceGetSubmissionOutputDocumentStatusReason As String
    ''' <summary>
    ''' The read-back creator ID is stored apart from CreateBy and is not compared with it.
    ''' </summary>
    Private _EInvoiceGetSubmissionOutputDocumentCreatedByUserID As String
    ''' <summary>
    ''' The cancel request and response fields follow the same pattern as the submission set, with
    ''' their own date, by, body and error fields.
    ''' </summary>
    Private _EInvoiceCancelRequestDate As Nullable(Of Date)
    Private _EInvoiceCancelRequestBy As String
    ''' <summary>
    ''' The cancel request body is held whole, in the same way as the submission request body.
    ''' </summary>
    Private _EInvoiceCancelRequestBody As String
    Private _EInvoiceCancelResponseDate As Nullable(Of Date)
    Private _EInvoiceCancelResponseBy As String
    Private _EInvoiceCancelResponseBody As String
    ''' <summary>
    ''' Starts as "N". The cancel error fields beside it stay Nothing until a caller fills them.
    ''' </summary>
    Private _EInvoiceCancelResponseIsError As String
    Private _EInvoiceCancelResponseErrorHttpStatusCode As String
    Private _EInvoiceCancelResponseErrorCode As String
    Private _EInvoiceCancelResponseErrorMessage As String
    Private _EInvoiceCancelResponseErrorTarget As String
    Private _EInvoiceCancelResponseErrorDetails As String
    ''' <summary>
    ''' Integer counter for e-invoice processing. It is separate from Stamp, and this class never
    ''' changes it.
    ''' </summary>
    Private _EInvoiceProcessStamp As Integer
    ''' <summary>
    ''' Process name, by, start and end are stored independently. An end date earlier than the start
    ''' date is kept as given.
    ''' </summary>
    Private _EInvoiceProcessName As String
    Private _EInvoiceProcessBy As String
    Private _EInvoiceProcessStartDate As Nullable(Of Date)
    Private _EInvoiceProcessEndDate As Nullable(Of Date)
    ''' <summary>
    ''' The process log is a single free-text string with no append logic here. Assigning it
    ''' replaces the earlier text.
    ''' </summary>
    Private _EInvoiceProcessLog As String
    ''' <summary>
    ''' Stored as text, Nothing on a new record. Nothing here builds or checks it.
    ''' </summary>
    Private _EInvoiceSEPSelfServiceUrl As String
    ''' <summary>
    ''' The match type, document number and reference number are three separate Strings. No link
    ''' between them is checked here.
    ''' </summary>
    Private _EInvoiceMatchType As String
    Private _EInvoiceMatchDocumentNo As String
    Private _EInvoiceMatchReferenceNumber As String
    ''' <summary>
    ''' Advance cost in document currency. Its local counterpart below is set independently.
    ''' </summary>
    Private _DocumentItemAdvanceCostAmount As Decimal
    Private _DocumentItemLocalAdvanceCostAmount As Decimal
    ''' <summary>
    ''' Gets no default, so a new record holds Nothing here even though both advance cost amounts
    ''' start at 0.
    ''' </summary>
    Private _AdvanceCostCalculationMethod As String

    ''' <summary>
    ''' Assigning Nothing to the key returns this field to its new-record state. Nothing stops a key
    ''' from being replaced after it was set.
    ''' </summary>
    Public Property AcSupInvoiceMID() As String
        Get
            Return _AcSupInvoiceMID
        End Get
        Set(value As String)
            _AcSupInvoiceMID = value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the supplier key without touching the e-invoice supplier fields. Changing
    ''' supplier therefore leaves the old registration name, TIN and address in place.
    ''' </summary>
    Public Property AcSupplierID() As String
        Get
            Return _AcSupplierID
        End Get
        Set(value As String)
            _AcSupplierID = value
        End Set
    End Property

    ''' <summary>
    ''' Any text is accepted, with no lookup against a list of locations.
    ''' </summary>
    Public Property AcLocationID() As String
        Get
            Return _AcLocationID
        End Get
        Set(value As String)
            _AcLocationID = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning Nothing to this Date property stores Date's default value rather than a null. A
    ''' missing document date therefore cannot be told apart from that value.
    ''' </summary>
    Public Property DocumentDate() As Date
        Get
            ' A new record reads Date.MinValue here, so a test against Date.MinValue finds a date
            ' that was never assigned.
            Return _DocumentDate
        End Get
        Set(value As Date)
            ' The whole value is stored, time of day and Kind included. Nothing truncates it, so a
            ' value with a time of 10:30 reads back with 10:30.
            _DocumentDate = value
        End Set
    End Property

    ''' <summary>
    ''' The term key is stored as given. EInvoicePaymentTerms stays as it was.
    ''' </summary>
    Public Property AcTermID() As String
        Get
            Return _AcTermID
        End Get
        Set(value As String)
            _AcTermID = value
        End Set
    End Property

    Public Property SupplierDONumber() As String
        Get
            Return _SupplierDONumber
        End Get
        Set(value As String)
            _SupplierDONumber = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the supplier's own invoice number exactly as given, with no trimming, so " 123" and
    ''' "123" are different values.
    ''' </summary>
    Public Property SupplierInvoiceNumber() As String
        Get
            Return _SupplierInvoiceNumber
        End Get
        Set(value As String)
            _SupplierInvoiceNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the Decimal with its scale: 100.50 reads back as 100.50 and 100.5 as 100.5. They
    ''' compare equal but format differently.
    ''' </summary>
    Public Property DocumentItemGrossTotal() As Decimal
        Get
            Return _DocumentItemGrossTotal
        End Get
        Set(value As Decimal)
            _DocumentItemGrossTotal = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning Nothing to a Decimal property in Visual Basic stores 0, so a caller cannot mark
    ''' this total as missing.
    ''' </summary>
    Public Property DocumentItemDiscountTotal() As Decimal
        Get
            Return _DocumentItemDiscountTotal
        End Get
        Set(value As Decimal)
            _DocumentItemDiscountTotal = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given. A tax total larger than DocumentItemTotalPrice is accepted.
    ''' </summary>
    Public Property DocumentItemTaxTotal() As Decimal
        Get
            Return _DocumentItemTaxTotal
        End Get
        Set(value As Decimal)
            _DocumentItemTaxTotal = value
        End Set
    End Property

    ''' <summary>
    ''' The item total price is not derived from the gross and discount totals. Each of the three is
    ''' set on its own.
    ''' </summary>
    Public Property DocumentItemTotalPrice() As Decimal
        Get
            Return _DocumentItemTotalPrice
        End Get
        Set(value As Decimal)
            _DocumentItemTotalPrice = value
        End Set
    End Property

    ''' <summary>
    ''' Any text is stored, including Nothing. The discount amount stays as it was whatever type is
    ''' assigned.
    ''' </summary>
    Public Property DocumentDiscountType() As String
        Get
            Return _DocumentDiscountType
        End Get
        Set(value As String)
            _DocumentDiscountType = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts negative values and values above DocumentItemTotalPrice alike. A discount of 150.00
    ''' on an item total of 100.00 is stored as given.
    ''' </summary>
    Public Property DocumentDiscountAmount() As Decimal
        Get
            Return _DocumentDiscountAmount
        End Get
        Set(value As Decimal)
            _DocumentDiscountAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Not computed on read. With DocumentItemTotalPrice at 100.00 and DocumentDiscountAmount at
    ''' 10.00, the getter returns the last assigned value, 0 on a new record, not 90.00.
    ''' </summary>
    Public Property DocumentNetAmount() As Decimal
        Get
            Return _DocumentNetAmount
        End Get
        Set(value As Decimal)
            _DocumentNetAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts negative and positive balances alike, e.g. -0.02 or 0.03, with no limit on size.
    ''' </summary>
    Public Property DocumentCentBalance() As Decimal
        Get
            Return _DocumentCentBalance
        End Get
        Set(value As Decimal)
            _DocumentCentBalance = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored final amount. It is not rebuilt from DocumentNetAmount and
    ''' DocumentCentBalance.
    ''' </summary>
    Public Property DocumentFinalAmount() As Decimal
        Get
            Return _DocumentFinalAmount
        End Get
        Set(value As Decimal)
            _DocumentFinalAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Changing the currency key neither resets CurrencyRate to 1 nor alters any amount. A record
    ''' moved to another currency keeps the old rate until a caller sets it.
    ''' </summary>
    Public Property AcCurrencyID() As String
        Get
            Return _AcCurrencyID
        End Get
        Set(value As String)
            _AcCurrencyID = value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts 0 and negative rates unchanged, and it does not touch any local amount
    ''' already stored.
    ''' </summary>
    Public Property CurrencyRate() As Decimal
        Get
            ' Decimal division by a 0 rate throws DivideByZeroException, so a caller dividing by
            ' this value must allow for a rate that was set to 0.
            Return _CurrencyRate
        End Get
        Set(value As Decimal)
            _CurrencyRate = value
        End Set
    End Property

    Public Property DocumentLocalItemTaxTotal() As Decimal
        Get
            Return _DocumentLocalItemTaxTotal
        End Get
        Set(value As Decimal)
            _DocumentLocalItemTaxTotal = value
        End Set
    End Property

    ''' <summary>
    ''' Local counterpart of DocumentItemTotalPrice. The two are stored separately and may be set in
    ''' either order.
    ''' </summary>
    Public Property DocumentLocalItemTotalPrice() As Decimal
        Get
            Return _DocumentLocalItemTotalPrice
        End Get
        Set(value As Decimal)
            _DocumentLocalItemTotalPrice = value
        End Set
    End Property

    ''' <summary>
    ''' Local discount amount, stored apart from DocumentDiscountAmount. Setting either one leaves
    ''' the other unchanged.
    ''' </summary>
    Public Property DocumentLocalDiscountAmount() As Decimal
        Get
            Return _DocumentLocalDiscountAmount
        End Get
        Set(value As Decimal)
            _DocumentLocalDiscountAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Local net amount, not derived from the local item total and local discount. It reads 0 until
    ''' assigned.
    ''' </summary>
    Public Property DocumentLocalNetAmount() As Decimal
        Get
            Return _DocumentLocalNetAmount
        End Get
        Set(value As Decimal)
            _DocumentLocalNetAmount = value
        End Set
    End Property

    ''' <summary>
    ''' The local cent balance accepts any sign and is not derived from DocumentCentBalance.
    ''' </summary>
    Public Property DocumentLocalCentBalance() As Decimal
        Get
            Return _DocumentLocalCentBalance
        End Get
        Set(value As Decimal)
            _DocumentLocalCentBalance = value
        End Set
    End Property

    ''' <summary>
    ''' Set independently of DocumentFinalAmount and CurrencyRate. Assigning 0 here is accepted even
    ''' when DocumentFinalAmount is not 0.
    ''' </summary>
    Public Property DocumentLocalFinalAmount() As Decimal
        Get
            Return _DocumentLocalFinalAmount
        End Get
        Set(value As Decimal)
            _DocumentLocalFinalAmount = value
        End Set
    End Property

    ''' <summary>
    ''' The reference is text with no lookup. Assigning a number that matches no record is accepted.
    ''' </summary>
    Public Property RefDocumentNo() As String
        Get
            Return _RefDocumentNo
        End Get
        Set(value As String)
            _RefDocumentNo = value
        End Set
    End Property

    ''' <summary>
    ''' Remark text is stored in full, with no length limit or trimming here. Both Nothing and ""
    ''' are accepted.
    ''' </summary>
    Public Property DocumentRemark() As String
        Get
            Return _DocumentRemark
        End Get
        Set(value As String)
            _DocumentRemark = value
        End Set
    End Property

    ''' <summary>
    ''' Each extra remark property reads and writes only its own field. Assigning ExtraRemark1
    ''' leaves ExtraRemark2 to ExtraRemark4 as they were.
    ''' </summary>
    Public Property ExtraRemark1() As String
        Get
            Return _ExtraRemark1
        End Get
        Set(value As String)
            _ExtraRemark1 = value
        End Set
    End Property

    Public Property ExtraRemark2() As String
        Get
            Return _ExtraRemark2
        End Get
        Set(value As String)
            _ExtraRemark2 = value
        End Set
    End Property

    Public Property ExtraRemark3() As String
        Get
            Return _ExtraRemark3
        End Get
        Set(value As String)
            _ExtraRemark3 = value
        End Set
    End Property

    Public Property ExtraRemark4() As String
        Get
            Return _ExtraRemark4
        End Get
        Set(value As String)
            _ExtraRemark4 = value
        End Set
    End Property

    ''' <summary>
    ''' The note is stored whole and is not merged with DocumentRemark or the extra remarks.
    ''' </summary>
    Public Property DocumentNote() As String
        Get
            Return _DocumentNote
        End Get
        Set(value As String)
            _DocumentNote = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing for a record whose IsCancel was never assigned. Callers that test for "Y" or
    ''' "N" should allow for that.
    ''' </summary>
    Public Property IsCancel() As String
        Get
            ' Any text comes back as stored, including "y" or "". Neither side maps it to "Y" or
            ' "N".
            Return _IsCancel
        End Get
        Set(value As String)
            ' Setting "Y" changes no amount, status or e-invoice field, so a cancelled record
            ' keeps its totals and its submission data.
            _IsCancel = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning CreateBy does not stamp CreateDate. The two are set separately.
    ''' </summary>
    Public Property CreateBy() As String
        Get
            Return _CreateBy
        End Get
        Set(value As String)
            _CreateBy = value
        End Set
    End Property

    ''' <summary>
    ''' HasValue is False until a caller stamps a date. Reading .Value before then throws
    ''' InvalidOperationException, while GetValueOrDefault returns Date.MinValue.
    ''' </summary>
    Public Property CreateDate() As Nullable(Of Date)
        Get
            Return _CreateDate
        End Get
        Set(value As Nullable(Of Date))
            _CreateDate = value
        End Set
    End Property

    ''' <summary>
    ''' EditBy is stored apart from CreateBy. Assigning one leaves the other as it was.
    ''' </summary>
    Public Property EditBy() As String
        Get
            Return _EditBy
        End Get
        Set(value As String)
            _EditBy = value
        End Set
    End Property

    ''' <summary>
    ''' Not updated when another property changes, so editing any amount leaves EditDate and EditBy
    ''' as they were.
    ''' </summary>
    Public Property EditDate() As Nullable(Of Date)
        Get
            Return _EditDate
        End Get
        Set(value As Nullable(Of Date))
            _EditDate = value
        End Set
    End Property

    ''' <summary>
    ''' Returned exactly as stored. No increment happens on read or write.
    ''' </summary>
    Public Property Stamp() As Integer
        Get
            Return _Stamp
        End Get
        Set(value As Integer)
            ' Any Integer is accepted, including a negative one or one lower than the current
            ' value.
            _Stamp = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to "N". Assigning "Y" needs no approval number to be set first.
    ''' </summary>
    Public Property DocumentIsGSTSelfBilled() As String
        Get
            Return _DocumentIsGSTSelfBilled
        End Get
        Set(value As String)
            _DocumentIsGSTSelfBilled = value
        End Set
    End Property

    ''' <summary>
    ''' The approval number is text and stays stored whatever DocumentIsGSTSelfBilled holds.
    ''' </summary>
    Public Property DocumentGSTSelfBilledApprovalNumber() As String
        Get
            Return _DocumentGSTSelfBilledApprovalNumber
        End Get
        Set(value As String)
            _DocumentGSTSelfBilledApprovalNumber = value
        End Set
    End Property

    ''' <summary>
    ''' The import declaration number is free text and is not checked against any GST flag.
    ''' </summary>
    Public Property ImportDeclarationNumber() As String
        Get
            Return _ImportDeclarationNumber
        End Get
        Set(value As String)
            _ImportDeclarationNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Setting the company key changes no location, supplier or account field.
    ''' </summary>
    Public Property AcCompanyID() As String
        Get
            Return _AcCompanyID
        End Get
        Set(value As String)
            _AcCompanyID = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored text unchanged. The constructor sets it to "N", but a caller may store
    ''' any string.
    ''' </summary>
    Public Property IsEnableGST() As String
        Get
            Return _IsEnableGST
        End Get
        Set(value As String)
            ' Switching to "N" leaves every GST amount, percent and account as stored, so a
            ' DocumentTotalGSTAmount of 60.00 still reads 60.00.
            _IsEnableGST = value
        End Set
    End Property

    ''' <summary>
    ''' The with-GST gross part is stored on its own. Setting it to 80.00 does not set the
    ''' without-GST part to the rest of any total.
    ''' </summary>
    Public Property DocumentItemGrossTotalWithGST() As Decimal
        Get
            Return _DocumentItemGrossTotalWithGST
        End Get
        Set(value As Decimal)
            _DocumentItemGrossTotalWithGST = value
        End Set
    End Property

    Public Property DocumentItemGrossTotalWithoutGST() As Decimal
        Get
            Return _DocumentItemGrossTotalWithoutGST
        End Get
        Set(value As Decimal)
            _DocumentItemGrossTotalWithoutGST = value
        End Set
    End Property

    ''' <summary>
    ''' The item discount with-GST part is matched by the local
    ''' DocumentLocalItemDiscountTotalWithGST, despite the different word in the name.
    ''' </summary>
    Public Property DocumentItemDiscountAmountWithGST() As Decimal
        Get
            Return _DocumentItemDiscountAmountWithGST
        End Get
        Set(value As Decimal)
            _DocumentItemDiscountAmountWithGST = value
        End Set
    End Property

    Public Property DocumentItemDiscountAmountWithoutGST() As Decimal
        Get
            Return _DocumentItemDiscountAmountWithoutGST
        End Get
        Set(value As Decimal)
            _DocumentItemDiscountAmountWithoutGST = value
        End Set
    End Property

    ''' <summary>
    ''' The item total price parts are document-currency only. No local with-GST or without-GST item
    ''' total price field exists here.
    ''' </summary>
    Public Property DocumentItemTotalPriceWithGST() As Decimal
        Get
            Return _DocumentItemTotalPriceWithGST
        End Get
        Set(value As Decimal)
            _DocumentItemTotalPriceWithGST = value
        End Set
    End Property

    Public Property DocumentItemTotalPriceWithoutGST() As Decimal
        Get
            Return _DocumentItemTotalPriceWithoutGST
        End Get
        Set(value As Decimal)
            _DocumentItemTotalPriceWithoutGST = value
        End Set
    End Property

    ''' <summary>
    ''' Not summed into DocumentTotalGSTAmount. Assigning 60.00 here leaves the total at 0 on a new
    ''' record until that total is set.
    ''' </summary>
    Public Property DocumentItemGSTAmount() As Decimal
        Get
            Return _DocumentItemGSTAmount
        End Get
        Set(value As Decimal)
            _DocumentItemGSTAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Local item GST amount, set independently of DocumentItemGSTAmount and CurrencyRate.
    ''' </summary>
    Public Property DocumentItemLocalGSTAmount() As Decimal
        Get
            Return _DocumentItemLocalGSTAmount
        End Get
        Set(value As Decimal)
            _DocumentItemLocalGSTAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Local gross total, stored apart from DocumentItemGrossTotal. A value of 0 here beside 100.00
    ''' there is accepted.
    ''' </summary>
    Public Property DocumentLocalItemGrossTotal() As Decimal
        Get
            Return _DocumentLocalItemGrossTotal
        End Get
        Set(value As Decimal)
            _DocumentLocalItemGrossTotal = value
        End Set
    End Property

    ''' <summary>
    ''' Local with-GST gross part. Like its document-currency counterpart, it is not checked against
    ''' DocumentLocalItemGrossTotal.
    ''' </summary>
    Public Property DocumentLocalItemGrossTotalWithGST() As Decimal
        Get
            Return _DocumentLocalItemGrossTotalWithGST
        End Get
        Set(value As Decimal)
            _DocumentLocalItemGrossTotalWithGST = value
        End Set
    End Property

    Public Property DocumentLocalItemGrossTotalWithoutGST() As Decimal
        Get
            Return _DocumentLocalItemGrossTotalWithoutGST
        End Get
        Set(value As Decimal)
            _DocumentLocalItemGrossTotalWithoutGST = value
        End Set
    End Property

    ''' <summary>
    ''' Local item discount with-GST part. Assigning it leaves DocumentItemDiscountAmountWithGST
    ''' unchanged.
    ''' </summary>
    Public Property DocumentLocalItemDiscountTotalWithGST() As Decimal
        Get
            Return _DocumentLocalItemDiscountTotalWithGST
        End Get
        Set(value As Decimal)
            _DocumentLocalItemDiscountTotalWithGST = value
        End Set
    End Property

    Public Property DocumentLocalItemDiscountTotalWithoutGST() As Decimal
        Get
            Return _DocumentLocalItemDiscountTotalWithoutGST
        End Get
        Set(value As Decimal)
            _DocumentLocalItemDiscountTotalWithoutGST = value
        End Set
    End Property

    ''' <summary>
    ''' Trade account number as text. Any string, including Nothing, is stored.
    ''' </summary>
    Public Property AccountNoTrade() As String
        Get
            Return _AccountNoTrade
        End Get
        Set(value As String)
            _AccountNoTrade = value
        End Set
    End Property

    ''' <summary>
    ''' The department key is stored as given. No job or account field depends on it here.
    ''' </summary>
    Public Property AcAccountDepartmentID() As String
        Get
            Return _AcAccountDepartmentID
        End Get
        Set(value As String)
            _AcAccountDepartmentID = value
        End Set
    End Property

    Public Property AcAccountJobID() As String
        Get
            Return _AcAccountJobID
        End Get
        Set(value As String)
            _AcAccountJobID = value
        End Set
    End Property

    ''' <summary>
    ''' The discount account is stored whether or not any discount amount is non-zero.
    ''' </summary>
    Public Property AccountNoDiscount() As String
        Get
            Return _AccountNoDiscount
        End Get
        Set(value As String)
            _AccountNoDiscount = value
        End Set
    End Property

    ''' <summary>
    ''' The tax account is stored whatever IsEnableGST or the SST switches hold.
    ''' </summary>
    Public Property AccountNoTax() As String
        Get
            Return _AccountNoTax
        End Get
        Set(value As String)
            _AccountNoTax = value
        End Set
    End Property

    ''' <summary>
    ''' The adjustment amount accepts any sign. A negative adjustment such as -0.03 is stored as
    ''' given.
    ''' </summary>
    Public Property DocumentItemGSTAdjustmentAmount() As Decimal
        Get
            Return _DocumentItemGSTAdjustmentAmount
        End Get
        Set(value As Decimal)
            _DocumentItemGSTAdjustmentAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Local adjustment amount, set separately from DocumentItemGSTAdjustmentAmount.
    ''' </summary>
    Public Property DocumentItemLocalGSTAdjustmentAmount() As Decimal
        Get
            Return _DocumentItemLocalGSTAdjustmentAmount
        End Get
        Set(value As Decimal)
            _DocumentItemLocalGSTAdjustmentAmount = value
        End Set
    End Property

    ''' <summary>
    ''' The system amount is stored as given. DocumentItemGSTAmount does not follow it.
    ''' </summary>
    Public Property DocumentItemGSTSystemAmount() As Decimal
        Get
            Return _DocumentItemGSTSystemAmount
        End Get
        Set(value As Decimal)
            _DocumentItemGSTSystemAmount = value
        End Set
    End Property

    Public Property DocumentItemLocalGSTSystemAmount() As Decimal
        Get
            Return _DocumentItemLocalGSTSystemAmount
        End Get
        Set(value As Decimal)
            _DocumentItemLocalGSTSystemAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Changing the tax ID recomputes nothing. DocumentDiscountGSTPercent and
    ''' DocumentDiscountGSTAmount keep their stored values.
    ''' </summary>
    Public Property AcTaxIDDocumentDiscount() As String
        Get
            Return _AcTaxIDDocumentDiscount
        End Get
        Set(value As String)
            _AcTaxIDDocumentDiscount = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to "Y", unlike the other GST flags, which default to "N".
    ''' </summary>
    Public Property DocumentDiscountIsGSTInclusive() As String
        Get
            ' Reads "Y" on a new record even with DocumentDiscountAmount at 0, so the flag alone
            ' does not show that a discount exists.
            Return _DocumentDiscountIsGSTInclusive
        End Get
        Set(value As String)
            ' Changing the flag neither swaps nor recomputes DocumentDiscountAmountWithGST and
            ' DocumentDiscountAmountWithoutGST.
            _DocumentDiscountIsGSTInclusive = value
        End Set
    End Property

    ''' <summary>
    ''' The caller decides the scale of this percent. Nothing here tells 10 from 0.10, and both are
    ''' stored as given.
    ''' </summary>
    Public Property DocumentDiscountGSTPercent() As Decimal
        Get
            Return _DocumentDiscountGSTPercent
        End Get
        Set(value As Decimal)
            _DocumentDiscountGSTPercent = value
        End Set
    End Property

    ''' <summary>
    ''' The discount GST amount is stored as given and may be non-zero while the percent is 0.
    ''' </summary>
    Public Property DocumentDiscountGSTAmount() As Decimal
        Get
            Return _DocumentDiscountGSTAmount
        End Get
        Set(value As Decimal)
            _DocumentDiscountGSTAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Local discount GST amount, not derived from DocumentDiscountGSTAmount and CurrencyRate.
    ''' </summary>
    Public Property DocumentLocalDiscountGSTAmount() As Decimal
        Get
            Return _DocumentLocalDiscountGSTAmount
        End Get
        Set(value As Decimal)
            _DocumentLocalDiscountGSTAmount = value
        End Set
    End Property

    ''' <summary>
    ''' The with-GST discount part is stored on its own. It is not required to equal
    ''' DocumentDiscountAmount when the inclusive flag is "Y".
    ''' </summary>
    Public Property DocumentDiscountAmountWithGST() As Decimal
        Get
            Return _DocumentDiscountAmountWithGST
        End Get
        Set(value As Decimal)
            _DocumentDiscountAmountWithGST = value
        End Set
    End Property

    Public Property DocumentDiscountAmountWithoutGST() As Decimal
        Get
            Return _DocumentDiscountAmountWithoutGST
        End Get
        Set(value As Decimal)
            _DocumentDiscountAmountWithoutGST = value
        End Set
    End Property

    ''' <summary>
    ''' The local discount parts are stored independently of their document-currency counterparts
    ''' and of each other.
    ''' </summary>
    Public Property DocumentLocalDiscountAmountWithGST() As Decimal
        Get
            Return _DocumentLocalDiscountAmountWithGST
        End Get
        Set(value As Decimal)
            _DocumentLocalDiscountAmountWithGST = value
        End Set
    End Property

    Public Property DocumentLocalDiscountAmountWithoutGST() As Decimal
        Get
            Return _DocumentLocalDiscountAmountWithoutGST
        End Get
        Set(value As Decimal)
            _DocumentLocalDiscountAmountWithoutGST = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored document GST total. It is not rebuilt from DocumentItemGSTAmount and
    ''' DocumentDiscountGSTAmount on read.
    ''' </summary>
    Public Property DocumentTotalGSTAmount() As Decimal
        Get
            Return _DocumentTotalGSTAmount
        End Get
        Set(value As Decimal)
            _DocumentTotalGSTAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Local GST total, set independently of DocumentTotalGSTAmount.
    ''' </summary>
    Public Property DocumentTotalLocalGSTAmount() As Decimal
        Get
            Return _DocumentTotalLocalGSTAmount
        End Get
        Set(value As Decimal)
            _DocumentTotalLocalGSTAmount = value
        End Set
    End Property

    ''' <summary>
    ''' The account for discount GST is text and is not required when DocumentDiscountGSTAmount is
    ''' 0.
    ''' </summary>
    Public Property AccountNoGSTForDiscount() As String
        Get
            Return _AccountNoGSTForDiscount
        End Get
        Set(value As String)
            _AccountNoGSTForDiscount = value
        End Set
    End Property

    ''' <summary>
    ''' Switching deferral on or off changes no GST amount or date, and GSTDocumentDate keeps its
    ''' value either way.
    ''' </summary>
    Public Property IsDeferredGST() As String
        Get
            Return _IsDeferredGST
        End Get
        Set(value As String)
            _IsDeferredGST = value
        End Set
    End Property

    ''' <summary>
    ''' There is no fallback to DocumentDate. A record with GSTDocumentDate unset reads Nothing,
    ''' with HasValue False, even though DocumentDate always holds a value.
    ''' </summary>
    Public Property GSTDocumentDate() As Nullable(Of Date)
        Get
            Return _GSTDocumentDate
        End Get
        Set(value As Nullable(Of Date))
            _GSTDocumentDate = value
        End Set
    End Property

    ''' <summary>
    ''' The purchase group key is stored as given and not looked up.
    ''' </summary>
    Public Property AcPurchaseGroupMID() As String
        Get
            Return _AcPurchaseGroupMID
        End Get
        Set(value As String)
            _AcPurchaseGroupMID = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, like the other adjustment amounts. Assigning here leaves
    ''' DocumentItemGSTAdjustmentAmount unchanged.
    ''' </summary>
    Public Property DocumentItemGSTAdjustmentAmount_SRCA_C() As Decimal
        Get
            Return _DocumentItemGSTAdjustmentAmount_SRCA_C
        End Get
        Set(value As Decimal)
            _DocumentItemGSTAdjustmentAmount_SRCA_C = value
        End Set
    End Property

    ''' <summary>
    ''' Local counterpart of the amount above, set on its own. It is not derived from the
    ''' document-currency value and CurrencyRate.
    ''' </summary>
    Public Property DocumentItemLocalGSTAdjustmentAmount_SRCA_C() As Decimal
        Get
            Return _DocumentItemLocalGSTAdjustmentAmount_SRCA_C
        End Get
        Set(value As Decimal)
            _DocumentItemLocalGSTAdjustmentAmount_SRCA_C = value
        End Set
    End Property

    ''' <summary>
    ''' The certificate number is kept whether or not either SST switch is "Y".
    ''' </summary>
    Public Property SSTExemptionCertNumber() As String
        Get
            Return _SSTExemptionCertNumber
        End Get
        Set(value As String)
            _SSTExemptionCertNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Any text is stored. "Y" here does not set IsEnableSLT or IsEnableGST.
    ''' </summary>
    Public Property IsEnableSVT() As String
        Get
            Return _IsEnableSVT
        End Get
        Set(value As String)
            _IsEnableSVT = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning this flag leaves IsEnableSVT and every tax amount as stored.
    ''' </summary>
    Public Property IsEnableSLT() As String
        Get
            Return _IsEnableSLT
        End Get
        Set(value As String)
            _IsEnableSLT = value
        End Set
    End Property

    ''' <summary>
    ''' Switching this to "Y" fills nothing, and switching it back to "N" clears nothing. Every
    ''' e-invoice field keeps its default or its last assigned value.
    ''' </summary>
    Public Property IsEnableEInvoiceMYS() As String
        Get
            Return _IsEnableEInvoiceMYS
        End Get
        Set(value As String)
            _IsEnableEInvoiceMYS = value
        End Set
    End Property

    ''' <summary>
    ''' Returns "Not Applicable" on a new record until a caller assigns a flow ID.
    ''' </summary>
    Public Property AcEInvoiceDocumentFlowID() As String
        Get
            ' Once a caller assigns Nothing, this returns Nothing rather than "Not Applicable".
            ' The default is not restored.
            Return _AcEInvoiceDocumentFlowID
        End Get
        Set(value As String)
            _AcEInvoiceDocumentFlowID = value
        End Set
    End Property

    ''' <summary>
    ''' The status ID is stored apart from the overall status ID, and assigning one never changes
    ''' the other.
    ''' </summary>
    Public Property AcEInvoiceDocumentStatusID() As String
        Get
            Return _AcEInvoiceDocumentStatusID
        End Get
        Set(value As String)
            _AcEInvoiceDocumentStatusID = value
        End Set
    End Property

    ''' <summary>
    ''' The overall status is not derived from AcEInvoiceDocumentStatusID or from
    ''' EInvoiceGetSubmissionOutputOverallStatus.
    ''' </summary>
    Public Property AcEInvoiceDocumentOverallStatusID() As String
        Get
            Return _AcEInvoiceDocumentOverallStatusID
        End Get
        Set(value As String)
            _AcEInvoiceDocumentOverallStatusID = value
        End Set
    End Property

    ''' <summary>
    ''' In Visual Basic, a comparison such as d &gt;= ConsolidatedEInvoiceEligibleSubmitDateFrom
    ''' yields Nothing when this end is Nothing, and an If treats that result as False.
    ''' </summary>
    Public Property ConsolidatedEInvoiceEligibleSubmitDateFrom() As Nullable(Of Date)
        Get
            Return _ConsolidatedEInvoiceEligibleSubmitDateFrom
        End Get
        Set(value As Nullable(Of Date))
            _ConsolidatedEInvoiceEligibleSubmitDateFrom = value
        End Set
    End Property

    ''' <summary>
    ''' The To end accepts a date earlier than the From end, or Nothing while From holds a date.
    ''' </summary>
    Public Property ConsolidatedEInvoiceEligibleSubmitDateTo() As Nullable(Of Date)
        Get
            Return _ConsolidatedEInvoiceEligibleSubmitDateTo
        End Get
        Set(value As Nullable(Of Date))
            _ConsolidatedEInvoiceEligibleSubmitDateTo = value
        End Set
    End Property

    ''' <summary>
    ''' The scheduled date is stored whatever IsConsolidatedEInvoice holds.
    ''' </summary>
    Public Property ConsolidatedEInvoiceScheduledSubmitDate() As Nullable(Of Date)
        Get
            Return _ConsolidatedEInvoiceScheduledSubmitDate
        End Get
        Set(value As Nullable(Of Date))
            _ConsolidatedEInvoiceScheduledSubmitDate = value
        End Set
    End Property

    ''' <summary>
    ''' The ordinary submit window is separate from the consolidated one. Filling one leaves the
    ''' other as it was.
    ''' </summary>
    Public Property EInvoiceEligibleSubmitDateFrom() As Nullable(Of Date)
        Get
            Return _EInvoiceEligibleSubmitDateFrom
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceEligibleSubmitDateFrom = value
        End Set
    End Property

    Public Property EInvoiceEligibleSubmitDateTo() As Nullable(Of Date)
        Get
            Return _EInvoiceEligibleSubmitDateTo
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceEligibleSubmitDateTo = value
        End Set
    End Property

    ''' <summary>
    ''' The scheduled submit date is not checked against EInvoiceEligibleSubmitDateFrom or
    ''' EInvoiceEligibleSubmitDateTo.
    ''' </summary>
    Public Property EInvoiceEligibleScheduledSubmitDate() As Nullable(Of Date)
        Get
            Return _EInvoiceEligibleScheduledSubmitDate
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceEligibleScheduledSubmitDate = value
        End Set
    End Property

    ''' <summary>
    ''' The reject-request window accepts either end as Nothing. A range test with a Nothing end
    ''' does not pass an If.
    ''' </summary>
    Public Property EInvoiceEligibleRequestRejectDateFrom() As Nullable(Of Date)
        Get
            Return _EInvoiceEligibleRequestRejectDateFrom
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceEligibleRequestRejectDateFrom = value
        End Set
    End Property

    Public Property EInvoiceEligibleRequestRejectDateTo() As Nullable(Of Date)
        Get
            Return _EInvoiceEligibleRequestRejectDateTo
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceEligibleRequestRejectDateTo = value
        End Set
    End Property

    ''' <summary>
    ''' The cancel window is stored independently of EInvoiceCancelRequestDate. A request date
    ''' outside the window is kept as given.
    ''' </summary>
    Public Property EInvoiceEligibleCancelDateFrom() As Nullable(Of Date)
        Get
            Return _EInvoiceEligibleCancelDateFrom
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceEligibleCancelDateFrom = value
        End Set
    End Property

    Public Property EInvoiceEligibleCancelDateTo() As Nullable(Of Date)
        Get
            Return _EInvoiceEligibleCancelDateTo
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceEligibleCancelDateTo = value
        End Set
    End Property

    ''' <summary>
    ''' The flag may be set to "Y" with EInvoiceDocumentNumber_Consolidated still Nothing.
    ''' </summary>
    Public Property IsConsolidatedEInvoice() As String
        Get
            Return _IsConsolidatedEInvoice
        End Get
        Set(value As String)
            _IsConsolidatedEInvoice = value
        End Set
    End Property

    ''' <summary>
    ''' Stored whatever IsConsolidatedEInvoice holds. Clearing the flag does not clear this number.
    ''' </summary>
    Public Property EInvoiceDocumentNumber_Consolidated() As String
        Get
            Return _EInvoiceDocumentNumber_Consolidated
        End Get
        Set(value As String)
            _EInvoiceDocumentNumber_Consolidated = value
        End Set
    End Property

    ''' <summary>
    ''' The registered supplier name is text. Assigning it leaves AcSupplierID unchanged.
    ''' </summary>
    Public Property EInvoiceRegName_Supplier() As String
        Get
            Return _EInvoiceRegName_Supplier
        End Get
        Set(value As String)
            _EInvoiceRegName_Supplier = value
        End Set
    End Property

    Public Property EInvoiceRegName_Buyer() As String
        Get
            Return _EInvoiceRegName_Buyer
        End Get
        Set(value As String)
            _EInvoiceRegName_Buyer = value
        End Set
    End Property

    ''' <summary>
    ''' The supplier TIN is stored as typed, and its case and spacing are kept.
    ''' </summary>
    Public Property EInvoiceRegTIN_Supplier() As String
        Get
            Return _EInvoiceRegTIN_Supplier
        End Get
        Set(value As String)
            _EInvoiceRegTIN_Supplier = value
        End Set
    End Property

    ''' <summary>
    ''' The general supplier number is not copied into EInvoiceSupplierRegNumber_BRN even while the
    ''' type is "BRN".
    ''' </summary>
    Public Property EInvoiceRegNumber_Supplier() As String
        Get
            Return _EInvoiceRegNumber_Supplier
        End Get
        Set(value As String)
            _EInvoiceRegNumber_Supplier = value
        End Set
    End Property

    ''' <summary>
    ''' Setting "N" leaves EInvoiceSupplierRegType at "BRN" and every per-type number as stored.
    ''' </summary>
    Public Property EInvoiceSupplierIsMalaysian() As String
        Get
            Return _EInvoiceSupplierIsMalaysian
        End Get
        Set(value As String)
            _EInvoiceSupplierIsMalaysian = value
        End Set
    End Property

    ''' <summary>
    ''' Returns "BRN" on a new record. The per-type number that matches it is not checked.
    ''' </summary>
    Public Property EInvoiceSupplierRegType() As String
        Get
            Return _EInvoiceSupplierRegType
        End Get
        Set(value As String)
            ' Changing the type moves no number between the per-type fields. After a switch away
            ' from "BRN", EInvoiceSupplierRegNumber_BRN still holds its value.
            _EInvoiceSupplierRegType = value
        End Set
    End Property

    ''' <summary>
    ''' Each per-type supplier number reads and writes only its own field, whatever
    ''' EInvoiceSupplierRegType holds.
    ''' </summary>
    Public Property EInvoiceSupplierRegNumber_NRIC() As String
        Get
            Return _EInvoiceSupplierRegNumber_NRIC
        End Get
        Set(value As String)
            _EInvoiceSupplierRegNumber_NRIC = value
        End Set
    End Property

    Public Property EInvoiceSupplierRegNumber_PASSPORT() As String
        Get
            Return _EInvoiceSupplierRegNumber_PASSPORT
        End Get
        Set(value As String)
            _EInvoiceSupplierRegNumber_PASSPORT = value
        End Set
    End Property

    Public Property EInvoiceSupplierRegNumber_BRN() As String
        Get
            Return _EInvoiceSupplierRegNumber_BRN
        End Get
        Set(value As String)
            _EInvoiceSupplierRegNumber_BRN = value
        End Set
    End Property

    Public Property EInvoiceSupplierRegNumber_ARMY() As String
        Get
            Return _EInvoiceSupplierRegNumber_ARMY
        End Get
        Set(value As String)
            _EInvoiceSupplierRegNumber_ARMY = value
        End Set
    End Property

    ''' <summary>
    ''' The supplier SST number is stored as text, with no dependence on IsEnableSVT or IsEnableSLT.
    ''' </summary>
    Public Property EInvoiceRegSSTNumber_Supplier() As String
        Get
            Return _EInvoiceRegSSTNumber_Supplier
        End Get
        Set(value As String)
            _EInvoiceRegSSTNumber_Supplier = value
        End Set
    End Property

    ''' <summary>
    ''' The tourism tax number is supplier-only and is kept as given.
    ''' </summary>
    Public Property EInvoiceRegTourismTaxRegNumber_Supplier() As String
        Get
            Return _EInvoiceRegTourismTaxRegNumber_Supplier
        End Get
        Set(value As String)
            _EInvoiceRegTourismTaxRegNumber_Supplier = value
        End Set
    End Property

    ''' <summary>
    ''' The supplier email is stored as typed, with no lowercasing or trimming.
    ''' </summary>
    Public Property EInvoiceRegEmail_Supplier() As String
        Get
            Return _EInvoiceRegEmail_Supplier
        End Get
        Set(value As String)
            _EInvoiceRegEmail_Supplier = value
        End Set
    End Property

    ''' <summary>
    ''' The key is stored as given. The business activity description is not filled from it.
    ''' </summary>
    Public Property AcEInvoiceSupplierMSICID_Supplier() As String
        Get
            Return _AcEInvoiceSupplierMSICID_Supplier
        End Get
        Set(value As String)
            _AcEInvoiceSupplierMSICID_Supplier = value
        End Set
    End Property

    Public Property EInvoiceRegBusinessActivityDescription_Supplier() As String
        Get
            Return _EInvoiceRegBusinessActivityDescription_Supplier
        End Get
        Set(value As String)
            _EInvoiceRegBusinessActivityDescription_Supplier = value
        End Set
    End Property

    ''' <summary>
    ''' The buyer TIN is stored apart from AcCompanyID and is not derived from it.
    ''' </summary>
    Public Property EInvoiceRegTIN_Buyer() As String
        Get
            Return _EInvoiceRegTIN_Buyer
        End Get
        Set(value As String)
            _EInvoiceRegTIN_Buyer = value
        End Set
    End Property

    ''' <summary>
    ''' The general buyer number sits beside the per-type numbers and is not copied into any of
    ''' them.
    ''' </summary>
    Public Property EInvoiceRegNumber_Buyer() As String
        Get
            Return _EInvoiceRegNumber_Buyer
        End Get
        Set(value As String)
            _EInvoiceRegNumber_Buyer = value
        End Set
    End Property

    ''' <summary>
    ''' Setting "N" leaves EInvoiceBuyerRegType at its stored value, "BRN" on a new record.
    ''' </summary>
    Public Property EInvoiceBuyerIsMalaysian() As String
        Get
            Return _EInvoiceBuyerIsMalaysian
        End Get
        Set(value As String)
            _EInvoiceBuyerIsMalaysian = value
        End Set
    End Property

    ''' <summary>
    ''' Returns "BRN" on a new record, as for the supplier. The buyer per-type numbers are not
    ''' checked against it.
    ''' </summary>
    Public Property EInvoiceBuyerRegType() As String
        Get
            Return _EInvoiceBuyerRegType
        End Get
        Set(value As String)
            _EInvoiceBuyerRegType = value
        End Set
    End Property

    ''' <summary>
    ''' Each per-type buyer number is stored independently. Several may hold values at once.
    ''' </summary>
    Public Property EInvoiceBuyerRegNumber_NRIC() As String
        Get
            Return _EInvoiceBuyerRegNumber_NRIC
        End Get
        Set(value As String)
            _EInvoiceBuyerRegNumber_NRIC = value
        End Set
    End Property

    Public Property EInvoiceBuyerRegNumber_PASSPORT() As String
        Get
            Return _EInvoiceBuyerRegNumber_PASSPORT
        End Get
        Set(value As String)
            _EInvoiceBuyerRegNumber_PASSPORT = value
        End Set
    End Property

    Public Property EInvoiceBuyerRegNumber_BRN() As String
        Get
            Return _EInvoiceBuyerRegNumber_BRN
        End Get
        Set(value As String)
            _EInvoiceBuyerRegNumber_BRN = value
        End Set
    End Property

    Public Property EInvoiceBuyerRegNumber_ARMY() As String
        Get
            Return _EInvoiceBuyerRegNumber_ARMY
        End Get
        Set(value As String)
            _EInvoiceBuyerRegNumber_ARMY = value
        End Set
    End Property

    ''' <summary>
    ''' The buyer SST number is text and is stored whatever the tax switches hold.
    ''' </summary>
    Public Property EInvoiceRegSSTNumber_Buyer() As String
        Get
            Return _EInvoiceRegSSTNumber_Buyer
        End Get
        Set(value As String)
            _EInvoiceRegSSTNumber_Buyer = value
        End Set
    End Property

    ''' <summary>
    ''' The buyer email is stored as typed, with no format check.
    ''' </summary>
    Public Property EInvoiceRegEmail_Buyer() As String
        Get
            Return _EInvoiceRegEmail_Buyer
        End Get
        Set(value As String)
            _EInvoiceRegEmail_Buyer = value
        End Set
    End Property

    Public Property EInvoiceAddressLine0_Supplier() As String
        Get
            Return _EInvoiceAddressLine0_Supplier
        End Get
        Set(value As String)
            _EInvoiceAddressLine0_Supplier = value
        End Set
    End Property

    Public Property EInvoiceAddressLine1_Supplier() As String
        Get
            Return _EInvoiceAddressLine1_Supplier
        End Get
        Set(value As String)
            _EInvoiceAddressLine1_Supplier = value
        End Set
    End Property

    Public Property EInvoiceAddressLine2_Supplier() As String
        Get
            Return _EInvoiceAddressLine2_Supplier
        End Get
        Set(value As String)
            _EInvoiceAddressLine2_Supplier = value
        End Set
    End Property

    Public Property EInvoiceAddressPostalZone_Supplier() As String
        Get
            Return _EInvoiceAddressPostalZone_Supplier
        End Get
        Set(value As String)
            _EInvoiceAddressPostalZone_Supplier = value
        End Set
    End Property

    Public Property EInvoiceAddressCityName_Supplier() As String
        Get
            Return _EInvoiceAddressCityName_Supplier
        End Get
        Set(value As String)
            _EInvoiceAddressCityName_Supplier = value
        End Set
    End Property

    ''' <summary>
    ''' The supplier state key is stored without checking it against
    ''' AcEInvoiceAddressCountryID_Supplier.
    ''' </summary>
    Public Property AcEInvoiceAddressStateID_Supplier() As String
        Get
            Return _AcEInvoiceAddressStateID_Supplier
        End Get
        Set(value As String)
            _AcEInvoiceAddressStateID_Supplier = value
        End Set
    End Property

    Public Property AcEInvoiceAddressCountryID_Supplier() As String
        Get
            Return _AcEInvoiceAddressCountryID_Supplier
        End Get
        Set(value As String)
            _AcEInvoiceAddressCountryID_Supplier = value
        End Set
    End Property

    Public Property EInvoiceAddressLine0_Buyer() As String
        Get
            Return _EInvoiceAddressLine0_Buyer
        End Get
        Set(value As String)
            _EInvoiceAddressLine0_Buyer = value
        End Set
    End Property

    Public Property EInvoiceAddressLine1_Buyer() As String
        Get
            Return _EInvoiceAddressLine1_Buyer
        End Get
        Set(value As String)
            _EInvoiceAddressLine1_Buyer = value
        End Set
    End Property

    Public Property EInvoiceAddressLine2_Buyer() As String
        Get
            Return _EInvoiceAddressLine2_Buyer
        End Get
        Set(value As String)
            _EInvoiceAddressLine2_Buyer = value
        End Set
    End Property

    Public Property EInvoiceAddressPostalZone_Buyer() As String
        Get
            Return _EInvoiceAddressPostalZone_Buyer
        End Get
        Set(value As String)
            _EInvoiceAddressPostalZone_Buyer = value
        End Set
    End Property

    Public Property EInvoiceAddressCityName_Buyer() As String
        Get
            Return _EInvoiceAddressCityName_Buyer
        End Get
        Set(value As String)
            _EInvoiceAddressCityName_Buyer = value
        End Set
    End Property

    ''' <summary>
    ''' The buyer state key is stored as given, with no lookup.
    ''' </summary>
    Public Property AcEInvoiceAddressStateID_Buyer() As String
        Get
            Return _AcEInvoiceAddressStateID_Buyer
        End Get
        Set(value As String)
            _AcEInvoiceAddressStateID_Buyer = value
        End Set
    End Property

    Public Property AcEInvoiceAddressCountryID_Buyer() As String
        Get
            Return _AcEInvoiceAddressCountryID_Buyer
        End Get
        Set(value As String)
            _AcEInvoiceAddressCountryID_Buyer = value
        End Set
    End Property

    ''' <summary>
    ''' The contact number is text, so formatting such as spaces or dashes is kept as typed.
    ''' </summary>
    Public Property EInvoiceRegContactNumber_Supplier() As String
        Get
            Return _EInvoiceRegContactNumber_Supplier
        End Get
        Set(value As String)
            _EInvoiceRegContactNumber_Supplier = value
        End Set
    End Property

    Public Property EInvoiceRegContactNumber_Buyer() As String
        Get
            Return _EInvoiceRegContactNumber_Buyer
        End Get
        Set(value As String)
            _EInvoiceRegContactNumber_Buyer = value
        End Set
    End Property

    ''' <summary>
    ''' As text, "10" sorts before "9", so ordering records by this property needs a numeric
    ''' conversion first.
    ''' </summary>
    Public Property EInvoiceVersion() As String
        Get
            Return _EInvoiceVersion
        End Get
        Set(value As String)
            _EInvoiceVersion = value
        End Set
    End Property

    ''' <summary>
    ''' The document type key is stored as given and does not change which other fields are filled.
    ''' </summary>
    Public Property AcEInvoiceDocumentTypeID() As String
        Get
            Return _AcEInvoiceDocumentTypeID
        End Get
        Set(value As String)
            _AcEInvoiceDocumentTypeID = value
        End Set
    End Property

    ''' <summary>
    ''' The e-invoice document number is stored apart from SupplierInvoiceNumber, and neither is
    ''' copied from the other.
    ''' </summary>
    Public Property EInvoiceDocumentNumber() As String
        Get
            Return _EInvoiceDocumentNumber
        End Get
        Set(value As String)
            _EInvoiceDocumentNumber = value
        End Set
    End Property

    Public Property EInvoiceValidationUUID_Original() As String
        Get
            ' Setting EInvoiceValidationUUID leaves this value untouched.
            Return _EInvoiceValidationUUID_Original
        End Get
        Set(value As String)
            _EInvoiceValidationUUID_Original = value
        End Set
    End Property

    ''' <summary>
    ''' The cancel reason is kept even if IsCancel is never set to "Y".
    ''' </summary>
    Public Property EInvoiceCancelReason() As String
        Get
            Return _EInvoiceCancelReason
        End Get
        Set(value As String)
            _EInvoiceCancelReason = value
        End Set
    End Property

    ''' <summary>
    ''' EInvoiceDate keeps any time part it is given. Nothing truncates it to midnight.
    ''' </summary>
    Public Property EInvoiceDate() As Nullable(Of Date)
        Get
            Return _EInvoiceDate
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceDate = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning the date-time leaves EInvoiceDate as stored.
    ''' </summary>
    Public Property EInvoiceDateTime() As Nullable(Of Date)
        Get
            Return _EInvoiceDateTime
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' The signature text is stored whole and is not checked against any other field.
    ''' </summary>
    Public Property EInvoiceIssuerDigitalSignature() As String
        Get
            Return _EInvoiceIssuerDigitalSignature
        End Get
        Set(value As String)
            _EInvoiceIssuerDigitalSignature = value
        End Set
    End Property

    ''' <summary>
    ''' The e-invoice currency key is stored separately from AcCurrencyID, and the two may differ.
    ''' </summary>
    Public Property AcEInvoiceCurrencyID() As String
        Get
            Return _AcEInvoiceCurrencyID
        End Get
        Set(value As String)
            _AcEInvoiceCurrencyID = value
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 on a new record. CurrencyRate returns 1 in the same state.
    ''' </summary>
    Public Property EInvoiceCurrencyRate() As Decimal
        Get
            ' On a new record, a Decimal division by this value throws DivideByZeroException,
            ' whereas CurrencyRate divides as 1.
            Return _EInvoiceCurrencyRate
        End Get
        Set(value As Decimal)
            ' Setting this rate leaves CurrencyRate and every amount as stored, and CurrencyRate's
            ' setter leaves this one alone.
            _EInvoiceCurrencyRate = value
        End Set
    End Property

    ''' <summary>
    ''' The billing frequency key is not checked against the billing period dates.
    ''' </summary>
    Public Property AcEInvoiceBillingFrequencyID() As String
        Get
            Return _AcEInvoiceBillingFrequencyID
        End Get
        Set(value As String)
            _AcEInvoiceBillingFrequencyID = value
        End Set
    End Property

    ''' <summary>
    ''' The billing period start may be Nothing while the end holds a date.
    ''' </summary>
    Public Property EInvoiceBillingPeriodStartDate() As Nullable(Of Date)
        Get
            Return _EInvoiceBillingPeriodStartDate
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceBillingPeriodStartDate = value
        End Set
    End Property

    Public Property EInvoiceBillingPeriodEndDate() As Nullable(Of Date)
        Get
            Return _EInvoiceBillingPeriodEndDate
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceBillingPeriodEndDate = value
        End Set
    End Property

    ''' <summary>
    ''' Returns "06" on a new record. The setter stores any text as given.
    ''' </summary>
    Public Property AcEInvoiceItemTaxTypeID_Document() As String
        Get
            Return _AcEInvoiceItemTaxTypeID_Document
        End Get
        Set(value As String)
            ' Assigning Nothing here removes the "06" default, and reading does not restore it.
            _AcEInvoiceItemTaxTypeID_Document = value
        End Set
    End Property

    ''' <summary>
    ''' One Decimal holds the tax amount for the single document tax type. It is not derived from
    ''' EInvoiceTotalTaxAmount.
    ''' </summary>
    Public Property EInvoiceDocumentTaxAmountPerTaxType() As Decimal
        Get
            Return _EInvoiceDocumentTaxAmountPerTaxType
        End Get
        Set(value As Decimal)
            _EInvoiceDocumentTaxAmountPerTaxType = value
        End Set
    End Property

    ''' <summary>
    ''' The taxable amount is stored as given and is not checked against EInvoiceTotalExcludingTax.
    ''' </summary>
    Public Property EInvoiceDocumentTotalTaxableAmountPerTaxType() As Decimal
        Get
            Return _EInvoiceDocumentTotalTaxableAmountPerTaxType
        End Get
        Set(value As Decimal)
            _EInvoiceDocumentTotalTaxableAmountPerTaxType = value
        End Set
    End Property

    ''' <summary>
    ''' The exemption details are free text, stored whether or not the exempted amount is 0.
    ''' </summary>
    Public Property EInvoiceDocumentTaxExemptionDetails() As String
        Get
            Return _EInvoiceDocumentTaxExemptionDetails
        End Get
        Set(value As String)
            _EInvoiceDocumentTaxExemptionDetails = value
        End Set
    End Property

    ''' <summary>
    ''' The exempted amount accepts any value, including one larger than the taxable amount.
    ''' </summary>
    Public Property EInvoiceDocumentAmountExemptedFromTax() As Decimal
        Get
            Return _EInvoiceDocumentAmountExemptedFromTax
        End Get
        Set(value As Decimal)
            _EInvoiceDocumentAmountExemptedFromTax = value
        End Set
    End Property

    ''' <summary>
    ''' The total excluding tax is not derived from the item totals. It reads 0 until assigned.
    ''' </summary>
    Public Property EInvoiceTotalExcludingTax() As Decimal
        Get
            Return _EInvoiceTotalExcludingTax
        End Get
        Set(value As Decimal)
            _EInvoiceTotalExcludingTax = value
        End Set
    End Property

    Public Property EInvoiceTotalIncludingTax() As Decimal
        Get
            Return _EInvoiceTotalIncludingTax
        End Get
        Set(value As Decimal)
            _EInvoiceTotalIncludingTax = value
        End Set
    End Property

    ''' <summary>
    ''' EInvoiceTotalNetAmount is not derived from EInvoiceTotalExcludingTax and
    ''' EInvoiceTotalDiscountValue. With 100.00 and 5.00 stored there, it still returns its own
    ''' value.
    ''' </summary>
    Public Property EInvoiceTotalNetAmount() As Decimal
        Get
            Return _EInvoiceTotalNetAmount
        End Get
        Set(value As Decimal)
            _EInvoiceTotalNetAmount = value
        End Set
    End Property

    ''' <summary>
    ''' The total discount value is stored apart from DocumentDiscountAmount and the additional
    ''' discount amount.
    ''' </summary>
    Public Property EInvoiceTotalDiscountValue() As Decimal
        Get
            Return _EInvoiceTotalDiscountValue
        End Get
        Set(value As Decimal)
            _EInvoiceTotalDiscountValue = value
        End Set
    End Property

    ''' <summary>
    ''' The fee charge total is not built from EInvoiceAdditionalFeeAmount or
    ''' EInvoiceOtherChargesAmount.
    ''' </summary>
    Public Property EInvoiceTotalFeeChargeAmount() As Decimal
        Get
            Return _EInvoiceTotalFeeChargeAmount
        End Get
        Set(value As Decimal)
            _EInvoiceTotalFeeChargeAmount = value
        End Set
    End Property

    ''' <summary>
    ''' The e-invoice tax total is separate from DocumentTotalGSTAmount and from the per-tax-type
    ''' amount.
    ''' </summary>
    Public Property EInvoiceTotalTaxAmount() As Decimal
        Get
            Return _EInvoiceTotalTaxAmount
        End Get
        Set(value As Decimal)
            _EInvoiceTotalTaxAmount = value
        End Set
    End Property

    ''' <summary>
    ''' The payable amount is returned as stored, with no rounding applied on read.
    ''' </summary>
    Public Property EInvoiceTotalPayableAmount() As Decimal
        Get
            Return _EInvoiceTotalPayableAmount
        End Get
        Set(value As Decimal)
            _EInvoiceTotalPayableAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts negative and positive rounding alike, e.g. -0.02 or 0.03, and the payable amount
    ''' does not move when it changes.
    ''' </summary>
    Public Property EInvoiceRoundingAmount() As Decimal
        Get
            Return _EInvoiceRoundingAmount
        End Get
        Set(value As Decimal)
            _EInvoiceRoundingAmount = value
        End Set
    End Property

    ''' <summary>
    ''' The payment mode key is stored as given, with no dependent field cleared.
    ''' </summary>
    Public Property AcEInvoicePaymentModeID() As String
        Get
            Return _AcEInvoicePaymentModeID
        End Get
        Set(value As String)
            _AcEInvoicePaymentModeID = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as text, so a bank account number keeps its leading zeros and separators.
    ''' </summary>
    Public Property EInvoiceSupplierBankAccountNumber() As String
        Get
            Return _EInvoiceSupplierBankAccountNumber
        End Get
        Set(value As String)
            _EInvoiceSupplierBankAccountNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Free text for payment terms. AcTermID is not looked up to fill it.
    ''' </summary>
    Public Property EInvoicePaymentTerms() As String
        Get
            Return _EInvoicePaymentTerms
        End Get
        Set(value As String)
            _EInvoicePaymentTerms = value
        End Set
    End Property

    ''' <summary>
    ''' The prepayment amount accepts any value and is not subtracted from
    ''' EInvoiceTotalPayableAmount here.
    ''' </summary>
    Public Property EInvoicePrePaymentAmount() As Decimal
        Get
            Return _EInvoicePrePaymentAmount
        End Get
        Set(value As Decimal)
            _EInvoicePrePaymentAmount = value
        End Set
    End Property

    ''' <summary>
    ''' The prepayment date may be set with a 0 amount, and an amount with no date is kept as well.
    ''' </summary>
    Public Property EInvoicePrePaymentDate() As Nullable(Of Date)
        Get
            Return _EInvoicePrePaymentDate
        End Get
        Set(value As Nullable(Of Date))
            _EInvoicePrePaymentDate = value
        End Set
    End Property

    Public Property EInvoicePrePaymentDateTime() As Nullable(Of Date)
        Get
            Return _EInvoicePrePaymentDateTime
        End Get
        Set(value As Nullable(Of Date))
            _EInvoicePrePaymentDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' The prepayment reference is stored whether or not an amount or date is present.
    ''' </summary>
    Public Property EInvoicePrePaymentReferenceNumber() As String
        Get
            Return _EInvoicePrePaymentReferenceNumber
        End Get
        Set(value As String)
            _EInvoicePrePaymentReferenceNumber = value
        End Set
    End Property

    ''' <summary>
    ''' The bill reference is free text, separate from RefDocumentNo.
    ''' </summary>
    Public Property EInvoiceBillReferenceNumber() As String
        Get
            Return _EInvoiceBillReferenceNumber
        End Get
        Set(value As String)
            _EInvoiceBillReferenceNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Any text is stored. "N" does not clear the recipient name, address or registration fields.
    ''' </summary>
    Public Property EInvoiceIsShippingRecipientApplicable() As String
        Get
            Return _EInvoiceIsShippingRecipientApplicable
        End Get
        Set(value As String)
            _EInvoiceIsShippingRecipientApplicable = value
        End Set
    End Property

    Public Property EInvoiceIsBillingSameAsShipping() As String
        Get
            Return _EInvoiceIsBillingSameAsShipping
        End Get
        Set(value As String)
            _EInvoiceIsBillingSameAsShipping = value
        End Set
    End Property

    ''' <summary>
    ''' The recipient name is stored whatever EInvoiceIsShippingRecipientApplicable holds.
    ''' </summary>
    Public Property EInvoiceShippingRecipientName() As String
        Get
            Return _EInvoiceShippingRecipientName
        End Get
        Set(value As String)
            _EInvoiceShippingRecipientName = value
        End Set
    End Property

    Public Property EInvoiceShippingRecipientAddressLine0() As String
        Get
            Return _EInvoiceShippingRecipientAddressLine0
        End Get
        Set(value As String)
            _EInvoiceShippingRecipientAddressLine0 = value
        End Set
    End Property

    Public Property EInvoiceShippingRecipientAddressLine1() As String
        Get
            Return _EInvoiceShippingRecipientAddressLine1
        End Get
        Set(value As String)
            _EInvoiceShippingRecipientAddressLine1 = value
        End Set
    End Property

    Public Property EInvoiceShippingRecipientAddressLine2() As String
        Get
            Return _EInvoiceShippingRecipientAddressLine2
        End Get
        Set(value As String)
            _EInvoiceShippingRecipientAddressLine2 = value
        End Set
    End Property

    Public Property EInvoiceShippingRecipientAddressPostalZone() As String
        Get
            Return _EInvoiceShippingRecipientAddressPostalZone
        End Get
        Set(value As String)
            _EInvoiceShippingRecipientAddressPostalZone = value
        End Set
    End Property

    Public Property EInvoiceShippingRecipientAddressCityName() As String
        Get
            Return _EInvoiceShippingRecipientAddressCityName
        End Get
        Set(value As String)
            _EInvoiceShippingRecipientAddressCityName = value
        End Set
    End Property

    ''' <summary>
    ''' The recipient state key is not checked against the recipient country key.
    ''' </summary>
    Public Property AcEInvoiceAddressStateID_ShippingRecipient() As String
        Get
            Return _AcEInvoiceAddressStateID_ShippingRecipient
        End Get
        Set(value As String)
            _AcEInvoiceAddressStateID_ShippingRecipient = value
        End Set
    End Property

    Public Property AcEInvoiceAddressCountryID_ShippingRecipient() As String
        Get
            Return _AcEInvoiceAddressCountryID_ShippingRecipient
        End Get
        Set(value As String)
            _AcEInvoiceAddressCountryID_ShippingRecipient = value
        End Set
    End Property

    ''' <summary>
    ''' The recipient TIN is stored apart from the buyer TIN. Neither is filled from the other.
    ''' </summary>
    Public Property EInvoiceShippingRecipientTIN() As String
        Get
            Return _EInvoiceShippingRecipientTIN
        End Get
        Set(value As String)
            _EInvoiceShippingRecipientTIN = value
        End Set
    End Property

    Public Property EInvoiceShippingRecipientRegNumber() As String
        Get
            Return _EInvoiceShippingRecipientRegNumber
        End Get
        Set(value As String)
            _EInvoiceShippingRecipientRegNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Returns "Y" on a new record, while the recipient registration type beside it is Nothing.
    ''' </summary>
    Public Property EInvoiceShippingRecipientIsMalaysian() As String
        Get
            Return _EInvoiceShippingRecipientIsMalaysian
        End Get
        Set(value As String)
            _EInvoiceShippingRecipientIsMalaysian = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing on a new record, because only the supplier and buyer registration types get
    ''' a default.
    ''' </summary>
    Public Property EInvoiceShippingRecipientRegType() As String
        Get
            Return _EInvoiceShippingRecipientRegType
        End Get
        Set(value As String)
            ' Assigning a type moves no number between the recipient per-type fields.
            _EInvoiceShippingRecipientRegType = value
        End Set
    End Property

    Public Property EInvoiceShippingRecipientRegNumber_NRIC() As String
        Get
            Return _EInvoiceShippingRecipientRegNumber_NRIC
        End Get
        Set(value As String)
            _EInvoiceShippingRecipientRegNumber_NRIC = value
        End Set
    End Property

    Public Property EInvoiceShippingRecipientRegNumber_PASSPORT() As String
        Get
            Return _EInvoiceShippingRecipientRegNumber_PASSPORT
        End Get
        Set(value As String)
            _EInvoiceShippingRecipientRegNumber_PASSPORT = value
        End Set
    End Property

    Public Property EInvoiceShippingRecipientRegNumber_BRN() As String
        Get
            Return _EInvoiceShippingRecipientRegNumber_BRN
        End Get
        Set(value As String)
            _EInvoiceShippingRecipientRegNumber_BRN = value
        End Set
    End Property

    Public Property EInvoiceShippingRecipientRegNumber_ARMY() As String
        Get
            Return _EInvoiceShippingRecipientRegNumber_ARMY
        End Get
        Set(value As String)
            _EInvoiceShippingRecipientRegNumber_ARMY = value
        End Set
    End Property

    ''' <summary>
    ''' The customs form reference is stored as text and is not tied to ImportDeclarationNumber.
    ''' </summary>
    Public Property EInvoiceCustomsFormReferenceNumber() As String
        Get
            Return _EInvoiceCustomsFormReferenceNumber
        End Get
        Set(value As String)
            _EInvoiceCustomsFormReferenceNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Incoterms are free text with no check against a list.
    ''' </summary>
    Public Property EInvoiceIncoterms() As String
        Get
            Return _EInvoiceIncoterms
        End Get
        Set(value As String)
            _EInvoiceIncoterms = value
        End Set
    End Property

    Public Property EInvoiceFreeTradeAgreement() As String
        Get
            Return _EInvoiceFreeTradeAgreement
        End Get
        Set(value As String)
            _EInvoiceFreeTradeAgreement = value
        End Set
    End Property

    Public Property EInvoiceAuthorisationNumberForCertifiedExporter() As String
        Get
            Return _EInvoiceAuthorisationNumberForCertifiedExporter
        End Get
        Set(value As String)
            _EInvoiceAuthorisationNumberForCertifiedExporter = value
        End Set
    End Property

    Public Property EInvoiceCustomsFormNo2ReferenceNumber() As String
        Get
            Return _EInvoiceCustomsFormNo2ReferenceNumber
        End Get
        Set(value As String)
            _EInvoiceCustomsFormNo2ReferenceNumber = value
        End Set
    End Property

    ''' <summary>
    ''' The additional discount is not folded into EInvoiceTotalDiscountValue here. A 5.00 entry
    ''' leaves that total at its stored value.
    ''' </summary>
    Public Property EInvoiceAdditionalDiscountAmount() As Decimal
        Get
            Return _EInvoiceAdditionalDiscountAmount
        End Get
        Set(value As Decimal)
            _EInvoiceAdditionalDiscountAmount = value
        End Set
    End Property

    Public Property EInvoiceAdditionalFeeAmount() As Decimal
        Get
            Return _EInvoiceAdditionalFeeAmount
        End Get
        Set(value As Decimal)
            _EInvoiceAdditionalFeeAmount = value
        End Set
    End Property

    ''' <summary>
    ''' "Y" does not require an amount or a reason, so a "Y" with an amount of 0 and a Nothing
    ''' reason is accepted.
    ''' </summary>
    Public Property EInvoiceOtherChargesIsEnabled() As String
        Get
            Return _EInvoiceOtherChargesIsEnabled
        End Get
        Set(value As String)
            _EInvoiceOtherChargesIsEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' The other charges amount accepts any value, whatever the enabled flag holds.
    ''' </summary>
    Public Property EInvoiceOtherChargesAmount() As Decimal
        Get
            Return _EInvoiceOtherChargesAmount
        End Get
        Set(value As Decimal)
            _EInvoiceOtherChargesAmount = value
        End Set
    End Property

    Public Property EInvoiceOtherChargesReason() As String
        Get
            Return _EInvoiceOtherChargesReason
        End Get
        Set(value As String)
            _EInvoiceOtherChargesReason = value
        End Set
    End Property

    ''' <summary>
    ''' The submission UUID is stored as given. Assigning it leaves the validation and document
    ''' UUIDs unchanged.
    ''' </summary>
    Public Property EInvoiceSubmissionUUID() As String
        Get
            Return _EInvoiceSubmissionUUID
        End Get
        Set(value As String)
            _EInvoiceSubmissionUUID = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning a validation UUID leaves EInvoiceValidationUUID_Original as it was.
    ''' </summary>
    Public Property EInvoiceValidationUUID() As String
        Get
            Return _EInvoiceValidationUUID
        End Get
        Set(value As String)
            _EInvoiceValidationUUID = value
        End Set
    End Property

    ''' <summary>
    ''' The validation date-time keeps its time part. EInvoiceValidationDate is not updated from it.
    ''' </summary>
    Public Property EInvoiceValidationDateTime() As Nullable(Of Date)
        Get
            Return _EInvoiceValidationDateTime
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceValidationDateTime = value
        End Set
    End Property

    Public Property EInvoiceValidationDate() As Nullable(Of Date)
        Get
            Return _EInvoiceValidationDate
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceValidationDate = value
        End Set
    End Property

    ''' <summary>
    ''' The link is stored as text. Changing EInvoiceValidationUUID does not rebuild it.
    ''' </summary>
    Public Property EInvoiceValidationLink() As String
        Get
            Return _EInvoiceValidationLink
        End Get
        Set(value As String)
            _EInvoiceValidationLink = value
        End Set
    End Property

    ''' <summary>
    ''' The submission document UUID is separate from EInvoiceGetSubmissionOutputDocumentUUID, and
    ''' neither updates the other.
    ''' </summary>
    Public Property EInvoiceSubmissionDocumentUUID() As String
        Get
            Return _EInvoiceSubmissionDocumentUUID
        End Get
        Set(value As String)
            _EInvoiceSubmissionDocumentUUID = value
        End Set
    End Property

    Public Property EInvoiceSubmissionDocumentInvoiceCodeNumber() As String
        Get
            Return _EInvoiceSubmissionDocumentInvoiceCodeNumber
        End Get
        Set(value As String)
            _EInvoiceSubmissionDocumentInvoiceCodeNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Any text is stored. "Y" here does not require the rejected error fields to be filled.
    ''' </summary>
    Public Property EInvoiceSubmissionDocumentIsRejected() As String
        Get
            Return _EInvoiceSubmissionDocumentIsRejected
        End Get
        Set(value As String)
            _EInvoiceSubmissionDocumentIsRejected = value
        End Set
    End Property

    ''' <summary>
    ''' The rejected error code is stored as text, with no check against a list of codes.
    ''' </summary>
    Public Property EInvoiceSubmissionDocumentRejectedErrorCode() As String
        Get
            Return _EInvoiceSubmissionDocumentRejectedErrorCode
        End Get
        Set(value As String)
            _EInvoiceSubmissionDocumentRejectedErrorCode = value
        End Set
    End Property

    Public Property EInvoiceSubmissionDocumentRejectedErrorMessage() As String
        Get
            Return _EInvoiceSubmissionDocumentRejectedErrorMessage
        End Get
        Set(value As String)
            _EInvoiceSubmissionDocumentRejectedErrorMessage = value
        End Set
    End Property

    Public Property EInvoiceSubmissionDocumentRejectedErrorTarget() As String
        Get
            Return _EInvoiceSubmissionDocumentRejectedErrorTarget
        End Get
        Set(value As String)
            _EInvoiceSubmissionDocumentRejectedErrorTarget = value
        End Set
    End Property

    Public Property EInvoiceSubmissionDocumentRejectedErrorDetails() As String
        Get
            Return _EInvoiceSubmissionDocumentRejectedErrorDetails
        End Get
        Set(value As String)
            _EInvoiceSubmissionDocumentRejectedErrorDetails = value
        End Set
    End Property

    ''' <summary>
    ''' The request date is nullable and is not stamped automatically when the request body is set.
    ''' </summary>
    Public Property EInvoiceSubmissionRequestDate() As Nullable(Of Date)
        Get
            Return _EInvoiceSubmissionRequestDate
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceSubmissionRequestDate = value
        End Set
    End Property

    Public Property EInvoiceSubmissionRequestBy() As String
        Get
            Return _EInvoiceSubmissionRequestBy
        End Get
        Set(value As String)
            _EInvoiceSubmissionRequestBy = value
        End Set
    End Property

    ''' <summary>
    ''' Held whole as text. Assigning a new body replaces the old one rather than appending to it.
    ''' </summary>
    Public Property EInvoiceSubmissionRequestBody() As String
        Get
            Return _EInvoiceSubmissionRequestBody
        End Get
        Set(value As String)
            _EInvoiceSubmissionRequestBody = value
        End Set
    End Property

    ''' <summary>
    ''' The response date may be set before, after or without the request date. Their order is not
    ''' checked.
    ''' </summary>
    Public Property EInvoiceSubmissionResponseDate() As Nullable(Of Date)
        Get
            Return _EInvoiceSubmissionResponseDate
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceSubmissionResponseDate = value
        End Set
    End Property

    Public Property EInvoiceSubmissionResponseBy() As String
        Get
            Return _EInvoiceSubmissionResponseBy
        End Get
        Set(value As String)
            _EInvoiceSubmissionResponseBy = value
        End Set
    End Property

    ''' <summary>
    ''' The response body is stored whole. No error field is parsed from it here.
    ''' </summary>
    Public Property EInvoiceSubmissionResponseBody() As String
        Get
            Return _EInvoiceSubmissionResponseBody
        End Get
        Set(value As String)
            _EInvoiceSubmissionResponseBody = value
        End Set
    End Property

    ''' <summary>
    ''' Any text is stored. "Y" here does not require the error code or message to be filled.
    ''' </summary>
    Public Property EInvoiceSubmissionResponseIsError() As String
        Get
            Return _EInvoiceSubmissionResponseIsError
        End Get
        Set(value As String)
            _EInvoiceSubmissionResponseIsError = value
        End Set
    End Property

    ''' <summary>
    ''' Text, not a number. A stored value of "200" does not equal the Integer 200 without a
    ''' conversion.
    ''' </summary>
    Public Property EInvoiceSubmissionResponseErrorHttpStatusCode() As String
        Get
            Return _EInvoiceSubmissionResponseErrorHttpStatusCode
        End Get
        Set(value As String)
            ' Any text is stored, so "400", " 400" and "400 " are three different values to a text
            ' comparison.
            _EInvoiceSubmissionResponseErrorHttpStatusCode = value
        End Set
    End Property

    ''' <summary>
    ''' The error code is text and is independent of the HTTP status code beside it.
    ''' </summary>
    Public Property EInvoiceSubmissionResponseErrorCode() As String
        Get
            Return _EInvoiceSubmissionResponseErrorCode
        End Get
        Set(value As String)
            _EInvoiceSubmissionResponseErrorCode = value
        End Set
    End Property

    Public Property EInvoiceSubmissionResponseErrorMessage() As String
        Get
            Return _EInvoiceSubmissionResponseErrorMessage
        End Get
        Set(value As String)
            _EInvoiceSubmissionResponseErrorMessage = value
        End Set
    End Property

    Public Property EInvoiceSubmissionResponseErrorTarget() As String
        Get
            Return _EInvoiceSubmissionResponseErrorTarget
        End Get
        Set(value As String)
            _EInvoiceSubmissionResponseErrorTarget = value
        End Set
    End Property

    Public Property EInvoiceSubmissionResponseErrorDetails() As String
        Get
            Return _EInvoiceSubmissionResponseErrorDetails
        End Get
        Set(value As String)
            _EInvoiceSubmissionResponseErrorDetails = value
        End Set
    End Property

    ''' <summary>
    ''' The get-submission request date is separate from EInvoiceSubmissionRequestDate.
    ''' </summary>
    Public Property EInvoiceGetSubmissionRequestDate() As Nullable(Of Date)
        Get
            Return _EInvoiceGetSubmissionRequestDate
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceGetSubmissionRequestDate = value
        End Set
    End Property

    Public Property EInvoiceGetSubmissionRequestBy() As String
        Get
            Return _EInvoiceGetSubmissionRequestBy
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionRequestBy = value
        End Set
    End Property

    ''' <summary>
    ''' The get-submission request body is stored whole and replaces any earlier one.
    ''' </summary>
    Public Property EInvoiceGetSubmissionRequestBody() As String
        Get
            Return _EInvoiceGetSubmissionRequestBody
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionRequestBody = value
        End Set
    End Property

    Public Property EInvoiceGetSubmissionResponseDate() As Nullable(Of Date)
        Get
            Return _EInvoiceGetSubmissionResponseDate
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceGetSubmissionResponseDate = value
        End Set
    End Property

    Public Property EInvoiceGetSubmissionResponseBy() As String
        Get
            Return _EInvoiceGetSubmissionResponseBy
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionResponseBy = value
        End Set
    End Property

    ''' <summary>
    ''' The get-submission response body is not parsed into the output fields here. Each output
    ''' field is set on its own.
    ''' </summary>
    Public Property EInvoiceGetSubmissionResponseBody() As String
        Get
            Return _EInvoiceGetSubmissionResponseBody
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionResponseBody = value
        End Set
    End Property

    ''' <summary>
    ''' This flag is independent of EInvoiceSubmissionResponseIsError. Either may read "Y" while the
    ''' other reads "N".
    ''' </summary>
    Public Property EInvoiceGetSubmissionResponseIsError() As String
        Get
            Return _EInvoiceGetSubmissionResponseIsError
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionResponseIsError = value
        End Set
    End Property

    ''' <summary>
    ''' Text like the submission status code, so Integer.TryParse or a similar conversion is needed
    ''' before comparing it with a number.
    ''' </summary>
    Public Property EInvoiceGetSubmissionResponseErrorHttpStatusCode() As String
        Get
            Return _EInvoiceGetSubmissionResponseErrorHttpStatusCode
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionResponseErrorHttpStatusCode = value
        End Set
    End Property

    Public Property EInvoiceGetSubmissionResponseErrorCode() As String
        Get
            Return _EInvoiceGetSubmissionResponseErrorCode
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionResponseErrorCode = value
        End Set
    End Property

    Public Property EInvoiceGetSubmissionResponseErrorMessage() As String
        Get
            Return _EInvoiceGetSubmissionResponseErrorMessage
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionResponseErrorMessage = value
        End Set
    End Property

    Public Property EInvoiceGetSubmissionResponseErrorTarget() As String
        Get
            Return _EInvoiceGetSubmissionResponseErrorTarget
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionResponseErrorTarget = value
        End Set
    End Property

    Public Property EInvoiceGetSubmissionResponseErrorDetails() As String
        Get
            Return _EInvoiceGetSubmissionResponseErrorDetails
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionResponseErrorDetails = value
        End Set
    End Property

    ''' <summary>
    ''' The output submission UUID is stored apart from EInvoiceSubmissionUUID and is not compared
    ''' with it.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputSubmissionUUID() As String
        Get
            Return _EInvoiceGetSubmissionOutputSubmissionUUID
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionOutputSubmissionUUID = value
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 both on a new record and when a response reported no documents.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentCount() As Integer
        Get
            Return _EInvoiceGetSubmissionOutputDocumentCount
        End Get
        Set(value As Integer)
            ' Negative values are accepted as well. The count is not compared with the single
            ' document UUID this header can store.
            _EInvoiceGetSubmissionOutputDocumentCount = value
        End Set
    End Property

    ''' <summary>
    ''' The submission receive time is separate from the document receive time read back further
    ''' down.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDateTimeReceived() As Nullable(Of Date)
        Get
            Return _EInvoiceGetSubmissionOutputDateTimeReceived
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceGetSubmissionOutputDateTimeReceived = value
        End Set
    End Property

    ''' <summary>
    ''' The overall status text is stored as given, with no mapping to a status ID.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputOverallStatus() As String
        Get
            Return _EInvoiceGetSubmissionOutputOverallStatus
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionOutputOverallStatus = value
        End Set
    End Property

    ''' <summary>
    ''' The output document UUID is stored apart from EInvoiceSubmissionDocumentUUID.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentUUID() As String
        Get
            Return _EInvoiceGetSubmissionOutputDocumentUUID
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionOutputDocumentUUID = value
        End Set
    End Property

    Public Property EInvoiceGetSubmissionOutputDocumentSubmissionUUID() As String
        Get
            Return _EInvoiceGetSubmissionOutputDocumentSubmissionUUID
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionOutputDocumentSubmissionUUID = value
        End Set
    End Property

    ''' <summary>
    ''' The long ID is text and is not built from any other field.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentLongID() As String
        Get
            Return _EInvoiceGetSubmissionOutputDocumentLongID
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionOutputDocumentLongID = value
        End Set
    End Property

    ''' <summary>
    ''' The internal ID read back is stored without comparison to EInvoiceDocumentNumber.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentInternalID() As String
        Get
            Return _EInvoiceGetSubmissionOutputDocumentInternalID
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionOutputDocumentInternalID = value
        End Set
    End Property

    ''' <summary>
    ''' The type name and type version name are separate text fields. Neither is checked against
    ''' AcEInvoiceDocumentTypeID.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentTypeName() As String
        Get
            Return _EInvoiceGetSubmissionOutputDocumentTypeName
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionOutputDocumentTypeName = value
        End Set
    End Property

    Public Property EInvoiceGetSubmissionOutputDocumentTypeVersionName() As String
        Get
            Return _EInvoiceGetSubmissionOutputDocumentTypeVersionName
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionOutputDocumentTypeVersionName = value
        End Set
    End Property

    ''' <summary>
    ''' The issuer TIN read back is not compared with EInvoiceRegTIN_Supplier.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentIssuerTIN() As String
        Get
            Return _EInvoiceGetSubmissionOutputDocumentIssuerTIN
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionOutputDocumentIssuerTIN = value
        End Set
    End Property

    Public Property EInvoiceGetSubmissionOutputDocumentIssuerName() As String
        Get
            Return _EInvoiceGetSubmissionOutputDocumentIssuerName
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionOutputDocumentIssuerName = value
        End Set
    End Property

    ''' <summary>
    ''' The receiver ID read back is stored apart from the buyer TIN and registration number.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentReceiverID() As String
        Get
            Return _EInvoiceGetSubmissionOutputDocumentReceiverID
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionOutputDocumentReceiverID = value
        End Set
    End Property

    Public Property EInvoiceGetSubmissionOutputDocumentReceiverName() As String
        Get
            Return _EInvoiceGetSubmissionOutputDocumentReceiverName
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionOutputDocumentReceiverName = value
        End Set
    End Property

    ''' <summary>
    ''' The issued time may be Nothing while the received and validated times hold values.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentDateTimeIssued() As Nullable(Of Date)
        Get
            Return _EInvoiceGetSubmissionOutputDocumentDateTimeIssued
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceGetSubmissionOutputDocumentDateTimeIssued = value
        End Set
    End Property

    Public Property EInvoiceGetSubmissionOutputDocumentDateTimeReceived() As Nullable(Of Date)
        Get
            Return _EInvoiceGetSubmissionOutputDocumentDateTimeReceived
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceGetSubmissionOutputDocumentDateTimeReceived = value
        End Set
    End Property

    Public Property EInvoiceGetSubmissionOutputDocumentDateTimeValidated() As Nullable(Of Date)
        Get
            Return _EInvoiceGetSubmissionOutputDocumentDateTimeValidated
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceGetSubmissionOutputDocumentDateTimeValidated = value
        End Set
    End Property

    ''' <summary>
    ''' The read-back total sales is stored beside DocumentItemGrossTotal and does not update it.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentTotalSales() As Decimal
        Get
            Return _EInvoiceGetSubmissionOutputDocumentTotalSales
        End Get
        Set(value As Decimal)
            _EInvoiceGetSubmissionOutputDocumentTotalSales = value
        End Set
    End Property

    Public Property EInvoiceGetSubmissionOutputDocumentTotalDiscount() As Decimal
        Get
            Return _EInvoiceGetSubmissionOutputDocumentTotalDiscount
        End Get
        Set(value As Decimal)
            _EInvoiceGetSubmissionOutputDocumentTotalDiscount = value
        End Set
    End Property

    Public Property EInvoiceGetSubmissionOutputDocumentNetAmount() As Decimal
        Get
            Return _EInvoiceGetSubmissionOutputDocumentNetAmount
        End Get
        Set(value As Decimal)
            _EInvoiceGetSubmissionOutputDocumentNetAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Stored beside EInvoiceTotalPayableAmount. A read-back total of 108.00 against a payable
    ''' amount of 108.50 is kept without any check.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentTotal() As Decimal
        Get
            Return _EInvoiceGetSubmissionOutputDocumentTotal
        End Get
        Set(value As Decimal)
            _EInvoiceGetSubmissionOutputDocumentTotal = value
        End Set
    End Property

    ''' <summary>
    ''' The document status text is stored as given, apart from AcEInvoiceDocumentStatusID.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentStatus() As String
        Get
            Return _EInvoiceGetSubmissionOutputDocumentStatus
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionOutputDocumentStatus = value
        End Set
    End Property

    ''' <summary>
    ''' The read-back cancel time is separate from EInvoiceCancelRequestDate and
    ''' EInvoiceCancelResponseDate.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputCancelDateTime() As Nullable(Of Date)
        Get
            Return _EInvoiceGetSubmissionOutputCancelDateTime
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceGetSubmissionOutputCancelDateTime = value
        End Set
    End Property

    Public Property EInvoiceGetSubmissionOutputRejectRequestDateTime() As Nullable(Of Date)
        Get
            Return _EInvoiceGetSubmissionOutputRejectRequestDateTime
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceGetSubmissionOutputRejectRequestDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' The status reason is free text and is not required for any status value.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentStatusReason() As String
        Get
            Return _EInvoiceGetSubmissionOutputDocumentStatusReason
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionOutputDocumentStatusReason = value
        End Set
    End Property

    ''' <summary>
    ''' The creator user ID read back is stored without comparison to CreateBy.
    ''' </summary>
    Public Property EInvoiceGetSubmissionOutputDocumentCreatedByUserID() As String
        Get
            Return _EInvoiceGetSubmissionOutputDocumentCreatedByUserID
        End Get
        Set(value As String)
            _EInvoiceGetSubmissionOutputDocumentCreatedByUserID = value
        End Set
    End Property

    ''' <summary>
    ''' The cancel request date is not checked against the cancel eligibility window.
    ''' </summary>
    Public Property EInvoiceCancelRequestDate() As Nullable(Of Date)
        Get
            Return _EInvoiceCancelRequestDate
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceCancelRequestDate = value
        End Set
    End Property

    Public Property EInvoiceCancelRequestBy() As String
        Get
            Return _EInvoiceCancelRequestBy
        End Get
        Set(value As String)
            _EInvoiceCancelRequestBy = value
        End Set
    End Property

    ''' <summary>
    ''' The cancel request body is stored whole and replaces any earlier body.
    ''' </summary>
    Public Property EInvoiceCancelRequestBody() As String
        Get
            Return _EInvoiceCancelRequestBody
        End Get
        Set(value As String)
            _EInvoiceCancelRequestBody = value
        End Set
    End Property

    ''' <summary>
    ''' The cancel response date is stored independently of the request date.
    ''' </summary>
    Public Property EInvoiceCancelResponseDate() As Nullable(Of Date)
        Get
            Return _EInvoiceCancelResponseDate
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceCancelResponseDate = value
        End Set
    End Property

    Public Property EInvoiceCancelResponseBy() As String
        Get
            Return _EInvoiceCancelResponseBy
        End Get
        Set(value As String)
            _EInvoiceCancelResponseBy = value
        End Set
    End Property

    Public Property EInvoiceCancelResponseBody() As String
        Get
            Return _EInvoiceCancelResponseBody
        End Get
        Set(value As String)
            _EInvoiceCancelResponseBody = value
        End Set
    End Property

    ''' <summary>
    ''' Any text is stored. "Y" here changes neither IsCancel nor any status field.
    ''' </summary>
    Public Property EInvoiceCancelResponseIsError() As String
        Get
            Return _EInvoiceCancelResponseIsError
        End Get
        Set(value As String)
            _EInvoiceCancelResponseIsError = value
        End Set
    End Property

    ''' <summary>
    ''' Text like the other HTTP status codes, so it needs a conversion before any numeric
    ''' comparison.
    ''' </summary>
    Public Property EInvoiceCancelResponseErrorHttpStatusCode() As String
        Get
            Return _EInvoiceCancelResponseErrorHttpStatusCode
        End Get
        Set(value As String)
            _EInvoiceCancelResponseErrorHttpStatusCode = value
        End Set
    End Property

    Public Property EInvoiceCancelResponseErrorCode() As String
        Get
            Return _EInvoiceCancelResponseErrorCode
        End Get
        Set(value As String)
            _EInvoiceCancelResponseErrorCode = value
        End Set
    End Property

    Public Property EInvoiceCancelResponseErrorMessage() As String
        Get
            Return _EInvoiceCancelResponseErrorMessage
        End Get
        Set(value As String)
            _EInvoiceCancelResponseErrorMessage = value
        End Set
    End Property

    Public Property EInvoiceCancelResponseErrorTarget() As String
        Get
            Return _EInvoiceCancelResponseErrorTarget
        End Get
        Set(value As String)
            _EInvoiceCancelResponseErrorTarget = value
        End Set
    End Property

    Public Property EInvoiceCancelResponseErrorDetails() As String
        Get
            Return _EInvoiceCancelResponseErrorDetails
        End Get
        Set(value As String)
            _EInvoiceCancelResponseErrorDetails = value
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 on a new record. This class does not tie it to Stamp.
    ''' </summary>
    Public Property EInvoiceProcessStamp() As Integer
        Get
            Return _EInvoiceProcessStamp
        End Get
        Set(value As Integer)
            ' Any Integer is accepted, and the value is not compared with the current one or with
            ' Stamp.
            _EInvoiceProcessStamp = value
        End Set
    End Property

    ''' <summary>
    ''' The process name is free text and is not checked against the process stamp or dates.
    ''' </summary>
    Public Property EInvoiceProcessName() As String
        Get
            Return _EInvoiceProcessName
        End Get
        Set(value As String)
            _EInvoiceProcessName = value
        End Set
    End Property

    ''' <summary>
    ''' The process runner is stored apart from CreateBy and EditBy.
    ''' </summary>
    Public Property EInvoiceProcessBy() As String
        Get
            Return _EInvoiceProcessBy
        End Get
        Set(value As String)
            _EInvoiceProcessBy = value
        End Set
    End Property

    ''' <summary>
    ''' The start date is nullable. Setting it does not clear EInvoiceProcessEndDate from an earlier
    ''' run.
    ''' </summary>
    Public Property EInvoiceProcessStartDate() As Nullable(Of Date)
        Get
            Return _EInvoiceProcessStartDate
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceProcessStartDate = value
        End Set
    End Property

    ''' <summary>
    ''' The end date may be set without a start date, or earlier than it.
    ''' </summary>
    Public Property EInvoiceProcessEndDate() As Nullable(Of Date)
        Get
            Return _EInvoiceProcessEndDate
        End Get
        Set(value As Nullable(Of Date))
            _EInvoiceProcessEndDate = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning a new log replaces all earlier text, so a caller that wants to add lines must
    ''' read, join and assign back.
    ''' </summary>
    Public Property EInvoiceProcessLog() As String
        Get
            Return _EInvoiceProcessLog
        End Get
        Set(value As String)
            _EInvoiceProcessLog = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as text, with no check that it is a well-formed URI.
    ''' </summary>
    Public Property EInvoiceSEPSelfServiceUrl() As String
        Get
            Return _EInvoiceSEPSelfServiceUrl
        End Get
        Set(value As String)
            _EInvoiceSEPSelfServiceUrl = value
        End Set
    End Property

    ''' <summary>
    ''' The match type is free text and selects no behaviour in this class.
    ''' </summary>
    Public Property EInvoiceMatchType() As String
        Get
            Return _EInvoiceMatchType
        End Get
        Set(value As String)
            _EInvoiceMatchType = value
        End Set
    End Property

    ''' <summary>
    ''' The match document number is stored apart from RefDocumentNo and SupplierInvoiceNumber.
    ''' </summary>
    Public Property EInvoiceMatchDocumentNo() As String
        Get
            Return _EInvoiceMatchDocumentNo
        End Get
        Set(value As String)
            _EInvoiceMatchDocumentNo = value
        End Set
    End Property

    ''' <summary>
    ''' The match reference number is independent of the match document number. Either may be
    ''' Nothing.
    ''' </summary>
    Public Property EInvoiceMatchReferenceNumber() As String
        Get
            Return _EInvoiceMatchReferenceNumber
        End Get
        Set(value As String)
            _EInvoiceMatchReferenceNumber = value
        End Set
    End Property

    ''' <summary>
    ''' The advance cost accepts any value, including negative. It is not added into any document
    ''' total.
    ''' </summary>
    Public Property DocumentItemAdvanceCostAmount() As Decimal
        Get
            Return _DocumentItemAdvanceCostAmount
        End Get
        Set(value As Decimal)
            _DocumentItemAdvanceCostAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Local advance cost, stored separately from the document-currency amount and CurrencyRate.
    ''' </summary>
    Public Property DocumentItemLocalAdvanceCostAmount() As Decimal
        Get
            Return _DocumentItemLocalAdvanceCostAmount
        End Get
        Set(value As Decimal)
            _DocumentItemLocalAdvanceCostAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Any text is stored. Changing it recomputes neither advance cost amount.
    ''' </summary>
    Public Property AdvanceCostCalculationMethod() As String
        Get
            Return _AdvanceCostCalculationMethod
        End Get
        Set(value As String)
            _AdvanceCostCalculationMethod = value
        End Set
    End Property

End Class
End Namespace
