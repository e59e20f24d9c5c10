' Builds a customer invoice header and its item lines from an imported master table and detail
' table, and hands them back to the caller through ByRef parameters. For each master row,
' DoCalculate parses the date and currency rate and creates the header with defaults plus values
' copied from the customer record and the company settings. It then turns each detail row into a
' line with rounded foreign and local amounts, and sums the lines back into the header's document
' and e-invoice totals. Header totals are valid only after the line loop, because they start at
' zero and are replaced by those sums. Failures reach the class through isHasError and ErrorMsg,
' and reach the caller through the Boolean result and paramError.
Imports System.Data.SqlClient
Imports System.Math
Imports CsvHelper.Configuration.Attributes
Imports DevExpress.Utils.MVVM.Services
Imports DevExpress.XtraPrinting
Imports ValbeRo.DevExtreme
Imports ValbeRo.EldeNix.DynaMod.Models
Imports ValbeRo.SmartEInvoice

Imports ValbeRo.SmartEInvoiceRestApi
Imports ValbeRo.SmartEInvoiceRestClient
Imports ValbeRo.SmartEInvoiceXMLGenerator

Partial Public Class SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase

#Region "DO CALCULATE"


    ''' <summary>
    ''' Returns True once every master row has been built, and False when a currency rate is zero or
    ''' any exception is caught. paramAcCusInvoiceM and paramAcCusInvoiceD are reassigned at the end
    ''' of each master row, so after several rows they hold the last document built. On a False
    ''' result they hold an earlier document or the values the caller passed in. paramError is
    ''' written only from the Catch.
    ''' </summary>
    Private Function DoCalculate(paramCusInvoiceM As DataTable, paramCusInvoiceD As DataTable,
                               ByRef paramAcCusInvoiceM As SmartAcc.DynaMod.Models.AcCusInvoiceM, ByRef paramAcCusInvoiceD As List(Of SmartAcc.DynaMod.Models.AcCusInvoiceD),
                               paramCompanySetting As SmartCompanySystemSetting,
                               paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                               ByRef paramError As String) As Boolean

        ' A fixed user ID and a single timestamp taken once, so every header and line built in
        ' this call shares the same CreateBy, EditBy, CreateDate and EditDate values.
        Dim strCurrentUserID As String = "SMART"
        Dim daCurrentDateTime As DateTime = Now

        ' ParseExact accepts whichever of these patterns matches, so one- and two-digit day and
        ' month are both covered. For example, "01/9/2025" matches "dd/M/yyyy" and "1/09/2025"
        ' matches "d/MM/yyyy". Two-digit years and dash separators are not in the list.
        Dim arrDateFormatSupportedWithoutSeparatorLeadingZeroes As String() = New String() {
                "d/M/yyyy",   ' 1/9/2025 (Single digit day and month)
                "d/MM/yyyy",  ' 1/09/2025 (Single digit day, two-digit month)
                "dd/M/yyyy",  ' 01/9/2025 (Two digit day, single-digit month)
                "dd/MM/yyyy"   ' 01/09/2025 (all two digit day and month)
                }

        ' The Try spans the whole loop, so one failing master row ends the call, and rows after it
        ' are not built.
        Try

            ' Each pass builds a fresh header and line list and writes them to the ByRef outputs
            ' only at the end of the pass.
            For Each drM As DataRow In paramCusInvoiceM.Rows
                ' The company ID comes from the class, not the import row, and is stamped on the
                ' header and on each line.
                Dim stAcCompanyID As String = Me.AcCompanyID
                ' The document number becomes the header key AcCusInvoiceMID, is copied to each
                ' line's AcCusInvoiceMID, and is also used as EInvoiceDocumentNumber.
                Dim stDocumentNumber As String = drM.Item("Document Number").ToString
                ' The date must be day first, slash separated, with a four-digit year. For
                ' example, "5/3/2025" is 5 March 2025. Any other shape throws FormatException, and
                ' the Catch fails the document with that message.
                Dim daDocumentDate As Date = Date.ParseExact(drM.Item("Document Date").ToString.Trim, arrDateFormatSupportedWithoutSeparatorLeadingZeroes, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AllowWhiteSpaces)
                ' These columns are read with ToString, so DBNull becomes an empty string. No
                ' lookup or validation happens here, and the values go onto the header unchanged.
                Dim stAcLocationID As String = drM.Item("Location ID").ToString
                Dim stAcCustomerID As String = drM.Item("Customer ID").ToString
                Dim stAcSalesmanID As String = drM.Item("Salesman ID").ToString
                Dim stCreditTerm As String = drM.Item("Terms").ToString
                Dim stDocumentReference As String = drM.Item("Document Reference").ToString
                Dim stDocumentRemark As String = drM.Item("Document Remark").ToString
                ' Kept as text until the zero check below, which compares the string numerically.
                Dim stCurrencyRate As String = drM.Item("Currency Rate").ToString

                Dim dcCurrencyRate As Decimal

                ' Set through the ByRef argument of the helper, which reads the Tax Type ID column
                ' across the whole detail table. The returned value becomes
                ' AcEInvoiceItemTaxTypeID_Document further down.
                Dim hasMultipleTaxTypesID As Boolean = False
                Dim documentTaxTypeId As String = SmartIntegrationLib.GetDocumentEInvoiceItemTaxTypeID(paramCusInvoiceD, "Tax Type ID", hasMultipleTaxTypesID)
                If hasMultipleTaxTypesID Then
                    ' Several tax types only produce a log entry; the document is still built.
                    DoAddLog($"Document {stDocumentNumber} has more than one {"Tax Type ID"}. Document level Tax Type set to {documentTaxTypeId} from the first line.")
                End If


                ' The rate is compared as a number, so "0" and "0.00" both stop the import. An
                ' empty or non-numeric rate cannot convert and throws, which the Catch reports
                ' as a failed document.
                If stCurrencyRate = 0 Then
                    ' The same error pair the Catch sets for conversion failures.
                    Me.isHasError = True
                    Me.ErrorMsg = "Currency Rate cannot be 0. Import failed."
                    ' The label sits after Return True, at the end of the Try. This jump therefore
                    ' leaves the loop, skips the remaining master rows and falls through to the
                    ' final Return False, leaving paramError as it was passed in.
                    GoTo NextRecord
                Else
                    ' Convert.ToDecimal on a string uses the current culture, so the decimal
                    ' separator must match the machine's settings. Under a culture with a point
                    ' separator, "4.4567" becomes 4.4567.
                    dcCurrencyRate = Convert.ToDecimal(stCurrencyRate)
                End If

                ' New objects per master row; they reach the caller only at the ByRef assignments
                ' after the line loop.
                Dim drNewM As New SmartAcc.DynaMod.Models.AcCusInvoiceM
                Dim arrayAcCusInvoiceD As New List(Of SmartAcc.DynaMod.Models.AcCusInvoiceD)

                ' Local names for the passed-in settings and API client; nothing below assigns to
                ' them, and only their values are copied onto the header and lines.
                Dim drTemplateCompanySetting As SmartCompanySystemSetting = paramCompanySetting
                Dim drEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                ' Built from the customer ID in the row and the class connection. It supplies the
                ' currency, ship-to details and buyer e-invoice fields copied below.
                Dim drNewAcCustomer As New SmartAcc.DynaMod.Models.AcCustomer(stAcCustomerID, Me.myConnection)

                drNewM.AcCusInvoiceMID = stDocumentNumber
                drNewM.AcCustomerID = stAcCustomerID
                drNewM.AcLocationID = stAcLocationID
                drNewM.DocumentDate = daDocumentDate
                drNewM.AcTermID = stCreditTerm
                drNewM.AcSalesmanID = stAcSalesmanID

                ' These totals are placeholders, replaced by sums of the lines once the detail
                ' loop finishes.
                drNewM.DocumentItemGrossTotal = 0
                drNewM.DocumentItemDiscountTotal = 0
                drNewM.DocumentItemTotalPrice = 0
                drNewM.DocumentDiscountType = String.Empty
                drNewM.DocumentDiscountAmount = 0
                drNewM.DocumentNetAmount = 0
                drNewM.DocumentCentBalance = 0
                drNewM.DocumentFinalAmount = 0
                ' The currency comes from the customer record, while the rate comes from the
                ' import row, so the file cannot change the currency.
                drNewM.AcCurrencyID = drNewAcCustomer.AcCurrencyID
                drNewM.CurrencyRate = dcCurrencyRate

                ' Local-currency totals are likewise replaced after the loop.
                drNewM.DocumentLocalItemTotalPrice = 0
                drNewM.DocumentLocalDiscountAmount = 0
                drNewM.DocumentLocalNetAmount = 0
                drNewM.DocumentLocalCentBalance = 0
                drNewM.DocumentLocalFinalAmount = 0


                drNewM.RefDocumentNo = stDocumentReference
                drNewM.DocumentRemark = stDocumentRemark
                drNewM.ExtraRemark1 = String.Empty
                drNewM.ExtraRemark2 = String.Empty
                drNewM.ExtraRemark3 = String.Empty
                drNewM.ExtraRemark4 = String.Empty
                drNewM.DocumentNote = String.Empty
                ' Flag fields in this model take "Y" or "N" strings rather than Booleans.
                drNewM.IsCancel = "N"
                drNewM.DocumentYourReference = String.Empty

                drNewM.ShipToRemark = String.Empty
                drNewM.ShipToShipVia = String.Empty
                ' Ship-to details are copied from the customer record; no ship-to columns are read
                ' from the import row.
                drNewM.ShipToAddress1 = drNewAcCustomer.ShipToAddress1
                drNewM.ShipToAddress2 = drNewAcCustomer.ShipToAddress2
                drNewM.ShipToAddress3 = drNewAcCustomer.ShipToAddress3
                drNewM.ShipToAddress4 = drNewAcCustomer.ShipToAddress4
                drNewM.ShipToPhone1 = drNewAcCustomer.ShipToPhone1
                drNewM.ShipToPhone2 = drNewAcCustomer.ShipToPhone2
                drNewM.ShipToFax = drNewAcCustomer.ShipToFax
                drNewM.ShipToContact1 = drNewAcCustomer.ShipToContact1
                drNewM.ShipToContact2 = drNewAcCustomer.ShipToContact2
                drNewM.ShipToAttention = drNewAcCustomer.ShipToAttention

                drNewM.CreateBy = strCurrentUserID
                drNewM.CreateDate = daCurrentDateTime
                drNewM.EditBy = strCurrentUserID
                drNewM.EditDate = daCurrentDateTime
                ' Stamp starts at zero for a new record.
                drNewM.Stamp = 0
                drNewM.AcCountryID = String.Empty
                drNewM.AcCompanyID = stAcCompanyID
                ' GST is flagged off on the header, yet line tax amounts from the TaxAmt column
                ' still flow into the with-GST totals below.
                drNewM.IsEnableGST = "N"
                drNewM.DocumentItemGrossTotalWithGST = 0
                drNewM.DocumentItemGrossTotalWithoutGST = 0
                drNewM.DocumentItemDiscountAmountWithGST = 0
                drNewM.DocumentItemDiscountAmountWithoutGST = 0
                drNewM.DocumentItemTotalPriceWithGST = 0
                drNewM.DocumentItemTotalPriceWithoutGST = 0
                drNewM.DocumentItemGSTAmount = 0
                drNewM.DocumentItemLocalGSTAmount = 0
                drNewM.DocumentLocalItemGrossTotal = 0
                drNewM.DocumentLocalItemGrossTotalWithGST = 0
                drNewM.DocumentLocalItemGrossTotalWithoutGST = 0
                drNewM.DocumentLocalItemDiscountTotalWithGST = 0
                drNewM.DocumentLocalItemDiscountTotalWithoutGST = 0

                ' Ledger accounts, department and job come from company settings, not the import.
                ' The lines take their department and job from the same settings.
                drNewM.AccountNoTrade = drTemplateCompanySetting.AccountNoTradeDebtorControl
                drNewM.AcAccountDepartmentID = drTemplateCompanySetting.AcAccountDepartmentID
                drNewM.AcAccountJobID = drTemplateCompanySetting.AcAccountJobID

                drNewM.AccountNoDiscount = drTemplateCompanySetting.AccountNoSalesDiscount
                drNewM.AccountNoTax = drTemplateCompanySetting.AccountNoSalesTax
                drNewM.IsDepositTransaction = "N"

                drNewM.AcCusSalesOrderMID = String.Empty
                drNewM.IsRoundCent = "N"
                drNewM.ExportDeclarationNumber = String.Empty

                drNewM.SubCompanyIsImport = "N"
                drNewM.SubCompanyActionBy = String.Empty
                drNewM.SubCompanyActionDate = Nothing

                drNewM.IsEnableSVT = "N"
                drNewM.IsEnableSLT = "N"
                drNewM.SSTExemptionCertNumber = String.Empty

                drNewM.AcShippingMethodID = String.Empty

                '=============================================


                If drTemplateCompanySetting.IsEInvoiceMYSEffective(daDocumentDate) Then
                    drNewM.IsEnableEInvoiceMYS = "Y"
                Else
                    drNewM.IsEnableEInvoiceMYS = "N"
                End If

                ' Every imported document is placed at this flow stage with blank status fields.
                drNewM.AcEInvoiceDocumentFlowID = "Ready to Submit"

                drNewM.AcEInvoiceDocumentStatusID = String.Empty
                drNewM.AcEInvoiceDocumentOverallStatusID = String.Empty

                ' No submission, rejection or cancellation windows are set, and the document is
                ' not marked as part of a consolidated e-invoice.
                drNewM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                drNewM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                drNewM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing

                drNewM.EInvoiceEligibleSubmitDateFrom = Nothing
                drNewM.EInvoiceEligibleSubmitDateTo = Nothing
                drNewM.EInvoiceEligibleScheduledSubmitDate = Nothing

                drNewM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                drNewM.EInvoiceEligibleRequestRejectDateTo = Nothing

                drNewM.EInvoiceEligibleCancelDateFrom = Nothing
                drNewM.EInvoiceEligibleCancelDateTo = Nothing

                drNewM.IsConsolidatedEInvoice = "N"
                drNewM.EInvoiceDocumentNumber_Consolidated = Nothing

                ' Throughout this block, supplier fields come from company settings and buyer
                ' fields come from the customer record.
                drNewM.EInvoiceRegName_Supplier = drTemplateCompanySetting.EInvoiceRegName
                drNewM.EInvoiceRegName_Buyer = drNewAcCustomer.EInvoiceRegName

                drNewM.EInvoiceRegTIN_Supplier = drTemplateCompanySetting.EInvoiceRegTIN
                drNewM.EInvoiceRegNumber_Supplier = drTemplateCompanySetting.EInvoiceRegNumber

                drNewM.EInvoiceSupplierIsMalaysian = drTemplateCompanySetting.EInvoiceIsMalaysian
                drNewM.EInvoiceSupplierRegType = drTemplateCompanySetting.EInvoiceRegType
                drNewM.EInvoiceSupplierRegNumber_NRIC = drTemplateCompanySetting.EInvoiceRegNumber_NRIC
                drNewM.EInvoiceSupplierRegNumber_PASSPORT = drTemplateCompanySetting.EInvoiceRegNumber_PASSPORT
                drNewM.EInvoiceSupplierRegNumber_BRN = drTemplateCompanySetting.EInvoiceRegNumber_BRN
                drNewM.EInvoiceSupplierRegNumber_ARMY = drTemplateCompanySetting.EInvoiceRegNumber_ARMY

                ' An empty or Nothing SST number is stored as "NA". A value made only of spaces is
                ' not empty to IsNullOrEmpty, so it is copied as it is. The tourism tax number and
                ' the buyer SST number below follow the same rule.
                If Not String.IsNullOrEmpty(drTemplateCompanySetting.EInvoiceRegSSTNumber) Then
                    drNewM.EInvoiceRegSSTNumber_Supplier = drTemplateCompanySetting.EInvoiceRegSSTNumber
                Else
                    drNewM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If

                If Not String.IsNullOrEmpty(drTemplateCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                    drNewM.EInvoiceRegTourismTaxRegNumber_Supplier = drTemplateCompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    drNewM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If

                drNewM.EInvoiceRegEmail_Supplier = drTemplateCompanySetting.EInvoiceRegEmail

                drNewM.AcEInvoiceSupplierMSICID_Supplier = drTemplateCompanySetting.AcEInvoiceSupplierMSICID

                drNewM.EInvoiceRegBusinessActivityDescription_Supplier = drTemplateCompanySetting.EInvoiceRegBusinessActivityDescription

                drNewM.EInvoiceRegTIN_Buyer = drNewAcCustomer.EInvoiceRegTIN
                drNewM.EInvoiceRegNumber_Buyer = drNewAcCustomer.EInvoiceRegNumber
                drNewM.EInvoiceBuyerIsMalaysian = drNewAcCustomer.EInvoiceIsMalaysian
                drNewM.EInvoiceBuyerRegType = drNewAcCustomer.EInvoiceRegType
                drNewM.EInvoiceBuyerRegNumber_NRIC = drNewAcCustomer.EInvoiceRegNumber_NRIC
                drNewM.EInvoiceBuyerRegNumber_PASSPORT = drNewAcCustomer.EInvoiceRegNumber_PASSPORT
                drNewM.EInvoiceBuyerRegNumber_BRN = drNewAcCustomer.EInvoiceRegNumber_BRN
                drNewM.EInvoiceBuyerRegNumber_ARMY = drNewAcCustomer.EInvoiceRegNumber_ARMY

                If Not String.IsNullOrEmpty(drNewAcCustomer.EInvoiceRegSSTNumber) Then
                    drNewM.EInvoiceRegSSTNumber_Buyer = drNewAcCustomer.EInvoiceRegSSTNumber
                Else
                    drNewM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If


                drNewM.EInvoiceRegEmail_Buyer = drNewAcCustomer.EInvoiceRegEmail

                ' Supplier address from company settings; the buyer address lines that follow come
                ' from the customer record.
                drNewM.EInvoiceAddressLine0_Supplier = drTemplateCompanySetting.EInvoiceAddressLine0
                drNewM.EInvoiceAddressLine1_Supplier = drTemplateCompanySetting.EInvoiceAddressLine1
                drNewM.EInvoiceAddressLine2_Supplier = drTemplateCompanySetting.EInvoiceAddressLine2
                drNewM.EInvoiceAddressPostalZone_Supplier = drTemplateCompanySetting.EInvoiceAddressPostalZone
                drNewM.EInvoiceAddressCityName_Supplier = drTemplateCompanySetting.EInvoiceAddressCityName
                drNewM.AcEInvoiceAddressStateID_Supplier = drTemplateCompanySetting.AcEInvoiceAddressStateID
                drNewM.AcEInvoiceAddressCountryID_Supplier = drTemplateCompanySetting.AcEInvoiceAddressCountryID

                drNewM.EInvoiceAddressLine0_Buyer = drNewAcCustomer.EInvoiceAddressLine0
                drNewM.EInvoiceAddressLine1_Buyer = drNewAcCustomer.EInvoiceAddressLine1
                drNewM.EInvoiceAddressLine2_Buyer = drNewAcCustomer.EInvoiceAddressLine2
                drNewM.EInvoiceAddressPostalZone_Buyer = drNewAcCustomer.EInvoiceAddressPostalZone
                drNewM.EInvoiceAddressCityName_Buyer = drNewAcCustomer.EInvoiceAddressCityName
                drNewM.AcEInvoiceAddressStateID_Buyer = drNewAcCustomer.AcEInvoiceAddressStateID
                drNewM.AcEInvoiceAddressCountryID_Buyer = drNewAcCustomer.AcEInvoiceAddressCountryID

                drNewM.EInvoiceRegContactNumber_Supplier = drTemplateCompanySetting.EInvoiceRegContactNumber
                drNewM.EInvoiceRegContactNumber_Buyer = drNewAcCustomer.EInvoiceRegContactNumber

                'Added for E-Invoice R3 - new EInvoiceVersion and EInvoiceDocumentTypeID
                drNewM.EInvoiceVersion = drEInvoiceApiClient.EInvoiceVersion

                ' A fixed document type code, the same for every invoice this import builds.
                drNewM.AcEInvoiceDocumentTypeID = "01"

                'Added on 21022023 for E-Invoice R3 New Version Rule
                drNewM.EInvoiceDocumentNumber = drNewM.AcCusInvoiceMID

                ' No original validation UUID or cancel reason is set.
                drNewM.EInvoiceValidationUUID_Original = String.Empty
                drNewM.EInvoiceCancelReason = String.Empty

                ' The e-invoice date is the day of the run, not DocumentDate, and the next line
                ' adds the current clock time to it. A document dated 5/3/2025 but imported on
                ' another day therefore carries two different dates.
                drNewM.EInvoiceDate = DateTime.Now.Date
                'Changed on 06202024 to set time
                drNewM.EInvoiceDateTime = New DateTime(drNewM.EInvoiceDate.Value.Year, drNewM.EInvoiceDate.Value.Month, drNewM.EInvoiceDate.Value.Day, Now.Hour, Now.Minute, Now.Second)

                ' Left empty; no signing happens in this method.
                drNewM.EInvoiceIssuerDigitalSignature = String.Empty
                'End Added on 31102022 for E-Invoice R3
                'Added on 09012023 for New E-Invoice R3.1

                drNewM.AcEInvoiceCurrencyID = drNewAcCustomer.AcCurrencyID

                'End Added on 09012023 for New E-Invoice R3.1

                'Modified on 28022023
                drNewM.EInvoiceCurrencyRate = dcCurrencyRate

                'End Modified on 28022023

                'Added on 10022023 for E-Invoice R3.1 Billing Period
                drNewM.AcEInvoiceBillingFrequencyID = String.Empty
                ' No billing period is set.
                drNewM.EInvoiceBillingPeriodStartDate = Nothing
                drNewM.EInvoiceBillingPeriodEndDate = Nothing
                'End Added on 10022023 for E-Invoice R3.1 Billing Period

                'Added on 10022023 for E-Invoice R3.1 New Field Tax Type Per Document,Default
                drNewM.AcEInvoiceItemTaxTypeID_Document = documentTaxTypeId

                ' Per-tax-type amounts start at zero and are reset again after the line loop; this
                ' method never fills them from line values.
                drNewM.EInvoiceDocumentTaxAmountPerTaxType = 0
                drNewM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                drNewM.EInvoiceDocumentTaxExemptionDetails = Nothing
                drNewM.EInvoiceDocumentAmountExemptedFromTax = 0

                'Actually we should sum up from ivs_inv_d
                drNewM.EInvoiceTotalExcludingTax = 0
                ' Placeholders, overwritten from the line sums after the loop.
                drNewM.EInvoiceTotalIncludingTax = 0

                drNewM.EInvoiceTotalNetAmount = 0
                drNewM.EInvoiceTotalDiscountValue = 0
                drNewM.EInvoiceTotalFeeChargeAmount = 0
                drNewM.EInvoiceTotalTaxAmount = 0
                drNewM.EInvoiceTotalPayableAmount = 0
                drNewM.EInvoiceRoundingAmount = 0

                ' No payment mode, bank account, terms, prepayment or bill reference details are
                ' imported.
                drNewM.AcEInvoicePaymentModeID = String.Empty
                drNewM.EInvoiceSupplierBankAccountNumber = String.Empty

                drNewM.EInvoicePaymentTerms = String.Empty

                drNewM.EInvoicePrePaymentAmount = 0
                drNewM.EInvoicePrePaymentDate = Nothing
                drNewM.EInvoicePrePaymentDateTime = Nothing
                drNewM.EInvoicePrePaymentReferenceNumber = Nothing

                drNewM.EInvoiceBillReferenceNumber = Nothing

                ' The shipping recipient is marked not applicable and billing as same as shipping.
                ' The recipient fields stay blank apart from the fixed "Y" and "BRN" defaults
                ' below.
                drNewM.EInvoiceIsShippingRecipientApplicable = "N"
                drNewM.EInvoiceIsBillingSameAsShipping = "Y"
                drNewM.EInvoiceShippingRecipientName = String.Empty
                drNewM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                drNewM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                drNewM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                drNewM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                drNewM.EInvoiceShippingRecipientAddressCityName = String.Empty
                drNewM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                drNewM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                drNewM.EInvoiceShippingRecipientTIN = String.Empty
                drNewM.EInvoiceShippingRecipientRegNumber = String.Empty
                drNewM.EInvoiceShippingRecipientIsMalaysian = "Y"
                drNewM.EInvoiceShippingRecipientRegType = "BRN"
                drNewM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                drNewM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                drNewM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                drNewM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty


                ' Customs and trade agreement fields are blank.
                drNewM.EInvoiceCustomsFormReferenceNumber = String.Empty
                drNewM.EInvoiceIncoterms = String.Empty
                drNewM.EInvoiceFreeTradeAgreement = String.Empty
                drNewM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                drNewM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty

                ' No document-level extra discount, fee or other charge is set, so the header
                ' totals below come only from the lines.
                drNewM.EInvoiceAdditionalDiscountAmount = 0
                drNewM.EInvoiceAdditionalFeeAmount = 0
                drNewM.EInvoiceOtherChargesIsEnabled = "N"
                drNewM.EInvoiceOtherChargesAmount = 0
                drNewM.EInvoiceOtherChargesReason = String.Empty

                ' Submission, status-query and cancel result fields all start blank or zero, with
                ' their error flags at "N".
                drNewM.EInvoiceSubmissionUUID = String.Empty
                drNewM.EInvoiceValidationUUID = String.Empty
                drNewM.EInvoiceValidationDateTime = Nothing
                drNewM.EInvoiceValidationDate = Nothing

                drNewM.EInvoiceValidationLink = String.Empty

                drNewM.EInvoiceSubmissionDocumentUUID = String.Empty
                drNewM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                drNewM.EInvoiceSubmissionDocumentIsRejected = "N"
                drNewM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                drNewM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                drNewM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                drNewM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty

                drNewM.EInvoiceSubmissionRequestDate = Nothing
                drNewM.EInvoiceSubmissionRequestBy = String.Empty
                drNewM.EInvoiceSubmissionRequestBody = String.Empty
                drNewM.EInvoiceSubmissionResponseDate = Nothing
                drNewM.EInvoiceSubmissionResponseBy = String.Empty
                drNewM.EInvoiceSubmissionResponseBody = String.Empty
                drNewM.EInvoiceSubmissionResponseIsError = "N"
                drNewM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                drNewM.EInvoiceSubmissionResponseErrorCode = String.Empty
                drNewM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                drNewM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                drNewM.EInvoiceSubmissionResponseErrorDetails = String.Empty

                drNewM.EInvoiceGetSubmissionRequestDate = Nothing
                drNewM.EInvoiceGetSubmissionRequestBy = String.Empty
                drNewM.EInvoiceGetSubmissionRequestBody = String.Empty
                drNewM.EInvoiceGetSubmissionResponseDate = Nothing
                drNewM.EInvoiceGetSubmissionResponseBy = String.Empty
                drNewM.EInvoiceGetSubmissionResponseBody = Nothing
                drNewM.EInvoiceGetSubmissionResponseIsError = "N"
                drNewM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                drNewM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                drNewM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                drNewM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                drNewM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty

                drNewM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                drNewM.EInvoiceGetSubmissionOutputDocumentCount = 0
                drNewM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                drNewM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                drNewM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                drNewM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                drNewM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                drNewM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                drNewM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                drNewM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                drNewM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                drNewM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                drNewM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                drNewM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                drNewM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                drNewM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                drNewM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                drNewM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                drNewM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                drNewM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                drNewM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                drNewM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                drNewM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                drNewM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                drNewM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                drNewM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty

                drNewM.EInvoiceCancelRequestDate = Nothing
                drNewM.EInvoiceCancelRequestBy = String.Empty
                drNewM.EInvoiceCancelRequestBody = String.Empty
                drNewM.EInvoiceCancelResponseDate = Nothing
                drNewM.EInvoiceCancelResponseBy = String.Empty
                drNewM.EInvoiceCancelResponseBody = String.Empty
                drNewM.EInvoiceCancelResponseIsError = "N"
                drNewM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                drNewM.EInvoiceCancelResponseErrorCode = String.Empty
                drNewM.EInvoiceCancelResponseErrorMessage = String.Empty
                drNewM.EInvoiceCancelResponseErrorTarget = String.Empty
                drNewM.EInvoiceCancelResponseErrorDetails = String.Empty

                ' Process tracking fields start empty, with a zero process stamp.
                drNewM.EInvoiceProcessStamp = 0
                drNewM.EInvoiceProcessName = String.Empty
                drNewM.EInvoiceProcessBy = String.Empty
                drNewM.EInvoiceProcessStartDate = Nothing
                drNewM.EInvoiceProcessEndDate = Nothing
                drNewM.EInvoiceProcessLog = String.Empty

                drNewM.EInvoiceSEPSelfServiceUrl = String.Empty

                ' The new document is not matched to any other document.
                drNewM.EInvoiceMatchType = String.Empty
                drNewM.EInvoiceMatchDocumentNo = String.Empty
                drNewM.EInvoiceMatchReferenceNumber = String.Empty

                ' The line counter restarts at zero for each master row, so the first line of
                ' every document is item 1.
                Dim int_TblI_ItemNo As Integer = 0

                ' Every row of paramCusInvoiceD becomes a line of this document; nothing here
                ' compares a detail row to the master row's document number.
                For Each drD As DataRow In paramCusInvoiceD.Rows

                    int_TblI_ItemNo += 1
                    ' A Stock ID of exactly "00" is stored as an empty stock ID. Other text, such
                    ' as "0" or " 00", is kept as read.
                    Dim stAcStockID As String = If(drD.Item("Stock ID").ToString = "00", String.Empty, drD.Item("Stock ID").ToString)
                    Dim stAcStockUOMID As String = drD.Item("UOM ID").ToString
                    Dim stItemRemark1 As String = drD.Item("Item Remark 1").ToString

                    Dim dcItemQuantity As Decimal = 0
                    Dim dcItemUnitPrice As Decimal = 0
                    Dim stItemDiscount As String = drD.Item("Discount").ToString

                    Dim dcItemDiscountAmount As Decimal = 0

                    Dim stItemIsGstInclusive As String = "N"

                    ' Copied as read onto AcEInvoiceItemClassificationID further down.
                    Dim stAcEInvoiceItemClassificationID As String = drD.Item("Classification").ToString
                    ' The line's tax type comes from the same helper library as the document-level
                    ' value, reading this row's Tax Type ID column.
                    Dim stAcEInvoiceItemTaxTypeID As String = SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(drD, "Tax Type ID")

                    Dim dcItemTotalPrice As String = drD.Item("Amount").ToString
                    Dim dcItemGSTAmount As Decimal = 0
                    ' The Tax column becomes the line's AcTaxID.
                    Dim stItemGSTAcTaxID As String = drD.Item("Tax").ToString

                    Dim intItemGSTInclusive As Integer = 0
                    ' dcItemGSTPercent is never assigned from the row, so it stays 0. Every
                    ' "WithGST" unit, gross and discount value below therefore equals its
                    ' "WithoutGST" value; only the total price with GST includes tax, through
                    ' TaxAmt.
                    Dim dcItemGSTPercent As Decimal = 0
                    Dim dcItemGSTAmt As Decimal = 0
                    Dim dcItemTotalPriceGross As Decimal = 0

                    ' DBNull and empty cells both read as "", so they leave the value at 0 instead
                    ' of reaching Convert. Non-numeric text throws and fails the document through the
                    ' Catch.
                    If Not String.IsNullOrEmpty(drD.Item("Quantity").ToString) Then dcItemQuantity = Convert.ToDecimal(drD.Item("Quantity"))
                    If Not String.IsNullOrEmpty(drD.Item("Unit Price").ToString) Then dcItemUnitPrice = Convert.ToDecimal(drD.Item("Unit Price"))
                    If Not String.IsNullOrEmpty(drD.Item("Discount").ToString) Then dcItemDiscountAmount = Convert.ToDecimal(drD.Item("Discount"))
                    ' The TaxInclusive flag only sets ItemIsGSTInclusive on the next line. Any
                    ' non-zero value gives "Y", and zero or blank gives "N"; no amount below is
                    ' recalculated for inclusive tax.
                    If Not String.IsNullOrEmpty(drD.Item("TaxInclusive").ToString) Then intItemGSTInclusive = Convert.ToInt32(drD.Item("TaxInclusive"))
                    If intItemGSTInclusive = 0 Then stItemIsGstInclusive = "N" Else stItemIsGstInclusive = "Y"
                    ' TaxAmt is taken as given and never computed from a rate.
                    If Not String.IsNullOrEmpty(drD.Item("TaxAmt").ToString) Then dcItemGSTAmount = Convert.ToDecimal(drD.Item("TaxAmt"))
                    ' The Amount column is the single source for both the gross total and the
                    ' total price.
                    If Not String.IsNullOrEmpty(drD.Item("Amount").ToString) Then dcItemTotalPriceGross = Convert.ToDecimal(drD.Item("Amount"))
                    Dim drItemInvD As New SmartAcc.DynaMod.Models.AcCusInvoiceD
                    ' A new GUID per line keeps line keys unique even when the file repeats a
                    ' line.
                    drItemInvD.AcCusInvoiceDID = System.Guid.NewGuid.ToString
                    drItemInvD.AcCusInvoiceMID = drNewM.AcCusInvoiceMID
                    ' Item number and display order both use the running counter.
                    drItemInvD.ItemNo = int_TblI_ItemNo
                    drItemInvD.ItemDisplaySeq = int_TblI_ItemNo
                    drItemInvD.AcCompanyID = stAcCompanyID
                    drItemInvD.AcStockID = stAcStockID
                    drItemInvD.AcStockUOMID = stAcStockUOMID

                    drItemInvD.ItemUnitPrice = dcItemUnitPrice
                    drItemInvD.ItemQuantity = dcItemQuantity
                    ' Rounded to two places with halves going away from zero: 10.125 becomes
                    ' 10.13, and -10.125 becomes -10.13.
                    drItemInvD.ItemGrossTotal = Math.Round(dcItemTotalPriceGross, 2, MidpointRounding.AwayFromZero)
                    ' The discount type field receives the discount amount as text, so 5.5 becomes
                    ' "5.5".
                    drItemInvD.ItemDiscountType = dcItemDiscountAmount.ToString
                    drItemInvD.ItemDiscountAmount = dcItemDiscountAmount
                    ' Total price is the same rounded Amount as the gross total, so the Discount
                    ' column does not reduce it; the discount is only recorded alongside.
                    drItemInvD.ItemTotalPrice = Math.Round(dcItemTotalPriceGross, 2, MidpointRounding.AwayFromZero)
                    drItemInvD.ItemCurrencyRate = dcCurrencyRate
                    ' Local amounts are the foreign amount times the rate, rounded again. With
                    ' rate 4.4567, 12.34 becomes 54.995678 and is stored as 55.00.
                    drItemInvD.ItemLocalGrossTotal = Math.Round(drItemInvD.ItemGrossTotal * drItemInvD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    ' This local discount is not rounded, so with rate 4.4567 a discount of 1.50
                    ' is stored as 6.68505.
                    drItemInvD.ItemLocalDiscountAmount = drItemInvD.ItemDiscountAmount * drItemInvD.ItemCurrencyRate
                    drItemInvD.ItemLocalTotalPrice = Math.Round(drItemInvD.ItemTotalPrice * drItemInvD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)

                    drItemInvD.ItemRemark1 = stItemRemark1
                    drItemInvD.ItemRemark2 = String.Empty
                    drItemInvD.MatchIsActive = "N"
                    drItemInvD.MatchType = String.Empty
                    drItemInvD.MatchDocumentNo = String.Empty
                    drItemInvD.MatchItemNo = 0
                    drItemInvD.CreateBy = strCurrentUserID
                    drItemInvD.CreateDate = daCurrentDateTime
                    drItemInvD.EditBy = strCurrentUserID
                    drItemInvD.EditDate = daCurrentDateTime
                    drItemInvD.Stamp = 0
                    drItemInvD.AcTaxID = stItemGSTAcTaxID
                    drItemInvD.ItemIsGSTInclusive = stItemIsGstInclusive
                    drItemInvD.ItemIsCapitalGoods = "N"
                    ' Tax percent is fixed at zero, which also makes EInvoiceItemTaxRate zero
                    ' further down.
                    drItemInvD.ItemGSTPercent = 0

                    drItemInvD.ItemUnitPriceInput = drItemInvD.ItemUnitPrice
                    drItemInvD.ItemUnitPriceWithGST = drItemInvD.ItemUnitPrice + (drItemInvD.ItemUnitPrice * dcItemGSTPercent / 100)
                    drItemInvD.ItemUnitPriceWithoutGST = drItemInvD.ItemUnitPrice

                    drItemInvD.ItemGrossTotalWithGST = Math.Round(drItemInvD.ItemGrossTotal + (drItemInvD.ItemGrossTotal * dcItemGSTPercent / 100), 2, MidpointRounding.AwayFromZero)
                    drItemInvD.ItemGrossTotalWithoutGST = drItemInvD.ItemGrossTotal

                    drItemInvD.ItemDiscountAmountWithGST = Math.Round(drItemInvD.ItemDiscountAmount + (drItemInvD.ItemDiscountAmount * dcItemGSTPercent / 100), 2, MidpointRounding.AwayFromZero)
                    drItemInvD.ItemDiscountAmountWithoutGST = drItemInvD.ItemDiscountAmount

                    ' Tax is added to the rounded total whatever the inclusive flag says, so a
                    ' line with Amount 100 and TaxAmt 6 gives 106.00.
                    drItemInvD.ItemTotalPriceWithGST = Math.Round(drItemInvD.ItemTotalPrice + dcItemGSTAmount, 2, MidpointRounding.AwayFromZero)
                    drItemInvD.ItemTotalPriceWithoutGST = drItemInvD.ItemTotalPrice

                    drItemInvD.ItemGSTAmount = dcItemGSTAmount

                    ' Each local figure is rounded on its own line value, so the header local
                    ' totals later are sums of rounded numbers.
                    drItemInvD.ItemLocalGSTAmount = Math.Round(dcItemGSTAmount * drItemInvD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    drItemInvD.ItemLocalGrossTotalWithGST = Math.Round(drItemInvD.ItemGrossTotalWithGST * drItemInvD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    drItemInvD.ItemLocalGrossTotalWithoutGST = Math.Round(drItemInvD.ItemGrossTotalWithoutGST * drItemInvD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    drItemInvD.ItemLocalDiscountAmountWithGST = Math.Round(drItemInvD.ItemDiscountAmountWithGST * drItemInvD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    drItemInvD.ItemLocalDiscountAmountWithoutGST = Math.Round(drItemInvD.ItemDiscountAmountWithoutGST * drItemInvD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    drItemInvD.ItemLocalTotalPriceWithGST = Math.Round(drItemInvD.ItemTotalPriceWithGST * drItemInvD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    drItemInvD.ItemLocalTotalPriceWithoutGST = Math.Round(drItemInvD.ItemTotalPriceWithoutGST * drItemInvD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    ' Line ledger accounts come from company settings, not from the import row.
                    drItemInvD.AccountNoItem = drTemplateCompanySetting.AccountNoSales
                    drItemInvD.AccountNoGST = drTemplateCompanySetting.AccountNoGSTOutputControl

                    drItemInvD.AcAccountDepartmentID = drTemplateCompanySetting.AcAccountDepartmentID
                    drItemInvD.AcAccountJobID = drTemplateCompanySetting.AcAccountJobID

                    ' No channel or order data is attached to imported lines.
                    drItemInvD.AcDocumentChannelID = Nothing
                    drItemInvD.AcDocumentChannelStoreID = Nothing
                    drItemInvD.AcDocumentChannelOrderID = Nothing
                    drItemInvD.AcDocumentChannelOrderItemID = Nothing

                    'Added on 05062023
                    drItemInvD.AcSalesmanID = String.Empty
                    ' Salesman and commission are blank on lines; only the header carries the
                    ' salesman from the file.
                    drItemInvD.AcSalesmanID02 = String.Empty
                    drItemInvD.SalesmanCommissionAmount = 0
                    drItemInvD.SalesmanCommissionAmount02 = 0
                    'End Added on 05062023

                    'Added on 06072023
                    drItemInvD.AcTariffID = String.Empty
                    'End Added on 06072023

                    'Added on 20230925
                    drItemInvD.AcDocumentMarketplaceOrderID = String.Empty
                    drItemInvD.AcDocumentMarketplaceChannelName = String.Empty
                    'End Added on 20230925

                    drItemInvD.StockBarcode = String.Empty
                    drItemInvD.ItemRemark3 = String.Empty

                    'Added on 07092022 for validation purposes
                    drItemInvD.AcEInvoiceItemClassificationID = stAcEInvoiceItemClassificationID

                    'Added on 20221009 for e-Invoice FINAL
                    If drItemInvD.ItemRemark1.Length <= 300 Then
                        ' The description keeps at most the first 300 characters of ItemRemark1.
                        ' That remark came from ToString, so it is never Nothing here.
                        drItemInvD.EInvoiceItemDescription = drItemInvD.ItemRemark1
                    Else
                        drItemInvD.EInvoiceItemDescription = drItemInvD.ItemRemark1.Substring(0, 300)
                    End If

                    ' The e-invoice unit price excludes tax; with the zero percent above, it
                    ' equals the imported unit price.
                    drItemInvD.EInvoiceItemUnitPrice = drItemInvD.ItemUnitPriceWithoutGST
                    drItemInvD.AcEInvoiceItemTaxTypeID = stAcEInvoiceItemTaxTypeID
                    drItemInvD.EInvoiceItemTaxRate = drItemInvD.ItemGSTPercent
                    drItemInvD.EInvoiceItemTaxAmount = drItemInvD.ItemGSTAmount
                    ' Exemption details are always empty here, so the check that follows warns for
                    ' each line whose tax type is "E".
                    drItemInvD.EInvoiceItemTaxExemptionDetails = String.Empty

                    'Modified on 16112022 for R3.1
                    If drItemInvD.AcEInvoiceItemTaxTypeID = "E" AndAlso String.IsNullOrEmpty(drItemInvD.EInvoiceItemTaxExemptionDetails) Then
                        ' The warning is only logged; the line is still added and the import
                        ' carries on.
                        DoAddLog($"   WARNING: Item No {drItemInvD.ItemNo.ToString} has Tax Type {drItemInvD.AcEInvoiceItemTaxTypeID} without Details of Tax Exemption. MyInvois will reject the submission.")
                    End If

                    drItemInvD.EInvoiceItemAmountExemptedFromTax = 0
                    ' The e-invoice subtotal is the gross total without tax, and the total
                    ' excluding tax is the total price without tax.
                    drItemInvD.EInvoiceItemSubTotal = drItemInvD.ItemGrossTotalWithoutGST

                    'Added on 22082022 for E-Invoice Refactor
                    drItemInvD.EInvoiceItemTotalExcludingTax = drItemInvD.ItemTotalPriceWithoutGST

                    'Added on 30082022 for E-Invoice FINAL
                    drItemInvD.EInvoiceItemQuantity = drItemInvD.ItemQuantity

                    ' Measurement keeps at most five characters of the UOM ID, so "PIECES" becomes
                    ' "PIECE". AcStockUOMID came from ToString, so Length never meets Nothing.
                    If drItemInvD.AcStockUOMID.Length <= 5 Then
                        drItemInvD.EInvoiceItemMeasurement = drItemInvD.AcStockUOMID
                    Else
                        drItemInvD.EInvoiceItemMeasurement = drItemInvD.AcStockUOMID.Substring(0, 5)
                    End If

                    'Actually we should sum from ivs_inv_d
                    drItemInvD.EInvoiceItemDiscountRate = 0
                    ' The discount amount passes through as read, with a zero rate. No fee, tariff
                    ' code or origin country is set.
                    drItemInvD.EInvoiceItemDiscountAmount = drItemInvD.ItemDiscountAmount
                    drItemInvD.EInvoiceItemFeeChargeRate = 0
                    drItemInvD.EInvoiceItemFeeChargeAmount = 0
                    drItemInvD.EInvoiceItemProductTariffCode = String.Empty
                    drItemInvD.AcEInvoiceItemOriginCountryID = String.Empty

                    'Added on 22082022 for E-Invoice Refactor
                    drItemInvD.AcINCardPointExemptID = String.Empty

                    ' Lines are added in file order, which matches ItemNo.
                    arrayAcCusInvoiceD.Add(drItemInvD)

                Next

                ' Header figures are sums of the already rounded line values: lines of 100.00 and
                ' 50.56 give a gross total of 150.56.
                drNewM.DocumentItemGrossTotal = arrayAcCusInvoiceD.Sum(Function(x) x.ItemGrossTotal)
                drNewM.DocumentItemDiscountTotal = arrayAcCusInvoiceD.Sum(Function(x) x.ItemDiscountAmount)
                drNewM.DocumentItemTotalPrice = arrayAcCusInvoiceD.Sum(Function(x) x.ItemTotalPrice)
                drNewM.DocumentDiscountType = String.Empty
                drNewM.DocumentDiscountAmount = 0
                ' The net amount includes line tax. Lines of 100.00 with tax 6.00 and 50.56 with
                ' tax 3.03 give 159.59, and the final amount equals it with no cent rounding.
                drNewM.DocumentNetAmount = arrayAcCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithGST)
                drNewM.DocumentCentBalance = 0
                drNewM.DocumentFinalAmount = drNewM.DocumentNetAmount

                ' Summing rounded local lines can differ from converting the header total. Two
                ' lines of 1.01 at rate 1.5 give 1.52 each, so 3.04, while 2.02 × 1.5 would be
                ' 3.03.
                drNewM.DocumentLocalItemTotalPrice = arrayAcCusInvoiceD.Sum(Function(x) x.ItemLocalTotalPrice)

                ' No document-level local discount or cent balance, so the local final amount
                ' equals the local net amount.
                drNewM.DocumentLocalDiscountAmount = 0
                drNewM.DocumentLocalNetAmount = arrayAcCusInvoiceD.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                drNewM.DocumentLocalCentBalance = 0
                drNewM.DocumentLocalFinalAmount = drNewM.DocumentLocalNetAmount

                'Added on 31072023 for global tax change
                drNewM.DocumentItemGrossTotalWithGST = arrayAcCusInvoiceD.Sum(Function(x) x.ItemGrossTotalWithGST)
                ' The with-GST gross and discount sums equal the without-GST sums, since each
                ' line's tax percent is zero.
                drNewM.DocumentItemGrossTotalWithoutGST = arrayAcCusInvoiceD.Sum(Function(x) x.ItemGrossTotalWithoutGST)

                drNewM.DocumentItemDiscountAmountWithGST = arrayAcCusInvoiceD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                drNewM.DocumentItemDiscountAmountWithoutGST = arrayAcCusInvoiceD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)

                drNewM.DocumentItemTotalPriceWithGST = arrayAcCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithGST)
                drNewM.DocumentItemTotalPriceWithoutGST = arrayAcCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                ' Document tax is the sum of the TaxAmt values as read; local tax is the sum of
                ' each line's rounded local tax.
                drNewM.DocumentItemGSTAmount = arrayAcCusInvoiceD.Sum(Function(x) x.ItemGSTAmount)
                drNewM.DocumentItemLocalGSTAmount = arrayAcCusInvoiceD.Sum(Function(x) x.ItemLocalGSTAmount)

                drNewM.DocumentLocalItemGrossTotal = arrayAcCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotal)
                drNewM.DocumentLocalItemGrossTotalWithGST = arrayAcCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                drNewM.DocumentLocalItemGrossTotalWithoutGST = arrayAcCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)

                drNewM.DocumentLocalItemDiscountTotalWithGST = arrayAcCusInvoiceD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                drNewM.DocumentLocalItemDiscountTotalWithoutGST = arrayAcCusInvoiceD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                'Actually we should sum up from ivs_inv_d
                drNewM.EInvoiceDocumentTaxAmountPerTaxType = 0
                ' Reset to zero or empty; these per-tax-type figures are not filled from the lines
                ' in this method.
                drNewM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                drNewM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                drNewM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' The discount total is the sum of line discounts, even though those discounts did
                ' not reduce the line totals.
                drNewM.EInvoiceTotalDiscountValue = drNewM.DocumentItemDiscountAmountWithoutGST
                drNewM.EInvoiceTotalFeeChargeAmount = 0
                drNewM.EInvoiceRoundingAmount = 0
                drNewM.EInvoiceTotalTaxAmount = drNewM.DocumentItemGSTAmount
                ' With the example lines above, the total excluding tax is 150.56
                ' (DocumentDiscountAmount is zero), the tax is 9.03 and the total including tax is
                ' 159.59.
                drNewM.EInvoiceTotalNetAmount = drNewM.DocumentItemTotalPriceWithoutGST
                drNewM.EInvoiceTotalExcludingTax = drNewM.DocumentItemTotalPriceWithoutGST - drNewM.DocumentDiscountAmount
                drNewM.EInvoiceTotalIncludingTax = drNewM.EInvoiceTotalExcludingTax + drNewM.DocumentItemGSTAmount
                ' Payable equals DocumentFinalAmount; in the example it is 159.59, matching the
                ' total including tax.
                drNewM.EInvoiceTotalPayableAmount = drNewM.DocumentFinalAmount

                'End Added on 31072023 for global tax change


                paramAcCusInvoiceM = drNewM
                ' The outputs are replaced only here, after both header and lines are complete, so
                ' a failure earlier in this pass leaves the previous document in place.
                paramAcCusInvoiceD = arrayAcCusInvoiceD
            Next

            ' Reached once every master row has been built. An empty master table also returns
            ' True and leaves the outputs untouched.
            Return True

' Target of the zero-rate jump; control falls from here past the Catch to the final Return False.
NextRecord:

        Catch ex As Exception
            ' Any parse, conversion or lookup failure ends up here. The message is returned in
            ' paramError and the result is False.
            ' A date or amount that does not convert fails the document like a zero currency
            ' rate, so the caller sends the file to Error. Any other exception stops the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                Me.isHasError = True
                Me.ErrorMsg = ex.Message
            End If
            ' paramError is written for every caught exception, including the three conversion
            ' types above; the zero-rate path never writes it.
            paramError = ex.Message
            Return False
        End Try

        ' Reached only through the NextRecord label, so this False comes with ErrorMsg set but
        ' paramError unchanged.
        Return False
    End Function

#End Region

End Class
