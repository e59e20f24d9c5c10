' Turns one imported debit-note header table and its detail table into an AcCusDebitNoteM record
' and a list of AcCusDebitNoteD lines, filling in accounting, currency and Malaysian eInvoice
' fields. For each header row it parses the date and currency rate, loads the customer, and copies
' posting accounts and supplier registration data from the company settings. Each detail row then
' becomes a line whose gross, tax and local-currency amounts are rounded to two places. The header
' totals are then rebuilt as sums over those lines. Results come back through the ByRef parameters
' and the Boolean result, and failures are reported through the class members isHasError and
' ErrorMsg and through paramError.
Imports System.IO
Imports ComponentPro.Net
Imports ComponentPro.Compression
Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports System.Globalization


Partial Class SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUS_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Returns True only when every header row has been built without an exception. The zero-rate
    ''' check leaves through Exit Function before DoCalculate is assigned, so it returns False by
    ''' default. That path reports through ErrorMsg and leaves paramError as the caller passed it.
    ''' The customer lookup reads through the class member myConnection, so that connection must be
    ''' usable before the call.
    ''' </summary>
    Private Function DoCalculate(paramCusDebitNoteM As DataTable, paramCusDebitNoteD As DataTable, ByRef paramAcCusDebitNoteM As SmartAcc.DynaMod.Models.AcCusDebitNoteM, ByRef paramAcCusDebitNoteD As List(Of SmartAcc.DynaMod.Models.AcCusDebitNoteD), paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean

        Try

            ' Fixed user name written to CreateBy and EditBy on the header and on every line.
            Dim dataSettingUserName As String = "SMART"


            ' Captured once, so the header and all its lines carry identical CreateDate and
            ' EditDate values even when building many lines takes measurable time.
            Dim dateTimeNow As Date = Now

            Dim arrayFormats As String() = New String() {"d/M/yyyy", "d/MM/yyyy", "dd/M/yyyy", "dd/MM/yyyy"}


            ' Each header row takes every row of paramCusDebitNoteD as its lines. The ByRef
            ' outputs are assigned at the end of each pass, so after the loop they hold the
            ' document built from the last header row.
            For Each dtRow1 As DataRow In paramCusDebitNoteM.Rows

                'Company ID
                Dim StrAcCompanyID As String = AcCompanyID


                ' The document number becomes the header key and the eInvoice document number, and
                ' each line copies it as its parent key.
                Dim StrDocumentNumber As String = dtRow1("Document Number").ToString()
                ' The formats take the day first, with one- or two-digit day and month and a
                ' four-digit year. Any other layout throws FormatException and fails the
                ' document.
                Dim dtDocumentDate As Date = Date.ParseExact(dtRow1("Document Date").ToString().Trim(), arrayFormats, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AllowWhiteSpaces)
                ' ToString on a DBNull cell gives an empty string, so missing header columns
                ' become empty IDs and remarks rather than Nothing. A column name that is absent
                ' from the table throws ArgumentException instead, which is not among the types
                ' the Catch flags as a document error.
                Dim StrAcLocationID As String = dtRow1("Location ID").ToString()
                Dim StrAcCustomerID As String = dtRow1("Customer ID").ToString()
                Dim StrAcSalesmanID As String = dtRow1("Salesman ID").ToString()
                Dim StrAcTermID As String = dtRow1("TERMS").ToString()
                Dim StrRefDocumentNo As String = dtRow1("Document Reference").ToString()
                Dim StrDocumentRemark As String = dtRow1("Document Remark").ToString()
                ' Filled when this debit note refers to an earlier invoice. It is read into
                ' AcCusInvoiceMID below, with "NA" when the cell is empty.
                Dim StrRefDocumentNoOriginal As String = dtRow1("Document Number Original").ToString()
                Dim StrCurrencyRate As String = dtRow1("Currency Rate").ToString()

                ' EINVOICE
                Dim IsDocumentTaxTypeNotSame As Boolean = False
                ' The returned value becomes the header's document-level tax type in
                ' AcEInvoiceItemTaxTypeID_Document. When the ByRef flag comes back True the run
                ' only logs a message and the import carries on.
                Dim StrEInvoiceDocumentTaxTypeID As String = SmartIntegrationLib.GetDocumentEInvoiceItemTaxTypeID(paramCusDebitNoteD, "Tax Type ID", IsDocumentTaxTypeNotSame)
                If IsDocumentTaxTypeNotSame Then
                    DoAddLog($"Document {StrDocumentNumber} has more than one {"Tax Type ID"}. Document level Tax Type set to {StrEInvoiceDocumentTaxTypeID} from the first line.")
                End If


                ' VB converts the text to a number for this comparison, so "0" and "0.00" both
                ' match. Empty or non-numeric text throws InvalidCastException, which the Catch
                ' turns into a failed document.
                If StrCurrencyRate = 0 Then
                    ' isHasError and ErrorMsg are class members, so this document's failure stays
                    ' visible to the caller after the function returns False.
                    isHasError = True
                    ErrorMsg = "Currency Rate cannot be 0. Import failed."
                    Exit Function

                End If


                ' Convert.ToDecimal reads the text with the current culture, so a rate such as
                ' "4.20" parses as intended only where the period is the decimal separator. The
                ' same value feeds the header, the eInvoice currency rate and every line's
                ' ItemCurrencyRate.
                Dim docCurrencyRate As Decimal = Convert.ToDecimal(StrCurrencyRate)

                'GL3! - Start importing table
                Dim newDebitNoteM As New SmartAcc.DynaMod.Models.AcCusDebitNoteM()
                ' Built fresh for each header row, so lines from one header never carry over into
                ' the next.
                Dim newDebitNoteD As New List(Of SmartAcc.DynaMod.Models.AcCusDebitNoteD)()


                Dim compSetting As SmartCompanySystemSetting = paramCompanySetting
                Dim eInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                ' Loaded by customer ID. It supplies the document currency, the ship-to block and
                ' all buyer eInvoice registration and address fields. A lookup failure inside the
                ' constructor lands in the Catch.
                Dim cust As New SmartAcc.DynaMod.Models.AcCustomer(StrAcCustomerID, myConnection)

                'GL5! - Start assigning value into header columns
                newDebitNoteM.AcCusDebitNoteMID = StrDocumentNumber
                newDebitNoteM.AcCustomerID = StrAcCustomerID
                newDebitNoteM.AcLocationID = StrAcLocationID
                newDebitNoteM.DocumentDate = dtDocumentDate
                newDebitNoteM.AcTermID = StrAcTermID
                newDebitNoteM.AcSalesmanID = StrAcSalesmanID

                ' These totals start as zero placeholders. After the detail loop they are
                ' overwritten with sums over the lines, except DocumentDiscountAmount,
                ' DocumentCentBalance and DocumentLocalDiscountAmount, which stay 0.
                newDebitNoteM.DocumentItemGrossTotal = 0
                newDebitNoteM.DocumentItemDiscountTotal = 0
                newDebitNoteM.DocumentItemTotalPrice = 0
                newDebitNoteM.DocumentDiscountType = String.Empty
                newDebitNoteM.DocumentDiscountAmount = 0
                newDebitNoteM.DocumentNetAmount = 0
                newDebitNoteM.DocumentCentBalance = 0
                newDebitNoteM.DocumentFinalAmount = 0
                ' The currency comes from the customer record and the rate comes from the file, so
                ' the file's rate is assumed to belong to the customer's currency.
                newDebitNoteM.AcCurrencyID = cust.AcCurrencyID
                newDebitNoteM.CurrencyRate = docCurrencyRate
                newDebitNoteM.DocumentLocalItemTotalPrice = 0
                newDebitNoteM.DocumentLocalDiscountAmount = 0
                newDebitNoteM.DocumentLocalNetAmount = 0
                newDebitNoteM.DocumentLocalCentBalance = 0
                newDebitNoteM.DocumentLocalFinalAmount = 0


                ' An empty original number is stored as the text "NA" rather than left blank.
                If Not String.IsNullOrEmpty(StrRefDocumentNoOriginal) Then
                    newDebitNoteM.AcCusInvoiceMID = StrRefDocumentNoOriginal
                Else
                    newDebitNoteM.AcCusInvoiceMID = "NA"
                End If

                newDebitNoteM.DocumentReason = String.Empty
                newDebitNoteM.RefDocumentNo = StrRefDocumentNo
                newDebitNoteM.DocumentRemark = StrDocumentRemark
                newDebitNoteM.ExtraRemark1 = String.Empty
                newDebitNoteM.ExtraRemark2 = String.Empty
                newDebitNoteM.ExtraRemark3 = String.Empty
                newDebitNoteM.ExtraRemark4 = String.Empty
                newDebitNoteM.DocumentNote = String.Empty
                ' Flags on these models are "Y"/"N" strings rather than Booleans, and a new import
                ' always starts uncancelled.
                newDebitNoteM.IsCancel = "N"
                newDebitNoteM.DocumentYourReference = String.Empty
                newDebitNoteM.ShipToRemark = String.Empty
                newDebitNoteM.ShipToShipVia = String.Empty
                ' The ship-to block is copied from the customer record, not from the file.
                newDebitNoteM.ShipToAddress1 = cust.ShipToAddress1
                newDebitNoteM.ShipToAddress2 = cust.ShipToAddress2
                newDebitNoteM.ShipToAddress3 = cust.ShipToAddress3
                newDebitNoteM.ShipToAddress4 = cust.ShipToAddress4
                newDebitNoteM.ShipToPhone1 = cust.ShipToPhone1
                newDebitNoteM.ShipToPhone2 = cust.ShipToPhone2
                newDebitNoteM.ShipToFax = cust.ShipToFax
                newDebitNoteM.ShipToContact1 = cust.ShipToContact1
                newDebitNoteM.ShipToContact2 = cust.ShipToContact2
                newDebitNoteM.ShipToAttention = cust.ShipToAttention
                newDebitNoteM.CreateBy = dataSettingUserName
                newDebitNoteM.CreateDate = dateTimeNow
                newDebitNoteM.EditBy = dataSettingUserName
                newDebitNoteM.EditDate = dateTimeNow
                newDebitNoteM.Stamp = 0
                newDebitNoteM.AcCountryID = String.Empty
                newDebitNoteM.AcCompanyID = StrAcCompanyID
                ' GST, cent rounding, SVT and SLT are all switched off for imported notes.
                newDebitNoteM.IsEnableGST = "N"

                newDebitNoteM.DocumentItemGrossTotalWithGST = 0
                newDebitNoteM.DocumentItemGrossTotalWithoutGST = 0
                newDebitNoteM.DocumentItemDiscountAmountWithGST = 0
                newDebitNoteM.DocumentItemDiscountAmountWithoutGST = 0

                newDebitNoteM.DocumentItemTotalPriceWithGST = 0
                newDebitNoteM.DocumentItemTotalPriceWithoutGST = 0
                newDebitNoteM.DocumentItemGSTAmount = 0
                newDebitNoteM.DocumentItemLocalGSTAmount = 0
                newDebitNoteM.DocumentLocalItemGrossTotal = 0
                newDebitNoteM.DocumentLocalItemGrossTotalWithGST = 0
                newDebitNoteM.DocumentLocalItemGrossTotalWithoutGST = 0
                newDebitNoteM.DocumentLocalItemDiscountTotalWithGST = 0
                newDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST = 0

                ' Header posting accounts, department and job come from company settings. The
                ' lines below take AcAccountDepartmentID and AcAccountJobID from the same
                ' settings, so header and lines always agree.
                newDebitNoteM.AccountNoTrade = compSetting.AccountNoTradeDebtorControl
                newDebitNoteM.AcAccountDepartmentID = compSetting.AcAccountDepartmentID
                newDebitNoteM.AcAccountJobID = compSetting.AcAccountJobID
                newDebitNoteM.AccountNoDiscount = compSetting.AccountNoSalesDiscount
                newDebitNoteM.AccountNoTax = compSetting.AccountNoSalesTax

                newDebitNoteM.IsRoundCent = "N"
                newDebitNoteM.ExportDeclarationNumber = String.Empty
                newDebitNoteM.IsEnableSVT = "N"
                newDebitNoteM.IsEnableSLT = "N"
                newDebitNoteM.SSTExemptionCertNumber = String.Empty
                newDebitNoteM.AcShippingMethodID = String.Empty

                ' Malaysian eInvoice
                If compSetting.IsEInvoiceMYSEffective(dtDocumentDate) Then
                    ' The check uses the document date from the file, not the import date, so
                    ' back-dated notes before the effective date import with eInvoice disabled.
                    newDebitNoteM.IsEnableEInvoiceMYS = "Y"
                Else
                    newDebitNoteM.IsEnableEInvoiceMYS = "N"
                End If


                ' Every imported note enters the eInvoice flow at this fixed stage, whether or not
                ' eInvoice is enabled for its date.
                newDebitNoteM.AcEInvoiceDocumentFlowID = "Ready to Submit"

                newDebitNoteM.AcEInvoiceDocumentStatusID = String.Empty
                newDebitNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty

                ' No consolidated or scheduled submission window is set at import, and
                ' IsConsolidatedEInvoice below is "N".
                newDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                newDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                newDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                newDebitNoteM.EInvoiceEligibleSubmitDateFrom = Nothing
                newDebitNoteM.EInvoiceEligibleSubmitDateTo = Nothing
                newDebitNoteM.EInvoiceEligibleScheduledSubmitDate = Nothing
                newDebitNoteM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                newDebitNoteM.EInvoiceEligibleRequestRejectDateTo = Nothing
                newDebitNoteM.EInvoiceEligibleCancelDateFrom = Nothing
                newDebitNoteM.EInvoiceEligibleCancelDateTo = Nothing
                newDebitNoteM.IsConsolidatedEInvoice = "N"
                newDebitNoteM.EInvoiceDocumentNumber_Consolidated = Nothing
                ' Supplier registration fields come from company settings and buyer fields come
                ' from the customer. This keeps the two parties' data on the header as a snapshot
                ' taken at import.
                newDebitNoteM.EInvoiceRegName_Supplier = compSetting.EInvoiceRegName
                newDebitNoteM.EInvoiceRegName_Buyer = cust.EInvoiceRegName
                newDebitNoteM.EInvoiceRegTIN_Supplier = compSetting.EInvoiceRegTIN
                newDebitNoteM.EInvoiceRegNumber_Supplier = compSetting.EInvoiceRegNumber
                newDebitNoteM.EInvoiceSupplierIsMalaysian = compSetting.EInvoiceIsMalaysian
                newDebitNoteM.EInvoiceSupplierRegType = compSetting.EInvoiceRegType
                newDebitNoteM.EInvoiceSupplierRegNumber_NRIC = compSetting.EInvoiceRegNumber_NRIC
                newDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT = compSetting.EInvoiceRegNumber_PASSPORT
                newDebitNoteM.EInvoiceSupplierRegNumber_BRN = compSetting.EInvoiceRegNumber_BRN
                newDebitNoteM.EInvoiceSupplierRegNumber_ARMY = compSetting.EInvoiceRegNumber_ARMY


                ' An empty SST number is stored as "NA", and the tourism tax number and the
                ' buyer's SST number below follow the same rule.
                If Not String.IsNullOrEmpty(compSetting.EInvoiceRegSSTNumber) Then
                    newDebitNoteM.EInvoiceRegSSTNumber_Supplier = compSetting.EInvoiceRegSSTNumber
                Else
                    newDebitNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If

                If Not String.IsNullOrEmpty(compSetting.EInvoiceRegTourismTaxRegNumber) Then
                    newDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = compSetting.EInvoiceRegTourismTaxRegNumber
                Else
                    newDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If

                newDebitNoteM.EInvoiceRegEmail_Supplier = compSetting.EInvoiceRegEmail
                newDebitNoteM.AcEInvoiceSupplierMSICID_Supplier = compSetting.AcEInvoiceSupplierMSICID
                newDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier = compSetting.EInvoiceRegBusinessActivityDescription
                newDebitNoteM.EInvoiceRegTIN_Buyer = cust.EInvoiceRegTIN
                newDebitNoteM.EInvoiceRegNumber_Buyer = cust.EInvoiceRegNumber
                newDebitNoteM.EInvoiceBuyerIsMalaysian = cust.EInvoiceIsMalaysian
                newDebitNoteM.EInvoiceBuyerRegType = cust.EInvoiceRegType
                newDebitNoteM.EInvoiceBuyerRegNumber_NRIC = cust.EInvoiceRegNumber_NRIC
                newDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT = cust.EInvoiceRegNumber_PASSPORT
                newDebitNoteM.EInvoiceBuyerRegNumber_BRN = cust.EInvoiceRegNumber_BRN
                newDebitNoteM.EInvoiceBuyerRegNumber_ARMY = cust.EInvoiceRegNumber_ARMY

                If Not String.IsNullOrEmpty(cust.EInvoiceRegSSTNumber) Then
                    newDebitNoteM.EInvoiceRegSSTNumber_Buyer = cust.EInvoiceRegSSTNumber
                Else
                    newDebitNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If

                newDebitNoteM.EInvoiceRegEmail_Buyer = cust.EInvoiceRegEmail
                newDebitNoteM.EInvoiceAddressLine0_Supplier = compSetting.EInvoiceAddressLine0
                newDebitNoteM.EInvoiceAddressLine1_Supplier = compSetting.EInvoiceAddressLine1
                newDebitNoteM.EInvoiceAddressLine2_Supplier = compSetting.EInvoiceAddressLine2
                newDebitNoteM.EInvoiceAddressPostalZone_Supplier = compSetting.EInvoiceAddressPostalZone
                newDebitNoteM.EInvoiceAddressCityName_Supplier = compSetting.EInvoiceAddressCityName
                newDebitNoteM.AcEInvoiceAddressStateID_Supplier = compSetting.AcEInvoiceAddressStateID
                newDebitNoteM.AcEInvoiceAddressCountryID_Supplier = compSetting.AcEInvoiceAddressCountryID
                newDebitNoteM.EInvoiceAddressLine0_Buyer = cust.EInvoiceAddressLine0
                newDebitNoteM.EInvoiceAddressLine1_Buyer = cust.EInvoiceAddressLine1
                newDebitNoteM.EInvoiceAddressLine2_Buyer = cust.EInvoiceAddressLine2
                newDebitNoteM.EInvoiceAddressPostalZone_Buyer = cust.EInvoiceAddressPostalZone
                newDebitNoteM.EInvoiceAddressCityName_Buyer = cust.EInvoiceAddressCityName
                newDebitNoteM.AcEInvoiceAddressStateID_Buyer = cust.AcEInvoiceAddressStateID
                newDebitNoteM.AcEInvoiceAddressCountryID_Buyer = cust.AcEInvoiceAddressCountryID
                newDebitNoteM.EInvoiceRegContactNumber_Supplier = compSetting.EInvoiceRegContactNumber
                newDebitNoteM.EInvoiceRegContactNumber_Buyer = cust.EInvoiceRegContactNumber

                ' The API client passed in is used only to stamp its eInvoice version on the
                ' header.
                newDebitNoteM.EInvoiceVersion = eInvoiceApiClient.EInvoiceVersion
                newDebitNoteM.AcEInvoiceDocumentTypeID = "03"
                ' The eInvoice document number mirrors the internal debit-note ID, so changing one
                ' without the other breaks the match between them.
                newDebitNoteM.EInvoiceDocumentNumber = newDebitNoteM.AcCusDebitNoteMID
                newDebitNoteM.EInvoiceValidationUUID_Original = String.Empty
                newDebitNoteM.EInvoiceCancelReason = String.Empty
                ' EInvoiceDate is the import day, not the document date. The next line combines
                ' that day with the current hour, minute and second, dropping fractions of a
                ' second.
                newDebitNoteM.EInvoiceDate = Date.Now.Date
                newDebitNoteM.EInvoiceDateTime = New Date(newDebitNoteM.EInvoiceDate.Value.Year, newDebitNoteM.EInvoiceDate.Value.Month, newDebitNoteM.EInvoiceDate.Value.Day, Now.Hour, Now.Minute, Now.Second)
                newDebitNoteM.EInvoiceIssuerDigitalSignature = String.Empty
                newDebitNoteM.AcEInvoiceCurrencyID = cust.AcCurrencyID
                newDebitNoteM.EInvoiceCurrencyRate = docCurrencyRate
                newDebitNoteM.AcEInvoiceBillingFrequencyID = String.Empty
                newDebitNoteM.EInvoiceBillingPeriodStartDate = Nothing
                newDebitNoteM.EInvoiceBillingPeriodEndDate = Nothing
                ' Line-level tax types are set separately per line below, and this header value is
                ' the single document-level one.
                newDebitNoteM.AcEInvoiceItemTaxTypeID_Document = StrEInvoiceDocumentTaxTypeID
                ' These eInvoice totals start at zero. Discount, tax, net, excluding-tax,
                ' including-tax and payable totals are recomputed after the lines. Fee, rounding
                ' and per-tax-type amounts stay 0.
                newDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                newDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                newDebitNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing
                newDebitNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                newDebitNoteM.EInvoiceTotalExcludingTax = 0
                newDebitNoteM.EInvoiceTotalIncludingTax = 0
                newDebitNoteM.EInvoiceTotalNetAmount = 0
                newDebitNoteM.EInvoiceTotalDiscountValue = 0
                newDebitNoteM.EInvoiceTotalFeeChargeAmount = 0
                newDebitNoteM.EInvoiceTotalTaxAmount = 0
                newDebitNoteM.EInvoiceTotalPayableAmount = 0
                newDebitNoteM.EInvoiceRoundingAmount = 0
                newDebitNoteM.AcEInvoicePaymentModeID = String.Empty
                newDebitNoteM.EInvoiceSupplierBankAccountNumber = String.Empty
                newDebitNoteM.EInvoicePaymentTerms = String.Empty
                newDebitNoteM.EInvoicePrePaymentAmount = 0
                newDebitNoteM.EInvoicePrePaymentDate = Nothing
                newDebitNoteM.EInvoicePrePaymentDateTime = Nothing
                newDebitNoteM.EInvoicePrePaymentReferenceNumber = Nothing
                newDebitNoteM.EInvoiceBillReferenceNumber = Nothing
                ' No separate shipping recipient: billing is marked the same as shipping and the
                ' recipient fields are blank, apart from the "Y" and "BRN" defaults set a few
                ' lines down.
                newDebitNoteM.EInvoiceIsShippingRecipientApplicable = "N"
                newDebitNoteM.EInvoiceIsBillingSameAsShipping = "Y"
                newDebitNoteM.EInvoiceShippingRecipientName = String.Empty
                newDebitNoteM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                newDebitNoteM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                newDebitNoteM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                newDebitNoteM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                newDebitNoteM.EInvoiceShippingRecipientAddressCityName = String.Empty
                newDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                newDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                newDebitNoteM.EInvoiceShippingRecipientTIN = String.Empty
                newDebitNoteM.EInvoiceShippingRecipientRegNumber = String.Empty
                newDebitNoteM.EInvoiceShippingRecipientIsMalaysian = "Y"
                newDebitNoteM.EInvoiceShippingRecipientRegType = "BRN"
                newDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                newDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                newDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                newDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                newDebitNoteM.EInvoiceCustomsFormReferenceNumber = String.Empty
                newDebitNoteM.EInvoiceIncoterms = String.Empty
                newDebitNoteM.EInvoiceFreeTradeAgreement = String.Empty
                newDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                newDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                newDebitNoteM.EInvoiceAdditionalDiscountAmount = 0
                newDebitNoteM.EInvoiceAdditionalFeeAmount = 0
                newDebitNoteM.EInvoiceOtherChargesIsEnabled = "N"
                newDebitNoteM.EInvoiceOtherChargesAmount = 0
                newDebitNoteM.EInvoiceOtherChargesReason = String.Empty
                ' Every submission, status-query and cancel field starts as an empty string, "N",
                ' zero or Nothing, so a freshly imported note carries no response data.
                newDebitNoteM.EInvoiceSubmissionUUID = String.Empty
                newDebitNoteM.EInvoiceValidationUUID = String.Empty
                newDebitNoteM.EInvoiceValidationDateTime = Nothing
                newDebitNoteM.EInvoiceValidationDate = Nothing
                newDebitNoteM.EInvoiceValidationLink = String.Empty
                newDebitNoteM.EInvoiceSubmissionDocumentUUID = String.Empty
                newDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                newDebitNoteM.EInvoiceSubmissionDocumentIsRejected = "N"
                newDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty

                newDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                newDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                newDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                newDebitNoteM.EInvoiceSubmissionRequestDate = Nothing
                newDebitNoteM.EInvoiceSubmissionRequestBy = String.Empty
                newDebitNoteM.EInvoiceSubmissionRequestBody = String.Empty
                newDebitNoteM.EInvoiceSubmissionResponseDate = Nothing
                newDebitNoteM.EInvoiceSubmissionResponseBy = String.Empty
                newDebitNoteM.EInvoiceSubmissionResponseBody = String.Empty
                newDebitNoteM.EInvoiceSubmissionResponseIsError = "N"

                newDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                newDebitNoteM.EInvoiceSubmissionResponseErrorCode = String.Empty
                newDebitNoteM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                newDebitNoteM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                newDebitNoteM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionRequestDate = Nothing
                newDebitNoteM.EInvoiceGetSubmissionRequestBy = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionRequestBody = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionResponseDate = Nothing
                newDebitNoteM.EInvoiceGetSubmissionResponseBy = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionResponseBody = Nothing
                newDebitNoteM.EInvoiceGetSubmissionResponseIsError = "N"
                newDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionResponseErrorCode = String.Empty

                newDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount = 0
                newDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                newDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal = 0

                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                newDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                newDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                newDebitNoteM.EInvoiceCancelRequestDate = Nothing
                newDebitNoteM.EInvoiceCancelRequestBy = String.Empty
                newDebitNoteM.EInvoiceCancelRequestBody = String.Empty
                newDebitNoteM.EInvoiceCancelResponseDate = Nothing
                newDebitNoteM.EInvoiceCancelResponseBy = String.Empty
                newDebitNoteM.EInvoiceCancelResponseBody = String.Empty
                newDebitNoteM.EInvoiceCancelResponseIsError = "N"
                newDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                newDebitNoteM.EInvoiceCancelResponseErrorCode = String.Empty
                newDebitNoteM.EInvoiceCancelResponseErrorMessage = String.Empty
                newDebitNoteM.EInvoiceCancelResponseErrorTarget = String.Empty
                newDebitNoteM.EInvoiceCancelResponseErrorDetails = String.Empty
                ' The process stamp and log start empty as well.
                newDebitNoteM.EInvoiceProcessStamp = 0
                newDebitNoteM.EInvoiceProcessName = String.Empty
                newDebitNoteM.EInvoiceProcessBy = String.Empty
                newDebitNoteM.EInvoiceProcessStartDate = Nothing
                newDebitNoteM.EInvoiceProcessEndDate = Nothing
                newDebitNoteM.EInvoiceProcessLog = String.Empty
                newDebitNoteM.EInvoiceSEPSelfServiceUrl = String.Empty
                newDebitNoteM.EInvoiceMatchType = String.Empty
                newDebitNoteM.EInvoiceMatchDocumentNo = String.Empty
                newDebitNoteM.EInvoiceMatchReferenceNumber = String.Empty


                ' Counts lines of the current header only, because it is declared inside the
                ' header loop.
                Dim itemCount As Integer = 0

                'GL5a! - Start assigning value into detail colums
                For Each dtRow2 As DataRow In paramCusDebitNoteD.Rows
                    ' Incremented before use, so the first line gets ItemNo 1 and the display
                    ' sequence matches the ItemNo.
                    itemCount = itemCount + 1

                    Dim StrAcStockID As String
                    Dim StrItemRow1 = dtRow2("Stock ID").ToString()

                    ' A Stock ID of "00" marks a line without a stock item and is stored as an
                    ' empty ID. Any other value, including an empty cell, is kept as read.
                    If StrItemRow1 = "00" Then
                        StrAcStockID = String.Empty
                    Else
                        StrAcStockID = dtRow2("Stock ID").ToString()
                    End If

                    Dim StrAcStockUOMID As String = dtRow2("UOM ID").ToString()
                    Dim StrItemRemark1 As String = dtRow2("Item Remark 1").ToString()


                    ' Defaults used when the matching cell is empty.
                    Dim ItemQuantity As Decimal = 0
                    Dim ItemUnitPrice As Decimal = 0
                    Dim ItemDiscountAmount As Decimal = 0

                    Dim StrDiscount As String = dtRow2("Discount").ToString()

                    ' Never changed below, so every percentage-based WithGST figure in this loop
                    ' equals its without-GST value. For example, a unit price of 50 gives
                    ' ItemUnitPriceWithGST 50 + (50 * 0) / 100 = 50.
                    Dim ItemGSTPercent As Decimal = 0
                    Dim ItemIsGSTInclusive As String = "N"

                    ' eInvoice data fields
                    Dim StrItemClassification As String = dtRow2("Classification").ToString()
                    ' Per-line tax type from the same column that produced the document-level type
                    ' above.
                    Dim StrEInvoiceItemTaxTypeID As String = SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(dtRow2, "Tax Type ID")
                    Dim StrItemTaxID As String = dtRow2("Tax").ToString()
                    ' Read as an integer flag: 0 or an empty cell gives "N", and any other value
                    ' such as 1 gives "Y".
                    Dim ItemTaxInclusive As Integer = 0
                    Dim ItemTaxAmount As Decimal = 0

                    Dim StrItemRemark23 As String = dtRow2("Amount").ToString()

                    Dim ItemGrossTotalWithGST As Decimal = 0

                    Dim decNum As Decimal = 0

                    ' DBNull and empty cells give an empty string here, so a missing Quantity,
                    ' Unit Price, Discount, TaxAmt or Amount stays 0. Text that is not numeric
                    ' throws and fails the document.
                    If Not String.IsNullOrEmpty(dtRow2("Quantity").ToString()) Then
                        ItemQuantity = Convert.ToDecimal(dtRow2("Quantity"))
                    End If

                    If Not String.IsNullOrEmpty(dtRow2("Unit Price").ToString()) Then
                        ItemUnitPrice = Convert.ToDecimal(dtRow2("Unit Price"))
                    End If

                    If Not String.IsNullOrEmpty(dtRow2("Discount").ToString()) Then
                        ItemDiscountAmount = Convert.ToDecimal(dtRow2("Discount"))
                    End If


                    If Not String.IsNullOrEmpty(dtRow2("TaxInclusive").ToString()) Then
                        ' Convert.ToInt32 throws FormatException on text such as "yes" or "1.5",
                        ' which fails the document through the Catch.
                        ItemTaxInclusive = Convert.ToInt32(dtRow2("TaxInclusive"))
                    End If

                    If ItemTaxInclusive = 0 Then
                        ItemIsGSTInclusive = "N"
                    Else
                        ItemIsGSTInclusive = "Y"
                    End If


                    ' TaxAmt is taken as given from the file and not recomputed from a rate.
                    If Not String.IsNullOrEmpty(dtRow2("TaxAmt").ToString()) Then
                        ItemTaxAmount = Convert.ToDecimal(dtRow2("TaxAmt"))
                    End If

                    ' The file's Amount is the line's gross total. It is not derived from quantity
                    ' times unit price, so those two columns can disagree with it without any
                    ' check.
                    If Not String.IsNullOrEmpty(dtRow2("Amount").ToString()) Then
                        ItemGrossTotalWithGST = Convert.ToDecimal(dtRow2("Amount"))
                    End If


                    Dim newDetail As New SmartAcc.DynaMod.Models.AcCusDebitNoteD()


                    ' Each import creates a new random line key, so importing the same file twice
                    ' yields different line IDs.
                    newDetail.AcCusDebitNoteDID = Guid.NewGuid().ToString()

                    newDetail.AcCusDebitNoteMID = newDebitNoteM.AcCusDebitNoteMID
                    newDetail.ItemNo = itemCount
                    newDetail.ItemDisplaySeq = CInt(itemCount)
                    newDetail.AcCompanyID = StrAcCompanyID
                    newDetail.AcStockID = StrAcStockID
                    newDetail.AcStockUOMID = StrAcStockUOMID
                    newDetail.ItemUnitPrice = ItemUnitPrice
                    newDetail.ItemQuantity = ItemQuantity

                    ' Amount is rounded half away from zero to two places and used as both gross
                    ' total and total price, so a discount does not reduce ItemTotalPrice. For
                    ' example, an Amount of 100.005 gives 100.01 for both.
                    newDetail.ItemGrossTotal = Math.Round(ItemGrossTotalWithGST, 2, MidpointRounding.AwayFromZero)
                    newDetail.ItemDiscountType = ItemDiscountAmount.ToString()
                    newDetail.ItemDiscountAmount = ItemDiscountAmount
                    newDetail.ItemTotalPrice = Math.Round(ItemGrossTotalWithGST, 2, MidpointRounding.AwayFromZero)
                    newDetail.ItemCurrencyRate = docCurrencyRate
                    ' Local amounts are each rounded separately after multiplying by the document
                    ' rate. For example, a gross of 100.01 at rate 4.2 gives 420.042, stored as
                    ' 420.04.
                    newDetail.ItemLocalGrossTotal = Math.Round(newDetail.ItemGrossTotal * newDetail.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    newDetail.ItemLocalDiscountAmount = Math.Round(newDetail.ItemDiscountAmount * newDetail.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    newDetail.ItemLocalTotalPrice = Math.Round(newDetail.ItemTotalPrice * newDetail.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    newDetail.ItemRemark1 = StrItemRemark1
                    newDetail.ItemRemark2 = String.Empty
                    newDetail.MatchIsActive = "N"
                    newDetail.MatchType = String.Empty
                    newDetail.MatchDocumentNo = String.Empty
                    newDetail.MatchItemNo = 0
                    newDetail.CreateBy = dataSettingUserName
                    newDetail.CreateDate = dateTimeNow
                    newDetail.EditBy = dataSettingUserName
                    newDetail.EditDate = dateTimeNow
                    newDetail.Stamp = 0
                    newDetail.AcTaxID = StrItemTaxID
                    newDetail.ItemIsGSTInclusive = ItemIsGSTInclusive
                    newDetail.ItemIsCapitalGoods = "N"
                    newDetail.ItemGSTPercent = ItemGSTPercent
                    ' The price as read from the file is kept unchanged as the input price and as
                    ' the without-GST price.
                    newDetail.ItemUnitPriceInput = newDetail.ItemUnitPrice

                    newDetail.ItemUnitPriceWithGST = newDetail.ItemUnitPrice + ((newDetail.ItemUnitPrice * ItemGSTPercent) / 100)
                    newDetail.ItemUnitPriceWithoutGST = newDetail.ItemUnitPrice

                    newDetail.ItemGrossTotalWithGST = Math.Round((newDetail.ItemGrossTotal + ((newDetail.ItemGrossTotal * ItemGSTPercent) / 100)), 2, MidpointRounding.AwayFromZero)
                    newDetail.ItemGrossTotalWithoutGST = newDetail.ItemGrossTotal

                    newDetail.ItemDiscountAmountWithGST = Math.Round((newDetail.ItemDiscountAmount + ((newDetail.ItemDiscountAmount * ItemGSTPercent) / 100)), 2, MidpointRounding.AwayFromZero)
                    newDetail.ItemDiscountAmountWithoutGST = newDetail.ItemDiscountAmount

                    ' Adds the file's TaxAmt without rounding. For example, a total price of
                    ' 100.01 with TaxAmt 6 gives 106.01, and at rate 4.2 the local value is
                    ' round(445.242) = 445.24.
                    newDetail.ItemTotalPriceWithGST = newDetail.ItemTotalPrice + ItemTaxAmount
                    newDetail.ItemTotalPriceWithoutGST = newDetail.ItemTotalPrice
                    newDetail.ItemGSTAmount = ItemTaxAmount
                    ' The line's tax amount comes from TaxAmt, while ItemGSTPercent stays 0.
                    ' Tax-inclusive totals therefore rest on TaxAmt and not on the percentage
                    ' columns.
                    newDetail.ItemLocalGSTAmount = Math.Round(ItemTaxAmount * newDetail.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    newDetail.ItemLocalGrossTotalWithGST = Math.Round(newDetail.ItemGrossTotalWithGST * newDetail.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    newDetail.ItemLocalGrossTotalWithoutGST = Math.Round(newDetail.ItemGrossTotalWithoutGST * newDetail.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    newDetail.ItemLocalDiscountAmountWithGST = Math.Round(newDetail.ItemDiscountAmountWithGST * newDetail.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    newDetail.ItemLocalDiscountAmountWithoutGST = Math.Round(newDetail.ItemDiscountAmountWithoutGST * newDetail.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)

                    newDetail.ItemLocalTotalPriceWithGST = Math.Round(newDetail.ItemTotalPriceWithGST * newDetail.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    newDetail.ItemLocalTotalPriceWithoutGST = Math.Round(newDetail.ItemTotalPriceWithoutGST * newDetail.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)

                    ' Line sales and GST accounts come from company settings, not from the file.
                    newDetail.AccountNoItem = compSetting.AccountNoSales
                    newDetail.AccountNoGST = compSetting.AccountNoGSTOutputControl
                    newDetail.AcAccountDepartmentID = compSetting.AcAccountDepartmentID
                    newDetail.AcAccountJobID = compSetting.AcAccountJobID
                    newDetail.AcTariffID = String.Empty
                    newDetail.StockBarcode = String.Empty
                    newDetail.ItemRemark3 = String.Empty

                    ' eInvoice data fields
                    newDetail.AcEInvoiceItemClassificationID = StrItemClassification

                    ' Descriptions longer than 300 characters are cut to the first 300.
                    ' ItemRemark1 comes from ToString, so it is never Nothing here.
                    If newDetail.ItemRemark1.Length <= 300 Then
                        newDetail.EInvoiceItemDescription = newDetail.ItemRemark1
                    Else
                        newDetail.EInvoiceItemDescription = newDetail.ItemRemark1.Substring(0, 300)
                    End If

                    ' The eInvoice unit price is the price without tax, and the eInvoice tax rate
                    ' on the next lines is the same 0 percent.
                    newDetail.EInvoiceItemUnitPrice = newDetail.ItemUnitPriceWithoutGST

                    newDetail.AcEInvoiceItemTaxTypeID = StrEInvoiceItemTaxTypeID

                    newDetail.EInvoiceItemTaxRate = newDetail.ItemGSTPercent

                    newDetail.EInvoiceItemTaxAmount = newDetail.ItemGSTAmount
                    newDetail.EInvoiceItemTaxExemptionDetails = String.Empty

                    ' The exemption details were just set to empty, so any line typed "E" always
                    ' triggers this warning. The warning is only logged, and the import continues.
                    If newDetail.AcEInvoiceItemTaxTypeID = "E" AndAlso String.IsNullOrEmpty(newDetail.EInvoiceItemTaxExemptionDetails) Then
                        DoAddLog($"   WARNING: Item No {newDetail.ItemNo.ToString()} has Tax Type {newDetail.AcEInvoiceItemTaxTypeID} without Details of Tax Exemption. MyInvois will reject the submission.")
                    End If

                    newDetail.EInvoiceItemAmountExemptedFromTax = 0
                    ' Subtotal and total excluding tax both equal the rounded Amount, because
                    ' gross total and total price hold the same value.
                    newDetail.EInvoiceItemSubTotal = newDetail.ItemGrossTotalWithoutGST
                    newDetail.EInvoiceItemTotalExcludingTax = newDetail.ItemTotalPriceWithoutGST
                    newDetail.EInvoiceItemQuantity = newDetail.ItemQuantity

                    ' The unit of measure is cut to its first 5 characters, so a UOM of "PIECES"
                    ' becomes "PIECE".
                    If newDetail.AcStockUOMID.Length <= 5 Then
                        newDetail.EInvoiceItemMeasurement = newDetail.AcStockUOMID
                    Else
                        newDetail.EInvoiceItemMeasurement = newDetail.AcStockUOMID.Substring(0, 5)
                    End If

                    ' decNum is never changed after its declaration, so the eInvoice discount rate
                    ' is always 0 while the discount amount is passed through.
                    newDetail.EInvoiceItemDiscountRate = decNum
                    newDetail.EInvoiceItemDiscountAmount = newDetail.ItemDiscountAmount
                    newDetail.EInvoiceItemFeeChargeRate = 0
                    newDetail.EInvoiceItemFeeChargeAmount = 0
                    newDetail.EInvoiceItemProductTariffCode = String.Empty
                    newDetail.AcEInvoiceItemOriginCountryID = String.Empty

                    ' Lines are appended in detail-table row order, which matches ItemNo.
                    newDebitNoteD.Add(newDetail)

                Next
                'GL5a% - End assigning value into detail colums

                newDebitNoteM.DocumentItemGrossTotal = newDebitNoteD.Sum(Function(x) x.ItemGrossTotal)
                ' Together with the gross-total sum just above, these replace the zero
                ' placeholders with sums over the lines. Enumerable.Sum returns 0 for an empty
                ' list, so a header with no detail rows totals 0.
                newDebitNoteM.DocumentItemDiscountTotal = newDebitNoteD.Sum(Function(x) x.ItemDiscountAmount)
                newDebitNoteM.DocumentItemTotalPrice = newDebitNoteD.Sum(Function(x) x.ItemTotalPrice)

                newDebitNoteM.DocumentDiscountType = String.Empty
                newDebitNoteM.DocumentDiscountAmount = 0

                ' Net amount is the sum of each line's total price plus its TaxAmt. For example,
                ' lines of 106.01 and 53.00 give 159.01, and with cent balance and discount at 0
                ' the final amount equals it.
                newDebitNoteM.DocumentNetAmount = newDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                newDebitNoteM.DocumentCentBalance = 0
                newDebitNoteM.DocumentFinalAmount = newDebitNoteM.DocumentNetAmount
                newDebitNoteM.DocumentLocalItemTotalPrice = newDebitNoteD.Sum(Function(x) x.ItemLocalTotalPrice)

                newDebitNoteM.DocumentLocalDiscountAmount = 0
                ' Sums already-rounded local line values instead of converting the document total,
                ' so it can differ by cents from net times rate. Two lines of 0.01 at rate 1.5
                ' each round to 0.02, giving 0.04 where 0.02 * 1.5 would be 0.03.
                newDebitNoteM.DocumentLocalNetAmount = newDebitNoteD.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                newDebitNoteM.DocumentLocalCentBalance = 0
                newDebitNoteM.DocumentLocalFinalAmount = newDebitNoteM.DocumentLocalNetAmount
                newDebitNoteM.DocumentItemGrossTotalWithGST = newDebitNoteD.Sum(Function(x) x.ItemGrossTotalWithGST)
                newDebitNoteM.DocumentItemGrossTotalWithoutGST = newDebitNoteD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                newDebitNoteM.DocumentItemDiscountAmountWithGST = newDebitNoteD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                newDebitNoteM.DocumentItemDiscountAmountWithoutGST = newDebitNoteD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                newDebitNoteM.DocumentItemTotalPriceWithGST = newDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                newDebitNoteM.DocumentItemTotalPriceWithoutGST = newDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                newDebitNoteM.DocumentItemGSTAmount = newDebitNoteD.Sum(Function(x) x.ItemGSTAmount)
                newDebitNoteM.DocumentItemLocalGSTAmount = newDebitNoteD.Sum(Function(x) x.ItemLocalGSTAmount)
                newDebitNoteM.DocumentLocalItemGrossTotal = newDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotal)
                newDebitNoteM.DocumentLocalItemGrossTotalWithGST = newDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                newDebitNoteM.DocumentLocalItemGrossTotalWithoutGST = newDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                newDebitNoteM.DocumentLocalItemDiscountTotalWithGST = newDebitNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                newDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST = newDebitNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                ' eInvoice data fields
                newDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                ' Per-tax-type and exemption figures are reset, and no per-tax-type breakdown is
                ' built here.
                newDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                newDebitNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                newDebitNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' The eInvoice discount total is the sum of line discounts without tax. It is
                ' reported separately and is not subtracted from the net amount, which comes from
                ' total prices that already ignore the discount.
                newDebitNoteM.EInvoiceTotalDiscountValue = newDebitNoteM.DocumentItemDiscountAmountWithoutGST
                newDebitNoteM.EInvoiceTotalFeeChargeAmount = 0
                newDebitNoteM.EInvoiceRoundingAmount = 0
                newDebitNoteM.EInvoiceTotalTaxAmount = newDebitNoteM.DocumentItemGSTAmount
                newDebitNoteM.EInvoiceTotalNetAmount = newDebitNoteM.DocumentItemTotalPriceWithoutGST
                ' DocumentDiscountAmount is 0, so this equals the total without tax. For example,
                ' line totals of 100.01 and 50.00 with 9.00 tax give 150.01 excluding and 159.01
                ' including tax.
                newDebitNoteM.EInvoiceTotalExcludingTax = newDebitNoteM.DocumentItemTotalPriceWithoutGST - newDebitNoteM.DocumentDiscountAmount
                newDebitNoteM.EInvoiceTotalIncludingTax = newDebitNoteM.EInvoiceTotalExcludingTax + newDebitNoteM.DocumentItemGSTAmount
                ' Payable equals the document final amount, which in turn equals the net amount
                ' including tax.
                newDebitNoteM.EInvoiceTotalPayableAmount = newDebitNoteM.DocumentFinalAmount

                ' The outputs are replaced on every header pass, so callers that need each
                ' document must pass one header row per call.
                paramAcCusDebitNoteM = newDebitNoteM
                paramAcCusDebitNoteD = newDebitNoteD
            Next

            'GL6% - End assigning value into header colums




            DoCalculate = True

        Catch ex As Exception
            ' Parse, conversion and customer-lookup failures all end here. No partial result is
            ' rolled back from the ByRef outputs.
            ' A date or amount that does not convert fails the document like a zero currency
            ' rate, so the caller sends the file to Error. Any other exception stops the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                isHasError = True
                ErrorMsg = ex.Message
            End If
            ' paramError receives the message for every exception type, including those that do
            ' not set isHasError.
            paramError = ex.Message
            DoCalculate = False

        End Try

    End Function


End Class
