Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports FlexCel
Imports FlexCel.XlsAdapter
Imports FlexCel.Core
Imports System.Globalization

Partial Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_SUP_INVOICE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Builds one supplier invoice header and its detail lines for each row of paramCusInvoiceM.
    ''' Each header row replaces the ByRef outputs, so after the loop they hold the invoice of the
    ''' last row processed. With no header rows the function returns True and leaves both outputs
    ''' unchanged.
    ''' </summary>
    Private Function DoCalculate(ByVal paramCusInvoiceM As DataTable, paramCusInvoiceD As DataTable, ByRef paramAcSupInvoiceM As SmartAcc.DynaMod.Models.AcSupInvoiceM, ByRef paramAcSupInvoiceD As List(Of SmartAcc.DynaMod.Models.AcSupInvoiceD), paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' Stays False on the one path that leaves the Try without reaching the assignment after
        ' the loop, which is the zero currency rate exit; the Catch returns False on its own.
        Dim result As Boolean = False
        ' Company settings supply the ledger accounts, department, job, line location, discount
        ' tax ID, the e-invoice effective-date test and the company's own e-invoice registration
        ' details for every header and line built below.
        Dim _CompSet As SmartCompanySystemSetting = paramCompanySetting

        Try
            ' Written to CreateBy and EditBy of the header and of each line, so every imported
            ' record carries this same fixed key.
            Dim UserKey As String = "SMART"
            ' Captured once so the header and all its lines share the same create and edit
            ' timestamps.
            Dim DataNow As DateTime = Now()
            ' ParseExact below always receives text from ToString("dd/MM/yyyy"), such as
            ' 05/03/2024, which these patterns accept; AllowWhiteSpaces tolerates padding around
            ' it.
            Dim dateString As String() = {"d/M/yyyy", "d/MM/yyyy", "dd/M/yyyy", "dd/MM/yyyy"}


            ' Each header row builds its own header and line list from scratch; rows share only
            ' DataNow, the company settings and the API client. A table with no rows goes straight
            ' to result = True.
            For Each dr As DataRow In paramCusInvoiceM.Rows
                ' Shadows the instance property inside the loop; the same value goes to the header
                ' and to every line.
                Dim AcCompanyID As String = Me.AcCompanyID
                ' The Document Number is reused as the header ID, the supplier invoice number and
                ' the e-invoice document number, and it reaches each line through
                ' NewItem.AcSupInvoiceMID.
                Dim AcSupInvoiceMID As String = dr("Document Number").ToString()
                ' DateTime.Parse reads the cell text with the current culture, so day and month
                ' order follows the machine's regional settings.
                Dim DocumentDate As DateTime = DateTime.Parse(dr("Document Date").ToString())
                ' Formatting and re-parsing drops the time of day, so only the date is kept. The
                ' invariant culture keeps "/" as the separator for the round trip.
                DocumentDate = DateTime.ParseExact(DocumentDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture).Trim(), dateString, System.Globalization.CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces)

                Dim AcLocationID As String = dr("Location ID").ToString()
                ' Besides being stored, the Supplier ID selects the supplier record below, whose
                ' currency and self-billed flag decide the header's currency and which party's
                ' e-invoice details are filled in.
                Dim AcSupplierID As String = dr("Supplier ID").ToString()
                ' Every imported invoice gets the CASH term, whatever the row or supplier holds.
                Dim AcTermID As String = "CASH"

                ' The variable names do not follow the columns: SupplierDONumber holds Document
                ' Reference and SupplierInvoiceNumber holds Document Remark; the With block shows
                ' where each ends up.
                Dim SupplierDONumber As String = dr("Document Reference").ToString()
                Dim SupplierInvoiceNumber As String = dr("Document Remark").ToString()

                ' The implicit string-to-Decimal conversion uses the current culture. An empty or
                ' non-numeric cell throws, and the message is returned through paramError.
                Dim CurrencyRate As Decimal = dr("Currency Rate").ToString()
                ' Read by column name, so the header table must contain EInvoiceRefNumberCustom;
                ' without it the indexer throws and the Catch returns that message through
                ' paramError. A DBNull cell becomes an empty string.
                Dim EInvoiceRefNumberCustom As String = dr("EInvoiceRefNumberCustom").ToString()

                ' A zero rate would make every local amount zero. Exit Try jumps past the Catch to
                ' the final Return, so the function returns False with paramError left untouched.
                ' The reason is only in Me.ErrorMsg and Me.isHasError, and the outputs keep
                ' whatever an earlier row assigned.
                If CurrencyRate = 0 Then
                    ' isHasError and ErrorMsg are instance fields that this function sets but
                    ' never clears, so whoever reads them must reset them before the next call, or
                    ' the next document will look failed as well.
                    Me.isHasError = True
                    Me.ErrorMsg = "Currency Rate cannot be 0. Import failed."
                    Exit Try
                End If

                Dim InvoiceDescription As String = String.Empty

                ' Define properties - Start
                Dim NewItem As New SmartAcc.DynaMod.Models.AcSupInvoiceM
                ' Lines are collected here and handed to the caller together with the header only
                ' after the header totals have been summed from them.
                Dim NewItemD As New List(Of SmartAcc.DynaMod.Models.AcSupInvoiceD)
                ' The API client contributes only its EInvoiceVersion to the header in this
                ' function.
                Dim EInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                ' Currency is taken from the supplier record, not from the row; the row supplies
                ' only the rate. One supplier record is loaded per header row.
                Dim _objSupplier As New AcSupplier(AcSupplierID, Me.myConnection)

                ' The header is filled field by field. Totals are set to zero first and
                ' overwritten from the line sums at the end of this block, so any total meant to
                ' reflect the lines must be assigned after the detail loop.
                With NewItem
                    'Header
                    .AcSupInvoiceMID = AcSupInvoiceMID
                    .AcSupplierID = AcSupplierID
                    .AcLocationID = AcLocationID
                    .DocumentDate = DocumentDate
                    .AcTermID = AcTermID
                    .SupplierDONumber = String.Empty
                    ' The supplier invoice number is set to the document number. The row's
                    ' Document Remark goes to DocumentRemark and Document Reference goes to
                    ' RefDocumentNo, while SupplierDONumber stays blank.
                    .SupplierInvoiceNumber = AcSupInvoiceMID
                    ' These totals start at zero and are overwritten from the line sums after the
                    ' detail loop.
                    .DocumentItemGrossTotal = 0
                    .DocumentItemDiscountTotal = 0
                    .DocumentItemTaxTotal = 0
                    .DocumentItemTotalPrice = 0
                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0
                    .DocumentNetAmount = 0
                    .DocumentCentBalance = 0
                    .DocumentFinalAmount = 0
                    .AcCurrencyID = _objSupplier.AcCurrencyID
                    .CurrencyRate = CurrencyRate

                    .DocumentLocalItemTaxTotal = 0
                    .DocumentLocalItemTotalPrice = 0
                    .DocumentLocalDiscountAmount = 0
                    .DocumentLocalNetAmount = 0
                    .DocumentLocalCentBalance = 0
                    .DocumentLocalFinalAmount = 0

                    .RefDocumentNo = SupplierDONumber
                    .DocumentRemark = SupplierInvoiceNumber

                    .ExtraRemark1 = String.Empty
                    .ExtraRemark2 = String.Empty
                    .ExtraRemark3 = String.Empty
                    .ExtraRemark4 = String.Empty

                    .DocumentNote = String.Empty
                    .IsCancel = "N"
                    .CreateBy = UserKey
                    .CreateDate = DataNow
                    .EditBy = UserKey
                    .EditDate = DataNow
                    .Stamp = 0
                    .DocumentIsGSTSelfBilled = "N"
                    .DocumentGSTSelfBilledApprovalNumber = String.Empty
                    .ImportDeclarationNumber = String.Empty
                    .AcCompanyID = AcCompanyID
                    .IsEnableGST = "N"
                    .DocumentItemGrossTotalWithGST = 0
                    .DocumentItemGrossTotalWithoutGST = 0
                    .DocumentItemDiscountAmountWithGST = 0
                    .DocumentItemDiscountAmountWithoutGST = 0
                    .DocumentItemTotalPriceWithGST = 0
                    .DocumentItemTotalPriceWithoutGST = 0
                    .DocumentItemGSTAmount = 0
                    .DocumentItemLocalGSTAmount = 0
                    .DocumentLocalItemGrossTotal = 0
                    .DocumentLocalItemGrossTotalWithGST = 0
                    .DocumentLocalItemGrossTotalWithoutGST = 0
                    .DocumentLocalItemDiscountTotalWithGST = 0
                    .DocumentLocalItemDiscountTotalWithoutGST = 0
                    ' Ledger accounts, department and job are taken from company settings, not
                    ' from the supplier, so every imported header carries the same values whatever
                    ' the supplier.
                    .AccountNoTrade = _CompSet.AccountNoTradeCreditorControl
                    .AcAccountDepartmentID = _CompSet.AcAccountDepartmentID
                    .AcAccountJobID = _CompSet.AcAccountJobID
                    .AccountNoDiscount = _CompSet.AccountNoSalesDiscount
                    .AccountNoTax = _CompSet.AccountNoSalesTax
                    .DocumentItemGSTAdjustmentAmount = 0
                    .DocumentItemLocalGSTAdjustmentAmount = 0
                    .DocumentItemGSTSystemAmount = 0
                    .DocumentItemLocalGSTSystemAmount = 0
                    ' The document discount amounts stay 0 throughout this function, so this tax
                    ' ID and the inclusive flag describe a discount that this import always leaves
                    ' at zero.
                    .AcTaxIDDocumentDiscount = _CompSet.AcTaxIDPurchaseStandardRate
                    .DocumentDiscountIsGSTInclusive = "Y"
                    .DocumentDiscountGSTPercent = 0
                    .DocumentDiscountGSTAmount = 0
                    .DocumentLocalDiscountGSTAmount = 0
                    .DocumentDiscountAmountWithGST = 0
                    .DocumentDiscountAmountWithoutGST = 0
                    .DocumentLocalDiscountAmountWithGST = 0
                    .DocumentLocalDiscountAmountWithoutGST = 0
                    .DocumentTotalGSTAmount = 0
                    .DocumentTotalLocalGSTAmount = 0
                    .AccountNoGSTForDiscount = _CompSet.AccountNoGSTInputControl

                    .IsDeferredGST = "N"
                    ' The GST document date equals the time-stripped document date, not the import
                    ' date.
                    .GSTDocumentDate = DocumentDate
                    .AcPurchaseGroupMID = "SYSTEM"

                    .DocumentItemGSTAdjustmentAmount_SRCA_C = 0
                    .DocumentItemLocalGSTAdjustmentAmount_SRCA_C = 0
                    .SSTExemptionCertNumber = String.Empty
                    .IsEnableSVT = "N"
                    .IsEnableSLT = "N"

                    ' E-invoicing is switched on per document by its document date, not by the
                    ' import time.
                    If _CompSet.IsEInvoiceMYSEffective(DocumentDate) = True Then
                        .IsEnableEInvoiceMYS = "Y"
                    Else
                        .IsEnableEInvoiceMYS = "N"
                    End If

                    ' Each new header starts in the same e-invoice flow state, with empty status
                    ' IDs and no eligibility, schedule, reject or cancel dates; none of these
                    ' depend on the row.
                    .AcEInvoiceDocumentFlowID = "Ready to Submit"
                    .AcEInvoiceDocumentStatusID = String.Empty
                    .AcEInvoiceDocumentOverallStatusID = String.Empty
                    .ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                    .ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                    .ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                    .EInvoiceEligibleSubmitDateFrom = Nothing
                    .EInvoiceEligibleSubmitDateTo = Nothing
                    .EInvoiceEligibleScheduledSubmitDate = Nothing
                    .EInvoiceEligibleRequestRejectDateFrom = Nothing
                    .EInvoiceEligibleRequestRejectDateTo = Nothing
                    .EInvoiceEligibleCancelDateFrom = Nothing
                    .EInvoiceEligibleCancelDateTo = Nothing
                    .IsConsolidatedEInvoice = "N"
                    .EInvoiceDocumentNumber_Consolidated = Nothing
                    'EInvoice - Supplier
                    If _objSupplier.EInvoiceIsSelfBilledSupplier = "N" Then
                        ' Only the exact text "N" selects the company's details here; any other
                        ' value, including an empty string or a lowercase "n", takes the supplier
                        ' record's details instead.
                        .EInvoiceRegName_Supplier = _CompSet.EInvoiceRegName
                        .EInvoiceRegTIN_Supplier = _CompSet.EInvoiceRegTIN
                        .EInvoiceRegNumber_Supplier = _CompSet.EInvoiceRegNumber
                        .EInvoiceSupplierRegType = _CompSet.EInvoiceRegType
                        .EInvoiceSupplierRegNumber_NRIC = _CompSet.EInvoiceRegNumber_NRIC
                        .EInvoiceSupplierRegNumber_PASSPORT = _CompSet.EInvoiceRegNumber_PASSPORT
                        .EInvoiceSupplierRegNumber_BRN = _CompSet.EInvoiceRegNumber_BRN
                        .EInvoiceSupplierRegNumber_ARMY = _CompSet.EInvoiceRegNumber_ARMY
                        .EInvoiceRegEmail_Supplier = _CompSet.EInvoiceRegEmail
                        .AcEInvoiceSupplierMSICID_Supplier = _CompSet.AcEInvoiceSupplierMSICID
                        .EInvoiceRegBusinessActivityDescription_Supplier = _CompSet.EInvoiceRegBusinessActivityDescription
                        'Set "NA" if blank
                        If String.IsNullOrEmpty(_CompSet.EInvoiceRegSSTNumber) = False Then
                            .EInvoiceRegSSTNumber_Supplier = _CompSet.EInvoiceRegSSTNumber
                        Else
                            .EInvoiceRegSSTNumber_Supplier = "NA"
                        End If
                        If String.IsNullOrEmpty(_CompSet.EInvoiceRegTourismTaxRegNumber) = False Then
                            .EInvoiceRegTourismTaxRegNumber_Supplier = _CompSet.EInvoiceRegTourismTaxRegNumber
                        Else
                            .EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                        End If
                        .EInvoiceAddressLine0_Supplier = _CompSet.EInvoiceAddressLine0
                        .EInvoiceAddressLine1_Supplier = _CompSet.EInvoiceAddressLine1
                        .EInvoiceAddressLine2_Supplier = _CompSet.EInvoiceAddressLine2
                        .EInvoiceAddressPostalZone_Supplier = _CompSet.EInvoiceAddressPostalZone
                        .EInvoiceAddressCityName_Supplier = _CompSet.EInvoiceAddressCityName
                        .AcEInvoiceAddressStateID_Supplier = _CompSet.AcEInvoiceAddressStateID
                        .AcEInvoiceAddressCountryID_Supplier = _CompSet.AcEInvoiceAddressCountryID
                        .EInvoiceRegContactNumber_Supplier = _CompSet.EInvoiceRegContactNumber
                    Else
                        ' This branch copies the supplier record's values as stored, with no "NA"
                        ' fallback for a blank SST or tourism tax number.
                        .EInvoiceRegName_Supplier = _objSupplier.EInvoiceRegName
                        .EInvoiceRegTIN_Supplier = _objSupplier.EInvoiceRegTIN
                        .EInvoiceRegNumber_Supplier = _objSupplier.EInvoiceRegNumber
                        .EInvoiceSupplierRegType = _objSupplier.EInvoiceRegType
                        .EInvoiceSupplierRegNumber_NRIC = _objSupplier.EInvoiceRegNumber_NRIC
                        .EInvoiceSupplierRegNumber_PASSPORT = _objSupplier.EInvoiceRegNumber_PASSPORT
                        .EInvoiceSupplierRegNumber_BRN = _objSupplier.EInvoiceRegNumber_BRN
                        .EInvoiceSupplierRegNumber_ARMY = _objSupplier.EInvoiceRegNumber_ARMY
                        .EInvoiceRegEmail_Supplier = _objSupplier.EInvoiceRegEmail
                        .AcEInvoiceSupplierMSICID_Supplier = _objSupplier.AcEInvoiceSupplierMSICID
                        .EInvoiceRegBusinessActivityDescription_Supplier = _objSupplier.EInvoiceRegBusinessActivityDescription
                        .EInvoiceRegSSTNumber_Supplier = _objSupplier.EInvoiceRegSSTNumber
                        .EInvoiceRegTourismTaxRegNumber_Supplier = _objSupplier.EInvoiceRegTourismTaxRegNumber
                        .EInvoiceAddressLine0_Supplier = _objSupplier.EInvoiceAddressLine0
                        .EInvoiceAddressLine1_Supplier = _objSupplier.EInvoiceAddressLine1
                        .EInvoiceAddressLine2_Supplier = _objSupplier.EInvoiceAddressLine2
                        .EInvoiceAddressPostalZone_Supplier = _objSupplier.EInvoiceAddressPostalZone
                        .EInvoiceAddressCityName_Supplier = _objSupplier.EInvoiceAddressCityName
                        .AcEInvoiceAddressStateID_Supplier = _objSupplier.AcEInvoiceAddressStateID
                        .AcEInvoiceAddressCountryID_Supplier = _objSupplier.AcEInvoiceAddressCountryID
                        .EInvoiceRegContactNumber_Supplier = _objSupplier.EInvoiceRegContactNumber
                    End If
                    'EInvoice - Customer 
                    .EInvoiceRegName_Buyer = _CompSet.EInvoiceRegName
                    ' The supplier nationality flag follows the same branch as the other
                    ' supplier details.
                    .EInvoiceSupplierIsMalaysian = If(_objSupplier.EInvoiceIsSelfBilledSupplier = "N", _CompSet.EInvoiceIsMalaysian, _objSupplier.EInvoiceIsMalaysian)
                    ' Buyer details always come from company settings in both branches, so for a
                    ' supplier flagged "N" the supplier and buyer blocks hold the same company
                    ' registration.
                    .EInvoiceRegTIN_Buyer = _CompSet.EInvoiceRegTIN
                    .EInvoiceRegNumber_Buyer = _CompSet.EInvoiceRegNumber
                    .EInvoiceBuyerIsMalaysian = _CompSet.EInvoiceIsMalaysian
                    .EInvoiceBuyerRegType = _CompSet.EInvoiceRegType
                    .EInvoiceBuyerRegNumber_NRIC = _CompSet.EInvoiceRegNumber_NRIC
                    .EInvoiceBuyerRegNumber_PASSPORT = _CompSet.EInvoiceRegNumber_PASSPORT
                    .EInvoiceBuyerRegNumber_BRN = _CompSet.EInvoiceRegNumber_BRN
                    .EInvoiceBuyerRegNumber_ARMY = _CompSet.EInvoiceRegNumber_ARMY
                    'Set "NA" if blank
                    If String.IsNullOrEmpty(_CompSet.EInvoiceRegSSTNumber) = False Then
                        .EInvoiceRegSSTNumber_Buyer = _CompSet.EInvoiceRegSSTNumber
                    Else
                        .EInvoiceRegSSTNumber_Buyer = "NA"
                    End If
                    ' The buyer block gives SST an "NA" fallback but sets no tourism tax number,
                    ' unlike the company branch of the supplier block.
                    .EInvoiceRegEmail_Buyer = _CompSet.EInvoiceRegEmail
                    .EInvoiceAddressLine0_Buyer = _CompSet.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Buyer = _CompSet.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Buyer = _CompSet.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Buyer = _CompSet.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Buyer = _CompSet.EInvoiceAddressCityName
                    .AcEInvoiceAddressStateID_Buyer = _CompSet.AcEInvoiceAddressStateID
                    .AcEInvoiceAddressCountryID_Buyer = _CompSet.AcEInvoiceAddressCountryID
                    .EInvoiceRegContactNumber_Buyer = _CompSet.EInvoiceRegContactNumber

                    ' Every header built in one call gets the same version, because the same API
                    ' client is passed for all rows.
                    .EInvoiceVersion = EInvoiceApiClient.EInvoiceVersion
                    ' The document type follows the same self-billed test as the supplier details
                    ' above, so the two must change together.
                    If _objSupplier.EInvoiceIsSelfBilledSupplier = "N" Then
                        .AcEInvoiceDocumentTypeID = "NA"
                    Else
                        .AcEInvoiceDocumentTypeID = "11"
                    End If


                    ' This copy relies on AcSupInvoiceMID having been set at the top of this With
                    ' block; moving that assignment below this line would copy a value not yet set
                    ' from the row.
                    .EInvoiceDocumentNumber = .AcSupInvoiceMID
                    .EInvoiceValidationUUID_Original = String.Empty
                    .EInvoiceCancelReason = String.Empty
                    ' Uses today's date whatever the document date; for example, a document dated
                    ' 05/03/2024 imported on 07/03/2024 gets 07/03/2024 here.
                    .EInvoiceDate = DateTime.Now.Date
                    ' The date is today and the time is read from Now again, so the e-invoice
                    ' timestamp is the import time, not the document date.
                    .EInvoiceDateTime = New DateTime(.EInvoiceDate.Value.Year, .EInvoiceDate.Value.Month, .EInvoiceDate.Value.Day, Now.Hour, Now.Minute, Now.Second)
                    .EInvoiceIssuerDigitalSignature = String.Empty
                    ' Currency and rate mirror the header's: the supplier's currency and the row's
                    ' rate.
                    .AcEInvoiceCurrencyID = _objSupplier.AcCurrencyID
                    .EInvoiceCurrencyRate = CurrencyRate
                    .AcEInvoiceBillingFrequencyID = String.Empty
                    .EInvoiceBillingPeriodStartDate = Nothing
                    .EInvoiceBillingPeriodEndDate = Nothing
                    ' Set to the same fixed code that every line receives in
                    ' AcEInvoiceItemTaxTypeID, so the document and its lines agree.
                    .AcEInvoiceItemTaxTypeID_Document = "06"
                    ' These e-invoice totals are first-pass zeros. The discount, tax, net,
                    ' excluding-tax, including-tax and payable totals are overwritten after the
                    ' detail loop, while fee charge and rounding stay 0.
                    .EInvoiceDocumentTaxAmountPerTaxType = 0
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    .EInvoiceDocumentTaxExemptionDetails = Nothing
                    .EInvoiceDocumentAmountExemptedFromTax = 0
                    .EInvoiceTotalExcludingTax = 0
                    .EInvoiceTotalIncludingTax = 0
                    .EInvoiceTotalNetAmount = 0
                    .EInvoiceTotalDiscountValue = 0
                    .EInvoiceTotalFeeChargeAmount = 0
                    .EInvoiceTotalTaxAmount = 0
                    .EInvoiceTotalPayableAmount = 0
                    .EInvoiceRoundingAmount = 0
                    .AcEInvoicePaymentModeID = String.Empty
                    .EInvoiceSupplierBankAccountNumber = String.Empty
                    .EInvoicePaymentTerms = String.Empty
                    .EInvoicePrePaymentAmount = 0
                    .EInvoicePrePaymentDate = Nothing
                    .EInvoicePrePaymentDateTime = Nothing
                    .EInvoicePrePaymentReferenceNumber = Nothing
                    .EInvoiceBillReferenceNumber = Nothing
                    ' Shipping is marked not applicable and billing the same as shipping, so every
                    ' shipping recipient field below is blank except the fixed "Y" flag and "BRN"
                    ' type.
                    .EInvoiceIsShippingRecipientApplicable = "N"
                    .EInvoiceIsBillingSameAsShipping = "Y"
                    .EInvoiceShippingRecipientName = String.Empty
                    .EInvoiceShippingRecipientAddressLine0 = String.Empty
                    .EInvoiceShippingRecipientAddressLine1 = String.Empty
                    .EInvoiceShippingRecipientAddressLine2 = String.Empty
                    .EInvoiceShippingRecipientAddressPostalZone = String.Empty
                    .EInvoiceShippingRecipientAddressCityName = String.Empty
                    .AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                    .AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                    .EInvoiceShippingRecipientTIN = String.Empty
                    .EInvoiceShippingRecipientRegNumber = String.Empty
                    .EInvoiceShippingRecipientIsMalaysian = "Y"
                    .EInvoiceShippingRecipientRegType = "BRN"
                    .EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                    .EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                    .EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                    .EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                    ' The only customs field filled from the file; the second customs form
                    ' reference, incoterms, trade agreement and certified exporter fields stay
                    ' blank.
                    .EInvoiceCustomsFormReferenceNumber = EInvoiceRefNumberCustom
                    .EInvoiceIncoterms = String.Empty
                    .EInvoiceFreeTradeAgreement = String.Empty
                    .EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                    .EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                    .EInvoiceAdditionalDiscountAmount = 0
                    .EInvoiceAdditionalFeeAmount = 0
                    .EInvoiceOtherChargesIsEnabled = "N"
                    .EInvoiceOtherChargesAmount = 0
                    .EInvoiceOtherChargesReason = String.Empty
                    ' Submission, validation, retrieval and cancel tracking fields all start
                    ' empty, "N" or Nothing, so a new header carries no submission history.
                    .EInvoiceSubmissionUUID = String.Empty
                    .EInvoiceValidationUUID = String.Empty
                    .EInvoiceValidationDateTime = Nothing
                    .EInvoiceValidationDate = Nothing
                    .EInvoiceValidationLink = String.Empty
                    .EInvoiceSubmissionDocumentUUID = String.Empty
                    .EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                    .EInvoiceSubmissionDocumentIsRejected = "N"
                    .EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                    .EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                    .EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                    .EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                    .EInvoiceSubmissionRequestDate = Nothing
                    .EInvoiceSubmissionRequestBy = String.Empty
                    .EInvoiceSubmissionRequestBody = String.Empty
                    .EInvoiceSubmissionResponseDate = Nothing
                    .EInvoiceSubmissionResponseBy = String.Empty
                    .EInvoiceSubmissionResponseBody = String.Empty
                    .EInvoiceSubmissionResponseIsError = "N"
                    .EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                    .EInvoiceSubmissionResponseErrorCode = String.Empty
                    .EInvoiceSubmissionResponseErrorMessage = String.Empty
                    .EInvoiceSubmissionResponseErrorTarget = String.Empty
                    .EInvoiceSubmissionResponseErrorDetails = String.Empty
                    .EInvoiceGetSubmissionRequestDate = Nothing
                    .EInvoiceGetSubmissionRequestBy = String.Empty
                    .EInvoiceGetSubmissionRequestBody = String.Empty
                    .EInvoiceGetSubmissionResponseDate = Nothing
                    .EInvoiceGetSubmissionResponseBy = String.Empty
                    .EInvoiceGetSubmissionResponseBody = Nothing
                    .EInvoiceGetSubmissionResponseIsError = "N"
                    .EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                    .EInvoiceGetSubmissionResponseErrorCode = String.Empty
                    .EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                    .EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                    .EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                    .EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentCount = 0
                    .EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                    .EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                    .EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                    .EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                    .EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                    .EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                    .EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                    .EInvoiceGetSubmissionOutputDocumentTotal = 0
                    .EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                    .EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                    .EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                    .EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                    .EInvoiceCancelRequestDate = Nothing
                    .EInvoiceCancelRequestBy = String.Empty
                    .EInvoiceCancelRequestBody = String.Empty
                    .EInvoiceCancelResponseDate = Nothing
                    .EInvoiceCancelResponseBy = String.Empty
                    .EInvoiceCancelResponseBody = String.Empty
                    .EInvoiceCancelResponseIsError = "N"
                    .EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                    .EInvoiceCancelResponseErrorCode = String.Empty
                    .EInvoiceCancelResponseErrorMessage = String.Empty
                    .EInvoiceCancelResponseErrorTarget = String.Empty
                    .EInvoiceCancelResponseErrorDetails = String.Empty
                    .EInvoiceProcessStamp = 0
                    .EInvoiceProcessName = String.Empty
                    .EInvoiceProcessBy = String.Empty
                    .EInvoiceProcessStartDate = Nothing
                    .EInvoiceProcessEndDate = Nothing
                    .EInvoiceProcessLog = String.Empty
                    .EInvoiceSEPSelfServiceUrl = String.Empty
                    .EInvoiceMatchType = String.Empty
                    .EInvoiceMatchDocumentNo = String.Empty
                    .EInvoiceMatchReferenceNumber = String.Empty
                    ' Advance cost starts at 0, and the later sum over lines is also 0 because
                    ' every line sets its advance cost to 0.
                    .DocumentItemAdvanceCostAmount = 0
                    .DocumentItemLocalAdvanceCostAmount = 0
                    .AdvanceCostCalculationMethod = String.Empty

                    ' Line numbers restart at 1 for each header and drive both ItemNo and display
                    ' order.
                    Dim i As Integer = 0
                    ' Every row of paramCusInvoiceD becomes a line of this header. The rows are
                    ' not matched against the header's Document Number, so with several header
                    ' rows each header receives the same full set of lines.
                    For Each dtD As DataRow In paramCusInvoiceD.Rows

                        ' Incremented before the line is built, so the first line gets 1; a header
                        ' with three detail rows gets 1, 2 and 3.
                        i += 1
                        ' A Stock ID of "00" is stored as an empty stock ID; any other value is
                        ' kept as given.
                        Dim AcStockID As String = If(dtD("Stock ID").ToString() = "00", String.Empty, dtD("Stock ID").ToString())
                        ' The UOM text is kept whole in AcStockUOMID; only the e-invoice
                        ' measurement is cut to 5 characters further down.
                        Dim AcStockUOMID As String = dtD("UOM ID").ToString()
                        ' Item Remark 1 becomes ItemRemark1 in full and, capped at 300 characters,
                        ' the e-invoice item description.
                        Dim Description As String = dtD("Item Remark 1").ToString()


                        ' Defaults to 1 rather than 0, so a line with a blank Quantity cell still
                        ' counts as one unit.
                        Dim ItemQuantity As Decimal = 1
                        Dim ItemUnitPrice As Decimal = 0
                        Dim ItemDiscountType As String = String.Empty
                        Dim ItemDiscountAmount As Decimal = 0
                        ' ItemTaxInput stays empty for every line; tax enters only through the
                        ' TaxAmt column.
                        Dim ItemTaxInput As String = String.Empty
                        Dim ItemIsGSTInclusive As String = "N"

                        ' Copied as given into AcEInvoiceItemClassificationID; it is not looked up
                        ' or checked in this function.
                        Dim EInvoiceItemClassificationID As String = dtD("Classification").ToString()
                        Dim EInvoiceItemTaxTypeID As String = "06"
                        Dim ItemGSTPercent As Integer = 0

                        Dim ItemTaxAmount As Decimal = 0
                        Dim GrossTotal As Decimal = 0

                        ' These text forms only decide whether a cell is blank, and the
                        ' conversions then read the original cell. For text cells
                        ' Convert.ToDecimal parses with the current culture, so whether a comma or
                        ' a point is the decimal separator depends on machine settings.
                        Dim strSelectedItemQuantity As String = dtD("Quantity").ToString()
                        Dim strSelectedItemUnitPrice As String = dtD("Unit Price").ToString()
                        Dim strSelectedItemDiscount As String = dtD("Discount").ToString()
                        Dim strSelectedItemTotal As String = dtD("Amount").ToString()


                        If String.IsNullOrEmpty(strSelectedItemQuantity) = False Then
                            ItemQuantity = Convert.ToDecimal(dtD("Quantity"))
                            ' A quantity of zero or below is replaced by 1, and a blank cell also
                            ' leaves it at 1. Non-numeric text throws.
                            If ItemQuantity <= 0 Then ItemQuantity = 1
                        End If

                        ' Unlike quantity, no floor is applied here, so a zero or negative unit
                        ' price is stored as given.
                        If String.IsNullOrEmpty(strSelectedItemUnitPrice) = False Then
                            ItemUnitPrice = Convert.ToDecimal(dtD("Unit Price"))
                        End If

                        ' The Discount cell is treated as an amount, not a percentage; it is
                        ' stored and converted to local currency but is not taken off the Amount
                        ' value.
                        If String.IsNullOrEmpty(strSelectedItemDiscount) = False Then
                            ItemDiscountAmount = Convert.ToDecimal(dtD("Discount"))
                        End If

                        ' ItemGSTPercent is always 0 here, so lines are only ever marked not
                        ' tax-inclusive. EInvoiceItemTaxRate is 0 even when TaxAmt carries a
                        ' value.
                        If ItemGSTPercent = 0 Then
                            ItemIsGSTInclusive = "N"
                        Else
                            ItemIsGSTInclusive = "Y"
                        End If


                        ' DBNull.ToString gives an empty string, so null cells as well as blank
                        ' ones leave the amount at 0.
                        If String.IsNullOrEmpty(dtD("TaxAmt").ToString()) = False Then
                            ItemTaxAmount = Convert.ToDecimal(dtD("TaxAmt"))
                        End If

                        ' A blank Amount leaves GrossTotal at 0, which makes the line's gross,
                        ' total and e-invoice subtotal 0 whatever the quantity and unit price.
                        If String.IsNullOrEmpty(dtD("Amount").ToString()) = False Then
                            GrossTotal = Convert.ToDecimal(dtD("Amount"))
                        End If

                        Dim NewItemDetail As New SmartAcc.DynaMod.Models.AcSupInvoiceD

                        With NewItemDetail
                            ' Each line gets a new GUID, so importing the same row again creates a
                            ' new detail ID.
                            .AcSupInvoiceDID = Guid.NewGuid().ToString()
                            ' The parent key comes from NewItem, so every line built in this pass
                            ' belongs to the header being built.
                            .AcSupInvoiceMID = NewItem.AcSupInvoiceMID
                            .ItemNo = i
                            .ItemDisplaySeq = i
                            .AcCompanyID = AcCompanyID
                            .AcStockID = AcStockID
                            .AcStockUOMID = AcStockUOMID
                            .ItemUnitPrice = ItemUnitPrice
                            ' Quantity and unit price are stored as read; for example, Quantity 2,
                            ' Unit Price 10.00 and Amount 15.00 give ItemTotalPrice 15.00, not
                            ' 20.00.
                            .ItemQuantity = ItemQuantity
                            ' Gross and total both come from the Amount column as given; unit
                            ' price times quantity and the discount are not recomputed.
                            ' AwayFromZero rounds 10.005 to 10.01, where the default banker's
                            ' rounding would give 10.00.
                            .ItemGrossTotal = Math.Round(GrossTotal, 2, MidpointRounding.AwayFromZero)
                            ' The discount type holds the discount amount converted to text with
                            ' the current culture, not a type code.
                            .ItemDiscountType = CStr(ItemDiscountAmount).ToString()
                            ' The discount amount is stored unrounded and is the value later
                            ' summed into DocumentItemDiscountTotal and
                            ' EInvoiceTotalDiscountValue.
                            .ItemDiscountAmount = ItemDiscountAmount
                            .ItemTaxInput = ItemTaxInput
                            ' Tax is stored unrounded, unlike gross and total; a TaxAmt of 6.005
                            ' stays 6.005 here, while ItemLocalTaxAmount and ItemTotalPriceWithGST
                            ' are rounded.
                            .ItemTaxAmount = ItemTaxAmount
                            .ItemTotalPrice = Math.Round(GrossTotal, 2, MidpointRounding.AwayFromZero)
                            ' Every line uses the header's rate, so all local amounts on one
                            ' document are converted at a single rate.
                            .ItemCurrencyRate = CurrencyRate
                            ' Local amounts convert the already-rounded document-currency value
                            ' and then round again. For example, 10.01 at rate 4.2 is 42.042,
                            ' which is stored as 42.04. The header's local sums therefore add
                            ' these rounded line values.
                            .ItemLocalGrossTotal = Math.Round(.ItemGrossTotal * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                            .ItemLocalDiscountAmount = Math.Round(.ItemDiscountAmount * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                            .ItemLocalTaxAmount = Math.Round(.ItemTaxAmount * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                            .ItemLocalTotalPrice = Math.Round(.ItemTotalPrice * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)

                            .ItemRemark1 = Description
                            .ItemRemark2 = String.Empty
                            ' Match fields are cleared, so imported lines are not linked to any
                            ' other document's lines.
                            .MatchIsActive = "N"
                            .MatchType = String.Empty
                            .MatchDocumentNo = String.Empty
                            .MatchItemNo = 0
                            .SupplierSKU = String.Empty

                            .CreateBy = UserKey
                            .CreateDate = DataNow
                            .EditBy = UserKey
                            .EditDate = DataNow
                            .Stamp = 0
                            ' Line locations come from company settings, while the header takes
                            ' the row's Location ID.
                            .AcLocationID = _CompSet.AcLocationID
                            ' No tax ID is set on the line; the tax amount comes only from the
                            ' TaxAmt column.
                            .AcTaxID = String.Empty
                            .ItemIsGSTInclusive = ItemIsGSTInclusive
                            .ItemIsCapitalGoods = "N"
                            .ItemGSTPercent = 0
                            ' With no tax-inclusive pricing, the input, with-tax and without-tax
                            ' unit prices are the same number.
                            .ItemUnitPriceInput = .ItemUnitPrice
                            .ItemUnitPriceWithGST = .ItemUnitPrice
                            .ItemUnitPriceWithoutGST = .ItemUnitPrice
                            ' Gross and discount carry the same value in their with-tax and
                            ' without-tax forms, so the document sums of each pair are equal as
                            ' well.
                            .ItemGrossTotalWithGST = .ItemGrossTotal
                            .ItemGrossTotalWithoutGST = .ItemGrossTotal
                            .ItemDiscountAmountWithGST = .ItemDiscountAmount
                            .ItemDiscountAmountWithoutGST = .ItemDiscountAmount
                            ' The with-tax total is the line total plus the TaxAmt column, for
                            ' example 100.00 + 6.00 = 106.00. This is the value summed into
                            ' DocumentNetAmount and the payable amount.
                            .ItemTotalPriceWithGST = Math.Round(.ItemTotalPrice + ItemTaxAmount, 2, MidpointRounding.AwayFromZero)
                            ' The without-tax total is the rounded Amount, the same as
                            ' ItemTotalPrice, and the e-invoice totals excluding tax are built
                            ' from it.
                            .ItemTotalPriceWithoutGST = .ItemTotalPrice
                            ' The line's GST amount is the TaxAmt value as read; its local form is
                            ' rounded separately, so 6.00 at rate 4.2 gives 25.20.
                            .ItemGSTAmount = ItemTaxAmount
                            .ItemLocalGSTAmount = Math.Round(ItemTaxAmount * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                            ' Each local figure multiplies an already-rounded line value by the
                            ' rate and rounds again; because the with-tax and without-tax gross
                            ' values are equal, their local forms are equal too.
                            .ItemLocalGrossTotalWithGST = Math.Round(.ItemGrossTotalWithGST * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                            .ItemLocalGrossTotalWithoutGST = Math.Round(.ItemGrossTotalWithoutGST * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                            .ItemLocalDiscountAmountWithGST = Math.Round(.ItemDiscountAmountWithGST * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                            .ItemLocalDiscountAmountWithoutGST = Math.Round(.ItemDiscountAmountWithoutGST * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                            .ItemLocalTotalPriceWithGST = Math.Round(.ItemTotalPriceWithGST * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                            .ItemLocalTotalPriceWithoutGST = Math.Round(.ItemTotalPriceWithoutGST * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                            ' Line ledger accounts, department and job come from company settings
                            ' and are identical on every line of every document.
                            .AccountNoItem = _CompSet.AccountNoSales
                            .AccountNoGST = _CompSet.AccountNoGSTOutputControl
                            .AcAccountDepartmentID = _CompSet.AcAccountDepartmentID
                            .AcAccountJobID = _CompSet.AcAccountJobID
                            .ItemGSTAdjustmentAmount = 0
                            .ItemGSTSystemAmount = 0
                            .ItemLocalGSTAdjustmentAmount = 0
                            .ItemLocalGSTSystemAmount = 0
                            .AccountNoDeferredGST = _CompSet.AccountNoDeferredGSTInput
                            .AcTaxID_SRCA_C = String.Empty
                            .AccountNoGST_SRCA_C = _CompSet.AccountNoGSTOutputControl
                            .ItemGSTAdjustmentAmount_SRCA_C = 0
                            .ItemLocalGSTAdjustmentAmount_SRCA_C = 0
                            .AcTariffID = String.Empty
                            .StockBarcode = String.Empty
                            .ItemRemark3 = String.Empty
                            .AcEInvoiceItemClassificationID = EInvoiceItemClassificationID

                            ' The e-invoice item description is capped at 300 characters.
                            ' ItemRemark1 comes from ToString, so Length never meets Nothing here.
                            If .ItemRemark1.Length <= 300 Then
                                .EInvoiceItemDescription = .ItemRemark1
                            Else
                                .EInvoiceItemDescription = .ItemRemark1.Substring(0, 300)
                            End If

                            ' The e-invoice unit price is the plain unit price, since the
                            ' without-tax unit price was set equal to it.
                            .EInvoiceItemUnitPrice = .ItemUnitPriceWithoutGST
                            .AcEInvoiceItemTaxTypeID = EInvoiceItemTaxTypeID
                            .EInvoiceItemTaxRate = .ItemGSTPercent
                            .EInvoiceItemTaxAmount = .ItemGSTAmount
                            .EInvoiceItemTaxExemptionDetails = String.Empty
                            .EInvoiceItemAmountExemptedFromTax = 0
                            ' Subtotal and total excluding tax both equal the rounded Amount, so a
                            ' line's e-invoice amounts do not depend on its quantity or unit
                            ' price.
                            .EInvoiceItemSubTotal = .ItemGrossTotalWithoutGST
                            .EInvoiceItemTotalExcludingTax = .ItemTotalPriceWithoutGST
                            ' This is the quantity after the blank and non-positive rule, so it is
                            ' always greater than 0; a file value of -3 arrives here as 1.
                            .EInvoiceItemQuantity = .ItemQuantity
                            ' The e-invoice measurement is capped at 5 characters, so longer UOM
                            ' IDs are cut; a 7-character ID keeps its first 5.
                            If .AcStockUOMID.Length <= 5 Then
                                .EInvoiceItemMeasurement = .AcStockUOMID
                            Else
                                .EInvoiceItemMeasurement = .AcStockUOMID.Substring(0, 5)
                            End If
                            ' The discount rate is 0 even when a discount amount is present; only
                            ' EInvoiceItemDiscountAmount carries the Discount cell.
                            .EInvoiceItemDiscountRate = 0
                            .EInvoiceItemDiscountAmount = .ItemDiscountAmount
                            .EInvoiceItemFeeChargeRate = 0
                            .EInvoiceItemFeeChargeAmount = 0
                            .EInvoiceItemProductTariffCode = String.Empty
                            .AcEInvoiceItemOriginCountryID = String.Empty
                            .ItemAdvanceCostAmount = 0
                            .ItemLocalAdvanceCostAmount = 0

                        End With
                        ' Lines are added in the order the detail rows appear, which matches their
                        ' ItemNo.
                        NewItemD.Add(NewItemDetail)


                    Next

                    ' The sum over an empty list is 0, so a header without lines gets zero totals
                    ' rather than an error.
                    .DocumentItemGrossTotal = NewItemD.Sum(Function(x) x.ItemGrossTotal)
                    ' Sums the unrounded discount amounts; they are not subtracted from any total
                    ' in this function.
                    .DocumentItemDiscountTotal = NewItemD.Sum(Function(x) x.ItemDiscountAmount)

                    ' Sums the TaxAmt values as read, without rounding, so the header tax total
                    ' keeps any extra decimals a cell carried.
                    .DocumentItemTaxTotal = NewItemD.Sum(Function(x) x.ItemTaxAmount)
                    ' The sum of the rounded Amount values, excluding tax.
                    .DocumentItemTotalPrice = NewItemD.Sum(Function(x) x.ItemTotalPrice)

                    ' The document-level discount is always empty and 0, so the net, final and
                    ' e-invoice excluding-tax totals are not reduced by it.
                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0
                    ' Document net is the sum of line totals including tax. With no document
                    ' discount or cent balance, the final amount equals net.
                    .DocumentNetAmount = NewItemD.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentCentBalance = 0
                    .DocumentFinalAmount = .DocumentNetAmount
                    'Local Cur
                    .DocumentLocalItemTaxTotal = NewItemD.Sum(Function(x) x.ItemLocalTaxAmount)
                    .DocumentLocalItemTotalPrice = NewItemD.Sum(Function(x) x.ItemLocalTotalPrice)
                    .DocumentLocalDiscountAmount = 0
                    ' Summing rounded lines can differ from converting the total: two lines of
                    ' 1.01 at rate 1.5 give 1.52 each, 3.04 in all, while 2.02 × 1.5 rounds to
                    ' 3.03.
                    .DocumentLocalNetAmount = NewItemD.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                    .DocumentLocalCentBalance = 0
                    .DocumentLocalFinalAmount = .DocumentLocalNetAmount
                    ' GST TAX------------
                    .DocumentItemGrossTotalWithGST = NewItemD.Sum(Function(x) x.ItemGrossTotalWithGST)
                    .DocumentItemGrossTotalWithoutGST = NewItemD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                    .DocumentItemDiscountAmountWithGST = NewItemD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                    .DocumentItemDiscountAmountWithoutGST = NewItemD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                    .DocumentItemTotalPriceWithGST = NewItemD.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentItemTotalPriceWithoutGST = NewItemD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                    ' Document GST is the sum of the TaxAmt column, and its local form sums the
                    ' per-line rounded local tax.
                    .DocumentItemGSTAmount = NewItemD.Sum(Function(x) x.ItemGSTAmount)
                    .DocumentItemLocalGSTAmount = NewItemD.Sum(Function(x) x.ItemLocalGSTAmount)
                    .DocumentLocalItemGrossTotal = NewItemD.Sum(Function(x) x.ItemLocalGrossTotal)
                    .DocumentLocalItemGrossTotalWithGST = NewItemD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                    .DocumentLocalItemGrossTotalWithoutGST = NewItemD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                    .DocumentLocalItemDiscountTotalWithGST = NewItemD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                    .DocumentLocalItemDiscountTotalWithoutGST = NewItemD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)
                    ' Adjustment and system GST amounts are 0 on every line, so these four sums
                    ' are 0.
                    .DocumentItemGSTAdjustmentAmount = NewItemD.Sum(Function(x) x.ItemGSTAdjustmentAmount)
                    .DocumentItemLocalGSTAdjustmentAmount = NewItemD.Sum(Function(x) x.ItemLocalGSTAdjustmentAmount)
                    .DocumentItemGSTSystemAmount = NewItemD.Sum(Function(x) x.ItemGSTSystemAmount)
                    .DocumentItemLocalGSTSystemAmount = NewItemD.Sum(Function(x) x.ItemLocalGSTSystemAmount)
                    ' The document discount GST fields and the document-level total GST fields
                    ' stay at 0; tax appears only in the item-level sums.
                    .DocumentDiscountGSTPercent = 0
                    .DocumentDiscountGSTAmount = 0
                    .DocumentLocalDiscountGSTAmount = 0
                    .DocumentDiscountAmountWithGST = 0
                    .DocumentDiscountAmountWithoutGST = 0
                    .DocumentLocalDiscountAmountWithGST = 0
                    .DocumentLocalDiscountAmountWithoutGST = 0
                    .DocumentTotalGSTAmount = 0
                    .DocumentTotalLocalGSTAmount = 0
                    .DocumentItemGSTAdjustmentAmount_SRCA_C = 0 'SRAdj
                    .DocumentItemLocalGSTAdjustmentAmount_SRCA_C = 0 'SRAdj
                    ' E Invoice Tax
                    .EInvoiceDocumentTaxAmountPerTaxType = 0
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    .EInvoiceDocumentTaxExemptionDetails = String.Empty
                    .EInvoiceDocumentAmountExemptedFromTax = 0
                    ' The e-invoice discount total reports the summed line discounts even though
                    ' no total was reduced by them.
                    .EInvoiceTotalDiscountValue = .DocumentItemDiscountAmountWithoutGST
                    .EInvoiceTotalFeeChargeAmount = 0
                    .EInvoiceRoundingAmount = 0
                    ' The e-invoice tax total is the summed TaxAmt, and the net amount is the
                    ' summed rounded Amount values.
                    .EInvoiceTotalTaxAmount = .DocumentItemGSTAmount
                    .EInvoiceTotalNetAmount = .DocumentItemTotalPriceWithoutGST
                    ' DocumentDiscountAmount is 0, so excluding-tax equals the sum of line totals.
                    ' Including-tax adds the line tax, for example 100.00 + 6.00 = 106.00.
                    .EInvoiceTotalExcludingTax = .DocumentItemTotalPriceWithoutGST - .DocumentDiscountAmount
                    .EInvoiceTotalIncludingTax = .EInvoiceTotalExcludingTax + .DocumentItemGSTAmount
                    ' Payable equals DocumentFinalAmount, which is the sum of the with-tax line
                    ' totals.
                    .EInvoiceTotalPayableAmount = .DocumentFinalAmount
                    .DocumentItemAdvanceCostAmount = NewItemD.Sum(Function(x) x.ItemAdvanceCostAmount)
                    .DocumentItemLocalAdvanceCostAmount = NewItemD.Sum(Function(x) x.ItemLocalAdvanceCostAmount)

                End With
                ' Assigned only after the header and all its lines are complete, so an exception
                ' while building this row never exposes a half-built header.
                paramAcSupInvoiceM = NewItem
                paramAcSupInvoiceD = NewItemD
            Next

            ' Reached only when every header row finished without an exception or the zero-rate
            ' exit.
            result = True
        Catch ex As Exception
            ' Any parse, conversion or lookup exception ends the whole import here and only its
            ' message is passed back. The outputs may already hold an earlier row's invoice.
            paramError = ex.Message
            ' Returns at once with only the message. isHasError is not set on this path, so
            ' callers see this failure only through the False result and paramError.
            Return False
        End Try

        ' True after every header row is built, False after the zero-rate exit.
        Return result
    End Function

End Class
