' Turns imported supplier debit note tables into an AcSupDebitNoteM header and a list of
' AcSupDebitNoteD lines ready for saving and e-invoice submission. DoCalculate walks each header
' row, parses and checks its fields, loads the AcSupplier record, fills every header column, then
' builds one detail object per detail row. Once all lines exist, it sums them back into the
' header's document, local-currency and e-invoice totals. The ByRef outputs are assigned at the
' end of each header pass. Failures set the instance flags or paramError and make the function
' return False.
Imports System.IO
Imports DevExpress.XtraSpreadsheet.Commands
Imports FlexCel.Report

Partial Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_SUP_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Returns True only when every header row is processed without an exception. On success the
    ''' built header and line list come back through the ByRef parameters. A zero currency rate sets
    ''' isHasError and ErrorMsg and returns early. Any other exception returns False with its
    ''' message in paramError. The paramEInvoiceApiClient argument is read only for its
    ''' EInvoiceVersion.
    ''' </summary>
    Private Function DoCalculate(ByVal paramSupDebitNoteM As DataTable, ByVal paramSupDebitNoteD As DataTable, ByRef paramAcSupDebitNoteM As SmartAcc.DynaMod.Models.AcSupDebitNoteM, ByRef paramAcSupDebitNoteD As List(Of SmartAcc.DynaMod.Models.AcSupDebitNoteD), ByVal paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' Starts False so that the early Exit Function on a zero currency rate, which skips the
        ' assignment at the end of the Try, still returns False.
        Dim r As Boolean = False

        ' Inside this block, the leading-dot members resolve against the header object's own With
        ' further down, so company settings are always read through paramCompanySetting by full
        ' name.
        With paramCompanySetting
            Try
                ' Both values are captured once, before the loop, so every header and line built
                ' in this call carries the same create and edit user and the same timestamp.
                Dim createUpdateBy As String = "SMART"
                Dim createUpdateDateTime As DateTime = Now
                ' Accepts a day and month of one or two digits with a four-digit year, day first.
                ' A two-digit year, a month-first value with a day above 12, or any other
                ' separator makes ParseExact throw, and the Catch turns that into paramError.
                Dim formats = New String() {"d/M/yyyy", "d/MM/yyyy", "dd/M/yyyy", "dd/MM/yyyy"}

                ' Each header row is processed completely, header fields, lines and totals, before
                ' the next row starts.
                For Each dr As DataRow In paramSupDebitNoteM.Rows
                    Dim companyID As String = Me.AcCompanyID
                    ' The document number becomes the header key. It is reused as the supplier
                    ' invoice number, the e-invoice document number and the parent key of every
                    ' line built below.
                    Dim supDebitNoteMID As String = dr("Document Number").ToString
                    ' The text is trimmed and parsed against the invariant culture with the
                    ' formats above. A DBNull cell gives an empty string, which also fails to
                    ' parse.
                    Dim supDebitDate As DateTime = DateTime.ParseExact(dr("Document Date").ToString.Trim(), formats, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AllowWhiteSpaces)
                    Dim locationID As String = dr("Location ID").ToString
                    Dim supplierID As String = dr("Supplier ID").ToString
                    ' Every imported note gets the fixed term code "CASH"; the import carries no
                    ' term column.
                    Dim acTermID As String = "CASH"
                    Dim documentReference As String = dr("Document Reference").ToString

                    Dim documentRemark As String = dr("Document Remark").ToString

                    ' The cell text is converted implicitly to Decimal. A blank or non-numeric
                    ' value throws, and the Catch reports it through paramError rather than
                    ' through ErrorMsg.
                    Dim currencyRate As Decimal = dr("Currency Rate").ToString
                    Dim einvoiceCustomFormNumber As String = String.Empty

                    ' The custom form column is optional. If the column is missing or the cell is
                    ' DBNull, the value stays empty and is written as-is to
                    ' EInvoiceCustomsFormReferenceNumber.
                    If paramSupDebitNoteM.Columns.Contains("EInvoiceRefNumberCustom") Then
                        If Not IsDBNull(dr("EInvoiceRefNumberCustom")) Then
                            einvoiceCustomFormNumber = dr("EInvoiceRefNumberCustom").ToString
                        End If
                    End If
                    ' A zero rate is rejected before any object is built, because every
                    ' local-currency amount below is the document amount times this rate and would
                    ' all come out as zero.
                    If currencyRate = 0 Then
                        Me.isHasError = True
                        Me.ErrorMsg = "Currency Rate cannot be 0. Import failed."
                        ' Leaves through the function's own exit, so r is still False. paramError
                        ' is left untouched and the ByRef outputs keep whatever an earlier header
                        ' row assigned.
                        Exit Function
                    End If

                    Dim supplierInvNo As String = supDebitNoteMID

                    ' An empty or DBNull cell, which ToString turns into an empty string, becomes
                    ' "NA". The same value is written to the header's AcSupInvoiceMID and to each
                    ' line's MatchDocumentNo.
                    Dim matchTransactionNo As String = dr("Match Document No").ToString
                    If String.IsNullOrEmpty(matchTransactionNo) Then
                        matchTransactionNo = "NA"
                    End If
                    'Find AcSupDebitNoteM
                    Dim dataAcSupDebitNoteM As New SmartAcc.DynaMod.Models.AcSupDebitNoteM
                    ' A fresh list for each header row, so lines from one header are never mixed
                    ' into another header's list.
                    Dim dataAcSupDebitNoteDList As New List(Of SmartAcc.DynaMod.Models.AcSupDebitNoteD)
                    Dim dataEInvoiceClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                    ' Loads the supplier by ID over the class connection. Its currency and
                    ' e-invoice registration fields feed the header below, so this load must come
                    ' before the With block.
                    Dim dataAcSupplier As New AcSupplier(supplierID, myConnection)
                    ' Totals are first set to zero here and then recomputed from the lines after
                    ' the detail loop. A new total field needs both an initial value here and a
                    ' sum further down.
                    With dataAcSupDebitNoteM
                        .AcSupDebitNoteMID = supDebitNoteMID
                        .AcSupplierID = supplierID
                        .AcLocationID = locationID
                        .DocumentDate = supDebitDate
                        .AcTermID = acTermID
                        .SupplierDONumber = String.Empty
                        .SupplierInvoiceNumber = supplierInvNo

                        .DocumentItemGrossTotal = 0
                        .DocumentItemDiscountTotal = 0
                        .DocumentItemTaxTotal = 0
                        .DocumentItemTotalPrice = 0
                        .DocumentDiscountType = String.Empty
                        .DocumentDiscountAmount = 0
                        .DocumentNetAmount = 0
                        .DocumentCentBalance = 0
                        .DocumentFinalAmount = 0

                        ' The currency always comes from the supplier master, while the rate comes
                        ' from the file. Both are copied again into AcEInvoiceCurrencyID and
                        ' EInvoiceCurrencyRate further down.
                        .AcCurrencyID = dataAcSupplier.AcCurrencyID
                        .CurrencyRate = currencyRate

                        .DocumentLocalItemTaxTotal = 0
                        .DocumentLocalItemTotalPrice = 0
                        .DocumentLocalDiscountAmount = 0
                        .DocumentLocalNetAmount = 0
                        .DocumentLocalCentBalance = 0
                        .DocumentLocalFinalAmount = 0

                        .AcSupInvoiceMID = matchTransactionNo
                        .DocumentReason = String.Empty
                        .RefDocumentNo = documentReference
                        .DocumentRemark = documentRemark
                        .ExtraRemark1 = String.Empty
                        .ExtraRemark2 = String.Empty
                        .ExtraRemark3 = String.Empty
                        .ExtraRemark4 = String.Empty
                        .DocumentNote = String.Empty

                        .IsCancel = "N"
                        .CreateBy = createUpdateBy
                        .CreateDate = createUpdateDateTime
                        .EditBy = createUpdateBy
                        .EditDate = createUpdateDateTime
                        .Stamp = 0

                        .ImportDeclarationNumber = String.Empty

                        .AcCompanyID = companyID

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

                        ' Posting accounts, department and job are taken from the company settings
                        ' rather than the import file, and the same department and job are
                        ' repeated on each line.
                        .AccountNoTrade = paramCompanySetting.AccountNoTradeCreditorControl
                        .AcAccountDepartmentID = paramCompanySetting.AcAccountDepartmentID
                        .AcAccountJobID = paramCompanySetting.AcAccountJobID
                        .AccountNoDiscount = paramCompanySetting.AccountNoSalesDiscount
                        .AccountNoTax = paramCompanySetting.AccountNoSalesTax

                        .IsDeferredGST = "N"
                        .GSTDocumentDate = supDebitDate
                        .DocumentItemGSTAdjustmentAmount = 0
                        .DocumentItemLocalGSTAdjustmentAmount = 0
                        .DocumentItemGSTSystemAmount = 0
                        .DocumentItemLocalGSTSystemAmount = 0
                        .AcPurchaseGroupMID = "SYSTEM"
                        .SSTExemptionCertNumber = String.Empty

                        .IsEnableSVT = "N"
                        .IsEnableSLT = "N"
                        ' Whether the e-invoice flag is "Y" depends on the company setting's check
                        ' against this note's document date, not against today's date.
                        If paramCompanySetting.IsEInvoiceMYSEffective(supDebitDate) Then
                            .IsEnableEInvoiceMYS = "Y"
                        Else
                            .IsEnableEInvoiceMYS = "N"
                        End If

                        ' A new note starts with flow "Ready to Submit" and empty statuses. The
                        ' submission, response and cancellation fields further down are likewise
                        ' reset to empty strings, Nothing, zero or "N".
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

                        'supplier
                        If dataAcSupplier.EInvoiceIsSelfBilledSupplier = "N" Then
                            .EInvoiceRegName_Supplier = paramCompanySetting.EInvoiceRegName
                            .EInvoiceRegTIN_Supplier = paramCompanySetting.EInvoiceRegTIN
                            .EInvoiceRegNumber_Supplier = paramCompanySetting.EInvoiceRegNumber
                            ' v4.5
                            .EInvoiceSupplierRegType = paramCompanySetting.EInvoiceRegType
                            .EInvoiceSupplierRegNumber_NRIC = paramCompanySetting.EInvoiceRegNumber_NRIC
                            .EInvoiceSupplierRegNumber_PASSPORT = paramCompanySetting.EInvoiceRegNumber_PASSPORT
                            .EInvoiceSupplierRegNumber_BRN = paramCompanySetting.EInvoiceRegNumber_BRN
                            .EInvoiceSupplierRegNumber_ARMY = paramCompanySetting.EInvoiceRegNumber_ARMY
                            .EInvoiceRegEmail_Supplier = paramCompanySetting.EInvoiceRegEmail
                            .AcEInvoiceSupplierMSICID_Supplier = paramCompanySetting.AcEInvoiceSupplierMSICID
                            .EInvoiceRegBusinessActivityDescription_Supplier = paramCompanySetting.EInvoiceRegBusinessActivityDescription
                            ' v3.6 rule validation
                            If String.IsNullOrEmpty(paramCompanySetting.EInvoiceRegSSTNumber) = False Then
                                .EInvoiceRegSSTNumber_Supplier = paramCompanySetting.EInvoiceRegSSTNumber
                            Else
                                .EInvoiceRegSSTNumber_Supplier = "NA"
                            End If
                            ' v3.6 rule validation
                            If String.IsNullOrEmpty(paramCompanySetting.EInvoiceRegTourismTaxRegNumber) = False Then
                                .EInvoiceRegTourismTaxRegNumber_Supplier = paramCompanySetting.EInvoiceRegTourismTaxRegNumber
                            Else
                                .EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                            End If
                            .EInvoiceAddressLine0_Supplier = paramCompanySetting.EInvoiceAddressLine0
                            .EInvoiceAddressLine1_Supplier = paramCompanySetting.EInvoiceAddressLine1
                            .EInvoiceAddressLine2_Supplier = paramCompanySetting.EInvoiceAddressLine2
                            .EInvoiceAddressPostalZone_Supplier = paramCompanySetting.EInvoiceAddressPostalZone
                            .EInvoiceAddressCityName_Supplier = paramCompanySetting.EInvoiceAddressCityName
                            .AcEInvoiceAddressStateID_Supplier = paramCompanySetting.AcEInvoiceAddressStateID
                            .AcEInvoiceAddressCountryID_Supplier = paramCompanySetting.AcEInvoiceAddressCountryID
                            .EInvoiceRegContactNumber_Supplier = paramCompanySetting.EInvoiceRegContactNumber
                        Else
                            ' v3.0
                            .EInvoiceRegName_Supplier = dataAcSupplier.EInvoiceRegName
                            .EInvoiceRegTIN_Supplier = dataAcSupplier.EInvoiceRegTIN
                            .EInvoiceRegNumber_Supplier = dataAcSupplier.EInvoiceRegNumber
                            ' v4.5
                            .EInvoiceSupplierRegType = dataAcSupplier.EInvoiceRegType
                            .EInvoiceSupplierRegNumber_NRIC = dataAcSupplier.EInvoiceRegNumber_NRIC
                            .EInvoiceSupplierRegNumber_PASSPORT = dataAcSupplier.EInvoiceRegNumber_PASSPORT
                            .EInvoiceSupplierRegNumber_BRN = dataAcSupplier.EInvoiceRegNumber_BRN
                            .EInvoiceSupplierRegNumber_ARMY = dataAcSupplier.EInvoiceRegNumber_ARMY
                            .EInvoiceRegEmail_Supplier = dataAcSupplier.EInvoiceRegEmail
                            .AcEInvoiceSupplierMSICID_Supplier = dataAcSupplier.AcEInvoiceSupplierMSICID
                            .EInvoiceRegBusinessActivityDescription_Supplier = dataAcSupplier.EInvoiceRegBusinessActivityDescription
                            .EInvoiceRegSSTNumber_Supplier = dataAcSupplier.EInvoiceRegSSTNumber
                            .EInvoiceRegTourismTaxRegNumber_Supplier = dataAcSupplier.EInvoiceRegTourismTaxRegNumber
                            .EInvoiceAddressLine0_Supplier = dataAcSupplier.EInvoiceAddressLine0
                            .EInvoiceAddressLine1_Supplier = dataAcSupplier.EInvoiceAddressLine1
                            .EInvoiceAddressLine2_Supplier = dataAcSupplier.EInvoiceAddressLine2
                            ' v3.9
                            .EInvoiceAddressPostalZone_Supplier = dataAcSupplier.EInvoiceAddressPostalZone
                            .EInvoiceAddressCityName_Supplier = dataAcSupplier.EInvoiceAddressCityName
                            .AcEInvoiceAddressStateID_Supplier = dataAcSupplier.AcEInvoiceAddressStateID
                            .AcEInvoiceAddressCountryID_Supplier = dataAcSupplier.AcEInvoiceAddressCountryID
                            .EInvoiceRegContactNumber_Supplier = dataAcSupplier.EInvoiceRegContactNumber
                        End If

                        'buyer 
                        .EInvoiceRegTIN_Buyer = paramCompanySetting.EInvoiceRegTIN
                        .EInvoiceRegNumber_Buyer = paramCompanySetting.EInvoiceRegNumber
                        .EInvoiceBuyerIsMalaysian = paramCompanySetting.EInvoiceIsMalaysian
                        ' v4.4
                        .EInvoiceBuyerRegType = paramCompanySetting.EInvoiceRegType
                        .EInvoiceBuyerRegNumber_NRIC = paramCompanySetting.EInvoiceRegNumber_NRIC
                        .EInvoiceBuyerRegNumber_PASSPORT = paramCompanySetting.EInvoiceRegNumber_PASSPORT
                        .EInvoiceBuyerRegNumber_BRN = paramCompanySetting.EInvoiceRegNumber_BRN
                        .EInvoiceBuyerRegNumber_ARMY = paramCompanySetting.EInvoiceRegNumber_ARMY
                        ' v3.6 rule validation
                        If String.IsNullOrEmpty(paramCompanySetting.EInvoiceRegSSTNumber) = False Then
                            .EInvoiceRegSSTNumber_Buyer = paramCompanySetting.EInvoiceRegSSTNumber
                        Else
                            .EInvoiceRegSSTNumber_Buyer = "NA"
                        End If
                        'v3.9
                        .EInvoiceRegEmail_Buyer = paramCompanySetting.EInvoiceRegEmail
                        .EInvoiceAddressLine0_Buyer = paramCompanySetting.EInvoiceAddressLine0
                        .EInvoiceAddressLine1_Buyer = paramCompanySetting.EInvoiceAddressLine1
                        .EInvoiceAddressLine2_Buyer = paramCompanySetting.EInvoiceAddressLine2
                        .EInvoiceAddressPostalZone_Buyer = paramCompanySetting.EInvoiceAddressPostalZone
                        .EInvoiceAddressCityName_Buyer = paramCompanySetting.EInvoiceAddressCityName
                        .AcEInvoiceAddressStateID_Buyer = paramCompanySetting.AcEInvoiceAddressStateID
                        .AcEInvoiceAddressCountryID_Buyer = paramCompanySetting.AcEInvoiceAddressCountryID
                        .EInvoiceRegContactNumber_Buyer = paramCompanySetting.EInvoiceRegContactNumber

                        ' This is the only member read from the e-invoice client. The client
                        ' itself is not used to send anything in this method.
                        .EInvoiceVersion = dataEInvoiceClient.EInvoiceVersion

                        ' Uses the same self-billed flag as the supplier block above, so the
                        ' document type and the source of the supplier party always agree.
                        If dataAcSupplier.EInvoiceIsSelfBilledSupplier = "N" Then
                            ' v4.3 if supplier is self billed supplier 
                            ' mandatory to be 13
                            ' if is not self billed supplier 
                            ' mandatory to be NA
                            .AcEInvoiceDocumentTypeID = "NA"
                        Else
                            .AcEInvoiceDocumentTypeID = "13"
                        End If
                        ' Copies the header ID that was assigned at the top of this With, so it
                        ' must stay below that assignment.
                        .EInvoiceDocumentNumber = .AcSupDebitNoteMID
                        .EInvoiceValidationUUID_Original = String.Empty
                        .EInvoiceCancelReason = String.Empty
                        ' EInvoiceDate is today's date, not the document date. The timestamp below
                        ' combines that date with the current hour, minute and second read from
                        ' the clock.
                        .EInvoiceDate = Date.Now.Date
                        .EInvoicedatetime = New DateTime(.EInvoiceDate.Value.Year, .EInvoiceDate.Value.Month, .EInvoiceDate.Value.Day, Now.Hour, Now.Minute, Now.Second)
                        .EInvoiceIssuerDigitalSignature = String.Empty
                        .AcEInvoiceCurrencyID = dataAcSupplier.AcCurrencyID
                        .EInvoiceCurrencyRate = currencyRate
                        .AcEInvoiceBillingFrequencyID = String.Empty
                        .EInvoiceBillingPeriodStartDate = Nothing
                        .EInvoiceBillingPeriodEndDate = Nothing
                        ' v4.3 even before version 4.3 this id should be 06
                        .AcEInvoiceItemTaxTypeID_Document = "06"
                        ' These e-invoice totals are placeholders. The final values are written
                        ' after the line loop, from the summed line amounts.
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
                        .EInvoicePrePaymentdatetime = Nothing
                        .EInvoicePrePaymentReferenceNumber = Nothing
                        .EInvoiceBillReferenceNumber = Nothing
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
                        ' v4.4
                        .EInvoiceShippingRecipientRegType = "BRN"
                        .EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                        .EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                        .EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                        .EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                        ' Holds the optional custom form number read earlier, or an empty string
                        ' when the column or the value is missing.
                        .EInvoiceCustomsFormReferenceNumber = einvoiceCustomFormNumber
                        .EInvoiceIncoterms = String.Empty
                        .EInvoiceFreeTradeAgreement = String.Empty
                        .EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                        .EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                        .EInvoiceAdditionalDiscountAmount = 0
                        .EInvoiceAdditionalFeeAmount = 0
                        .EInvoiceOtherChargesIsEnabled = "N"
                        .EInvoiceOtherChargesAmount = 0
                        .EInvoiceOtherChargesReason = String.Empty
                        .EInvoiceSubmissionUUID = String.Empty
                        .EInvoiceValidationUUID = String.Empty
                        .EInvoiceValidationdatetime = Nothing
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
                        .EInvoiceGetSubmissionOutputdatetimeReceived = Nothing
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
                        .EInvoiceGetSubmissionOutputDocumentdatetimeIssued = Nothing
                        .EInvoiceGetSubmissionOutputDocumentdatetimeReceived = Nothing
                        .EInvoiceGetSubmissionOutputDocumentdatetimeValidated = Nothing
                        .EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                        .EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                        .EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                        .EInvoiceGetSubmissionOutputDocumentTotal = 0
                        .EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                        .EInvoiceGetSubmissionOutputCanceldatetime = Nothing
                        .EInvoiceGetSubmissionOutputRejectRequestdatetime = Nothing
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
                        .DocumentItemAdvanceCostAmount = 0
                        .DocumentItemLocalAdvanceCostAmount = 0
                        .AdvanceCostCalculationMethod = String.Empty
                        ' Line numbering restarts at 1 for each header. The same number is used
                        ' for both ItemNo and ItemDisplaySeq, in the order of the detail table
                        ' rows.
                        Dim itemNo As Integer = 0
                        'find AcSupDebitNoteD
                        For Each drGrid As DataRow In paramSupDebitNoteD.Rows
                            itemNo += 1

                            ' The stock code "00" is stored as an empty stock ID. Any other value,
                            ' including an empty cell, is kept as it is.
                            Dim acStockID As String = If(drGrid("Stock ID").ToString = "00", String.Empty, drGrid("Stock ID").ToString)
                            Dim uomID As String = drGrid("UOM ID").ToString
                            Dim itemRemark1 As String = drGrid("Item Remark 1").ToString
                            Dim itemBalQty As Decimal = 0
                            Dim itemUnitPrice As Decimal = 0
                            Dim itemDiscountRate As Decimal = 0
                            Dim itemTaxType As String = String.Empty
                            Dim itemDiscountAmt As Decimal = 0
                            Dim itemGSTInclusive As String = "N"
                            Dim itemClassificationNumber As String = drGrid("Classification").ToString
                            ' Every line gets tax type "06". This matches the document-level tax
                            ' type set on the header.
                            Dim itemTaxTypeCode As String = "06"

                            Dim itemTotalQuentity As Integer = 0
                            Dim itemTaxAmount As Decimal = 0
                            Dim itemAmountText As String = drGrid("Amount").ToString
                            Dim itemAmount As Decimal = 0

                            ' Each numeric column is converted only when its text is non-empty, so
                            ' a blank or DBNull cell leaves the default of zero. Text that is not
                            ' a number makes Convert.ToDecimal throw, and the Catch reports it.
                            If Not String.IsNullOrEmpty(drGrid("Quantity").ToString) Then
                                itemBalQty = Convert.ToDecimal(drGrid("Quantity"))
                            End If
                            If Not String.IsNullOrEmpty(drGrid("Unit Price").ToString) Then
                                itemUnitPrice = Convert.ToDecimal(drGrid("Unit Price"))
                            End If

                            If Not String.IsNullOrEmpty(drGrid("Discount").ToString) Then
                                itemDiscountAmt = Convert.ToDecimal(drGrid("Discount"))
                            End If
                            If itemTotalQuentity = 0 Then
                                itemGSTInclusive = "N"
                            Else
                                itemGSTInclusive = "Y"
                            End If

                            If Not String.IsNullOrEmpty(drGrid("TaxAmt").ToString) Then
                                itemTaxAmount = Convert.ToDecimal(drGrid("TaxAmt"))
                            End If

                            If Not String.IsNullOrEmpty(drGrid("Amount").ToString) Then
                                itemAmount = Convert.ToDecimal(drGrid("Amount"))
                            End If
                            Dim dataAcSupDebitNoteD As New SmartAcc.DynaMod.Models.AcSupDebitNoteD
                            With dataAcSupDebitNoteD
                                ' Each line gets a new GUID as its key, so importing the same file
                                ' again produces different line IDs.
                                .AcSupDebitNoteDID = Guid.NewGuid().ToString
                                .AcSupDebitNoteMID = dataAcSupDebitNoteM.AcSupDebitNoteMID
                                .ItemNo = itemNo
                                .ItemDisplaySeq = itemNo
                                .AcCompanyID = companyID
                                .AcStockID = acStockID
                                .AcStockUOMID = uomID
                                .ItemUnitPrice = itemUnitPrice
                                .ItemQuantity = itemBalQty
                                ' Both the gross total and the total price come from the Amount
                                ' column rounded to two places away from zero. For example, 10.125
                                ' becomes 10.13 and -10.125 becomes -10.13. Quantity and Unit
                                ' Price are stored on the line but do not enter these totals.
                                .ItemGrossTotal = Math.Round(itemAmount, 2, MidpointRounding.AwayFromZero)
                                .ItemDiscountType = CStr(itemDiscountAmt).ToString
                                .ItemDiscountAmount = itemDiscountAmt

                                .ItemTaxInput = String.Empty
                                .ItemTaxAmount = itemTaxAmount
                                .ItemTotalPrice = Math.Round(itemAmount, 2, MidpointRounding.AwayFromZero)

                                .ItemCurrencyRate = currencyRate
                                ' Each local amount is its own document-currency amount times the
                                ' rate, rounded separately to two places. For example, a gross of
                                ' 100.00 at rate 4.4567 gives 445.67, and a tax of 6.00 gives
                                ' 26.7402, stored as 26.74.
                                .ItemLocalGrossTotal = Math.Round(.ItemGrossTotal * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                                .ItemLocalDiscountAmount = Math.Round(.ItemDiscountAmount * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                                .ItemLocalTaxAmount = Math.Round(.ItemTaxAmount * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                                .ItemLocalTotalPrice = Math.Round(.ItemTotalPrice * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)

                                .ItemRemark1 = itemRemark1
                                .ItemRemark2 = String.Empty
                                .MatchIsActive = "N"
                                .MatchType = String.Empty
                                ' Every line carries the header's match document number, which is
                                ' "NA" when the file left it empty.
                                .MatchDocumentNo = matchTransactionNo
                                .MatchItemNo = 0
                                .SupplierSKU = String.Empty
                                .CreateBy = createUpdateBy
                                .CreateDate = createUpdateDateTime
                                .EditBy = createUpdateBy
                                .EditDate = createUpdateDateTime
                                .Stamp = 0

                                ' The line location comes from the company settings, not from the
                                ' header row's Location ID.
                                .AcLocationID = paramCompanySetting.AcLocationID
                                .AcTaxID = String.Empty

                                .ItemIsGSTInclusive = itemGSTInclusive
                                .ItemIsCapitalGoods = "N"
                                ' v3.8 If GST is unregistered, then mandatory to be 0
                                .ItemGSTPercent = 0
                                ' With the GST percent at zero, the input, with-GST and
                                ' without-GST unit prices all equal the plain unit price.
                                .ItemUnitPriceInput = .ItemUnitPrice
                                ' If GST is unregistered, and item is GST exclusive 
                                .ItemUnitPriceWithGST = .ItemUnitPrice
                                .ItemUnitPriceWithoutGST = .ItemUnitPrice

                                ' v3.8 If GST is unregistered, and item is GST exclusive 
                                .ItemGrossTotalWithGST = .ItemGrossTotal
                                .ItemGrossTotalWithoutGST = .ItemGrossTotal

                                .ItemDiscountAmountWithGST = .ItemDiscountAmount
                                .ItemDiscountAmountWithoutGST = .ItemDiscountAmount

                                ' v3.8 If GST is unregistered, and item is GST exclusive 
                                .ItemTotalPriceWithGST = Math.Round(.ItemTotalPrice + itemTaxAmount, 2, MidpointRounding.AwayFromZero)
                                .ItemTotalPriceWithoutGST = .ItemTotalPrice

                                'delete line below if need to activate the gst
                                .ItemGSTAmount = itemTaxAmount
                                ' reupdate the final
                                .ItemLocalGSTAmount = Math.Round(itemTaxAmount * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)

                                ' Each local variant is rounded on its own from its
                                ' document-currency variant. A local figure is therefore never
                                ' derived from another local figure.
                                .ItemLocalGrossTotalWithGST = Math.Round(.ItemGrossTotalWithGST * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                                .ItemLocalGrossTotalWithoutGST = Math.Round(.ItemGrossTotalWithoutGST * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                                .ItemLocalDiscountAmountWithGST = Math.Round(.ItemDiscountAmountWithGST * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                                .ItemLocalDiscountAmountWithoutGST = Math.Round(.ItemDiscountAmountWithoutGST * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                                .ItemLocalTotalPriceWithGST = Math.Round(.ItemTotalPriceWithGST * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                                .ItemLocalTotalPriceWithoutGST = Math.Round(.ItemTotalPriceWithoutGST * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)

                                ' The posting accounts for this line are copied from the company
                                ' settings, in the same way as on the header.
                                .AccountNoItem = paramCompanySetting.AccountNoSales
                                .AccountNoGST = paramCompanySetting.AccountNoGSTOutputControl
                                .AcAccountDepartmentID = paramCompanySetting.AcAccountDepartmentID
                                .AcAccountJobID = paramCompanySetting.AcAccountJobID
                                .AccountNoDeferredGST = paramCompanySetting.AccountNoDeferredGSTInput
                                .ItemGSTAdjustmentAmount = 0
                                .ItemGSTSystemAmount = 0
                                .ItemLocalGSTAdjustmentAmount = 0
                                .ItemLocalGSTSystemAmount = 0
                                .AcTariffID = String.Empty
                                .StockBarcode = String.Empty
                                .ItemRemark3 = String.Empty

                                .AcEInvoiceItemClassificationID = itemClassificationNumber
                                ' The e-invoice description is the first 300 characters of Item
                                ' Remark 1. A 350-character remark is cut to its first 300
                                ' characters. ItemRemark1 comes from ToString, so it is never
                                ' Nothing here.
                                If .ItemRemark1.Length <= 300 Then
                                    .EInvoiceItemDescription = .ItemRemark1
                                Else
                                    .EInvoiceItemDescription = .ItemRemark1.Substring(0, 300)
                                End If
                                .EInvoiceItemUnitPrice = .ItemUnitPriceWithoutGST
                                ' The line reports tax type "06" with a rate equal to
                                ' ItemGSTPercent, which is zero, while the tax amount carries the
                                ' file's TaxAmt.
                                .AcEInvoiceItemTaxTypeID = itemTaxTypeCode
                                .EInvoiceItemTaxRate = .ItemGSTPercent
                                .EInvoiceItemTaxAmount = .ItemGSTAmount
                                .EInvoiceItemTaxExemptionDetails = String.Empty
                                .EInvoiceItemAmountExemptedFromTax = 0
                                ' The e-invoice subtotal and the total excluding tax are the
                                ' without-GST gross and total. With the values above, both equal
                                ' the rounded Amount.
                                .EInvoiceItemSubTotal = .ItemGrossTotalWithoutGST
                                .EInvoiceItemTotalExcludingTax = .ItemTotalPriceWithoutGST
                                .EInvoiceItemQuantity = .ItemQuantity
                                ' The measurement is the UOM ID cut to at most five characters.
                                ' For example, a seven-character ID keeps only its first five
                                ' characters.
                                If .AcStockUOMID.Length <= 5 Then
                                    .EInvoiceItemMeasurement = .AcStockUOMID
                                Else
                                    .EInvoiceItemMeasurement = .AcStockUOMID.Substring(0, 5)
                                End If
                                .EInvoiceItemDiscountRate = 0
                                .EInvoiceItemDiscountAmount = .ItemDiscountAmount
                                .EInvoiceItemFeeChargeRate = 0
                                .EInvoiceItemFeeChargeAmount = 0
                                .EInvoiceItemProductTariffCode = String.Empty
                                .AcEInvoiceItemOriginCountryID = String.Empty

                                ' v4.2 Item Advance Cost
                                .ItemAdvanceCostAmount = 0
                                .ItemLocalAdvanceCostAmount = 0
                            End With
                            ' Only lines added here are summed into the header below, so lines
                            ' must be fully built before they are added.
                            dataAcSupDebitNoteDList.Add(dataAcSupDebitNoteD)
                        Next

                        ' The header totals are sums over the finished lines. With an empty detail
                        ' table, every sum is zero.
                        .DocumentItemGrossTotal = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemGrossTotal)
                        .DocumentItemDiscountTotal = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemDiscountAmount)
                        .DocumentItemTaxTotal = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemTaxAmount)
                        .DocumentItemTotalPrice = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemTotalPrice)

                        'Calculate Header Stage 4: Calculate Document Discount 
                        .DocumentDiscountType = String.Empty
                        ' No document-level discount is applied, so the discount subtracted in the
                        ' e-invoice total excluding tax below is always zero.
                        .DocumentDiscountAmount = 0

                        'Calculate Header Stage 5: Calculate Document Final Amount 
                        .DocumentNetAmount = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemTotalPriceWithGST)
                        .DocumentCentBalance = 0
                        .DocumentFinalAmount = .DocumentNetAmount

                        'Calculate Header Stage 6: Calculate Local Document Total 
                        .DocumentLocalItemTaxTotal = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemLocalTaxAmount)
                        .DocumentLocalItemTotalPrice = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemLocalTotalPrice)

                        'Calculate Header Stage 7: Calculate Local Document Final Amount 
                        .DocumentLocalDiscountAmount = 0
                        ' The local net amount sums the rounded local line values instead of
                        ' converting the document net amount. For example, two lines of 0.01 at
                        ' rate 0.5 each round 0.005 up to 0.01, giving a total of 0.02, while 0.02
                        ' times 0.5 would give 0.01.
                        .DocumentLocalNetAmount = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                        .DocumentLocalCentBalance = 0
                        .DocumentLocalFinalAmount = .DocumentLocalNetAmount
                        .DocumentItemGrossTotalWithGST = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemGrossTotalWithGST)
                        .DocumentItemGrossTotalWithoutGST = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                        .DocumentItemDiscountAmountWithGST = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemDiscountAmountWithGST)
                        .DocumentItemDiscountAmountWithoutGST = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                        .DocumentItemTotalPriceWithGST = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemTotalPriceWithGST)
                        .DocumentItemTotalPriceWithoutGST = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                        .DocumentItemGSTAmount = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemGSTAmount)
                        .DocumentItemLocalGSTAmount = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemLocalGSTAmount)

                        .DocumentLocalItemGrossTotal = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemLocalGrossTotal)
                        .DocumentLocalItemGrossTotalWithGST = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                        .DocumentLocalItemGrossTotalWithoutGST = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                        .DocumentLocalItemDiscountTotalWithGST = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                        .DocumentLocalItemDiscountTotalWithoutGST = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)
                        ' These adjustment and system GST sums, like the advance-cost sums below,
                        ' add up line values that were set to zero, so they come out as zero.
                        .DocumentItemGSTAdjustmentAmount = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemGSTAdjustmentAmount)
                        .DocumentItemLocalGSTAdjustmentAmount = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemLocalGSTAdjustmentAmount)
                        .DocumentItemGSTSystemAmount = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemGSTSystemAmount)
                        .DocumentItemLocalGSTSystemAmount = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemLocalGSTSystemAmount)
                        .SSTExemptionCertNumber = String.Empty
                        .EInvoiceDocumentTaxAmountPerTaxType = 0
                        .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                        .EInvoiceDocumentTaxExemptionDetails = String.Empty
                        .EInvoiceDocumentAmountExemptedFromTax = 0
                        ' The e-invoice discount total is the summed line discounts in document
                        ' currency, as are the other e-invoice totals.
                        .EInvoiceTotalDiscountValue = .DocumentItemDiscountAmountWithoutGST
                        .EInvoiceTotalFeeChargeAmount = 0
                        .EInvoiceRoundingAmount = 0
                        ' The e-invoice totals follow from the sums above. For example, a
                        ' without-GST total of 150.00 with GST of 9.00 gives 150.00 excluding tax,
                        ' 159.00 including tax, and a payable amount of 159.00, equal to the final
                        ' amount.
                        .EInvoiceTotalTaxAmount = .DocumentItemGSTAmount
                        .EInvoiceTotalNetAmount = .DocumentItemTotalPriceWithoutGST
                        .EInvoiceTotalExcludingTax = .DocumentItemTotalPriceWithoutGST - .DocumentDiscountAmount
                        .EInvoiceTotalIncludingTax = .EInvoiceTotalExcludingTax + .DocumentItemGSTAmount
                        .EInvoiceTotalPayableAmount = .DocumentFinalAmount

                        ' v4.2 Advance Cost
                        .DocumentItemAdvanceCostAmount = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemAdvanceCostAmount)
                        .DocumentItemLocalAdvanceCostAmount = dataAcSupDebitNoteDList.Sum(Function(x) x.ItemLocalAdvanceCostAmount)
                    End With
                    ' The outputs are replaced at the end of each header pass, so after the loop
                    ' they hold the objects built for the last header row.
                    paramAcSupDebitNoteM = dataAcSupDebitNoteM
                    paramAcSupDebitNoteD = dataAcSupDebitNoteDList
                Next
                ' Reached only when every header row, and every detail row for each header,
                ' completed without an exception.
                r = True
            Catch ex As Exception
                ' Any exception from parsing, converting or loading the supplier ends processing.
                ' Only its message is kept, and isHasError and ErrorMsg are not set on this path.
                paramError = ex.Message
                r = False
            End Try

            ' Returning inside the With block is fine, because the block holds no resource that
            ' needs to be released.
            Return r
        End With
    End Function
End Class
