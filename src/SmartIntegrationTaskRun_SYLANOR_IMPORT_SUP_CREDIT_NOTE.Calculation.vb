' Builds a supplier credit note master record and its detail lines from imported DataTables, for
' the caller to save. For each header row, DoCalculate parses the header fields and looks up the
' original supplier invoice to choose where the supplier e-invoice details come from. It fills an
' AcSupCreditNoteM with defaults, then turns every detail row into an AcSupCreditNoteD with
' foreign and local amounts. The master totals are then summed from those lines, and the results
' go back through the ByRef parameters. A zero currency rate stops the method early; other
' exceptions are caught and reported through paramError.
Imports System.IO
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSpreadsheet.Commands
Imports ValbeRo.EldeNix.DynaMod.Models
Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports Stimulsoft.Report.Chart
Imports Stimulsoft.Report.CodeDom
Imports System.Web.Caching
Imports System.Web
Partial Public Class SmartIntegrationTaskRun_SYLANOR_IMPORT_SUP_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Returns True only when the loop over header rows finishes. paramSupCreditNoteM supplies
    ''' header rows with columns such as "Document Number", "Document Date" and "Currency Rate", and
    ''' paramSupCreditNoteD supplies item rows. Each header-row pass replaces the ByRef outputs, so
    ''' after the loop they hold the note built from the last header row. With no header rows they
    ''' are left as the caller passed them and the result is still True. paramError is written only
    ''' in the Catch block.
    ''' </summary>
    Private Function DoCalculate(paramSupCreditNoteM As DataTable, paramSupCreditNoteD As DataTable, ByRef paramAcSupCreditNoteM As AcSupCreditNoteM, ByRef paramAcSupCreditNoteD As List(Of AcSupCreditNoteD), ByVal paramCompanySetting As SmartCompanySystemSetting, ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' Stays False unless the loop ends normally, so both the early exit on a zero rate and the
        ' Catch path return False.
        Dim blResult As Boolean = False

        Dim objCompanySetting As SmartCompanySystemSetting = paramCompanySetting

        Try
            ' Every master and detail built in this call gets the creator "SMART" and the same
            ' timestamp, taken once before the loop.
            Dim strCreateBy As String = "SMART"
            Dim dtCreateDate As Date = Now

            ' Each header row yields one master object and a new line list; the class-level
            ' AcCompanyID is stamped on the master and on each line.
            For Each oRow As DataRow In paramSupCreditNoteM.Rows
                Dim stracCompanyID As String = AcCompanyID

                ' The document number becomes the master ID, the e-invoice document number and the
                ' master link on each line.
                Dim txtDocumentNumber As String = oRow.Item("Document Number").ToString
                ' The date text must match yyyy-MM-dd exactly and is parsed with the invariant
                ' culture. Any other form throws FormatException, which the Catch block returns
                ' through paramError.
                Dim txtDocumentDate As Date = Date.ParseExact(oRow.Item("Document Date").ToString(), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)

                ' Location and supplier IDs are read as text; the supplier ID is also used below
                ' to load the supplier record.
                Dim txtACLocationID As String = oRow.Item("Location ID").ToString()
                Dim txtSupplierID As String = oRow.Item("Supplier ID").ToString()
                ' The term is fixed to "CASH" for every imported note rather than read from the
                ' row.
                Dim txtAcTermID As String = "CASH"

                ' The reference is copied to RefDocumentNo, and the remark becomes the supplier
                ' credit note number on the master.
                Dim TxtRefDocNo As String = oRow.Item("Document Reference").ToString
                Dim TxtDocRemark1 As String = oRow.Item("Document Remark").ToString
                ' Number of the original supplier invoice this note credits; it selects the
                ' e-invoice source below and fills the match fields near the end of the master
                ' block.
                Dim TxtDocumentNumber_Orig As String = oRow.Item("Document Number Orig").ToString

                Dim blEInvoiceInfoExists_Supplier As Boolean = False
                Dim dtEInvoiceInfoSupplier As DataTable = Nothing
                ' When no supplier invoice with that number exists, the number is replaced by the
                ' literal "NA", which later leaves the match fields empty. When it exists, the
                ' invoice's stored supplier e-invoice details are fetched. The flag is set only
                ' when that query returns at least one row, so a Nothing or empty table leaves the
                ' supplier fields to another source.
                If SmartIntegrationLib.IsExists_SupplierInvoiceNumber(TxtDocumentNumber_Orig, myDBConnection) = False Then
                    TxtDocumentNumber_Orig = "NA"
                Else
                    dtEInvoiceInfoSupplier = SmartIntegrationLib.GetSupplierInvoiceNumber_EInvoiceSupplierInfo(TxtDocumentNumber_Orig, myDBConnection)

                    If dtEInvoiceInfoSupplier IsNot Nothing Then
                        ' IIf returns Object, and assigning it to the Boolean converts it back.
                        blEInvoiceInfoExists_Supplier = IIf((dtEInvoiceInfoSupplier.Rows.Count > 0), True, False)
                    End If
                End If

                ' The cell text is converted implicitly to Decimal, so a non-numeric value throws
                ' and ends in the Catch block.
                Dim objCurrencyRate As Decimal = oRow.Item("Currency Rate").ToString()
                ' A zero rate would zero every local amount, since each local value is the foreign
                ' value times this rate. The method exits at once and returns False. The message
                ' goes to the class-level isHasError and ErrorMsg, while paramError and the ByRef
                ' outputs keep whatever they held before.
                If objCurrencyRate = 0 Then
                    isHasError = True
                    ErrorMsg = "Currency Rate cannot be 0. Import failed."
                    Exit Function
                End If

                ' This copy of the remark is what the master stores as SupplierCreditNoteNumber.
                Dim TxtDocRemark1_Rep As String = TxtDocRemark1

                ' Master 
                Dim objAcSupCreditNoteM As New AcSupCreditNoteM

                ' Detail 
                Dim objAcSupCreditNoteDS As New List(Of AcSupCreditNoteD)

                ' Reference
                Dim objEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                ' Loaded once per header row; it supplies the currency, the self-billed flag and
                ' the fallback supplier e-invoice details.
                Dim objAcSupplier As New AcSupplier(txtSupplierID, myConnection)

                ' This first pass sets identity, references and defaults. Every amount total
                ' starts at zero and is filled by the second With block after the lines are built.
                With objAcSupCreditNoteM
                    .AcSupCreditNoteMID = txtDocumentNumber
                    .AcSupplierID = txtSupplierID
                    .AcLocationID = txtACLocationID
                    .DocumentDate = txtDocumentDate
                    .AcTermID = txtAcTermID
                    .SupplierCreditNoteNumber = TxtDocRemark1_Rep
                    .DocumentItemGrossTotal = 0
                    .DocumentItemDiscountTotal = 0
                    .DocumentItemTaxTotal = 0
                    .DocumentItemTotalPrice = 0
                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0
                    .DocumentNetAmount = 0
                    .DocumentCentBalance = 0
                    .DocumentFinalAmount = 0
                    ' The currency comes from the supplier record, while the rate comes from the
                    ' imported row.
                    .AcCurrencyID = objAcSupplier.AcCurrencyID
                    ' The same rate is copied to every line and to the e-invoice currency rate, so
                    ' all local amounts use one rate per note.
                    .CurrencyRate = objCurrencyRate
                    .DocumentLocalItemTaxTotal = 0
                    .DocumentLocalItemTotalPrice = 0
                    .DocumentLocalDiscountAmount = 0
                    .DocumentLocalNetAmount = 0
                    .DocumentLocalCentBalance = 0
                    .DocumentLocalFinalAmount = 0
                    .DocumentItemAppliedAmount = 0
                    .DocumentUnappliedAmount = 0
                    .RefDocumentNo = TxtRefDocNo
                    ' The remark is looked up from the original supplier invoice by number; when
                    ' that number became "NA", the lookup is called with "NA".
                    .DocumentRemark = SmartIntegrationLib.GetAcSupInvoiceM_SupplierInvoiceNumber(TxtDocumentNumber_Orig, myDBConnection)
                    .ExtraRemark1 = String.Empty
                    .ExtraRemark2 = String.Empty
                    .ExtraRemark3 = String.Empty
                    .ExtraRemark4 = String.Empty
                    .DocumentNote = String.Empty
                    .IsCancel = "N"
                    .CreateBy = strCreateBy
                    .CreateDate = dtCreateDate
                    .EditBy = strCreateBy
                    .EditDate = dtCreateDate
                    ' New records start with Stamp 0, and EInvoiceProcessStamp below starts at 0
                    ' too.
                    .Stamp = 0
                    .ImportDeclarationNumber = String.Empty
                    .AcCompanyID = stracCompanyID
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
                    ' Trade, discount and tax accounts, department and job all come from the
                    ' company settings, so every imported note posts to the same accounts.
                    .AccountNoTrade = objCompanySetting.AccountNoTradeCreditorControl
                    .AcAccountDepartmentID = objCompanySetting.AcAccountDepartmentID
                    .AcAccountJobID = objCompanySetting.AcAccountJobID
                    .AccountNoDiscount = objCompanySetting.AccountNoSalesDiscount
                    .AccountNoTax = objCompanySetting.AccountNoSalesTax
                    .DocumentItemGSTAdjustmentAmount = 0.00
                    .DocumentItemLocalGSTAdjustmentAmount = 0.00
                    .DocumentItemGSTSystemAmount = 0.00
                    .DocumentItemLocalGSTSystemAmount = 0.00
                    ' Document-discount defaults: tax code from the purchase standard rate, marked
                    ' inclusive, all amounts 0. The second block keeps these amounts at 0 because
                    ' no document-level discount is imported.
                    .AcTaxIDDocumentDiscount = objCompanySetting.AcTaxIDPurchaseStandardRate
                    .DocumentDiscountIsGSTInclusive = "Y"
                    .DocumentDiscountGSTPercent = 0.00
                    .DocumentDiscountGSTAmount = 0.00
                    .DocumentLocalDiscountGSTAmount = 0.00
                    .DocumentDiscountAmountWithGST = 0.00
                    .DocumentDiscountAmountWithoutGST = 0.00
                    .DocumentLocalDiscountAmountWithGST = 0.00
                    .DocumentLocalDiscountAmountWithoutGST = 0.00
                    .DocumentTotalGSTAmount = 0.00
                    .DocumentTotalLocalGSTAmount = 0.00
                    .AccountNoGSTForDiscount = objCompanySetting.AccountNoGSTInputControl
                    .IsDeferredGST = "N"
                    .GSTDocumentDate = txtDocumentDate
                    .DocumentItemCurrencyAppliedAmount = 0.00
                    .DocumentUnappliedCurrencyAmount = 0.00
                    .DocumentItemExchangeGainAmount = 0.00
                    .DocumentItemExchangeLossAmount = 0.00
                    .DocumentItemExchangeGainLossAmount = 0.00
                    ' Every imported note gets the fixed purchase group "SYSTEM".
                    .AcPurchaseGroupMID = "SYSTEM"
                    .AccountNoTradeBadDebt = objCompanySetting.AccountNoTradeCreditorBadDebtControl
                    .SSTExemptionCertNumber = String.Empty
                    .IsEnableSVT = "N"
                    .IsEnableSLT = "N"
                    ' The flag depends only on the document date passed to the company setting's
                    ' check, not on when the import runs.
                    If objCompanySetting.IsEInvoiceMYSEffective(txtDocumentDate) = True Then
                        .IsEnableEInvoiceMYS = "Y"
                    Else
                        .IsEnableEInvoiceMYS = "N"
                    End If
                    ' Each new note starts in the "Ready to Submit" flow with empty status fields.
                    .AcEInvoiceDocumentFlowID = "Ready to Submit"
                    .AcEInvoiceDocumentStatusID = String.Empty
                    .AcEInvoiceDocumentOverallStatusID = String.Empty
                    ' The consolidated and eligibility dates stay Nothing, and the note is marked
                    ' as not consolidated.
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
                    ' Supplier-side e-invoice details come from one of three sources, in this
                    ' order. If the supplier's self-billed flag is "N", the company's own
                    ' registration is used. Otherwise, if the original invoice had stored supplier
                    ' details, those are copied. Otherwise the supplier master record is used.
                    ' Only the first branch turns empty SST and tourism-tax numbers into "NA"; the
                    ' other two copy the values as they are.
                    If objAcSupplier.EInvoiceIsSelfBilledSupplier = "N" Then
                        .EInvoiceRegName_Supplier = objCompanySetting.EInvoiceRegName
                        .EInvoiceRegTIN_Supplier = objCompanySetting.EInvoiceRegTIN
                        .EInvoiceRegNumber_Supplier = objCompanySetting.EInvoiceRegNumber
                        .EInvoiceSupplierRegType = objCompanySetting.EInvoiceRegType
                        .EInvoiceSupplierRegNumber_NRIC = objCompanySetting.EInvoiceRegNumber_NRIC
                        .EInvoiceSupplierRegNumber_PASSPORT = objCompanySetting.EInvoiceRegNumber_PASSPORT
                        .EInvoiceSupplierRegNumber_BRN = objCompanySetting.EInvoiceRegNumber_BRN
                        .EInvoiceSupplierRegNumber_ARMY = objCompanySetting.EInvoiceRegNumber_ARMY
                        .EInvoiceRegEmail_Supplier = objCompanySetting.EInvoiceRegEmail
                        .AcEInvoiceSupplierMSICID_Supplier = objCompanySetting.AcEInvoiceSupplierMSICID
                        .EInvoiceRegBusinessActivityDescription_Supplier = objCompanySetting.EInvoiceRegBusinessActivityDescription
                        ' For example, an empty SST number in the company settings is stored as
                        ' "NA", not as an empty string.
                        If Not String.IsNullOrEmpty(objCompanySetting.EInvoiceRegSSTNumber) Then
                            .EInvoiceRegSSTNumber_Supplier = objCompanySetting.EInvoiceRegSSTNumber
                        Else
                            .EInvoiceRegSSTNumber_Supplier = "NA"
                        End If
                        If Not String.IsNullOrEmpty(objCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                            .EInvoiceRegTourismTaxRegNumber_Supplier = objCompanySetting.EInvoiceRegTourismTaxRegNumber
                        Else
                            .EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                        End If
                        .EInvoiceAddressLine0_Supplier = objCompanySetting.EInvoiceAddressLine0
                        .EInvoiceAddressLine1_Supplier = objCompanySetting.EInvoiceAddressLine1
                        .EInvoiceAddressLine2_Supplier = objCompanySetting.EInvoiceAddressLine2
                        .EInvoiceAddressPostalZone_Supplier = objCompanySetting.EInvoiceAddressPostalZone
                        .EInvoiceAddressCityName_Supplier = objCompanySetting.EInvoiceAddressCityName
                        .AcEInvoiceAddressStateID_Supplier = objCompanySetting.AcEInvoiceAddressStateID
                        .AcEInvoiceAddressCountryID_Supplier = objCompanySetting.AcEInvoiceAddressCountryID
                        .EInvoiceRegContactNumber_Supplier = objCompanySetting.EInvoiceRegContactNumber
                    ElseIf blEInvoiceInfoExists_Supplier = True Then
                        ' Only the first row of the lookup is used. The four registration-number
                        ' columns may be DBNull and then map to Nothing. Every other column goes
                        ' through CStr, which throws on DBNull, so a null there ends in the Catch
                        ' block.
                        Dim drRow As DataRow = dtEInvoiceInfoSupplier.Rows(0)
                        .EInvoiceRegName_Supplier = CStr(drRow.Item("EInvoiceRegName_Supplier"))
                        .EInvoiceRegTIN_Supplier = CStr(drRow.Item("EInvoiceRegTIN_Supplier"))
                        .EInvoiceRegNumber_Supplier = CStr(drRow.Item("EInvoiceRegNumber_Supplier"))
                        .EInvoiceSupplierRegType = CStr(drRow.Item("EInvoiceSupplierRegType"))
                        .EInvoiceSupplierRegNumber_NRIC = If(IsDBNull(drRow.Item("EInvoiceSupplierRegNumber_NRIC")), Nothing, drRow.Item("EInvoiceSupplierRegNumber_NRIC").ToString)
                        .EInvoiceSupplierRegNumber_PASSPORT = If(IsDBNull(drRow.Item("EInvoiceSupplierRegNumber_PASSPORT")), Nothing, drRow.Item("EInvoiceSupplierRegNumber_PASSPORT").ToString)
                        .EInvoiceSupplierRegNumber_BRN = If(IsDBNull(drRow.Item("EInvoiceSupplierRegNumber_BRN")), Nothing, drRow.Item("EInvoiceSupplierRegNumber_BRN").ToString)
                        .EInvoiceSupplierRegNumber_ARMY = If(IsDBNull(drRow.Item("EInvoiceSupplierRegNumber_ARMY")), Nothing, drRow.Item("EInvoiceSupplierRegNumber_ARMY").ToString)
                        .EInvoiceRegEmail_Supplier = CStr(drRow.Item("EInvoiceRegEmail_Supplier"))
                        .AcEInvoiceSupplierMSICID_Supplier = CStr(drRow.Item("AcEInvoiceSupplierMSICID_Supplier"))
                        .EInvoiceRegBusinessActivityDescription_Supplier = CStr(drRow.Item("EInvoiceRegBusinessActivityDescription_Supplier"))
                        .EInvoiceRegSSTNumber_Supplier = CStr(drRow.Item("EInvoiceRegSSTNumber_Supplier"))
                        .EInvoiceRegTourismTaxRegNumber_Supplier = CStr(drRow.Item("EInvoiceRegTourismTaxRegNumber_Supplier"))
                        .EInvoiceAddressLine0_Supplier = CStr(drRow.Item("EInvoiceAddressLine0_Supplier"))
                        .EInvoiceAddressLine1_Supplier = CStr(drRow.Item("EInvoiceAddressLine1_Supplier"))
                        .EInvoiceAddressLine2_Supplier = CStr(drRow.Item("EInvoiceAddressLine2_Supplier"))
                        .EInvoiceAddressPostalZone_Supplier = CStr(drRow.Item("EInvoiceAddressPostalZone_Supplier"))
                        .EInvoiceAddressCityName_Supplier = CStr(drRow.Item("EInvoiceAddressCityName_Supplier"))
                        .AcEInvoiceAddressStateID_Supplier = CStr(drRow.Item("AcEInvoiceAddressStateID_Supplier"))
                        .AcEInvoiceAddressCountryID_Supplier = CStr(drRow.Item("AcEInvoiceAddressCountryID_Supplier"))
                        .EInvoiceRegContactNumber_Supplier = CStr(drRow.Item("EInvoiceRegContactNumber_Supplier"))
                    Else
                        ' Used when the supplier is self-billed but no stored details were found
                        ' for the original invoice, including when its number became "NA".
                        .EInvoiceRegName_Supplier = objAcSupplier.EInvoiceRegName
                        .EInvoiceRegTIN_Supplier = objAcSupplier.EInvoiceRegTIN
                        .EInvoiceRegNumber_Supplier = objAcSupplier.EInvoiceRegNumber
                        .EInvoiceSupplierRegType = objAcSupplier.EInvoiceRegType
                        .EInvoiceSupplierRegNumber_NRIC = objAcSupplier.EInvoiceRegNumber_NRIC
                        .EInvoiceSupplierRegNumber_PASSPORT = objAcSupplier.EInvoiceRegNumber_PASSPORT
                        .EInvoiceSupplierRegNumber_BRN = objAcSupplier.EInvoiceRegNumber_BRN
                        .EInvoiceSupplierRegNumber_ARMY = objAcSupplier.EInvoiceRegNumber_ARMY
                        .EInvoiceRegEmail_Supplier = objAcSupplier.EInvoiceRegEmail
                        .AcEInvoiceSupplierMSICID_Supplier = objAcSupplier.AcEInvoiceSupplierMSICID
                        .EInvoiceRegBusinessActivityDescription_Supplier = objAcSupplier.EInvoiceRegBusinessActivityDescription
                        .EInvoiceRegSSTNumber_Supplier = objAcSupplier.EInvoiceRegSSTNumber
                        .EInvoiceRegTourismTaxRegNumber_Supplier = objAcSupplier.EInvoiceRegTourismTaxRegNumber
                        .EInvoiceAddressLine0_Supplier = objAcSupplier.EInvoiceAddressLine0
                        .EInvoiceAddressLine1_Supplier = objAcSupplier.EInvoiceAddressLine1
                        .EInvoiceAddressLine2_Supplier = objAcSupplier.EInvoiceAddressLine2
                        .EInvoiceAddressPostalZone_Supplier = objAcSupplier.EInvoiceAddressPostalZone
                        .EInvoiceAddressCityName_Supplier = objAcSupplier.EInvoiceAddressCityName
                        .AcEInvoiceAddressStateID_Supplier = objAcSupplier.AcEInvoiceAddressStateID
                        .AcEInvoiceAddressCountryID_Supplier = objAcSupplier.AcEInvoiceAddressCountryID
                        .EInvoiceRegContactNumber_Supplier = objAcSupplier.EInvoiceRegContactNumber
                    End If
                    ' The buyer side is always the company itself. EInvoiceSupplierIsMalaysian
                    ' also takes the company's flag, whichever supplier branch ran above.
                    .EInvoiceRegName_Buyer = objCompanySetting.EInvoiceRegName
                    .EInvoiceSupplierIsMalaysian = objCompanySetting.EInvoiceIsMalaysian
                    .EInvoiceRegTIN_Buyer = objCompanySetting.EInvoiceRegTIN
                    .EInvoiceRegNumber_Buyer = objCompanySetting.EInvoiceRegNumber
                    .EInvoiceBuyerIsMalaysian = objCompanySetting.EInvoiceIsMalaysian
                    .EInvoiceBuyerRegType = objCompanySetting.EInvoiceRegType
                    .EInvoiceBuyerRegNumber_NRIC = objCompanySetting.EInvoiceRegNumber_NRIC
                    .EInvoiceBuyerRegNumber_PASSPORT = objCompanySetting.EInvoiceRegNumber_PASSPORT
                    .EInvoiceBuyerRegNumber_BRN = objCompanySetting.EInvoiceRegNumber_BRN
                    .EInvoiceBuyerRegNumber_ARMY = objCompanySetting.EInvoiceRegNumber_ARMY
                    If Not String.IsNullOrEmpty(objCompanySetting.EInvoiceRegSSTNumber) Then
                        .EInvoiceRegSSTNumber_Buyer = objCompanySetting.EInvoiceRegSSTNumber
                    Else
                        .EInvoiceRegSSTNumber_Buyer = "NA"
                    End If
                    .EInvoiceRegEmail_Buyer = objCompanySetting.EInvoiceRegEmail
                    .EInvoiceAddressLine0_Buyer = objCompanySetting.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Buyer = objCompanySetting.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Buyer = objCompanySetting.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Buyer = objCompanySetting.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Buyer = objCompanySetting.EInvoiceAddressCityName
                    .AcEInvoiceAddressStateID_Buyer = objCompanySetting.AcEInvoiceAddressStateID
                    .AcEInvoiceAddressCountryID_Buyer = objCompanySetting.AcEInvoiceAddressCountryID
                    .EInvoiceRegContactNumber_Buyer = objCompanySetting.EInvoiceRegContactNumber
                    ' The e-invoice version is read from the API client passed in, not from the
                    ' company settings.
                    .EInvoiceVersion = objEInvoiceApiClient.EInvoiceVersion
                    ' The document type follows the same self-billed flag that chose the supplier
                    ' branch above.
                    If objAcSupplier.EInvoiceIsSelfBilledSupplier = "N" Then
                        .AcEInvoiceDocumentTypeID = "NA" ' NA for Self-Billed Invoice (Is Self-Billed Supplier = YES) ONLY
                    Else
                        .AcEInvoiceDocumentTypeID = "12" ' Self-Billed Credit Note
                    End If
                    ' The e-invoice number mirrors the master ID, so it relies on
                    ' AcSupCreditNoteMID having been set earlier in this block.
                    .EInvoiceDocumentNumber = .AcSupCreditNoteMID
                    ' The validation UUID of the original invoice is looked up by number,
                    ' including when the number is "NA".
                    .EInvoiceValidationUUID_Original = SmartIntegrationLib.GetSupplierInvoiceNumber_EInvoiceValidationUUID(TxtDocumentNumber_Orig, myDBConnection)
                    .EInvoiceCancelReason = String.Empty
                    .EInvoiceDate = txtDocumentDate
                    ' The date part comes from the document date and the time of day from the
                    ' clock when the record is built. For example, a note built at 14:05:09 gets
                    ' its document date at 14:05:09.
                    .EInvoiceDateTime = New Date(txtDocumentDate.Year, txtDocumentDate.Month, txtDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                    .EInvoiceIssuerDigitalSignature = String.Empty
                    .AcEInvoiceCurrencyID = objAcSupplier.AcCurrencyID
                    .EInvoiceCurrencyRate = objCurrencyRate
                    .AcEInvoiceBillingFrequencyID = String.Empty
                    .EInvoiceBillingPeriodStartDate = Nothing
                    .EInvoiceBillingPeriodEndDate = Nothing
                    ' The document-level tax type is fixed to "06", the same code each line gets
                    ' through txtTaxTypeCode_Document.
                    .AcEInvoiceItemTaxTypeID_Document = "06"
                    ' These e-invoice totals start at zero; the second With block overwrites most
                    ' of them with the line sums.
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
                    ' The shipping recipient is marked not applicable and billing is the same as
                    ' shipping. The recipient fields are blank apart from the defaults "Y" and
                    ' "BRN".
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
                    .EInvoiceCustomsFormReferenceNumber = String.Empty
                    .EInvoiceIncoterms = String.Empty
                    .EInvoiceFreeTradeAgreement = String.Empty
                    .EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                    .EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                    .EInvoiceAdditionalDiscountAmount = 0
                    .EInvoiceAdditionalFeeAmount = 0
                    .EInvoiceOtherChargesIsEnabled = "N"
                    .EInvoiceOtherChargesAmount = 0
                    .EInvoiceOtherChargesReason = String.Empty
                    ' The submission, get-submission and cancel fields all start blank or Nothing,
                    ' with every error flag set to "N".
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
                    ' Process tracking starts empty, with stamp 0 and no dates.
                    .EInvoiceProcessStamp = 0
                    .EInvoiceProcessName = String.Empty
                    .EInvoiceProcessBy = String.Empty
                    .EInvoiceProcessStartDate = Nothing
                    .EInvoiceProcessEndDate = Nothing
                    .EInvoiceProcessLog = String.Empty
                    .EInvoiceSEPSelfServiceUrl = String.Empty
                    ' The match fields stay empty when the original invoice number was not found.
                    ' Otherwise they point to the supplier invoice ID, looked up twice with the
                    ' same number, so both fields hold the same value.
                    If TxtDocumentNumber_Orig.ToString = "NA" Then
                        .EInvoiceMatchType = String.Empty
                        .EInvoiceMatchDocumentNo = String.Empty
                        .EInvoiceMatchReferenceNumber = String.Empty
                    Else
                        .EInvoiceMatchType = "Supplier Invoice"
                        .EInvoiceMatchDocumentNo = SmartIntegrationLib.GetAcSupInvoiceM_AcSupInvoiceMID(TxtDocumentNumber_Orig, myDBConnection)
                        .EInvoiceMatchReferenceNumber = SmartIntegrationLib.GetAcSupInvoiceM_AcSupInvoiceMID(TxtDocumentNumber_Orig, myDBConnection)
                    End If
                    .DocumentItemAdvanceCostAmount = 0.00
                    .DocumentItemLocalAdvanceCostAmount = 0.00
                    .AdvanceCostCalculationMethod = String.Empty
                End With

                ' Detail 
                Dim intItemNo As Integer = 0
                ' Every row of paramSupCreditNoteD becomes a line of the current note. The rows
                ' are not filtered by document number, so with several header rows each note
                ' receives the full detail set. intItemNo restarts at 0 for each header row, so
                ' lines are numbered from 1.
                For Each oRowD As DataRow In paramSupCreditNoteD.Rows
                    intItemNo += 1

                    ' ToString turns DBNull into an empty string, so missing stock, UOM or remark
                    ' cells give "" instead of failing.
                    Dim txtStockID As String = oRowD.Item("Stock ID").ToString
                    Dim txtUOM As String = oRowD.Item("UOM ID").ToString
                    Dim txtItemDesc As String = oRowD.Item("Item Remark 1").ToString

                    ' Quantity and unit price stay 0 when their cells are blank, which gives a
                    ' zero gross total for that line.
                    Dim decQuantity As Decimal = 0.0
                    Dim decCurrencyUnitPrice As Decimal = 0.0
                    Dim txtDiscountDetail As String = String.Empty

                    ' The discount is read here by implicit conversion and again below through
                    ' Convert.ToDecimal when its text is non-empty. Both reads take the same cell,
                    ' so a DBNull discount throws here before the later check is reached.
                    Dim decDiscount As Decimal = oRowD.Item("Discount")
                    Dim txtIsGSTInclusive As String = "N"
                    ' The classification text becomes the line's e-invoice item classification.
                    Dim txtClassificationCode As String = oRowD.Item("Classification").ToString
                    ' The same fixed tax type as the master's document-level type.
                    Dim txtTaxTypeCode_Document As String = "06"

                    ' Nothing in this method changes this value, so the branch below always gives
                    ' "N" and prices are treated as tax-exclusive.
                    Dim intPurchaseIsGSTInclusive As Integer = 0
                    Dim decItemTaxAmount As Decimal = 0.0

                    ' The empty-text checks keep the default 0 when a cell is blank or DBNull.
                    If Not String.IsNullOrEmpty(oRowD.Item("Quantity").ToString) Then
                        decQuantity = Convert.ToDecimal(oRowD.Item("Quantity"))
                    End If
                    If Not String.IsNullOrEmpty(oRowD.Item("Unit Price").ToString) Then
                        decCurrencyUnitPrice = Convert.ToDecimal(oRowD.Item("Unit Price"))
                    End If
                    If Not String.IsNullOrEmpty(oRowD.Item("Discount").ToString) Then
                        decDiscount = Convert.ToDecimal(oRowD.Item("Discount"))
                    End If
                    If intPurchaseIsGSTInclusive = 0 Then
                        txtIsGSTInclusive = "N"
                    Else
                        txtIsGSTInclusive = "Y"
                    End If
                    ' The tax amount is taken from the TaxAmt column as given; no rate is applied,
                    ' and ItemGSTPercent stays 0.
                    If Not String.IsNullOrEmpty(oRowD.Item("TaxAmt").ToString) Then
                        decItemTaxAmount = Convert.ToDecimal(oRowD.Item("TaxAmt"))
                    End If

                    Dim objAcSupCreditNoteD As New AcSupCreditNoteD
                    With objAcSupCreditNoteD
                        ' A new GUID is each line's key, while AcSupCreditNoteMID links the line
                        ' to its note.
                        .AcSupCreditNoteDID = Guid.NewGuid.ToString
                        .AcSupCreditNoteMID = objAcSupCreditNoteM.AcSupCreditNoteMID
                        ' ItemNo and ItemDisplaySeq both hold the line's 1-based position in the
                        ' detail table.
                        .ItemNo = intItemNo
                        .ItemDisplaySeq = intItemNo
                        .AcCompanyID = stracCompanyID
                        .AcStockID = txtStockID
                        .AcStockUOMID = txtUOM
                        .ItemUnitPrice = decCurrencyUnitPrice
                        .ItemQuantity = decQuantity
                        .ItemGrossTotal = decCurrencyUnitPrice * decQuantity
                        ' The discount type field holds the discount amount as text, formatted by
                        ' CStr in the current culture.
                        .ItemDiscountType = CStr(decDiscount).ToString
                        .ItemDiscountAmount = decDiscount
                        .ItemTaxInput = String.Empty
                        .ItemTaxAmount = decItemTaxAmount
                        ' Worked example: unit price 10.00 times quantity 3 gives a gross of
                        ' 30.00, and a 5.00 discount gives a total of 25.00. At rate 4.2 the local
                        ' gross is 126.00 and the local total is 105.00.
                        .ItemTotalPrice = .ItemGrossTotal - .ItemDiscountAmount
                        .ItemCurrencyRate = objCurrencyRate
                        ' Each local amount is the foreign amount times the row's currency rate,
                        ' with no rounding here.
                        .ItemLocalGrossTotal = .ItemGrossTotal * .ItemCurrencyRate
                        .ItemLocalDiscountAmount = .ItemDiscountAmount * .ItemCurrencyRate
                        .ItemLocalTaxAmount = .ItemTaxAmount * .ItemCurrencyRate
                        .ItemLocalTotalPrice = .ItemTotalPrice * .ItemCurrencyRate
                        .ItemRemark1 = txtItemDesc
                        .ItemRemark2 = String.Empty
                        .MatchIsActive = "N"
                        .MatchType = String.Empty
                        .MatchDocumentNo = String.Empty
                        .MatchItemNo = 0
                        .SupplierSKU = String.Empty
                        .CreateBy = strCreateBy
                        .CreateDate = dtCreateDate
                        .EditBy = strCreateBy
                        .EditDate = dtCreateDate
                        .Stamp = 0
                        ' The line location comes from the company settings, not from the header
                        ' row's "Location ID".
                        .AcLocationID = objCompanySetting.AcLocationID
                        .AcTaxID = String.Empty
                        .ItemIsGSTInclusive = txtIsGSTInclusive
                        .ItemIsCapitalGoods = "N"
                        .ItemGSTPercent = 0
                        ' Prices are tax-exclusive and the GST percent is 0, so the with-GST and
                        ' without-GST unit price, gross and discount fields all equal the plain
                        ' values. Only the total price differs, by the imported tax amount.
                        .ItemUnitPriceInput = .ItemUnitPrice
                        .ItemUnitPriceWithGST = .ItemUnitPrice
                        .ItemUnitPriceWithoutGST = .ItemUnitPrice
                        .ItemGrossTotalWithGST = .ItemGrossTotal
                        .ItemGrossTotalWithoutGST = .ItemGrossTotal
                        .ItemDiscountAmountWithGST = .ItemDiscountAmount
                        .ItemDiscountAmountWithoutGST = .ItemDiscountAmount
                        ' For example, a total of 25.00 plus tax of 1.50 gives 26.50 with tax and
                        ' 25.00 without; at rate 4.2 these become 111.30 and 105.00 locally.
                        .ItemTotalPriceWithGST = .ItemTotalPrice + decItemTaxAmount
                        .ItemTotalPriceWithoutGST = .ItemTotalPrice
                        .ItemGSTAmount = decItemTaxAmount
                        .ItemLocalGSTAmount = decItemTaxAmount * .ItemCurrencyRate
                        .ItemLocalGrossTotalWithGST = .ItemGrossTotalWithGST * .ItemCurrencyRate
                        .ItemLocalGrossTotalWithoutGST = .ItemGrossTotalWithoutGST * .ItemCurrencyRate
                        .ItemLocalDiscountAmountWithGST = .ItemDiscountAmountWithGST * .ItemCurrencyRate
                        .ItemLocalDiscountAmountWithoutGST = .ItemDiscountAmountWithoutGST * .ItemCurrencyRate
                        .ItemLocalTotalPriceWithGST = .ItemTotalPriceWithGST * .ItemCurrencyRate
                        .ItemLocalTotalPriceWithoutGST = .ItemTotalPriceWithoutGST * .ItemCurrencyRate
                        ' Item and tax accounts come from the company's sales and GST output
                        ' settings for every line.
                        .AccountNoItem = objCompanySetting.AccountNoSales
                        .AccountNoGST = objCompanySetting.AccountNoGSTOutputControl
                        .AcAccountDepartmentID = objCompanySetting.AcAccountDepartmentID
                        .AcAccountJobID = objCompanySetting.AcAccountJobID
                        .ItemGSTAdjustmentAmount = 0.0
                        .ItemGSTSystemAmount = 0.0
                        .ItemLocalGSTAdjustmentAmount = 0.0
                        .ItemLocalGSTSystemAmount = 0.0
                        .AccountNoDeferredGST = objCompanySetting.AccountNoDeferredGSTInput
                        .AcTariffID = String.Empty
                        .StockBarcode = String.Empty
                        .ItemRemark3 = String.Empty
                        .AcEInvoiceItemClassificationID = txtClassificationCode
                        ' EInvoice 
                        If .ItemRemark1.Length <= 300 Then
                            .EInvoiceItemDescription = .ItemRemark1
                        Else
                            .EInvoiceItemDescription = .ItemRemark1.Substring(0, 300)
                        End If
                        ' The e-invoice item amounts use the without-tax values, with tax rate 0
                        ' and the imported tax amount.
                        .EInvoiceItemUnitPrice = .ItemUnitPriceWithoutGST
                        .AcEInvoiceItemTaxTypeID = txtTaxTypeCode_Document
                        .EInvoiceItemTaxRate = .ItemGSTPercent
                        .EInvoiceItemTaxAmount = .ItemGSTAmount
                        .EInvoiceItemTaxExemptionDetails = String.Empty
                        .EInvoiceItemAmountExemptedFromTax = 0
                        .EInvoiceItemSubTotal = .ItemGrossTotalWithoutGST
                        .EInvoiceItemTotalExcludingTax = .ItemTotalPriceWithoutGST
                        .EInvoiceItemQuantity = .ItemQuantity
                        ' The measurement is capped at 5 characters, so "CARTON" becomes "CARTO".
                        If .AcStockUOMID.Length <= 5 Then
                            .EInvoiceItemMeasurement = .AcStockUOMID
                        Else
                            .EInvoiceItemMeasurement = .AcStockUOMID.Substring(0, 5)
                        End If
                        .EInvoiceItemDiscountRate = 0
                        ' The e-invoice discount carries the absolute amount, and its rate stays
                        ' 0.
                        .EInvoiceItemDiscountAmount = .ItemDiscountAmount
                        .EInvoiceItemFeeChargeRate = 0
                        .EInvoiceItemFeeChargeAmount = 0
                        .EInvoiceItemProductTariffCode = String.Empty
                        .AcEInvoiceItemOriginCountryID = String.Empty

                        .ItemAdvanceCostAmount = 0.00
                        .ItemLocalAdvanceCostAmount = 0.00
                    End With
                    ' Lines are added in detail-table order, which matches their ItemNo sequence.
                    objAcSupCreditNoteDS.Add(objAcSupCreditNoteD)

                Next

                ' Calculate Master 
                With objAcSupCreditNoteM
                    ' Second pass: the master totals are sums over the lines just built.
                    ' Enumerable.Sum returns 0 for an empty list, so with no detail rows every
                    ' summed total is 0.
                    .DocumentItemGrossTotal = objAcSupCreditNoteDS.Sum(Function(x) x.ItemGrossTotal)
                    .DocumentItemDiscountTotal = objAcSupCreditNoteDS.Sum(Function(x) x.ItemDiscountAmount)
                    .DocumentItemTaxTotal = objAcSupCreditNoteDS.Sum(Function(x) x.ItemTaxAmount)
                    .DocumentItemTotalPrice = objAcSupCreditNoteDS.Sum(Function(x) x.ItemTotalPrice)
                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0
                    ' The net amount sums line totals including tax, not DocumentItemTotalPrice.
                    ' The document discount and cent balance are 0, so the final amount equals it.
                    ' For example, lines of 25.00 and 40.00 with taxes 1.50 and 2.40 give a net of
                    ' 68.90.
                    .DocumentNetAmount = objAcSupCreditNoteDS.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentCentBalance = 0
                    .DocumentFinalAmount = .DocumentNetAmount
                    .DocumentLocalItemTaxTotal = objAcSupCreditNoteDS.Sum(Function(x) x.ItemLocalTaxAmount)
                    .DocumentLocalItemTotalPrice = objAcSupCreditNoteDS.Sum(Function(x) x.ItemLocalTotalPrice)
                    .DocumentLocalDiscountAmount = 0
                    ' The local net is the document net times the rate. Because every line uses
                    ' that same rate, it matches the sum of the lines' local totals with tax; in
                    ' the example, 68.90 at 4.2 gives 289.38.
                    .DocumentLocalNetAmount = .DocumentNetAmount * objCurrencyRate
                    .DocumentLocalCentBalance = 0
                    .DocumentLocalFinalAmount = .DocumentLocalNetAmount

                    ' These self-assignments keep the zeros set in the first block.
                    .DocumentItemAppliedAmount = .DocumentItemAppliedAmount
                    .DocumentUnappliedAmount = .DocumentUnappliedAmount

                    .DocumentItemGrossTotalWithGST = objAcSupCreditNoteDS.Sum(Function(x) x.ItemGrossTotalWithGST)
                    .DocumentItemGrossTotalWithoutGST = objAcSupCreditNoteDS.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                    .DocumentItemDiscountAmountWithGST = objAcSupCreditNoteDS.Sum(Function(x) x.ItemDiscountAmountWithGST)
                    .DocumentItemDiscountAmountWithoutGST = objAcSupCreditNoteDS.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                    .DocumentItemTotalPriceWithGST = objAcSupCreditNoteDS.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentItemTotalPriceWithoutGST = objAcSupCreditNoteDS.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                    .DocumentItemGSTAmount = objAcSupCreditNoteDS.Sum(Function(x) x.ItemGSTAmount)
                    .DocumentItemLocalGSTAmount = objAcSupCreditNoteDS.Sum(Function(x) x.ItemLocalGSTAmount)
                    .DocumentLocalItemGrossTotal = objAcSupCreditNoteDS.Sum(Function(x) x.ItemLocalGrossTotal)
                    .DocumentLocalItemGrossTotalWithGST = objAcSupCreditNoteDS.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                    .DocumentLocalItemGrossTotalWithoutGST = objAcSupCreditNoteDS.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                    .DocumentLocalItemDiscountTotalWithGST = objAcSupCreditNoteDS.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                    .DocumentLocalItemDiscountTotalWithoutGST = objAcSupCreditNoteDS.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)
                    .DocumentItemGSTAdjustmentAmount = objAcSupCreditNoteDS.Sum(Function(x) x.ItemGSTAdjustmentAmount)
                    .DocumentItemLocalGSTAdjustmentAmount = objAcSupCreditNoteDS.Sum(Function(x) x.ItemLocalGSTAdjustmentAmount)
                    .DocumentItemGSTSystemAmount = objAcSupCreditNoteDS.Sum(Function(x) x.ItemGSTSystemAmount)
                    .DocumentItemLocalGSTSystemAmount = objAcSupCreditNoteDS.Sum(Function(x) x.ItemLocalGSTSystemAmount)
                    .DocumentDiscountGSTPercent = 0.00
                    .DocumentDiscountGSTAmount = 0.00
                    .DocumentLocalDiscountGSTAmount = 0.00
                    .DocumentDiscountAmountWithGST = 0.00
                    .DocumentDiscountAmountWithoutGST = 0.00
                    .DocumentLocalDiscountAmountWithGST = 0.00
                    .DocumentLocalDiscountAmountWithoutGST = 0.00
                    .DocumentTotalGSTAmount = 0.00
                    .DocumentTotalLocalGSTAmount = 0.00
                    .DocumentItemCurrencyAppliedAmount = 0.00
                    .DocumentUnappliedCurrencyAmount = 0.00
                    .DocumentItemExchangeGainAmount = 0.00
                    .DocumentItemExchangeLossAmount = 0.00
                    .DocumentItemExchangeGainLossAmount = 0.00

                    .EInvoiceDocumentTaxAmountPerTaxType = 0
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    ' The tax exemption details become String.Empty here, replacing the Nothing
                    ' set in the first block.
                    .EInvoiceDocumentTaxExemptionDetails = String.Empty
                    .EInvoiceDocumentAmountExemptedFromTax = 0
                    ' The e-invoice totals reuse the document sums. With the example above, they
                    ' give 65.00 excluding tax, 3.90 tax, 68.90 including tax, and 68.90 payable
                    ' from DocumentFinalAmount. DocumentDiscountAmount is 0, so the total
                    ' excluding tax equals the net total without tax.
                    .EInvoiceTotalDiscountValue = .DocumentItemDiscountAmountWithoutGST
                    .EInvoiceTotalFeeChargeAmount = 0
                    .EInvoiceRoundingAmount = 0
                    .EInvoiceTotalTaxAmount = .DocumentItemGSTAmount
                    .EInvoiceTotalNetAmount = .DocumentItemTotalPriceWithoutGST
                    .EInvoiceTotalExcludingTax = .DocumentItemTotalPriceWithoutGST - .DocumentDiscountAmount
                    .EInvoiceTotalIncludingTax = .EInvoiceTotalExcludingTax + .DocumentItemGSTAmount
                    .EInvoiceTotalPayableAmount = .DocumentFinalAmount
                    ' Advance-cost amounts are 0 on every line, so these sums are 0.
                    .DocumentItemAdvanceCostAmount = objAcSupCreditNoteDS.Sum(Function(x) x.ItemAdvanceCostAmount)
                    .DocumentItemLocalAdvanceCostAmount = objAcSupCreditNoteDS.Sum(Function(x) x.ItemLocalAdvanceCostAmount)
                End With
                ' The outputs are replaced on each pass, so after the loop they hold the last
                ' header row's note.
                paramAcSupCreditNoteM = objAcSupCreditNoteM
                paramAcSupCreditNoteD = objAcSupCreditNoteDS

            Next
            ' Reached only when every header row was processed with no exception and no early
            ' exit.
            blResult = True

        Catch ex As Exception
            ' Any exception, such as a parse failure, a failed cast, a missing column or a lookup
            ' error, stops processing of the remaining rows. Its message is returned through
            ' paramError, and the outputs may already hold a note from an earlier header row.
            paramError = ex.Message
            blResult = False
        End Try

        ' Only success is returned here; the built note and its lines travel through the ByRef
        ' parameters.
        Return blResult

    End Function


End Class
