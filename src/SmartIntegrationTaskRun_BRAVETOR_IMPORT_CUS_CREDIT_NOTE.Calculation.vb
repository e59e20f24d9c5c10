' Builds one customer credit note, with its header and lines, from an imported header table and
' detail table. It fills accounting amounts in both document and local currency, plus the
' e-invoice fields that the header and lines carry. Each header row is checked for a non-zero
' currency rate, filled from the customer record and the company settings, and then given every
' detail row as a line. Line amounts are rounded to two places and summed into the header totals.
' Results leave through ByRef parameters, and failures are reported through the class fields
' isHasError and ErrorMsg as well as the error text parameter. The method reads AcCompanyID and
' myConnection from the surrounding class, so both must be ready before the call.
Imports System.IO
Imports CsvHelper
Imports System.Data.SqlClient
Imports System.Globalization
Imports Newtonsoft.Json
Imports SmartAccLibrary
Imports ValbeRo.EldeNix.DynaMod.Models
Imports System.Net.Http

Partial Public Class SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUS_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase


    ''' <summary>
    ''' Returns True only when every header row is processed without an exception. The two ByRef
    ''' outputs are overwritten at the end of each header row, so with several header rows the
    ''' caller receives the document built from the last one. With no header rows the method returns
    ''' True and leaves the outputs as they came in. A zero currency rate returns False through Exit
    ''' Function without touching paramError, whereas a caught exception does set paramError.
    ''' </summary>
    Private Function DoCalculate(ByVal paramCusCreditNoteM As DataTable,
                                            ByVal paramCusCreditNoteD As DataTable,
                                ByRef paramAcCusCreditNoteM As AcCusCreditNoteM,
                                ByRef paramAcCusCreditNoteD As List(Of AcCusCreditNoteD),
                                ByVal paramCompanySetting As SmartCompanySystemSetting, ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                                ByRef paramError As String) As Boolean
        ' Stays False unless the loop completes; the Catch resets it as well, so the line after
        ' the loop is the only path to True.
        Dim bRet As Boolean = False
        Try
            Dim vApplyUser As String = "SMART"
            ' Taken once per call, so every header and line created in one run shares the same
            ' CreateDate and EditDate, all stamped with the fixed user above as both creator and
            ' editor.
            Dim vApplyDate As DateTime = Now
            Dim format1 As String = "d/M/yyyy"
            Dim format2 As String = "d/MM/yyyy"
            Dim format3 As String = "dd/M/yyyy"
            Dim format4 As String = "dd/MM/yyyy"
            ' Day always comes before month, and either may be written with or without a leading
            ' zero, with a four-digit year; a day of 5 and a month of 3 may appear as 5/3, 05/3,
            ' 5/03 or 05/03. A two-digit year matches none of the patterns.
            Dim dateFormats As String() = {format1, format2, format3, format4}
            ' Each header row yields a complete document. The detail loop below adds every row of
            ' paramCusCreditNoteD to that document, with no match on document number.
            For Each drM As DataRow In paramCusCreditNoteM.Rows
                ' Copied from the class field so that the header and each line carry the same
                ' company ID.
                Dim vAcCompanyID As String = AcCompanyID
                ' Column names are fixed. A missing column makes the DataRow indexer throw
                ' ArgumentException, which is not one of the types the Catch flags through
                ' isHasError, so only paramError carries that message.
                Dim vDocumentNumber As String = drM("Document Number").ToString
                ' Invariant culture makes the separator a literal slash whatever the machine's
                ' regional settings. A value matching none of the formats throws FormatException,
                ' which the Catch turns into a failed document, so the file goes to Error.
                Dim vDocumentDate As Date = Date.ParseExact(drM("Document Date").ToString.Trim, dateFormats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AllowWhiteSpaces)
                ' ToString turns a DBNull cell into an empty string, so a blank cell becomes an
                ' empty ID rather than Nothing.
                Dim vAcLocationID As String = drM("Location ID").ToString
                Dim vAcCustomerID As String = drM("Customer ID").ToString
                Dim vSalesmanID As String = drM("Salesman ID").ToString
                Dim vAcTermID As String = drM("TERMS").ToString
                Dim vRefDocumentNo As String = drM("Document Reference").ToString
                Dim vDocumentRemark As String = drM("Document Remark").ToString
                ' Not stored on the header; it is written to each line's MatchDocumentNo further
                ' down.
                Dim vDocumentNumberOriginal As String = drM("Document Number Original").ToString
                ' Kept as text and converted twice below, once as Double for the zero check and
                ' once as Decimal for the stored rate; both conversions follow the current
                ' culture.
                Dim vCurrencyRate As String = drM("Currency Rate").ToString

                ' Set by the helper through its ByRef argument when the detail rows do not share
                ' one tax type.
                Dim hasMultipleItemTaxTypeID As Boolean = False
                ' Computed over the whole detail table before any line is built, and stored on the
                ' header as the document-level tax type. A mix of types only produces the log
                ' entry below, and the document still proceeds.
                Dim vDocumentItemTaxTypeID As String = SmartIntegrationLib.GetDocumentEInvoiceItemTaxTypeID(paramCusCreditNoteD, "Tax Type ID", hasMultipleItemTaxTypeID)
                If hasMultipleItemTaxTypeID Then
                    DoAddLog($"Document {vDocumentNumber} has more than one {"Tax Type ID"}. Document level Tax Type set to {vDocumentItemTaxTypeID} from the first line.")
                End If

                ' A rate such as "0" or "0.00" stops the whole call here, before any output is
                ' assigned for this row. An empty or non-numeric rate instead makes CDbl throw
                ' InvalidCastException, which the Catch also flags.
                If CDbl(vCurrencyRate) = 0 Then
                    ' isHasError and ErrorMsg are class fields, so this failure remains visible
                    ' after the call returns; paramError stays as it was passed in on this path.
                    isHasError = True
                    ErrorMsg = "Currency Rate cannot be 0. Import failed."
                    ' Exit Function returns the function's implicit value, which is False because
                    ' nothing assigns to the function name. Outputs from an earlier header row, if
                    ' any, remain in the ByRef parameters.
                    Exit Function
                Else
                ' This Decimal becomes every line's ItemCurrencyRate and the multiplier for all
                ' local-currency amounts below.
                Dim nCurrencyRateDecimal As Decimal = Convert.ToDecimal(vCurrencyRate)
                ' The header and the line list are created fresh for each header row, so nothing
                ' carries over between rows except the ByRef outputs.
                Dim drCusCreditNote As New ValbeRo.EldeNix.DynaMod.Models.AcCusCreditNoteM
                Dim drCusCreditNoteD As New List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusCreditNoteD)

                Dim oCompanySetting As SmartCompanySystemSetting = paramCompanySetting
                Dim oEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                ' Loads the customer through the class connection. Currency, ship-to details and
                ' the buyer's e-invoice registration all come from this record, not from the file.
                Dim oCustomer As New ValbeRo.EldeNix.DynaMod.Models.AcCustomer(vAcCustomerID, myConnection)

                ' The imported document number becomes the credit note key; further down it is
                ' also used as the e-invoice document number and as each line's parent key.
                drCusCreditNote.AcCusCreditNoteMID = vDocumentNumber
                drCusCreditNote.AcCustomerID = vAcCustomerID
                drCusCreditNote.AcLocationID = vAcLocationID
                drCusCreditNote.DocumentDate = vDocumentDate
                drCusCreditNote.AcTermID = vAcTermID
                drCusCreditNote.AcSalesmanID = vSalesmanID
                ' Totals start at zero and are replaced with line sums after the detail loop; only
                ' the fields reassigned there change.
                drCusCreditNote.DocumentItemGrossTotal = 0
                drCusCreditNote.DocumentItemDiscountTotal = 0
                drCusCreditNote.DocumentItemTotalPrice = 0
                drCusCreditNote.DocumentDiscountType = String.Empty
                drCusCreditNote.DocumentDiscountAmount = 0
                drCusCreditNote.DocumentNetAmount = 0
                drCusCreditNote.DocumentCentBalance = 0
                drCusCreditNote.DocumentFinalAmount = 0
                ' The document currency comes from the customer, while the rate comes from the
                ' file, so the two are not checked against each other.
                drCusCreditNote.AcCurrencyID = oCustomer.AcCurrencyID
                drCusCreditNote.CurrencyRate = nCurrencyRateDecimal
                drCusCreditNote.DocumentLocalItemTotalPrice = 0
                drCusCreditNote.DocumentLocalDiscountAmount = 0
                drCusCreditNote.DocumentLocalNetAmount = 0
                drCusCreditNote.DocumentLocalCentBalance = 0
                drCusCreditNote.DocumentLocalFinalAmount = 0
                drCusCreditNote.RefDocumentNo = vRefDocumentNo
                drCusCreditNote.DocumentRemark = vDocumentRemark
                drCusCreditNote.ExtraRemark1 = String.Empty
                drCusCreditNote.ExtraRemark2 = String.Empty
                drCusCreditNote.ExtraRemark3 = String.Empty
                drCusCreditNote.ExtraRemark4 = String.Empty
                drCusCreditNote.DocumentNote = String.Empty
                drCusCreditNote.IsCancel = "N"
                drCusCreditNote.DocumentYourReference = String.Empty
                drCusCreditNote.ShipToRemark = String.Empty
                drCusCreditNote.ShipToShipVia = String.Empty
                drCusCreditNote.ShipToAddress1 = oCustomer.ShipToAddress1
                drCusCreditNote.ShipToAddress2 = oCustomer.ShipToAddress2
                drCusCreditNote.ShipToAddress3 = oCustomer.ShipToAddress3
                drCusCreditNote.ShipToAddress4 = oCustomer.ShipToAddress4
                drCusCreditNote.ShipToPhone1 = oCustomer.ShipToPhone1
                drCusCreditNote.ShipToPhone2 = oCustomer.ShipToPhone2
                drCusCreditNote.ShipToFax = oCustomer.ShipToFax
                drCusCreditNote.ShipToContact1 = oCustomer.ShipToContact1
                drCusCreditNote.ShipToContact2 = oCustomer.ShipToContact2
                drCusCreditNote.ShipToAttention = oCustomer.ShipToAttention
                drCusCreditNote.CreateBy = vApplyUser
                drCusCreditNote.CreateDate = vApplyDate
                drCusCreditNote.EditBy = vApplyUser
                drCusCreditNote.EditDate = vApplyDate
                drCusCreditNote.Stamp = 0
                drCusCreditNote.AcCountryID = String.Empty
                drCusCreditNote.AcCompanyID = vAcCompanyID
                ' GST, SVT and SLT are all switched off at document level. Even so, the lines
                ' below still add the file's tax amount into their WithGST total price.
                drCusCreditNote.IsEnableGST = "N"
                drCusCreditNote.DocumentItemGrossTotalWithGST = 0
                drCusCreditNote.DocumentItemGrossTotalWithoutGST = 0
                drCusCreditNote.DocumentItemDiscountAmountWithGST = 0
                drCusCreditNote.DocumentItemDiscountAmountWithoutGST = 0
                drCusCreditNote.DocumentItemTotalPriceWithGST = 0
                drCusCreditNote.DocumentItemTotalPriceWithoutGST = 0
                drCusCreditNote.DocumentItemGSTAmount = 0
                drCusCreditNote.DocumentItemLocalGSTAmount = 0
                drCusCreditNote.DocumentLocalItemGrossTotal = 0
                drCusCreditNote.DocumentLocalItemGrossTotalWithGST = 0
                drCusCreditNote.DocumentLocalItemGrossTotalWithoutGST = 0
                drCusCreditNote.DocumentLocalItemDiscountTotalWithGST = 0
                drCusCreditNote.DocumentLocalItemDiscountTotalWithoutGST = 0
                ' Posting accounts, department and job come from the company settings. Each line
                ' reuses the same department and job but has its own sales and output-tax
                ' accounts.
                drCusCreditNote.AccountNoTrade = oCompanySetting.AccountNoTradeDebtorControl
                drCusCreditNote.AcAccountDepartmentID = oCompanySetting.AcAccountDepartmentID
                drCusCreditNote.AcAccountJobID = oCompanySetting.AcAccountJobID
                drCusCreditNote.AccountNoDiscount = oCompanySetting.AccountNoSalesDiscount
                drCusCreditNote.AccountNoTax = oCompanySetting.AccountNoSalesTax
                ' Cent rounding is off, which matches the zero cent balances set after the line
                ' totals.
                drCusCreditNote.IsRoundCent = "N"
                drCusCreditNote.ExportDeclarationNumber = String.Empty

                drCusCreditNote.IsEnableSVT = "N"
                drCusCreditNote.IsEnableSLT = "N"
                drCusCreditNote.SSTExemptionCertNumber = String.Empty
                drCusCreditNote.AcShippingMethodID = String.Empty

                ' E-invoicing is decided per document from its parsed date, so two header rows in
                ' one file could end up with different flags.
                If oCompanySetting.IsEInvoiceMYSEffective(vDocumentDate) Then
                    drCusCreditNote.IsEnableEInvoiceMYS = "Y"
                Else
                    drCusCreditNote.IsEnableEInvoiceMYS = "N"
                End If

                ' New documents enter the e-invoice flow as ready to submit. All status,
                ' submission, validation, cancellation and process fields below start as empty,
                ' "N", zero or Nothing.
                drCusCreditNote.AcEInvoiceDocumentFlowID = "Ready to Submit"
                drCusCreditNote.AcEInvoiceDocumentStatusID = String.Empty
                drCusCreditNote.AcEInvoiceDocumentOverallStatusID = String.Empty
                drCusCreditNote.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                drCusCreditNote.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                drCusCreditNote.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                drCusCreditNote.EInvoiceEligibleSubmitDateFrom = Nothing
                drCusCreditNote.EInvoiceEligibleSubmitDateTo = Nothing
                drCusCreditNote.EInvoiceEligibleScheduledSubmitDate = Nothing
                drCusCreditNote.EInvoiceEligibleRequestRejectDateFrom = Nothing
                drCusCreditNote.EInvoiceEligibleRequestRejectDateTo = Nothing
                drCusCreditNote.EInvoiceEligibleCancelDateFrom = Nothing
                drCusCreditNote.EInvoiceEligibleCancelDateTo = Nothing
                drCusCreditNote.IsConsolidatedEInvoice = "N"
                drCusCreditNote.EInvoiceDocumentNumber_Consolidated = Nothing

                ' Supplier registration details come from the company settings, and buyer details
                ' come from the customer record loaded above.
                drCusCreditNote.EInvoiceRegName_Supplier = oCompanySetting.EInvoiceRegName
                drCusCreditNote.EInvoiceRegName_Buyer = oCustomer.EInvoiceRegName
                drCusCreditNote.EInvoiceRegTIN_Supplier = oCompanySetting.EInvoiceRegTIN
                drCusCreditNote.EInvoiceRegNumber_Supplier = oCompanySetting.EInvoiceRegNumber
                drCusCreditNote.EInvoiceSupplierIsMalaysian = oCompanySetting.EInvoiceIsMalaysian
                drCusCreditNote.EInvoiceSupplierRegType = oCompanySetting.EInvoiceRegType

                drCusCreditNote.EInvoiceSupplierRegNumber_NRIC = oCompanySetting.EInvoiceRegNumber_NRIC
                drCusCreditNote.EInvoiceSupplierRegNumber_PASSPORT = oCompanySetting.EInvoiceRegNumber_PASSPORT
                drCusCreditNote.EInvoiceSupplierRegNumber_BRN = oCompanySetting.EInvoiceRegNumber_BRN
                drCusCreditNote.EInvoiceSupplierRegNumber_ARMY = oCompanySetting.EInvoiceRegNumber_ARMY

                ' An empty or Nothing SST number is stored as "NA" rather than left blank. The
                ' supplier's tourism tax number and the buyer's SST number follow the same rule.
                If Not String.IsNullOrEmpty(oCompanySetting.EInvoiceRegSSTNumber) Then
                    drCusCreditNote.EInvoiceRegSSTNumber_Supplier = oCompanySetting.EInvoiceRegSSTNumber
                Else
                    drCusCreditNote.EInvoiceRegSSTNumber_Supplier = "NA"
                End If

                If Not String.IsNullOrEmpty(oCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                    drCusCreditNote.EInvoiceRegTourismTaxRegNumber_Supplier = oCompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    drCusCreditNote.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If

                drCusCreditNote.EInvoiceRegEmail_Supplier = oCompanySetting.EInvoiceRegEmail

                drCusCreditNote.AcEInvoiceSupplierMSICID_Supplier = oCompanySetting.AcEInvoiceSupplierMSICID

                drCusCreditNote.EInvoiceRegBusinessActivityDescription_Supplier = oCompanySetting.EInvoiceRegBusinessActivityDescription

                drCusCreditNote.EInvoiceRegTIN_Buyer = oCustomer.EInvoiceRegTIN
                drCusCreditNote.EInvoiceRegNumber_Buyer = oCustomer.EInvoiceRegNumber
                drCusCreditNote.EInvoiceBuyerIsMalaysian = oCustomer.EInvoiceIsMalaysian
                drCusCreditNote.EInvoiceBuyerRegType = oCustomer.EInvoiceRegType

                drCusCreditNote.EInvoiceBuyerRegNumber_NRIC = oCustomer.EInvoiceRegNumber_NRIC
                drCusCreditNote.EInvoiceBuyerRegNumber_PASSPORT = oCustomer.EInvoiceRegNumber_PASSPORT
                drCusCreditNote.EInvoiceBuyerRegNumber_BRN = oCustomer.EInvoiceRegNumber_BRN
                drCusCreditNote.EInvoiceBuyerRegNumber_ARMY = oCustomer.EInvoiceRegNumber_ARMY

                If Not String.IsNullOrEmpty(oCustomer.EInvoiceRegSSTNumber) Then
                    drCusCreditNote.EInvoiceRegSSTNumber_Buyer = oCustomer.EInvoiceRegSSTNumber
                Else
                    drCusCreditNote.EInvoiceRegSSTNumber_Buyer = "NA"
                End If

                drCusCreditNote.EInvoiceRegEmail_Buyer = oCustomer.EInvoiceRegEmail

                drCusCreditNote.EInvoiceAddressLine0_Supplier = oCompanySetting.EInvoiceAddressLine0
                drCusCreditNote.EInvoiceAddressLine1_Supplier = oCompanySetting.EInvoiceAddressLine1
                drCusCreditNote.EInvoiceAddressLine2_Supplier = oCompanySetting.EInvoiceAddressLine2
                drCusCreditNote.EInvoiceAddressPostalZone_Supplier = oCompanySetting.EInvoiceAddressPostalZone
                drCusCreditNote.EInvoiceAddressCityName_Supplier = oCompanySetting.EInvoiceAddressCityName
                drCusCreditNote.AcEInvoiceAddressStateID_Supplier = oCompanySetting.AcEInvoiceAddressStateID
                drCusCreditNote.AcEInvoiceAddressCountryID_Supplier = oCompanySetting.AcEInvoiceAddressCountryID

                drCusCreditNote.EInvoiceAddressLine0_Buyer = oCustomer.EInvoiceAddressLine0
                drCusCreditNote.EInvoiceAddressLine1_Buyer = oCustomer.EInvoiceAddressLine1
                drCusCreditNote.EInvoiceAddressLine2_Buyer = oCustomer.EInvoiceAddressLine2
                drCusCreditNote.EInvoiceAddressPostalZone_Buyer = oCustomer.EInvoiceAddressPostalZone
                drCusCreditNote.EInvoiceAddressCityName_Buyer = oCustomer.EInvoiceAddressCityName
                drCusCreditNote.AcEInvoiceAddressStateID_Buyer = oCustomer.AcEInvoiceAddressStateID
                drCusCreditNote.AcEInvoiceAddressCountryID_Buyer = oCustomer.AcEInvoiceAddressCountryID
                drCusCreditNote.EInvoiceRegContactNumber_Supplier = oCompanySetting.EInvoiceRegContactNumber
                drCusCreditNote.EInvoiceRegContactNumber_Buyer = oCustomer.EInvoiceRegContactNumber

                ' The version comes from the API client object passed in by the caller, not from
                ' the company settings.
                drCusCreditNote.EInvoiceVersion = oEInvoiceApiClient.EInvoiceVersion

                ' The same fixed document type code is written on every record this method builds.
                drCusCreditNote.AcEInvoiceDocumentTypeID = "02"

                drCusCreditNote.EInvoiceDocumentNumber = drCusCreditNote.AcCusCreditNoteMID
                drCusCreditNote.EInvoiceValidationUUID_Original = String.Empty
                drCusCreditNote.EInvoiceCancelReason = String.Empty
                ' The e-invoice date is the day of the import, not the document date parsed from
                ' the file.
                drCusCreditNote.EInvoiceDate = Date.Now.Date
                ' Combines today's date with the current clock time, truncated to whole seconds.
                drCusCreditNote.EInvoiceDateTime = New Date(drCusCreditNote.EInvoiceDate.Value.Year, drCusCreditNote.EInvoiceDate.Value.Month, drCusCreditNote.EInvoiceDate.Value.Day, Now.Hour, Now.Minute, Now.Second)
                drCusCreditNote.EInvoiceIssuerDigitalSignature = String.Empty
                ' Uses the same currency and rate as the accounting header, so e-invoice amounts
                ' and accounting amounts share one conversion.
                drCusCreditNote.AcEInvoiceCurrencyID = oCustomer.AcCurrencyID
                drCusCreditNote.EInvoiceCurrencyRate = nCurrencyRateDecimal
                drCusCreditNote.AcEInvoiceBillingFrequencyID = String.Empty
                drCusCreditNote.EInvoiceBillingPeriodStartDate = Nothing
                drCusCreditNote.EInvoiceBillingPeriodEndDate = Nothing

                ' The single tax type chosen over all detail rows; individual lines keep their own
                ' types below.
                drCusCreditNote.AcEInvoiceItemTaxTypeID_Document = vDocumentItemTaxTypeID
                drCusCreditNote.EInvoiceDocumentTaxAmountPerTaxType = 0
                drCusCreditNote.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                ' Set to Nothing here, and then to an empty string after the line totals are
                ' computed.
                drCusCreditNote.EInvoiceDocumentTaxExemptionDetails = Nothing
                drCusCreditNote.EInvoiceDocumentAmountExemptedFromTax = 0

                ' Placeholders only; the e-invoice totals are filled from the line sums after the
                ' detail loop.
                drCusCreditNote.EInvoiceTotalExcludingTax = 0
                drCusCreditNote.EInvoiceTotalIncludingTax = 0
                drCusCreditNote.EInvoiceTotalNetAmount = 0
                drCusCreditNote.EInvoiceTotalDiscountValue = 0
                drCusCreditNote.EInvoiceTotalFeeChargeAmount = 0
                drCusCreditNote.EInvoiceTotalTaxAmount = 0
                drCusCreditNote.EInvoiceTotalPayableAmount = 0
                drCusCreditNote.EInvoiceRoundingAmount = 0

                drCusCreditNote.AcEInvoicePaymentModeID = String.Empty
                drCusCreditNote.EInvoiceSupplierBankAccountNumber = String.Empty
                drCusCreditNote.EInvoicePaymentTerms = String.Empty
                drCusCreditNote.EInvoicePrePaymentAmount = 0
                drCusCreditNote.EInvoicePrePaymentDate = Nothing
                drCusCreditNote.EInvoicePrePaymentDateTime = Nothing
                drCusCreditNote.EInvoicePrePaymentReferenceNumber = Nothing
                drCusCreditNote.EInvoiceBillReferenceNumber = Nothing

                ' The shipping recipient is marked not applicable and billing equals shipping, so
                ' the recipient fields stay blank. The recipient defaults are Malaysian with
                ' registration type BRN.
                drCusCreditNote.EInvoiceIsShippingRecipientApplicable = "N"
                drCusCreditNote.EInvoiceIsBillingSameAsShipping = "Y"
                drCusCreditNote.EInvoiceShippingRecipientName = String.Empty
                drCusCreditNote.EInvoiceShippingRecipientAddressLine0 = String.Empty
                drCusCreditNote.EInvoiceShippingRecipientAddressLine1 = String.Empty
                drCusCreditNote.EInvoiceShippingRecipientAddressLine2 = String.Empty
                drCusCreditNote.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                drCusCreditNote.EInvoiceShippingRecipientAddressCityName = String.Empty
                drCusCreditNote.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                drCusCreditNote.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                drCusCreditNote.EInvoiceShippingRecipientTIN = String.Empty
                drCusCreditNote.EInvoiceShippingRecipientRegNumber = String.Empty
                drCusCreditNote.EInvoiceShippingRecipientIsMalaysian = "Y"
                drCusCreditNote.EInvoiceShippingRecipientRegType = "BRN"
                drCusCreditNote.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                drCusCreditNote.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                drCusCreditNote.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                drCusCreditNote.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                drCusCreditNote.EInvoiceCustomsFormReferenceNumber = String.Empty
                drCusCreditNote.EInvoiceIncoterms = String.Empty
                drCusCreditNote.EInvoiceFreeTradeAgreement = String.Empty
                drCusCreditNote.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                drCusCreditNote.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                drCusCreditNote.EInvoiceAdditionalDiscountAmount = 0
                drCusCreditNote.EInvoiceAdditionalFeeAmount = 0
                drCusCreditNote.EInvoiceOtherChargesIsEnabled = "N"
                drCusCreditNote.EInvoiceOtherChargesAmount = 0
                drCusCreditNote.EInvoiceOtherChargesReason = String.Empty

                drCusCreditNote.EInvoiceSubmissionUUID = String.Empty
                drCusCreditNote.EInvoiceValidationUUID = String.Empty
                drCusCreditNote.EInvoiceValidationDateTime = Nothing
                drCusCreditNote.EInvoiceValidationDate = Nothing
                drCusCreditNote.EInvoiceValidationLink = String.Empty

                drCusCreditNote.EInvoiceSubmissionDocumentUUID = String.Empty
                drCusCreditNote.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                drCusCreditNote.EInvoiceSubmissionDocumentIsRejected = "N"
                drCusCreditNote.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                drCusCreditNote.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                drCusCreditNote.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                drCusCreditNote.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty

                drCusCreditNote.EInvoiceSubmissionRequestDate = Nothing
                drCusCreditNote.EInvoiceSubmissionRequestBy = String.Empty
                drCusCreditNote.EInvoiceSubmissionRequestBody = String.Empty
                drCusCreditNote.EInvoiceSubmissionResponseDate = Nothing
                drCusCreditNote.EInvoiceSubmissionResponseBy = String.Empty
                drCusCreditNote.EInvoiceSubmissionResponseBody = String.Empty

                drCusCreditNote.EInvoiceSubmissionResponseIsError = "N"
                drCusCreditNote.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                drCusCreditNote.EInvoiceSubmissionResponseErrorCode = String.Empty
                drCusCreditNote.EInvoiceSubmissionResponseErrorMessage = String.Empty
                drCusCreditNote.EInvoiceSubmissionResponseErrorTarget = String.Empty
                drCusCreditNote.EInvoiceSubmissionResponseErrorDetails = String.Empty

                drCusCreditNote.EInvoiceGetSubmissionRequestDate = Nothing
                drCusCreditNote.EInvoiceGetSubmissionRequestBy = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionRequestBody = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionResponseDate = Nothing
                drCusCreditNote.EInvoiceGetSubmissionResponseBy = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionResponseBody = Nothing

                drCusCreditNote.EInvoiceGetSubmissionResponseIsError = "N"
                drCusCreditNote.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionResponseErrorDetails = String.Empty

                drCusCreditNote.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentCount = 0
                drCusCreditNote.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                drCusCreditNote.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentTotal = 0
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                drCusCreditNote.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                drCusCreditNote.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty

                drCusCreditNote.EInvoiceCancelRequestDate = Nothing
                drCusCreditNote.EInvoiceCancelRequestBy = String.Empty
                drCusCreditNote.EInvoiceCancelRequestBody = String.Empty
                drCusCreditNote.EInvoiceCancelResponseDate = Nothing
                drCusCreditNote.EInvoiceCancelResponseBy = String.Empty
                drCusCreditNote.EInvoiceCancelResponseBody = String.Empty
                drCusCreditNote.EInvoiceCancelResponseIsError = "N"
                drCusCreditNote.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                drCusCreditNote.EInvoiceCancelResponseErrorCode = String.Empty
                drCusCreditNote.EInvoiceCancelResponseErrorMessage = String.Empty
                drCusCreditNote.EInvoiceCancelResponseErrorTarget = String.Empty
                drCusCreditNote.EInvoiceCancelResponseErrorDetails = String.Empty

                drCusCreditNote.EInvoiceProcessStamp = 0
                drCusCreditNote.EInvoiceProcessName = String.Empty
                drCusCreditNote.EInvoiceProcessBy = String.Empty
                drCusCreditNote.EInvoiceProcessStartDate = Nothing
                drCusCreditNote.EInvoiceProcessEndDate = Nothing
                drCusCreditNote.EInvoiceProcessLog = String.Empty
                drCusCreditNote.EInvoiceSEPSelfServiceUrl = String.Empty


                drCusCreditNote.EInvoiceMatchType = String.Empty
                drCusCreditNote.EInvoiceMatchDocumentNo = String.Empty
                drCusCreditNote.EInvoiceMatchReferenceNumber = String.Empty
                ' The line counter restarts at zero for each header row, so ItemNo and
                ' ItemDisplaySeq run 1, 2, 3 and so on within one document.
                Dim intLineCount As Integer = 0

                ' Every detail row becomes one line, in table order. An empty detail table gives a
                ' document with no lines, and every Sum below then yields zero.
                For Each drMD As DataRow In paramCusCreditNoteD.Rows
                    intLineCount = intLineCount + 1
                    ' A Stock ID of exactly "00" means no stock item and is stored as an empty ID.
                    ' Any other value, including "0" or " 00", is kept as it is.
                    Dim vStockID As String = If(drMD("Stock ID").ToString = "00", String.Empty, drMD("Stock ID").ToString)
                    Dim vAcStockUOMID As String = drMD("UOM ID").ToString
                    Dim vItemRemark1 As String = drMD("Item Remark 1").ToString

                    Dim nItemQuantity As Decimal = 0
                    Dim nItemUnitPrice As Decimal = 0
                    Dim vItemDiscountType As String = drMD("Discount").ToString
                    Dim nItemDiscountAmount As Decimal = 0
                    Dim vItemIsGSTInclusive As String = "N"
                    ' The classification text is copied unchanged to the line's e-invoice
                    ' classification.
                    Dim v_AcEInvoiceItemClassificationID As String = drMD("Classification").ToString
                    ' The tax type is read per row, so it may differ from the document-level value
                    ' computed before the loop.
                    Dim v_AcEInvoiceItemTaxTypeID As String = SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(drMD, "Tax Type ID")
                    ' The tax code is stored as given. No rate is looked up from it, and the tax
                    ' rate used below stays zero.
                    Dim vAcTaxID As String = drMD("Tax").ToString
                    Dim nTaxInclusive As Integer = 0
                    Dim nItemGSTAmount As Decimal = 0
                    Dim vItemTotalPrice As String = drMD("Amount").ToString

                    Dim nItemGrossTotal As Decimal = 0

                    ' Blank numeric cells count as zero; DBNull also gives an empty string here.
                    ' Convert.ToDecimal reads with the current culture, and text that is not a
                    ' number throws and fails the document.
                    If Not String.IsNullOrEmpty(drMD("Quantity").ToString) Then
                        nItemQuantity = Convert.ToDecimal(drMD("Quantity"))
                    End If

                    If Not String.IsNullOrEmpty(drMD("Unit Price").ToString) Then
                        nItemUnitPrice = Convert.ToDecimal(drMD("Unit Price"))
                    End If

                    If Not String.IsNullOrEmpty(drMD("Discount").ToString) Then
                        ' The Discount column feeds both the discount amount and, as the decimal's
                        ' text, the line's ItemDiscountType.
                        nItemDiscountAmount = Convert.ToDecimal(drMD("Discount"))
                    End If

                    If Not String.IsNullOrEmpty(drMD("TaxInclusive").ToString) Then
                        ' Any non-zero whole number marks the line as tax-inclusive: 1 gives "Y",
                        ' while 0 or a blank cell gives "N". The flag is only recorded and does
                        ' not change any amount below.
                        nTaxInclusive = Convert.ToInt32(drMD("TaxInclusive"))
                    End If

                    If nTaxInclusive = 0 Then
                        vItemIsGSTInclusive = "N"
                    Else
                        vItemIsGSTInclusive = "Y"
                    End If

                    If Not String.IsNullOrEmpty(drMD("TaxAmt").ToString) Then
                        ' The tax amount is taken from the file as it is, not computed from a
                        ' rate, and it is added to the total price for the WithGST figures.
                        nItemGSTAmount = Convert.ToDecimal(drMD("TaxAmt"))
                    End If

                    If Not String.IsNullOrEmpty(drMD("Amount").ToString) Then
                        ' Amount alone drives both the gross total and the total price. Quantity
                        ' and unit price are stored but feed no total.
                        nItemGrossTotal = Convert.ToDecimal(drMD("Amount"))
                    End If

                    ' Stays zero, so every WithGST figure that applies this rate equals its
                    ' WithoutGST counterpart. ItemTotalPriceWithGST is the only one that differs,
                    ' because it adds the file's tax amount.
                    Dim nItemTaxRate As Decimal = 0

                    Dim drD As New AcCusCreditNoteD()
                    ' Each line gets a fresh GUID as its key, so running the import again produces
                    ' new line IDs.
                    drD.AcCusCreditNoteDID = Guid.NewGuid().ToString()
                    drD.AcCusCreditNoteMID = drCusCreditNote.AcCusCreditNoteMID
                    drD.ItemNo = intLineCount
                    drD.ItemDisplaySeq = intLineCount
                    drD.AcCompanyID = vAcCompanyID
                    drD.AcStockID = vStockID
                    drD.AcStockUOMID = vAcStockUOMID
                    drD.ItemUnitPrice = nItemUnitPrice
                    drD.ItemQuantity = nItemQuantity
                    ' Rounded to two places with halves away from zero. For example, 10.005
                    ' becomes 10.01 and -10.005 becomes -10.01, where banker's rounding would give
                    ' 10.00.
                    drD.ItemGrossTotal = Math.Round(nItemGrossTotal, 2, MidpointRounding.AwayFromZero)
                    drD.ItemDiscountType = nItemDiscountAmount.ToString
                    drD.ItemDiscountAmount = nItemDiscountAmount
                    ' Same value as the gross total, because the discount is not subtracted.
                    ' Amount 100 with Discount 5 gives both gross total and total price of 100.
                    drD.ItemTotalPrice = Math.Round(nItemGrossTotal, 2, MidpointRounding.AwayFromZero)
                    drD.ItemCurrencyRate = nCurrencyRateDecimal
                    ' Local amounts multiply the already rounded document amount by the rate and
                    ' round again. For example, 100.01 at rate 4.5 is 450.045, which is stored as
                    ' 450.05.
                    drD.ItemLocalGrossTotal = Math.Round(drD.ItemGrossTotal * drD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    drD.ItemLocalDiscountAmount = Math.Round(drD.ItemDiscountAmount * drD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    drD.ItemLocalTotalPrice = Math.Round(drD.ItemTotalPrice * drD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    drD.ItemRemark1 = vItemRemark1
                    drD.ItemRemark2 = String.Empty
                    drD.MatchIsActive = "N"
                    drD.MatchType = String.Empty
                    ' Links every line to the header's original document number, while
                    ' MatchIsActive "N" and MatchItemNo 0 leave the match inactive at line level.
                    drD.MatchDocumentNo = vDocumentNumberOriginal
                    drD.MatchItemNo = 0
                    drD.CreateBy = vApplyUser
                    drD.CreateDate = vApplyDate
                    drD.EditBy = vApplyUser
                    drD.EditDate = vApplyDate
                    drD.Stamp = 0
                    drD.AcTaxID = vAcTaxID
                    drD.ItemIsGSTInclusive = vItemIsGSTInclusive
                    drD.ItemIsCapitalGoods = "N"
                    ' GST percent is fixed at zero; the same zero is copied to EInvoiceItemTaxRate
                    ' below.
                    drD.ItemGSTPercent = 0
                    drD.ItemUnitPriceInput = drD.ItemUnitPrice
                    ' With the zero rate this reduces to the unit price, so 12.50 stays 12.50; the
                    ' result is not rounded.
                    drD.ItemUnitPriceWithGST = drD.ItemUnitPrice + ((drD.ItemUnitPrice * nItemTaxRate) / 100)
                    drD.ItemUnitPriceWithoutGST = drD.ItemUnitPrice
                    drD.ItemGrossTotalWithGST = Math.Round(drD.ItemGrossTotal + ((drD.ItemGrossTotal * nItemTaxRate) / 100), 2, MidpointRounding.AwayFromZero)
                    drD.ItemGrossTotalWithoutGST = drD.ItemGrossTotal
                    drD.ItemDiscountAmountWithGST = Math.Round(drD.ItemDiscountAmount + ((drD.ItemDiscountAmount * nItemTaxRate) / 100), 2, MidpointRounding.AwayFromZero)
                    drD.ItemDiscountAmountWithoutGST = drD.ItemDiscountAmount
                    ' Not rounded, so it keeps whatever scale the file's tax amount has. For
                    ' example, a total price of 100.00 with TaxAmt 6.00 gives 106.00, and at rate
                    ' 4.5 the local value below is 477.00.
                    drD.ItemTotalPriceWithGST = drD.ItemTotalPrice + nItemGSTAmount
                    drD.ItemTotalPriceWithoutGST = drD.ItemTotalPrice
                    drD.ItemGSTAmount = nItemGSTAmount
                    ' Local tax is rounded on its own, separately from the local totals, so local
                    ' total plus local tax can differ by a cent from the local WithGST total. For
                    ' example, with total 0.01, tax 0.01 and rate 1.5, the local WithGST total is
                    ' 0.03 but 0.02 plus 0.02 is 0.04.
                    drD.ItemLocalGSTAmount = Math.Round(nItemGSTAmount * drD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    drD.ItemLocalGrossTotalWithGST = Math.Round(drD.ItemGrossTotalWithGST * drD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    drD.ItemLocalGrossTotalWithoutGST = Math.Round(drD.ItemGrossTotalWithoutGST * drD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    drD.ItemLocalDiscountAmountWithGST = Math.Round(drD.ItemDiscountAmountWithGST * drD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    drD.ItemLocalDiscountAmountWithoutGST = Math.Round(drD.ItemDiscountAmountWithoutGST * drD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    drD.ItemLocalTotalPriceWithGST = Math.Round(drD.ItemTotalPriceWithGST * drD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    drD.ItemLocalTotalPriceWithoutGST = Math.Round(drD.ItemTotalPriceWithoutGST * drD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    ' Each line posts to the company's sales account and GST output control
                    ' account, sharing its department and job with the header.
                    drD.AccountNoItem = oCompanySetting.AccountNoSales
                    drD.AccountNoGST = oCompanySetting.AccountNoGSTOutputControl
                    drD.AcAccountDepartmentID = oCompanySetting.AcAccountDepartmentID
                    drD.AcAccountJobID = oCompanySetting.AcAccountJobID
                    drD.AcTariffID = String.Empty
                    drD.StockBarcode = String.Empty
                    drD.ItemRemark3 = String.Empty
                    drD.AcEInvoiceItemClassificationID = v_AcEInvoiceItemClassificationID
                    ' The description is the first remark capped at 300 characters, so a
                    ' 350-character remark keeps only its first 300.
                    If drD.ItemRemark1.Length <= 300 Then
                        drD.EInvoiceItemDescription = drD.ItemRemark1
                    Else
                        drD.EInvoiceItemDescription = drD.ItemRemark1.Substring(0, 300)
                    End If

                    ' The e-invoice unit price excludes tax; with the zero rate it equals the
                    ' imported unit price.
                    drD.EInvoiceItemUnitPrice = drD.ItemUnitPriceWithoutGST
                    drD.AcEInvoiceItemTaxTypeID = v_AcEInvoiceItemTaxTypeID
                    drD.EInvoiceItemTaxRate = drD.ItemGSTPercent
                    drD.EInvoiceItemTaxAmount = drD.ItemGSTAmount
                    ' Set to empty just before the check below, so the warning fires for every
                    ' line whose tax type is "E". The line is still added.
                    drD.EInvoiceItemTaxExemptionDetails = String.Empty
                    ' E-Invoice: Item with Tax Type E (tax exempted) should have Tax Exemption Details
                    If drD.AcEInvoiceItemTaxTypeID = "E" AndAlso String.IsNullOrEmpty(drD.EInvoiceItemTaxExemptionDetails) Then
                        DoAddLog($"   WARNING: Item No {drD.ItemNo.ToString} has Tax Type {drD.AcEInvoiceItemTaxTypeID} without Details of Tax Exemption. MyInvois will reject the submission.")
                    End If
                    drD.EInvoiceItemAmountExemptedFromTax = 0
                    ' The e-invoice subtotal and total excluding tax both equal the rounded
                    ' Amount, since neither tax nor discount was applied to it.
                    drD.EInvoiceItemSubTotal = drD.ItemGrossTotalWithoutGST
                    drD.EInvoiceItemTotalExcludingTax = drD.ItemTotalPriceWithoutGST
                    drD.EInvoiceItemQuantity = drD.ItemQuantity
                    ' The unit of measure is cut to its first five characters for the e-invoice,
                    ' so "CARTON" becomes "CARTO"; the accounting UOM keeps the full value.
                    If drD.AcStockUOMID.Length <= 5 Then
                        drD.EInvoiceItemMeasurement = drD.AcStockUOMID
                    Else
                        drD.EInvoiceItemMeasurement = drD.AcStockUOMID.Substring(0, 5)
                    End If
                    ' The discount rate is zero, while the e-invoice discount amount copies the
                    ' line's discount amount unchanged.
                    drD.EInvoiceItemDiscountRate = 0
                    drD.EInvoiceItemDiscountAmount = drD.ItemDiscountAmount
                    drD.EInvoiceItemFeeChargeRate = 0
                    drD.EInvoiceItemFeeChargeAmount = 0
                    drD.EInvoiceItemProductTariffCode = String.Empty
                    drD.AcEInvoiceItemOriginCountryID = String.Empty

                    ' Lines build up in the list that becomes the ByRef line output at the end of
                    ' this header row.
                    drCusCreditNoteD.Add(drD)
                Next

                ' Header totals are plain sums of the line values. Most of those were already
                ' rounded to two places, so no further rounding is applied here.
                drCusCreditNote.DocumentItemGrossTotal = drCusCreditNoteD.Sum(Function(x) x.ItemGrossTotal)
                drCusCreditNote.DocumentItemDiscountTotal = drCusCreditNoteD.Sum(Function(x) x.ItemDiscountAmount)
                drCusCreditNote.DocumentItemTotalPrice = drCusCreditNoteD.Sum(Function(x) x.ItemTotalPrice)

                    ' The document-level discount is always empty and zero, so
                    ' EInvoiceTotalExcludingTax below subtracts nothing.
                    drCusCreditNote.DocumentDiscountType = String.Empty
                    drCusCreditNote.DocumentDiscountAmount = 0

                ' Net and final amounts include the file's tax. Lines of 106.00 and 53.00 give
                ' 159.00, and no cent adjustment is made because the cent balance is zero.
                drCusCreditNote.DocumentNetAmount = drCusCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                drCusCreditNote.DocumentCentBalance = 0
                drCusCreditNote.DocumentFinalAmount = drCusCreditNote.DocumentNetAmount

                ' The local document discount stays zero, matching the zero document discount;
                ' line-level local discounts are summed separately into the discount totals below.
                drCusCreditNote.DocumentLocalItemTotalPrice = drCusCreditNoteD.Sum(Function(x) x.ItemLocalTotalPrice)
                drCusCreditNote.DocumentLocalDiscountAmount = 0
                ' Built from the local line totals, each already rounded, so it can differ by a
                ' few cents from the net amount multiplied by the rate.
                drCusCreditNote.DocumentLocalNetAmount = drCusCreditNoteD.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                drCusCreditNote.DocumentLocalCentBalance = 0
                drCusCreditNote.DocumentLocalFinalAmount = drCusCreditNote.DocumentLocalNetAmount

                drCusCreditNote.DocumentItemGrossTotalWithGST = drCusCreditNoteD.Sum(Function(x) x.ItemGrossTotalWithGST)
                drCusCreditNote.DocumentItemGrossTotalWithoutGST = drCusCreditNoteD.Sum(Function(x) x.ItemGrossTotalWithoutGST)

                drCusCreditNote.DocumentItemDiscountAmountWithGST = drCusCreditNoteD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                drCusCreditNote.DocumentItemDiscountAmountWithoutGST = drCusCreditNoteD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                drCusCreditNote.DocumentItemTotalPriceWithGST = drCusCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                drCusCreditNote.DocumentItemTotalPriceWithoutGST = drCusCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithoutGST)

                drCusCreditNote.DocumentItemGSTAmount = drCusCreditNoteD.Sum(Function(x) x.ItemGSTAmount)
                    drCusCreditNote.DocumentItemLocalGSTAmount = drCusCreditNoteD.Sum(Function(x) x.ItemLocalGSTAmount)

                drCusCreditNote.DocumentLocalItemGrossTotal = drCusCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotal)
                drCusCreditNote.DocumentLocalItemGrossTotalWithGST = drCusCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                drCusCreditNote.DocumentLocalItemGrossTotalWithoutGST = drCusCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)

                drCusCreditNote.DocumentLocalItemDiscountTotalWithGST = drCusCreditNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                drCusCreditNote.DocumentLocalItemDiscountTotalWithoutGST = drCusCreditNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                ' Per-tax-type figures stay zero and the exemption details stay empty at header
                ' level, whatever tax types the lines carry.
                drCusCreditNote.EInvoiceDocumentTaxAmountPerTaxType = 0
                drCusCreditNote.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                drCusCreditNote.EInvoiceDocumentTaxExemptionDetails = String.Empty
                drCusCreditNote.EInvoiceDocumentAmountExemptedFromTax = 0
                ' The summed line discounts, even though those discounts were never subtracted
                ' from the line totals.
                drCusCreditNote.EInvoiceTotalDiscountValue = drCusCreditNote.DocumentItemDiscountAmountWithoutGST
                drCusCreditNote.EInvoiceTotalFeeChargeAmount = 0
                drCusCreditNote.EInvoiceRoundingAmount = 0

                ' Worked case for one line with Amount 100, Discount 5 and TaxAmt 6: total tax 6,
                ' net 100, excluding tax 100 minus 0 = 100, including tax 106, payable 106, and
                ' total discount value 5.
                drCusCreditNote.EInvoiceTotalTaxAmount = drCusCreditNote.DocumentItemGSTAmount
                drCusCreditNote.EInvoiceTotalNetAmount = drCusCreditNote.DocumentItemTotalPriceWithoutGST
                drCusCreditNote.EInvoiceTotalExcludingTax = drCusCreditNote.DocumentItemTotalPriceWithoutGST - drCusCreditNote.DocumentDiscountAmount
                drCusCreditNote.EInvoiceTotalIncludingTax = drCusCreditNote.EInvoiceTotalExcludingTax + drCusCreditNote.DocumentItemGSTAmount
                drCusCreditNote.EInvoiceTotalPayableAmount = drCusCreditNote.DocumentFinalAmount

                ' Assigned only after the whole document is built, so a failure within this row
                ' leaves either the previous row's document or the caller's values in place.
                paramAcCusCreditNoteM = drCusCreditNote
                paramAcCusCreditNoteD = drCusCreditNoteD
            End If
            Next

            ' Reached only after every header row has passed without an exception or a zero rate.
            bRet = True

        Catch ex As Exception
            ' Any failure ends the whole call, including a date or number parse error or an
            ' exception from loading the customer. The outputs may already hold a document built
            ' from an earlier header row.
            ' A date or amount that does not convert fails the document like a zero currency
            ' rate, so the caller sends the file to Error. Any other exception stops the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                isHasError = True
                ErrorMsg = ex.Message
            End If
            ' paramError receives the message for every caught exception, including those that do
            ' not set isHasError.
            paramError = ex.Message
            bRet = False
        End Try

        ' The only return other than the Exit Function taken for a zero currency rate.
        Return bRet

    End Function

End Class
