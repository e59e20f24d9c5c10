Imports ValbeRo.EldeNix.DynaMod.Models

Partial Public Class SmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE
 Inherits SmartIntegrationTaskBase

#Region "DoCalculate"
    ''' <summary>
    ''' Builds one refund note header, its stock lines and one payment line from the spreadsheet
    ''' tables. It returns True only if every header row was built without an exception. On failure
    ''' it returns False, and paramError holds only the exception message. The ByRef outputs are
    ''' left at whatever the last fully built row set, or untouched if the first row fails.
    ''' </summary>
    Private Function DoCalculate(paramCusRefundNoteM As DataTable, paramCusRefundNoteD As DataTable, ByRef paramAcCusRefundNoteM As AcCusRefundNoteM, ByRef paramAcCusRefundNoteD As List(Of AcCusRefundNoteD), ByRef paramAcCusRefundNotePay As AcCusRefundNotePay, paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' ret only turns True after the loop has finished every header row, and the Catch sets it
        ' back to False, so a run that stops part way never reports success. An empty header table
        ' skips the loop entirely, so the method returns True and leaves all three ByRef outputs
        ' as the caller passed them.
        Dim ret As Boolean = False

        ' One Try surrounds both loops, so no single row is recovered on its own. The first
        ' exception from a column read, a conversion, a lookup or the customer load ends the run
        ' for every remaining row. paramError is written only in the Catch, so after a successful
        ' run it keeps whatever value the caller gave it.
        Try
            ' This name is written as both creator and editor on every record the import builds.
            Dim createBy As String = "SMART"
            ' One timestamp is shared by the header, its lines and the payment line, so all of
            ' them carry the same create and edit date.
            Dim createDate As Date = Now

            ' Each header row is built against every row of paramCusRefundNoteD, because the
            ' detail rows are not filtered by document number. The ByRef outputs are replaced at
            ' the end of each pass, so after the loop they hold only the note from the last header
            ' row.
            For Each row As DataRow In paramCusRefundNoteM.Rows

                '從 DataTable (excel) 中取出欄位值
                Dim strAcCompanyID As String = AcCompanyID
                ' This value becomes the header key. It is copied onto every line and the payment
                ' line, so it ties the three records together.
                Dim strDocumentNumber As String = row.Item("Document Number").ToString
                ' Reading a column by name requires the table to have a column with that heading,
                ' or Item throws and the Catch ends the run. A present but empty or DBNull cell
                ' becomes an empty string through ToString. That empty string is stored and passed
                ' on as it is, here to AcCusInvoiceMID and the validation lookup.
                Dim strDocumentNumber_Original As String = row.Item("Document Number Original").ToString
                ' The payment method id is not placed on the header. It is held until the lines
                ' are summed, then used to look up the method's accounts and to set
                ' AcBillPaymentMethodID on the single payment line.
                Dim strBillPaymentMethodID As String = row.Item("Bill Payment Method ID").ToString
                ' The date must be exactly yyyy-MM-dd. Any other format throws a FormatException
                ' and fails the whole import.
                Dim dtDocumentDate As Date = Date.ParseExact(row.Item("Document Date").ToString, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                ' The location goes onto the header, and the payment line later reads it back from
                ' the header, so both records carry the same location.
                Dim strAcLocationID As String = row.Item("Location ID").ToString
                Dim strAcCustomerID As String = row.Item("Customer ID").ToString
                Dim strAcSalesmanID As String = row.Item("Salesman ID").ToString
                ' The terms value is stored on the header as it reads, and nothing in this method
                ' looks it up or checks it.
                Dim strAcTermsID As String = row.Item("TERMS").ToString
                ' The reference text fills two header fields, DocumentReason and RefDocumentNo, so
                ' both hold the same value on an imported note.
                Dim strDocumentReference As String = row.Item("Document Reference").ToString
                Dim strDocumentRemark As String = row.Item("Document Remark").ToString

                'other setting

                Dim objAcCusRefundNoteM As New AcCusRefundNoteM
                ' These three objects are created fresh for each header row, so nothing from an
                ' earlier row leaks into them. They are handed to the ByRef outputs only at the
                ' end of the pass.
                Dim lstAcDNoteD As New List(Of AcCusRefundNoteD)
                Dim objAcCusRefundNotePay As New AcCusRefundNotePay
                ' These locals only give the parameters new names. Every header row reads its
                ' accounts, department, job and supplier e-invoice details from the same company
                ' setting, and its e-invoice version from the same API client.
                Dim objSmartCompanySystemSetting As SmartCompanySystemSetting = paramCompanySetting
                Dim objEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                ' The customer is loaded before the header is filled because the ship-to fields
                ' and all buyer e-invoice fields are copied from it.
                Dim objSmartCustomer As AcCustomer = New AcCustomer(strAcCustomerID, myConnection)

                'header
                objAcCusRefundNoteM.AcCusRefundNoteMID = strDocumentNumber
                ' The same Customer ID that loaded objSmartCustomer above is stored here, so the
                ' ship-to and buyer e-invoice fields describe the customer the note is written
                ' for.
                objAcCusRefundNoteM.AcCustomerID = strAcCustomerID
                objAcCusRefundNoteM.AcLocationID = strAcLocationID
                objAcCusRefundNoteM.DocumentDate = dtDocumentDate

                objAcCusRefundNoteM.AcTermID = strAcTermsID

                objAcCusRefundNoteM.AcSalesmanID = strAcSalesmanID
                ' These totals are placeholders. They are recomputed from the lines once the
                ' detail loop has finished.
                objAcCusRefundNoteM.DocumentItemGrossTotal = 0
                objAcCusRefundNoteM.DocumentItemDiscountTotal = 0
                objAcCusRefundNoteM.DocumentItemTotalPrice = 0
                objAcCusRefundNoteM.DocumentDiscountType = String.Empty
                objAcCusRefundNoteM.DocumentDiscountAmount = 0
                objAcCusRefundNoteM.DocumentNetAmount = 0
                objAcCusRefundNoteM.DocumentCentBalance = 0
                objAcCusRefundNoteM.DocumentFinalAmount = 0
                ' The document currency is fixed with a rate of 1, while the e-invoice currency
                ' below comes from the company setting.
                objAcCusRefundNoteM.AcCurrencyID = "MYR"
                ' The payment line copies this rate into its ItemCurrencyRate, and each line sets
                ' its own rate to 1 as well, so document and local figures match across all three
                ' records.
                objAcCusRefundNoteM.CurrencyRate = 1
                objAcCusRefundNoteM.DocumentLocalItemTotalPrice = 0
                objAcCusRefundNoteM.DocumentLocalDiscountAmount = 0
                objAcCusRefundNoteM.DocumentLocalNetAmount = 0
                objAcCusRefundNoteM.DocumentLocalCentBalance = 0
                objAcCusRefundNoteM.DocumentLocalFinalAmount = 0
                objAcCusRefundNoteM.AcCusInvoiceMID = strDocumentNumber_Original
                objAcCusRefundNoteM.DocumentReason = strDocumentReference
                objAcCusRefundNoteM.RefDocumentNo = strDocumentReference
                objAcCusRefundNoteM.DocumentRemark = strDocumentRemark
                objAcCusRefundNoteM.ExtraRemark1 = String.Empty
                objAcCusRefundNoteM.ExtraRemark2 = String.Empty
                objAcCusRefundNoteM.ExtraRemark3 = String.Empty
                objAcCusRefundNoteM.ExtraRemark4 = String.Empty
                objAcCusRefundNoteM.DocumentNote = String.Empty
                ' Flags across these records are the strings "Y" and "N". IsCancel starts at "N",
                ' so every imported note is created as an uncancelled document.
                objAcCusRefundNoteM.IsCancel = "N"
                objAcCusRefundNoteM.DocumentYourReference = String.Empty
                objAcCusRefundNoteM.ShipToRemark = String.Empty
                objAcCusRefundNoteM.ShipToShipVia = String.Empty
                ' The ship-to block is filled from the customer record as it stands when the run
                ' loads it. ShipToRemark and ShipToShipVia above have no source in the sheet and
                ' stay empty.
                objAcCusRefundNoteM.ShipToAddress1 = objSmartCustomer.ShipToAddress1
                objAcCusRefundNoteM.ShipToAddress2 = objSmartCustomer.ShipToAddress2
                objAcCusRefundNoteM.ShipToAddress3 = objSmartCustomer.ShipToAddress3
                objAcCusRefundNoteM.ShipToAddress4 = objSmartCustomer.ShipToAddress4
                objAcCusRefundNoteM.ShipToPhone1 = objSmartCustomer.ShipToPhone1
                objAcCusRefundNoteM.ShipToPhone2 = objSmartCustomer.ShipToPhone2
                objAcCusRefundNoteM.ShipToFax = objSmartCustomer.ShipToFax
                objAcCusRefundNoteM.ShipToContact1 = objSmartCustomer.ShipToContact1
                objAcCusRefundNoteM.ShipToContact2 = objSmartCustomer.ShipToContact2
                objAcCusRefundNoteM.ShipToAttention = objSmartCustomer.ShipToAttention
                ' All four audit fields use the shared createBy and createDate, so the record
                ' shows the import as both creator and last editor at the same instant.
                objAcCusRefundNoteM.CreateBy = createBy
                objAcCusRefundNoteM.CreateDate = createDate
                objAcCusRefundNoteM.EditBy = createBy
                objAcCusRefundNoteM.EditDate = createDate
                ' A stamp of 0 marks a newly built record. The lines and the payment line start at
                ' 0 too.
                objAcCusRefundNoteM.Stamp = 0
                objAcCusRefundNoteM.AcCountryID = String.Empty
                objAcCusRefundNoteM.AcCompanyID = strAcCompanyID
                ' The header is marked as not GST-enabled and carries no tax code or rate. The tax
                ' figures still come in through the TaxAmt column, passing from each line's
                ' ItemGSTAmount into DocumentItemGSTAmount.
                objAcCusRefundNoteM.IsEnableGST = "N"
                objAcCusRefundNoteM.DocumentItemGrossTotalWithGST = 0
                objAcCusRefundNoteM.DocumentItemGrossTotalWithoutGST = 0
                objAcCusRefundNoteM.DocumentItemDiscountAmountWithGST = 0
                objAcCusRefundNoteM.DocumentItemDiscountAmountWithoutGST = 0
                objAcCusRefundNoteM.DocumentItemTotalPriceWithGST = 0
                objAcCusRefundNoteM.DocumentItemTotalPriceWithoutGST = 0
                objAcCusRefundNoteM.DocumentItemGSTAmount = 0
                objAcCusRefundNoteM.DocumentItemLocalGSTAmount = 0
                objAcCusRefundNoteM.DocumentLocalItemGrossTotal = 0
                objAcCusRefundNoteM.DocumentLocalItemGrossTotalWithGST = 0
                objAcCusRefundNoteM.DocumentLocalItemGrossTotalWithoutGST = 0
                objAcCusRefundNoteM.DocumentLocalItemDiscountTotalWithGST = 0
                objAcCusRefundNoteM.DocumentLocalItemDiscountTotalWithoutGST = 0
                ' The debtor control, sales discount and sales tax accounts come from the company
                ' setting, not from the customer. The department and job set here are also written
                ' on every line, and the payment line reads them back from this header.
                objAcCusRefundNoteM.AccountNoTrade = objSmartCompanySystemSetting.AccountNoTradeDebtorControl
                objAcCusRefundNoteM.AcAccountDepartmentID = objSmartCompanySystemSetting.AcAccountDepartmentID
                objAcCusRefundNoteM.AcAccountJobID = objSmartCompanySystemSetting.AcAccountJobID
                objAcCusRefundNoteM.AccountNoDiscount = objSmartCompanySystemSetting.AccountNoSalesDiscount
                objAcCusRefundNoteM.AccountNoTax = objSmartCompanySystemSetting.AccountNoSalesTax
                ' Cent rounding is off. This matches DocumentCentBalance and
                ' DocumentLocalCentBalance staying 0 when the totals are worked out after the
                ' lines.
                objAcCusRefundNoteM.IsRoundCent = "N"
                objAcCusRefundNoteM.ExportDeclarationNumber = String.Empty
                objAcCusRefundNoteM.IsEnableSVT = "N"
                objAcCusRefundNoteM.IsEnableSLT = "N"
                objAcCusRefundNoteM.SSTExemptionCertNumber = String.Empty
                objAcCusRefundNoteM.AcShippingMethodID = String.Empty
                '
                If objSmartCompanySystemSetting.IsEInvoiceMYSEffective(dtDocumentDate) Then
                    objAcCusRefundNoteM.IsEnableEInvoiceMYS = "Y"
                Else
                    objAcCusRefundNoteM.IsEnableEInvoiceMYS = "N"
                End If
                ' Every imported note starts in this flow state, whether or not
                ' IsEnableEInvoiceMYS was set to "Y".
                objAcCusRefundNoteM.AcEInvoiceDocumentFlowID = "Ready to Submit"
                ' The e-invoice status fields, and the submission, polling and cancel fields
                ' further down, start empty, zero or Nothing. They describe a document that has
                ' not yet been submitted.
                objAcCusRefundNoteM.AcEInvoiceDocumentStatusID = String.Empty
                objAcCusRefundNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty
                objAcCusRefundNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                objAcCusRefundNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                objAcCusRefundNoteM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                objAcCusRefundNoteM.EInvoiceEligibleSubmitDateFrom = Nothing
                objAcCusRefundNoteM.EInvoiceEligibleSubmitDateTo = Nothing
                objAcCusRefundNoteM.EInvoiceEligibleScheduledSubmitDate = Nothing
                objAcCusRefundNoteM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                objAcCusRefundNoteM.EInvoiceEligibleRequestRejectDateTo = Nothing
                objAcCusRefundNoteM.EInvoiceEligibleCancelDateFrom = Nothing
                objAcCusRefundNoteM.EInvoiceEligibleCancelDateTo = Nothing
                ' The note is built as a standalone e-invoice, so the consolidated date ranges
                ' above and the consolidated document number stay empty.
                objAcCusRefundNoteM.IsConsolidatedEInvoice = "N"
                objAcCusRefundNoteM.EInvoiceDocumentNumber_Consolidated = Nothing
                ' Supplier identity fields come from the company setting, and the matching buyer
                ' fields come from the customer record. Each _Supplier field below has a _Buyer
                ' twin filled in the same way.
                objAcCusRefundNoteM.EInvoiceRegName_Supplier = objSmartCompanySystemSetting.EInvoiceRegName
                objAcCusRefundNoteM.EInvoiceRegName_Buyer = objSmartCustomer.EInvoiceRegName
                objAcCusRefundNoteM.EInvoiceRegTIN_Supplier = objSmartCompanySystemSetting.EInvoiceRegTIN
                objAcCusRefundNoteM.EInvoiceRegNumber_Supplier = objSmartCompanySystemSetting.EInvoiceRegNumber
                objAcCusRefundNoteM.EInvoiceSupplierIsMalaysian = objSmartCompanySystemSetting.EInvoiceIsMalaysian
                objAcCusRefundNoteM.EInvoiceSupplierRegType = objSmartCompanySystemSetting.EInvoiceRegType
                objAcCusRefundNoteM.EInvoiceSupplierRegNumber_NRIC = objSmartCompanySystemSetting.EInvoiceRegNumber_NRIC
                objAcCusRefundNoteM.EInvoiceSupplierRegNumber_PASSPORT = objSmartCompanySystemSetting.EInvoiceRegNumber_PASSPORT
                objAcCusRefundNoteM.EInvoiceSupplierRegNumber_BRN = objSmartCompanySystemSetting.EInvoiceRegNumber_BRN
                objAcCusRefundNoteM.EInvoiceSupplierRegNumber_ARMY = objSmartCompanySystemSetting.EInvoiceRegNumber_ARMY
                ' An empty or missing SST number is stored as "NA" rather than left blank. The
                ' tourism tax number and the buyer SST number below follow the same rule.
                If Not String.IsNullOrEmpty(objSmartCompanySystemSetting.EInvoiceRegSSTNumber) Then
                    objAcCusRefundNoteM.EInvoiceRegSSTNumber_Supplier = objSmartCompanySystemSetting.EInvoiceRegSSTNumber
                Else
                    objAcCusRefundNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If
                If Not String.IsNullOrEmpty(objSmartCompanySystemSetting.EInvoiceRegTourismTaxRegNumber) Then
                    objAcCusRefundNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = objSmartCompanySystemSetting.EInvoiceRegTourismTaxRegNumber
                Else
                    objAcCusRefundNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If
                objAcCusRefundNoteM.EInvoiceRegEmail_Supplier = objSmartCompanySystemSetting.EInvoiceRegEmail
                objAcCusRefundNoteM.AcEInvoiceSupplierMSICID_Supplier = objSmartCompanySystemSetting.AcEInvoiceSupplierMSICID
                objAcCusRefundNoteM.EInvoiceRegBusinessActivityDescription_Supplier = objSmartCompanySystemSetting.EInvoiceRegBusinessActivityDescription
                ' Apart from the SST number, the buyer identity fields are copied straight from
                ' the customer with no "NA" fallback, so an empty customer value stays empty here.
                objAcCusRefundNoteM.EInvoiceRegTIN_Buyer = objSmartCustomer.EInvoiceRegTIN
                objAcCusRefundNoteM.EInvoiceRegNumber_Buyer = objSmartCustomer.EInvoiceRegNumber
                objAcCusRefundNoteM.EInvoiceBuyerIsMalaysian = objSmartCustomer.EInvoiceIsMalaysian
                objAcCusRefundNoteM.EInvoiceBuyerRegType = objSmartCustomer.EInvoiceRegType
                objAcCusRefundNoteM.EInvoiceBuyerRegNumber_NRIC = objSmartCustomer.EInvoiceRegNumber_NRIC
                objAcCusRefundNoteM.EInvoiceBuyerRegNumber_PASSPORT = objSmartCustomer.EInvoiceRegNumber_PASSPORT
                objAcCusRefundNoteM.EInvoiceBuyerRegNumber_BRN = objSmartCustomer.EInvoiceRegNumber_BRN
                objAcCusRefundNoteM.EInvoiceBuyerRegNumber_ARMY = objSmartCustomer.EInvoiceRegNumber_ARMY
                If Not String.IsNullOrEmpty(objSmartCustomer.EInvoiceRegSSTNumber) Then
                    objAcCusRefundNoteM.EInvoiceRegSSTNumber_Buyer = objSmartCustomer.EInvoiceRegSSTNumber
                Else
                    objAcCusRefundNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If
                objAcCusRefundNoteM.EInvoiceRegEmail_Buyer = objSmartCustomer.EInvoiceRegEmail
                ' Address lines, postal zone, city, state and country follow the same split: the
                ' supplier's come from the company setting and the buyer's from the customer.
                objAcCusRefundNoteM.EInvoiceAddressLine0_Supplier = objSmartCompanySystemSetting.EInvoiceAddressLine0
                objAcCusRefundNoteM.EInvoiceAddressLine1_Supplier = objSmartCompanySystemSetting.EInvoiceAddressLine1
                objAcCusRefundNoteM.EInvoiceAddressLine2_Supplier = objSmartCompanySystemSetting.EInvoiceAddressLine2
                objAcCusRefundNoteM.EInvoiceAddressPostalZone_Supplier = objSmartCompanySystemSetting.EInvoiceAddressPostalZone
                objAcCusRefundNoteM.EInvoiceAddressCityName_Supplier = objSmartCompanySystemSetting.EInvoiceAddressCityName
                objAcCusRefundNoteM.AcEInvoiceAddressStateID_Supplier = objSmartCompanySystemSetting.AcEInvoiceAddressStateID
                objAcCusRefundNoteM.AcEInvoiceAddressCountryID_Supplier = objSmartCompanySystemSetting.AcEInvoiceAddressCountryID
                objAcCusRefundNoteM.EInvoiceAddressLine0_Buyer = objSmartCustomer.EInvoiceAddressLine0
                objAcCusRefundNoteM.EInvoiceAddressLine1_Buyer = objSmartCustomer.EInvoiceAddressLine1
                objAcCusRefundNoteM.EInvoiceAddressLine2_Buyer = objSmartCustomer.EInvoiceAddressLine2
                objAcCusRefundNoteM.EInvoiceAddressPostalZone_Buyer = objSmartCustomer.EInvoiceAddressPostalZone
                objAcCusRefundNoteM.EInvoiceAddressCityName_Buyer = objSmartCustomer.EInvoiceAddressCityName
                objAcCusRefundNoteM.AcEInvoiceAddressStateID_Buyer = objSmartCustomer.AcEInvoiceAddressStateID
                objAcCusRefundNoteM.AcEInvoiceAddressCountryID_Buyer = objSmartCustomer.AcEInvoiceAddressCountryID
                objAcCusRefundNoteM.EInvoiceRegContactNumber_Supplier = objSmartCompanySystemSetting.EInvoiceRegContactNumber
                objAcCusRefundNoteM.EInvoiceRegContactNumber_Buyer = objSmartCustomer.EInvoiceRegContactNumber
                ' This version property is the only thing this method reads from the API client.
                objAcCusRefundNoteM.EInvoiceVersion = objEInvoiceApiClient.EInvoiceVersion
                ' The document type code is fixed for every note this import builds, whatever the
                ' sheet holds.
                objAcCusRefundNoteM.AcEInvoiceDocumentTypeID = "04"
                ' The e-invoice document number is the same as the note number taken from
                ' "Document Number".
                objAcCusRefundNoteM.EInvoiceDocumentNumber = objAcCusRefundNoteM.AcCusRefundNoteMID

                ' This must run after AcCusInvoiceMID is set from the "Document Number Original"
                ' column. The lookup is keyed on it to link the refund to the original invoice's
                ' validation.
                Dim EInvoiceValidationUUID_Original As String = SmartIntegrationLib.GetAcCusInvoiceM_EInvoiceValidationUUID(objAcCusRefundNoteM.AcCusInvoiceMID, myDBConnection)

                ' The value from the lookup is stored as it comes back, with no check here.
                ' Whatever the helper returns for an unknown original number ends up on the note.
                objAcCusRefundNoteM.EInvoiceValidationUUID_Original = EInvoiceValidationUUID_Original
                objAcCusRefundNoteM.EInvoiceCancelReason = String.Empty
                objAcCusRefundNoteM.EInvoiceDate = dtDocumentDate
                ' Keeps the document's calendar date but takes the time of day from the moment of
                ' the run.
                Dim runTime As Date = Now
                ' Example: a run at 14:05:09 gives the sheet's document date with the time
                ' 14:05:09, and milliseconds are dropped. runTime is read separately from
                ' createDate, so EInvoiceDateTime can differ from CreateDate by the time spent
                ' building the fields in between.
                objAcCusRefundNoteM.EInvoiceDateTime = New Date(dtDocumentDate.Year, dtDocumentDate.Month, dtDocumentDate.Day, runTime.Hour, runTime.Minute, runTime.Second)
                objAcCusRefundNoteM.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency comes from the company setting, with its rate fixed at 1.
                ' It is set independently of the fixed document currency on AcCurrencyID.
                objAcCusRefundNoteM.AcEInvoiceCurrencyID = objSmartCompanySystemSetting.AcCurrencyID
                objAcCusRefundNoteM.EInvoiceCurrencyRate = 1
                objAcCusRefundNoteM.AcEInvoiceBillingFrequencyID = String.Empty
                objAcCusRefundNoteM.EInvoiceBillingPeriodStartDate = Nothing
                objAcCusRefundNoteM.EInvoiceBillingPeriodEndDate = Nothing
                ' This document-level tax type is a fixed code, while each line takes its own tax
                ' type from the stock lookup, so the two need not agree.
                objAcCusRefundNoteM.AcEInvoiceItemTaxTypeID_Document = "06"
                ' These two are replaced by Nothing when the e-invoice header totals are filled
                ' after the lines.
                objAcCusRefundNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                objAcCusRefundNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                objAcCusRefundNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing
                objAcCusRefundNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' These e-invoice totals start at 0 and are overwritten from the line sums after
                ' the detail loop. EInvoiceRoundingAmount alone is later set to Nothing instead of
                ' a number.
                objAcCusRefundNoteM.EInvoiceTotalExcludingTax = 0
                objAcCusRefundNoteM.EInvoiceTotalIncludingTax = 0
                objAcCusRefundNoteM.EInvoiceTotalNetAmount = 0
                objAcCusRefundNoteM.EInvoiceTotalDiscountValue = 0
                objAcCusRefundNoteM.EInvoiceTotalFeeChargeAmount = 0
                objAcCusRefundNoteM.EInvoiceTotalTaxAmount = 0
                objAcCusRefundNoteM.EInvoiceTotalPayableAmount = 0
                objAcCusRefundNoteM.EInvoiceRoundingAmount = 0
                ' No payment mode, bank account or payment terms are sent on the e-invoice, even
                ' though a payment line with a method id is built below.
                objAcCusRefundNoteM.AcEInvoicePaymentModeID = String.Empty
                objAcCusRefundNoteM.EInvoiceSupplierBankAccountNumber = String.Empty
                objAcCusRefundNoteM.EInvoicePaymentTerms = String.Empty
                objAcCusRefundNoteM.EInvoicePrePaymentAmount = 0
                objAcCusRefundNoteM.EInvoicePrePaymentDate = Nothing
                objAcCusRefundNoteM.EInvoicePrePaymentDateTime = Nothing
                objAcCusRefundNoteM.EInvoicePrePaymentReferenceNumber = Nothing
                objAcCusRefundNoteM.EInvoiceBillReferenceNumber = Nothing
                ' Billing is marked the same as shipping and no separate shipping recipient
                ' applies. So the recipient fields below stay empty apart from the fixed "Y" and
                ' "BRN" defaults.
                objAcCusRefundNoteM.EInvoiceIsShippingRecipientApplicable = "N"
                objAcCusRefundNoteM.EInvoiceIsBillingSameAsShipping = "Y"
                objAcCusRefundNoteM.EInvoiceShippingRecipientName = String.Empty
                objAcCusRefundNoteM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                objAcCusRefundNoteM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                objAcCusRefundNoteM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                objAcCusRefundNoteM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                objAcCusRefundNoteM.EInvoiceShippingRecipientAddressCityName = String.Empty
                objAcCusRefundNoteM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                objAcCusRefundNoteM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                objAcCusRefundNoteM.EInvoiceShippingRecipientTIN = String.Empty
                objAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber = String.Empty
                objAcCusRefundNoteM.EInvoiceShippingRecipientIsMalaysian = "Y"
                objAcCusRefundNoteM.EInvoiceShippingRecipientRegType = "BRN"
                objAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                objAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                objAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                objAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                objAcCusRefundNoteM.EInvoiceCustomsFormReferenceNumber = String.Empty
                objAcCusRefundNoteM.EInvoiceIncoterms = String.Empty
                objAcCusRefundNoteM.EInvoiceFreeTradeAgreement = String.Empty
                objAcCusRefundNoteM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                objAcCusRefundNoteM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                objAcCusRefundNoteM.EInvoiceAdditionalDiscountAmount = 0
                objAcCusRefundNoteM.EInvoiceAdditionalFeeAmount = 0
                objAcCusRefundNoteM.EInvoiceOtherChargesIsEnabled = "N"
                objAcCusRefundNoteM.EInvoiceOtherChargesAmount = 0
                objAcCusRefundNoteM.EInvoiceOtherChargesReason = String.Empty
                ' Submission results start blank: no submission, validation or rejection data
                ' exists for a note that has just been built.
                objAcCusRefundNoteM.EInvoiceSubmissionUUID = String.Empty
                objAcCusRefundNoteM.EInvoiceValidationUUID = String.Empty
                objAcCusRefundNoteM.EInvoiceValidationDateTime = Nothing
                objAcCusRefundNoteM.EInvoiceValidationDate = Nothing
                objAcCusRefundNoteM.EInvoiceValidationLink = String.Empty
                objAcCusRefundNoteM.EInvoiceSubmissionDocumentUUID = String.Empty
                objAcCusRefundNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                objAcCusRefundNoteM.EInvoiceSubmissionDocumentIsRejected = "N"
                objAcCusRefundNoteM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                objAcCusRefundNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                objAcCusRefundNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                objAcCusRefundNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                objAcCusRefundNoteM.EInvoiceSubmissionRequestDate = Nothing
                objAcCusRefundNoteM.EInvoiceSubmissionRequestBy = String.Empty
                objAcCusRefundNoteM.EInvoiceSubmissionRequestBody = String.Empty
                objAcCusRefundNoteM.EInvoiceSubmissionResponseDate = Nothing
                objAcCusRefundNoteM.EInvoiceSubmissionResponseBy = String.Empty
                objAcCusRefundNoteM.EInvoiceSubmissionResponseBody = String.Empty
                objAcCusRefundNoteM.EInvoiceSubmissionResponseIsError = "N"
                objAcCusRefundNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                objAcCusRefundNoteM.EInvoiceSubmissionResponseErrorCode = String.Empty
                objAcCusRefundNoteM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                objAcCusRefundNoteM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                objAcCusRefundNoteM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionRequestDate = Nothing
                objAcCusRefundNoteM.EInvoiceGetSubmissionRequestBy = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionRequestBody = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionResponseDate = Nothing
                objAcCusRefundNoteM.EInvoiceGetSubmissionResponseBy = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionResponseBody = Nothing
                objAcCusRefundNoteM.EInvoiceGetSubmissionResponseIsError = "N"
                objAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentCount = 0
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                objAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                objAcCusRefundNoteM.EInvoiceCancelRequestDate = Nothing
                objAcCusRefundNoteM.EInvoiceCancelRequestBy = String.Empty
                objAcCusRefundNoteM.EInvoiceCancelRequestBody = String.Empty
                objAcCusRefundNoteM.EInvoiceCancelResponseDate = Nothing
                objAcCusRefundNoteM.EInvoiceCancelResponseBy = String.Empty
                objAcCusRefundNoteM.EInvoiceCancelResponseBody = String.Empty
                objAcCusRefundNoteM.EInvoiceCancelResponseIsError = "N"
                objAcCusRefundNoteM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                objAcCusRefundNoteM.EInvoiceCancelResponseErrorCode = String.Empty
                objAcCusRefundNoteM.EInvoiceCancelResponseErrorMessage = String.Empty
                objAcCusRefundNoteM.EInvoiceCancelResponseErrorTarget = String.Empty
                objAcCusRefundNoteM.EInvoiceCancelResponseErrorDetails = String.Empty
                ' The e-invoice process fields start at zero, empty or Nothing, so the note
                ' carries no processing history.
                objAcCusRefundNoteM.EInvoiceProcessStamp = 0
                objAcCusRefundNoteM.EInvoiceProcessName = String.Empty
                objAcCusRefundNoteM.EInvoiceProcessBy = String.Empty
                objAcCusRefundNoteM.EInvoiceProcessStartDate = Nothing
                objAcCusRefundNoteM.EInvoiceProcessEndDate = Nothing
                objAcCusRefundNoteM.EInvoiceProcessLog = String.Empty
                objAcCusRefundNoteM.EInvoiceSEPSelfServiceUrl = String.Empty
                objAcCusRefundNoteM.EInvoiceMatchType = String.Empty
                objAcCusRefundNoteM.EInvoiceMatchDocumentNo = String.Empty
                objAcCusRefundNoteM.EInvoiceMatchReferenceNumber = String.Empty
                ' Both payment totals are placeholders here. They are set to DocumentFinalAmount
                ' once the lines have been summed.
                objAcCusRefundNoteM.DocumentPaymentAmount = 0
                objAcCusRefundNoteM.DocumentPaymentCurrencyAmount = 0
                'header
                Dim itemNo As Integer = 0
                'detail
                For Each row_D As DataRow In paramCusRefundNoteD.Rows

                    ' Numbering starts at 1 for each header row and follows the order of the
                    ' detail rows. ItemNo and ItemDisplaySeq always match.
                    itemNo = itemNo + 1
                    '從 DataTable (excel) 中取出欄位值
                    Dim strStockID As String = row_D.Item("Stock ID").ToString
                    ' The UOM id is used three ways. It keys the stock lookup together with the
                    ' stock id, it is stored on the line, and a shortened copy becomes the
                    ' e-invoice measurement.
                    Dim strUOMID As String = row_D.Item("UOM ID").ToString
                    ' The "Item Remark 1" column is the only source of description text. It
                    ' becomes ItemRemark1 and, cut if needed, the e-invoice item description.
                    Dim strDescription As String = row_D.Item("Item Remark 1").ToString
                    Dim decQuantity As Decimal = 0.0
                    Dim decUnitPrice As Decimal = 0.0
                    Dim strDiscount As String = row_D.Item("Discount").ToString
                    Dim decDiscount As Decimal = 0.0
                    ' A line is tax exclusive by default, and only a non-zero TaxInclusive cell
                    ' switches it to "Y".
                    Dim strTaxInclusive As String = "N"
                    Dim strTax As String = row_D.Item("Tax").ToString
                    ' This holds the raw TaxInclusive number and stays 0 when the cell is blank.
                    Dim intTaxChk As Integer = 0
                    Dim decTaxAmount As Decimal = 0.0

                    ' A blank cell leaves the value at zero. Text that is not a number makes
                    ' Convert throw and fails the whole import. The same applies to the Unit
                    ' Price, Discount, TaxInclusive and TaxAmt columns.
                    If Not String.IsNullOrEmpty(row_D.Item("Quantity").ToString) Then
                        ' Convert.ToDecimal works on the cell value itself, not on its ToString
                        ' text. A numeric cell converts directly. A text cell is parsed with the
                        ' current culture's number format, so its decimal and thousands separators
                        ' must match that culture.
                        decQuantity = Convert.ToDecimal(row_D.Item("Quantity"))
                    End If

                    If Not String.IsNullOrEmpty(row_D.Item("Unit Price").ToString) Then
                        decUnitPrice = Convert.ToDecimal(row_D.Item("Unit Price"))
                    End If

                    If Not String.IsNullOrEmpty(row_D.Item("Discount").ToString) Then
                        decDiscount = Convert.ToDecimal(row_D.Item("Discount"))
                    End If

                    If Not String.IsNullOrEmpty(row_D.Item("TaxInclusive").ToString) Then
                        ' Any non-zero integer, positive or negative, marks the line as tax
                        ' inclusive. Text that is not an integer throws.
                        intTaxChk = Convert.ToInt32(row_D.Item("TaxInclusive"))
                    End If

                    ' Example: a TaxInclusive of 1 or -1 gives "Y", and 0 or a blank cell gives
                    ' "N". The flag decides whether this line's TaxAmt is added into
                    ' DocumentNetAmount after the loop: "N" lines add it and "Y" lines do not.
                    If intTaxChk = 0 Then
                        strTaxInclusive = "N"
                    Else
                        strTaxInclusive = "Y"
                    End If

                    ' The tax amount is taken as given and is not computed from a rate.
                    ' ItemGSTPercent stays 0.
                    If Not String.IsNullOrEmpty(row_D.Item("TaxAmt").ToString) Then
                        ' Example: a TaxAmt of 6.00 becomes an ItemGSTAmount, ItemLocalGSTAmount
                        ' and EInvoiceItemTaxAmount of 6.00 on this line.
                        decTaxAmount = Convert.ToDecimal(row_D.Item("TaxAmt"))
                    End If

                    ' The stock lookup must return at least one row. An empty table makes Rows(0)
                    ' throw. A Nothing result leaves row_StockInfo as Nothing, so the
                    ' AccountNoSales read below throws. Either way the Catch stops the whole
                    ' import.
                    Dim dtStockInfo As DataTable = SmartIntegrationLib.GetStockInfo(strAcCompanyID, strStockID, strUOMID, myDBConnection)
                    Dim row_StockInfo As DataRow = Nothing
                    If dtStockInfo IsNot Nothing Then
                        row_StockInfo = dtStockInfo.Rows(0)
                    End If


                    Dim objAcCusRefundNoteD As New AcCusRefundNoteD
                    ' A new GUID is made on every run, so importing the same rows again produces
                    ' lines with different ids.
                    objAcCusRefundNoteD.AcCusRefundNoteDID = Guid.NewGuid.ToString
                    ' Each line copies the header id, so every line built in this pass belongs to
                    ' the current header row's note.
                    objAcCusRefundNoteD.AcCusRefundNoteMID = objAcCusRefundNoteM.AcCusRefundNoteMID
                    objAcCusRefundNoteD.ItemNo = itemNo
                    objAcCusRefundNoteD.ItemDisplaySeq = itemNo
                    objAcCusRefundNoteD.AcCompanyID = strAcCompanyID
                    objAcCusRefundNoteD.AcStockID = strStockID
                    objAcCusRefundNoteD.AcStockUOMID = strUOMID
                    ' The unit price and quantity are stored as parsed, with no rounding. A blank
                    ' quantity or price gives 0, and so a line that totals 0 before the discount.
                    objAcCusRefundNoteD.ItemUnitPrice = decUnitPrice
                    objAcCusRefundNoteD.ItemQuantity = decQuantity
                    ' Example: a unit price of 12.50 and a quantity of 4 give a gross of 50.00.
                    ' The discount is a plain amount, not a percentage, so a discount of 5.00
                    ' gives a total price of 45.00.
                    objAcCusRefundNoteD.ItemGrossTotal = decUnitPrice * decQuantity
                    ' ItemDiscountType receives the discount amount itself, turned into text by
                    ' Decimal.ToString with the current culture. It therefore holds the same
                    ' number as ItemDiscountAmount.
                    objAcCusRefundNoteD.ItemDiscountType = decDiscount.ToString
                    objAcCusRefundNoteD.ItemDiscountAmount = decDiscount
                    ' The total is not clamped at zero. A discount of 12.00 on a gross of 10.00
                    ' gives -2.00, and that negative value flows into the header sums and the
                    ' payment amount.
                    objAcCusRefundNoteD.ItemTotalPrice = objAcCusRefundNoteD.ItemGrossTotal - objAcCusRefundNoteD.ItemDiscountAmount
                    ' With the rate fixed at 1, every local amount on the line equals its document
                    ' amount.
                    objAcCusRefundNoteD.ItemCurrencyRate = 1
                    objAcCusRefundNoteD.ItemLocalGrossTotal = objAcCusRefundNoteD.ItemGrossTotal * objAcCusRefundNoteD.ItemCurrencyRate
                    objAcCusRefundNoteD.ItemLocalDiscountAmount = objAcCusRefundNoteD.ItemDiscountAmount * objAcCusRefundNoteD.ItemCurrencyRate
                    objAcCusRefundNoteD.ItemLocalTotalPrice = objAcCusRefundNoteD.ItemTotalPrice * objAcCusRefundNoteD.ItemCurrencyRate
                    objAcCusRefundNoteD.ItemRemark1 = strDescription
                    objAcCusRefundNoteD.ItemRemark2 = String.Empty
                    ' The line is not matched to any other document, so the match flag is "N" and
                    ' the match fields are empty or 0.
                    objAcCusRefundNoteD.MatchIsActive = "N"
                    objAcCusRefundNoteD.MatchType = String.Empty
                    objAcCusRefundNoteD.MatchDocumentNo = String.Empty
                    objAcCusRefundNoteD.MatchItemNo = 0
                    objAcCusRefundNoteD.CreateBy = createBy
                    objAcCusRefundNoteD.CreateDate = createDate
                    objAcCusRefundNoteD.EditBy = createBy
                    objAcCusRefundNoteD.EditDate = createDate
                    objAcCusRefundNoteD.Stamp = 0
                    ' The line carries no tax code, and the GST percent below is 0, so the only
                    ' tax information on the line is the amount from TaxAmt.
                    objAcCusRefundNoteD.AcTaxID = String.Empty
                    objAcCusRefundNoteD.ItemIsGSTInclusive = strTaxInclusive
                    objAcCusRefundNoteD.ItemIsCapitalGoods = "N"
                    objAcCusRefundNoteD.ItemGSTPercent = 0
                    ' ItemUnitPriceInput mirrors the parsed unit price, because the sheet gives no
                    ' separately entered price.
                    objAcCusRefundNoteD.ItemUnitPriceInput = objAcCusRefundNoteD.ItemUnitPrice
                    ' All the WithGST and WithoutGST line figures equal the untaxed price, and the
                    ' tax is kept only in ItemGSTAmount. So ItemTotalPriceWithGST does not include
                    ' TaxAmt.
                    objAcCusRefundNoteD.ItemUnitPriceWithGST = objAcCusRefundNoteD.ItemUnitPrice
                    objAcCusRefundNoteD.ItemUnitPriceWithoutGST = objAcCusRefundNoteD.ItemUnitPrice
                    objAcCusRefundNoteD.ItemGrossTotalWithGST = objAcCusRefundNoteD.ItemGrossTotal
                    objAcCusRefundNoteD.ItemGrossTotalWithoutGST = objAcCusRefundNoteD.ItemGrossTotal
                    objAcCusRefundNoteD.ItemDiscountAmountWithGST = objAcCusRefundNoteD.ItemDiscountAmount
                    objAcCusRefundNoteD.ItemDiscountAmountWithoutGST = objAcCusRefundNoteD.ItemDiscountAmount
                    objAcCusRefundNoteD.ItemTotalPriceWithGST = objAcCusRefundNoteD.ItemTotalPrice
                    objAcCusRefundNoteD.ItemTotalPriceWithoutGST = objAcCusRefundNoteD.ItemTotalPrice
                    objAcCusRefundNoteD.ItemGSTAmount = decTaxAmount
                    objAcCusRefundNoteD.ItemLocalGSTAmount = decTaxAmount * objAcCusRefundNoteD.ItemCurrencyRate
                    objAcCusRefundNoteD.ItemLocalGrossTotalWithGST = objAcCusRefundNoteD.ItemGrossTotalWithGST * objAcCusRefundNoteD.ItemCurrencyRate
                    objAcCusRefundNoteD.ItemLocalGrossTotalWithoutGST = objAcCusRefundNoteD.ItemGrossTotalWithoutGST * objAcCusRefundNoteD.ItemCurrencyRate
                    objAcCusRefundNoteD.ItemLocalDiscountAmountWithGST = objAcCusRefundNoteD.ItemDiscountAmountWithGST * objAcCusRefundNoteD.ItemCurrencyRate
                    objAcCusRefundNoteD.ItemLocalDiscountAmountWithoutGST = objAcCusRefundNoteD.ItemDiscountAmountWithoutGST * objAcCusRefundNoteD.ItemCurrencyRate
                    objAcCusRefundNoteD.ItemLocalTotalPriceWithGST = objAcCusRefundNoteD.ItemTotalPriceWithGST * objAcCusRefundNoteD.ItemCurrencyRate
                    objAcCusRefundNoteD.ItemLocalTotalPriceWithoutGST = objAcCusRefundNoteD.ItemTotalPriceWithoutGST * objAcCusRefundNoteD.ItemCurrencyRate

                    ' ToString turns a DBNull column into an empty string, so both a missing and a
                    ' blank stock account fall back to the company sales account.
                    If row_StockInfo("AccountNoSales").ToString = String.Empty Then
                        objAcCusRefundNoteD.AccountNoItem = objSmartCompanySystemSetting.AccountNoSales
                    Else
                        objAcCusRefundNoteD.AccountNoItem = row_StockInfo("AccountNoSales").ToString
                    End If
                    ' The GST account comes from the company setting for every line, unlike the
                    ' item account, which can come from the stock record.
                    objAcCusRefundNoteD.AccountNoGST = objSmartCompanySystemSetting.AccountNoGSTOutputControl
                    objAcCusRefundNoteD.AcAccountDepartmentID = objSmartCompanySystemSetting.AcAccountDepartmentID
                    objAcCusRefundNoteD.AcAccountJobID = objSmartCompanySystemSetting.AcAccountJobID
                    objAcCusRefundNoteD.AcTariffID = String.Empty
                    ' The barcode, classification and tax type are read from the same stock row,
                    ' and a DBNull value in any of them becomes an empty string through ToString.
                    ' A column absent from the lookup result makes the read throw.
                    objAcCusRefundNoteD.StockBarcode = row_StockInfo("StockBarcode").ToString
                    objAcCusRefundNoteD.ItemRemark3 = String.Empty
                    objAcCusRefundNoteD.AcEInvoiceItemClassificationID = row_StockInfo("AcEInvoiceItemClassificationID").ToString
                    ' The description is cut to its first 300 characters for the e-invoice.
                    ' Shorter text is kept as it is.
                    objAcCusRefundNoteD.EInvoiceItemDescription = If(objAcCusRefundNoteD.ItemRemark1.Length <= 300, objAcCusRefundNoteD.ItemRemark1, objAcCusRefundNoteD.ItemRemark1.Substring(0, 300))
                    ' The e-invoice unit price uses the without-GST price, which here equals
                    ' ItemUnitPrice because no line figure is split by tax.
                    objAcCusRefundNoteD.EInvoiceItemUnitPrice = objAcCusRefundNoteD.ItemUnitPriceWithoutGST
                    objAcCusRefundNoteD.AcEInvoiceItemTaxTypeID = row_StockInfo("AcEInvoiceItemTaxTypeID").ToString
                    ' The rate is always 0 here because ItemGSTPercent is fixed at 0, even when
                    ' TaxAmt carries an amount.
                    objAcCusRefundNoteD.EInvoiceItemTaxRate = objAcCusRefundNoteD.ItemGSTPercent
                    objAcCusRefundNoteD.EInvoiceItemTaxAmount = objAcCusRefundNoteD.ItemGSTAmount
                    objAcCusRefundNoteD.EInvoiceItemTaxExemptionDetails = String.Empty
                    objAcCusRefundNoteD.EInvoiceItemAmountExemptedFromTax = 0
                    ' With the earlier example, EInvoiceItemSubTotal is the gross of 50.00 before
                    ' the discount, and EInvoiceItemTotalExcludingTax is 45.00 after it.
                    objAcCusRefundNoteD.EInvoiceItemSubTotal = objAcCusRefundNoteD.ItemGrossTotalWithoutGST
                    objAcCusRefundNoteD.EInvoiceItemTotalExcludingTax = objAcCusRefundNoteD.ItemTotalPriceWithoutGST
                    objAcCusRefundNoteD.EInvoiceItemQuantity = objAcCusRefundNoteD.ItemQuantity
                    ' The unit of measure is cut to 5 characters. For example, "CARTON" becomes
                    ' "CARTO".
                    objAcCusRefundNoteD.EInvoiceItemMeasurement = If(objAcCusRefundNoteD.AcStockUOMID.Length <= 5, objAcCusRefundNoteD.AcStockUOMID, objAcCusRefundNoteD.AcStockUOMID.Substring(0, 5))
                    objAcCusRefundNoteD.EInvoiceItemDiscountRate = 0
                    ' The discount reaches the e-invoice only as an amount. The rate stays 0 even
                    ' when the amount is not, because the sheet gives no percentage.
                    objAcCusRefundNoteD.EInvoiceItemDiscountAmount = objAcCusRefundNoteD.ItemDiscountAmount
                    objAcCusRefundNoteD.EInvoiceItemFeeChargeRate = 0
                    objAcCusRefundNoteD.EInvoiceItemFeeChargeAmount = 0
                    objAcCusRefundNoteD.EInvoiceItemProductTariffCode = String.Empty
                    objAcCusRefundNoteD.AcEInvoiceItemOriginCountryID = String.Empty
                    ' Lines are added in detail-row order, so the list order follows ItemNo.
                    lstAcDNoteD.Add(objAcCusRefundNoteD)


                Next

                'cal header
                objAcCusRefundNoteM.DocumentItemGrossTotal = lstAcDNoteD.Sum(Function(x) x.ItemGrossTotal)
                objAcCusRefundNoteM.DocumentItemDiscountTotal = lstAcDNoteD.Sum(Function(x) x.ItemDiscountAmount)
                objAcCusRefundNoteM.DocumentItemTotalPrice = lstAcDNoteD.Sum(Function(x) x.ItemTotalPrice)
                ' The document-level discount is reset here and never read from the sheet, so
                ' discounts exist only per line.
                objAcCusRefundNoteM.DocumentDiscountType = String.Empty
                objAcCusRefundNoteM.DocumentDiscountAmount = 0
                ' The net, final and payment amounts add up ItemTotalPriceWithGST and the TaxAmt of
                ' tax-exclusive lines. Example: exclusive lines of 45.00 and 30.00 with tax 6.00
                ' give a net and final amount of 81.00.
                objAcCusRefundNoteM.DocumentNetAmount = lstAcDNoteD.Sum(Function(x) x.ItemTotalPriceWithGST + If(x.ItemIsGSTInclusive = "Y", 0D, x.ItemGSTAmount))
                objAcCusRefundNoteM.DocumentCentBalance = 0
                ' The final amount equals the net amount because there is no document discount and
                ' no cent rounding. Everything that reads DocumentFinalAmount afterwards therefore
                ' sees the net amount.
                objAcCusRefundNoteM.DocumentFinalAmount = objAcCusRefundNoteM.DocumentNetAmount

                objAcCusRefundNoteM.DocumentLocalItemTotalPrice = lstAcDNoteD.Sum(Function(x) x.ItemLocalTotalPrice)
                objAcCusRefundNoteM.DocumentLocalDiscountAmount = 0
                ' Copying the document amounts into the local amounts is only correct while
                ' CurrencyRate stays 1.
                objAcCusRefundNoteM.DocumentLocalNetAmount = objAcCusRefundNoteM.DocumentNetAmount
                objAcCusRefundNoteM.DocumentLocalCentBalance = 0
                ' LocalFinalAmount is taken from DocumentNetAmount, which holds the same value as
                ' the DocumentFinalAmount set just above.
                objAcCusRefundNoteM.DocumentLocalFinalAmount = objAcCusRefundNoteM.DocumentNetAmount


                ' Each line's with-GST and without-GST figures are equal, so each with/without
                ' pair of sums below comes out equal too.
                objAcCusRefundNoteM.DocumentItemGrossTotalWithGST = lstAcDNoteD.Sum(Function(x) x.ItemGrossTotalWithGST)
                objAcCusRefundNoteM.DocumentItemGrossTotalWithoutGST = lstAcDNoteD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                objAcCusRefundNoteM.DocumentItemDiscountAmountWithGST = lstAcDNoteD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                objAcCusRefundNoteM.DocumentItemDiscountAmountWithoutGST = lstAcDNoteD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                objAcCusRefundNoteM.DocumentItemTotalPriceWithGST = lstAcDNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                objAcCusRefundNoteM.DocumentItemTotalPriceWithoutGST = lstAcDNoteD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                ' This sums TaxAmt over all lines, inclusive and exclusive, unlike
                ' DocumentNetAmount, which adds it only for exclusive lines. Example: an inclusive
                ' line with a TaxAmt of 2.00 raises this total by 2.00 but leaves the net amount
                ' unchanged.
                objAcCusRefundNoteM.DocumentItemGSTAmount = lstAcDNoteD.Sum(Function(x) x.ItemGSTAmount)
                objAcCusRefundNoteM.DocumentItemLocalGSTAmount = lstAcDNoteD.Sum(Function(x) x.ItemLocalGSTAmount)
                objAcCusRefundNoteM.DocumentLocalItemGrossTotal = lstAcDNoteD.Sum(Function(x) x.ItemLocalGrossTotal)
                objAcCusRefundNoteM.DocumentLocalItemGrossTotalWithGST = lstAcDNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                objAcCusRefundNoteM.DocumentLocalItemGrossTotalWithoutGST = lstAcDNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                objAcCusRefundNoteM.DocumentLocalItemDiscountTotalWithGST = lstAcDNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                objAcCusRefundNoteM.DocumentLocalItemDiscountTotalWithoutGST = lstAcDNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                'Save to EInvoice Header
                objAcCusRefundNoteM.EInvoiceDocumentTaxAmountPerTaxType = Nothing
                objAcCusRefundNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = Nothing
                ' No tax exemption applies, so the exemption text is empty and the exempted amount
                ' is 0.
                objAcCusRefundNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                objAcCusRefundNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' This takes the local discount total, which equals the document discount total
                ' only because the rate is 1.
                objAcCusRefundNoteM.EInvoiceTotalDiscountValue = objAcCusRefundNoteM.DocumentLocalItemDiscountTotalWithoutGST
                objAcCusRefundNoteM.EInvoiceTotalFeeChargeAmount = 0
                objAcCusRefundNoteM.EInvoiceRoundingAmount = Nothing
                ' The e-invoice tax total is DocumentItemGSTAmount, so it also includes TaxAmt
                ' from inclusive lines.
                objAcCusRefundNoteM.EInvoiceTotalTaxAmount = objAcCusRefundNoteM.DocumentItemGSTAmount
                ' With the example lines of 45.00 and 30.00, the net amount is 75.00, the same
                ' value as the total excluding tax below.
                objAcCusRefundNoteM.EInvoiceTotalNetAmount = objAcCusRefundNoteM.DocumentItemTotalPriceWithoutGST
                ' DocumentDiscountAmount is always 0 here, so the total excluding tax equals the
                ' sum of the line total prices.
                objAcCusRefundNoteM.EInvoiceTotalExcludingTax = objAcCusRefundNoteM.DocumentItemTotalPriceWithoutGST - objAcCusRefundNoteM.DocumentDiscountAmount
                ' With the example lines it gives 75.00 excluding tax and 81.00 including tax.
                objAcCusRefundNoteM.EInvoiceTotalIncludingTax = objAcCusRefundNoteM.EInvoiceTotalExcludingTax + objAcCusRefundNoteM.DocumentItemGSTAmount
                ' This is DocumentFinalAmount: 81.00 in the example.
                objAcCusRefundNoteM.EInvoiceTotalPayableAmount = objAcCusRefundNoteM.DocumentFinalAmount

                'cal Payment
                objAcCusRefundNoteM.DocumentPaymentAmount = objAcCusRefundNoteM.DocumentFinalAmount
                ' Both payment totals equal the final amount, and the payment line copies them
                ' into its local and currency amounts below.
                objAcCusRefundNoteM.DocumentPaymentCurrencyAmount = objAcCusRefundNoteM.DocumentFinalAmount
                'payment
                Dim dtBillPaymentMethodInfo As DataTable = SmartIntegrationLib.GetBillPaymentMethodInfo(strBillPaymentMethodID, myDBConnection)
                Dim row_BillPaymentMethodInfo As DataRow = Nothing
                If dtBillPaymentMethodInfo IsNot Nothing Then
                    row_BillPaymentMethodInfo = dtBillPaymentMethodInfo.Rows(0)
                End If

                With objAcCusRefundNotePay
                    ' A new GUID is made on every run, so importing the same rows again produces a
                    ' payment line with a different id.
                    .AcCusRefundNotePayID = Guid.NewGuid.ToString
                    .AcCusRefundNoteMID = objAcCusRefundNoteM.AcCusRefundNoteMID
                    ' Each note gets exactly one payment line, always item 1, and it carries the
                    ' full final amount.
                    .ItemNo = 1
                    .ItemDisplaySeq = 1
                    .AcBillPaymentMethodID = strBillPaymentMethodID
                    .ItemReferenceNumber = String.Empty
                    .ItemRemark1 = String.Empty
                    .ItemRemark2 = String.Empty
                    ' The rate is read from the header, where it was fixed at 1, so the payment
                    ' line's rate follows the document's.
                    .ItemCurrencyRate = objAcCusRefundNoteM.CurrencyRate
                    .ItemBankCharge = 0
                    ' The payment amount follows DocumentFinalAmount, so that amount must be
                    ' worked out before this block.
                    .ItemPaymentAmount = objAcCusRefundNoteM.DocumentFinalAmount
                    .CreateBy = createBy
                    .CreateDate = createDate
                    .EditBy = createBy
                    .EditDate = createDate
                    .Stamp = 0
                    ' Company, location, department and job are read back from the header, so the
                    ' payment line carries the same values as its note.
                    .AcCompanyID = objAcCusRefundNoteM.AcCompanyID
                    .AcLocationID = objAcCusRefundNoteM.AcLocationID
                    ' The payment account is cleared first and is overwritten only when the method
                    ' was found. A DBNull account in the method row also ends up as an empty
                    ' string.
                    .AccountNoPayment = String.Empty
                    If row_BillPaymentMethodInfo IsNot Nothing Then
                        .AccountNoPayment = row_BillPaymentMethodInfo("AccountNoPayment").ToString
                    End If
                    ' When the payment method is not found, the bank charge account falls back to
                    ' the company setting, but the payment account stays empty.
                    If row_BillPaymentMethodInfo Is Nothing Then
                        .AccountNoBankCharge = objSmartCompanySystemSetting.AccountNoBankCharge
                    Else
                        .AccountNoBankCharge = row_BillPaymentMethodInfo("AccountNoBankCharge").ToString
                    End If
                    .AcAccountDepartmentID = objAcCusRefundNoteM.AcAccountDepartmentID
                    .AcAccountJobID = objAcCusRefundNoteM.AcAccountJobID
                    .IsPaymentVoid = "N"
                    ' The payment is dated on the document date, not on the day of the run.
                    .PaymentDate = objAcCusRefundNoteM.DocumentDate
                    .PaymentVoidDate = Nothing
                    .MatchIsActive = "N"
                    .MatchType = String.Empty
                    .MatchDocumentNo = String.Empty
                    .MatchItemNo = 0
                    ' Both amounts come from the header payment totals set earlier, which equal
                    ' DocumentFinalAmount. So ItemPaymentAmount, ItemLocalPaymentAmount and
                    ' ItemCurrencyPaymentAmount hold the same number.
                    .ItemLocalPaymentAmount = objAcCusRefundNoteM.DocumentPaymentAmount
                    .ItemCurrencyPaymentAmount = objAcCusRefundNoteM.DocumentPaymentCurrencyAmount
                End With

                ' The three outputs are assigned one after another, only after the payment block,
                ' so they come from the same header row. An exception in a later row leaves this
                ' set in place.
                paramAcCusRefundNoteM = objAcCusRefundNoteM
                paramAcCusRefundNoteD = lstAcDNoteD
                paramAcCusRefundNotePay = objAcCusRefundNotePay

            Next

            ' Reaching this line means every header row, with all its detail rows and lookups, was
            ' built without an exception.
            ret = True
        Catch ex As Exception
            paramError = ex.Message
            ret = False
        End Try

        Return ret
    End Function
#End Region


End Class
