Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports ValbeRo.EldeNix.DynaMod.Models
Imports SmartEInvoiceRestApiClientModel

Partial Public Class SmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Builds one customer invoice header and its lines from the export tables. It checks each
    ''' line's tax code, tax amount and total, and returns False with paramError set on the first
    ''' check that fails or on any exception. Each header row reads the whole detail table, so that
    ''' table must hold only the lines of that invoice. The ByRef outputs are replaced on each pass,
    ''' so the caller gets the invoice of the last header row.
    ''' </summary>
    Private Function DoCalculate(paramCusInvoiceM As DataTable, paramCusInvoiceD As DataTable, ByRef paramAcCusInvoiceM As ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceM, ByRef paramAcCusInvoiceD As List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceD), paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' This stays False unless every header row is processed without returning early.
        Dim rtn As Boolean = False

        ' Everything below sits in one Try. Any exception from date parsing, customer loading, the
        ' tax lookup, decimal conversion or a null fee head name ends the whole run at the Catch
        ' with its message in paramError, rather than skipping only the bad row.
        Try
            ' One user name and one timestamp are stamped on every header and line created in this
            ' call.
            Dim _UserID As String = "SMART"
            ' Now gives local machine time, not UTC.
            Dim _SystemDate As Date = Now

            ' If the header table has no rows, the loop body never runs, rtn still becomes True,
            ' and the ByRef invoice and line list come back exactly as the caller passed them in.
            For Each dtmrow As DataRow In paramCusInvoiceM.Rows
                ' The company ID comes from the task instance, not from the export row, and every
                ' line built for this header copies the same value.
                Dim _AcCompanyID As String = Me.AcCompanyID
                ' The column name comes from an instance member. A DBNull cell turns into an empty
                ' string here, and that string becomes the invoice ID, the e-invoice document
                ' number and the parent ID of every line.
                Dim _DocumentNumber As String = dtmrow.Item(Me.colNameDocNumber).ToString()
                ' Dates must match "d-MMM-yyyy" with invariant English month abbreviations, such
                ' as "5-Jan" followed by a four-digit year. Other layouts throw a FormatException,
                ' which ends in the Catch.
                Dim _DocumentDate As Date = DateTime.ParseExact(dtmrow.Item(Me.colNameDocDate).ToString(), "d-MMM-yyyy", CultureInfo.InvariantCulture)
                ' The location is read from an instance field, so every invoice of the run is
                ' filed under the same location whatever the export says.
                Dim _AcLocationID As String = Me._AcLocationID
                ' Unlike the other columns, this one is looked up by the fixed name
                ' "AcCustomerID". The header table must carry a column with exactly that name, or
                ' the Item call throws and the run ends in the Catch.
                Dim _AcCustomerID As String = dtmrow.Item("AcCustomerID").ToString()

                ' A new header object is created for every row, so no field value carries over
                ' from one invoice to the next.
                Dim _AcCusInvoiceM As New ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceM
                ' The line list is also fresh for each header row, so lines of an earlier invoice
                ' never appear in a later invoice's list or totals.
                Dim _AcCusInvoiceDs As New List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceD)

                ' Both locals are plain aliases of the parameters, so every header row reads the
                ' same company settings object and the same API client.
                Dim _CompanySetting As SmartCompanySystemSetting = paramCompanySetting
                Dim _EInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                ' The ship-to fields and the buyer e-invoice fields are copied from this customer
                ' record.
                Dim _AcCustomer As ValbeRo.EldeNix.DynaMod.Models.AcCustomer = New SmartAcc.DynaMod.Models.AcCustomer(_AcCustomerID, Me.myConnection)

                ' The invoice ID is the document number as exported. Every line copies this value
                ' as its parent ID, so it must be set before the detail loop runs.
                _AcCusInvoiceM.AcCusInvoiceMID = _DocumentNumber
                _AcCusInvoiceM.AcCustomerID = _AcCustomerID
                _AcCusInvoiceM.AcLocationID = _AcLocationID
                _AcCusInvoiceM.DocumentDate = _DocumentDate
                ' Term and salesman are fixed literals, not taken from the customer or the export,
                ' so every imported invoice gets "CASH" and "NA".
                _AcCusInvoiceM.AcTermID = "CASH"
                _AcCusInvoiceM.AcSalesmanID = "NA"
                ' These are placeholder totals; the real values are summed from the lines once all
                ' lines are built.
                _AcCusInvoiceM.DocumentItemGrossTotal = 0
                _AcCusInvoiceM.DocumentItemDiscountTotal = 0
                _AcCusInvoiceM.DocumentItemTotalPrice = 0
                ' A blank discount type with the zero discount amount below means there is no
                ' document-level discount, and the totals step later sets these two to the same
                ' values again.
                _AcCusInvoiceM.DocumentDiscountType = String.Empty
                _AcCusInvoiceM.DocumentDiscountAmount = 0
                _AcCusInvoiceM.DocumentNetAmount = 0
                ' The cent balance stays 0 because IsRoundCent is set to "N" below and the totals
                ' step never rounds.
                _AcCusInvoiceM.DocumentCentBalance = 0
                _AcCusInvoiceM.DocumentFinalAmount = 0
                ' The header currency is the literal "MYR" with rate 1.0, while the e-invoice
                ' currency ID further down is read from company settings, so the two agree only
                ' when that setting is also MYR.
                _AcCusInvoiceM.AcCurrencyID = "MYR"
                _AcCusInvoiceM.CurrencyRate = 1.0
                _AcCusInvoiceM.DocumentLocalItemTotalPrice = 0
                _AcCusInvoiceM.DocumentLocalDiscountAmount = 0
                _AcCusInvoiceM.DocumentLocalNetAmount = 0
                _AcCusInvoiceM.DocumentLocalCentBalance = 0
                _AcCusInvoiceM.DocumentLocalFinalAmount = 0
                ' References, remarks and notes start blank, and nothing from the export row is
                ' copied into them.
                _AcCusInvoiceM.RefDocumentNo = String.Empty
                _AcCusInvoiceM.DocumentRemark = String.Empty
                _AcCusInvoiceM.ExtraRemark1 = String.Empty
                _AcCusInvoiceM.ExtraRemark2 = String.Empty
                _AcCusInvoiceM.ExtraRemark3 = String.Empty
                _AcCusInvoiceM.ExtraRemark4 = String.Empty
                _AcCusInvoiceM.DocumentNote = String.Empty
                ' Flags on this model are "Y"/"N" strings rather than Booleans, and a new import
                ' is never marked cancelled.
                _AcCusInvoiceM.IsCancel = "N"
                _AcCusInvoiceM.DocumentYourReference = String.Empty
                _AcCusInvoiceM.ShipToRemark = String.Empty
                _AcCusInvoiceM.ShipToShipVia = String.Empty
                _AcCusInvoiceM.ShipToAddress1 = _AcCustomer.ShipToAddress1
                _AcCusInvoiceM.ShipToAddress2 = _AcCustomer.ShipToAddress2
                _AcCusInvoiceM.ShipToAddress3 = _AcCustomer.ShipToAddress3
                _AcCusInvoiceM.ShipToAddress4 = _AcCustomer.ShipToAddress4
                _AcCusInvoiceM.ShipToPhone1 = _AcCustomer.ShipToPhone1
                _AcCusInvoiceM.ShipToPhone2 = _AcCustomer.ShipToPhone2
                _AcCusInvoiceM.ShipToFax = _AcCustomer.ShipToFax
                _AcCusInvoiceM.ShipToContact1 = _AcCustomer.ShipToContact1
                _AcCusInvoiceM.ShipToContact2 = _AcCustomer.ShipToContact2
                _AcCusInvoiceM.ShipToAttention = _AcCustomer.ShipToAttention
                ' Creator and editor are both the fixed user with the same timestamp, so a freshly
                ' imported invoice carries identical create and edit stamps.
                _AcCusInvoiceM.CreateBy = _UserID
                _AcCusInvoiceM.CreateDate = _SystemDate
                _AcCusInvoiceM.EditBy = _UserID
                _AcCusInvoiceM.EditDate = _SystemDate
                _AcCusInvoiceM.Stamp = 0
                ' AcCountryID is left blank; the country codes for the e-invoice come from the
                ' separate supplier and buyer address fields set further down.
                _AcCusInvoiceM.AcCountryID = String.Empty
                _AcCusInvoiceM.AcCompanyID = _AcCompanyID
                ' The header GST flag is "N" even though the lines still get a tax percent from
                ' the tax lookup and a tax amount from the export.
                _AcCusInvoiceM.IsEnableGST = "N"
                _AcCusInvoiceM.DocumentItemGrossTotalWithGST = 0
                _AcCusInvoiceM.DocumentItemGrossTotalWithoutGST = 0
                _AcCusInvoiceM.DocumentItemDiscountAmountWithGST = 0
                _AcCusInvoiceM.DocumentItemDiscountAmountWithoutGST = 0
                _AcCusInvoiceM.DocumentItemTotalPriceWithGST = 0
                _AcCusInvoiceM.DocumentItemTotalPriceWithoutGST = 0
                _AcCusInvoiceM.DocumentItemGSTAmount = 0
                _AcCusInvoiceM.DocumentItemLocalGSTAmount = 0
                _AcCusInvoiceM.DocumentLocalItemGrossTotal = 0
                _AcCusInvoiceM.DocumentLocalItemGrossTotalWithGST = 0
                _AcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST = 0
                _AcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST = 0
                _AcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = 0
                ' Header accounts come from company settings; the lines below take the sales and
                ' GST output accounts from the same settings.
                _AcCusInvoiceM.AccountNoTrade = _CompanySetting.AccountNoTradeDebtorControl
                _AcCusInvoiceM.AcAccountDepartmentID = _CompanySetting.AcAccountDepartmentID
                _AcCusInvoiceM.AcAccountJobID = _CompanySetting.AcAccountJobID
                _AcCusInvoiceM.AccountNoDiscount = _CompanySetting.AccountNoSalesDiscount
                _AcCusInvoiceM.AccountNoTax = _CompanySetting.AccountNoSalesTax
                ' The invoice is not a deposit and is not linked to a sales order, so the sales
                ' order ID stays blank.
                _AcCusInvoiceM.IsDepositTransaction = "N"
                _AcCusInvoiceM.AcCusSalesOrderMID = String.Empty
                ' With rounding off, DocumentFinalAmount later equals DocumentNetAmount to the
                ' cent.
                _AcCusInvoiceM.IsRoundCent = "N"
                _AcCusInvoiceM.ExportDeclarationNumber = String.Empty
                ' The sub-company fields mark the record as not imported by a sub company, with no
                ' action user and no action date.
                _AcCusInvoiceM.SubCompanyIsImport = "N"
                _AcCusInvoiceM.SubCompanyActionBy = String.Empty
                _AcCusInvoiceM.SubCompanyActionDate = Nothing
                ' Both header flags stay "N" even when a line's tax code maps to '01' or '02' in
                ' the tax lookup.
                _AcCusInvoiceM.IsEnableSVT = "N"
                _AcCusInvoiceM.IsEnableSLT = "N"
                _AcCusInvoiceM.SSTExemptionCertNumber = String.Empty
                _AcCusInvoiceM.AcShippingMethodID = String.Empty

                ' The e-invoice flag depends on the document date, not the run date.
                If _CompanySetting.IsEInvoiceMYSEffective(_DocumentDate) Then
                    ' IsEInvoiceMYSEffective is asked about the parsed document date, so an
                    ' invoice dated before the switch-over gets "N" even when the import runs
                    ' later.
                    _AcCusInvoiceM.IsEnableEInvoiceMYS = "Y"
                Else
                    _AcCusInvoiceM.IsEnableEInvoiceMYS = "N"
                End If

                ' Each imported invoice starts in flow "Open" with a blank status and a blank
                ' overall status, before any submission has been made.
                _AcCusInvoiceM.AcEInvoiceDocumentFlowID = "Open"
                _AcCusInvoiceM.AcEInvoiceDocumentStatusID = String.Empty
                _AcCusInvoiceM.AcEInvoiceDocumentOverallStatusID = String.Empty
                ' All eligibility, schedule, reject and cancel windows start as Nothing, and this
                ' method never fills them.
                _AcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                _AcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                _AcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                _AcCusInvoiceM.EInvoiceEligibleSubmitDateFrom = Nothing
                _AcCusInvoiceM.EInvoiceEligibleSubmitDateTo = Nothing
                _AcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate = Nothing
                _AcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                _AcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo = Nothing
                _AcCusInvoiceM.EInvoiceEligibleCancelDateFrom = Nothing
                _AcCusInvoiceM.EInvoiceEligibleCancelDateTo = Nothing

                ' Each invoice is an individual e-invoice, so the consolidated document number
                ' stays Nothing.
                _AcCusInvoiceM.IsConsolidatedEInvoice = "N"
                _AcCusInvoiceM.EInvoiceDocumentNumber_Consolidated = Nothing
                ' The supplier side is filled from company settings and the buyer side from the
                ' customer record loaded above; these two lines set only each party's registered
                ' name.
                _AcCusInvoiceM.EInvoiceRegName_Supplier = _CompanySetting.EInvoiceRegName
                _AcCusInvoiceM.EInvoiceRegName_Buyer = _AcCustomer.EInvoiceRegName
                ' Supplier TIN, registration number, nationality flag, reg type and the four ID
                ' numbers are copied with no fallback value, so a blank setting stays blank.
                _AcCusInvoiceM.EInvoiceRegTIN_Supplier = _CompanySetting.EInvoiceRegTIN
                _AcCusInvoiceM.EInvoiceRegNumber_Supplier = _CompanySetting.EInvoiceRegNumber
                _AcCusInvoiceM.EInvoiceSupplierIsMalaysian = _CompanySetting.EInvoiceIsMalaysian
                _AcCusInvoiceM.EInvoiceSupplierRegType = _CompanySetting.EInvoiceRegType
                _AcCusInvoiceM.EInvoiceSupplierRegNumber_NRIC = _CompanySetting.EInvoiceRegNumber_NRIC
                _AcCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT = _CompanySetting.EInvoiceRegNumber_PASSPORT
                _AcCusInvoiceM.EInvoiceSupplierRegNumber_BRN = _CompanySetting.EInvoiceRegNumber_BRN
                _AcCusInvoiceM.EInvoiceSupplierRegNumber_ARMY = _CompanySetting.EInvoiceRegNumber_ARMY

                ' An empty supplier SST or tourism-tax number is sent as "NA"; the buyer SST
                ' number below follows the same rule.
                If Not String.IsNullOrEmpty(_CompanySetting.EInvoiceRegSSTNumber) Then
                    _AcCusInvoiceM.EInvoiceRegSSTNumber_Supplier = _CompanySetting.EInvoiceRegSSTNumber
                Else
                    _AcCusInvoiceM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If

                ' This uses the same fallback as the SST number: an empty or Nothing tourism-tax
                ' number becomes "NA".
                If Not String.IsNullOrEmpty(_CompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                    _AcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = _CompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    _AcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If

                ' Email, MSIC code and activity description are copied as they are, and unlike the
                ' SST numbers they get no "NA" fallback.
                _AcCusInvoiceM.EInvoiceRegEmail_Supplier = _CompanySetting.EInvoiceRegEmail
                _AcCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier = _CompanySetting.AcEInvoiceSupplierMSICID
                _AcCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier = _CompanySetting.EInvoiceRegBusinessActivityDescription

                ' Customers without an e-invoice TIN get a fixed buyer TIN, reg type NRIC and an
                ' empty reg number. The buyer's other e-invoice fields are still copied from the
                ' customer below.
                If String.IsNullOrEmpty(_AcCustomer.EInvoiceRegTIN) Then
                    _AcCusInvoiceM.EInvoiceRegTIN_Buyer = "EI00000000010"
                    _AcCusInvoiceM.EInvoiceRegNumber_Buyer = ""
                    ' Reg type "NRIC" goes with the fixed TIN, so the buyer block is complete even
                    ' when the customer has no e-invoice registration.
                    _AcCusInvoiceM.EInvoiceBuyerRegType = "NRIC"
                Else
                    ' When the customer has a TIN on file, the TIN, registration number and reg
                    ' type all come from the customer together and are never mixed with the fixed
                    ' values above.
                    _AcCusInvoiceM.EInvoiceRegTIN_Buyer = _AcCustomer.EInvoiceRegTIN
                    _AcCusInvoiceM.EInvoiceRegNumber_Buyer = _AcCustomer.EInvoiceRegNumber
                    _AcCusInvoiceM.EInvoiceBuyerRegType = _AcCustomer.EInvoiceRegType
                End If

                _AcCusInvoiceM.EInvoiceBuyerIsMalaysian = _AcCustomer.EInvoiceIsMalaysian
                _AcCusInvoiceM.EInvoiceBuyerRegNumber_NRIC = _AcCustomer.EInvoiceRegNumber_NRIC
                _AcCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT = _AcCustomer.EInvoiceRegNumber_PASSPORT
                _AcCusInvoiceM.EInvoiceBuyerRegNumber_BRN = _AcCustomer.EInvoiceRegNumber_BRN
                _AcCusInvoiceM.EInvoiceBuyerRegNumber_ARMY = _AcCustomer.EInvoiceRegNumber_ARMY

                ' IsNullOrEmpty treats Nothing and "" alike, so either one gives "NA", while a
                ' value made only of spaces is kept as it is.
                If Not String.IsNullOrEmpty(_AcCustomer.EInvoiceRegSSTNumber) Then
                    _AcCusInvoiceM.EInvoiceRegSSTNumber_Buyer = _AcCustomer.EInvoiceRegSSTNumber
                Else
                    _AcCusInvoiceM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If

                ' The buyer email has no fallback and may be blank.
                _AcCusInvoiceM.EInvoiceRegEmail_Buyer = _AcCustomer.EInvoiceRegEmail

                ' The supplier address lines, postal zone, city, state and country all come from
                ' company settings.
                _AcCusInvoiceM.EInvoiceAddressLine0_Supplier = _CompanySetting.EInvoiceAddressLine0
                _AcCusInvoiceM.EInvoiceAddressLine1_Supplier = _CompanySetting.EInvoiceAddressLine1
                _AcCusInvoiceM.EInvoiceAddressLine2_Supplier = _CompanySetting.EInvoiceAddressLine2
                _AcCusInvoiceM.EInvoiceAddressPostalZone_Supplier = _CompanySetting.EInvoiceAddressPostalZone
                _AcCusInvoiceM.EInvoiceAddressCityName_Supplier = _CompanySetting.EInvoiceAddressCityName
                _AcCusInvoiceM.AcEInvoiceAddressStateID_Supplier = _CompanySetting.AcEInvoiceAddressStateID
                _AcCusInvoiceM.AcEInvoiceAddressCountryID_Supplier = _CompanySetting.AcEInvoiceAddressCountryID

                ' The buyer address is the customer's e-invoice address, which is separate from
                ' the ship-to address copied earlier.
                _AcCusInvoiceM.EInvoiceAddressLine0_Buyer = _AcCustomer.EInvoiceAddressLine0
                _AcCusInvoiceM.EInvoiceAddressLine1_Buyer = _AcCustomer.EInvoiceAddressLine1
                _AcCusInvoiceM.EInvoiceAddressLine2_Buyer = _AcCustomer.EInvoiceAddressLine2
                _AcCusInvoiceM.EInvoiceAddressPostalZone_Buyer = _AcCustomer.EInvoiceAddressPostalZone
                _AcCusInvoiceM.EInvoiceAddressCityName_Buyer = _AcCustomer.EInvoiceAddressCityName
                _AcCusInvoiceM.AcEInvoiceAddressStateID_Buyer = _AcCustomer.AcEInvoiceAddressStateID
                _AcCusInvoiceM.AcEInvoiceAddressCountryID_Buyer = _AcCustomer.AcEInvoiceAddressCountryID

                ' Contact numbers are copied for both parties with no fallback.
                _AcCusInvoiceM.EInvoiceRegContactNumber_Supplier = _CompanySetting.EInvoiceRegContactNumber
                _AcCusInvoiceM.EInvoiceRegContactNumber_Buyer = _AcCustomer.EInvoiceRegContactNumber

                ' This is the only use of the API client parameter in this method; it supplies the
                ' e-invoice version stamped on the header.
                _AcCusInvoiceM.EInvoiceVersion = _EInvoiceApiClient.EInvoiceVersion

                ' Every invoice built here gets the fixed document type code "01".
                _AcCusInvoiceM.AcEInvoiceDocumentTypeID = "01"

                ' The e-invoice document number reuses the imported document number, which is also
                ' the invoice ID.
                _AcCusInvoiceM.EInvoiceDocumentNumber = _AcCusInvoiceM.AcCusInvoiceMID
                ' This stays blank because the invoice is a new document, not one that refers to
                ' an earlier validated e-invoice.
                _AcCusInvoiceM.EInvoiceValidationUUID_Original = String.Empty

                ' A new invoice has no cancel reason.
                _AcCusInvoiceM.EInvoiceCancelReason = String.Empty

                ' ParseExact with a date-only format gives midnight, so EInvoiceDate holds the
                ' document date at 00:00.
                _AcCusInvoiceM.EInvoiceDate = _DocumentDate
                ' The date part comes from the document date and the time of day from the clock
                ' when this line runs.
                _AcCusInvoiceM.EInvoiceDateTime = New Date(_DocumentDate.Year, _DocumentDate.Month, _DocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                _AcCusInvoiceM.EInvoiceIssuerDigitalSignature = String.Empty

                ' The e-invoice currency comes from company settings, while its rate is fixed at
                ' 1.0.
                _AcCusInvoiceM.AcEInvoiceCurrencyID = _CompanySetting.AcCurrencyID
                _AcCusInvoiceM.EInvoiceCurrencyRate = 1.0

                ' No billing frequency or billing period is set, so the invoice is not marked as
                ' covering a date range.
                _AcCusInvoiceM.AcEInvoiceBillingFrequencyID = String.Empty
                _AcCusInvoiceM.EInvoiceBillingPeriodStartDate = Nothing
                _AcCusInvoiceM.EInvoiceBillingPeriodEndDate = Nothing
                ' The header tax type is set once here, and nothing later in this method changes
                ' it, whatever types the lines carry.
                _AcCusInvoiceM.AcEInvoiceItemTaxTypeID_Document = "06"
                ' The per-tax-type figures are zeroed here and set to 0 again after the lines are
                ' built, so they never hold a computed value.
                _AcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0
                _AcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                _AcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails = Nothing
                _AcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' These e-invoice totals are placeholders; after the lines are built, the totals
                ' step overwrites the excluding, including, net, discount, tax, payable and
                ' rounding amounts.
                _AcCusInvoiceM.EInvoiceTotalExcludingTax = 0
                _AcCusInvoiceM.EInvoiceTotalIncludingTax = 0
                _AcCusInvoiceM.EInvoiceTotalNetAmount = 0
                _AcCusInvoiceM.EInvoiceTotalDiscountValue = 0
                _AcCusInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                _AcCusInvoiceM.EInvoiceTotalTaxAmount = 0
                _AcCusInvoiceM.EInvoiceTotalPayableAmount = 0
                _AcCusInvoiceM.EInvoiceRoundingAmount = 0
                ' Payment mode, bank account and payment terms are left blank for every import.
                _AcCusInvoiceM.AcEInvoicePaymentModeID = String.Empty
                _AcCusInvoiceM.EInvoiceSupplierBankAccountNumber = String.Empty
                _AcCusInvoiceM.EInvoicePaymentTerms = String.Empty
                ' No prepayment is recorded: the amount is 0, and the date, time and reference
                ' stay Nothing.
                _AcCusInvoiceM.EInvoicePrePaymentAmount = 0
                _AcCusInvoiceM.EInvoicePrePaymentDate = Nothing
                _AcCusInvoiceM.EInvoicePrePaymentDateTime = Nothing
                _AcCusInvoiceM.EInvoicePrePaymentReferenceNumber = Nothing
                _AcCusInvoiceM.EInvoiceBillReferenceNumber = Nothing
                ' The shipping recipient is marked not applicable and billing the same as
                ' shipping, so the recipient name, address and ID fields below only get blanks and
                ' defaults.
                _AcCusInvoiceM.EInvoiceIsShippingRecipientApplicable = "N"
                _AcCusInvoiceM.EInvoiceIsBillingSameAsShipping = "Y"
                _AcCusInvoiceM.EInvoiceShippingRecipientName = String.Empty
                _AcCusInvoiceM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                _AcCusInvoiceM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                _AcCusInvoiceM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                _AcCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                _AcCusInvoiceM.EInvoiceShippingRecipientAddressCityName = String.Empty
                _AcCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                _AcCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                _AcCusInvoiceM.EInvoiceShippingRecipientTIN = String.Empty
                _AcCusInvoiceM.EInvoiceShippingRecipientRegNumber = String.Empty
                ' Even with no recipient, the recipient defaults are Malaysian with reg type
                ' "NRIC".
                _AcCusInvoiceM.EInvoiceShippingRecipientIsMalaysian = "Y"
                _AcCusInvoiceM.EInvoiceShippingRecipientRegType = "NRIC"
                _AcCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                _AcCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                _AcCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                _AcCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                ' Customs, incoterms, trade agreement and exporter fields are blank on every
                ' imported invoice.
                _AcCusInvoiceM.EInvoiceCustomsFormReferenceNumber = String.Empty
                _AcCusInvoiceM.EInvoiceIncoterms = String.Empty
                _AcCusInvoiceM.EInvoiceFreeTradeAgreement = String.Empty
                _AcCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                _AcCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                ' No extra discount, fee or other charge is added at document level; the discount
                ' lines built later are separate line items.
                _AcCusInvoiceM.EInvoiceAdditionalDiscountAmount = 0
                _AcCusInvoiceM.EInvoiceAdditionalFeeAmount = 0
                _AcCusInvoiceM.EInvoiceOtherChargesIsEnabled = "N"
                _AcCusInvoiceM.EInvoiceOtherChargesAmount = 0
                _AcCusInvoiceM.EInvoiceOtherChargesReason = String.Empty
                ' From here on, the submission, get-submission and cancel request and response
                ' fields are all reset: text fields blank, dates Nothing and error flags "N".
                _AcCusInvoiceM.EInvoiceSubmissionUUID = String.Empty
                _AcCusInvoiceM.EInvoiceValidationUUID = String.Empty
                _AcCusInvoiceM.EInvoiceValidationDateTime = Nothing
                _AcCusInvoiceM.EInvoiceValidationDate = Nothing
                _AcCusInvoiceM.EInvoiceValidationLink = String.Empty
                _AcCusInvoiceM.EInvoiceSubmissionDocumentUUID = String.Empty
                _AcCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                _AcCusInvoiceM.EInvoiceSubmissionDocumentIsRejected = "N"
                _AcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                _AcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                _AcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                _AcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                _AcCusInvoiceM.EInvoiceSubmissionRequestDate = Nothing
                _AcCusInvoiceM.EInvoiceSubmissionRequestBy = String.Empty
                _AcCusInvoiceM.EInvoiceSubmissionRequestBody = String.Empty
                _AcCusInvoiceM.EInvoiceSubmissionResponseDate = Nothing
                _AcCusInvoiceM.EInvoiceSubmissionResponseBy = String.Empty
                _AcCusInvoiceM.EInvoiceSubmissionResponseBody = String.Empty
                _AcCusInvoiceM.EInvoiceSubmissionResponseIsError = "N"
                _AcCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                _AcCusInvoiceM.EInvoiceSubmissionResponseErrorCode = String.Empty
                _AcCusInvoiceM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                _AcCusInvoiceM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                _AcCusInvoiceM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionRequestDate = Nothing
                _AcCusInvoiceM.EInvoiceGetSubmissionRequestBy = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionRequestBody = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionResponseDate = Nothing
                _AcCusInvoiceM.EInvoiceGetSubmissionResponseBy = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionResponseBody = Nothing
                _AcCusInvoiceM.EInvoiceGetSubmissionResponseIsError = "N"
                _AcCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty

                ' output from get Submission
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                ' The output counters start at 0 and the output dates at Nothing, and this method
                ' reads none of them.
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount = 0
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty

                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                _AcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty

                ' The cancel request and response start empty, with the error flag "N".
                _AcCusInvoiceM.EInvoiceCancelRequestDate = Nothing
                _AcCusInvoiceM.EInvoiceCancelRequestBy = String.Empty
                _AcCusInvoiceM.EInvoiceCancelRequestBody = String.Empty
                _AcCusInvoiceM.EInvoiceCancelResponseDate = Nothing
                _AcCusInvoiceM.EInvoiceCancelResponseBy = String.Empty
                _AcCusInvoiceM.EInvoiceCancelResponseBody = String.Empty
                _AcCusInvoiceM.EInvoiceCancelResponseIsError = "N"
                _AcCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                _AcCusInvoiceM.EInvoiceCancelResponseErrorCode = String.Empty
                _AcCusInvoiceM.EInvoiceCancelResponseErrorMessage = String.Empty
                _AcCusInvoiceM.EInvoiceCancelResponseErrorTarget = String.Empty
                _AcCusInvoiceM.EInvoiceCancelResponseErrorDetails = String.Empty

                ' A process stamp of 0 and a blank process name, user, dates and log mark an
                ' invoice that no process has handled yet.
                _AcCusInvoiceM.EInvoiceProcessStamp = 0
                _AcCusInvoiceM.EInvoiceProcessName = String.Empty
                _AcCusInvoiceM.EInvoiceProcessBy = String.Empty
                _AcCusInvoiceM.EInvoiceProcessStartDate = Nothing
                _AcCusInvoiceM.EInvoiceProcessEndDate = Nothing
                _AcCusInvoiceM.EInvoiceProcessLog = String.Empty
                _AcCusInvoiceM.EInvoiceSEPSelfServiceUrl = String.Empty

                ' The e-invoice match fields stay blank, because this import does no matching
                ' against other documents.
                _AcCusInvoiceM.EInvoiceMatchType = String.Empty
                _AcCusInvoiceM.EInvoiceMatchDocumentNo = String.Empty
                _AcCusInvoiceM.EInvoiceMatchReferenceNumber = String.Empty

                ' Numbering restarts for each invoice, and ItemNo and ItemDisplaySeq always match.
                Dim itemNo As Integer = 0
                ' Only rows whose debit minus credit is zero or more become invoice lines here;
                ' rows with a negative net are gathered below into the discount lines. A DBNull or
                ' non-numeric debit or credit makes Convert.ToDecimal throw, which ends in the
                ' Catch with the exception message.
                For Each rowDetail In (From row In paramCusInvoiceD Let debit = Convert.ToDecimal(row(Me.colNameDocItemDebitAmount)) Let credit = Convert.ToDecimal(row(Me.colNameDocItemCreditAmount)) Where (debit - credit) >= 0 Select row)
                    ' itemNo is raised before it is used, so the first detail line is number 1.
                    itemNo += 1
                    ' The remark is read with ToString, so a DBNull cell gives an empty remark
                    ' rather than Nothing.
                    Dim _ItemRemark As String = rowDetail(Me.colNameDocItemRemark).ToString()
                    ' This starts at 0, and the TryParse below overwrites it.
                    Dim _ItemUnitPrice As Decimal = 0
                    ' Quantity is always 1 and the discount always 0 for these lines, so gross,
                    ' total and unit price all equal the base amount.
                    Dim _ItemQuantity As Decimal = 1
                    ' This is fixed at 0 because discounts in this import come only through the
                    ' separate negative-net discount lines, never on a detail line.
                    Dim _ItemDiscountAmount As Decimal = 0
                    ' This starts as "N", and the flag check after the tax validation sets the
                    ' final value.
                    Dim _ItemIsGSTInclusive As String = "N"
                    Dim _ItemGSTAmount As Decimal = 0
                    ' Debit and credit are parsed again with TryParse here, even though the query
                    ' that selected this row already converted them with Convert.ToDecimal.
                    Dim _ItemDebitAmount As Decimal = 0
                    Dim _ItemCreditAmount As Decimal = 0
                    ' This is set after the tax checks to debit minus credit.
                    Dim _ItemDiscountAmountConvert As Decimal = 0
                    ' This stays 0 when the line has no tax code; otherwise it takes TaxPercent
                    ' from the tax lookup.
                    Dim _ItemGSTPercent As Decimal = 0
                    ' Nothing in this method changes this flag, so it stays 0.
                    Dim _ItemGSTInclusiveFlag As Integer = 0

                    ' A DBNull or empty tax-code cell gives "", which sends the line to the
                    ' no-tax-code branch below.
                    Dim _ItemTaxType As String = rowDetail(Me.colNameDocItemTaxType).ToString()
                    ' PadLeft turns a one-digit ID such as "6" into "06". An empty cell becomes
                    ' "00", which fails the check for lines that have no tax code.
                    Dim _ItemAcEInvoiceItemTaxTypeID As String = rowDetail(Me.colNameDocItemEInvoiceItemTaxTypeID).ToString().PadLeft(2, "0"c)

                    ' Decimal.TryParse sets the target to 0 when the text does not parse, so a
                    ' blank or unreadable base amount counts as 0 instead of failing. The Convert
                    ' call only re-reads a value that already parsed. Parsing uses the current
                    ' culture.
                    If Decimal.TryParse(rowDetail(Me.colNameDocItemBaseAmount).ToString(), _ItemUnitPrice) Then
                        _ItemUnitPrice = Convert.ToDecimal(rowDetail(Me.colNameDocItemBaseAmount))
                    End If

                    ' The same rule applies to the tax: unreadable text counts as 0, and the tax
                    ' check below then compares against that 0.
                    If Decimal.TryParse(rowDetail(Me.colNameDocItemTaxAmount).ToString(), _ItemGSTAmount) Then
                        _ItemGSTAmount = Convert.ToDecimal(rowDetail(Me.colNameDocItemTaxAmount))
                    End If

                    If Decimal.TryParse(rowDetail(Me.colNameDocItemDebitAmount).ToString(), _ItemDebitAmount) Then
                        ' Debit and credit use the same fallback, so unreadable text counts as 0,
                        ' and both values feed the net amount used by the total check.
                        _ItemDebitAmount = Convert.ToDecimal(rowDetail(Me.colNameDocItemDebitAmount))
                    End If

                    If Decimal.TryParse(rowDetail(Me.colNameDocItemCreditAmount).ToString(), _ItemCreditAmount) Then
                        _ItemCreditAmount = Convert.ToDecimal(rowDetail(Me.colNameDocItemCreditAmount))
                    End If

                    ' validate tax type
                    If Not String.IsNullOrEmpty(_ItemTaxType) Then
                        ' A new table is filled for each taxed line, so each lookup starts with an
                        ' empty result.
                        Dim dt_taxcode As New DataTable
                        ' The e-invoice tax type comes from AcTax.TaxType: SLT gives '01', SVT
                        ' gives '02', and any other type gives '06'. Only the first matching row
                        ' is used.
                        Dim cmd As New SymeTra("SELECT TaxPercent, CASE TaxType WHEN 'SLT' THEN '01' WHEN 'SVT' THEN '02' ELSE '06' END AS AcEInvoiceTaxTypeID FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                        ' The tax code is bound to @AcTaxID before the script text is generated.
                        cmd.SetParameter("AcTaxID", _ItemTaxType, True)
                        ' GenerateScript returns the SQL text that the adapter below runs on
                        ' myConnection.
                        Dim sql As String = cmd.GenerateScript(False)
                        ' SqlDataAdapter.Fill opens myConnection if it is closed and closes it
                        ' again afterwards, and the Using block disposes the adapter after each
                        ' lookup. One query runs for each taxed line.
                        Using adapter As New SqlClient.SqlDataAdapter(sql, myConnection)
                            adapter.Fill(dt_taxcode)
                            ' DoEvents lets the Windows Forms UI process pending messages between
                            ' the per-line lookups.
                            Application.DoEvents()
                        End Using
                        ' An unknown tax code stops the whole import. The method returns at once,
                        ' and the ByRef outputs keep whatever they held before this header row.
                        If dt_taxcode.Rows.Count = 0 Then
                            ' Unlike the later type-mismatch message, this message does not name
                            ' the missing tax code.
                            paramError = "Tax Type not found in DB, Import failed."
                            Return False
                        Else
                            ' CDec throws if TaxPercent is DBNull, and that exception ends in the
                            ' Catch rather than here.
                            _ItemGSTPercent = CDec(dt_taxcode.Rows(0).Item("TaxPercent"))
                            ' For codes that map to '01' or '02', the export's own e-invoice tax
                            ' type must equal the mapped one. Codes that map to '06' accept any
                            ' value from the export.
                            If (dt_taxcode.Rows(0).Item("AcEInvoiceTaxTypeID") = "01" Or dt_taxcode.Rows(0).Item("AcEInvoiceTaxTypeID") = "02") AndAlso dt_taxcode.Rows(0).Item("AcEInvoiceTaxTypeID") <> _ItemAcEInvoiceItemTaxTypeID Then
                                ' This message names the exported tax code, so the failing line
                                ' can be found.
                                paramError = $"AcEInvoiceItemTaxTypeID for Tax Code {_ItemTaxType} incorrect, Import failed."
                                Return False
                            Else
                                ' The tax is recomputed as (base × quantity − discount) × percent
                                ' / 100, rounded to 2 places with the default banker's rounding,
                                ' and may differ from the exported tax by at most 0.01. Quantity
                                ' is 1 and discount 0 here, so a base of 1000.00 at 6% gives
                                ' 60.00: an exported 60.01 passes and 60.02 fails.
                                If Math.Abs(Math.Round(((((_ItemUnitPrice * _ItemQuantity))) - _ItemDiscountAmount) * _ItemGSTPercent / 100, 2) - _ItemGSTAmount) > 0.01D Then
                                    ' For example, a base of 1000.00 at 6% with an exported tax of
                                    ' 59.98 differs by 0.02 and fails here.
                                    paramError = "The value of Item Tax Amount is incorrect. Import failed."
                                    Return False
                                End If
                            End If
                        End If
                    Else
                        ' A line with no tax code must be sent as e-invoice tax type '06'.
                        If _ItemAcEInvoiceItemTaxTypeID <> "06" Then
                            ' For example, a line with no tax code and an exported tax type of
                            ' '01' stops the import here.
                            paramError = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                            Return False
                        End If
                    End If

                    ' Despite its name, this holds the line's net debit minus credit, which the
                    ' total check below compares with price plus tax.
                    _ItemDiscountAmountConvert = _ItemDebitAmount - _ItemCreditAmount

                    ' Because the flag above is always 0, every detail line gets "N".
                    If _ItemGSTInclusiveFlag = 0 Then
                        _ItemIsGSTInclusive = "N" 'Get from VrItem.TaxCode and VrTax
                    Else
                        _ItemIsGSTInclusive = "Y" 'Get from VrItem.TaxCode and VrTax
                    End If

                    ' The line object is created only after all tax checks on this row have
                    ' passed.
                    Dim _AcCusInvoiceD As New ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceD
                    ' Each line gets its own new GUID as its ID.
                    _AcCusInvoiceD.AcCusInvoiceDID = Guid.NewGuid.ToString
                    ' This links the line to its header through the invoice ID, which was set from
                    ' the document number.
                    _AcCusInvoiceD.AcCusInvoiceMID = _AcCusInvoiceM.AcCusInvoiceMID
                    _AcCusInvoiceD.ItemNo = itemNo
                    _AcCusInvoiceD.ItemDisplaySeq = itemNo
                    _AcCusInvoiceD.AcCompanyID = _AcCompanyID
                    ' Lines are not tied to stock, so the stock ID and unit of measure stay blank.
                    _AcCusInvoiceD.AcStockID = ""
                    _AcCusInvoiceD.AcStockUOMID = ""
                    ' For example, a base of 1000.00 gives a unit price, gross and total price of
                    ' 1000.00 each, since the quantity is 1 and the discount is 0.
                    _AcCusInvoiceD.ItemUnitPrice = _ItemUnitPrice
                    _AcCusInvoiceD.ItemQuantity = _ItemQuantity
                    _AcCusInvoiceD.ItemGrossTotal = ((_ItemUnitPrice * _ItemQuantity))
                    ' The discount type holds the discount amount as text, which is "0" for these
                    ' lines.
                    _AcCusInvoiceD.ItemDiscountType = _ItemDiscountAmount.ToString
                    _AcCusInvoiceD.ItemDiscountAmount = _ItemDiscountAmount
                    _AcCusInvoiceD.ItemTotalPrice = _AcCusInvoiceD.ItemGrossTotal - _AcCusInvoiceD.ItemDiscountAmount
                    ' With the rate at 1.0, each local amount below equals its document amount.
                    _AcCusInvoiceD.ItemCurrencyRate = 1.0
                    _AcCusInvoiceD.ItemLocalGrossTotal = _AcCusInvoiceD.ItemGrossTotal * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalDiscountAmount = _AcCusInvoiceD.ItemDiscountAmount * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalTotalPrice = _AcCusInvoiceD.ItemTotalPrice * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemRemark1 = _ItemRemark
                    _AcCusInvoiceD.ItemRemark2 = String.Empty
                    ' Matching is off for every imported line.
                    _AcCusInvoiceD.MatchIsActive = "N"
                    _AcCusInvoiceD.MatchType = String.Empty
                    _AcCusInvoiceD.MatchDocumentNo = String.Empty
                    _AcCusInvoiceD.MatchItemNo = 0
                    _AcCusInvoiceD.CreateBy = _UserID
                    _AcCusInvoiceD.CreateDate = _SystemDate
                    _AcCusInvoiceD.EditBy = _UserID
                    _AcCusInvoiceD.EditDate = _SystemDate
                    _AcCusInvoiceD.Stamp = 0
                    ' The raw tax code, which may be empty, is stored on the line; a non-empty
                    ' code has already been checked against AcTax above.
                    _AcCusInvoiceD.AcTaxID = _ItemTaxType
                    _AcCusInvoiceD.ItemIsGSTInclusive = _ItemIsGSTInclusive
                    _AcCusInvoiceD.ItemIsCapitalGoods = "N"
                    ' This is the looked-up percent, or 0 for a line without a tax code.
                    _AcCusInvoiceD.ItemGSTPercent = _ItemGSTPercent
                    ' The entered unit price is the same base amount, and no GST-inclusive
                    ' conversion is made.
                    _AcCusInvoiceD.ItemUnitPriceInput = _AcCusInvoiceD.ItemUnitPrice
                    ' These with-GST figures come from the looked-up percent, while the line total
                    ' with GST below uses the exported tax amount. The two agree only when that
                    ' tax equals the exact percentage; for example, a unit price of 1000 at 6%
                    ' gives 1060.
                    _AcCusInvoiceD.ItemUnitPriceWithGST = _AcCusInvoiceD.ItemUnitPrice + ((_AcCusInvoiceD.ItemUnitPrice * _ItemGSTPercent) / 100)
                    _AcCusInvoiceD.ItemUnitPriceWithoutGST = _AcCusInvoiceD.ItemUnitPrice
                    ' Gross with GST follows the same percent-based rule, so 1000.00 at 6% gives
                    ' 1060.00.
                    _AcCusInvoiceD.ItemGrossTotalWithGST = _AcCusInvoiceD.ItemGrossTotal + ((_AcCusInvoiceD.ItemGrossTotal * _ItemGSTPercent) / 100)
                    _AcCusInvoiceD.ItemGrossTotalWithoutGST = _AcCusInvoiceD.ItemGrossTotal
                    ' The discount is 0 on these lines, so both discount figures stay 0.
                    _AcCusInvoiceD.ItemDiscountAmountWithGST = _AcCusInvoiceD.ItemDiscountAmount + ((_AcCusInvoiceD.ItemDiscountAmount * _ItemGSTPercent) / 100)
                    _AcCusInvoiceD.ItemDiscountAmountWithoutGST = _AcCusInvoiceD.ItemDiscountAmount

                    ' Price plus exported tax must equal debit minus credit exactly, with no
                    ' rounding tolerance: a base of 1000.00 with tax 60.00 needs a net of 1060.00.
                    ' A tax that passed the 0.01 tolerance above must still match the net here to
                    ' the cent.
                    If (_AcCusInvoiceD.ItemTotalPrice + _ItemGSTAmount) - _ItemDiscountAmountConvert <> 0 Then
                        ' For example, a base of 1000.00, a tax of 60.00 and a net of 1059.99
                        ' differ by 0.01 and fail here.
                        paramError = "The value of Item Total Price is incorrect. Import failed."
                        Return False
                    End If

                    ' This uses the exported tax, which the check above tied to debit minus
                    ' credit, so it equals the line's net amount.
                    _AcCusInvoiceD.ItemTotalPriceWithGST = _AcCusInvoiceD.ItemTotalPrice + _ItemGSTAmount
                    _AcCusInvoiceD.ItemTotalPriceWithoutGST = _AcCusInvoiceD.ItemTotalPrice
                    ' The stored tax is the exported value, not the recomputed one, and the two
                    ' may differ by up to 0.01.
                    _AcCusInvoiceD.ItemGSTAmount = _ItemGSTAmount
                    _AcCusInvoiceD.ItemLocalGSTAmount = _ItemGSTAmount * _AcCusInvoiceD.ItemCurrencyRate
                    ' Every local figure is the document figure times the rate of 1.0.
                    _AcCusInvoiceD.ItemLocalGrossTotalWithGST = _AcCusInvoiceD.ItemGrossTotalWithGST * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalGrossTotalWithoutGST = _AcCusInvoiceD.ItemGrossTotalWithoutGST * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalDiscountAmountWithGST = _AcCusInvoiceD.ItemDiscountAmountWithGST * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalDiscountAmountWithoutGST = _AcCusInvoiceD.ItemDiscountAmountWithoutGST * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalTotalPriceWithGST = _AcCusInvoiceD.ItemTotalPriceWithGST * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalTotalPriceWithoutGST = _AcCusInvoiceD.ItemTotalPriceWithoutGST * _AcCusInvoiceD.ItemCurrencyRate
                    ' Every line posts to the same sales account, GST output account, department
                    ' and job, whatever its tax code.
                    _AcCusInvoiceD.AccountNoItem = _CompanySetting.AccountNoSales
                    _AcCusInvoiceD.AccountNoGST = _CompanySetting.AccountNoGSTOutputControl
                    _AcCusInvoiceD.AcAccountDepartmentID = _CompanySetting.AcAccountDepartmentID
                    _AcCusInvoiceD.AcAccountJobID = _CompanySetting.AcAccountJobID
                    ' Channel and marketplace fields are left empty because these lines do not
                    ' come from an order channel.
                    _AcCusInvoiceD.AcDocumentChannelID = Nothing
                    _AcCusInvoiceD.AcDocumentChannelStoreID = Nothing
                    _AcCusInvoiceD.AcDocumentChannelOrderID = Nothing
                    _AcCusInvoiceD.AcDocumentChannelOrderItemID = Nothing
                    ' No salesman or commission is recorded on a line.
                    _AcCusInvoiceD.AcSalesmanID = String.Empty
                    _AcCusInvoiceD.AcSalesmanID02 = String.Empty
                    _AcCusInvoiceD.SalesmanCommissionAmount = 0
                    _AcCusInvoiceD.SalesmanCommissionAmount02 = 0
                    _AcCusInvoiceD.AcTariffID = String.Empty
                    _AcCusInvoiceD.AcDocumentMarketplaceOrderID = String.Empty
                    _AcCusInvoiceD.AcDocumentMarketplaceChannelName = String.Empty
                    _AcCusInvoiceD.StockBarcode = String.Empty
                    _AcCusInvoiceD.ItemRemark3 = String.Empty
                    ' A fee type of "tuition fee", compared trimmed and case-insensitively, gets
                    ' classification "010"; every other fee type gets "022".
                    Dim acEInvoiceItemClassificationID As String = IIf(rowDetail(Me.colNameFeeType).ToString.Trim.ToLower.Equals("tuition fee"), "010", "022")
                    ' The classification reads the column named by colNameFeeType, while the two
                    ' discount queries below read the fixed column "Fee Head Name".
                    _AcCusInvoiceD.AcEInvoiceItemClassificationID = acEInvoiceItemClassificationID

                    ' The e-invoice item description is cut to the first 300 characters of the
                    ' remark.
                    If _AcCusInvoiceD.ItemRemark1.Length <= 300 Then
                        ' ItemRemark1 holds the ToString result of the cell, so Length works even
                        ' when the cell was DBNull.
                        _AcCusInvoiceD.EInvoiceItemDescription = _AcCusInvoiceD.ItemRemark1
                    Else
                        _AcCusInvoiceD.EInvoiceItemDescription = _AcCusInvoiceD.ItemRemark1.Substring(0, 300)
                    End If

                    ' The e-invoice unit price is the price without tax, which is the same as
                    ' ItemUnitPrice here.
                    _AcCusInvoiceD.EInvoiceItemUnitPrice = _AcCusInvoiceD.ItemUnitPriceWithoutGST
                    ' After PadLeft the ID is never empty, so the line keeps the padded export
                    ' value.
                    _AcCusInvoiceD.AcEInvoiceItemTaxTypeID = IIf(String.IsNullOrEmpty(_ItemAcEInvoiceItemTaxTypeID), "06", _ItemAcEInvoiceItemTaxTypeID)
                    ' The tax rate and tax amount sent on the e-invoice line are the looked-up
                    ' percent and the exported tax.
                    _AcCusInvoiceD.EInvoiceItemTaxRate = _AcCusInvoiceD.ItemGSTPercent
                    _AcCusInvoiceD.EInvoiceItemTaxAmount = _AcCusInvoiceD.ItemGSTAmount
                    _AcCusInvoiceD.EInvoiceItemTaxExemptionDetails = String.Empty
                    _AcCusInvoiceD.EInvoiceItemAmountExemptedFromTax = 0
                    ' The subtotal and the total excluding tax both equal the base amount here,
                    ' because there is no discount.
                    _AcCusInvoiceD.EInvoiceItemSubTotal = _AcCusInvoiceD.ItemGrossTotalWithoutGST
                    _AcCusInvoiceD.EInvoiceItemTotalExcludingTax = _AcCusInvoiceD.ItemTotalPriceWithoutGST
                    _AcCusInvoiceD.EInvoiceItemQuantity = _AcCusInvoiceD.ItemQuantity

                    ' The UOM is always empty here, so the 5-character cut does not change these
                    ' lines.
                    If _AcCusInvoiceD.AcStockUOMID.Length <= 5 Then
                        ' Detail lines always take this branch, which gives an empty measurement.
                        _AcCusInvoiceD.EInvoiceItemMeasurement = _AcCusInvoiceD.AcStockUOMID
                    Else
                        _AcCusInvoiceD.EInvoiceItemMeasurement = _AcCusInvoiceD.AcStockUOMID.Substring(0, 5)
                    End If

                    ' The discount rate and fee charges stay 0, and the discount amount copied
                    ' below is 0 for these lines.
                    _AcCusInvoiceD.EInvoiceItemDiscountRate = 0
                    _AcCusInvoiceD.EInvoiceItemDiscountAmount = _AcCusInvoiceD.ItemDiscountAmount
                    _AcCusInvoiceD.EInvoiceItemFeeChargeRate = 0
                    _AcCusInvoiceD.EInvoiceItemFeeChargeAmount = 0
                    ' Tariff code, origin country and exemption ID are blank on every line.
                    _AcCusInvoiceD.EInvoiceItemProductTariffCode = String.Empty
                    _AcCusInvoiceD.AcEInvoiceItemOriginCountryID = String.Empty
                    _AcCusInvoiceD.AcINCardPointExemptID = String.Empty

                    ' A line is added only after every check on it has passed, so a failing line
                    ' never reaches the list.
                    _AcCusInvoiceDs.Add(_AcCusInvoiceD)

                Next rowDetail

                ' Negative-net rows whose "Fee Head Name" is "tuition fee" (trimmed, any case) are
                ' summed into one "Discount" line. A null fee head name makes Trim throw, which
                ' ends in the Catch.
                Dim invoiceOtherDiscount = From row In paramCusInvoiceD
                                           Let debit = Convert.ToDecimal(row(Me.colNameDocItemDebitAmount))
                                           Let credit = Convert.ToDecimal(row(Me.colNameDocItemCreditAmount))
                                           Where (debit - credit) < 0 AndAlso row.Field(Of String)("Fee Head Name").Trim().ToLower() = "tuition fee"
                                           Select (debit - credit)
                ' The sum is negative; for example, credits of 500 and 200 with no debit give
                ' -700.
                Dim OtherDiscount As Decimal = invoiceOtherDiscount.Sum()
                ' When no row qualifies, the sum is 0 and no discount line is added.
                If OtherDiscount <> 0 Then
                    ' Adjustment lines continue the numbering after the detail lines, so ItemNo
                    ' stays unique within the invoice.
                    itemNo += 1

                    ' Every adjustment line carries the fixed remark "Discount", whatever fee
                    ' heads it sums.
                    Dim _ItemRemark As String = "Discount"
                    ' With a unit price of 0 and a quantity of 1, the line's gross is 0, and only
                    ' the discount carries the amount.
                    Dim _ItemUnitPrice As Decimal = 0
                    Dim _ItemQuantity As Decimal = 1
                    ' The sign is flipped to a positive discount: -700 becomes 700, so the line's
                    ' gross is 0 and its total price is 0 − 700 = −700.
                    Dim _ItemDiscountAmountConvert As Decimal = OtherDiscount * -1
                    ' These lines have no tax, so the percent and the tax amount stay 0.
                    Dim _ItemIsGSTInclusive As String = "N"
                    Dim _ItemGSTPercent As Decimal = 0
                    Dim _ItemGSTAmount As Decimal = 0

                    ' The percent above is 0, so this always gives "N".
                    If _ItemGSTPercent = 0 Then
                        _ItemIsGSTInclusive = "N" 'Get from VrItem.TaxCode and VrTax
                    Else
                        _ItemIsGSTInclusive = "Y" 'Get from VrItem.TaxCode and VrTax
                    End If

                    ' This line uses the same field layout as a detail line, so the header sums
                    ' below treat all lines alike.
                    Dim _AcCusInvoiceD As New ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceD

                    ' Each adjustment line also gets a new GUID.
                    _AcCusInvoiceD.AcCusInvoiceDID = Guid.NewGuid.ToString
                    _AcCusInvoiceD.AcCusInvoiceMID = _AcCusInvoiceM.AcCusInvoiceMID
                    _AcCusInvoiceD.ItemNo = itemNo
                    _AcCusInvoiceD.ItemDisplaySeq = itemNo
                    _AcCusInvoiceD.AcCompanyID = _AcCompanyID
                    _AcCusInvoiceD.AcStockID = ""
                    _AcCusInvoiceD.AcStockUOMID = ""
                    _AcCusInvoiceD.ItemUnitPrice = _ItemUnitPrice
                    _AcCusInvoiceD.ItemQuantity = _ItemQuantity
                    _AcCusInvoiceD.ItemGrossTotal = ((_ItemUnitPrice * _ItemQuantity))
                    ' As on detail lines, the discount type holds the discount amount as text.
                    _AcCusInvoiceD.ItemDiscountType = _ItemDiscountAmountConvert.ToString
                    _AcCusInvoiceD.ItemDiscountAmount = _ItemDiscountAmountConvert
                    ' In the running example, 0 − 700 = −700, and that value flows unchanged into
                    ' the local, with-GST and without-GST totals.
                    _AcCusInvoiceD.ItemTotalPrice = _AcCusInvoiceD.ItemGrossTotal - _AcCusInvoiceD.ItemDiscountAmount
                    _AcCusInvoiceD.ItemCurrencyRate = 1.0
                    _AcCusInvoiceD.ItemLocalGrossTotal = _AcCusInvoiceD.ItemGrossTotal * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalDiscountAmount = _AcCusInvoiceD.ItemDiscountAmount * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalTotalPrice = _AcCusInvoiceD.ItemTotalPrice * _AcCusInvoiceD.ItemCurrencyRate
                    ' The remark "Discount" is also the source of the e-invoice description below.
                    _AcCusInvoiceD.ItemRemark1 = _ItemRemark
                    _AcCusInvoiceD.ItemRemark2 = String.Empty
                    _AcCusInvoiceD.MatchIsActive = "N"
                    _AcCusInvoiceD.MatchType = String.Empty
                    _AcCusInvoiceD.MatchDocumentNo = String.Empty
                    _AcCusInvoiceD.MatchItemNo = 0
                    _AcCusInvoiceD.CreateBy = _UserID
                    _AcCusInvoiceD.CreateDate = _SystemDate
                    _AcCusInvoiceD.EditBy = _UserID
                    _AcCusInvoiceD.EditDate = _SystemDate
                    _AcCusInvoiceD.Stamp = 0
                    ' Adjustment lines carry no tax code and no tax, and are sent as e-invoice tax
                    ' type '06'.
                    _AcCusInvoiceD.AcTaxID = String.Empty
                    _AcCusInvoiceD.ItemIsGSTInclusive = _ItemIsGSTInclusive
                    _AcCusInvoiceD.ItemIsCapitalGoods = "N"
                    _AcCusInvoiceD.ItemGSTPercent = _ItemGSTPercent
                    _AcCusInvoiceD.ItemUnitPriceInput = _AcCusInvoiceD.ItemUnitPrice
                    ' With no tax, the with-GST and without-GST values all equal the plain ones,
                    ' so ItemTotalPriceWithGST is −700 and lowers the header net amount.
                    _AcCusInvoiceD.ItemUnitPriceWithGST = _AcCusInvoiceD.ItemUnitPrice
                    _AcCusInvoiceD.ItemUnitPriceWithoutGST = _AcCusInvoiceD.ItemUnitPrice
                    _AcCusInvoiceD.ItemGrossTotalWithGST = _AcCusInvoiceD.ItemGrossTotal
                    _AcCusInvoiceD.ItemGrossTotalWithoutGST = _AcCusInvoiceD.ItemGrossTotal
                    _AcCusInvoiceD.ItemDiscountAmountWithGST = _AcCusInvoiceD.ItemDiscountAmount
                    _AcCusInvoiceD.ItemDiscountAmountWithoutGST = _AcCusInvoiceD.ItemDiscountAmount
                    _AcCusInvoiceD.ItemTotalPriceWithGST = _AcCusInvoiceD.ItemTotalPrice
                    _AcCusInvoiceD.ItemTotalPriceWithoutGST = _AcCusInvoiceD.ItemTotalPrice
                    ' A tax of 0 means this line adds nothing to the header tax totals.
                    _AcCusInvoiceD.ItemGSTAmount = _ItemGSTAmount
                    _AcCusInvoiceD.ItemLocalGSTAmount = _ItemGSTAmount * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalGrossTotalWithGST = _AcCusInvoiceD.ItemGrossTotalWithGST * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalGrossTotalWithoutGST = _AcCusInvoiceD.ItemGrossTotalWithoutGST * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalDiscountAmountWithGST = _AcCusInvoiceD.ItemDiscountAmountWithGST * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalDiscountAmountWithoutGST = _AcCusInvoiceD.ItemDiscountAmountWithoutGST * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalTotalPriceWithGST = _AcCusInvoiceD.ItemTotalPriceWithGST * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalTotalPriceWithoutGST = _AcCusInvoiceD.ItemTotalPriceWithoutGST * _AcCusInvoiceD.ItemCurrencyRate
                    ' The discount line posts to the same sales and GST accounts as the detail
                    ' lines.
                    _AcCusInvoiceD.AccountNoItem = _CompanySetting.AccountNoSales
                    _AcCusInvoiceD.AccountNoGST = _CompanySetting.AccountNoGSTOutputControl
                    _AcCusInvoiceD.AcAccountDepartmentID = _CompanySetting.AcAccountDepartmentID
                    _AcCusInvoiceD.AcAccountJobID = _CompanySetting.AcAccountJobID
                    ' Channel, salesman, tariff and marketplace fields are blank, as on detail
                    ' lines.
                    _AcCusInvoiceD.AcDocumentChannelID = Nothing
                    _AcCusInvoiceD.AcDocumentChannelStoreID = Nothing
                    _AcCusInvoiceD.AcDocumentChannelOrderID = Nothing
                    _AcCusInvoiceD.AcDocumentChannelOrderItemID = Nothing
                    _AcCusInvoiceD.AcSalesmanID = String.Empty
                    _AcCusInvoiceD.AcSalesmanID02 = String.Empty
                    _AcCusInvoiceD.SalesmanCommissionAmount = 0
                    _AcCusInvoiceD.SalesmanCommissionAmount02 = 0
                    _AcCusInvoiceD.AcTariffID = String.Empty
                    _AcCusInvoiceD.AcDocumentMarketplaceOrderID = String.Empty
                    _AcCusInvoiceD.AcDocumentMarketplaceChannelName = String.Empty
                    _AcCusInvoiceD.StockBarcode = String.Empty
                    _AcCusInvoiceD.ItemRemark3 = String.Empty
                    ' This is the same classification the detail loop gives tuition-fee lines.
                    Dim acEInvoiceItemClassificationID As String = "010"
                    _AcCusInvoiceD.AcEInvoiceItemClassificationID = acEInvoiceItemClassificationID

                    ' "Discount" is well under 300 characters, so the first branch is always
                    ' taken.
                    If _AcCusInvoiceD.ItemRemark1.Length <= 300 Then
                        _AcCusInvoiceD.EInvoiceItemDescription = _AcCusInvoiceD.ItemRemark1
                    Else
                        _AcCusInvoiceD.EInvoiceItemDescription = _AcCusInvoiceD.ItemRemark1.Substring(0, 300)
                    End If

                    ' The e-invoice unit price is 0, while the e-invoice discount amount below
                    ' carries the 700.
                    _AcCusInvoiceD.EInvoiceItemUnitPrice = _AcCusInvoiceD.ItemUnitPriceWithoutGST
                    ' An untaxed adjustment line gets the literal "06", in line with the rule that
                    ' detail lines without a tax code must use '06'.
                    _AcCusInvoiceD.AcEInvoiceItemTaxTypeID = "06"
                    _AcCusInvoiceD.EInvoiceItemTaxRate = _AcCusInvoiceD.ItemGSTPercent
                    _AcCusInvoiceD.EInvoiceItemTaxAmount = _AcCusInvoiceD.ItemGSTAmount
                    _AcCusInvoiceD.EInvoiceItemTaxExemptionDetails = String.Empty
                    _AcCusInvoiceD.EInvoiceItemAmountExemptedFromTax = 0
                    ' In the running example, the subtotal is 0 and the total excluding tax is
                    ' −700.
                    _AcCusInvoiceD.EInvoiceItemSubTotal = _AcCusInvoiceD.ItemGrossTotalWithoutGST
                    _AcCusInvoiceD.EInvoiceItemTotalExcludingTax = _AcCusInvoiceD.ItemTotalPriceWithoutGST
                    _AcCusInvoiceD.EInvoiceItemQuantity = _AcCusInvoiceD.ItemQuantity

                    ' The UOM is empty, so the measurement is empty.
                    If _AcCusInvoiceD.AcStockUOMID.Length <= 5 Then
                        _AcCusInvoiceD.EInvoiceItemMeasurement = _AcCusInvoiceD.AcStockUOMID
                    Else
                        _AcCusInvoiceD.EInvoiceItemMeasurement = _AcCusInvoiceD.AcStockUOMID.Substring(0, 5)
                    End If

                    _AcCusInvoiceD.EInvoiceItemDiscountRate = 0
                    ' The e-invoice discount amount is the positive 700, while the line total
                    ' stays −700.
                    _AcCusInvoiceD.EInvoiceItemDiscountAmount = _AcCusInvoiceD.ItemDiscountAmount
                    _AcCusInvoiceD.EInvoiceItemFeeChargeRate = 0
                    _AcCusInvoiceD.EInvoiceItemFeeChargeAmount = 0
                    _AcCusInvoiceD.EInvoiceItemProductTariffCode = String.Empty
                    _AcCusInvoiceD.AcEInvoiceItemOriginCountryID = String.Empty
                    _AcCusInvoiceD.AcINCardPointExemptID = String.Empty

                    ' This line is added after the detail lines, so it follows them in
                    ' ItemDisplaySeq order.
                    _AcCusInvoiceDs.Add(_AcCusInvoiceD)

                End If

                ' Negative-net rows of every other fee head go into a second line, also labelled
                ' "Discount", with classification "022". The split depends only on the "tuition
                ' fee" text, so each negative row lands in exactly one of the two lines.
                Dim invoiceOtherFee = From row In paramCusInvoiceD
                                      Let debit = Convert.ToDecimal(row(Me.colNameDocItemDebitAmount))
                                      Let credit = Convert.ToDecimal(row(Me.colNameDocItemCreditAmount))
                                      Where (debit - credit) < 0 AndAlso row.Field(Of String)("Fee Head Name").Trim().ToLower() <> "tuition fee"
                                      Select (debit - credit)
                ' For example, a single credit of 50 under another fee head gives −50.
                Dim otherFeeNonTuition As Decimal = invoiceOtherFee.Sum()
                ' Each selected term is negative, so the sum is nonzero exactly when at least one
                ' row qualifies.
                If otherFeeNonTuition <> 0 Then

                    ' This line is numbered after the tuition discount line if there is one, or
                    ' straight after the detail lines if not.
                    itemNo += 1

                    ' It has the same fixed remark "Discount" as the tuition discount line, so
                    ' only the classification tells the two apart.
                    Dim _ItemRemark As String = "Discount"
                    Dim _ItemUnitPrice As Decimal = 0
                    Dim _ItemQuantity As Decimal = 1
                    ' −50 becomes 50, which gives a gross of 0 and a total price of −50.
                    Dim _ItemDiscountAmountConvert As Decimal = otherFeeNonTuition * -1
                    Dim _ItemIsGSTInclusive As String = "N"
                    Dim _ItemGSTPercent As Decimal = 0
                    Dim _ItemGSTAmount As Decimal = 0

                    ' The percent is 0, so this gives "N".
                    If _ItemGSTPercent = 0 Then
                        _ItemIsGSTInclusive = "N" 'Get from VrItem.TaxCode and VrTax
                    Else
                        _ItemIsGSTInclusive = "Y" 'Get from VrItem.TaxCode and VrTax
                    End If

                    ' The fields below mirror the tuition discount block one for one; only the
                    ' amount source and the classification differ, so keeping the two blocks alike
                    ' keeps both discount lines shaped the same.
                    Dim _AcCusInvoiceD As New ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceD

                    _AcCusInvoiceD.AcCusInvoiceDID = Guid.NewGuid.ToString
                    _AcCusInvoiceD.AcCusInvoiceMID = _AcCusInvoiceM.AcCusInvoiceMID
                    _AcCusInvoiceD.ItemNo = itemNo
                    _AcCusInvoiceD.ItemDisplaySeq = itemNo
                    _AcCusInvoiceD.AcCompanyID = _AcCompanyID
                    _AcCusInvoiceD.AcStockID = ""
                    _AcCusInvoiceD.AcStockUOMID = ""
                    ' A unit price of 0 and a quantity of 1 give a gross of 0, so the discount
                    ' carries the whole amount.
                    _AcCusInvoiceD.ItemUnitPrice = _ItemUnitPrice
                    _AcCusInvoiceD.ItemQuantity = _ItemQuantity
                    _AcCusInvoiceD.ItemGrossTotal = ((_ItemUnitPrice * _ItemQuantity))
                    ' The discount type again holds the amount as text.
                    _AcCusInvoiceD.ItemDiscountType = _ItemDiscountAmountConvert.ToString
                    _AcCusInvoiceD.ItemDiscountAmount = _ItemDiscountAmountConvert
                    ' The total price is 0 − 50 = −50.
                    _AcCusInvoiceD.ItemTotalPrice = _AcCusInvoiceD.ItemGrossTotal - _AcCusInvoiceD.ItemDiscountAmount
                    _AcCusInvoiceD.ItemCurrencyRate = 1.0
                    _AcCusInvoiceD.ItemLocalGrossTotal = _AcCusInvoiceD.ItemGrossTotal * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalDiscountAmount = _AcCusInvoiceD.ItemDiscountAmount * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalTotalPrice = _AcCusInvoiceD.ItemTotalPrice * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemRemark1 = _ItemRemark
                    _AcCusInvoiceD.ItemRemark2 = String.Empty
                    _AcCusInvoiceD.MatchIsActive = "N"
                    _AcCusInvoiceD.MatchType = String.Empty
                    _AcCusInvoiceD.MatchDocumentNo = String.Empty
                    _AcCusInvoiceD.MatchItemNo = 0
                    _AcCusInvoiceD.CreateBy = _UserID
                    _AcCusInvoiceD.CreateDate = _SystemDate
                    _AcCusInvoiceD.EditBy = _UserID
                    _AcCusInvoiceD.EditDate = _SystemDate
                    _AcCusInvoiceD.Stamp = 0
                    ' This line has no tax code either.
                    _AcCusInvoiceD.AcTaxID = String.Empty
                    _AcCusInvoiceD.ItemIsGSTInclusive = _ItemIsGSTInclusive
                    _AcCusInvoiceD.ItemIsCapitalGoods = "N"
                    _AcCusInvoiceD.ItemGSTPercent = _ItemGSTPercent
                    _AcCusInvoiceD.ItemUnitPriceInput = _AcCusInvoiceD.ItemUnitPrice
                    ' Every with-GST and without-GST figure equals the plain one, because the tax
                    ' is 0.
                    _AcCusInvoiceD.ItemUnitPriceWithGST = _AcCusInvoiceD.ItemUnitPrice
                    _AcCusInvoiceD.ItemUnitPriceWithoutGST = _AcCusInvoiceD.ItemUnitPrice
                    _AcCusInvoiceD.ItemGrossTotalWithGST = _AcCusInvoiceD.ItemGrossTotal
                    _AcCusInvoiceD.ItemGrossTotalWithoutGST = _AcCusInvoiceD.ItemGrossTotal
                    _AcCusInvoiceD.ItemDiscountAmountWithGST = _AcCusInvoiceD.ItemDiscountAmount
                    _AcCusInvoiceD.ItemDiscountAmountWithoutGST = _AcCusInvoiceD.ItemDiscountAmount
                    _AcCusInvoiceD.ItemTotalPriceWithGST = _AcCusInvoiceD.ItemTotalPrice
                    _AcCusInvoiceD.ItemTotalPriceWithoutGST = _AcCusInvoiceD.ItemTotalPrice
                    _AcCusInvoiceD.ItemGSTAmount = _ItemGSTAmount
                    _AcCusInvoiceD.ItemLocalGSTAmount = _ItemGSTAmount * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalGrossTotalWithGST = _AcCusInvoiceD.ItemGrossTotalWithGST * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalGrossTotalWithoutGST = _AcCusInvoiceD.ItemGrossTotalWithoutGST * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalDiscountAmountWithGST = _AcCusInvoiceD.ItemDiscountAmountWithGST * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalDiscountAmountWithoutGST = _AcCusInvoiceD.ItemDiscountAmountWithoutGST * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalTotalPriceWithGST = _AcCusInvoiceD.ItemTotalPriceWithGST * _AcCusInvoiceD.ItemCurrencyRate
                    _AcCusInvoiceD.ItemLocalTotalPriceWithoutGST = _AcCusInvoiceD.ItemTotalPriceWithoutGST * _AcCusInvoiceD.ItemCurrencyRate
                    ' The accounts are the same as on the other lines.
                    _AcCusInvoiceD.AccountNoItem = _CompanySetting.AccountNoSales
                    _AcCusInvoiceD.AccountNoGST = _CompanySetting.AccountNoGSTOutputControl
                    _AcCusInvoiceD.AcAccountDepartmentID = _CompanySetting.AcAccountDepartmentID
                    _AcCusInvoiceD.AcAccountJobID = _CompanySetting.AcAccountJobID
                    _AcCusInvoiceD.AcDocumentChannelID = Nothing
                    _AcCusInvoiceD.AcDocumentChannelStoreID = Nothing
                    _AcCusInvoiceD.AcDocumentChannelOrderID = Nothing
                    _AcCusInvoiceD.AcDocumentChannelOrderItemID = Nothing
                    _AcCusInvoiceD.AcSalesmanID = String.Empty
                    _AcCusInvoiceD.AcSalesmanID02 = String.Empty
                    _AcCusInvoiceD.SalesmanCommissionAmount = 0
                    _AcCusInvoiceD.SalesmanCommissionAmount02 = 0
                    _AcCusInvoiceD.AcTariffID = String.Empty
                    _AcCusInvoiceD.AcDocumentMarketplaceOrderID = String.Empty
                    _AcCusInvoiceD.AcDocumentMarketplaceChannelName = String.Empty
                    _AcCusInvoiceD.StockBarcode = String.Empty
                    _AcCusInvoiceD.ItemRemark3 = String.Empty
                    ' "022" matches the classification that detail lines get for any fee type
                    ' other than tuition fee.
                    Dim acEInvoiceItemClassificationID As String = "022"
                    _AcCusInvoiceD.AcEInvoiceItemClassificationID = acEInvoiceItemClassificationID

                    ' "Discount" always takes the first branch.
                    If _AcCusInvoiceD.ItemRemark1.Length <= 300 Then
                        _AcCusInvoiceD.EInvoiceItemDescription = _AcCusInvoiceD.ItemRemark1
                    Else
                        _AcCusInvoiceD.EInvoiceItemDescription = _AcCusInvoiceD.ItemRemark1.Substring(0, 300)
                    End If

                    _AcCusInvoiceD.EInvoiceItemUnitPrice = _AcCusInvoiceD.ItemUnitPriceWithoutGST
                    ' The line is untaxed, so its type is "06".
                    _AcCusInvoiceD.AcEInvoiceItemTaxTypeID = "06"
                    _AcCusInvoiceD.EInvoiceItemTaxRate = _AcCusInvoiceD.ItemGSTPercent
                    _AcCusInvoiceD.EInvoiceItemTaxAmount = _AcCusInvoiceD.ItemGSTAmount
                    _AcCusInvoiceD.EInvoiceItemTaxExemptionDetails = String.Empty
                    _AcCusInvoiceD.EInvoiceItemAmountExemptedFromTax = 0
                    _AcCusInvoiceD.EInvoiceItemSubTotal = _AcCusInvoiceD.ItemGrossTotalWithoutGST
                    _AcCusInvoiceD.EInvoiceItemTotalExcludingTax = _AcCusInvoiceD.ItemTotalPriceWithoutGST
                    _AcCusInvoiceD.EInvoiceItemQuantity = _AcCusInvoiceD.ItemQuantity

                    ' The UOM is empty, so the measurement is empty.
                    If _AcCusInvoiceD.AcStockUOMID.Length <= 5 Then
                        _AcCusInvoiceD.EInvoiceItemMeasurement = _AcCusInvoiceD.AcStockUOMID
                    Else
                        _AcCusInvoiceD.EInvoiceItemMeasurement = _AcCusInvoiceD.AcStockUOMID.Substring(0, 5)
                    End If

                    _AcCusInvoiceD.EInvoiceItemDiscountRate = 0
                    ' The e-invoice discount amount is the positive 50.
                    _AcCusInvoiceD.EInvoiceItemDiscountAmount = _AcCusInvoiceD.ItemDiscountAmount
                    _AcCusInvoiceD.EInvoiceItemFeeChargeRate = 0
                    _AcCusInvoiceD.EInvoiceItemFeeChargeAmount = 0
                    _AcCusInvoiceD.EInvoiceItemProductTariffCode = String.Empty
                    _AcCusInvoiceD.AcEInvoiceItemOriginCountryID = String.Empty
                    _AcCusInvoiceD.AcINCardPointExemptID = String.Empty

                    ' This line is added last, so when both adjustment lines exist it follows the
                    ' tuition discount line.
                    _AcCusInvoiceDs.Add(_AcCusInvoiceD)

                End If

                ' Header totals are sums over every line, adjustment lines included, so discounts
                ' lower them. For example, a 1000.00 line with 60.00 tax and a 700.00 discount
                ' line give a net of 1060.00 − 700.00 = 360.00.
                _AcCusInvoiceM.DocumentItemGrossTotal = _AcCusInvoiceDs.Sum(Function(x) x.ItemGrossTotal)
                ' In the example, the discount total is 700.00 and the gross total stays 1000.00,
                ' since discount lines add 0 to gross.
                _AcCusInvoiceM.DocumentItemDiscountTotal = _AcCusInvoiceDs.Sum(Function(x) x.ItemDiscountAmount)
                ' The total price before tax is 1000.00 − 700.00 = 300.00.
                _AcCusInvoiceM.DocumentItemTotalPrice = _AcCusInvoiceDs.Sum(Function(x) x.ItemTotalPrice)
                ' These are set to blank and 0 again, so no document-level discount ever applies.
                _AcCusInvoiceM.DocumentDiscountType = String.Empty
                _AcCusInvoiceM.DocumentDiscountAmount = 0
                ' No document-level discount or cent rounding is applied, so the final amount
                ' equals the net amount.
                _AcCusInvoiceM.DocumentNetAmount = _AcCusInvoiceDs.Sum(Function(x) x.ItemTotalPriceWithGST)
                ' The cent balance stays 0 because rounding is off.
                _AcCusInvoiceM.DocumentCentBalance = 0
                _AcCusInvoiceM.DocumentFinalAmount = _AcCusInvoiceM.DocumentNetAmount
                ' The local item total price is the sum of the line local totals, 300.00 in the
                ' example.
                _AcCusInvoiceM.DocumentLocalItemTotalPrice = _AcCusInvoiceDs.Sum(Function(x) x.ItemLocalTotalPrice)
                ' The local discount stays 0, like the document-level discount.
                _AcCusInvoiceM.DocumentLocalDiscountAmount = 0
                ' The currency rate is fixed at 1.0 for MYR, so local amounts repeat the document
                ' amounts.
                _AcCusInvoiceM.DocumentLocalNetAmount = _AcCusInvoiceM.DocumentNetAmount
                _AcCusInvoiceM.DocumentLocalCentBalance = 0
                ' The local final amount also equals the net amount, 360.00 in the example.
                _AcCusInvoiceM.DocumentLocalFinalAmount = _AcCusInvoiceM.DocumentNetAmount

                ' This sums the percent-based gross with GST, 1060.00 + 0 = 1060.00 in the
                ' example, and it can differ from the tax-based net when an exported tax is off by
                ' 0.01.
                _AcCusInvoiceM.DocumentItemGrossTotalWithGST = _AcCusInvoiceDs.Sum(Function(x) x.ItemGrossTotalWithGST)
                _AcCusInvoiceM.DocumentItemGrossTotalWithoutGST = _AcCusInvoiceDs.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                _AcCusInvoiceM.DocumentItemDiscountAmountWithGST = _AcCusInvoiceDs.Sum(Function(x) x.ItemDiscountAmountWithGST)
                ' The discount without GST sums to 700.00.
                _AcCusInvoiceM.DocumentItemDiscountAmountWithoutGST = _AcCusInvoiceDs.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                ' The total with GST is the same sum as DocumentNetAmount above.
                _AcCusInvoiceM.DocumentItemTotalPriceWithGST = _AcCusInvoiceDs.Sum(Function(x) x.ItemTotalPriceWithGST)
                _AcCusInvoiceM.DocumentItemTotalPriceWithoutGST = _AcCusInvoiceDs.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                ' The tax is summed from the exported line taxes, and discount lines add 0, so it
                ' is 60.00 in the example.
                _AcCusInvoiceM.DocumentItemGSTAmount = _AcCusInvoiceDs.Sum(Function(x) x.ItemGSTAmount)
                _AcCusInvoiceM.DocumentItemLocalGSTAmount = _AcCusInvoiceDs.Sum(Function(x) x.ItemLocalGSTAmount)
                _AcCusInvoiceM.DocumentLocalItemGrossTotal = _AcCusInvoiceDs.Sum(Function(x) x.ItemLocalGrossTotal)
                _AcCusInvoiceM.DocumentLocalItemGrossTotalWithGST = _AcCusInvoiceDs.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                _AcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST = _AcCusInvoiceDs.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                _AcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST = _AcCusInvoiceDs.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                _AcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = _AcCusInvoiceDs.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                ' These stay 0 and blank, so no per-tax-type breakdown is sent.
                _AcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0
                _AcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                _AcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                _AcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' In the example above, the total discount value is 700.00 and the net without tax
                ' is 1000.00 − 700.00 = 300.00.
                _AcCusInvoiceM.EInvoiceTotalDiscountValue = _AcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                ' Fee charges and rounding are 0 because no line or header fee exists and no cent
                ' rounding is done.
                _AcCusInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                _AcCusInvoiceM.EInvoiceRoundingAmount = 0
                ' The total tax is the sum of line taxes, 60.00 in the example.
                _AcCusInvoiceM.EInvoiceTotalTaxAmount = _AcCusInvoiceM.DocumentItemGSTAmount
                ' The net amount without tax is 300.00 in the example.
                _AcCusInvoiceM.EInvoiceTotalNetAmount = _AcCusInvoiceM.DocumentItemTotalPriceWithoutGST
                ' DocumentDiscountAmount is 0 here, so this equals the line totals without tax;
                ' adding the tax gives 360.00 in the example above.
                _AcCusInvoiceM.EInvoiceTotalExcludingTax = _AcCusInvoiceM.DocumentItemTotalPriceWithoutGST - _AcCusInvoiceM.DocumentDiscountAmount
                _AcCusInvoiceM.EInvoiceTotalIncludingTax = _AcCusInvoiceM.EInvoiceTotalExcludingTax + _AcCusInvoiceM.DocumentItemGSTAmount
                ' The payable amount equals the final amount, which is the net with tax: 360.00.
                _AcCusInvoiceM.EInvoiceTotalPayableAmount = _AcCusInvoiceM.DocumentFinalAmount

                ' These are assigned on every pass; with more than one header row, only the last
                ' invoice reaches the caller.
                paramAcCusInvoiceM = _AcCusInvoiceM
                ' The list handed back is the same list object the lines were added to.
                paramAcCusInvoiceD = _AcCusInvoiceDs

            Next dtmrow


            ' This is reached only when every header row and line passed the checks.
            rtn = True

        Catch ex As Exception
            ' Only the message is kept; the exception type and stack trace are not passed back.
            paramError = ex.Message
            rtn = False
        End Try

        ' The early Return False statements inside the loop skip this line, and every other path
        ' reaches it.
        Return rtn
    End Function

End Class
