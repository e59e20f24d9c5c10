' Builds supplier credit note records, one header with its item lines, from two imported tables:
' header rows and detail rows. DoCalculate walks each header row, reads and checks its fields, and
' loads the supplier through AcSupplier. It fills the header's accounting and e-invoice fields
' from either the company setting or the supplier. It then turns every detail row into an item
' line, with foreign and local amounts rounded to two decimals, and sums those lines back into the
' header totals. The built header and lines go back to the caller through ByRef parameters, and
' the Boolean result tells success from failure.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.Utils

Imports DevExpress.Spreadsheet
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.Office.Utils

Imports System.IO
Imports System.Net.Mail
Imports System.Net.Mime.MediaTypeNames

Imports SmartAccLibrary.SetupClass

Imports ValbeRo.EldeNix.Setup
Imports ValbeRo.EldeNix.DynaMod
Imports ValbeRo.EldeNix.DynaMod.Models
Imports CsvHelper
Imports DevExpress.XtraRichEdit.Model
Imports System.Diagnostics.Contracts
Imports DevExpress.XtraPrinting.Export
Imports DevExpress.XtraEditors.Editors.TextEditTypeConverter
Imports DevExpress.DashboardCommon.ModelSerializationHelpers
Imports DevExpress.XtraQuery

Imports System.IO.Compression
Imports Newtonsoft.Json
Imports System.Net.Http.Headers

Imports DevExpress.CodeParser
Imports DevExpress.Utils.CommonDialogs.Internal
Imports DevExpress.Utils.Diagnostics
Imports DevExpress.XtraSpellChecker.Native
Imports System.Net.Http
Imports DevExpress.XtraPdfViewer
Imports System.Web
Imports System.Runtime.CompilerServices
Imports DevExpress.CashFlow
Imports System.Security.Cryptography
Imports SmartEInvoiceRestClient.SmartEInvoiceApi
Imports SmartEInvoiceRestClient
Imports System.Web.UI
Imports SmartGrabMartIntegration

Partial Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_SUP_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Returns True only after every header row has been processed; on an exception it returns
    ''' False with the message in paramError. For each header row it fills a new header with fixed
    ''' defaults and zero totals, then builds one item line for each row of paramSupCreditNoteD.
    ''' After that it recomputes the header and e-invoice totals from the lines and copies the pair
    ''' into the ByRef outputs. If paramSupCreditNoteM has no rows, the loop never runs: the result
    ''' is True and both ByRef outputs keep whatever the caller passed in.
    ''' </summary>
    Private Function DoCalculate(paramSupCreditNoteM As DataTable, paramSupCreditNoteD As DataTable, ByRef paramAcSupCreditNoteM As AcSupCreditNoteM, ByRef paramAcSupCreditNoteD As List(Of AcSupCreditNoteD), paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' Stays False until the whole loop finishes, so the early Exit Function on a zero currency
        ' rate also returns False.
        Dim result = False

        ' This one setting object is the buyer identity, the source of all ledger accounts, and
        ' also the supplier identity when the supplier is not self-billed.
        Dim supplierCompanySetting As SmartCompanySystemSetting = paramCompanySetting

        Try
            ' Written to CreateBy and EditBy on the header and on every line, so imported records
            ' can be told apart from ones entered by hand.
            Dim strProcessName As String = "SMART"
            ' Taken once before the loop, so every header and line built in one call shares the
            ' same create and edit timestamp.
            Dim dtCurrentDateTime As DateTime = Now

            'Format the datetime
            Dim supportedFormats As String() = New String() {"d/M/yyyy", "d/MM/yyyy", "dd/M/yyyy", "dd/MM/yyyy"}


            ' Each header row produces one header with its lines. Because the ByRef outputs are
            ' reassigned at the end of each pass, a caller that passes several header rows
            ' receives only the last header built.
            For Each dr As DataRow In paramSupCreditNoteM.Rows
                ' Copied from the class field so that the header and each of its lines carry the
                ' same company ID.
                Dim AcCompanyID As String = Me.AcCompanyID
                ' Used three times: as the header key AcSupCreditNoteMID, as
                ' SupplierCreditNoteNumber, and as the e-invoice document number.
                Dim strDocumentNumber = dr.Item("Document Number").ToString
                ' Only day-first text with a four-digit year is accepted, and day and month may
                ' each have one or two digits, so both a single-digit and a zero-padded day or
                ' month match one of the four patterns. Any other layout, or a blank cell, throws
                ' FormatException, which ends the whole call through the Catch.
                Dim dtDocumentDate = DateTime.ParseExact(dr.Item("Document Date").ToString().Trim, supportedFormats,
                                    System.Globalization.CultureInfo.InvariantCulture,
                                    System.Globalization.DateTimeStyles.AllowWhiteSpaces)
                Dim strAcLocationID As String = dr.Item("Location ID").ToString
                Dim strAcSupplierID As String = dr.Item("Supplier ID").ToString
                ' Every imported credit note gets the fixed term CASH; the file has no term
                ' column.
                Dim strAcTermID As String = "CASH"
                ' The supplier's own reference is stored in RefDocumentNo, while
                ' SupplierCreditNoteNumber gets the document number instead.
                Dim strSupplierCreditNoteNumber = dr.Item("Document Reference").ToString
                Dim strDocumentRemark As String = dr.Item("Document Remark").ToString
                ' The cell text is turned into a Decimal by Visual Basic's implicit string
                ' conversion. Blank or non-numeric text throws here and is reported through
                ' paramError by the Catch.
                Dim decCurrencyRate As Decimal = dr.Item("Currency Rate").ToString

                ' Despite the variable name, this value ends up only in the header's
                ' EInvoiceCustomsFormReferenceNumber.
                Dim ItemRemark5 = dr.Item("EInvoiceRefNumberCustom").ToString

                ' A zero rate would make every local amount below zero. Instead the class-level
                ' isHasError and ErrorMsg are set and the function exits at once, returning False.
                ' paramError is not filled on this path, and any header built for an earlier row
                ' stays in the ByRef outputs.
                If decCurrencyRate = 0 Then
                    isHasError = True
                    ErrorMsg = "Currency Rate cannot be 0. Import failed."
                    Exit Function
                End If

                Dim SupplierCreditNoteNumber As String = strDocumentNumber
                Dim newAcSupCreditNoteM As New AcSupCreditNoteM
                Dim newAcSupCreditNoteD As New List(Of AcSupCreditNoteD)

                Dim eInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                ' The supplier object built from the supplier ID and myConnection supplies the
                ' document currency, the self-billed flag and, for self-billed suppliers, the
                ' supplier's e-invoice identity.
                Dim AcSupplier = New AcSupplier(strAcSupplierID, myConnection)

                ' The header is first filled with defaults and zero totals. Once its lines exist,
                ' the totals section further down in this same With block overwrites the amount
                ' fields.
                With newAcSupCreditNoteM
                    .AcSupCreditNoteMID = strDocumentNumber
                    .AcSupplierID = strAcSupplierID
                    .AcLocationID = strAcLocationID
                    .DocumentDate = dtDocumentDate
                    .AcTermID = strAcTermID
                    .SupplierCreditNoteNumber = SupplierCreditNoteNumber
                    ' These zeros are placeholders; the gross, discount, tax and total fields are
                    ' replaced by sums over the item lines after the detail loop.
                    .DocumentItemGrossTotal = 0
                    .DocumentItemDiscountTotal = 0
                    .DocumentItemTaxTotal = 0
                    .DocumentItemTotalPrice = 0
                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0
                    .DocumentNetAmount = 0
                    .DocumentCentBalance = 0
                    .DocumentFinalAmount = 0
                    ' The currency comes from the supplier record, not from the file, while the
                    ' rate applied to it is the file's Currency Rate.
                    .AcCurrencyID = AcSupplier.AcCurrencyID
                    .CurrencyRate = decCurrencyRate
                    .DocumentLocalItemTaxTotal = 0
                    .DocumentLocalItemTotalPrice = 0
                    .DocumentLocalDiscountAmount = 0
                    .DocumentLocalNetAmount = 0
                    .DocumentLocalCentBalance = 0
                    .DocumentLocalFinalAmount = 0
                    .DocumentItemAppliedAmount = 0
                    .DocumentUnappliedAmount = 0
                    .RefDocumentNo = strSupplierCreditNoteNumber
                    .DocumentRemark = strDocumentRemark
                    .ExtraRemark1 = String.Empty
                    .ExtraRemark2 = String.Empty
                    .ExtraRemark3 = String.Empty
                    .ExtraRemark4 = String.Empty
                    .DocumentNote = String.Empty
                    .IsCancel = "N"
                    .CreateBy = strProcessName
                    .CreateDate = dtCurrentDateTime
                    .EditBy = strProcessName
                    .EditDate = dtCurrentDateTime
                    .Stamp = 0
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
                    ' All ledger accounts, department and job for the header come from the company
                    ' setting, not from the supplier or the file.
                    .AccountNoTrade = supplierCompanySetting.AccountNoTradeCreditorControl
                    .AcAccountDepartmentID = supplierCompanySetting.AcAccountDepartmentID
                    .AcAccountJobID = supplierCompanySetting.AcAccountJobID
                    .AccountNoDiscount = supplierCompanySetting.AccountNoSalesDiscount
                    .AccountNoTax = supplierCompanySetting.AccountNoSalesTax
                    .DocumentItemGSTAdjustmentAmount = 0
                    .DocumentItemLocalGSTAdjustmentAmount = 0
                    .DocumentItemGSTSystemAmount = 0
                    .DocumentItemLocalGSTSystemAmount = 0
                    ' The document-level discount is fixed at zero below, so this tax ID and the
                    ' discount GST fields carry no amount for imported notes.
                    .AcTaxIDDocumentDiscount = supplierCompanySetting.AcTaxIDPurchaseStandardRate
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
                    .AccountNoGSTForDiscount = supplierCompanySetting.AccountNoGSTInputControl
                    .IsDeferredGST = "N"
                    .GSTDocumentDate = dtDocumentDate
                    .DocumentItemCurrencyAppliedAmount = 0
                    .DocumentUnappliedCurrencyAmount = 0
                    .DocumentItemExchangeGainAmount = 0
                    .DocumentItemExchangeLossAmount = 0
                    .DocumentItemExchangeGainLossAmount = 0
                    ' Imported notes are put under the fixed purchase group SYSTEM.
                    .AcPurchaseGroupMID = "SYSTEM"
                    .AccountNoTradeBadDebt = supplierCompanySetting.AccountNoTradeCreditorBadDebtControl
                    .SSTExemptionCertNumber = String.Empty
                    .IsEnableSVT = "N"
                    .IsEnableSLT = "N"

                    ' The e-invoice flag depends on the credit note's own document date, not on
                    ' today's date, so back-dated notes can come out as N.
                    If supplierCompanySetting.IsEInvoiceMYSEffective(dtDocumentDate) = True Then
                        .IsEnableEInvoiceMYS = "Y"
                    Else
                        .IsEnableEInvoiceMYS = "N"
                    End If
                    ' New notes start in the Ready to Submit flow with empty status fields, the
                    ' starting state from which the e-invoice fields below are filled.
                    .AcEInvoiceDocumentFlowID = "Ready to Submit"

                    .AcEInvoiceDocumentStatusID = String.Empty

                    ' Document Level State
                    .AcEInvoiceDocumentOverallStatusID = String.Empty

                    ' Consolidated E-Invoice 
                    .ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                    .ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                    .ConsolidatedEInvoiceScheduledSubmitDate = Nothing

                    ' E-Invoice Eligible 
                    .EInvoiceEligibleSubmitDateFrom = Nothing
                    .EInvoiceEligibleSubmitDateTo = Nothing
                    .EInvoiceEligibleScheduledSubmitDate = Nothing

                    ' E-Invoice Eligible Request Reject
                    .EInvoiceEligibleRequestRejectDateFrom = Nothing
                    .EInvoiceEligibleRequestRejectDateTo = Nothing

                    ' E-Invoice Eligible Cancel
                    .EInvoiceEligibleCancelDateFrom = Nothing
                    .EInvoiceEligibleCancelDateTo = Nothing

                    ' Each imported note is an individual e-invoice, so the consolidated number
                    ' stays empty.
                    .IsConsolidatedEInvoice = "N"
                    .EInvoiceDocumentNumber_Consolidated = Nothing

                    ' Supplier 
                    If AcSupplier.EInvoiceIsSelfBilledSupplier = "N" Then
                        .EInvoiceRegName_Supplier = supplierCompanySetting.EInvoiceRegName
                        .EInvoiceRegTIN_Supplier = supplierCompanySetting.EInvoiceRegTIN
                        .EInvoiceRegNumber_Supplier = supplierCompanySetting.EInvoiceRegNumber
                        .EInvoiceSupplierRegType = supplierCompanySetting.EInvoiceRegType
                        .EInvoiceSupplierRegNumber_NRIC = supplierCompanySetting.EInvoiceRegNumber_NRIC
                        .EInvoiceSupplierRegNumber_PASSPORT = supplierCompanySetting.EInvoiceRegNumber_PASSPORT
                        .EInvoiceSupplierRegNumber_BRN = supplierCompanySetting.EInvoiceRegNumber_BRN
                        .EInvoiceSupplierRegNumber_ARMY = supplierCompanySetting.EInvoiceRegNumber_ARMY

                        .EInvoiceRegEmail_Supplier = supplierCompanySetting.EInvoiceRegEmail
                        .AcEInvoiceSupplierMSICID_Supplier = supplierCompanySetting.AcEInvoiceSupplierMSICID
                        .EInvoiceRegBusinessActivityDescription_Supplier = supplierCompanySetting.EInvoiceRegBusinessActivityDescription

                        ' An empty SST number is replaced by the literal NA. This fallback exists
                        ' only in this branch; the self-billed branch copies the supplier's value
                        ' as it is, even when empty.
                        If String.IsNullOrEmpty(supplierCompanySetting.EInvoiceRegSSTNumber) = False Then
                            .EInvoiceRegSSTNumber_Supplier = supplierCompanySetting.EInvoiceRegSSTNumber
                        Else
                            .EInvoiceRegSSTNumber_Supplier = "NA"
                        End If

                        If String.IsNullOrEmpty(supplierCompanySetting.EInvoiceRegTourismTaxRegNumber) = False Then
                            .EInvoiceRegTourismTaxRegNumber_Supplier = supplierCompanySetting.EInvoiceRegTourismTaxRegNumber
                        Else
                            .EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                        End If

                        .EInvoiceAddressLine0_Supplier = supplierCompanySetting.EInvoiceAddressLine0
                        .EInvoiceAddressLine1_Supplier = supplierCompanySetting.EInvoiceAddressLine1
                        .EInvoiceAddressLine2_Supplier = supplierCompanySetting.EInvoiceAddressLine2
                        .EInvoiceAddressPostalZone_Supplier = supplierCompanySetting.EInvoiceAddressPostalZone
                        .EInvoiceAddressCityName_Supplier = supplierCompanySetting.EInvoiceAddressCityName
                        .AcEInvoiceAddressStateID_Supplier = supplierCompanySetting.AcEInvoiceAddressStateID
                        .AcEInvoiceAddressCountryID_Supplier = supplierCompanySetting.AcEInvoiceAddressCountryID
                        .EInvoiceRegContactNumber_Supplier = supplierCompanySetting.EInvoiceRegContactNumber
                    Else
                        ' The supplier record's values are copied unchanged, with no NA
                        ' substitution for empty SST or tourism tax numbers.
                        .EInvoiceRegName_Supplier = AcSupplier.EInvoiceRegName
                        .EInvoiceRegTIN_Supplier = AcSupplier.EInvoiceRegTIN
                        .EInvoiceRegNumber_Supplier = AcSupplier.EInvoiceRegNumber
                        .EInvoiceSupplierRegType = AcSupplier.EInvoiceRegType
                        .EInvoiceSupplierRegNumber_NRIC = AcSupplier.EInvoiceRegNumber_NRIC
                        .EInvoiceSupplierRegNumber_PASSPORT = AcSupplier.EInvoiceRegNumber_PASSPORT
                        .EInvoiceSupplierRegNumber_BRN = AcSupplier.EInvoiceRegNumber_BRN
                        .EInvoiceSupplierRegNumber_ARMY = AcSupplier.EInvoiceRegNumber_ARMY

                        .EInvoiceRegEmail_Supplier = AcSupplier.EInvoiceRegEmail
                        .AcEInvoiceSupplierMSICID_Supplier = AcSupplier.AcEInvoiceSupplierMSICID
                        .EInvoiceRegBusinessActivityDescription_Supplier = AcSupplier.EInvoiceRegBusinessActivityDescription
                        .EInvoiceRegSSTNumber_Supplier = AcSupplier.EInvoiceRegSSTNumber
                        .EInvoiceRegTourismTaxRegNumber_Supplier = AcSupplier.EInvoiceRegTourismTaxRegNumber

                        .EInvoiceAddressLine0_Supplier = AcSupplier.EInvoiceAddressLine0
                        .EInvoiceAddressLine1_Supplier = AcSupplier.EInvoiceAddressLine1
                        .EInvoiceAddressLine2_Supplier = AcSupplier.EInvoiceAddressLine2
                        .EInvoiceAddressPostalZone_Supplier = AcSupplier.EInvoiceAddressPostalZone
                        .EInvoiceAddressCityName_Supplier = AcSupplier.EInvoiceAddressCityName
                        .AcEInvoiceAddressStateID_Supplier = AcSupplier.AcEInvoiceAddressStateID
                        .AcEInvoiceAddressCountryID_Supplier = AcSupplier.AcEInvoiceAddressCountryID
                        .EInvoiceRegContactNumber_Supplier = AcSupplier.EInvoiceRegContactNumber
                    End If

                    ' Buyer
                    .EInvoiceRegName_Buyer = supplierCompanySetting.EInvoiceRegName
                    ' Follows the same self-billed test as the supplier block, so the Malaysian
                    ' flag always comes from the same source as the rest of the supplier identity.
                    .EInvoiceSupplierIsMalaysian = If(AcSupplier.EInvoiceIsSelfBilledSupplier = "N", supplierCompanySetting.EInvoiceIsMalaysian, AcSupplier.EInvoiceIsMalaysian)
                    ' The buyer side is always the company itself, whichever branch filled the
                    ' supplier side.
                    .EInvoiceRegTIN_Buyer = supplierCompanySetting.EInvoiceRegTIN
                    .EInvoiceRegNumber_Buyer = supplierCompanySetting.EInvoiceRegNumber

                    .EInvoiceBuyerIsMalaysian = supplierCompanySetting.EInvoiceIsMalaysian
                    .EInvoiceBuyerRegType = supplierCompanySetting.EInvoiceRegType
                    .EInvoiceBuyerRegNumber_NRIC = supplierCompanySetting.EInvoiceRegNumber_NRIC
                    .EInvoiceBuyerRegNumber_PASSPORT = supplierCompanySetting.EInvoiceRegNumber_PASSPORT
                    .EInvoiceBuyerRegNumber_BRN = supplierCompanySetting.EInvoiceRegNumber_BRN
                    .EInvoiceBuyerRegNumber_ARMY = supplierCompanySetting.EInvoiceRegNumber_ARMY

                    ' The same NA fallback as the supplier branch: an empty company SST number
                    ' becomes NA on the buyer side.
                    If String.IsNullOrEmpty(supplierCompanySetting.EInvoiceRegSSTNumber) = False Then
                        .EInvoiceRegSSTNumber_Buyer = supplierCompanySetting.EInvoiceRegSSTNumber
                    Else
                        .EInvoiceRegSSTNumber_Buyer = "NA"
                    End If

                    .EInvoiceRegEmail_Buyer = supplierCompanySetting.EInvoiceRegEmail
                    .EInvoiceAddressLine0_Buyer = supplierCompanySetting.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Buyer = supplierCompanySetting.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Buyer = supplierCompanySetting.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Buyer = supplierCompanySetting.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Buyer = supplierCompanySetting.EInvoiceAddressCityName
                    .AcEInvoiceAddressStateID_Buyer = supplierCompanySetting.AcEInvoiceAddressStateID
                    .AcEInvoiceAddressCountryID_Buyer = supplierCompanySetting.AcEInvoiceAddressCountryID
                    .EInvoiceRegContactNumber_Buyer = supplierCompanySetting.EInvoiceRegContactNumber

                    ' E-Invoice Document
                    .EInvoiceVersion = eInvoiceApiClient.EInvoiceVersion
                    ' Self-billed suppliers get document type 12; all others get NA.
                    If AcSupplier.EInvoiceIsSelfBilledSupplier = "N" Then
                        .AcEInvoiceDocumentTypeID = "NA"
                    Else
                        .AcEInvoiceDocumentTypeID = "12"
                    End If
                    ' Reads the header key set a few lines above, so the e-invoice number always
                    ' equals the imported document number.
                    .EInvoiceDocumentNumber = .AcSupCreditNoteMID
                    .EInvoiceValidationUUID_Original = String.Empty


                    .EInvoiceCancelReason = String.Empty
                    ' The e-invoice date is the import day, not the document date parsed from the
                    ' file.
                    .EInvoiceDate = DateTime.Now.Date
                    ' Joins today's date with the clock's current hour, minute and second;
                    ' fractions of a second are dropped.
                    .EInvoiceDateTime = New DateTime(.EInvoiceDate.Value.Year, .EInvoiceDate.Value.Month, .EInvoiceDate.Value.Day, Now.Hour, Now.Minute, Now.Second)
                    .EInvoiceIssuerDigitalSignature = String.Empty
                    ' The e-invoice currency and rate repeat the header's supplier currency and
                    ' the file's rate.
                    .AcEInvoiceCurrencyID = AcSupplier.AcCurrencyID
                    .EInvoiceCurrencyRate = decCurrencyRate
                    .AcEInvoiceBillingFrequencyID = String.Empty
                    .EInvoiceBillingPeriodStartDate = Nothing
                    .EInvoiceBillingPeriodEndDate = Nothing
                    ' The same tax type code is given to each line through ItemTaxTypeID, so the
                    ' header and its lines agree.
                    .AcEInvoiceItemTaxTypeID_Document = "06"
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

                    ' Shipping is marked not applicable and the billing address stands in for it,
                    ' so all recipient fields are blank apart from the fixed default flags.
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
                    ' The file's EInvoiceRefNumberCustom value goes here; all other customs and
                    ' trade fields stay empty.
                    .EInvoiceCustomsFormReferenceNumber = ItemRemark5
                    .EInvoiceIncoterms = String.Empty
                    .EInvoiceFreeTradeAgreement = String.Empty
                    .EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                    .EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                    .EInvoiceAdditionalDiscountAmount = 0
                    .EInvoiceAdditionalFeeAmount = 0
                    .EInvoiceOtherChargesIsEnabled = "N"
                    .EInvoiceOtherChargesAmount = 0
                    .EInvoiceOtherChargesReason = String.Empty
                    ' All submission, validation, response and cancellation fields start empty, or
                    ' N for the error flags, so the new record carries no e-invoice history.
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

                    'Scheduled Get Submission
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

                    'Get Submission
                    .EInvoiceGetSubmissionRequestDate = Nothing
                    .EInvoiceGetSubmissionRequestBy = String.Empty
                    .EInvoiceGetSubmissionRequestBody = String.Empty

                    'Response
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
                    'Cancel
                    .EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                    .EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                    .EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty

                    'Cancel Document (Superseded by Debit Note, Refund Note). Stamp = 0 and EInvoiceSubmissionDocumentIsRejected = "N"
                    .EInvoiceCancelRequestDate = Nothing 'Format: "2023-11-23T10:57:51Z". This is a date-time value in the ISO 8601 format, typically used to represent a specific date and time. It indicates the date and time when a cancellation request was made for a document.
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

                    'E-Invoice Scheduled Process Steps
                    .EInvoiceProcessStamp = 0
                    .EInvoiceProcessName = String.Empty
                    .EInvoiceProcessBy = String.Empty
                    .EInvoiceProcessStartDate = Nothing
                    .EInvoiceProcessEndDate = Nothing
                    .EInvoiceProcessLog = String.Empty

                    .EInvoiceSEPSelfServiceUrl = String.Empty

                    ' E-Invoice Matching 
                    .EInvoiceMatchType = String.Empty
                    .EInvoiceMatchDocumentNo = String.Empty
                    .EInvoiceMatchReferenceNumber = String.Empty

                    ' Item Level Advance Cost
                    .DocumentItemAdvanceCostAmount = 0
                    .DocumentItemLocalAdvanceCostAmount = 0
                    .AdvanceCostCalculationMethod = String.Empty

                    ' Declared inside the header loop, so line numbering restarts at 1 for each
                    ' header.
                    Dim ItemNo = 0
                    ' Every row of the detail table is turned into a line of the current header.
                    ' Rows are not matched against the header's document number.
                    For Each d As DataRow In paramSupCreditNoteD.Rows
                        ItemNo = ItemNo + 1
                        ' A Stock ID of exactly 00 is stored as an empty stock ID; any other value
                        ' is kept as it is.
                        Dim strAcStockID As String = If(d.Item("Stock ID").ToString = "00", String.Empty, d.Item("Stock ID").ToString)
                        Dim strAcStockUOMID As String = d.Item("UOM ID").ToString
                        ' Item Remark 1 becomes the line description and, cut to at most 300
                        ' characters, the e-invoice item description.
                        Dim strItemDescription As String = d.Item("Item Remark 1").ToString
                        ' These defaults apply when the matching cell is empty: quantity 1, and
                        ' unit price and discount 0.
                        Dim decItemQuantity As Decimal = 1
                        Dim decItemUnitPrice As Decimal = 0
                        Dim decItemDiscountAmount As Decimal = 0
                        Dim strItemDiscountType As String = String.Empty
                        Dim strItemIsGSTInclusive As String = "N"

                        ' The classification text is passed through unchanged to
                        ' AcEInvoiceItemClassificationID.
                        Dim ItemClassification = d.Item("Classification").ToString

                        Dim ItemTaxTypeID As String = "06"
                        Dim strItemAmount As String = d.Item("Amount").ToString
                        Dim ItemTotalPrice As Decimal = 0
                        Dim rowCount As Integer = 0
                        Dim ItemTaxAmount As Decimal = 0

                        ' Stored as the line's MatchDocumentNo, with MatchIsActive left at N.
                        Dim ItemDocNumOriginal = d.Item("Document Number Original").ToString

                        ' A non-empty but non-numeric Quantity makes Convert.ToDecimal throw, and
                        ' the whole call fails through the Catch.
                        If String.IsNullOrEmpty(d.Item("Quantity").ToString) = False Then
                            decItemQuantity = Convert.ToDecimal(d.Item("Quantity"))

                            ' Zero or negative quantities become 1, so a Quantity of -2 is stored
                            ' as 1.
                            If decItemQuantity <= 0 Then
                                decItemQuantity = 1
                            End If
                        End If

                        ' The unit price is stored on the line but never used to work out amounts.
                        ' With quantity 3, unit price 10 and Amount 25, the line total is still
                        ' 25.
                        If String.IsNullOrEmpty(d.Item("Unit Price").ToString) = False Then
                            decItemUnitPrice = Convert.ToDecimal(d.Item("Unit Price"))
                        End If

                        ' The discount is recorded on the line and summed on the header, but never
                        ' subtracted from the Amount.
                        If String.IsNullOrEmpty(d.Item("Discount").ToString) = False Then
                            decItemDiscountAmount = Convert.ToDecimal(d.Item("Discount"))
                        End If

                        If rowCount = 0 Then
                            strItemIsGSTInclusive = "N"
                        Else
                            strItemIsGSTInclusive = "Y"
                        End If

                        ' Tax is taken as given from TaxAmt and not worked out from a rate, since
                        ' the GST percent stays 0.
                        If String.IsNullOrEmpty(d.Item("TaxAmt").ToString) = False Then
                            ItemTaxAmount = Convert.ToDecimal(d.Item("TaxAmt"))
                        End If

                        ' Amount is the sole source of both the gross total and the line total.
                        If String.IsNullOrEmpty(d.Item("Amount").ToString) = False Then
                            ItemTotalPrice = Convert.ToDecimal(d.Item("Amount"))
                        End If

                        ' Each finished line is appended to the current header's list at the end
                        ' of this block.
                        With newAcSupCreditNoteD

                            Dim myAcSupCreditNoteD As New AcSupCreditNoteD
                            With myAcSupCreditNoteD

                                ' Each line gets a fresh GUID as its key, so re-running the import
                                ' never reuses line IDs.
                                .AcSupCreditNoteDID = Guid.NewGuid.ToString
                                ' Links the line to its header through the imported document
                                ' number.
                                .AcSupCreditNoteMID = newAcSupCreditNoteM.AcSupCreditNoteMID
                                ' The display order simply follows the order of rows in the detail
                                ' table.
                                .ItemNo = ItemNo
                                .ItemDisplaySeq = ItemNo
                                .AcCompanyID = AcCompanyID
                                .AcStockID = strAcStockID
                                .AcStockUOMID = strAcStockUOMID
                                .ItemUnitPrice = decItemUnitPrice
                                .ItemQuantity = decItemQuantity
                                ' Rounded to two decimals with ties away from zero, so an Amount
                                ' of 10.005 becomes 10.01 and -10.005 becomes -10.01.
                                .ItemGrossTotal = Math.Round(ItemTotalPrice, 2, System.MidpointRounding.AwayFromZero)
                                .ItemDiscountType = CStr(decItemDiscountAmount).ToString
                                .ItemDiscountAmount = decItemDiscountAmount
                                .ItemTaxInput = String.Empty
                                .ItemTaxAmount = ItemTaxAmount
                                ' Set to the same rounded Amount as the gross total, because no
                                ' discount is taken off.
                                .ItemTotalPrice = Math.Round(ItemTotalPrice, 2, System.MidpointRounding.AwayFromZero)

                                ' Each line uses the header's rate, so every local amount below is
                                ' a foreign amount times that one rate.
                                .ItemCurrencyRate = decCurrencyRate

                                ' Each local amount is rounded on its own. For example, with rate
                                ' 4.2, a total of 100.00 gives 420.00 and a tax of 6.00 gives
                                ' 25.20.
                                .ItemLocalGrossTotal = Math.Round(.ItemGrossTotal * .ItemCurrencyRate, 2, System.MidpointRounding.AwayFromZero)
                                .ItemLocalDiscountAmount = Math.Round(.ItemDiscountAmount * .ItemCurrencyRate, 2, System.MidpointRounding.AwayFromZero)
                                .ItemLocalTaxAmount = Math.Round(.ItemTaxAmount * .ItemCurrencyRate, 2, System.MidpointRounding.AwayFromZero)
                                .ItemLocalTotalPrice = Math.Round(.ItemTotalPrice * .ItemCurrencyRate, 2, System.MidpointRounding.AwayFromZero)

                                .ItemRemark1 = strItemDescription
                                .ItemRemark2 = String.Empty
                                .MatchIsActive = "N"
                                .MatchType = String.Empty
                                .MatchDocumentNo = ItemDocNumOriginal
                                .MatchItemNo = 0
                                .SupplierSKU = String.Empty
                                .CreateBy = strProcessName
                                .CreateDate = dtCurrentDateTime
                                .EditBy = strProcessName
                                .EditDate = dtCurrentDateTime
                                .Stamp = 0
                                ' The line location comes from the company setting, while the
                                ' header location is the file's Location ID, so the two can
                                ' differ.
                                .AcLocationID = supplierCompanySetting.AcLocationID
                                .AcTaxID = String.Empty
                                .ItemIsGSTInclusive = strItemIsGSTInclusive
                                .ItemIsCapitalGoods = "N"
                                .ItemGSTPercent = 0
                                ' With a GST percent of 0, the input, with-GST and without-GST
                                ' unit prices all equal the unit price.
                                .ItemUnitPriceInput = .ItemUnitPrice
                                .ItemUnitPriceWithGST = .ItemUnitPrice
                                .ItemUnitPriceWithoutGST = .ItemUnitPrice
                                .ItemGrossTotalWithGST = .ItemGrossTotal
                                .ItemGrossTotalWithoutGST = .ItemGrossTotal
                                .ItemDiscountAmountWithGST = .ItemDiscountAmount
                                .ItemDiscountAmountWithoutGST = .ItemDiscountAmount
                                ' Tax is added on top of the Amount. For a total of 100.00 and tax
                                ' 6.00 this gives 106.00, and that value is what the header net
                                ' amount sums.
                                .ItemTotalPriceWithGST = Math.Round(.ItemTotalPrice + ItemTaxAmount, 2, System.MidpointRounding.AwayFromZero)
                                .ItemTotalPriceWithoutGST = .ItemTotalPrice
                                .ItemGSTAmount = ItemTaxAmount
                                ' Rounded apart from ItemLocalTaxAmount but from the same inputs,
                                ' so the two local tax fields always hold equal values.
                                .ItemLocalGSTAmount = Math.Round(ItemTaxAmount * .ItemCurrencyRate, 2, System.MidpointRounding.AwayFromZero)
                                .ItemLocalGrossTotalWithGST = Math.Round(.ItemGrossTotalWithGST * .ItemCurrencyRate, 2, System.MidpointRounding.AwayFromZero)
                                .ItemLocalGrossTotalWithoutGST = Math.Round(.ItemGrossTotalWithoutGST * .ItemCurrencyRate, 2, System.MidpointRounding.AwayFromZero)
                                .ItemLocalDiscountAmountWithGST = Math.Round(.ItemDiscountAmountWithGST * .ItemCurrencyRate, 2, System.MidpointRounding.AwayFromZero)
                                .ItemLocalDiscountAmountWithoutGST = Math.Round(.ItemDiscountAmountWithoutGST * .ItemCurrencyRate, 2, System.MidpointRounding.AwayFromZero)
                                .ItemLocalTotalPriceWithGST = Math.Round(.ItemTotalPriceWithGST * .ItemCurrencyRate, 2, System.MidpointRounding.AwayFromZero)
                                .ItemLocalTotalPriceWithoutGST = Math.Round(.ItemTotalPriceWithoutGST * .ItemCurrencyRate, 2, System.MidpointRounding.AwayFromZero)
                                ' Line posting accounts, department and job are all taken from the
                                ' company setting.
                                .AccountNoItem = supplierCompanySetting.AccountNoSales
                                .AccountNoGST = supplierCompanySetting.AccountNoGSTOutputControl
                                .AcAccountDepartmentID = supplierCompanySetting.AcAccountDepartmentID
                                .AcAccountJobID = supplierCompanySetting.AcAccountJobID
                                .ItemGSTAdjustmentAmount = 0
                                .ItemGSTSystemAmount = 0
                                .ItemLocalGSTAdjustmentAmount = 0
                                .ItemLocalGSTSystemAmount = 0
                                .AccountNoDeferredGST = supplierCompanySetting.AccountNoDeferredGSTInput
                                .AcTariffID = String.Empty
                                .StockBarcode = String.Empty

                                .ItemRemark3 = String.Empty

                                ' The file's classification value is used without checking.
                                .AcEInvoiceItemClassificationID = ItemClassification
                                ' The e-invoice description is capped at 300 characters; longer
                                ' remarks keep their first 300 characters.
                                If .ItemRemark1.Length <= 300 Then
                                    .EInvoiceItemDescription = .ItemRemark1
                                Else
                                    .EInvoiceItemDescription = .ItemRemark1.Substring(0, 300)
                                End If
                                ' The e-invoice unit price, subtotal and total excluding tax are
                                ' the without-GST values, which equal the plain values here.
                                .EInvoiceItemUnitPrice = .ItemUnitPriceWithoutGST
                                .AcEInvoiceItemTaxTypeID = ItemTaxTypeID
                                .EInvoiceItemTaxRate = .ItemGSTPercent
                                .EInvoiceItemTaxAmount = .ItemGSTAmount
                                .EInvoiceItemTaxExemptionDetails = String.Empty
                                .EInvoiceItemAmountExemptedFromTax = 0
                                .EInvoiceItemSubTotal = .ItemGrossTotalWithoutGST
                                .EInvoiceItemTotalExcludingTax = .ItemTotalPriceWithoutGST
                                .EInvoiceItemQuantity = .ItemQuantity
                                ' The e-invoice unit of measure is capped at five characters, so a
                                ' UOM ID of PIECES becomes PIECE.
                                If .AcStockUOMID.Length <= 5 Then
                                    .EInvoiceItemMeasurement = .AcStockUOMID
                                Else
                                    .EInvoiceItemMeasurement = .AcStockUOMID.Substring(0, 5)
                                End If
                                .EInvoiceItemDiscountRate = 0
                                ' The line discount is reported as an amount, with the rate left
                                ' at 0.
                                .EInvoiceItemDiscountAmount = .ItemDiscountAmount
                                .EInvoiceItemFeeChargeRate = 0
                                .EInvoiceItemFeeChargeAmount = 0
                                .EInvoiceItemProductTariffCode = String.Empty
                                .AcEInvoiceItemOriginCountryID = String.Empty

                                ' Item Level Advance Cost
                                .ItemAdvanceCostAmount = 0
                                .ItemLocalAdvanceCostAmount = 0

                            End With

                            ' Adds the line to the list that the header totals below are summed
                            ' from.
                            .Add(myAcSupCreditNoteD)

                        End With

                    Next

                    ' Updating Header Calculation


                    .DocumentItemGrossTotal = newAcSupCreditNoteD.Sum(Function(x) x.ItemGrossTotal)
                    ' Header totals are plain sums over this header's lines. For lines of 100.00
                    ' with tax 6.00 and 50.00 with no tax, the gross total is 150.00 and the tax
                    ' total is 6.00.
                    .DocumentItemDiscountTotal = newAcSupCreditNoteD.Sum(Function(x) x.ItemDiscountAmount)
                    .DocumentItemTaxTotal = newAcSupCreditNoteD.Sum(Function(x) x.ItemTaxAmount)
                    .DocumentItemTotalPrice = newAcSupCreditNoteD.Sum(Function(x) x.ItemTotalPrice)

                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0
                    ' The net amount sums the with-tax line totals, 156.00 in the example above.
                    ' With no document discount or cent balance, the final amount is set equal to
                    ' it.
                    .DocumentNetAmount = newAcSupCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentCentBalance = 0
                    .DocumentFinalAmount = .DocumentNetAmount
                    .DocumentLocalItemTaxTotal = newAcSupCreditNoteD.Sum(Function(x) x.ItemLocalTaxAmount)
                    .DocumentLocalItemTotalPrice = newAcSupCreditNoteD.Sum(Function(x) x.ItemLocalTotalPrice)
                    .DocumentLocalDiscountAmount = 0
                    ' The local net amount is a sum of amounts already rounded per line, so it can
                    ' differ by a cent from the foreign net amount times the rate rounded once.
                    .DocumentLocalNetAmount = newAcSupCreditNoteD.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                    .DocumentLocalCentBalance = 0
                    .DocumentLocalFinalAmount = .DocumentLocalNetAmount
                    .DocumentItemAppliedAmount = .DocumentItemAppliedAmount
                    .DocumentUnappliedAmount = .DocumentUnappliedAmount

                    '------Tax--------
                    .DocumentItemGrossTotalWithGST = newAcSupCreditNoteD.Sum(Function(x) x.ItemGrossTotalWithGST)
                    ' The with-GST and without-GST totals are summed from the line fields of the
                    ' same name, so each header figure matches its lines exactly.
                    .DocumentItemGrossTotalWithoutGST = newAcSupCreditNoteD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                    .DocumentItemDiscountAmountWithGST = newAcSupCreditNoteD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                    .DocumentItemDiscountAmountWithoutGST = newAcSupCreditNoteD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                    .DocumentItemTotalPriceWithGST = newAcSupCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentItemTotalPriceWithoutGST = newAcSupCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                    .DocumentItemGSTAmount = newAcSupCreditNoteD.Sum(Function(x) x.ItemGSTAmount)
                    .DocumentItemLocalGSTAmount = newAcSupCreditNoteD.Sum(Function(x) x.ItemLocalGSTAmount)
                    .DocumentLocalItemGrossTotal = newAcSupCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotal)
                    .DocumentLocalItemGrossTotalWithGST = newAcSupCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                    .DocumentLocalItemGrossTotalWithoutGST = newAcSupCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                    .DocumentLocalItemDiscountTotalWithGST = newAcSupCreditNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                    .DocumentLocalItemDiscountTotalWithoutGST = newAcSupCreditNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)
                    ' The adjustment and system GST amounts are 0 on each line, so these sums are
                    ' always 0.
                    .DocumentItemGSTAdjustmentAmount = newAcSupCreditNoteD.Sum(Function(x) x.ItemGSTAdjustmentAmount)
                    .DocumentItemLocalGSTAdjustmentAmount = newAcSupCreditNoteD.Sum(Function(x) x.ItemLocalGSTAdjustmentAmount)
                    .DocumentItemGSTSystemAmount = newAcSupCreditNoteD.Sum(Function(x) x.ItemGSTSystemAmount)
                    .DocumentItemLocalGSTSystemAmount = newAcSupCreditNoteD.Sum(Function(x) x.ItemLocalGSTSystemAmount)

                    '------Tax--------
                    .DocumentDiscountGSTPercent = 0
                    ' The document-level discount, its GST and the exchange gain and loss amounts
                    ' are reset to zero. All discount and tax amounts sit at line level.
                    .DocumentDiscountGSTAmount = 0
                    .DocumentLocalDiscountGSTAmount = 0
                    .DocumentDiscountAmountWithGST = 0
                    .DocumentDiscountAmountWithoutGST = 0
                    .DocumentLocalDiscountAmountWithGST = 0
                    .DocumentLocalDiscountAmountWithoutGST = 0
                    .DocumentTotalGSTAmount = 0
                    .DocumentTotalLocalGSTAmount = 0
                    .DocumentItemCurrencyAppliedAmount = 0
                    .DocumentUnappliedCurrencyAmount = 0
                    .DocumentItemExchangeGainAmount = 0
                    .DocumentItemExchangeLossAmount = 0
                    .DocumentItemExchangeGainLossAmount = 0

                    'EInvoice
                    .EInvoiceDocumentTaxAmountPerTaxType = 0
                    ' The per-tax-type amounts and exemption stay zero or empty; only the overall
                    ' e-invoice totals below carry amounts.
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    .EInvoiceDocumentTaxExemptionDetails = String.Empty
                    .EInvoiceDocumentAmountExemptedFromTax = 0

                    ' The e-invoice discount is the sum of the line discounts, even though they
                    ' were never subtracted from the totals.
                    .EInvoiceTotalDiscountValue = .DocumentItemDiscountAmountWithoutGST
                    .EInvoiceTotalFeeChargeAmount = 0
                    .EInvoiceRoundingAmount = 0
                    ' The e-invoice tax equals the summed line GST, which is the summed TaxAmt
                    ' values.
                    .EInvoiceTotalTaxAmount = .DocumentItemGSTAmount

                    ' In the example above, both the net and the excluding-tax totals come to
                    ' 150.00, since the document discount is 0.
                    .EInvoiceTotalNetAmount = .DocumentItemTotalPriceWithoutGST
                    .EInvoiceTotalExcludingTax = .DocumentItemTotalPriceWithoutGST - .DocumentDiscountAmount
                    ' Adds the line GST back: 150.00 plus 6.00 gives 156.00, the same as the
                    ' payable amount set below.
                    .EInvoiceTotalIncludingTax = .EInvoiceTotalExcludingTax + .DocumentItemGSTAmount
                    ' Payable equals the header's final amount, the sum of the with-tax line
                    ' totals.
                    .EInvoiceTotalPayableAmount = .DocumentFinalAmount

                    ' The lines set advance cost to 0, so these header sums are 0 too.
                    .DocumentItemAdvanceCostAmount = newAcSupCreditNoteD.Sum(Function(x) x.ItemAdvanceCostAmount)
                    .DocumentItemLocalAdvanceCostAmount = newAcSupCreditNoteD.Sum(Function(x) x.ItemLocalAdvanceCostAmount)
                End With

                ' Hands the built header and lines to the caller. A later header row replaces them
                ' on its own pass.
                paramAcSupCreditNoteM = newAcSupCreditNoteM
                paramAcSupCreditNoteD = newAcSupCreditNoteD

            Next

            ' Reached only when every header row has passed the rate check and no conversion or
            ' lookup has thrown.
            result = True
        Catch ex As Exception
            ' Any failure, such as a bad date, a non-numeric number or a missing column, is caught
            ' here. Whatever was assigned to the ByRef outputs before the failure stays there.
            paramError = ex.Message
            result = False
        End Try

        ' False means either an exception, reported in paramError, or a zero currency rate,
        ' reported in ErrorMsg and isHasError.
        Return result
    End Function

End Class
