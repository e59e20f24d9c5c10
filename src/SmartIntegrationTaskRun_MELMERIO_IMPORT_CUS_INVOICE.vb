Imports System.Data.SqlClient
Imports System.IO
Imports DevExpress.XtraEditors

''' <summary>
''' Import task for customer invoices. Each spreadsheet in the pickup folder is checked, turned into
''' invoices that are saved and posted, and then archived to the Error or Processed subfolder.
''' </summary>
Public Class SmartIntegrationTaskRun_MELMERIO_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Used by DoCalculate for customer and tax lookups. It is replaced at the start of every
    ''' DoSyncData, so DoCalculate must only run after that.
    ''' </summary>
    Private myConnection As New SqlConnection


    ''' <summary>
    ''' Builds one invoice header and its lines from one document's header row and item rows. It
    ''' returns them through the ByRef parameters. It returns True on success. On an exception it
    ''' returns False and sets paramError. For an unknown tax code it returns False and reports
    ''' through isHasError and ErrorMsg instead.
    ''' </summary>
    Private Function DoCalculate(ByVal paramCusInvoiceM As DataTable,
                                 ByVal paramCusInvoiceD As DataTable,
                                 ByRef paramAcCusInvoiceM As SmartAcc.DynaMod.Models.AcCusInvoiceM,
                                 ByRef paramAcCusInvoiceD As List(Of SmartAcc.DynaMod.Models.AcCusInvoiceD),
                                 ByVal paramCompanySetting As SmartCompanySystemSetting,
                                 ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                                 ByRef paramError As String) As Boolean

        Dim functionReturnValue As Boolean = False
        ' One user name and one timestamp are shared by the header and all lines of the invoice.
        Dim MyUser As String = "SMART"
        ' EInvoiceDateTime further down reads the clock again instead of using this value. Its
        ' time part can therefore be a few seconds later than the CreateDate and EditDate stamped
        ' on the header and lines, depending on how long the customer load and the per-line tax
        ' queries take.
        Dim CreateDate As Date = Date.Now

        ' The Try covers everything from reading the header cells to summing the totals. Several
        ' things throw into the Catch below and come back only as ex.Message: a date in another
        ' form, a non-numeric quantity, price, discount or tax cell, a failed customer load, a
        ' failed tax query, or a null TaxPercent. The ByRef outputs are assigned only at the end
        ' of a completed pass, so on a throw the caller's own objects are left as they were.
        Try

            ' The caller passes exactly one header row. The ByRef outputs are overwritten on each
            ' pass, so with more rows only the last invoice would be returned.
            For Each ard As DataRow In paramCusInvoiceM.Rows
                ' The company comes from the task's AcCompanyID, not from any spreadsheet column.
                ' Every header and every line built in one run is stamped with the same company,
                ' whatever the file says about the company.
                Dim myCompanyID As String = Me.AcCompanyID
                ' The document number becomes the header key AcCusInvoiceMID. It is copied onward
                ' to EInvoiceDocumentNumber and to every line's AcCusInvoiceMID. It arrives
                ' trimmed because DoSyncData trims this column in place before grouping the rows
                ' by it.
                Dim myDocNo As String = ard("Document Number").ToString
                ' The date must be text in exactly year-month-day form with dashes. Any other form
                ' throws, and the error comes back through paramError, which makes the caller
                ' throw and end the run.
                Dim myDocDate As Date = Date.ParseExact(ard("Document Date").ToString(), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                ' The location was checked for existence by DoSyncData before this call. It is
                ' copied straight into AcLocationID here without a second lookup, so a location
                ' removed between the check and the save is not noticed at this point.
                Dim myLocationID As String = ard("Location ID").ToString
                ' The same customer ID is used twice: as AcCustomerID on the header and as the key
                ' for loading the AcCustomer record below. That record supplies the ship-to block
                ' and every buyer e-invoice field.
                Dim myCustomerID As String = ard("Customer ID").ToString
                ' The salesman may be blank and is copied as read. DoSaveToDatabase replaces a
                ' blank with "NA" on the header and on every line that has no salesman of its own.
                Dim mySalesmanID As String = ard("Salesman ID").ToString
                ' The header table built by the caller names this column "Terms". The lookup still
                ' resolves because a DataColumnCollection name lookup falls back to a
                ' case-insensitive match when no exact match exists.
                Dim myTermID As String = ard("TERMS").ToString
                ' A null cell yields an empty string here, because DBNull.ToString returns an
                ' empty string. Reference and remark are therefore never Nothing on the header.
                Dim myRefNo As String = ard("Document Reference").ToString
                Dim myRemark As String = ard("Document Remark").ToString


                ' A fresh header model and line list are made for each header row. They reach the
                ' caller only through the assignments at the end of the pass, so a failure halfway
                ' never hands back a half-built invoice.
                Dim myAcCusInvoiceM As New SmartAcc.DynaMod.Models.AcCusInvoiceM
                Dim myAcCusInvoiceD As New List(Of SmartAcc.DynaMod.Models.AcCusInvoiceD)

                ' These are local aliases for the settings and the e-invoice client that
                ' DoSyncData built once per run. Every invoice in a run therefore shares the same
                ' posting accounts, tax flags and supplier e-invoice identity.
                Dim PCS As SmartCompanySystemSetting = paramCompanySetting
                Dim EA As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                ' Loaded through the class connection set in DoSyncData. Ship-to and buyer
                ' e-invoice fields are copied from this record. The customer was checked to exist
                ' before this call.
                Dim AcCustomer As New SmartAcc.DynaMod.Models.AcCustomer(myCustomerID, myConnection)

                'AcCusInvoiceM
                myAcCusInvoiceM.AcCusInvoiceMID = myDocNo
                myAcCusInvoiceM.AcCustomerID = myCustomerID
                myAcCusInvoiceM.AcLocationID = myLocationID
                myAcCusInvoiceM.DocumentDate = myDocDate
                myAcCusInvoiceM.AcTermID = myTermID
                myAcCusInvoiceM.AcSalesmanID = mySalesmanID

                ' These zeros are placeholders. The block after the line loop replaces the gross,
                ' discount, item total, net, final and local item totals with sums over the lines.
                ' The document discount, both cent balances and the local discount stay at zero.
                myAcCusInvoiceM.DocumentItemGrossTotal = 0.0
                myAcCusInvoiceM.DocumentItemDiscountTotal = 0.0
                myAcCusInvoiceM.DocumentItemTotalPrice = 0.0
                ' An empty discount type and a zero document discount mean no discount at the
                ' document level; all discounting happens per line. For that reason the
                ' excluding-tax total at the end subtracts a document discount that is always
                ' zero.
                myAcCusInvoiceM.DocumentDiscountType = String.Empty
                myAcCusInvoiceM.DocumentDiscountAmount = 0.0
                myAcCusInvoiceM.DocumentNetAmount = 0.0
                myAcCusInvoiceM.DocumentCentBalance = 0.0
                myAcCusInvoiceM.DocumentFinalAmount = 0.0
                ' Currency is fixed to MYR at rate 1. All local amounts rely on this.
                myAcCusInvoiceM.AcCurrencyID = "MYR"
                myAcCusInvoiceM.CurrencyRate = 1.0
                myAcCusInvoiceM.DocumentLocalItemTotalPrice = 0.0
                myAcCusInvoiceM.DocumentLocalDiscountAmount = 0.0
                myAcCusInvoiceM.DocumentLocalNetAmount = 0.0
                myAcCusInvoiceM.DocumentLocalCentBalance = 0.0
                myAcCusInvoiceM.DocumentLocalFinalAmount = 0.0
                ' The spreadsheet's Document Reference becomes RefDocumentNo and its Document
                ' Remark becomes DocumentRemark. The four extra remarks, the note and "your
                ' reference" are always empty for an imported invoice.
                myAcCusInvoiceM.RefDocumentNo = myRefNo
                myAcCusInvoiceM.DocumentRemark = myRemark
                myAcCusInvoiceM.ExtraRemark1 = String.Empty
                myAcCusInvoiceM.ExtraRemark2 = String.Empty
                myAcCusInvoiceM.ExtraRemark3 = String.Empty
                myAcCusInvoiceM.ExtraRemark4 = String.Empty
                myAcCusInvoiceM.DocumentNote = String.Empty
                ' Flags on this model are "Y"/"N" strings rather than Booleans. An imported
                ' invoice always starts as not cancelled.
                myAcCusInvoiceM.IsCancel = "N"
                myAcCusInvoiceM.DocumentYourReference = String.Empty
                myAcCusInvoiceM.ShipToRemark = String.Empty
                myAcCusInvoiceM.ShipToShipVia = String.Empty
                ' The ship-to address, phones, fax, contacts and attention are copied from the
                ' customer record as it stands at import time. Nothing in the spreadsheet can
                ' override them, and ShipToRemark and ShipToShipVia stay empty.
                myAcCusInvoiceM.ShipToAddress1 = AcCustomer.ShipToAddress1
                myAcCusInvoiceM.ShipToAddress2 = AcCustomer.ShipToAddress2
                myAcCusInvoiceM.ShipToAddress3 = AcCustomer.ShipToAddress3
                myAcCusInvoiceM.ShipToAddress4 = AcCustomer.ShipToAddress4
                myAcCusInvoiceM.ShipToPhone1 = AcCustomer.ShipToPhone1
                myAcCusInvoiceM.ShipToPhone2 = AcCustomer.ShipToPhone2
                myAcCusInvoiceM.ShipToFax = AcCustomer.ShipToFax
                myAcCusInvoiceM.ShipToContact1 = AcCustomer.ShipToContact1
                myAcCusInvoiceM.ShipToContact2 = AcCustomer.ShipToContact2
                myAcCusInvoiceM.ShipToAttention = AcCustomer.ShipToAttention
                ' Creator and editor are both the fixed user "SMART", and the create and edit
                ' stamps are equal. An imported invoice therefore shows no edit after creation.
                myAcCusInvoiceM.CreateBy = MyUser
                myAcCusInvoiceM.CreateDate = CreateDate
                myAcCusInvoiceM.EditBy = MyUser
                myAcCusInvoiceM.EditDate = CreateDate
                ' Stamp starts at zero for a record that has never been saved. The country stays
                ' empty on the header, since the address country for e-invoicing is set separately
                ' below.
                myAcCusInvoiceM.Stamp = 0
                myAcCusInvoiceM.AcCountryID = String.Empty
                myAcCusInvoiceM.AcCompanyID = myCompanyID
                ' GST is switched off on the header. The WithGST, GSTAmount and GSTPercent fields
                ' are still filled later, though: in this import they carry the tax from the AcTax
                ' percentage and the TaxAmt cell.
                myAcCusInvoiceM.IsEnableGST = "N"
                myAcCusInvoiceM.DocumentItemGrossTotalWithGST = 0.0
                myAcCusInvoiceM.DocumentItemGrossTotalWithoutGST = 0.0
                myAcCusInvoiceM.DocumentItemDiscountAmountWithGST = 0.0
                myAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST = 0.0
                myAcCusInvoiceM.DocumentItemTotalPriceWithGST = 0.0
                myAcCusInvoiceM.DocumentItemTotalPriceWithoutGST = 0.0
                myAcCusInvoiceM.DocumentItemGSTAmount = 0.0
                myAcCusInvoiceM.DocumentItemLocalGSTAmount = 0.0
                myAcCusInvoiceM.DocumentLocalItemGrossTotal = 0.0
                myAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST = 0.0
                myAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST = 0.0
                myAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST = 0.0
                myAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = 0.0
                ' The trade debtor, sales discount and sales tax accounts, as well as the
                ' department and job, all come from company settings. All invoices of a run post
                ' against the same accounts, whatever their customer or location.
                myAcCusInvoiceM.AccountNoTrade = PCS.AccountNoTradeDebtorControl
                myAcCusInvoiceM.AcAccountDepartmentID = PCS.AcAccountDepartmentID
                myAcCusInvoiceM.AcAccountJobID = PCS.AcAccountJobID
                myAcCusInvoiceM.AccountNoDiscount = PCS.AccountNoSalesDiscount
                myAcCusInvoiceM.AccountNoTax = PCS.AccountNoSalesTax
                myAcCusInvoiceM.IsDepositTransaction = "N"
                myAcCusInvoiceM.AcCusSalesOrderMID = String.Empty
                myAcCusInvoiceM.IsRoundCent = "N"
                myAcCusInvoiceM.ExportDeclarationNumber = String.Empty
                myAcCusInvoiceM.SubCompanyIsImport = "N"
                myAcCusInvoiceM.SubCompanyActionBy = String.Empty
                myAcCusInvoiceM.SubCompanyActionDate = Nothing
                ' The SVT and SLT flags are copied from company settings and are not derived from
                ' the tax codes of the lines. No check here ties the two together.
                myAcCusInvoiceM.IsEnableSVT = PCS.IsEnableSVT
                myAcCusInvoiceM.IsEnableSLT = PCS.IsEnableSLT
                myAcCusInvoiceM.SSTExemptionCertNumber = String.Empty
                myAcCusInvoiceM.AcShippingMethodID = String.Empty


                ' Whether the invoice is an e-invoice depends on the document date, not on the day
                ' of the import.
                If PCS.IsEInvoiceMYSEffective(myDocDate) Then
                    myAcCusInvoiceM.IsEnableEInvoiceMYS = "Y"
                Else
                    myAcCusInvoiceM.IsEnableEInvoiceMYS = "N"
                End If


                ' The flow ID "Ready to Submit" with empty status IDs is the starting state for
                ' e-invoice processing. Every submission, validation, get-submission and cancel
                ' field below starts empty, "N", zero or Nothing, because this import never talks
                ' to the e-invoice service.
                myAcCusInvoiceM.AcEInvoiceDocumentFlowID = "Ready to Submit"
                myAcCusInvoiceM.AcEInvoiceDocumentStatusID = String.Empty
                myAcCusInvoiceM.AcEInvoiceDocumentOverallStatusID = String.Empty
                ' Nullable dates are set to Nothing here. DoSaveToDatabase checks HasValue on each
                ' one and writes DBNull, so these columns are stored as database NULLs.
                myAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                myAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom = Nothing
                myAcCusInvoiceM.EInvoiceEligibleSubmitDateTo = Nothing
                myAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate = Nothing
                myAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo = Nothing
                myAcCusInvoiceM.EInvoiceEligibleCancelDateFrom = Nothing
                myAcCusInvoiceM.EInvoiceEligibleCancelDateTo = Nothing
                ' The invoice is never part of a consolidated e-invoice, so the consolidated
                ' document number stays Nothing.
                myAcCusInvoiceM.IsConsolidatedEInvoice = "N"
                myAcCusInvoiceM.EInvoiceDocumentNumber_Consolidated = Nothing
                ' On the supplier side the name, TIN, registration type and registration numbers
                ' come from company settings. On the buyer side the matching fields come from the
                ' customer record loaded above. The two sources are never mixed.
                myAcCusInvoiceM.EInvoiceRegName_Supplier = PCS.EInvoiceRegName
                myAcCusInvoiceM.EInvoiceRegName_Buyer = AcCustomer.EInvoiceRegName
                myAcCusInvoiceM.EInvoiceRegTIN_Supplier = PCS.EInvoiceRegTIN
                myAcCusInvoiceM.EInvoiceRegNumber_Supplier = PCS.EInvoiceRegNumber
                myAcCusInvoiceM.EInvoiceSupplierIsMalaysian = PCS.EInvoiceIsMalaysian
                myAcCusInvoiceM.EInvoiceSupplierRegType = PCS.EInvoiceRegType
                myAcCusInvoiceM.EInvoiceSupplierRegNumber_NRIC = PCS.EInvoiceRegNumber_NRIC
                myAcCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT = PCS.EInvoiceRegNumber_PASSPORT
                myAcCusInvoiceM.EInvoiceSupplierRegNumber_BRN = PCS.EInvoiceRegNumber_BRN
                myAcCusInvoiceM.EInvoiceSupplierRegNumber_ARMY = PCS.EInvoiceRegNumber_ARMY
                ' An empty SST number is stored as "NA" rather than left blank. The tourism tax
                ' and buyer SST numbers below follow the same rule.
                If Not String.IsNullOrEmpty(PCS.EInvoiceRegSSTNumber) Then
                    myAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier = PCS.EInvoiceRegSSTNumber
                Else
                    myAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If

                ' The tourism tax number follows the same rule as the SST number: an empty setting
                ' is stored as "NA", never left blank.
                If Not String.IsNullOrEmpty(PCS.EInvoiceRegTourismTaxRegNumber) Then
                    myAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = PCS.EInvoiceRegTourismTaxRegNumber
                Else
                    myAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If

                ' The supplier email, MSIC ID and business activity description all come from
                ' company settings. None of them can be set from the spreadsheet.
                myAcCusInvoiceM.EInvoiceRegEmail_Supplier = PCS.EInvoiceRegEmail
                myAcCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier = PCS.AcEInvoiceSupplierMSICID
                myAcCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier = PCS.EInvoiceRegBusinessActivityDescription
                myAcCusInvoiceM.EInvoiceRegTIN_Buyer = AcCustomer.EInvoiceRegTIN
                myAcCusInvoiceM.EInvoiceRegNumber_Buyer = AcCustomer.EInvoiceRegNumber
                myAcCusInvoiceM.EInvoiceBuyerIsMalaysian = AcCustomer.EInvoiceIsMalaysian
                myAcCusInvoiceM.EInvoiceBuyerRegType = AcCustomer.EInvoiceRegType
                myAcCusInvoiceM.EInvoiceBuyerRegNumber_NRIC = AcCustomer.EInvoiceRegNumber_NRIC
                myAcCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT = AcCustomer.EInvoiceRegNumber_PASSPORT
                myAcCusInvoiceM.EInvoiceBuyerRegNumber_BRN = AcCustomer.EInvoiceRegNumber_BRN
                myAcCusInvoiceM.EInvoiceBuyerRegNumber_ARMY = AcCustomer.EInvoiceRegNumber_ARMY
                If Not String.IsNullOrEmpty(AcCustomer.EInvoiceRegSSTNumber) Then
                    myAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer = AcCustomer.EInvoiceRegSSTNumber
                Else
                    myAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If

                myAcCusInvoiceM.EInvoiceRegEmail_Buyer = AcCustomer.EInvoiceRegEmail
                ' These are the e-invoice addresses, separate from the ship-to lines set earlier.
                ' The supplier's address comes from company settings and the buyer's from the
                ' customer record, each as three lines plus postal zone, city, state ID and
                ' country ID.
                myAcCusInvoiceM.EInvoiceAddressLine0_Supplier = PCS.EInvoiceAddressLine0
                myAcCusInvoiceM.EInvoiceAddressLine1_Supplier = PCS.EInvoiceAddressLine1
                myAcCusInvoiceM.EInvoiceAddressLine2_Supplier = PCS.EInvoiceAddressLine2
                myAcCusInvoiceM.EInvoiceAddressPostalZone_Supplier = PCS.EInvoiceAddressPostalZone
                myAcCusInvoiceM.EInvoiceAddressCityName_Supplier = PCS.EInvoiceAddressCityName
                myAcCusInvoiceM.AcEInvoiceAddressStateID_Supplier = PCS.AcEInvoiceAddressStateID
                myAcCusInvoiceM.AcEInvoiceAddressCountryID_Supplier = PCS.AcEInvoiceAddressCountryID
                myAcCusInvoiceM.EInvoiceAddressLine0_Buyer = AcCustomer.EInvoiceAddressLine0
                myAcCusInvoiceM.EInvoiceAddressLine1_Buyer = AcCustomer.EInvoiceAddressLine1
                myAcCusInvoiceM.EInvoiceAddressLine2_Buyer = AcCustomer.EInvoiceAddressLine2
                myAcCusInvoiceM.EInvoiceAddressPostalZone_Buyer = AcCustomer.EInvoiceAddressPostalZone
                myAcCusInvoiceM.EInvoiceAddressCityName_Buyer = AcCustomer.EInvoiceAddressCityName
                myAcCusInvoiceM.AcEInvoiceAddressStateID_Buyer = AcCustomer.AcEInvoiceAddressStateID
                myAcCusInvoiceM.AcEInvoiceAddressCountryID_Buyer = AcCustomer.AcEInvoiceAddressCountryID
                myAcCusInvoiceM.EInvoiceRegContactNumber_Supplier = PCS.EInvoiceRegContactNumber
                myAcCusInvoiceM.EInvoiceRegContactNumber_Buyer = AcCustomer.EInvoiceRegContactNumber
                ' The e-invoice version is the only value DoCalculate takes from the e-invoice
                ' client; it is read once per invoice. The client itself was built in DoSyncData
                ' from the company ID and the database connection.
                myAcCusInvoiceM.EInvoiceVersion = EA.EInvoiceVersion
                ' The document type ID is the fixed code "01" for every imported document. Nothing
                ' in the file can choose another type.
                myAcCusInvoiceM.AcEInvoiceDocumentTypeID = "01"
                ' The e-invoice document number is always the invoice ID taken from the file.
                myAcCusInvoiceM.EInvoiceDocumentNumber = myAcCusInvoiceM.AcCusInvoiceMID
                ' No original validation UUID and no cancel reason are set. Nothing here links the
                ' invoice to an earlier e-invoice.
                myAcCusInvoiceM.EInvoiceValidationUUID_Original = String.Empty
                myAcCusInvoiceM.EInvoiceCancelReason = String.Empty
                ' ParseExact with a date-only pattern yields midnight, so EInvoiceDate carries the
                ' document date with no time part. CDate on a value that is already a Date changes
                ' nothing.
                myAcCusInvoiceM.EInvoiceDate = CDate(myDocDate)
                ' The date part comes from the document date and the time part from the clock when
                ' the invoice is built. All invoices in a run therefore carry times close to the
                ' run time, not to the document.
                myAcCusInvoiceM.EInvoiceDateTime = New Date(myDocDate.Year, myDocDate.Month, myDocDate.Day, Now.Hour, Now.Minute, Now.Second)
                myAcCusInvoiceM.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency comes from company settings, while the header currency
                ' above is fixed to "MYR". Both rates are 1, so amounts are never converted.
                myAcCusInvoiceM.AcEInvoiceCurrencyID = PCS.AcCurrencyID
                myAcCusInvoiceM.EInvoiceCurrencyRate = 1.0
                myAcCusInvoiceM.AcEInvoiceBillingFrequencyID = String.Empty
                myAcCusInvoiceM.EInvoiceBillingPeriodStartDate = Nothing
                myAcCusInvoiceM.EInvoiceBillingPeriodEndDate = Nothing
                ' The document-level tax type is always "06", while each line gets "02" or "06"
                ' from its own tax code in the mapping below. The header value does not follow the
                ' lines.
                myAcCusInvoiceM.AcEInvoiceItemTaxTypeID_Document = "06"

                ' The per-tax-type tax and taxable amounts start at zero and are set to zero again
                ' after the line loop, so they are always stored as zero.
                myAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0.0
                myAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0.0
                myAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails = Nothing
                myAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0.0

                ' These e-invoice totals are placeholders. After the line loop they are
                ' overwritten from the header sums, except the fee charge and rounding amounts,
                ' which stay at zero.
                myAcCusInvoiceM.EInvoiceTotalExcludingTax = 0.0
                myAcCusInvoiceM.EInvoiceTotalIncludingTax = 0.0
                myAcCusInvoiceM.EInvoiceTotalNetAmount = 0.0
                myAcCusInvoiceM.EInvoiceTotalDiscountValue = 0.0
                myAcCusInvoiceM.EInvoiceTotalFeeChargeAmount = 0.0
                myAcCusInvoiceM.EInvoiceTotalTaxAmount = 0.0
                myAcCusInvoiceM.EInvoiceTotalPayableAmount = 0.0
                myAcCusInvoiceM.EInvoiceRoundingAmount = 0.0
                ' Payment mode, supplier bank account and e-invoice payment terms stay empty. The
                ' only term on the invoice is AcTermID, taken from the TERMS cell.
                myAcCusInvoiceM.AcEInvoicePaymentModeID = String.Empty
                myAcCusInvoiceM.EInvoiceSupplierBankAccountNumber = String.Empty
                myAcCusInvoiceM.EInvoicePaymentTerms = String.Empty
                myAcCusInvoiceM.EInvoicePrePaymentAmount = 0.0
                myAcCusInvoiceM.EInvoicePrePaymentDate = Nothing
                myAcCusInvoiceM.EInvoicePrePaymentDateTime = Nothing
                myAcCusInvoiceM.EInvoicePrePaymentReferenceNumber = Nothing
                myAcCusInvoiceM.EInvoiceBillReferenceNumber = Nothing
                ' No separate shipping recipient is used, and billing equals shipping. The
                ' recipient name, address and IDs stay empty, yet the type defaults are still
                ' filled: Malaysian "Y" and registration type "BRN".
                myAcCusInvoiceM.EInvoiceIsShippingRecipientApplicable = "N"
                myAcCusInvoiceM.EInvoiceIsBillingSameAsShipping = "Y"
                myAcCusInvoiceM.EInvoiceShippingRecipientName = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientAddressCityName = String.Empty
                myAcCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myAcCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientTIN = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientRegNumber = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientIsMalaysian = "Y"
                myAcCusInvoiceM.EInvoiceShippingRecipientRegType = "BRN"
                myAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                myAcCusInvoiceM.EInvoiceCustomsFormReferenceNumber = String.Empty
                myAcCusInvoiceM.EInvoiceIncoterms = String.Empty
                myAcCusInvoiceM.EInvoiceFreeTradeAgreement = String.Empty
                myAcCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myAcCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                ' Additional discount, additional fee and other charges are all switched off and
                ' zero. Nothing in the spreadsheet feeds them.
                myAcCusInvoiceM.EInvoiceAdditionalDiscountAmount = 0.0
                myAcCusInvoiceM.EInvoiceAdditionalFeeAmount = 0.0
                myAcCusInvoiceM.EInvoiceOtherChargesIsEnabled = "N"
                myAcCusInvoiceM.EInvoiceOtherChargesAmount = 0.0
                myAcCusInvoiceM.EInvoiceOtherChargesReason = String.Empty
                ' No submission has happened, so every submission UUID, validation field,
                ' rejection detail, request and response body starts blank or "N". This import
                ' writes them that way and nothing in it changes them later.
                myAcCusInvoiceM.EInvoiceSubmissionUUID = String.Empty
                myAcCusInvoiceM.EInvoiceValidationUUID = String.Empty
                myAcCusInvoiceM.EInvoiceValidationDateTime = Nothing
                myAcCusInvoiceM.EInvoiceValidationDate = Nothing
                myAcCusInvoiceM.EInvoiceValidationLink = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionDocumentUUID = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionDocumentIsRejected = "N"
                myAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionRequestDate = Nothing
                myAcCusInvoiceM.EInvoiceSubmissionRequestBy = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionRequestBody = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionResponseDate = Nothing
                myAcCusInvoiceM.EInvoiceSubmissionResponseBy = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionResponseBody = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionResponseIsError = "N"
                myAcCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionResponseErrorCode = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                ' The get-submission request and response fields start empty. The output block
                ' below also starts at blanks, zero totals, a document count of 0 and Nothing
                ' dates.
                myAcCusInvoiceM.EInvoiceGetSubmissionRequestDate = Nothing
                myAcCusInvoiceM.EInvoiceGetSubmissionRequestBy = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionRequestBody = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionResponseDate = Nothing
                myAcCusInvoiceM.EInvoiceGetSubmissionResponseBy = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionResponseBody = Nothing
                myAcCusInvoiceM.EInvoiceGetSubmissionResponseIsError = "N"
                myAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount = 0
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0.0
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0.0
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0.0
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal = 0.0
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                ' The cancel request and response fields start empty with the error flag "N",
                ' because an imported invoice has never been cancelled through the service.
                myAcCusInvoiceM.EInvoiceCancelRequestDate = Nothing
                myAcCusInvoiceM.EInvoiceCancelRequestBy = String.Empty
                myAcCusInvoiceM.EInvoiceCancelRequestBody = String.Empty
                myAcCusInvoiceM.EInvoiceCancelResponseDate = Nothing
                myAcCusInvoiceM.EInvoiceCancelResponseBy = String.Empty
                myAcCusInvoiceM.EInvoiceCancelResponseBody = String.Empty
                myAcCusInvoiceM.EInvoiceCancelResponseIsError = "N"
                myAcCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myAcCusInvoiceM.EInvoiceCancelResponseErrorCode = String.Empty
                myAcCusInvoiceM.EInvoiceCancelResponseErrorMessage = String.Empty
                myAcCusInvoiceM.EInvoiceCancelResponseErrorTarget = String.Empty
                myAcCusInvoiceM.EInvoiceCancelResponseErrorDetails = String.Empty
                ' The e-invoice process stamp is zero and the process name, user, dates and log
                ' are empty, so no e-invoice processing has been recorded against the new invoice.
                myAcCusInvoiceM.EInvoiceProcessStamp = 0
                myAcCusInvoiceM.EInvoiceProcessName = String.Empty
                myAcCusInvoiceM.EInvoiceProcessBy = String.Empty
                myAcCusInvoiceM.EInvoiceProcessStartDate = Nothing
                myAcCusInvoiceM.EInvoiceProcessEndDate = Nothing
                myAcCusInvoiceM.EInvoiceProcessLog = String.Empty
                myAcCusInvoiceM.EInvoiceSEPSelfServiceUrl = String.Empty
                ' The e-invoice match type, document number and reference stay empty: the invoice
                ' is not matched to another document.
                myAcCusInvoiceM.EInvoiceMatchType = String.Empty
                myAcCusInvoiceM.EInvoiceMatchDocumentNo = String.Empty
                myAcCusInvoiceM.EInvoiceMatchReferenceNumber = String.Empty


                ' The counter is local to this header row, so every document's lines are numbered
                ' from 1 again, independent of the other documents in the same file.
                Dim loopCountAcCusInvoiceD = 0

                ' Every row in paramCusInvoiceD becomes a line of this invoice. The caller has
                ' already filtered the rows to one document number. ItemNo and ItemDisplaySeq
                ' count from 1 in row order.
                For Each ard_procdure As DataRow In paramCusInvoiceD.Rows

                    loopCountAcCusInvoiceD += 1

                    ' Unlike the customer and the location, the stock ID and UOM ID are not
                    ' checked against the database before the line is built. They are copied onto
                    ' the line as read, already trimmed by DoSyncData.
                    Dim ItemStockCode As String = ard_procdure("Stock ID").ToString
                    Dim ItemUOM As String = ard_procdure("UOM ID").ToString
                    Dim ItemRemark As String = ard_procdure("Item Remark 1").ToString
                    Dim myQty As Decimal = 0.0D
                    Dim myPrice As Decimal = 0.0D
                    Dim myDiscountText As String = ard_procdure("Discount").ToString
                    Dim myDiscount As Decimal = 0.0D

                    ' The Classification cell becomes the line's e-invoice item classification ID.
                    ' The Tax cell decides both the AcTax lookup and the line's e-invoice tax
                    ' type.
                    Dim classification As String = ard_procdure("Classification").ToString
                    Dim taxtype As String = ard_procdure("Tax").ToString

                    ' "06" is the starting value before the mapping below. It is also the result
                    ' for any code that matches none of the listed ones.
                    Dim classfication2 As String = "06"

                    ' Maps the tax code to the e-invoice tax type for the line. SV6, SV8, SL5 and
                    ' SL10 give "02"; SV0, SL0 and any other code give "06". The codes must match
                    ' exactly.
                    If taxtype = "SV0" Or taxtype = "SL0" Then

                        classfication2 = "06"

                    ElseIf taxtype = "SV6" Or taxtype = "SV8" Then

                        classfication2 = "02"
                    ElseIf taxtype = "SL5" Or taxtype = "SL10" Then
                        classfication2 = "02"

                    Else
                        classfication2 = "06"

                    End If


                    ' gstPercentage is always replaced from AcTax before it is used. taxAmount
                    ' stays zero unless the TaxAmt cell holds a value.
                    Dim gstPercentage As Decimal = 0.0D
                    Dim taxAmount As Decimal = 0.0D

                    ' The tax percent is read from AcTax for each line through the shared
                    ' connection. The data adapter opens and closes that connection itself, so it
                    ' must be left closed between calls.
                    Dim dtTax As New DataTable
                    ' SymeTra takes a template with an "@AcTaxID#s" placeholder; SetParameter
                    ' supplies the value for that placeholder.
                    Dim MyTax As New SymeTra("SELECT TaxPercent FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                    MyTax.SetParameter("AcTaxID", taxtype, True)
                    ' GenerateScript(False) returns finished command text. The adapter receives it
                    ' with no SqlParameter attached, so the tax code is part of the SQL text
                    ' itself.
                    Dim CommensTax As String = MyTax.GenerateScript(False)

                    Using sdTaxTypes As New System.Data.SqlClient.SqlDataAdapter(CommensTax, myConnection)
                        sdTaxTypes.Fill(dtTax)
                        ' Lets the form repaint during long imports. Other UI events can run at
                        ' this point too.
                        Application.DoEvents()
                    End Using

                    ' An unknown tax code ends the whole build. GoTo exitsub skips the assignment
                    ' at the end, so the function returns False, and paramError stays untouched.
                    ' The caller learns why only through isHasError and ErrorMsg, so those two
                    ' lines must stay together.
                    If dtTax.Rows.Count = 0 Then
                        Me.isHasError = True
                        Me.ErrorMsg = "Tax Type not found in DB, Import failed."
                        GoTo exitsub
                    End If
                    ' Only the first returned row is used. A null TaxPercent makes CDec throw,
                    ' which ends in the Catch with paramError set. Example: a TaxPercent of 6
                    ' gives 6, which is later divided by 100 to add 6 percent.
                    gstPercentage = CDec(dtTax.Rows(0)("TaxPercent"))

                    ' A blank cell leaves the value at 0. Text that is not a number throws, and
                    ' the error returns through paramError.
                    If Not String.IsNullOrEmpty(ard_procdure("Quantity").ToString) Then
                        ' Convert.ToDecimal takes a numeric cell as it is and parses a text cell
                        ' with the current culture. The result depends on how the spreadsheet
                        ' library typed the cell and on the machine's number format.
                        myQty = Convert.ToDecimal(ard_procdure("Quantity"))
                    End If

                    If Not String.IsNullOrEmpty(ard_procdure("Unit Price").ToString) Then
                        myPrice = Convert.ToDecimal(ard_procdure("Unit Price"))
                    End If

                    If Not String.IsNullOrEmpty(ard_procdure("Discount").ToString) Then
                        myDiscount = Convert.ToDecimal(ard_procdure("Discount"))
                    End If

                    If Not String.IsNullOrEmpty(ard_procdure("TaxInclusive").ToString) Then
                        Dim myItemIsGSTInclusive_01 As Decimal = Convert.ToDecimal(ard_procdure("TaxInclusive"))
                    End If

                    If Not String.IsNullOrEmpty(ard_procdure("TaxAmt").ToString) Then
                        ' The TaxAmt cell alone decides ItemGSTAmount and the total with tax.
                        ' Example: percent 6 with a blank TaxAmt gives an ItemGSTAmount of 0,
                        ' while the unit and gross figures with GST still include 6 percent.
                        taxAmount = Convert.ToDecimal(ard_procdure("TaxAmt"))
                    End If



                    ' One line model is built per item row. It is added to the list only after all
                    ' of its fields are set.
                    Dim myAcCusInvoiceD_01 As New SmartAcc.DynaMod.Models.AcCusInvoiceD

                    ' A new GUID is made for each line, so the line IDs differ on every build.
                    myAcCusInvoiceD_01.AcCusInvoiceDID = Guid.NewGuid.ToString
                    ' The line points to its header through the document number, the same value as
                    ' the header key AcCusInvoiceMID.
                    myAcCusInvoiceD_01.AcCusInvoiceMID = myAcCusInvoiceM.AcCusInvoiceMID
                    ' ItemNo and ItemDisplaySeq carry the same number: the first as an integer,
                    ' the second converted to Decimal.
                    myAcCusInvoiceD_01.ItemNo = loopCountAcCusInvoiceD
                    myAcCusInvoiceD_01.ItemDisplaySeq = New Decimal(loopCountAcCusInvoiceD)
                    myAcCusInvoiceD_01.AcCompanyID = myCompanyID
                    myAcCusInvoiceD_01.AcStockID = ItemStockCode
                    myAcCusInvoiceD_01.AcStockUOMID = ItemUOM
                    myAcCusInvoiceD_01.ItemUnitPrice = myPrice
                    myAcCusInvoiceD_01.ItemQuantity = myQty
                    ' The discount is an amount, not a percent. Example: price 10.00, quantity 3
                    ' and discount 5.00 give a gross of 30.00 and a line total of 25.00.
                    myAcCusInvoiceD_01.ItemGrossTotal = myPrice * myQty
                    myAcCusInvoiceD_01.ItemDiscountType = myDiscount.ToString
                    myAcCusInvoiceD_01.ItemDiscountAmount = myDiscount
                    ' Nothing here stops a discount larger than the gross. Example: price 2.00,
                    ' quantity 1 and discount 5.00 give a gross of 2.00 and a line total of -3.00.
                    myAcCusInvoiceD_01.ItemTotalPrice = myAcCusInvoiceD_01.ItemGrossTotal - myAcCusInvoiceD_01.ItemDiscountAmount

                    ' With the rate fixed at 1, each local figure equals its document figure.
                    ' Example: a gross of 30.00 gives a local gross of 30.00.
                    myAcCusInvoiceD_01.ItemCurrencyRate = 1.0
                    myAcCusInvoiceD_01.ItemLocalGrossTotal = myAcCusInvoiceD_01.ItemGrossTotal * myAcCusInvoiceD_01.ItemCurrencyRate
                    myAcCusInvoiceD_01.ItemLocalDiscountAmount = myAcCusInvoiceD_01.ItemDiscountAmount * myAcCusInvoiceD_01.ItemCurrencyRate
                    myAcCusInvoiceD_01.ItemLocalTotalPrice = myAcCusInvoiceD_01.ItemTotalPrice * myAcCusInvoiceD_01.ItemCurrencyRate
                    ' ItemRemark1 holds the trimmed Item Remark 1 cell. ItemRemark2 and
                    ' ItemRemark3 are always empty.
                    myAcCusInvoiceD_01.ItemRemark1 = ItemRemark
                    myAcCusInvoiceD_01.ItemRemark2 = String.Empty
                    ' Match fields off, empty and zero mean the line is not matched to a line of
                    ' another document.
                    myAcCusInvoiceD_01.MatchIsActive = "N"
                    myAcCusInvoiceD_01.MatchType = String.Empty
                    myAcCusInvoiceD_01.MatchDocumentNo = String.Empty
                    myAcCusInvoiceD_01.MatchItemNo = 0
                    myAcCusInvoiceD_01.CreateBy = MyUser

                    myAcCusInvoiceD_01.CreateDate = CreateDate
                    myAcCusInvoiceD_01.EditBy = MyUser
                    myAcCusInvoiceD_01.EditDate = CreateDate
                    myAcCusInvoiceD_01.Stamp = 0
                    ' The raw code from the Tax cell is stored as the line's AcTaxID. It is the
                    ' same code that was just found in AcTax, so it is known to exist there.
                    myAcCusInvoiceD_01.AcTaxID = taxtype
                    ' Lines are always stored as tax-exclusive; the TaxInclusive cell does not
                    ' change this.
                    myAcCusInvoiceD_01.ItemIsGSTInclusive = "N"
                    myAcCusInvoiceD_01.ItemIsCapitalGoods = "N"
                    myAcCusInvoiceD_01.ItemGSTPercent = gstPercentage
                    ' The entered unit price, the unit price without GST and the unit price itself
                    ' are all the same figure read from the file, because lines are tax-exclusive.
                    myAcCusInvoiceD_01.ItemUnitPriceInput = myAcCusInvoiceD_01.ItemUnitPrice
                    ' Example: a unit price of 10.00 at 6 percent gives 10.00 + 0.60 = 10.60. This
                    ' figure follows the AcTax percentage, not the TaxAmt cell.
                    myAcCusInvoiceD_01.ItemUnitPriceWithGST = myAcCusInvoiceD_01.ItemUnitPrice + ((myAcCusInvoiceD_01.ItemUnitPrice * gstPercentage) / 100)
                    myAcCusInvoiceD_01.ItemUnitPriceWithoutGST = myAcCusInvoiceD_01.ItemUnitPrice
                    myAcCusInvoiceD_01.ItemGrossTotalWithGST = myAcCusInvoiceD_01.ItemGrossTotal + ((myAcCusInvoiceD_01.ItemGrossTotal * gstPercentage) / 100)
                    myAcCusInvoiceD_01.ItemGrossTotalWithoutGST = myAcCusInvoiceD_01.ItemGrossTotal
                    myAcCusInvoiceD_01.ItemDiscountAmountWithGST = myAcCusInvoiceD_01.ItemDiscountAmount + ((myAcCusInvoiceD_01.ItemDiscountAmount * gstPercentage) / 100)
                    myAcCusInvoiceD_01.ItemDiscountAmountWithoutGST = myAcCusInvoiceD_01.ItemDiscountAmount
                    ' The line's tax comes from the TaxAmt cell, not from TaxPercent. So the
                    ' totals with tax follow the file, while the unit, gross and discount figures
                    ' with tax above follow the percentage. Example: gross 30.00, discount 5.00,
                    ' percent 6 and TaxAmt 1.50 give gross with GST 31.80, discount with GST 5.30
                    ' and total with GST 26.50.
                    myAcCusInvoiceD_01.ItemTotalPriceWithGST = myAcCusInvoiceD_01.ItemTotalPrice + taxAmount
                    myAcCusInvoiceD_01.ItemTotalPriceWithoutGST = myAcCusInvoiceD_01.ItemTotalPrice
                    ' The line's tax amount is exactly the TaxAmt cell, and the local tax equals
                    ' it because the rate is 1.
                    myAcCusInvoiceD_01.ItemGSTAmount = taxAmount
                    myAcCusInvoiceD_01.ItemLocalGSTAmount = taxAmount * myAcCusInvoiceD_01.ItemCurrencyRate
                    myAcCusInvoiceD_01.ItemLocalGrossTotalWithGST = myAcCusInvoiceD_01.ItemGrossTotalWithGST * myAcCusInvoiceD_01.ItemCurrencyRate
                    myAcCusInvoiceD_01.ItemLocalGrossTotalWithoutGST = myAcCusInvoiceD_01.ItemGrossTotalWithoutGST * myAcCusInvoiceD_01.ItemCurrencyRate
                    myAcCusInvoiceD_01.ItemLocalDiscountAmountWithGST = myAcCusInvoiceD_01.ItemDiscountAmountWithGST * myAcCusInvoiceD_01.ItemCurrencyRate
                    myAcCusInvoiceD_01.ItemLocalDiscountAmountWithoutGST = myAcCusInvoiceD_01.ItemDiscountAmountWithoutGST * myAcCusInvoiceD_01.ItemCurrencyRate
                    myAcCusInvoiceD_01.ItemLocalTotalPriceWithGST = myAcCusInvoiceD_01.ItemTotalPriceWithGST * myAcCusInvoiceD_01.ItemCurrencyRate
                    myAcCusInvoiceD_01.ItemLocalTotalPriceWithoutGST = myAcCusInvoiceD_01.ItemTotalPriceWithoutGST * myAcCusInvoiceD_01.ItemCurrencyRate
                    ' The sales account and the GST output account come from company settings, the
                    ' same for every line. The department and job repeat the header's.
                    myAcCusInvoiceD_01.AccountNoItem = PCS.AccountNoSales
                    myAcCusInvoiceD_01.AccountNoGST = PCS.AccountNoGSTOutputControl
                    myAcCusInvoiceD_01.AcAccountDepartmentID = PCS.AcAccountDepartmentID
                    myAcCusInvoiceD_01.AcAccountJobID = PCS.AcAccountJobID

                    ' Channel IDs are Nothing rather than empty strings. DoSaveToDatabase turns
                    ' each one into DBNull, so they are stored as NULL.
                    myAcCusInvoiceD_01.AcDocumentChannelID = Nothing
                    myAcCusInvoiceD_01.AcDocumentChannelStoreID = Nothing
                    myAcCusInvoiceD_01.AcDocumentChannelOrderID = Nothing
                    myAcCusInvoiceD_01.AcDocumentChannelOrderItemID = Nothing

                    ' Left empty on purpose: saving fills each line's salesman from the header, or
                    ' "NA" if the header has none.
                    myAcCusInvoiceD_01.AcSalesmanID = String.Empty
                    ' The second salesman is an empty string, not Nothing. The save converts only
                    ' Nothing to DBNull, so it is stored as an empty string.
                    myAcCusInvoiceD_01.AcSalesmanID02 = String.Empty
                    ' Both commission amounts are zero. The tariff, marketplace, barcode and third
                    ' remark below are empty strings and are saved as empty, not NULL.
                    myAcCusInvoiceD_01.SalesmanCommissionAmount = 0.0
                    myAcCusInvoiceD_01.SalesmanCommissionAmount02 = 0.0
                    myAcCusInvoiceD_01.AcTariffID = String.Empty
                    myAcCusInvoiceD_01.AcDocumentMarketplaceOrderID = String.Empty
                    myAcCusInvoiceD_01.AcDocumentMarketplaceChannelName = String.Empty
                    myAcCusInvoiceD_01.StockBarcode = String.Empty
                    myAcCusInvoiceD_01.ItemRemark3 = String.Empty
                    ' The classification comes from ToString on the cell, so a blank or null cell
                    ' gives an empty string, never Nothing. It is stored as an empty string.
                    myAcCusInvoiceD_01.AcEInvoiceItemClassificationID = classification


                    ' The e-invoice description is capped at 300 characters.
                    If myAcCusInvoiceD_01.ItemRemark1.Length <= 300 Then
                        ' ItemRemark1 comes from ToString and is never Nothing, so reading Length
                        ' cannot fail. Example: a 350-character remark keeps its first 300
                        ' characters here, while ItemRemark1 keeps all 350.
                        myAcCusInvoiceD_01.EInvoiceItemDescription = myAcCusInvoiceD_01.ItemRemark1
                    Else
                        myAcCusInvoiceD_01.EInvoiceItemDescription = myAcCusInvoiceD_01.ItemRemark1.Substring(0, 300)
                    End If

                    ' The e-invoice unit price is the price without tax. The tax rate and tax
                    ' amount below come from the AcTax percentage and from the TaxAmt cell
                    ' respectively.
                    myAcCusInvoiceD_01.EInvoiceItemUnitPrice = myAcCusInvoiceD_01.ItemUnitPriceWithoutGST
                    ' The line's e-invoice tax type is the code chosen by the tax-code mapping
                    ' above, so it can differ from the header's fixed "06".
                    myAcCusInvoiceD_01.AcEInvoiceItemTaxTypeID = classfication2
                    myAcCusInvoiceD_01.EInvoiceItemTaxRate = myAcCusInvoiceD_01.ItemGSTPercent
                    myAcCusInvoiceD_01.EInvoiceItemTaxAmount = myAcCusInvoiceD_01.ItemGSTAmount
                    myAcCusInvoiceD_01.EInvoiceItemTaxExemptionDetails = String.Empty
                    myAcCusInvoiceD_01.EInvoiceItemAmountExemptedFromTax = 0.0
                    ' The subtotal is the gross before discount and the total excluding tax is
                    ' after discount. Example: price 10.00, quantity 3 and discount 5.00 give
                    ' 30.00 and 25.00.
                    myAcCusInvoiceD_01.EInvoiceItemSubTotal = myAcCusInvoiceD_01.ItemGrossTotalWithoutGST
                    myAcCusInvoiceD_01.EInvoiceItemTotalExcludingTax = myAcCusInvoiceD_01.ItemTotalPriceWithoutGST
                    myAcCusInvoiceD_01.EInvoiceItemQuantity = myAcCusInvoiceD_01.ItemQuantity

                    ' The e-invoice measurement is capped at 5 characters. Example: "CARTON" is
                    ' stored as "CARTO", while AcStockUOMID keeps the full value.
                    If myAcCusInvoiceD_01.AcStockUOMID.Length <= 5 Then
                        ' AcStockUOMID also comes from ToString and is never Nothing, so its
                        ' Length is safe to read.
                        myAcCusInvoiceD_01.EInvoiceItemMeasurement = myAcCusInvoiceD_01.AcStockUOMID
                    Else
                        myAcCusInvoiceD_01.EInvoiceItemMeasurement = myAcCusInvoiceD_01.AcStockUOMID.Substring(0, 5)
                    End If

                    ' Because the file gives the discount as an amount, the e-invoice discount
                    ' rate is left at zero and the discount amount carries the line discount.
                    myAcCusInvoiceD_01.EInvoiceItemDiscountRate = 0.0
                    myAcCusInvoiceD_01.EInvoiceItemDiscountAmount = myAcCusInvoiceD_01.ItemDiscountAmount
                    ' Fee and charge rate and amount are zero, while the tariff code, origin
                    ' country and point-exempt ID are empty strings.
                    myAcCusInvoiceD_01.EInvoiceItemFeeChargeRate = 0.0
                    myAcCusInvoiceD_01.EInvoiceItemFeeChargeAmount = 0.0
                    myAcCusInvoiceD_01.EInvoiceItemProductTariffCode = String.Empty
                    myAcCusInvoiceD_01.AcEInvoiceItemOriginCountryID = String.Empty
                    myAcCusInvoiceD_01.AcINCardPointExemptID = String.Empty

                    ' Lines are added in the order the filtered item table returns its rows, the
                    ' same order in which DoSyncData logged and numbered them.
                    myAcCusInvoiceD.Add(myAcCusInvoiceD_01)

                Next

                ' Header totals are summed from the lines, so they must be set after the line
                ' loop. With no line rows, every sum is 0.
                myAcCusInvoiceM.DocumentItemGrossTotal = myAcCusInvoiceD.Sum(Function(x As SmartAcc.DynaMod.Models.AcCusInvoiceD) x.ItemGrossTotal)
                myAcCusInvoiceM.DocumentItemDiscountTotal = myAcCusInvoiceD.Sum(Function(x As SmartAcc.DynaMod.Models.AcCusInvoiceD) x.ItemDiscountAmount)
                ' This is the total after line discounts and before tax. Example: lines of 25.00
                ' and 40.00 give 65.00.
                myAcCusInvoiceM.DocumentItemTotalPrice = myAcCusInvoiceD.Sum(Function(x As SmartAcc.DynaMod.Models.AcCusInvoiceD) x.ItemTotalPrice)
                ' The document-level discount is reset to none again after the loop, so the only
                ' discounts on the invoice are the line discounts summed above.
                myAcCusInvoiceM.DocumentDiscountType = String.Empty
                myAcCusInvoiceM.DocumentDiscountAmount = 0.0
                ' The net amount includes tax and is also the final amount, with no cent rounding
                ' because IsRoundCent is "N". Example: lines of 25.00 and 40.00 with TaxAmt 1.50
                ' and 2.40 give 68.90.
                myAcCusInvoiceM.DocumentNetAmount = myAcCusInvoiceD.Sum(Function(x As SmartAcc.DynaMod.Models.AcCusInvoiceD) x.ItemTotalPriceWithGST)
                myAcCusInvoiceM.DocumentCentBalance = 0.0
                ' The final amount equals the net amount with no cent balance, so the payable
                ' figure includes tax.
                myAcCusInvoiceM.DocumentFinalAmount = myAcCusInvoiceM.DocumentNetAmount
                ' The local item total is the sum of the lines' local totals before tax, which
                ' equals DocumentItemTotalPrice while the rate is 1.
                myAcCusInvoiceM.DocumentLocalItemTotalPrice = myAcCusInvoiceD.Sum(Function(x As SmartAcc.DynaMod.Models.AcCusInvoiceD) x.ItemLocalTotalPrice)
                myAcCusInvoiceM.DocumentLocalDiscountAmount = 0.0
                ' Local amounts equal document amounts because the currency rate is fixed at 1.
                myAcCusInvoiceM.DocumentLocalNetAmount = myAcCusInvoiceM.DocumentNetAmount
                myAcCusInvoiceM.DocumentLocalCentBalance = 0.0D
                myAcCusInvoiceM.DocumentLocalFinalAmount = myAcCusInvoiceM.DocumentNetAmount
                ' The gross and discount totals with GST are sums of line figures built from the
                ' AcTax percentage. The total with GST is a sum of figures built from the TaxAmt
                ' cells. Both kinds are stored side by side.
                myAcCusInvoiceM.DocumentItemGrossTotalWithGST = myAcCusInvoiceD.Sum(Function(x As SmartAcc.DynaMod.Models.AcCusInvoiceD) x.ItemGrossTotalWithGST)
                myAcCusInvoiceM.DocumentItemGrossTotalWithoutGST = myAcCusInvoiceD.Sum(Function(x As SmartAcc.DynaMod.Models.AcCusInvoiceD) x.ItemGrossTotalWithoutGST)
                myAcCusInvoiceM.DocumentItemDiscountAmountWithGST = myAcCusInvoiceD.Sum(Function(x As SmartAcc.DynaMod.Models.AcCusInvoiceD) x.ItemDiscountAmountWithGST)
                myAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST = myAcCusInvoiceD.Sum(Function(x As SmartAcc.DynaMod.Models.AcCusInvoiceD) x.ItemDiscountAmountWithoutGST)
                ' This is the same sum as DocumentNetAmount, so the two header fields always hold
                ' equal values.
                myAcCusInvoiceM.DocumentItemTotalPriceWithGST = myAcCusInvoiceD.Sum(Function(x As SmartAcc.DynaMod.Models.AcCusInvoiceD) x.ItemTotalPriceWithGST)
                myAcCusInvoiceM.DocumentItemTotalPriceWithoutGST = myAcCusInvoiceD.Sum(Function(x As SmartAcc.DynaMod.Models.AcCusInvoiceD) x.ItemTotalPriceWithoutGST)
                ' The header tax is the sum of the TaxAmt cells. Example: 1.50 and 2.40 give 3.90.
                myAcCusInvoiceM.DocumentItemGSTAmount = myAcCusInvoiceD.Sum(Function(x As SmartAcc.DynaMod.Models.AcCusInvoiceD) x.ItemGSTAmount)
                myAcCusInvoiceM.DocumentItemLocalGSTAmount = myAcCusInvoiceD.Sum(Function(x As SmartAcc.DynaMod.Models.AcCusInvoiceD) x.ItemLocalGSTAmount)
                myAcCusInvoiceM.DocumentLocalItemGrossTotal = myAcCusInvoiceD.Sum(Function(x As SmartAcc.DynaMod.Models.AcCusInvoiceD) x.ItemLocalGrossTotal)
                myAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST = myAcCusInvoiceD.Sum(Function(x As SmartAcc.DynaMod.Models.AcCusInvoiceD) x.ItemLocalGrossTotalWithGST)
                myAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST = myAcCusInvoiceD.Sum(Function(x As SmartAcc.DynaMod.Models.AcCusInvoiceD) x.ItemLocalGrossTotalWithoutGST)
                myAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST = myAcCusInvoiceD.Sum(Function(x As SmartAcc.DynaMod.Models.AcCusInvoiceD) x.ItemLocalDiscountAmountWithGST)
                myAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = myAcCusInvoiceD.Sum(Function(x As SmartAcc.DynaMod.Models.AcCusInvoiceD) x.ItemLocalDiscountAmountWithoutGST)
                ' The per-tax-type amounts are set to zero once more, so they stay zero whatever
                ' the lines hold.
                myAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0.0
                myAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0.0
                ' Replaces the Nothing set earlier, so an empty string is saved rather than a
                ' null.
                myAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0.0
                ' Taken from the local total; it equals the document total because the rate is 1.
                myAcCusInvoiceM.EInvoiceTotalDiscountValue = myAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                myAcCusInvoiceM.EInvoiceTotalFeeChargeAmount = 0.0
                myAcCusInvoiceM.EInvoiceRoundingAmount = 0.0
                ' The e-invoice tax total is the header tax sum, 3.90 in the example, and the
                ' e-invoice net amount is the total before tax, 65.00.
                myAcCusInvoiceM.EInvoiceTotalTaxAmount = myAcCusInvoiceM.DocumentItemGSTAmount
                myAcCusInvoiceM.EInvoiceTotalNetAmount = myAcCusInvoiceM.DocumentItemTotalPriceWithoutGST
                ' The document discount is always 0 here, so the total excluding tax equals the
                ' sum of line totals without tax. In the example above that is 65.00, and 68.90
                ' including tax.
                myAcCusInvoiceM.EInvoiceTotalExcludingTax = CDec(myAcCusInvoiceM.DocumentItemTotalPriceWithoutGST) - myAcCusInvoiceM.DocumentDiscountAmount
                ' Example: 65.00 + 3.90 = 68.90, which equals the payable amount below. Both
                ' derive from the same line totals.
                myAcCusInvoiceM.EInvoiceTotalIncludingTax = myAcCusInvoiceM.EInvoiceTotalExcludingTax + myAcCusInvoiceM.DocumentItemGSTAmount
                ' The payable amount is the final amount, which is the net amount including tax,
                ' with no rounding.
                myAcCusInvoiceM.EInvoiceTotalPayableAmount = myAcCusInvoiceM.DocumentFinalAmount

                ' The ByRef outputs are assigned only here, once the lines and totals are
                ' complete. The caller's objects are replaced, not modified.
                paramAcCusInvoiceM = myAcCusInvoiceM
                paramAcCusInvoiceD = myAcCusInvoiceD
            Next

            ' This is reached when the header loop finishes. With an empty header table the loop
            ' never runs, and the function returns True with the ByRef outputs untouched.
            functionReturnValue = True

        Catch ex As Exception
            ' paramError is set only on an exception. The unknown-tax-code path leaves it
            ' untouched.
            paramError = ex.Message
            functionReturnValue = False
        End Try

        DoCalculate = functionReturnValue

' Reached only by the GoTo for an unknown tax code. The result assignment above is skipped on
' purpose, so the function returns its default of False.
exitsub:

    End Function

    ''' <summary>
    ''' Filled by DoInit_ExpectedColumnList at the start of every DoSyncData and read by
    ''' IsValidExcelColumns for each file. The list lives on the instance, so it is shared by all
    ''' files of a run.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' Columns checked before any processing: every column read later, so a file lacking one of
    ''' them goes to Error instead of raising an exception that ends the run.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            ' Clearing first keeps a second run on the same instance from doubling the list.
            ' Doubled entries would also list every missing column twice in the log.
            .Clear()
            .Add("Document Date")
            .Add("Document Number")
            .Add("Customer ID")
            .Add("CompanyName")
            .Add("SEQ")
            .Add("Stock ID")
            .Add("Item Remark 1")
            .Add("Quantity")
            .Add("UOM ID")
            .Add("Unit Price")
            .Add("Amount")
            .Add("Location ID")
            .Add("Classification")
            .Add("Salesman ID")
            .Add("TERMS")
            .Add("Document Reference")
            .Add("Document Remark")
            .Add("Discount")
            .Add("Tax")
            .Add("TaxInclusive")
            .Add("TaxAmt")
        End With
    End Sub

    ''' <summary>
    ''' Returns True only when every expected column exists in the first table. A DataSet that is
    ''' Nothing or has no tables throws inside the Try and returns False with an empty list. Such a
    ''' file is moved to Error with no column names in the log.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet,
                                         ByRef paramColumnsNotFound As List(Of String)) As Boolean
        ' The result starts at False, and the Catch leaves it so. Only a completed check with no
        ' missing column returns True.
        Dim functionReturnValue As Boolean = False
        Try

            ' Counts how many expected columns are missing. Each miss is also added to
            ' paramColumnsNotFound, so the caller can log every missing name rather than only the
            ' first.
            Dim IsValidColumn As Integer = 0

            For Each itm As String In FExpectedColumnList
                ' Only the first table is checked. Columns.IndexOf falls back to a
                ' case-insensitive match when no exact name exists, so a heading that differs only
                ' in case still passes.
                If dsExcelImported.Tables(0).Columns.IndexOf(itm) < 0 Then
                    IsValidColumn += 1
                    ' The caller passes a new list for each file, so names from one file do not
                    ' appear in the next file's error log.
                    paramColumnsNotFound.Add(itm)
                End If
            Next

            If IsValidColumn = 0 Then
                functionReturnValue = True
            Else
                functionReturnValue = False
            End If
        Catch ex As Exception
            functionReturnValue = False
        End Try
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' The override only forwards the trigger method to the base class. The work of a run happens
    ''' in DoSyncData.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub


    ''' <summary>
    ''' The base constructor runs first; then the task is tagged with its own integration task ID.
    ''' </summary>
    Sub New()
        MyBase.New
        Me.AcIntegrationTaskMID = IntegrationTaskEnum.MELMERIO_IMPORT_CUS_INVOICE
    End Sub

    ''' <summary>
    ''' Set by DoCalculate for an unknown tax code and cleared after the message is logged. Also
    ''' reset at the start of each run.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' Holds the message for an unknown tax code between DoCalculate and DoSyncData. DoSyncData
    ''' logs it and clears it straight after the call.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Reset at the start of each run and set to True when DoSyncData handles an unknown tax code.
    ''' </summary>
    Private isMoveToError As Boolean = False


    ''' <summary>
    ''' One run over every matching file in the pickup folder. For each file: trim, check columns,
    ''' locations and customers; add salesmen and terms; then build, save and post each new
    ''' document; and finally archive the file.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base class's DoSyncData runs before the flags here are reset and before any file is
        ' read.
        MyBase.DoSyncData()

        ' These three are reset so that state left by an earlier run on the same instance cannot
        ' carry into this one.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        Dim MyKey As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim LoopCount As Integer = 0

        Dim ItemId As String = String.Empty

        ' The expected columns are rebuilt before any file is opened, because IsValidExcelColumns
        ' reads the list for every file.
        DoInit_ExpectedColumnList()
        ' A fresh connection for this run; DoCalculate depends on it being set here.
        myConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)

        ' Company settings are loaded once, through the new connection, for the whole run. A
        ' change to the settings during a run is not seen until the next run.
        Dim PCS As New SmartCompanySystemSetting(Me.AcCompanyID, myConnection)
        ' The e-invoice client is built from the company ID and the task's connection object
        ' rather than from the SqlConnection above.
        Dim EA As New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, Me.myDBConnection)

        Try
            ' This flag covers the whole run, not one file. It is set by a skipped duplicate and
            ' never cleared inside the file loop. It decides whether a source file is deleted
            ' after archiving, and it sets the final status.
            Dim HasError As Boolean = False

            Dim SyncEngine As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            Dim TotalFileExtracted As Integer = 0
            Dim TotalFiles As Integer = 0

            ' The pickup folder and the file pattern both come from the task's own properties, so
            ' each task instance can watch its own folder.
            Dim PickupPath As String = Me.ImportPath
            Dim PickupPath_FileName As String = Me.FileFormatFileName
            ' Error holds files with a bad format; Processed holds files that have been worked
            ' through. Both sit under the pickup folder.
            Dim ArchivePath As String = System.IO.Path.Combine(PickupPath, "Error")
            Dim ArchivePath_Success As String = System.IO.Path.Combine(PickupPath, "Processed")

            ' TopDirectoryOnly keeps files already moved to the Error and Processed subfolders
            ' from being picked up again. FileFormatFileName is used as the search pattern.
            Dim FileDirectory As String() = IO.Directory.GetFiles(PickupPath, PickupPath_FileName, IO.SearchOption.TopDirectoryOnly)

            ' Sorting the paths makes the order of processing repeatable from run to run.
            Array.Sort(FileDirectory)

            ' The progress bar's maximum is the number of files found. Its position moves once per
            ' file, before that file is read.
            TotalFiles = FileDirectory.Length
            Me.pbarMaster.Properties.Maximum = TotalFiles
            Me.pbarMaster.Position = 0

            For Each SourcePath As String In FileDirectory

                ' Status is reset for each file, so a failed check in one file does not skip the
                ' files after it.
                Me.SyncStatus = SyncStatusEnum.Success
                ' Per-file flag, reset for every file. Only a duplicate document number sets it,
                ' and it alone decides whether the source file is deleted after archiving to
                ' Processed.
                Dim HasErrorInFile As Boolean = False

                ' Both counters count files. TotalFileExtracted feeds the progress label shown to
                ' the user.
                TotalFileExtracted += 1
                LoopCount += 1
                Me.lblProgress.Text = "Processing file: " & SourcePath & " [" & TotalFileExtracted.ToString("n0") & "/" & TotalFiles.ToString("n0") & " files]"


                DoAddLog(lblProgress.Text)

                Me.pbarMaster.Position += 1
                Application.DoEvents()


                ' This builder collects only the current file's messages for DoAddLog, while
                ' SyncErrorLog keeps every message of the run.
                Dim SyncErrorLogByFile As New System.Text.StringBuilder

                ' A new spreadsheet reader is used for each file. DoImportFile loads the file, and
                ' DatasetForProcessing hands over the result, which may be Nothing.
                Dim myExcelLib As New SmartExcelLib

                myExcelLib.DoImportFile(SourcePath, True)
                Dim myDataSet As DataSet = myExcelLib.DatasetForProcessing

                If Not myDataSet Is Nothing Then
                    If myDataSet.Tables.Count > 0 Then
                        ' Only the first table is trimmed, and every later step reads only that
                        ' table, so further sheets in the workbook have no effect.
                        Dim myDT As DataTable = myDataSet.Tables(0)

                        ' Text ID and remark columns are trimmed before validation. This way
                        ' lookups, grouping by document number and the saved IDs are not thrown
                        ' off by stray spaces in the cells.
                        Dim formatCurrencyCol As String() = {"Document Number", "Customer ID", "CompanyName", "Salesman ID", "TERMS", "Document Reference",
                                                             "Document Remark", "Location ID", "Stock ID", "Item Remark 1", "UOM ID", "Classification"}

                        ' Rows are trimmed in place. Every DataView built later on the same table,
                        ' for locations, customers, salesmen, terms, documents and items, sees the
                        ' trimmed values.
                        For Each row As DataRow In myDT.Rows
                            ' Check if the column exists in the row
                            For Each colName As String In formatCurrencyCol
                                ' Missing columns are skipped here, and so are null cells, so a
                                ' null stays null instead of turning into an empty string.
                                If myDT.Columns.Contains(colName) AndAlso Not IsDBNull(row(colName)) Then
                                    ' Trim the column's text value
                                    row(colName) = row(colName).ToString.Trim()
                                End If
                            Next
                        Next
                    End If
                End If


                ' A fresh list per file, filled by IsValidExcelColumns with the names of the
                ' missing columns.
                Dim ColNotFound As New List(Of String)

                ' This also catches a file that produced no DataSet, since the validator returns
                ' False for it.
                If IsValidExcelColumns(myDataSet, ColNotFound) = False Then

                    ' The same message goes to the file's own builder, written to the log at once,
                    ' and to SyncErrorLog, which keeps it for the run's error report.
                    SyncErrorLogByFile.AppendLine()
                    SyncErrorLogByFile.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", SourcePath, vbNewLine))

                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", SourcePath, vbNewLine))

                    For Each itm As String In ColNotFound
                        SyncErrorLogByFile.AppendLine(String.Format("{0}", itm))
                        SyncErrorLog.AppendLine(String.Format("{0}", itm))
                    Next

                    DoAddLog(SyncErrorLogByFile.ToString)

                    'Move to archive error folder
                    If Not Directory.Exists(ArchivePath) Then Directory.CreateDirectory(ArchivePath)

                    Try
                        ' Copy with overwrite, then delete. If the delete fails, the copy in Error
                        ' remains and the source stays in the pickup folder, so it is picked up
                        ' again on the next run.
                        File.Copy(SourcePath, Path.Combine(ArchivePath, Path.GetFileName(SourcePath)), True)
                        File.Delete(SourcePath)
                    Catch ex As Exception
                        'Add Log Error for File Move Fail
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", ArchivePath, ex.Message))
                    End Try

                    ' The GoTo jumps to the end of the file loop, so the next file is processed.
                    HasError = True
                    GoTo ChecnMyLocid

                End If

                ' The view covers every row of the first table, and ToTable(True, ...) below takes
                ' the distinct locations from it.
                Dim dv As New DataView(myDataSet.Tables(0))

                Dim col_myLocid As String() = {"Location ID"}
                ' The distinct-values form of ToTable means each location is checked once, however
                ' many rows use it.
                Dim dt_myLocid As DataTable = dv.ToTable(True, col_myLocid)
                Dim LocidNotFound As New System.Text.StringBuilder

                For Each ar As DataRow In dt_myLocid.Rows
                    Dim myLocid As String = ar("Location ID").ToString

                    ' Each distinct location is checked once against the database. A file with
                    ' many rows for one missing location logs that location once.
                    If SmartIntegrationLib.IsLocationExists(myLocid, myDBConnection) = False Then
                        DoAddLog(String.Format("Location ID: {0} not found.", myLocid))
                        LocidNotFound.AppendLine(String.Format("Location ID: {0} not found.", myLocid))
                        SyncErrorLog.AppendLine(String.Format("Location ID: {0} not found.", myLocid))
                        ' Failed on SyncStatus is the per-file signal. Both checks below test it,
                        ' and the label at the end of the loop turns it into the run-wide
                        ' HasError.
                        Me.SyncStatus = SyncStatusEnum.Failed
                    End If
                Next

                ' Files failing the location or customer check jump past archiving. They stay in
                ' the pickup folder and are tried again on the next run. All missing IDs are
                ' logged before the jump, not just the first one.
                If Me.SyncStatus = SyncStatusEnum.Failed Then GoTo ChecnMyLocid

                ' Customers are checked only after all locations of the file have passed, so a
                ' file failing both checks logs only its missing locations in this run.
                Dim dv_customer As New DataView(myDataSet.Tables(0))

                Dim col_myCustomer As String() = {"Customer ID"}
                Dim dt_myCustomer As DataTable = dv_customer.ToTable(True, col_myCustomer)
                Dim cusNotFound As New System.Text.StringBuilder

                For Each ar As DataRow In dt_myCustomer.Rows
                    Dim myCustomer As String = ar("Customer ID").ToString

                    If SmartIntegrationLib.IsExists_AcCustomerID(myCustomer, myDBConnection) = False Then
                        DoAddLog(String.Format("Customer ID: {0} not found.", myCustomer))
                        cusNotFound.AppendLine(String.Format("Customer ID: {0} not found.", myCustomer))
                        SyncErrorLog.AppendLine(String.Format("Customer ID: {0} not found.", myCustomer))
                        Me.SyncStatus = SyncStatusEnum.Failed
                    End If
                Next

                If Me.SyncStatus = SyncStatusEnum.Failed Then GoTo ChecnMyLocid


                'Salesman
                Dim myGrpM_Salesman As List(Of String) = (From row As DataRow In myDataSet.Tables(0).Rows Select CStr(row.Field(Of String)("Salesman ID"))).Distinct.ToList
                ' DoAddSalesmans runs before any invoice of the file is built, so every salesman
                ' ID the file names has been passed to it before an invoice uses that ID.
                SmartIntegrationLib.DoAddSalesmans(myGrpM_Salesman, myDBConnection)

                'Term
                Dim myGrpM_Terms As List(Of String) = (From row As DataRow In myDataSet.Tables(0).Rows Select CStr(row.Field(Of String)("TERMS"))).Distinct.ToList
                ' Terms are handled like salesmen, before any document of the file is built.
                SmartIntegrationLib.DoAddTerms(myGrpM_Terms, myDBConnection)

                'Document Number
                Dim myGrpM_DocNoList As List(Of String) = (From row As DataRow In myDataSet.Tables(0).Rows Select CStr(row.Field(Of String)("Document Number"))).Distinct.ToList

                Dim iCountDoc As Integer = 0
                ' The total feeds the progress label, for example "[3/12 documents]" for the third
                ' of twelve numbers.
                Dim iCountDocTotal As Integer = myGrpM_DocNoList.Count


                For Each myGrpM_DocNo As String In myGrpM_DocNoList
                    iCountDoc += 1

                    lblProgress.Text = "Processing document: " & myGrpM_DocNo & " [" & iCountDoc.ToString("n0") & "/" & iCountDocTotal.ToString("n0") & " documents]"
                    DoAddLog(lblProgress.Text)

                    Application.DoEvents()

                    ' Documents already in the database are skipped, so re-running a file does not
                    ' create duplicate invoices.
                    If SmartIntegrationLib.IsExists_AcCusInvoiceMID(myGrpM_DocNo, myDBConnection) = False Then
                        DoAddLog(String.Format("Creating New Document: {0}", myGrpM_DocNo))
                        Application.DoEvents()

                        ' A separate view is built for each document, so the RowFilter set next
                        ' does not affect the views used by the location and customer checks.
                        Dim dv_item As New DataView(myDataSet.Tables(0))

                        ' The filter string built here is reused for the item rows below, so the
                        ' header rows and the line rows are filtered by the same document number.
                        Dim myComm As New SymeTra("[Document Number] = @DocumentNumber#s")
                        myComm.SetParameter("DocumentNumber", myGrpM_DocNo, True)
                        ' The filter text comes from SymeTra with the document number filled into
                        ' the placeholder, in the same way as the AcTax query in DoCalculate.
                        dv_item.RowFilter = myComm.GenerateScript(False)

                        Dim col_Item As String() = {"Document Date", "Document Number", "Customer ID", "CompanyName", "Salesman ID", "Terms", "Document Reference",
                             "Document Remark", "Location ID"}
                        ' ToTable(False, ...) keeps one row per item row, so the header columns
                        ' repeat on every line until the grouping below reduces them.
                        Dim dt_procedure As DataTable = dv_item.ToTable(False, col_Item)
                        ' Keeps one row per pair of document date and document number. If the same
                        ' number appears with two different dates, more than one row is left and
                        ' the document is skipped below. Rows that share a date but differ in
                        ' customer, salesman or remark are not detected; the first row wins.
                        Dim groupedSelection = dt_procedure.AsEnumerable().GroupBy(Function(row As DataRow) New With {Key .DocumentDate = row("Document Date"),
                                                                                                                     Key .DocumentNumber = row("Document Number")}).Select(Function(grp) grp.First())
                        ' CopyToDataTable throws on an empty sequence, so this step relies on the
                        ' filter matching at least one row for a number taken from the same table.
                        dt_procedure = groupedSelection.CopyToDataTable()

                        ' A skipped duplicate sets HasError. The file is then copied to Processed
                        ' but left in the pickup folder, so the next run reports the duplicate
                        ' again and skips documents that were already saved.
                        If dt_procedure.Rows.Count > 1 Then
                            DoAddLog("----------------------------------------------------------------------------------------------------")
                            DoAddLog(String.Format("Record skipped due to Duplicate Document Number within the Excel: {0}", myGrpM_DocNo))
                            DoAddLog("----------------------------------------------------------------------------------------------------" & vbNewLine)
                            Application.DoEvents()
                            HasError = True
                            HasErrorInFile = True
                        Else
                            ' This loop runs once: reaching it means exactly one header row is
                            ' left.
                            For Each ard As DataRow In dt_procedure.Rows

                                ' These values are read as strings only for the log. DoCalculate
                                ' reads the same row again and parses the date itself, so a date
                                ' that logs fine can still fail ParseExact there.
                                Dim myDocDate As String = ard("Document Date").ToString
                                Dim myCustomerID As String = ard("Customer ID").ToString
                                Dim mySalesmanID As String = ard("Salesman ID").ToString
                                Dim myTermID As String = ard("Terms").ToString
                                Dim myRefNo As String = ard("Document Reference").ToString
                                Dim myRemark As String = ard("Document Remark").ToString

                                DoAddLog(String.Format("Document Date: {0}", myDocDate))
                                DoAddLog(String.Format("Customer ID : {0}", myCustomerID))
                                DoAddLog(String.Format("Salesman ID : {0}", mySalesmanID))
                                DoAddLog(String.Format("AcTerm ID : {0}", myTermID))
                                DoAddLog(String.Format("Document Reference : {0}", myRefNo))
                                DoAddLog(String.Format("Document Remark : {0}", myRemark))
                                Application.DoEvents()

                                ' The item view reuses the filter text built for the header rows,
                                ' so both tables hold rows of the same document number.
                                Dim dv_DoItem As New DataView(myDataSet.Tables(0))
                                dv_DoItem.RowFilter = myComm.GenerateScript(False)
                                Dim col_DoItem As String() = {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "Tax",
                                                              "TaxInclusive", "TaxAmt", "Amount", "Classification"}
                                ' No grouping is done on items. Two identical item rows become two
                                ' separate lines with their own item numbers.
                                Dim dt_DoItem As DataTable = dv_DoItem.ToTable(False, col_DoItem)
                                Dim iDoItem As Integer = 0

                                ' This loop only logs the values. DoCalculate parses the same
                                ' cells again. A non-numeric Quantity, Unit Price, Discount,
                                ' TaxAmt, Amount or TaxInclusive cell throws here, outside any
                                ' inner Try, so the outer Catch ends the run.
                                For Each ard_procdure As DataRow In dt_DoItem.Rows


                                    ' This numbering matches DoCalculate's ItemNo, since both walk
                                    ' the same table in the same order starting from 1.
                                    iDoItem += 1


                                    Dim ItemStockCode As String = ard_procdure("Stock ID").ToString
                                    Dim ItemUOM As String = ard_procdure("UOM ID").ToString
                                    Dim ItemRemark As String = ard_procdure("Item Remark 1").ToString
                                    Dim myQty As Decimal = 0.0D
                                    Dim myPrice As Decimal = 0.0D
                                    Dim myDiscount As Decimal = 0.0D
                                    Dim taxtype As String = ard_procdure("Tax").ToString
                                    Dim taxAmount As Decimal = 0.0D
                                    ' Amount is read only for the log. DoCalculate works out line
                                    ' totals from price, quantity and discount, so the Amount cell
                                    ' has no effect on the saved figures.
                                    Dim myAmount As Decimal = 0.0D
                                    Dim classfication As String = ard_procdure("Classification").ToString

                                    If Not String.IsNullOrEmpty(ard_procdure("TaxInclusive").ToString) Then
                                        Dim myItemIsGSTInclusive_01 As Decimal = Convert.ToDecimal(ard_procdure("TaxInclusive"))
                                    End If

                                    If Not String.IsNullOrEmpty(ard_procdure("TaxAmt").ToString) Then
                                        taxAmount = Convert.ToDecimal(ard_procdure("TaxAmt"))
                                    End If

                                    If Not String.IsNullOrEmpty(ard_procdure("Quantity").ToString) Then
                                        myQty = Convert.ToDecimal(ard_procdure("Quantity"))
                                    End If

                                    If Not String.IsNullOrEmpty(ard_procdure("Unit Price").ToString) Then
                                        myPrice = Convert.ToDecimal(ard_procdure("Unit Price"))
                                    End If

                                    If Not String.IsNullOrEmpty(ard_procdure("Discount").ToString) Then
                                        myDiscount = Convert.ToDecimal(ard_procdure("Discount"))
                                    End If

                                    If Not String.IsNullOrEmpty(ard_procdure("Amount").ToString) Then
                                        myAmount = Convert.ToDecimal(ard_procdure("Amount"))
                                    End If


                                    DoAddLog(String.Format("   Item No: {0}", iDoItem.ToString))
                                    DoAddLog(String.Format("   Stock ID: {0}", ItemStockCode))
                                    DoAddLog(String.Format("   UOM ID: {0}", ItemUOM))
                                    DoAddLog(String.Format("   Item Remark 1 : {0}", ItemRemark))
                                    ' The quantity is rounded to whole numbers in the log only;
                                    ' the saved value keeps its decimals.
                                    DoAddLog(String.Format("   Quantity : {0}", myQty.ToString("N0")))
                                    ' Price, discount, tax amount and amount are shown with two
                                    ' decimals, for example 1234.5 as "1,234.50" under a culture
                                    ' that uses a comma for thousands.
                                    DoAddLog(String.Format("   Unit Price : {0}", myPrice.ToString("N2")))
                                    DoAddLog(String.Format("   Discount : {0}", myDiscount.ToString("N2")))
                                    DoAddLog(String.Format("   Tax : {0}", taxtype))
                                    DoAddLog(String.Format("   TaxAmt : {0}", taxAmount.ToString("N2")))
                                    DoAddLog(String.Format("   Amount : {0}", myAmount.ToString("N2")))
                                    DoAddLog(String.Format("   Classification : {0}", classfication))

                                    Application.DoEvents()
                                Next


                                ' Empty models are made here; DoCalculate replaces both through
                                ' its ByRef parameters.
                                Dim myAcCusInvoiceM As New SmartAcc.DynaMod.Models.AcCusInvoiceM
                                Dim myAcCusInvoiceD As New List(Of SmartAcc.DynaMod.Models.AcCusInvoiceD)


                                Dim myIsValidDoCalculate As Boolean = False
                                Dim myErrCalculate As String = String.Empty
                                ' dt_procedure has exactly one row here, so DoCalculate builds
                                ' exactly one invoice from it and from every row of dt_DoItem.
                                myIsValidDoCalculate = DoCalculate(dt_procedure, dt_DoItem, myAcCusInvoiceM, myAcCusInvoiceD,
                                                                   PCS, EA, myErrCalculate)

                                ' This check has to come before the return-value check below. An
                                ' unknown tax code makes DoCalculate jump past its result
                                ' assignment, so it returns False with an empty paramError.
                                ' Checking the flag first logs the message and skips this document
                                ' instead of throwing an exception with no text. This path sets
                                ' HasError, so the run ends as Failed, but leaves HasErrorInFile
                                ' unset, so the file is still archived and removed afterwards.
                                If isHasError = True Then
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    DoAddLog(ErrorMsg)
                                    DoAddLog("----------------------------------------------------------------------------------------------------" & vbNewLine)
                                    isHasError = False
                                    ErrorMsg = ""
                                    isMoveToError = True
                                    HasError = True
                                    ' Exit For leaves only the one-row header loop. The document
                                    ' loop goes on with the next document number.
                                    Exit For
                                End If

                                ' Any error thrown here or by saving or posting reaches the outer
                                ' Catch. That ends the whole run: the current file stays in the
                                ' pickup folder and later files are not touched. Documents already
                                ' saved from this file remain, and they are skipped as existing on
                                ' the next run.
                                If myIsValidDoCalculate = False Then Throw New Exception(myErrCalculate)

                                ' The label and the log show each stage of the document in turn:
                                ' saving, then posting.
                                lblProgress.Text = String.Format("Saving document: {0}...", myGrpM_DocNo)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()
                                Dim myErrSaving As String = String.Empty
                                ' Saving and posting use separate connections, with no transaction
                                ' around both. If posting fails, the invoice stays saved but
                                ' unposted, and the existence check above skips it on a later run.
                                Dim isSavingOK As Boolean = DoSaveToDatabase(myAcCusInvoiceM, myAcCusInvoiceD, myErrSaving, dt_procedure)
                                ' A failed save throws with the save error's text, so the outer
                                ' Catch ends the whole run and posting is not attempted for this
                                ' document.
                                If isSavingOK = False Then Throw New Exception(myErrSaving)

                                lblProgress.Text = String.Format("Posting document: {0}...", myGrpM_DocNo)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()
                                Dim MyErrPosting As String = String.Empty
                                ' Posting runs only after a save that succeeded. It uses its own
                                ' connection and its own call to the posting procedure.
                                Dim isValidPosting As Boolean = DoPostingTransaction(myAcCusInvoiceM, MyErrPosting)
                                If isValidPosting = False Then Throw New Exception(MyErrPosting)

                            Next
                        End If
                    Else
                        ' An existing document is logged as skipped but sets neither HasError nor
                        ' HasErrorInFile, so a file containing only existing documents still
                        ' archives, is deleted and counts as a success.
                        DoAddLog(String.Format("Record skipped due to Document already exists: {0}", myGrpM_DocNo))
                        Application.DoEvents()
                    End If

                Next

                ' The file is always copied to Processed, overwriting any copy with the same name.
                ' The source is deleted only when this file had no duplicate; otherwise it stays in the
                ' pickup folder as well.
                If Not Directory.Exists(ArchivePath_Success) Then Directory.CreateDirectory(ArchivePath_Success)

                Try
                    ' Overwrite is True, so a file of the same name archived by an earlier run is
                    ' replaced in Processed.
                    File.Copy(SourcePath, Path.Combine(ArchivePath_Success, Path.GetFileName(SourcePath)), True)
                    If HasErrorInFile = False Then
                        ' The source is deleted only when the file had no duplicate document
                        ' number. A missing tax code does not stop the deletion.
                        File.Delete(SourcePath)
                    End If

                Catch ex As Exception
                    ' A failed copy or delete marks this file Failed, which the label below turns
                    ' into HasError for the run.
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", ArchivePath_Success, ex.Message))
                    Me.SyncStatus = SyncStatusEnum.Failed
                    Application.DoEvents()
                End Try

ChecnMyLocid:
                ' Reached by falling through after archiving or by a GoTo from a failed check. It
                ' carries the per-file SyncStatus into the run-wide HasError before the next file
                ' resets the status.
                If Me.SyncStatus = SyncStatusEnum.Failed Then HasError = True
            Next

            ' The final status depends on HasError alone, which a duplicate document, a missing
            ' tax code and any file that fails its checks set.
            If HasError = False Then
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                ' The final status is set from HasError alone, overriding whatever status the last
                ' file left.
                Me.SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                Me.SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()

            End If

        Catch ex As Exception
            ' Reached for any exception not handled inside the loop. The files after the current
            ' one are not processed in this run, and the message goes to SyncErrorLog.
            lblProgress.Text = "Process completed with errors."
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()

        End Try

    End Sub

    ''' <summary>
    ''' Inserts one invoice header and its lines through data adapters on a new connection. Returns
    ''' False and sets paramError on any exception, including constraint violations.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusInvoiceM As SmartAcc.DynaMod.Models.AcCusInvoiceM,
                                      ByRef paramMyAcCusInvoiceD As List(Of SmartAcc.DynaMod.Models.AcCusInvoiceD),
                                      ByRef paramError As String,
                                      ByRef paramAcCusInvoiceMFromExcel As DataTable) As Boolean

        ' The result starts at False and becomes True only after the transaction commits.
        Dim functionReturnValue As Boolean = False

        Try

            ' The condition is never true, so only the table schema is loaded. This gives the
            ' command builders the columns they need to generate INSERTs, with no existing rows
            ' pulled in.
            Dim myCmd_M As String = "SELECT * FROM AcCusInvoiceM WHERE 1 = 2"
            Dim myCmd_D As String = "SELECT * FROM AcCusInvoiceD WHERE 1 = 2"

            ' The Using block closes and disposes the connection on every path. Fill opens the
            ' closed connection and closes it again itself.
            Using myConn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
                Dim daM As New SqlClient.SqlDataAdapter(myCmd_M, myConn)
                ' Each command builder generates the INSERT for its adapter from the columns that
                ' the schema-only SELECT returns.
                Dim cmdBuilderAcCusInvoiceM As New SqlClient.SqlCommandBuilder(daM)

                Dim daD As New SqlClient.SqlDataAdapter(myCmd_D, myConn)
                Dim cmdBuilderAcCusInvoiceD As New SqlClient.SqlCommandBuilder(daD)

                Dim dtM As New DataTable("AcCusInvoiceM")
                ' Fill returns no rows but creates the table's columns, so the assignments below
                ' fail if a model field has no matching column.
                daM.Fill(dtM)

                Dim dtD As New DataTable("AcCusInvoiceD")
                daD.Fill(dtD)


                ' NewRow gives a row with the table's column defaults. Each column set below
                ' overwrites its default.
                Dim drM As DataRow = dtM.NewRow

                drM("AcCusInvoiceMID") = paramMyAcCusInvoiceM.AcCusInvoiceMID
                drM("AcCustomerID") = paramMyAcCusInvoiceM.AcCustomerID
                drM("AcLocationID") = paramMyAcCusInvoiceM.AcLocationID
                drM("DocumentDate") = paramMyAcCusInvoiceM.DocumentDate

                ' An empty term is saved as "CASH" and an empty salesman as "NA". The salesman
                ' added earlier for an empty cell is therefore not the one used here.
                drM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcTermID), "CASH", paramMyAcCusInvoiceM.AcTermID)
                drM("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcSalesmanID), "NA", paramMyAcCusInvoiceM.AcSalesmanID)

                ' The header amounts are copied exactly as DoCalculate computed them; no rounding
                ' happens here.
                drM("DocumentItemGrossTotal") = paramMyAcCusInvoiceM.DocumentItemGrossTotal
                drM("DocumentItemDiscountTotal") = paramMyAcCusInvoiceM.DocumentItemDiscountTotal
                drM("DocumentItemTotalPrice") = paramMyAcCusInvoiceM.DocumentItemTotalPrice
                drM("DocumentDiscountType") = paramMyAcCusInvoiceM.DocumentDiscountType
                drM("DocumentDiscountAmount") = paramMyAcCusInvoiceM.DocumentDiscountAmount
                drM("DocumentNetAmount") = paramMyAcCusInvoiceM.DocumentNetAmount
                drM("DocumentCentBalance") = paramMyAcCusInvoiceM.DocumentCentBalance
                drM("DocumentFinalAmount") = paramMyAcCusInvoiceM.DocumentFinalAmount
                drM("AcCurrencyID") = paramMyAcCusInvoiceM.AcCurrencyID
                drM("CurrencyRate") = paramMyAcCusInvoiceM.CurrencyRate
                drM("DocumentLocalItemTotalPrice") = paramMyAcCusInvoiceM.DocumentLocalItemTotalPrice
                drM("DocumentLocalDiscountAmount") = paramMyAcCusInvoiceM.DocumentLocalDiscountAmount
                drM("DocumentLocalNetAmount") = paramMyAcCusInvoiceM.DocumentLocalNetAmount
                drM("DocumentLocalCentBalance") = paramMyAcCusInvoiceM.DocumentLocalCentBalance
                drM("DocumentLocalFinalAmount") = paramMyAcCusInvoiceM.DocumentLocalFinalAmount
                drM("RefDocumentNo") = paramMyAcCusInvoiceM.RefDocumentNo
                drM("DocumentRemark") = paramMyAcCusInvoiceM.DocumentRemark
                drM("ExtraRemark1") = paramMyAcCusInvoiceM.ExtraRemark1
                drM("ExtraRemark2") = paramMyAcCusInvoiceM.ExtraRemark2
                drM("ExtraRemark3") = paramMyAcCusInvoiceM.ExtraRemark3
                drM("ExtraRemark4") = paramMyAcCusInvoiceM.ExtraRemark4
                drM("DocumentNote") = paramMyAcCusInvoiceM.DocumentNote
                drM("IsCancel") = paramMyAcCusInvoiceM.IsCancel
                drM("DocumentYourReference") = paramMyAcCusInvoiceM.DocumentYourReference
                drM("ShipToRemark") = paramMyAcCusInvoiceM.ShipToRemark
                drM("ShipToShipVia") = paramMyAcCusInvoiceM.ShipToShipVia
                drM("ShipToAddress1") = paramMyAcCusInvoiceM.ShipToAddress1
                drM("ShipToAddress2") = paramMyAcCusInvoiceM.ShipToAddress2
                drM("ShipToAddress3") = paramMyAcCusInvoiceM.ShipToAddress3
                drM("ShipToAddress4") = paramMyAcCusInvoiceM.ShipToAddress4
                drM("ShipToPhone1") = paramMyAcCusInvoiceM.ShipToPhone1
                drM("ShipToPhone2") = paramMyAcCusInvoiceM.ShipToPhone2
                drM("ShipToFax") = paramMyAcCusInvoiceM.ShipToFax
                drM("ShipToContact1") = paramMyAcCusInvoiceM.ShipToContact1
                drM("ShipToContact2") = paramMyAcCusInvoiceM.ShipToContact2
                drM("ShipToAttention") = paramMyAcCusInvoiceM.ShipToAttention
                drM("CreateBy") = paramMyAcCusInvoiceM.CreateBy
                drM("CreateDate") = paramMyAcCusInvoiceM.CreateDate
                drM("EditBy") = paramMyAcCusInvoiceM.EditBy
                drM("EditDate") = paramMyAcCusInvoiceM.EditDate
                drM("Stamp") = paramMyAcCusInvoiceM.Stamp
                drM("AcCountryID") = paramMyAcCusInvoiceM.AcCountryID
                drM("AcCompanyID") = paramMyAcCusInvoiceM.AcCompanyID
                drM("IsEnableGST") = paramMyAcCusInvoiceM.IsEnableGST
                drM("DocumentItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithGST
                drM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithoutGST
                drM("DocumentItemDiscountAmountWithGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithGST
                drM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST
                drM("DocumentItemTotalPriceWithGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithGST
                drM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithoutGST
                drM("DocumentItemGSTAmount") = paramMyAcCusInvoiceM.DocumentItemGSTAmount
                drM("DocumentItemLocalGSTAmount") = paramMyAcCusInvoiceM.DocumentItemLocalGSTAmount
                drM("DocumentLocalItemGrossTotal") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotal
                drM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST
                drM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST
                drM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST
                drM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                drM("AccountNoTrade") = paramMyAcCusInvoiceM.AccountNoTrade
                drM("AcAccountDepartmentID") = paramMyAcCusInvoiceM.AcAccountDepartmentID
                drM("AcAccountJobID") = paramMyAcCusInvoiceM.AcAccountJobID
                drM("AccountNoDiscount") = paramMyAcCusInvoiceM.AccountNoDiscount
                drM("AccountNoTax") = paramMyAcCusInvoiceM.AccountNoTax
                drM("IsDepositTransaction") = paramMyAcCusInvoiceM.IsDepositTransaction
                drM("AcCusSalesOrderMID") = paramMyAcCusInvoiceM.AcCusSalesOrderMID
                drM("IsRoundCent") = paramMyAcCusInvoiceM.IsRoundCent
                drM("ExportDeclarationNumber") = paramMyAcCusInvoiceM.ExportDeclarationNumber
                drM("SubCompanyIsImport") = paramMyAcCusInvoiceM.SubCompanyIsImport
                drM("SubCompanyActionBy") = paramMyAcCusInvoiceM.SubCompanyActionBy
                ' An unset nullable date is written as DBNull so that the column stores a database
                ' NULL.
                If Not paramMyAcCusInvoiceM.SubCompanyActionDate.HasValue Then
                    drM("SubCompanyActionDate") = DBNull.Value
                Else
                    drM("SubCompanyActionDate") = paramMyAcCusInvoiceM.SubCompanyActionDate
                End If
                drM("IsEnableSVT") = paramMyAcCusInvoiceM.IsEnableSVT
                drM("IsEnableSLT") = paramMyAcCusInvoiceM.IsEnableSLT
                drM("SSTExemptionCertNumber") = paramMyAcCusInvoiceM.SSTExemptionCertNumber
                drM("AcShippingMethodID") = paramMyAcCusInvoiceM.AcShippingMethodID
                drM("IsEnableEInvoiceMYS") = paramMyAcCusInvoiceM.IsEnableEInvoiceMYS
                drM("AcEInvoiceDocumentFlowID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentFlowID
                drM("AcEInvoiceDocumentStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentStatusID
                drM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentOverallStatusID
                ' The same pattern holds for every nullable date below: DoCalculate leaves each as
                ' Nothing, so each one is written as DBNull.
                If Not paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom.HasValue Then
                    drM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If Not paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo.HasValue Then
                    drM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If Not paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate.HasValue Then
                    drM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    drM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom.HasValue Then
                    drM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo.HasValue Then
                    drM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate.HasValue Then
                    drM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    drM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom.HasValue Then
                    drM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    drM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo.HasValue Then
                    drM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    drM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom.HasValue Then
                    drM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    drM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo.HasValue Then
                    drM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    drM("EInvoiceEligibleCancelDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo
                End If
                drM("IsConsolidatedEInvoice") = paramMyAcCusInvoiceM.IsConsolidatedEInvoice
                drM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber_Consolidated
                drM("EInvoiceRegName_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegName_Supplier
                drM("EInvoiceRegName_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegName_Buyer
                drM("EInvoiceRegTIN_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Supplier
                drM("EInvoiceRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Supplier
                drM("EInvoiceSupplierIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceSupplierIsMalaysian
                drM("EInvoiceSupplierRegType") = paramMyAcCusInvoiceM.EInvoiceSupplierRegType
                drM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_NRIC
                drM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT
                drM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_BRN
                drM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_ARMY
                drM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier
                drM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier
                drM("EInvoiceRegEmail_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Supplier
                drM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier
                drM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier
                drM("EInvoiceRegTIN_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Buyer
                drM("EInvoiceRegNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Buyer
                drM("EInvoiceBuyerIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceBuyerIsMalaysian
                drM("EInvoiceBuyerRegType") = paramMyAcCusInvoiceM.EInvoiceBuyerRegType
                drM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_NRIC
                drM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT
                drM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_BRN
                drM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_ARMY
                drM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer
                drM("EInvoiceRegEmail_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Buyer
                drM("EInvoiceAddressLine0_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Supplier
                drM("EInvoiceAddressLine1_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Supplier
                drM("EInvoiceAddressLine2_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Supplier
                drM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Supplier
                drM("EInvoiceAddressCityName_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Supplier
                drM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Supplier
                drM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Supplier
                drM("EInvoiceAddressLine0_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Buyer
                drM("EInvoiceAddressLine1_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Buyer
                drM("EInvoiceAddressLine2_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Buyer
                drM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Buyer
                drM("EInvoiceAddressCityName_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Buyer
                drM("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Buyer
                drM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Buyer
                drM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Supplier
                drM("EInvoiceRegContactNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Buyer
                drM("EInvoiceVersion") = paramMyAcCusInvoiceM.EInvoiceVersion
                drM("AcEInvoiceDocumentTypeID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentTypeID
                drM("EInvoiceDocumentNumber") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber
                drM("EInvoiceValidationUUID_Original") = paramMyAcCusInvoiceM.EInvoiceValidationUUID_Original
                drM("EInvoiceCancelReason") = paramMyAcCusInvoiceM.EInvoiceCancelReason
                ' EInvoiceDate holds the document date at midnight, while EInvoiceDateTime holds
                ' the same date with the clock time from when the invoice was built.
                drM("EInvoiceDate") = paramMyAcCusInvoiceM.EInvoiceDate
                drM("EInvoiceDateTime") = paramMyAcCusInvoiceM.EInvoiceDateTime
                drM("EInvoiceIssuerDigitalSignature") = paramMyAcCusInvoiceM.EInvoiceIssuerDigitalSignature
                drM("AcEInvoiceCurrencyID") = paramMyAcCusInvoiceM.AcEInvoiceCurrencyID
                drM("EInvoiceCurrencyRate") = paramMyAcCusInvoiceM.EInvoiceCurrencyRate
                drM("AcEInvoiceBillingFrequencyID") = paramMyAcCusInvoiceM.AcEInvoiceBillingFrequencyID
                If Not paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate.HasValue Then
                    drM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    drM("EInvoiceBillingPeriodStartDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate.HasValue Then
                    drM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    drM("EInvoiceBillingPeriodEndDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate
                End If
                drM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusInvoiceM.AcEInvoiceItemTaxTypeID_Document
                drM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType
                drM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                ' DoCalculate sets this to an empty string after the line loop, so an empty string
                ' is stored here, not NULL.
                drM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails
                drM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax
                drM("EInvoiceTotalExcludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalExcludingTax
                drM("EInvoiceTotalIncludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalIncludingTax
                drM("EInvoiceTotalNetAmount") = paramMyAcCusInvoiceM.EInvoiceTotalNetAmount
                drM("EInvoiceTotalDiscountValue") = paramMyAcCusInvoiceM.EInvoiceTotalDiscountValue
                drM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusInvoiceM.EInvoiceTotalFeeChargeAmount
                drM("EInvoiceTotalTaxAmount") = paramMyAcCusInvoiceM.EInvoiceTotalTaxAmount
                drM("EInvoiceTotalPayableAmount") = paramMyAcCusInvoiceM.EInvoiceTotalPayableAmount
                drM("EInvoiceRoundingAmount") = paramMyAcCusInvoiceM.EInvoiceRoundingAmount
                drM("AcEInvoicePaymentModeID") = paramMyAcCusInvoiceM.AcEInvoicePaymentModeID
                drM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusInvoiceM.EInvoiceSupplierBankAccountNumber
                drM("EInvoicePaymentTerms") = paramMyAcCusInvoiceM.EInvoicePaymentTerms
                drM("EInvoicePrePaymentAmount") = paramMyAcCusInvoiceM.EInvoicePrePaymentAmount
                If Not paramMyAcCusInvoiceM.EInvoicePrePaymentDate.HasValue Then
                    drM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    drM("EInvoicePrePaymentDate") = paramMyAcCusInvoiceM.EInvoicePrePaymentDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime.HasValue Then
                    drM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    drM("EInvoicePrePaymentDateTime") = paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime
                End If
                drM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusInvoiceM.EInvoicePrePaymentReferenceNumber
                drM("EInvoiceBillReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceBillReferenceNumber
                drM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusInvoiceM.EInvoiceIsShippingRecipientApplicable
                drM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusInvoiceM.EInvoiceIsBillingSameAsShipping
                drM("EInvoiceShippingRecipientName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientName
                drM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine0
                drM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine1
                drM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine2
                drM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone
                drM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressCityName
                drM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient
                drM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient
                drM("EInvoiceShippingRecipientTIN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientTIN
                drM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber
                drM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientIsMalaysian
                drM("EInvoiceShippingRecipientRegType") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegType
                drM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC
                drM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT
                drM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN
                drM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY
                drM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormReferenceNumber
                drM("EInvoiceIncoterms") = paramMyAcCusInvoiceM.EInvoiceIncoterms
                drM("EInvoiceFreeTradeAgreement") = paramMyAcCusInvoiceM.EInvoiceFreeTradeAgreement
                drM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter
                drM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber
                drM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalDiscountAmount
                drM("EInvoiceAdditionalFeeAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalFeeAmount
                drM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusInvoiceM.EInvoiceOtherChargesIsEnabled
                drM("EInvoiceOtherChargesAmount") = paramMyAcCusInvoiceM.EInvoiceOtherChargesAmount
                drM("EInvoiceOtherChargesReason") = paramMyAcCusInvoiceM.EInvoiceOtherChargesReason
                drM("EInvoiceSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionUUID
                drM("EInvoiceValidationUUID") = paramMyAcCusInvoiceM.EInvoiceValidationUUID
                If Not paramMyAcCusInvoiceM.EInvoiceValidationDateTime.HasValue Then
                    drM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    drM("EInvoiceValidationDateTime") = paramMyAcCusInvoiceM.EInvoiceValidationDateTime
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceValidationDate.HasValue Then
                    drM("EInvoiceValidationDate") = DBNull.Value
                Else
                    drM("EInvoiceValidationDate") = paramMyAcCusInvoiceM.EInvoiceValidationDate
                End If
                drM("EInvoiceValidationLink") = paramMyAcCusInvoiceM.EInvoiceValidationLink
                drM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentUUID
                drM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                drM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentIsRejected
                drM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode
                drM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage
                drM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget
                drM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If Not paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate.HasValue Then
                    drM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    drM("EInvoiceSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate
                End If
                drM("EInvoiceSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBy
                drM("EInvoiceSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBody
                If Not paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate.HasValue Then
                    drM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    drM("EInvoiceSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate
                End If
                drM("EInvoiceSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBy
                drM("EInvoiceSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBody
                drM("EInvoiceSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseIsError
                drM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode
                drM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorCode
                drM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorMessage
                drM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorTarget
                drM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorDetails
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate.HasValue Then
                    drM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate
                End If
                drM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBy
                drM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBody
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate.HasValue Then
                    drM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate
                End If
                drM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBy
                drM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBody
                drM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseIsError
                drM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                drM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode
                drM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage
                drM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget
                drM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails
                drM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID
                drM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived.HasValue Then
                    drM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                drM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus
                drM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID
                drM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                drM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID
                drM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID
                drM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName
                drM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                drM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                drM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName
                drM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID
                drM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued.HasValue Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived.HasValue Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated.HasValue Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                drM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales
                drM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                drM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount
                drM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal
                drM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime.HasValue Then
                    drM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime.HasValue Then
                    drM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                drM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason
                drM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If Not paramMyAcCusInvoiceM.EInvoiceCancelRequestDate.HasValue Then
                    drM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    drM("EInvoiceCancelRequestDate") = paramMyAcCusInvoiceM.EInvoiceCancelRequestDate
                End If
                drM("EInvoiceCancelRequestBy") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBy
                drM("EInvoiceCancelRequestBody") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBody
                If Not paramMyAcCusInvoiceM.EInvoiceCancelResponseDate.HasValue Then
                    drM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    drM("EInvoiceCancelResponseDate") = paramMyAcCusInvoiceM.EInvoiceCancelResponseDate
                End If
                drM("EInvoiceCancelResponseBy") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBy
                drM("EInvoiceCancelResponseBody") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBody
                drM("EInvoiceCancelResponseIsError") = paramMyAcCusInvoiceM.EInvoiceCancelResponseIsError
                drM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode
                drM("EInvoiceCancelResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorCode
                drM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorMessage
                drM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorTarget
                drM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorDetails
                drM("EInvoiceProcessStamp") = paramMyAcCusInvoiceM.EInvoiceProcessStamp
                drM("EInvoiceProcessName") = paramMyAcCusInvoiceM.EInvoiceProcessName
                drM("EInvoiceProcessBy") = paramMyAcCusInvoiceM.EInvoiceProcessBy
                If Not paramMyAcCusInvoiceM.EInvoiceProcessStartDate.HasValue Then
                    drM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    drM("EInvoiceProcessStartDate") = paramMyAcCusInvoiceM.EInvoiceProcessStartDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceProcessEndDate.HasValue Then
                    drM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    drM("EInvoiceProcessEndDate") = paramMyAcCusInvoiceM.EInvoiceProcessEndDate
                End If
                drM("EInvoiceProcessLog") = paramMyAcCusInvoiceM.EInvoiceProcessLog
                drM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusInvoiceM.EInvoiceSEPSelfServiceUrl
                drM("EInvoiceMatchType") = paramMyAcCusInvoiceM.EInvoiceMatchType
                drM("EInvoiceMatchDocumentNo") = paramMyAcCusInvoiceM.EInvoiceMatchDocumentNo
                drM("EInvoiceMatchReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceMatchReferenceNumber

                ' Rows added to the table are in the Added state, so Update issues only INSERTs.
                dtM.Rows.Add(drM)

                ' One row is added per line model, in list order, which follows the order of the
                ' item rows in the file.
                For Each drD_el In paramMyAcCusInvoiceD

                    Dim drD As DataRow = dtD.NewRow

                    ' The line key is the GUID string made in DoCalculate, so importing the same
                    ' document again would produce different line keys.
                    drD("AcCusInvoiceDID") = drD_el.AcCusInvoiceDID
                    drD("AcCusInvoiceMID") = drD_el.AcCusInvoiceMID
                    drD("ItemNo") = drD_el.ItemNo
                    drD("ItemDisplaySeq") = drD_el.ItemDisplaySeq
                    drD("AcCompanyID") = drD_el.AcCompanyID
                    drD("AcStockID") = drD_el.AcStockID
                    drD("AcStockUOMID") = drD_el.AcStockUOMID
                    drD("ItemUnitPrice") = drD_el.ItemUnitPrice
                    drD("ItemQuantity") = drD_el.ItemQuantity
                    drD("ItemGrossTotal") = drD_el.ItemGrossTotal
                    ' Null reference values become DBNull. An empty string is still saved as an
                    ' empty string, not as NULL.
                    drD("ItemDiscountType") = If(drD_el.ItemDiscountType Is Nothing, DBNull.Value, drD_el.ItemDiscountType)
                    drD("ItemDiscountAmount") = drD_el.ItemDiscountAmount
                    drD("ItemTotalPrice") = drD_el.ItemTotalPrice
                    drD("ItemCurrencyRate") = drD_el.ItemCurrencyRate
                    drD("ItemLocalGrossTotal") = drD_el.ItemLocalGrossTotal
                    drD("ItemLocalDiscountAmount") = drD_el.ItemLocalDiscountAmount
                    drD("ItemLocalTotalPrice") = drD_el.ItemLocalTotalPrice
                    drD("ItemRemark1") = If(drD_el.ItemRemark1 Is Nothing, DBNull.Value, drD_el.ItemRemark1)
                    drD("ItemRemark2") = If(drD_el.ItemRemark2 Is Nothing, DBNull.Value, drD_el.ItemRemark2)
                    drD("MatchIsActive") = drD_el.MatchIsActive
                    drD("MatchType") = If(drD_el.MatchType Is Nothing, DBNull.Value, drD_el.MatchType)
                    drD("MatchDocumentNo") = If(drD_el.MatchDocumentNo Is Nothing, DBNull.Value, drD_el.MatchDocumentNo)
                    drD("MatchItemNo") = drD_el.MatchItemNo
                    drD("CreateBy") = If(drD_el.CreateBy Is Nothing, DBNull.Value, drD_el.CreateBy)
                    ' DoCalculate always sets CreateDate and EditDate on a line, so the DBNull
                    ' branch is not taken for lines built there.
                    drD("CreateDate") = If(Not drD_el.CreateDate.HasValue, DBNull.Value, drD_el.CreateDate)
                    drD("EditBy") = If(drD_el.EditBy Is Nothing, DBNull.Value, drD_el.EditBy)
                    drD("EditDate") = If(Not drD_el.EditDate.HasValue, DBNull.Value, drD_el.EditDate)
                    drD("Stamp") = drD_el.Stamp
                    drD("AcTaxID") = If(drD_el.AcTaxID Is Nothing, DBNull.Value, drD_el.AcTaxID)
                    drD("ItemIsGSTInclusive") = drD_el.ItemIsGSTInclusive
                    drD("ItemIsCapitalGoods") = drD_el.ItemIsCapitalGoods
                    drD("ItemGSTPercent") = drD_el.ItemGSTPercent
                    drD("ItemUnitPriceInput") = drD_el.ItemUnitPriceInput
                    drD("ItemUnitPriceWithGST") = drD_el.ItemUnitPriceWithGST
                    drD("ItemUnitPriceWithoutGST") = drD_el.ItemUnitPriceWithoutGST
                    drD("ItemGrossTotalWithGST") = drD_el.ItemGrossTotalWithGST
                    drD("ItemGrossTotalWithoutGST") = drD_el.ItemGrossTotalWithoutGST
                    drD("ItemDiscountAmountWithGST") = drD_el.ItemDiscountAmountWithGST
                    drD("ItemDiscountAmountWithoutGST") = drD_el.ItemDiscountAmountWithoutGST
                    drD("ItemTotalPriceWithGST") = drD_el.ItemTotalPriceWithGST
                    drD("ItemTotalPriceWithoutGST") = drD_el.ItemTotalPriceWithoutGST
                    drD("ItemGSTAmount") = drD_el.ItemGSTAmount
                    drD("ItemLocalGSTAmount") = drD_el.ItemLocalGSTAmount
                    drD("ItemLocalGrossTotalWithGST") = drD_el.ItemLocalGrossTotalWithGST
                    drD("ItemLocalGrossTotalWithoutGST") = drD_el.ItemLocalGrossTotalWithoutGST
                    drD("ItemLocalDiscountAmountWithGST") = drD_el.ItemLocalDiscountAmountWithGST
                    drD("ItemLocalDiscountAmountWithoutGST") = drD_el.ItemLocalDiscountAmountWithoutGST
                    drD("ItemLocalTotalPriceWithGST") = drD_el.ItemLocalTotalPriceWithGST
                    drD("ItemLocalTotalPriceWithoutGST") = drD_el.ItemLocalTotalPriceWithoutGST
                    drD("AccountNoItem") = drD_el.AccountNoItem
                    drD("AccountNoGST") = drD_el.AccountNoGST
                    drD("AcAccountDepartmentID") = drD_el.AcAccountDepartmentID
                    drD("AcAccountJobID") = drD_el.AcAccountJobID
                    drD("AcDocumentChannelID") = If(drD_el.AcDocumentChannelID Is Nothing, DBNull.Value, drD_el.AcDocumentChannelID)
                    drD("AcDocumentChannelStoreID") = If(drD_el.AcDocumentChannelStoreID Is Nothing, DBNull.Value, drD_el.AcDocumentChannelStoreID)
                    drD("AcDocumentChannelOrderID") = If(drD_el.AcDocumentChannelOrderID Is Nothing, DBNull.Value, drD_el.AcDocumentChannelOrderID)
                    drD("AcDocumentChannelOrderItemID") = If(drD_el.AcDocumentChannelOrderItemID Is Nothing, DBNull.Value, drD_el.AcDocumentChannelOrderItemID)
                    ' A line's own salesman wins. Otherwise the header's salesman is used, then
                    ' "NA".
                    drD("AcSalesmanID") = If(Not String.IsNullOrEmpty(drD_el.AcSalesmanID), drD_el.AcSalesmanID, If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcSalesmanID), "NA", paramMyAcCusInvoiceM.AcSalesmanID))

                    drD("AcSalesmanID02") = If(drD_el.AcSalesmanID02 Is Nothing, DBNull.Value, drD_el.AcSalesmanID02)
                    drD("SalesmanCommissionAmount") = drD_el.SalesmanCommissionAmount
                    drD("SalesmanCommissionAmount02") = drD_el.SalesmanCommissionAmount02
                    drD("AcTariffID") = If(drD_el.AcTariffID Is Nothing, DBNull.Value, drD_el.AcTariffID)
                    drD("AcDocumentMarketplaceOrderID") = If(drD_el.AcDocumentMarketplaceOrderID Is Nothing, DBNull.Value, drD_el.AcDocumentMarketplaceOrderID)
                    drD("AcDocumentMarketplaceChannelName") = If(drD_el.AcDocumentMarketplaceChannelName Is Nothing, DBNull.Value, drD_el.AcDocumentMarketplaceChannelName)
                    drD("StockBarcode") = If(drD_el.StockBarcode Is Nothing, DBNull.Value, drD_el.StockBarcode)
                    drD("ItemRemark3") = If(drD_el.ItemRemark3 Is Nothing, DBNull.Value, drD_el.ItemRemark3)
                    drD("AcEInvoiceItemClassificationID") = If(drD_el.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, drD_el.AcEInvoiceItemClassificationID)
                    drD("EInvoiceItemDescription") = drD_el.EInvoiceItemDescription
                    drD("EInvoiceItemUnitPrice") = drD_el.EInvoiceItemUnitPrice
                    drD("AcEInvoiceItemTaxTypeID") = drD_el.AcEInvoiceItemTaxTypeID
                    drD("EInvoiceItemTaxRate") = drD_el.EInvoiceItemTaxRate
                    drD("EInvoiceItemTaxAmount") = drD_el.EInvoiceItemTaxAmount
                    drD("EInvoiceItemTaxExemptionDetails") = If(drD_el.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, drD_el.EInvoiceItemTaxExemptionDetails)
                    drD("EInvoiceItemAmountExemptedFromTax") = drD_el.EInvoiceItemAmountExemptedFromTax
                    drD("EInvoiceItemSubTotal") = drD_el.EInvoiceItemSubTotal
                    drD("EInvoiceItemTotalExcludingTax") = drD_el.EInvoiceItemTotalExcludingTax
                    drD("EInvoiceItemQuantity") = drD_el.EInvoiceItemQuantity
                    drD("EInvoiceItemMeasurement") = If(drD_el.EInvoiceItemMeasurement Is Nothing, DBNull.Value, drD_el.EInvoiceItemMeasurement)
                    drD("EInvoiceItemDiscountRate") = drD_el.EInvoiceItemDiscountRate
                    drD("EInvoiceItemDiscountAmount") = drD_el.EInvoiceItemDiscountAmount
                    drD("EInvoiceItemFeeChargeRate") = drD_el.EInvoiceItemFeeChargeRate
                    drD("EInvoiceItemFeeChargeAmount") = drD_el.EInvoiceItemFeeChargeAmount
                    drD("EInvoiceItemProductTariffCode") = If(drD_el.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, drD_el.EInvoiceItemProductTariffCode)
                    drD("AcEInvoiceItemOriginCountryID") = If(drD_el.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, drD_el.AcEInvoiceItemOriginCountryID)
                    drD("AcINCardPointExemptID") = If(drD_el.AcINCardPointExemptID Is Nothing, DBNull.Value, drD_el.AcINCardPointExemptID)

                    ' Rows added to the table are in the Added state, so the adapter issues only
                    ' INSERTs for the lines as well.
                    dtD.Rows.Add(drD)

                Next

                ' The header is inserted before the lines so that line rows naming this
                ' AcCusInvoiceMID follow an existing header. The two updates run in one
                ' transaction, so a failure on the lines leaves no header row saved.
                myConn.Open()
                ' The Using block disposes the transaction. If Commit is not reached, disposing an
                ' uncommitted SqlTransaction rolls it back before the exception reaches the Catch.
                Using myTrans As SqlClient.SqlTransaction = myConn.BeginTransaction()
                    daM.SelectCommand.Transaction = myTrans
                    daD.SelectCommand.Transaction = myTrans
                    daM.Update(dtM)
                    daD.Update(dtD)
                    ' Commit is the last step. Both updates must finish without an exception for
                    ' the header and lines to be kept.
                    myTrans.Commit()
                End Using

            End Using

            ' True is returned only after the Using block has completed with a commit.
            functionReturnValue = True
        Catch ex As Exception
            ' The message is returned to DoSyncData, which throws it as a new exception and ends
            ' the run.
            paramError = ex.Message
            functionReturnValue = False
        End Try

        DoSaveToDatabase = functionReturnValue

    End Function

    ''' <summary>
    ''' Runs the posting procedure pfPostCusInvoiceEInvoice for one saved invoice. Returns False and
    ''' sets paramError on any exception.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusInvoiceM As SmartAcc.DynaMod.Models.AcCusInvoiceM, ByRef paramError As String) As Boolean

        Dim functionReturnValue As Boolean = False
        Try

            ' Posting uses a new connection, independent of the one used for saving, so the save
            ' is already committed when posting starts.
            Using myConn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)

                myConn.Open()

                ' The procedure is called through a text command, with the invoice key passed as a
                ' parameter rather than pasted into the text.
                Dim myCmd As New SqlClient.SqlCommand("EXEC pfPostCusInvoiceEInvoice @AcCusInvoiceMID", myConn)
                myCmd.CommandType = CommandType.Text
                ' Allows up to 600 seconds, which is 10 minutes, instead of the default command
                ' timeout.
                myCmd.CommandTimeout = 600
                ' AddWithValue infers the parameter type from the .NET string value of the invoice
                ' key.
                myCmd.Parameters.AddWithValue("AcCusInvoiceMID", paramMyAcCusInvoiceM.AcCusInvoiceMID)
                ' Any error raised by the procedure arrives as an exception and is caught below,
                ' leaving the invoice saved but not posted.
                myCmd.ExecuteNonQuery()

                ' The connection is closed here explicitly; the Using block would also close it
                ' when disposing.
                myConn.Close()

            End Using

            ' True means only that the procedure ran without raising an error; no result set or
            ' return value is read.
            functionReturnValue = True

        Catch ex As Exception
            paramError = ex.Message
            functionReturnValue = False
        End Try

        ' The result goes to DoSyncData, which throws with paramError when it is False.
        DoPostingTransaction = functionReturnValue

    End Function

End Class
