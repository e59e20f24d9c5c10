Imports ValbeRo.EldeNix.DynaMod.Models
Imports DevExpress.XtraEditors
''' <summary>
''' Integration task that imports cash sales from spreadsheet files: sheet 1 holds headers, sheet 2
''' items and sheet 3 payments, all joined on DocumentNo. Each file is checked, each new document is
''' calculated, saved and posted, and the file is moved to Processed or Error.
''' </summary>
Public Class SmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_SHOPIFY
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Replaced on every run in DoSyncData and passed to SmartCompanySystemSetting and AcCustomer.
    ''' </summary>
    Dim myConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Filled by DoInit_ExpectedColumnList and read by IsValidExcelColumns against sheet 1.
    ''' </summary>
    Dim FExpectedColumnList As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Adds nothing of its own and passes the trigger method straight to the base class. The import
    ''' work for this task lives in the DoSyncData override further down, so changes to how files
    ''' are read, checked, built, saved or posted belong there rather than here.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub
    Public Sub New()
        MyBase.New()

        ' The task identity is fixed when the object is created, before any run starts. Whatever
        ' triggers a run, every instance of this class carries this same value in
        ' AcIntegrationTaskMID.
        Me.AcIntegrationTaskMID = IntegrationTaskEnum.DALLETOR_IMPORT_CASH_SALES_SHOPIFY


    End Sub

    ''' <summary>
    ''' Runs one import pass over every matching file in the import folder. For each file it checks
    ''' the sheet 1 columns, then the location, customer, stock-and-UOM and payment IDs in that
    ''' order, and stops the file at the first group with a miss. Only then are the file's documents
    ''' built by DoCalculate, written by DoSaveToDatabase and posted by DoPostingTransaction, one
    ''' DocumentNo at a time. The final SyncStatus is decided at the end from isFailedFile, not from
    ''' the per-file status.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base implementation is called before any of this task's setup: the column list, the
        ' connection field and the two settings objects are all prepared after it returns.
        MyBase.DoSyncData()

        Dim strDebugStartDate As String

        strDebugStartDate = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim iSuccessCount As Integer = 0

        ' Must run before the file loop. IsValidExcelColumns compares sheet 1 against
        ' FExpectedColumnList, and with an empty list it would find nothing missing and let any
        ' file pass the column check.
        DoInit_ExpectedColumnList()
        ' This connection is handed to SmartCompanySystemSetting just below and to AcCustomer
        ' inside DoCalculate, so it must be assigned before either of them.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        'Add your business logic 
        Dim oCompanySetting As SmartCompanySystemSetting = New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' Supplies the EInvoiceVersion stamped on each header.
        Dim oEInvoiceRestApiClient As SmartEInvoiceRestApiClientManager = New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' Everything from the folder scan to the last file move sits inside this one Try. An
        ' exception anywhere inside, including the ones thrown on purpose after a failed
        ' calculation, save or posting, skips every remaining document and file and lands in the
        ' Catch at the bottom, which marks the run Failed.
        Try
            ' Set to True by any file that fails a check or cannot be moved to Processed, and
            ' never set back to False inside the loop. One bad file therefore makes the whole run
            ' end as Failed, even when every later file imports cleanly.
            Dim isFailedFile As Boolean = False
            Dim oIntegrationManager As SmartIntegrationManager = New SmartIntegrationManager(myDBConnection.DBConnectionString)
            Dim iCount As Integer = 0
            Dim iRecordCount As Integer = 0
            'Get setting from folder
            Dim strImportPath As String = ImportPath
            Dim strErrorPath As String
            Dim strSearchImportFilePattern As String
            Dim strSearchExportFilePattern As String
            Dim strProcessedPath As String

            ' FileFormatFileName is passed to GetFiles as the search pattern, so it can hold the *
            ' and ? wildcards that GetFiles understands; a pattern such as *.xlsx picks up every
            ' workbook with that extension directly in the import folder.
            strSearchImportFilePattern = FileFormatFileName

            ' Both target folders sit inside the import folder and are created only when a file is
            ' first moved into them, so a run in which no file fails its column check never
            ' creates the Error folder.
            strErrorPath = IO.Path.Combine(strImportPath, "Error")
            strProcessedPath = IO.Path.Combine(strImportPath, "Processed")

            ' TopDirectoryOnly keeps the Error and Processed subfolders, which sit inside the
            ' import folder, out of the search, so moved files are not read again. GetFiles
            ' promises no order, and the sort makes files run in full-path name order.
            Dim strFiles = IO.Directory.GetFiles(strImportPath, strSearchImportFilePattern, IO.SearchOption.TopDirectoryOnly)
            ' The default string sort compares character by character, not by numeric value, so a
            ' file named sales_10.xlsx is processed before sales_2.xlsx.
            Array.Sort(strFiles)

            Dim iTotalFiles As Integer = 0
            Dim iCurrentFile As Integer = 0
            ' With no matching files the loop body never runs, isFailedFile stays False and the
            ' run ends as Success with nothing imported and nothing moved.
            iTotalFiles = strFiles.Length

            ' The bar counts files and is advanced as each file starts, before any of its checks
            ' run.
            pbarMaster.Properties.Maximum = iTotalFiles
            ' The bar is set back to zero at the start of every run, so the position left by an
            ' earlier run does not carry over.
            pbarMaster.Position = 0
            For Each filename As String In strFiles
                ' SyncStatus is reset for each file so that a failed check on one file does not
                ' stop the checks on the next.
                SyncStatus = SyncStatusEnum.Success
                ' The counter is one-based, so the label for the first of 12 files reads [1/12
                ' files].
                iCurrentFile = iCurrentFile + 1
                iCount = iCount + 1

                ' The n0 format adds group separators from the current culture and no decimals, so
                ' a count of 1234 shows as 1,234 under an English culture.
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", filename, iCurrentFile.ToString("n0"), iTotalFiles.ToString("n0"))
                ' The same text goes to the task log, so in the log every message that follows can
                ' be tied to the file it belongs to.
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' The job runs on the UI thread. DoEvents lets the progress label and bar repaint
                ' between steps.
                Application.DoEvents()

                ' Holds this file's column error text for the task log; a new builder per file
                ' keeps messages from earlier files out of it.
                Dim sbErrMessage As New Text.StringBuilder
                ' A new reader is created for every file, so no sheet data from the previous
                ' workbook can leak into this one. If DoImportFile throws, the outer Catch ends
                ' the whole run and this file stays in the import folder to be read again on the
                ' next run.
                Dim oExcel As SmartExcelLib = New SmartExcelLib
                oExcel.DoImportFile(filename, True, True)
                ' Sheets are addressed by position: Tables(0) holds the headers, Tables(1) the
                ' items and Tables(2) the payments.
                Dim DTSource As DataSet = oExcel.DatasetForProcessing

                ' Filled by IsValidExcelColumns through its ByRef parameter; a fresh list per file
                ' means only this file's missing names are reported.
                Dim oColumnsNotFound As List(Of String) = New List(Of String)
                ' Only the sheet 1 columns are checked. A file that fails this check is moved to
                ' Error, while a file that fails the ID checks below is left where it is.
                If Not IsValidExcelColumns(DTSource, oColumnsNotFound) Then
                    sbErrMessage.AppendLine()
                    ' The file name and the heading go both into the local message for the task
                    ' log and into SyncErrorLog, which gathers errors across the whole run; each
                    ' missing column then follows on its own line in both.
                    sbErrMessage.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", filename, vbCrLf))
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", filename, vbCrLf))
                    For Each strColumn As String In oColumnsNotFound
                        sbErrMessage.AppendLine(String.Format("{0}", strColumn))
                        SyncErrorLog.AppendLine(String.Format("{0}", strColumn))
                    Next
                    DoAddLog(sbErrMessage.ToString)

                    ' Copy with overwrite followed by delete acts as a move that replaces any
                    ' same-named file already in Error. If the copy fails, the delete is not
                    ' attempted and the file stays in the import folder. If only the delete fails,
                    ' the file exists in both places.
                    If IO.Directory.Exists(strErrorPath) = False Then
                        ' Created on first use; CreateDirectory also creates any missing parent
                        ' folders along the path.
                        IO.Directory.CreateDirectory(strErrorPath)
                    End If
                    Try
                        ' GetFileName keeps only the name part, so the file lands directly inside
                        ' Error under its own name, replacing any earlier file of that name there.
                        IO.File.Copy(filename, IO.Path.Combine(strErrorPath, IO.Path.GetFileName(filename)), True)
                        IO.File.Delete(filename)
                    Catch ex As Exception
                        ' A failed move is only recorded in SyncErrorLog. The file still counts as
                        ' failed just below and the loop goes on with the next file.
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", strErrorPath, ex.Message))
                    End Try

                    ' Marks the run as failed. When the move above failed, the file is still in
                    ' the import folder and will be picked up and rejected again on the next run.
                    isFailedFile = True
                    Continue For
                End If

                ' ToTable with distinct set to True keeps each location ID once. For example, 200
                ' rows over 3 locations cost 3 lookups.
                Dim vwLocation As DataView = New DataView(DTSource.Tables(0))
                Dim tblLocation As DataTable = vwLocation.ToTable(True, "AcLocationID")

                Dim sbLocationError As New Text.StringBuilder
                'Validate Location (tab 1)
                For Each row As DataRow In tblLocation.Rows
                    ' ToString turns an empty cell into an empty string, so a header row with no
                    ' location is looked up as an empty ID rather than skipped, unlike the stock
                    ' check further down.
                    Dim strAcLocationID As String = row("AcLocationID").ToString
                    'DONE: [2023-05-31] Update validation (using correct/new tables)
                    If Not SmartIntegrationLib.IsLocationExists(strAcLocationID, myDBConnection) Then
                        ' Each miss is written three ways: to the task log, to a per-file builder
                        ' and to SyncErrorLog, which carries the errors for the whole run.
                        DoAddLog(String.Format("Location ID: {0} not found.", strAcLocationID))
                        sbLocationError.AppendLine(String.Format("Location ID: {0} not found.", strAcLocationID))
                        SyncErrorLog.AppendLine(String.Format("Location ID: {0} not found.", strAcLocationID))
                        ' The loop goes on after a miss so that every unknown ID in the file is
                        ' logged before the file is given up.
                        SyncStatus = SyncStatusEnum.Failed
                    End If
                Next

                ' A failed check skips the rest of this file without moving it. Nothing from the
                ' file has been saved at this point, and it stays in the import folder.
                If SyncStatus = SyncStatusEnum.Failed Then
                    isFailedFile = True
                    Continue For
                End If

                Dim vwCustomer As DataView = New DataView(DTSource.Tables(0))
                ' Same distinct-value pattern as the location check, applied to AcCustomerID on
                ' sheet 1. A blank customer cell is looked up as an empty string. Because of this
                ' check, DoCalculate only ever loads customers whose IDs passed this lookup.
                Dim tblCustomer As DataTable = vwCustomer.ToTable(True, "AcCustomerID")

                Dim sbCustomerError As New Text.StringBuilder
                'Validate Customer (tab 1)
                For Each row As DataRow In tblCustomer.Rows
                    Dim strAcCustomerID As String = row("AcCustomerID").ToString
                    'DONE: [2023-05-31] Update validation (using correct/new tables)
                    If Not SmartIntegrationLib.IsExists_AcCustomerID(strAcCustomerID, myDBConnection) Then
                        DoAddLog(String.Format("Customer ID: {0} not found.", strAcCustomerID))
                        sbCustomerError.AppendLine(String.Format("Customer ID: {0} not found.", strAcCustomerID))
                        SyncErrorLog.AppendLine(String.Format("Customer ID: {0} not found.", strAcCustomerID))
                        SyncStatus = SyncStatusEnum.Failed
                    End If
                Next

                ' Reached only when every location matched, so a file with both a bad location and
                ' a bad customer reports just the location errors on this run and the customer
                ' errors only after the locations are fixed.
                If SyncStatus = SyncStatusEnum.Failed Then
                    isFailedFile = True
                    Continue For
                End If

                ' Items are checked once per distinct stock and UOM pair on sheet 2.
                Dim vwStock As DataView = New DataView(DTSource.Tables(1))
                ' Distinct over the pair, so rows (A, PCS), (A, PCS) and (A, BOX) cost two
                ' lookups, one per distinct pair.
                Dim tblStock As DataTable = vwStock.ToTable(True, "AcStockID", "AcStockUOMID")

                Dim sbStockError As New Text.StringBuilder
                'Validate Stocks (tab 2)
                For Each row As DataRow In tblStock.Rows
                    Dim strAcStockID As String = row("AcStockID").ToString
                    Dim strAcStockUOMID As String = row("AcStockUOMID").ToString
                    ' Rows with a blank stock ID or a blank UOM pass this check without any
                    ' lookup.
                    If (strAcStockID <> String.Empty) And (strAcStockUOMID <> String.Empty) Then
                        'DONE: [2023-05-31] Update validation (using correct/new tables)
                        If Not SmartIntegrationLib.IsExists_StockID_UomID(AcCompanyID, strAcStockID, strAcStockUOMID, myDBConnection) Then
                            DoAddLog(String.Format("Stock ID: {0}; UOM ID: {1} not found.", strAcStockID, strAcStockUOMID))
                            sbStockError.AppendLine(String.Format("Stock ID: {0}; UOM ID: {1} not found.", strAcStockID, strAcStockUOMID))
                            SyncErrorLog.AppendLine(String.Format("Stock ID: {0}; UOM ID: {1} not found.", strAcStockID, strAcStockUOMID))
                            SyncStatus = SyncStatusEnum.Failed
                        End If
                    End If
                Next

                If SyncStatus = SyncStatusEnum.Failed Then
                    isFailedFile = True
                    Continue For
                End If

                ' Payment codes are checked once per distinct code on sheet 3.
                Dim vwPayment As DataView = New DataView(DTSource.Tables(2))
                ' One lookup per distinct AcPaymentCode on sheet 3. There is no blank skip here,
                ' so a payment row with an empty code is looked up as an empty string and reported
                ' if that lookup fails.
                Dim tblPayment As DataTable = vwPayment.ToTable(True, "AcPaymentCode")

                Dim sbPaymentError As New Text.StringBuilder
                'Validate Payment (tab 3)
                For Each row As DataRow In tblPayment.Rows
                    Dim strAcPaymentCode As String = row("AcPaymentCode").ToString
                    'DONE: [2023-05-31] Update validation (using correct/new tables)
                    If Not SmartIntegrationLib.IsExists_AcPaymentCode(strAcPaymentCode, myDBConnection) Then
                        DoAddLog(String.Format("Payment Code: {0} not found.", strAcPaymentCode))
                        sbPaymentError.AppendLine(String.Format("Payment Code: {0} not found.", strAcPaymentCode))
                        SyncErrorLog.AppendLine(String.Format("Payment Code: {0} not found.", strAcPaymentCode))
                        SyncStatus = SyncStatusEnum.Failed
                    End If
                Next

                ' Passing this last check means every header, item and payment ID in the file
                ' matched. From here on a calculation, save or posting failure ends the whole run
                ' rather than just this file.
                If SyncStatus = SyncStatusEnum.Failed Then
                    isFailedFile = True
                    Continue For
                End If

                ' There is one pass per distinct DocumentNo on sheet 1. Field(Of String) casts
                ' without converting, so the column must load as text; a column read as numbers
                ' throws here and ends the run through the outer Catch.
                Dim listCSM As List(Of String) = DTSource.Tables(0).Rows.Cast(Of Object) _
                                                            .Cast(Of System.Data.DataRow)() _
                                                            .Select(Function(row) row.Field(Of String)("DocumentNo")).Distinct().ToList()

                ' iCSMCount is one-based and counts only this file's documents; iCSMRecordCount is
                ' the number of distinct document numbers, so a sheet 1 with 10 rows for 4
                ' documents shows [n/4 documents].
                Dim iCSMCount As Integer = 0
                Dim iCSMRecordCount As Integer = listCSM.Count

                Dim sbMessage As New Text.StringBuilder
                ' Collects the payment-mismatch lines for this file so they can be logged again as
                ' one block once all its documents are done.
                Dim sbDoc As New Text.StringBuilder
                ' The loop variable takes its type, String, from the list by local type inference.
                For Each strDocNo In listCSM

                    iCSMCount = iCSMCount + 1

                    lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", strDocNo, iCSMCount.ToString("n0"), iCSMRecordCount.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    Application.DoEvents()

                    ' Documents found by this check are skipped with a log line. Importing a file
                    ' again adds only the document numbers that were not found.
                    If SmartIntegrationLib.IsExists_CusCashSalesDocumentNo(strDocNo, myDBConnection) = False Then
                        ' Reached only for a document number that IsExists_CusCashSalesDocumentNo
                        ' did not find in the database named by the task's connection settings.
                        DoAddLog(String.Format("Creating New Document: {0}", strDocNo))
                        Application.DoEvents()

                        ' Reset for every document so that a previous document's result or message
                        ' cannot leak into this one.
                        Dim bIsCalculateSuccess As Boolean = False
                        Dim strCalculateError As String = String.Empty

                        ' A fresh view over sheet 1 for this document; the RowFilter set below
                        ' narrows it to the rows whose DocumentNo matches strDocNo.
                        Dim vw As DataView = New DataView(DTSource.Tables(0))
                        Dim oFilters As SymeTra = New SymeTra("[DocumentNo] = @DocumentNo#s")
                        oFilters.SetParameter("DocumentNo", strDocNo, True)
                        ' The same filter string is applied to sheets 2 and 3 further down. Items
                        ' and payments are tied to their header only through a column named
                        ' exactly DocumentNo on every sheet.
                        vw.RowFilter = oFilters.GenerateScript(False)

                        ' Every column listed here also appears in FExpectedColumnList, so the
                        ' sheet 1 check has already made sure ToTable finds them all. Passing
                        ' False keeps duplicate rows, so a document number that appears on two
                        ' header rows yields two rows here.
                        Dim tblCSMExcel As DataTable = vw.ToTable(False, "DocumentNo",
                                                "AcLocationID", "AcCustomerID", "AcTerminalID", "AcSalesmanID",
                                                "DocumentDate", "AcPersonalID", "AmountCentBalance",
                                                "DocumentRemark", "RefundReceiptNo",
                                                "ShipToRemark", "ShipToShipVia",
                                                "ShipToAddress1", "ShipToAddress2", "ShipToAddress3", "ShipToAddress4",
                                                "ShipToPhone1", "ShipToPhone2", "ShipToFax",
                                                "ShipToContact1", "ShipToContact2", "ShipToAttention",
                                                "IsBuyerInfoFollowCustomerProfile",
                                                "EInvoiceRegName_Buyer", "EInvoiceRegTIN_Buyer", "EInvoiceRegNumber_Buyer", "EInvoiceBuyerIsMalaysian",
                                                "EInvoiceBuyerRegType", "EInvoiceBuyerRegNumber_NRIC", "EInvoiceBuyerRegNumber_PASSPORT", "EInvoiceBuyerRegNumber_BRN", "EInvoiceBuyerRegNumber_ARMY",
                                                "EInvoiceRegSSTNumber_Buyer", "EInvoiceRegEmail_Buyer",
                                                "EInvoiceAddressLine0_Buyer", "EInvoiceAddressLine1_Buyer", "EInvoiceAddressLine2_Buyer", "EInvoiceAddressPostalZone_Buyer", "EInvoiceAddressCityName_Buyer", "AcEInvoiceAddressStateID_Buyer", "AcEInvoiceAddressCountryID_Buyer", "EInvoiceRegContactNumber_Buyer")


                        ' The whole filtered header table goes to DoCalculate, not just this row,
                        ' and DoCalculate keeps the document built from its last row.
                        For Each rowCSM As DataRow In tblCSMExcel.Rows
                            ' The document number comes from the distinct list, not from the row,
                            ' so every row in this loop logs and builds under the same number.
                            Dim strDocumentNo As String = strDocNo
                            Dim strAcCustomerID As String = rowCSM("AcCustomerID").ToString
                            Dim strAcSalesmanID As String = rowCSM("AcSalesmanID").ToString
                            ' These values are read only for the log line below; DoCalculate reads
                            ' the same row again on its own.
                            Dim strDocumentDate As String = rowCSM("DocumentDate").ToString
                            Dim strDocumentRemark As String = rowCSM("DocumentRemark").ToString
                            Dim strRefundReceiptNo As String = rowCSM("RefundReceiptNo").ToString

                            DoAddLog(String.Format("Creating New Document: {0}; Document Date: {1}; Refund Receipt No: {2}; Document Remark: {3}", strDocumentNo, strDocumentDate, strRefundReceiptNo, strDocumentRemark))
                            Application.DoEvents()

                            'truncate to 20 characters
                            If strRefundReceiptNo.Length > 20 Then
                                ' Substring(0, 20) keeps the first 20 characters, so a
                                ' 26-character receipt number loses its last 6. The warning prints
                                ' the shortened value, not the original.
                                strRefundReceiptNo = strRefundReceiptNo.Substring(0, 20)
                                DoAddLog(String.Format("Warning: Refund Receipt No : {0} truncated to 20 characters.", strRefundReceiptNo))
                                ' Writing back into rowCSM changes tblCSMExcel itself, which is
                                ' the table handed to DoCalculate, so the shortened number is what
                                ' gets stored and what the credit note match later looks up.
                                rowCSM("RefundReceiptNo") = strRefundReceiptNo
                            End If

                            ' A receipt number of "0" is treated as no refund receipt. Blanking it
                            ' makes DoCalculate issue an invoice (type 01) rather than a credit
                            ' note (type 04); the test in DoCalculate also accepts "0" on its own.
                            If strRefundReceiptNo.Equals("0") Then
                                ' The test is an exact ordinal match on the possibly shortened
                                ' text, so values such as 00 or " 0" are kept as they are and make
                                ' DoCalculate build a credit note.
                                rowCSM("RefundReceiptNo") = String.Empty
                            End If

                            Application.DoEvents()

                            'Load Item
                            Dim vwCSDExcel As DataView = New DataView(DTSource.Tables(1))
                            vwCSDExcel.RowFilter = oFilters.GenerateScript(False)
                            ' vwCSDExcel.Count is the number of rows left after the filter, so the
                            ' log shows how many item rows belong to this document.
                            DoAddLog(String.Format("   Adding Items: {0} records...", vwCSDExcel.Count.ToString))
                            Application.DoEvents()

                            ' Only these seven columns are carried over to DoCalculate; any other
                            ' sheet 2 columns are dropped. An item row whose seven cells are all
                            ' blank still becomes a line, with zero quantity and price.
                            Dim tblCSDExcel As DataTable = vwCSDExcel.ToTable(False, "AcStockID", "AcStockUOMID", "ItemNotes", "ItemQuantity",
                                                               "ItemPrice", "ItemDiscountAmount", "ItemTotal")

                            Dim iModCount As Integer = 0

                            For Each rowCSD As DataRow In tblCSDExcel.Rows
                                iModCount += 1
                                Dim strAcStockID As String = rowCSD("AcStockID").ToString
                                Dim strAcStockUOMID As String = rowCSD("AcStockUOMID").ToString
                                Dim strItemNotes As String = rowCSD("ItemNotes").ToString

                                'DONE: [2023-05-25] Mapping item qty to ItemQuantity (refund item qty will hold value in Column H, not Column I)
                                Dim decItemQuantity As Decimal
                                Dim decItemPrice As Decimal
                                Dim decDiscountAmount As Decimal
                                Dim decItemTotal As Decimal

                                ' An empty cell keeps the Decimal default of 0. A cell holding
                                ' non-numeric text makes Convert.ToDecimal throw FormatException
                                ' here, which ends the whole run through the outer Catch before
                                ' DoCalculate is ever called.
                                If Not String.IsNullOrEmpty(rowCSD("ItemQuantity").ToString) Then
                                    decItemQuantity = Convert.ToDecimal(rowCSD("ItemQuantity"))
                                End If
                                If Not String.IsNullOrEmpty(rowCSD("ItemPrice").ToString) Then
                                    decItemPrice = Convert.ToDecimal(rowCSD("ItemPrice"))
                                End If
                                If Not String.IsNullOrEmpty(rowCSD("ItemDiscountAmount").ToString) Then
                                    decDiscountAmount = Convert.ToDecimal(rowCSD("ItemDiscountAmount"))
                                End If
                                If Not String.IsNullOrEmpty(rowCSD("ItemTotal").ToString) Then
                                    decItemTotal = Convert.ToDecimal(rowCSD("ItemTotal"))
                                End If

                            Next

                            'Load Payment
                            Dim vwCSMPaymentExcel As DataView = New DataView(DTSource.Tables(2))
                            vwCSMPaymentExcel.RowFilter = oFilters.GenerateScript(False)
                            DoAddLog(String.Format("   Adding Payments: {0} records...", vwCSMPaymentExcel.Count.ToString))
                            Application.DoEvents()
                            ' Only these four payment columns go to DoCalculate; other sheet 3
                            ' columns are ignored.
                            Dim tblCSMPaymentExcel As DataTable = vwCSMPaymentExcel.ToTable(False, "AcPaymentCode", "Amount", "CardNo", "ApprovalCode")
                            iModCount = 0
                            For Each rowPayment As DataRow In tblCSMPaymentExcel.Rows
                                iModCount += 1
                                Dim strAcPaymentCode As String = rowPayment("AcPaymentCode").ToString
                                Dim strCardNo As String = rowPayment("CardNo").ToString
                                Dim strApprovalCode As String = rowPayment("ApprovalCode").ToString
                                Dim decAmount As Decimal

                                ' As with the items, a blank Amount stays 0 and a non-numeric one
                                ' throws here and ends the run.
                                If Not String.IsNullOrEmpty(rowPayment("Amount").ToString) Then
                                    decAmount = Convert.ToDecimal(rowPayment("Amount"))
                                End If

                            Next

                            'Calculate
                            Dim myAcCSM As AcCSM = New AcCSM
                            Dim myAcCSD As List(Of AcCSD) = New List(Of AcCSD)
                            Dim myAcCSMPayment As List(Of AcCSMPayment) = New List(Of AcCSMPayment)

                            bIsCalculateSuccess = False
                            strCalculateError = String.Empty
                            bIsCalculateSuccess = DoCalculate(tblCSMExcel, tblCSDExcel, tblCSMPaymentExcel, myAcCSM, myAcCSD, myAcCSMPayment, oCompanySetting, oEInvoiceRestApiClient, strCalculateError)

                            Dim decPaymentIn As Decimal = 0
                            Dim decPaymentOut As Decimal = 0

                            decPaymentIn = myAcCSM.AmountNet + myAcCSM.AmountCentBalance
                            ' Sum over an empty list is 0, so a document with no payment rows
                            ' passes only when its bill is exactly 0. A refund whose lines total
                            ' -45.00 likewise needs payment rows adding up to -45.00.
                            decPaymentOut = myAcCSMPayment.Sum(Function(x) x.Amount)

                            ' The bill is AmountNet plus AmountCentBalance, the same figure
                            ' DoCalculate stores as AmountFinal, and it must equal the payment
                            ' total exactly as Decimal values. For example, lines netting 99.98
                            ' with a cent balance of 0.02 give a bill of 100.00. Payments of 60.00
                            ' and 40.00 pass, while 60.00 and 39.99 send the document to the
                            ' skipped list. The calculation result is tested only inside this
                            ' branch, so a failed calculation is raised only for documents whose
                            ' totals still agree; otherwise it shows up as a skipped mismatch.
                            If decPaymentIn = decPaymentOut Then
                                If bIsCalculateSuccess = False Then
                                    ' Throwing here leaves the document loop for the outer Catch,
                                    ' which ends the whole run. The remaining documents and files
                                    ' are not processed, and the current file stays in the import
                                    ' folder because the move to Processed comes after this loop.
                                    ' The same holds for the save and posting failures below.
                                    Throw New Exception(strCalculateError)
                                End If

                                ' The label and the log name the document before each step, so the
                                ' last logged line shows which document and which step was under
                                ' way when an exception ended the run.
                                lblProgress.Text = String.Format("Saving document: {0}...", strDocNo)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim bIsSaveSuccess As Boolean = False
                                Dim strSaveError As String = String.Empty
                                ' DoSaveToDatabase writes the header, lines and payments in one
                                ' transaction, so a False result means nothing for this document
                                ' was stored.
                                bIsSaveSuccess = DoSaveToDatabase(myAcCSM, myAcCSD, myAcCSMPayment, strSaveError)
                                If bIsSaveSuccess = False Then
                                    Throw New Exception(strSaveError)
                                End If

                                lblProgress.Text = String.Format("Posting document: {0}...", strDocNo)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim bPostingSuccess As Boolean = False
                                Dim strPostError As String = String.Empty

                                ' Saving and posting use separate connections, and the save has
                                ' already been written when posting starts. A posting failure
                                ' therefore leaves the saved but unposted document in the
                                ' database.
                                bPostingSuccess = DoPostingTransaction(myAcCSM, strPostError)

                                ' The posting error text is what reaches SyncErrorLog through the
                                ' outer Catch.
                                If bPostingSuccess = False Then
                                    Throw New Exception(strPostError)
                                End If
                            Else
                                ' A skipped document is neither saved nor posted, yet the file
                                ' still moves to Processed further down. The mismatch is recorded
                                ' only in the log and in sbDoc.
                                DoAddLog(String.Format("{0} Record skipped due to total payment amount {1} does not match bill amount {2}", strDocNo, decPaymentOut.ToString("F2"), decPaymentIn.ToString("F2")))
                                ' F2 prints both totals with two decimals, so payments of 60.00
                                ' and 39.99 against a bill of 100.00 read as payment 99.99 against
                                ' bill 100.00. The same text is kept in sbDoc for the summary at
                                ' the end of the file.
                                sbDoc.AppendLine(String.Format("{0} Record skipped due to total payment amount {1} does not match bill amount {2}", strDocNo, decPaymentOut.ToString("F2"), decPaymentIn.ToString("F2")))
                            End If
                        Next
                    Else
                        'Found
                        DoAddLog(String.Format("Record skipped due to Document already exists: {0}", strDocNo))
                        ' An existing document is neither recalculated nor updated; only the log
                        ' notes it, and it does not make the file fail.
                        Application.DoEvents()
                    End If

                Next

                If sbDoc.Length > 0 Then
                    ' The mismatch lines already went to the log one by one; this writes them
                    ' again together once all of the file's documents are done.
                    DoAddLog(sbDoc.ToString)
                End If

                'Move processed file to folder
                If IO.Directory.Exists(strProcessedPath) = False Then
                    ' Created only when the first file reaches this point in a run.
                    IO.Directory.CreateDirectory(strProcessedPath)
                End If

                Try
                    ' The same copy-then-delete move as for Error files, replacing a same-named
                    ' file already in Processed. A file whose documents were all skipped, because
                    ' they already existed or their payments did not match, still ends up here.
                    IO.File.Copy(filename, IO.Path.Combine(strProcessedPath, IO.Path.GetFileName(filename)), True)
                    IO.File.Delete(filename)
                Catch ex As Exception
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", strProcessedPath, ex.Message))
                    ' SyncStatus is reset for the next file anyway, so the lasting record of this
                    ' failure is isFailedFile and SyncErrorLog.
                    SyncStatus = SyncStatusEnum.Failed
                    isFailedFile = True
                    Application.DoEvents()
                End Try


            Next

            ' A file that failed an ID check or is missing its columns, a failed move to Processed,
            ' or an exception escaping the loop, leaves the run Failed.
            If isFailedFile = False Then
                lblProgress.Text = String.Format("Process completed.")
                Application.DoEvents()
                ' The final status comes only from isFailedFile; the per-file SyncStatus values
                ' set inside the loop are overwritten here.
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = String.Format("Process completed with errors.")
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If
        Catch ex As Exception
            ' Only ex.Message is recorded, so the error log carries the text of the failing
            ' calculation, save or posting, or the .NET message for a file or sheet error, without
            ' a stack trace.
            lblProgress.Text = String.Format("Process completed with errors.")
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub
    ''' <summary>
    ''' Builds one cash sale in memory from the three filtered tables of a single document: a
    ''' header, one line per item row and one payment per payment row. Nothing is saved here. On any
    ''' exception it returns False and puts the message in paramError.
    ''' </summary>
    Private Function DoCalculate(ByVal paramCSM As DataTable, ByVal paramCSD As DataTable, ByVal paramCSMPayment As DataTable, ByRef paramAcCSM As AcCSM, ByRef paramAcCSD As List(Of AcCSD), ByRef paramAcCSMPayment As List(Of AcCSMPayment), ByVal paramCompanySetting As SmartCompanySystemSetting, ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' Stays False unless every header row is built without an exception.
        Dim bIsCalculateSuccess As Boolean = False

        Try
            ' Every header and line of one document gets the same user and the same timestamp, so
            ' CreateDate and EditDate match across the document.
            Dim syncUser As String = "SMART"
            Dim syncNow As DateTime = Now

            ' Normally one row, since the caller filters sheet 1 to a single DocumentNo. With
            ' several rows each builds a complete, separate document, and each one overwrites the
            ' outputs in turn.
            For Each rowCSM As DataRow In paramCSM.Rows

                ' The company comes from the task, not from the sheet; the header and every line
                ' are stamped with it.
                Dim strAcCompanyID As String = AcCompanyID
                Dim strDocumentNo As String = rowCSM("DocumentNo").ToString
                Dim strAcLocationID As String = rowCSM("AcLocationID").ToString
                Dim strAcTerminalID As String = rowCSM("AcTerminalID").ToString
                Dim strAcCustomerID As String = rowCSM("AcCustomerID").ToString
                Dim strAcSalesmanID As String = rowCSM("AcSalesmanID").ToString
                ' The DocumentDate text must be exactly a four-digit year, a two-digit month and a
                ' two-digit day joined by dashes, read with the invariant culture. Any other form,
                ' including one with a time part, throws and fails the calculation. The parsed
                ' value has no time of day, so DocumentTime, which is set from it, is midnight.
                Dim datDocumentDate As DateTime = DateTime.ParseExact(rowCSM("DocumentDate").ToString, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                Dim strAcPersonalID As String = rowCSM("AcPersonalID").ToString
                ' This is an implicit text-to-Decimal conversion using the current culture. A
                ' blank AmountCentBalance cell cannot be converted and fails the calculation, so
                ' the sheet needs an explicit 0.
                Dim decAmountCentBalance As Decimal = rowCSM("AmountCentBalance").ToString
                Dim strDocumentRemark As String = rowCSM("DocumentRemark").ToString
                ' Already shortened to 20 characters, and blanked when it was 0, by DoSyncData,
                ' which edits this same table before calling here.
                Dim strRefundReceiptNo As String = rowCSM("RefundReceiptNo").ToString

                ' Six buyer values are read from the sheet: the name, registration type, email,
                ' state, country and contact number. The other buyer columns that sheet 1 must
                ' carry are not read in this method; those values come from the customer record
                ' instead.
                Dim strEInvoiceRegName_Buyer As String = rowCSM("EInvoiceRegName_Buyer").ToString
                Dim strEInvoiceBuyerRegType As String = rowCSM("EInvoiceBuyerRegType").ToString

                Dim strEInvoiceRegEmail_Buyer As String = rowCSM("EInvoiceRegEmail_Buyer").ToString
                Dim strEInvoiceRegContactNumber_Buyer As String = rowCSM("EInvoiceRegContactNumber_Buyer").ToString

                Dim strAcEInvoiceAddressStateID_Buyer As String = rowCSM("AcEInvoiceAddressStateID_Buyer").ToString
                Dim strAcEInvoiceAddressCountryID_Buyer As String = rowCSM("AcEInvoiceAddressCountryID_Buyer").ToString


                ' New objects for each header row, handed back to the caller only after the whole
                ' row has been built.
                Dim myAcCSM As AcCSM = New AcCSM
                Dim myAcCSD As List(Of AcCSD) = New List(Of AcCSD)
                Dim myAcCSMPayment As List(Of AcCSMPayment) = New List(Of AcCSMPayment)

                Dim myCompanySetting As SmartCompanySystemSetting = paramCompanySetting
                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                'Get Customer
                Dim myCustomer As New AcCustomer(strAcCustomerID, myConnection)

                myAcCSM.DocumentNo = strDocumentNo
                myAcCSM.AcCompanyID = strAcCompanyID
                myAcCSM.AcLocationID = strAcLocationID
                myAcCSM.AcTerminalID = strAcTerminalID

                myAcCSM.AcCustomerID = strAcCustomerID
                ' A blank salesman becomes "NA". The same value is copied onto every line.
                If String.IsNullOrEmpty(strAcSalesmanID) = False Then
                    myAcCSM.AcSalesmanID = strAcSalesmanID
                Else
                    myAcCSM.AcSalesmanID = "NA"
                End If

                myAcCSM.DocumentDate = datDocumentDate
                myAcCSM.DocumentTime = datDocumentDate
                myAcCSM.DocumentStatus = "C"
                myAcCSM.AcPersonalID = strAcPersonalID

                myAcCSM.DocumentRemark = strDocumentRemark
                myAcCSM.RefundReceiptNo = strRefundReceiptNo

                ' The import has no table or pax data, so these are fixed to empty and 0.
                myAcCSM.TableNo = String.Empty
                myAcCSM.PaxCount = 0

                ' The ShipToRemark and ShipToShipVia columns that sheet 1 must carry are not used;
                ' both fields are stored empty.
                myAcCSM.ShipToRemark = String.Empty
                myAcCSM.ShipToShipVia = String.Empty
                ' The address, phone, fax, contact and attention fields all come from the customer
                ' record, not from the ShipTo columns of the sheet.
                myAcCSM.ShipToAddress1 = myCustomer.ShipToAddress1
                myAcCSM.ShipToAddress2 = myCustomer.ShipToAddress2
                myAcCSM.ShipToAddress3 = myCustomer.ShipToAddress3
                myAcCSM.ShipToAddress4 = myCustomer.ShipToAddress4

                myAcCSM.ShipToPhone1 = myCustomer.ShipToPhone1
                myAcCSM.ShipToPhone2 = myCustomer.ShipToPhone2
                myAcCSM.ShipToFax = myCustomer.ShipToFax
                myAcCSM.ShipToContact1 = myCustomer.ShipToContact1
                myAcCSM.ShipToContact2 = myCustomer.ShipToContact2
                myAcCSM.ShipToAttention = myCustomer.ShipToAttention
                ' Create and edit stamps are identical because the document is only inserted here,
                ' never edited; Stamp starts at 0.
                myAcCSM.CreateBy = syncUser
                myAcCSM.CreateDate = syncNow
                myAcCSM.EditBy = syncUser
                myAcCSM.EditDate = syncNow
                myAcCSM.Stamp = 0
                myAcCSM.AcCountryID = String.Empty

                ' GST is off for the document, which matches the zero GST percent and zero GST
                ' amounts set on each line below.
                myAcCSM.IsEnableGST = "N"
                ' Department, job and every GL account on the header come from the company
                ' setting; nothing in the sheet can change them.
                myAcCSM.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                myAcCSM.AcAccountJobID = myCompanySetting.AcAccountJobID

                myAcCSM.AccountNoBankCharge = myCompanySetting.AccountNoBankCharge
                myAcCSM.AccountNoServiceCharge = myCompanySetting.AccountNoServiceCharge
                myAcCSM.AccountNoRoundCent = myCompanySetting.AccountNoRoundCent
                myAcCSM.AccountNoOtherBalance = myCompanySetting.AccountNoOtherBalance
                myAcCSM.AccountNoSalesCashCollect = myCompanySetting.AccountNoSalesCashCollect
                ' The names differ between the two sides: the header's AccountNoDiscount and
                ' AccountNoTax take the company's sales discount and sales tax accounts.
                myAcCSM.AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
                myAcCSM.AccountNoTax = myCompanySetting.AccountNoSalesTax
                myAcCSM.AccountNoServiceChargeGST = myCompanySetting.AccountNoServiceChargeGST
                myAcCSM.IsDepositTransaction = "N"

                ' IsRoundCent is always Y; the cent balance itself comes from the
                ' AmountCentBalance column read above.
                myAcCSM.IsRoundCent = "Y"
                myAcCSM.ExportDeclarationNumber = String.Empty

                myAcCSM.IsEnableSVT = "N"
                myAcCSM.IsEnableSLT = "N"
                myAcCSM.SSTExemptionCertNumber = String.Empty
                myAcCSM.AcShippingMethodID = String.Empty

                'Generate EInvoice Info
                If myCompanySetting.IsEInvoiceMYSEffective(datDocumentDate) = True Then
                    ' The flag follows the company setting for each document's own date, so two
                    ' documents in one file can differ if IsEInvoiceMYSEffective answers
                    ' differently for their dates.
                    myAcCSM.IsEnableEInvoiceMYS = "Y"
                Else
                    myAcCSM.IsEnableEInvoiceMYS = "N"
                End If

                myAcCSM.AcEInvoiceDocumentFlowID = "Open"
                myAcCSM.AcEInvoiceDocumentStatusID = String.Empty
                myAcCSM.AcEInvoiceDocumentOverallStatusID = String.Empty

                ' All eligibility and schedule dates start as Nothing; DoSaveToDatabase turns each
                ' Nothing into DBNull when it writes the row.
                myAcCSM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myAcCSM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myAcCSM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                myAcCSM.EInvoiceEligibleSubmitDateFrom = Nothing
                myAcCSM.EInvoiceEligibleSubmitDateTo = Nothing
                myAcCSM.EInvoiceEligibleScheduledSubmitDate = Nothing
                myAcCSM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myAcCSM.EInvoiceEligibleRequestRejectDateTo = Nothing
                myAcCSM.EInvoiceEligibleCancelDateFrom = Nothing
                myAcCSM.EInvoiceEligibleCancelDateTo = Nothing

                myAcCSM.IsConsolidatedEInvoice = "N"
                myAcCSM.EInvoiceDocumentNumber_Consolidated = Nothing
                ' Supplier values on the e-invoice come only from the company setting, while buyer
                ' values come from the customer record unless the sheet fills one of the six
                ' override columns.
                myAcCSM.EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName

                'Use value from excel; if empty then use from AcCustomer
                If Not String.IsNullOrEmpty(strEInvoiceRegName_Buyer) Then
                    myAcCSM.EInvoiceRegName_Buyer = strEInvoiceRegName_Buyer
                Else
                    myAcCSM.EInvoiceRegName_Buyer = myCustomer.EInvoiceRegName
                End If

                myAcCSM.EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN
                myAcCSM.EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber
                myAcCSM.EInvoiceSupplierIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                myAcCSM.EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType
                myAcCSM.EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                myAcCSM.EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                myAcCSM.EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                myAcCSM.EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY
                ' Empty supplier SST and tourism tax numbers are stored as "NA" rather than left
                ' blank. The buyer SST number follows the same rule.
                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                    myAcCSM.EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
                Else
                    myAcCSM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If
                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                    myAcCSM.EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    myAcCSM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If

                myAcCSM.EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail
                myAcCSM.AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID
                myAcCSM.EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription

                ' TIN, registration number and the Malaysian flag always come from the customer,
                ' even though the sheet must carry columns with these names.
                myAcCSM.EInvoiceRegTIN_Buyer = myCustomer.EInvoiceRegTIN
                myAcCSM.EInvoiceRegNumber_Buyer = myCustomer.EInvoiceRegNumber
                myAcCSM.EInvoiceBuyerIsMalaysian = myCustomer.EInvoiceIsMalaysian

                If Not String.IsNullOrEmpty(strEInvoiceBuyerRegType) Then
                    myAcCSM.EInvoiceBuyerRegType = strEInvoiceBuyerRegType
                Else
                    myAcCSM.EInvoiceBuyerRegType = myCustomer.EInvoiceRegType
                End If

                ' The per-type registration numbers come from the customer even when the sheet
                ' overrides the registration type, so an overridden type is stored next to the
                ' customer's own numbers.
                myAcCSM.EInvoiceBuyerRegNumber_NRIC = myCustomer.EInvoiceRegNumber_NRIC
                myAcCSM.EInvoiceBuyerRegNumber_PASSPORT = myCustomer.EInvoiceRegNumber_PASSPORT
                myAcCSM.EInvoiceBuyerRegNumber_BRN = myCustomer.EInvoiceRegNumber_BRN
                myAcCSM.EInvoiceBuyerRegNumber_ARMY = myCustomer.EInvoiceRegNumber_ARMY
                If Not String.IsNullOrEmpty(myCustomer.EInvoiceRegSSTNumber) Then
                    myAcCSM.EInvoiceRegSSTNumber_Buyer = myCustomer.EInvoiceRegSSTNumber
                Else
                    myAcCSM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If

                If Not String.IsNullOrEmpty(strEInvoiceRegEmail_Buyer) Then
                    myAcCSM.EInvoiceRegEmail_Buyer = strEInvoiceRegEmail_Buyer
                Else
                    myAcCSM.EInvoiceRegEmail_Buyer = myCustomer.EInvoiceRegEmail
                End If

                myAcCSM.EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0
                myAcCSM.EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1
                myAcCSM.EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2
                myAcCSM.EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone
                myAcCSM.EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName

                myAcCSM.AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID
                myAcCSM.AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID

                ' Buyer address lines, postal zone and city come from the customer; only the state
                ' and country below can be set from the sheet.
                myAcCSM.EInvoiceAddressLine0_Buyer = myCustomer.EInvoiceAddressLine0
                myAcCSM.EInvoiceAddressLine1_Buyer = myCustomer.EInvoiceAddressLine1
                myAcCSM.EInvoiceAddressLine2_Buyer = myCustomer.EInvoiceAddressLine2
                myAcCSM.EInvoiceAddressPostalZone_Buyer = myCustomer.EInvoiceAddressPostalZone
                myAcCSM.EInvoiceAddressCityName_Buyer = myCustomer.EInvoiceAddressCityName
                ' Blank state and country fall back to fixed codes without consulting the customer
                ' record, unlike the buyer address lines above.
                If Not String.IsNullOrEmpty(strAcEInvoiceAddressStateID_Buyer) Then
                    myAcCSM.AcEInvoiceAddressStateID_Buyer = strAcEInvoiceAddressStateID_Buyer
                Else
                    myAcCSM.AcEInvoiceAddressStateID_Buyer = "00"
                End If

                If Not String.IsNullOrEmpty(strAcEInvoiceAddressCountryID_Buyer) Then
                    myAcCSM.AcEInvoiceAddressCountryID_Buyer = strAcEInvoiceAddressCountryID_Buyer
                Else
                    myAcCSM.AcEInvoiceAddressCountryID_Buyer = "MYS"
                End If

                myAcCSM.EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber

                If Not String.IsNullOrEmpty(strEInvoiceRegContactNumber_Buyer) Then
                    myAcCSM.EInvoiceRegContactNumber_Buyer = strEInvoiceRegContactNumber_Buyer
                Else
                    myAcCSM.EInvoiceRegContactNumber_Buyer = myCustomer.EInvoiceRegContactNumber
                End If

                ' The version is read from the e-invoice client created once per run, so every
                ' document built in one run carries the same version.
                myAcCSM.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion

                ' An empty or "0" refund receipt gives document type 01 (invoice); any other value
                ' gives 04 (credit note). Type 04 later drives the match fields and the sign
                ' reversal of the amounts. The value comes from ToString, so it is never Nothing
                ' here even though Or evaluates both sides.
                If String.IsNullOrEmpty(strRefundReceiptNo) Or strRefundReceiptNo.Equals("0") Then ' Invoice 
                    myAcCSM.AcEInvoiceDocumentTypeID = "01"
                Else 'Credit Note
                    myAcCSM.AcEInvoiceDocumentTypeID = "04"
                End If

                ' The e-invoice document number is the cash sale number itself.
                myAcCSM.EInvoiceDocumentNumber = myAcCSM.DocumentNo
                ' Cleared here and set again further down: for a credit note it is replaced by the
                ' UUID looked up from the refund receipt number.
                myAcCSM.EInvoiceValidationUUID_Original = String.Empty
                myAcCSM.EInvoiceCancelReason = String.Empty
                myAcCSM.EInvoiceDate = datDocumentDate
                ' The date part comes from the document and the time of day from the clock during
                ' the calculation.
                myAcCSM.EInvoiceDateTime = New DateTime(datDocumentDate.Year, datDocumentDate.Month, datDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                myAcCSM.EInvoiceIssuerDigitalSignature = String.Empty

                ' Currency is the company's own with a rate of 1; the import has no currency
                ' columns.
                myAcCSM.AcEInvoiceCurrencyID = myCompanySetting.AcCurrencyID
                myAcCSM.EInvoiceCurrencyRate = 1
                myAcCSM.AcEInvoiceBillingFrequencyID = String.Empty
                myAcCSM.EInvoiceBillingPeriodStartDate = Nothing 'Optional
                myAcCSM.EInvoiceBillingPeriodEndDate = Nothing 'Optional

                ' The document-level tax type is fixed and all document tax amounts stay zero.
                ' Each line takes its own tax type from stock info.
                myAcCSM.AcEInvoiceItemTaxTypeID_Document = "06"
                ' These totals are zeroed as placeholders here; the e-invoice totals are worked
                ' out again after the lines and payments are built.
                myAcCSM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcCSM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myAcCSM.EInvoiceDocumentTaxExemptionDetails = Nothing 'Optional (Tax exemption reason)
                myAcCSM.EInvoiceDocumentAmountExemptedFromTax = 0
                myAcCSM.EInvoiceTotalExcludingTax = 0
                myAcCSM.EInvoiceTotalIncludingTax = 0
                myAcCSM.EInvoiceTotalNetAmount = 0
                myAcCSM.EInvoiceTotalDiscountValue = 0
                myAcCSM.EInvoiceTotalFeeChargeAmount = 0
                myAcCSM.EInvoiceTotalTaxAmount = 0
                myAcCSM.EInvoiceTotalPayableAmount = 0
                myAcCSM.EInvoiceRoundingAmount = 0

                myAcCSM.AcEInvoicePaymentModeID = String.Empty 'Optional
                myAcCSM.EInvoiceSupplierBankAccountNumber = String.Empty 'Optional
                myAcCSM.EInvoicePaymentTerms = String.Empty  'Optional
                myAcCSM.EInvoicePrePaymentAmount = 0  'Optional
                myAcCSM.EInvoicePrePaymentDate = Nothing  'Optional
                myAcCSM.EInvoicePrePaymentDateTime = Nothing  'Optional
                myAcCSM.EInvoicePrePaymentReferenceNumber = Nothing 'Optional

                myAcCSM.EInvoiceBillReferenceNumber = Nothing 'Optional

                ' No separate shipping recipient is used: the recipient fields are blank, while
                ' the Malaysian flag and registration type hold the fixed Y and BRN values.
                myAcCSM.EInvoiceIsShippingRecipientApplicable = "N" 'Indicator
                myAcCSM.EInvoiceIsBillingSameAsShipping = "Y" 'Indicator
                myAcCSM.EInvoiceShippingRecipientName = String.Empty
                myAcCSM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myAcCSM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myAcCSM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myAcCSM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myAcCSM.EInvoiceShippingRecipientAddressCityName = String.Empty
                myAcCSM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myAcCSM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                myAcCSM.EInvoiceShippingRecipientTIN = String.Empty

                myAcCSM.EInvoiceShippingRecipientRegNumber = String.Empty
                myAcCSM.EInvoiceShippingRecipientIsMalaysian = "Y" 'Must Y if not empty
                myAcCSM.EInvoiceShippingRecipientRegType = "BRN" 'Must BRN if not empty
                myAcCSM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myAcCSM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myAcCSM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myAcCSM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty

                ' Customs, incoterm and trade-agreement fields are blank; the import has no
                ' columns for them.
                myAcCSM.EInvoiceCustomsFormReferenceNumber = String.Empty
                myAcCSM.EInvoiceIncoterms = String.Empty
                myAcCSM.EInvoiceFreeTradeAgreement = String.Empty
                myAcCSM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myAcCSM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty


                ' No extra discount, fee or other charge is added at document level, so the
                ' e-invoice totals worked out later depend only on the lines, the payments and the
                ' cent balance.
                myAcCSM.EInvoiceAdditionalDiscountAmount = 0 'Optional
                myAcCSM.EInvoiceAdditionalFeeAmount = 0 'Optional
                myAcCSM.EInvoiceOtherChargesIsEnabled = "N"
                myAcCSM.EInvoiceOtherChargesAmount = 0 'Optional
                myAcCSM.EInvoiceOtherChargesReason = String.Empty 'Optional

                ' Submission, validation, cancel and process tracking fields all start empty, N or
                ' 0, since nothing has been submitted for a document built here.
                myAcCSM.EInvoiceSubmissionUUID = String.Empty
                myAcCSM.EInvoiceValidationUUID = String.Empty
                myAcCSM.EInvoiceValidationDateTime = Nothing
                myAcCSM.EInvoiceValidationDate = Nothing
                myAcCSM.EInvoiceValidationLink = String.Empty

                myAcCSM.EInvoiceSubmissionDocumentUUID = String.Empty
                myAcCSM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                myAcCSM.EInvoiceSubmissionDocumentIsRejected = "N"
                myAcCSM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myAcCSM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myAcCSM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myAcCSM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty

                myAcCSM.EInvoiceSubmissionRequestDate = Nothing
                myAcCSM.EInvoiceSubmissionRequestBy = String.Empty
                myAcCSM.EInvoiceSubmissionRequestBody = String.Empty

                myAcCSM.EInvoiceSubmissionResponseDate = Nothing
                myAcCSM.EInvoiceSubmissionResponseBy = String.Empty
                myAcCSM.EInvoiceSubmissionResponseBody = String.Empty
                myAcCSM.EInvoiceSubmissionResponseIsError = "N"
                myAcCSM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcCSM.EInvoiceSubmissionResponseErrorCode = String.Empty
                myAcCSM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myAcCSM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myAcCSM.EInvoiceSubmissionResponseErrorDetails = String.Empty

                myAcCSM.EInvoiceGetSubmissionRequestDate = Nothing
                myAcCSM.EInvoiceGetSubmissionRequestBy = String.Empty
                myAcCSM.EInvoiceGetSubmissionRequestBody = String.Empty

                myAcCSM.EInvoiceGetSubmissionResponseDate = Nothing
                myAcCSM.EInvoiceGetSubmissionResponseBy = String.Empty
                myAcCSM.EInvoiceGetSubmissionResponseBody = Nothing
                myAcCSM.EInvoiceGetSubmissionResponseIsError = "N"
                myAcCSM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcCSM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myAcCSM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myAcCSM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myAcCSM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty

                ' The get-submission output block likewise starts empty, with counts and amounts
                ' at 0 and dates as Nothing.
                myAcCSM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentCount = 0
                myAcCSM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                myAcCSM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                myAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                myAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                myAcCSM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                myAcCSM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                myAcCSM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                myAcCSM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                myAcCSM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                myAcCSM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                myAcCSM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty

                myAcCSM.EInvoiceCancelRequestDate = Nothing
                myAcCSM.EInvoiceCancelRequestBy = String.Empty
                myAcCSM.EInvoiceCancelRequestBody = String.Empty

                myAcCSM.EInvoiceCancelResponseDate = Nothing
                myAcCSM.EInvoiceCancelResponseBy = String.Empty
                myAcCSM.EInvoiceCancelResponseBody = String.Empty
                myAcCSM.EInvoiceCancelResponseIsError = "N"
                myAcCSM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myAcCSM.EInvoiceCancelResponseErrorCode = String.Empty
                myAcCSM.EInvoiceCancelResponseErrorMessage = String.Empty
                myAcCSM.EInvoiceCancelResponseErrorTarget = String.Empty
                myAcCSM.EInvoiceCancelResponseErrorDetails = String.Empty

                myAcCSM.EInvoiceProcessStamp = 0
                myAcCSM.EInvoiceProcessName = String.Empty
                myAcCSM.EInvoiceProcessBy = String.Empty
                myAcCSM.EInvoiceProcessStartDate = Nothing
                myAcCSM.EInvoiceProcessEndDate = Nothing
                myAcCSM.EInvoiceProcessLog = String.Empty

                myAcCSM.EInvoiceSEPSelfServiceUrl = String.Empty

                ' For a credit note, the refund receipt number serves as both match document and
                ' reference number. The original validation UUID is looked up by that same number.
                If myAcCSM.AcEInvoiceDocumentTypeID.Equals("04") Then 'Show type based on EInvoice Document type ID
                    ' The match type is the fixed text Cash Sales for every credit note built
                    ' here.
                    Dim myEInvoiceMatchType As String = "Cash Sales"
                    Dim myEInvoiceMatchDocumentNo As String = myAcCSM.RefundReceiptNo
                    myAcCSM.EInvoiceMatchType = myEInvoiceMatchType
                    myAcCSM.EInvoiceMatchDocumentNo = myEInvoiceMatchDocumentNo
                    myAcCSM.EInvoiceMatchReferenceNumber = myEInvoiceMatchDocumentNo

                    myAcCSM.EInvoiceValidationUUID_Original = SmartIntegrationLib.GetAcCSM_EInvoiceValidationUUID(myEInvoiceMatchDocumentNo, myDBConnection)
                Else
                    ' An invoice has no match: the type, document, reference and original UUID are
                    ' all blank.
                    myAcCSM.EInvoiceMatchType = String.Empty
                    myAcCSM.EInvoiceMatchDocumentNo = String.Empty
                    myAcCSM.EInvoiceMatchReferenceNumber = String.Empty

                    myAcCSM.EInvoiceValidationUUID_Original = String.Empty
                End If

                ' imod numbers the lines from 1 in the order of the filtered sheet 2 rows; the
                ' same counter is reset and reused for the payments.
                Dim imod As Integer = 0
                For Each rowCSD As DataRow In paramCSD.Rows
                    imod = imod + 1
                    Dim strAcStockID As String = rowCSD("AcStockID").ToString
                    Dim strAcStockUOMID As String = rowCSD("AcStockUOMID").ToString
                    Dim strItemNotes As String = rowCSD("ItemNotes").ToString
                    'DONE: [2023-05-25] Mapping item qty to ItemQuantity (refund item qty will hold value in Column H, not Column I)
                    Dim decItemQuantity As Decimal = 0
                    Dim decItemPrice As Decimal = 0
                    Dim strItemDiscountAmount As String = rowCSD("ItemDiscountAmount").ToString
                    Dim decDiscountAmount As Decimal = 0
                    Dim decTotalExcludeDisc As Decimal = 0
                    Dim strIsItemGSTExclusive As String = "N"
                    Dim decItemGSTAmount As Decimal = 0
                    If Not String.IsNullOrEmpty(rowCSD("ItemQuantity").ToString) Then
                        ' Convert.ToDecimal reads the cell with the current culture. Non-numeric
                        ' text throws FormatException, which makes this method return False with
                        ' that message.
                        decItemQuantity = Convert.ToDecimal(rowCSD("ItemQuantity"))
                    End If
                    If Not String.IsNullOrEmpty(rowCSD("ItemPrice").ToString) Then
                        decItemPrice = Convert.ToDecimal(rowCSD("ItemPrice"))
                    End If
                    If Not String.IsNullOrEmpty(rowCSD("ItemDiscountAmount").ToString) Then
                        decDiscountAmount = Convert.ToDecimal(rowCSD("ItemDiscountAmount"))
                    End If
                    ' The defaults below hold when no stock row comes back, and with several rows
                    ' the last one wins. A returned row replaces the classification and tax type
                    ' even when those values are empty. An empty sales account, in contrast, falls
                    ' back to the company account further down.
                    Dim dtStockInfo As DataTable = SmartIntegrationLib.GetStockInfo(strAcCompanyID, strAcStockID, strAcStockUOMID, myDBConnection)
                    Dim strStockBarcode As String = String.Empty
                    ' Starts as the company sales account, so an item with no stock-info row still
                    ' has an account.
                    Dim strAccountNoSales As String = myCompanySetting.AccountNoSales

                    Dim strEInvoiceItemClassificationID As String = "022"
                    Dim strAcEInvoiceItemTaxTypeID As String = "06"

                    For Each rowStockInfo As DataRow In dtStockInfo.Rows
                        strStockBarcode = rowStockInfo("StockBarcode").ToString
                        strAccountNoSales = rowStockInfo("AccountNoSales").ToString
                        strEInvoiceItemClassificationID = rowStockInfo("AcEInvoiceItemClassificationID").ToString
                        strAcEInvoiceItemTaxTypeID = rowStockInfo("AcEInvoiceItemTaxTypeID").ToString
                    Next

                    Dim itemAcCSD As AcCSD
                    itemAcCSD = New AcCSD

                    ' Lines carry the header's document number; they are tied to it only through
                    ' DocumentNo and ItemNo.
                    itemAcCSD.DocumentNo = myAcCSM.DocumentNo
                    itemAcCSD.ItemNo = imod
                    itemAcCSD.RecNo = String.Empty

                    itemAcCSD.ItemDisplaySeq = imod
                    itemAcCSD.AcCompanyID = strAcCompanyID

                    itemAcCSD.AcStockID = strAcStockID
                    itemAcCSD.AcStockUOMID = strAcStockUOMID
                    ' Empty unless stock info returned a row.
                    itemAcCSD.StockBarcode = strStockBarcode

                    itemAcCSD.ItemNotes = strItemNotes
                    itemAcCSD.ItemQuantity = decItemQuantity
                    itemAcCSD.ItemPrice = decItemPrice
                    ' ItemAmount is price times quantity before any discount. For example, 3 at
                    ' 25.00 gives 75.00.
                    itemAcCSD.ItemAmount = decItemPrice * decItemQuantity

                    ' ItemDiscountType receives the discount amount as text formatted by the
                    ' current culture, not a type code.
                    itemAcCSD.ItemDiscountType = decDiscountAmount.ToString
                    itemAcCSD.ItemDiscountAmount = decDiscountAmount
                    ' Only the first discount slot is used; it holds the whole amount and every
                    ' percent field stays 0.
                    itemAcCSD.ItemDiscount1Amount = itemAcCSD.ItemDiscountAmount
                    itemAcCSD.ItemDiscount2Amount = 0
                    itemAcCSD.ItemDiscount3Amount = 0
                    itemAcCSD.ItemDiscount1Percent = 0
                    itemAcCSD.ItemDiscount2Percent = 0
                    itemAcCSD.ItemDiscount3Percent = 0

                    ' A refund line carries a negative quantity, so the discount is added back to
                    ' keep it as a reduction of the refund. A sale of 3 at 25.00 with a 5.00
                    ' discount totals 70.00. A refund of -2 at 25.00 with a 5.00 discount gives an
                    ' amount of -50.00 and a total of -45.00.
                    If itemAcCSD.ItemQuantity < 0 Then
                        itemAcCSD.ItemTotal = itemAcCSD.ItemAmount + itemAcCSD.ItemDiscountAmount
                    Else
                        itemAcCSD.ItemTotal = itemAcCSD.ItemAmount - itemAcCSD.ItemDiscountAmount
                    End If

                    itemAcCSD.ItemPromotionPrice = 0
                    ' Every line inherits the header's salesman, including the NA fallback.
                    itemAcCSD.AcSalesmanID = myAcCSM.AcSalesmanID
                    itemAcCSD.AcDiscountCode = String.Empty
                    itemAcCSD.DiscountReason = String.Empty
                    itemAcCSD.VoidReason = String.Empty

                    itemAcCSD.CreateBy = syncUser
                    itemAcCSD.CreateDate = syncNow
                    itemAcCSD.EditBy = syncUser
                    itemAcCSD.EditDate = syncNow
                    itemAcCSD.Stamp = 0

                    ' Lines carry no match data, even for a credit note; the link to the original
                    ' sale is kept only on the header.
                    itemAcCSD.AcTaxID = String.Empty
                    itemAcCSD.MatchIsActive = "N"
                    itemAcCSD.MatchType = String.Empty
                    itemAcCSD.MatchDocumentNo = String.Empty
                    itemAcCSD.MatchItemNo = 0

                    itemAcCSD.ItemIsGSTInclusive = strIsItemGSTExclusive

                    itemAcCSD.ItemIsCapitalGoods = "N"

                    ' No GST is applied: the percent and GST amount are zero. The with-GST and
                    ' without-GST figures therefore equal the plain price, discount and total,
                    ' which is why AmountNet equals the sum of ItemTotal.
                    itemAcCSD.ItemGSTPercent = 0
                    itemAcCSD.ItemPriceInput = itemAcCSD.ItemPrice
                    itemAcCSD.ItemPriceWithGST = itemAcCSD.ItemPrice
                    itemAcCSD.ItemPriceWithoutGST = itemAcCSD.ItemPrice
                    itemAcCSD.ItemDiscountAmountWithGST = itemAcCSD.ItemDiscountAmount
                    itemAcCSD.ItemDiscountAmountWithoutGST = itemAcCSD.ItemDiscountAmount
                    itemAcCSD.ItemTotalWithGST = itemAcCSD.ItemTotal
                    itemAcCSD.ItemTotalWithoutGST = itemAcCSD.ItemTotal
                    itemAcCSD.ItemGSTAmount = decItemGSTAmount
                    itemAcCSD.ItemLocalGSTAmount = decItemGSTAmount

                    If strAccountNoSales = String.Empty Then
                        ' strAccountNoSales can be empty only when a stock-info row returned an
                        ' empty AccountNoSales, and that case falls back to the company account
                        ' here.
                        itemAcCSD.AccountNoItem = myCompanySetting.AccountNoSales
                    Else
                        itemAcCSD.AccountNoItem = strAccountNoSales
                    End If

                    ' The GST account is always the company's output control account, though the
                    ' GST amount on each line is 0.
                    itemAcCSD.AccountNoGST = myCompanySetting.AccountNoGSTOutputControl

                    itemAcCSD.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                    itemAcCSD.AcAccountJobID = myCompanySetting.AcAccountJobID
                    itemAcCSD.AcDocumentChannelID = Nothing
                    itemAcCSD.AcSalesmanID02 = String.Empty
                    itemAcCSD.SalesmanCommissionAmount = 0
                    itemAcCSD.SalesmanCommissionAmount02 = 0
                    itemAcCSD.AcTariffID = String.Empty
                    itemAcCSD.ItemRemark3 = String.Empty

                    ' Either the stock's own classification or the default set before the stock
                    ' lookup.
                    itemAcCSD.AcEInvoiceItemClassificationID = strEInvoiceItemClassificationID

                    ' The e-invoice description is capped at 300 characters, while ItemNotes
                    ' itself is stored in full.
                    If itemAcCSD.ItemNotes.Length <= 300 Then
                        itemAcCSD.EInvoiceItemDescription = itemAcCSD.ItemNotes
                    Else
                        itemAcCSD.EInvoiceItemDescription = itemAcCSD.ItemNotes.Substring(0, 300)
                    End If

                    ' Unit price, tax rate and tax amount mirror the plain price, the 0 GST
                    ' percent and the 0 GST amount.
                    itemAcCSD.EInvoiceItemUnitPrice = itemAcCSD.ItemPriceWithoutGST
                    itemAcCSD.AcEInvoiceItemTaxTypeID = strAcEInvoiceItemTaxTypeID
                    itemAcCSD.EInvoiceItemTaxRate = itemAcCSD.ItemGSTPercent
                    itemAcCSD.EInvoiceItemTaxAmount = itemAcCSD.ItemGSTAmount
                    itemAcCSD.EInvoiceItemTaxExemptionDetails = String.Empty
                    itemAcCSD.EInvoiceItemAmountExemptedFromTax = 0 'Optional Only
                    ' The subtotal is taken before the discount (75.00 in the example above) and
                    ' the total excluding tax after it (70.00).
                    itemAcCSD.EInvoiceItemSubTotal = itemAcCSD.ItemPriceWithoutGST * itemAcCSD.ItemQuantity
                    itemAcCSD.EInvoiceItemTotalExcludingTax = itemAcCSD.ItemTotalWithoutGST

                    itemAcCSD.EInvoiceItemQuantity = itemAcCSD.ItemQuantity
                    ' The measurement is capped at 5 characters, so a 7-character UOM such as
                    ' "PACK-12" becomes "PACK-".
                    If itemAcCSD.AcStockUOMID.Length <= 5 Then
                        itemAcCSD.EInvoiceItemMeasurement = itemAcCSD.AcStockUOMID
                    Else
                        itemAcCSD.EInvoiceItemMeasurement = itemAcCSD.AcStockUOMID.Substring(0, 5)
                    End If
                    itemAcCSD.EInvoiceItemDiscountRate = 0 'Optional Only
                    itemAcCSD.EInvoiceItemDiscountAmount = itemAcCSD.ItemDiscountAmount
                    itemAcCSD.EInvoiceItemFeeChargeRate = 0 'Optional Only
                    itemAcCSD.EInvoiceItemFeeChargeAmount = 0 'Optional Only

                    itemAcCSD.EInvoiceItemProductTariffCode = String.Empty
                    itemAcCSD.AcEInvoiceItemOriginCountryID = String.Empty 'Optional Only
                    itemAcCSD.AcINCardPointExemptID = String.Empty 'Optional Only

                    'Reverse the effect of total and tax amount for document type 04
                    If myAcCSM.AcEInvoiceDocumentTypeID.Equals("04") Then
                        ' For a credit note the e-invoice figures are turned positive from the
                        ' negative refund line: quantity -2 at 25.00 with a 5.00 discount gives
                        ' quantity 2, subtotal 50.00 and total excluding tax 45.00, while the
                        ' discount stays 5.00 unsigned. ItemQuantity, ItemAmount and ItemTotal on
                        ' the line keep their negative signs.
                        itemAcCSD.EInvoiceItemTaxAmount = itemAcCSD.ItemGSTAmount * -1
                        itemAcCSD.EInvoiceItemSubTotal = (itemAcCSD.ItemPriceWithoutGST * itemAcCSD.ItemQuantity) * -1
                        itemAcCSD.EInvoiceItemTotalExcludingTax = itemAcCSD.ItemTotalWithoutGST * -1
                        itemAcCSD.EInvoiceItemDiscountAmount = itemAcCSD.ItemDiscountAmount
                        itemAcCSD.EInvoiceItemAmountExemptedFromTax = 0
                        itemAcCSD.EInvoiceItemQuantity = itemAcCSD.ItemQuantity * -1
                    End If

                    myAcCSD.Add(itemAcCSD)

                Next
                'End of item

                'Payment
                imod = 0
                For Each rowCSMPayment As DataRow In paramCSMPayment.Rows
                    imod = imod + 1
                    Dim strAcPaymentCode As String = rowCSMPayment("AcPaymentCode").ToString

                    Dim decAmount As Decimal = 0
                    Dim strCardNo As String = rowCSMPayment("CardNo").ToString
                    ' Card numbers longer than 50 characters keep their first 50.
                    If strCardNo.Length > 50 Then
                        strCardNo = strCardNo.Substring(0, 50)
                    End If
                    Dim strApprovalCode As String = rowCSMPayment("ApprovalCode").ToString
                    If Not String.IsNullOrEmpty(rowCSMPayment("Amount").ToString) Then
                        ' A blank amount stays 0; non-numeric text throws and fails the
                        ' calculation.
                        decAmount = Convert.ToDecimal(rowCSMPayment("Amount"))
                    End If

                    Dim itemAcCSMPayment As AcCSMPayment = New AcCSMPayment
                    ' This new AcPayment is replaced by the one GetAcPayment returns. If that call
                    ' throws, the exception reaches this method's Catch and the calculation fails.
                    Dim myAcPayment As AcPayment = New AcPayment
                    ' The payment type and the e-invoice exclusion flag both come from the
                    ' AcPayment record for this code.
                    myAcPayment = GetAcPayment(strAcPaymentCode, myDBConnection)

                    itemAcCSMPayment.DocumentNo = myAcCSM.DocumentNo
                    ' Payment numbers restart at 1 for each document and follow the order of the
                    ' filtered sheet 3 rows.
                    itemAcCSMPayment.ItemNo = imod
                    itemAcCSMPayment.AcPaymentCode = strAcPaymentCode
                    ' The payment check in DoSyncData means GetAcPayment normally finds a row for
                    ' this code.
                    itemAcCSMPayment.PaymentType = myAcPayment.PaymentType
                    itemAcCSMPayment.Amount = decAmount
                    itemAcCSMPayment.CardNo = strCardNo
                    itemAcCSMPayment.ApprovalCode = strApprovalCode

                    ' Bank charges, bank name and card name are not in the import and are stored
                    ' as 0 and empty.
                    itemAcCSMPayment.BankCharges = 0
                    itemAcCSMPayment.BankName = String.Empty
                    itemAcCSMPayment.CardName = String.Empty
                    ' The exclusion flag copied here is what the prepayment sum further down
                    ' filters on.
                    itemAcCSMPayment.IsExcludeEInvoiceAmount = myAcPayment.IsExcludeEInvoiceAmount

                    myAcCSMPayment.Add(itemAcCSMPayment)

                Next
                'End of Payment

                myAcCSM.AmountGross = myAcCSD.Sum(Function(x) x.ItemTotal)
                ' With a 75.00 line carrying a 5.00 discount and a 29.98 line, AmountGross is
                ' 99.98, the discount total 5.00 and the pre-discount amount total 104.98.
                myAcCSM.AmountItemDiscountTotal = myAcCSD.Sum(Function(x) x.ItemDiscountAmount)
                myAcCSM.AmountItemAmountTotal = myAcCSD.Sum(Function(x) x.ItemAmount)
                ' AmountNet sums the lines after discount, and AmountFinal adds the cent balance.
                ' Lines of 70.00 and 29.98 with a cent balance of 0.02 give AmountNet 99.98 and
                ' AmountFinal 100.00, the figure DoSyncData compares with the payment total.
                myAcCSM.AmountNet = myAcCSD.Sum(Function(x) x.ItemTotalWithGST)
                myAcCSM.AmountCentBalance = decAmountCentBalance
                myAcCSM.AmountFinal = myAcCSM.AmountNet + myAcCSM.AmountCentBalance

                'Calculate Amount Cash & Card
                Dim decAmountCash As Decimal
                Dim decAmountCard As Decimal
                Dim decAmountOther As Decimal

                ' Payments are split by PaymentType. CASH and CARD go into their own amounts, and
                ' everything except CASH, CARD and CHEQUE goes into AmountOther, so cheques count
                ' in none of the three. For example, CASH 50, CARD 30 and CHEQUE 20 give 50, 30
                ' and 0. The comparison is exact and case-sensitive. With no payment rows these
                ' fields are left as AcCSM creates them.
                If myAcCSMPayment.Count > 0 Then
                    decAmountCash = myAcCSMPayment.Where(Function(p) p.PaymentType = "CASH").Sum(Function(p) p.Amount)
                    decAmountCard = myAcCSMPayment.Where(Function(p) p.PaymentType = "CARD").Sum(Function(p) p.Amount)
                    decAmountOther = myAcCSMPayment.Where(Function(p) p.PaymentType <> "CASH" AndAlso p.PaymentType <> "CARD" AndAlso p.PaymentType <> "CHEQUE").Sum(Function(p) p.Amount)

                    If Not IsDBNull(decAmountCash) Then
                        myAcCSM.AmountCash = decAmountCash
                    End If

                    If Not IsDBNull(decAmountCard) Then
                        myAcCSM.AmountCard = decAmountCard
                    End If

                    If Not IsDBNull(decAmountOther) Then
                        myAcCSM.AmountOther = decAmountOther
                    End If

                End If

                ' The per-tax-type document amounts stay 0 because no line carries tax.
                myAcCSM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcCSM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myAcCSM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myAcCSM.EInvoiceDocumentAmountExemptedFromTax = 0

                ' AmountDiscount is not assigned anywhere in this method, so the total discount is
                ' the line discount sum plus whatever value AcCSM holds for it.
                myAcCSM.EInvoiceTotalDiscountValue = myAcCSM.AmountItemDiscountTotal + myAcCSM.AmountDiscount
                myAcCSM.EInvoiceTotalFeeChargeAmount = 0
                myAcCSM.EInvoiceRoundingAmount = myAcCSM.EInvoiceRoundingAmount

                ' AmountGSTTotal is not assigned in this method, so the total tax is whatever
                ' value AcCSM holds for it.
                myAcCSM.EInvoiceTotalTaxAmount = myAcCSM.AmountGSTTotal

                ' With the lines from the example above, the net amount is the pre-discount 104.98
                ' and the including-tax total is AmountNet, 99.98; the excluding-tax total is
                ' 104.98 less AmountDiscount.
                myAcCSM.EInvoiceTotalNetAmount = myAcCSM.AmountItemAmountTotal  'Total Amount before tax and charges
                myAcCSM.EInvoiceTotalExcludingTax = myAcCSM.AmountItemAmountTotal - myAcCSM.AmountDiscount 'Net with all discount excluding tax (+ additional fee - additional discount())
                myAcCSM.EInvoiceTotalIncludingTax = myAcCSM.AmountNet 'Net with all discount including tax (+ additional fee - additional discount())
                ' Payments whose method has IsExcludeEInvoiceAmount "Y" count as prepaid and
                ' reduce the payable amount. With AmountFinal 100.00 and a 30.00 excluded payment,
                ' payable is 70.00 and the prepayment is 30.00 less AmountOtherBalance. An
                ' excluded 120.00 gives a payable of 0, because the branch below never lets it go
                ' negative.
                Dim decPayment As Decimal = 0
                decPayment = myAcCSMPayment.Where(Function(x) x.IsExcludeEInvoiceAmount = "Y").Sum(Function(x) x.Amount)
                decPayment = Convert.ToDecimal(decPayment)

                ' AmountOtherBalance is not assigned in this method either, so the prepayment is
                ' the excluded-payment sum less whatever value AcCSM holds there.
                myAcCSM.EInvoicePrePaymentAmount = decPayment - myAcCSM.AmountOtherBalance 'Prepaid amount placeholder 

                If myAcCSM.AmountFinal >= decPayment Then
                    myAcCSM.EInvoiceTotalPayableAmount = Convert.ToDecimal(myAcCSM.AmountFinal) - decPayment 'Total payable amount placeholder
                Else
                    myAcCSM.EInvoiceTotalPayableAmount = 0
                End If

                'Reverse the effect of total and tax amount for document type 04
                If myAcCSM.AcEInvoiceDocumentTypeID.Equals("04") Then
                    ' A credit note overwrites every total computed above with its sign flipped.
                    ' One refund line of -2 at 25.00 with a 5.00 discount and no cent balance
                    ' gives excluding-tax 50.00 from the -50.00 amount total, and including-tax,
                    ' net and payable of 45.00; payable here ignores any excluded payments, and
                    ' net comes from AmountNet rather than the pre-discount total used for
                    ' invoices.
                    myAcCSM.EInvoiceTotalExcludingTax = myAcCSM.AmountItemAmountTotal * -1
                    myAcCSM.EInvoiceTotalIncludingTax = myAcCSM.AmountFinal * -1
                    ' Math.Abs keeps the discount positive whatever sign the sum has, so a 5.00
                    ' refund discount is reported as 5.00.
                    myAcCSM.EInvoiceTotalDiscountValue = Math.Abs(myAcCSM.AmountItemDiscountTotal + myAcCSM.AmountDiscount)
                    myAcCSM.EInvoiceTotalFeeChargeAmount = myAcCSM.EInvoiceAdditionalFeeAmount * -1
                    myAcCSM.EInvoiceTotalTaxAmount = myAcCSM.AmountGSTTotal * -1
                    myAcCSM.EInvoiceTotalNetAmount = myAcCSM.AmountNet * -1
                    myAcCSM.EInvoiceTotalPayableAmount = myAcCSM.AmountFinal * -1
                    ' The rounding amount is the cent balance with its sign flipped, so -0.02
                    ' becomes 0.02.
                    myAcCSM.EInvoiceRoundingAmount = myAcCSM.AmountCentBalance * -1
                    ' This pass sets on every line the same values already set while each line was
                    ' built, so the lines end up the same either way.
                    For Each item As AcCSD In myAcCSD
                        item.EInvoiceItemTaxAmount = item.ItemGSTAmount * -1
                        item.EInvoiceItemSubTotal = (item.ItemPriceWithoutGST * item.ItemQuantity) * -1
                        item.EInvoiceItemTotalExcludingTax = item.ItemTotalWithoutGST * -1
                        item.EInvoiceItemDiscountAmount = item.ItemDiscountAmount
                        item.EInvoiceItemAmountExemptedFromTax = 0
                        item.EInvoiceItemQuantity = item.ItemQuantity * -1
                    Next
                End If

                ' Outputs are set only after a row is fully built. On an exception the caller
                ' keeps the objects it passed in, and with several header rows the last row wins.
                paramAcCSM = myAcCSM
                paramAcCSD = myAcCSD
                paramAcCSMPayment = myAcCSMPayment

            Next

            ' Reached only when every header row was built. With no header rows at all it still
            ' returns True and the caller's objects are left untouched.
            bIsCalculateSuccess = True
        Catch ex As Exception
            ' Errors are returned as message text only; the caller decides whether to throw.
            paramError = ex.Message
            bIsCalculateSuccess = False
        End Try

        Return bIsCalculateSuccess
    End Function
    ''' <summary>
    ''' Inserts the built header, lines and payments as new rows in AcCSM, AcCSD and AcCSMPayment.
    ''' On failure it returns False with the message in paramError.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCSM As AcCSM, ByRef paramMyAcCSD As List(Of AcCSD), ByRef paramMyAcCSMPayment As List(Of AcCSMPayment), ByRef paramError As String) As Boolean

        Dim bIsSaveSuccess As Boolean = False
        Try

            ' "WHERE 1 = 2" returns no rows but still brings back the table schema. This gives
            ' NewRow every column and lets SqlCommandBuilder build the INSERT statements. Fill
            ' opens and closes oDBConnection itself; the inserts run on the opened connection.
            Dim strAcCSMSQL As String = "SELECT * FROM AcCSM WHERE 1 = 2"
            Dim strAcCSDSQL As String = "SELECT * FROM AcCSD WHERE 1 = 2"
            Dim strAcCSMPaymentSQL As String = "SELECT * FROM AcCSMPayment WHERE 1 = 2"

            'Open Database Connection
            Using oDBConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                ' Each adapter is bound to its own table's SELECT and paired with a
                ' SqlCommandBuilder, which later derives that table's INSERT from the SELECT's
                ' schema.
                Dim daCSM As New SqlClient.SqlDataAdapter(strAcCSMSQL, oDBConnection)
                Dim cmdCSM As New SqlClient.SqlCommandBuilder(daCSM)

                Dim daCSD As New SqlClient.SqlDataAdapter(strAcCSDSQL, oDBConnection)
                Dim cmdCSD As New SqlClient.SqlCommandBuilder(daCSD)

                Dim daCSMPayment As New SqlClient.SqlDataAdapter(strAcCSMPaymentSQL, oDBConnection)
                Dim cmdCSMPayment As New SqlClient.SqlCommandBuilder(daCSMPayment)


                Dim stDocument As New DataTable("AcCSM")
                daCSM.Fill(stDocument)

                Dim stDocDetail As New DataTable("AcCSD")
                daCSD.Fill(stDocDetail)

                Dim stDocPayment As New DataTable("AcCSMPayment")
                daCSMPayment.Fill(stDocPayment)

                ' Columns not assigned below stay DBNull in the new row.
                Dim nrowDoc As DataRow = stDocument.NewRow

                ' Every assignment names a database column; a name missing from the table makes
                ' the indexer throw ArgumentException, and the save fails before any INSERT is
                ' sent.
                nrowDoc("DocumentNo") = paramMyAcCSM.DocumentNo
                nrowDoc("AcCompanyID") = paramMyAcCSM.AcCompanyID
                nrowDoc("AcLocationID") = paramMyAcCSM.AcLocationID
                nrowDoc("AcTerminalID") = paramMyAcCSM.AcTerminalID
                nrowDoc("AcCustomerID") = paramMyAcCSM.AcCustomerID
                nrowDoc("AcSalesmanID") = paramMyAcCSM.AcSalesmanID
                nrowDoc("DocumentDate") = paramMyAcCSM.DocumentDate
                nrowDoc("DocumentTime") = paramMyAcCSM.DocumentTime
                nrowDoc("DocumentStatus") = paramMyAcCSM.DocumentStatus
                nrowDoc("AcPersonalID") = paramMyAcCSM.AcPersonalID
                nrowDoc("DocumentRemark") = paramMyAcCSM.DocumentRemark
                nrowDoc("TableNo") = paramMyAcCSM.TableNo
                nrowDoc("PaxCount") = paramMyAcCSM.PaxCount
                ' Cash, card and other amounts are the payment-type splits worked out in
                ' DoCalculate.
                nrowDoc("AmountCash") = paramMyAcCSM.AmountCash
                nrowDoc("AmountCard") = paramMyAcCSM.AmountCard
                nrowDoc("AmountOther") = paramMyAcCSM.AmountOther
                ' AmountChange, AmountDiscount and the government tax, service charge and bank
                ' charge amounts are not set by DoCalculate, so they are written with whatever
                ' values AcCSM holds for them.
                nrowDoc("AmountChange") = paramMyAcCSM.AmountChange
                nrowDoc("AmountGross") = paramMyAcCSM.AmountGross
                nrowDoc("AmountDiscount") = paramMyAcCSM.AmountDiscount
                nrowDoc("AmountGovernmentTax") = paramMyAcCSM.AmountGovernmentTax
                nrowDoc("AmountServiceCharge") = paramMyAcCSM.AmountServiceCharge
                nrowDoc("AmountBankCharge") = paramMyAcCSM.AmountBankCharge
                nrowDoc("AmountCentBalance") = paramMyAcCSM.AmountCentBalance
                nrowDoc("AmountNet") = paramMyAcCSM.AmountNet
                ' AcDiscountCode and DiscountReason on the header are likewise not set by
                ' DoCalculate.
                nrowDoc("AcDiscountCode") = paramMyAcCSM.AcDiscountCode
                nrowDoc("DiscountReason") = paramMyAcCSM.DiscountReason
                nrowDoc("RefundReceiptNo") = paramMyAcCSM.RefundReceiptNo
                nrowDoc("CreateBy") = paramMyAcCSM.CreateBy
                nrowDoc("CreateDate") = paramMyAcCSM.CreateDate
                nrowDoc("EditBy") = paramMyAcCSM.EditBy
                nrowDoc("EditDate") = paramMyAcCSM.EditDate
                nrowDoc("Stamp") = paramMyAcCSM.Stamp
                nrowDoc("AmountFinal") = paramMyAcCSM.AmountFinal

                nrowDoc("IsDepositTransaction") = paramMyAcCSM.IsDepositTransaction
                nrowDoc("IsEnableGST") = paramMyAcCSM.IsEnableGST

                ' The GST amount columns here, the service-charge tax fields and IsGSTFullTaxInv
                ' below are not assigned in DoCalculate; their values come from AcCSM as
                ' constructed.
                nrowDoc("AmountGST") = paramMyAcCSM.AmountGST
                nrowDoc("AmountLocalGST") = paramMyAcCSM.AmountLocalGST
                nrowDoc("AmountGSTExclusive") = paramMyAcCSM.AmountGSTExclusive
                nrowDoc("AmountLocalGSTExclusive") = paramMyAcCSM.AmountLocalGSTExclusive

                nrowDoc("AcTaxIDServiceCharge") = paramMyAcCSM.AcTaxIDServiceCharge
                nrowDoc("IsServiceChargeCompoundTax") = paramMyAcCSM.IsServiceChargeCompoundTax
                nrowDoc("AmountServiceChargeGSTAmount") = paramMyAcCSM.AmountServiceChargeGSTAmount
                nrowDoc("AmountServiceChargeWithGSTAmount") = paramMyAcCSM.AmountServiceChargeWithGSTAmount
                nrowDoc("AmountServiceChargeWithoutGSTAmount") = paramMyAcCSM.AmountServiceChargeWithoutGSTAmount

                nrowDoc("AcCountryID") = paramMyAcCSM.AcCountryID

                nrowDoc("AmountItemAmountTotal") = paramMyAcCSM.AmountItemAmountTotal
                nrowDoc("AmountItemDiscountTotal") = paramMyAcCSM.AmountItemDiscountTotal
                nrowDoc("AmountGSTTotal") = paramMyAcCSM.AmountGSTTotal
                nrowDoc("AmountOtherBalance") = paramMyAcCSM.AmountOtherBalance
                nrowDoc("AcAccountDepartmentID") = paramMyAcCSM.AcAccountDepartmentID
                nrowDoc("AcAccountJobID") = paramMyAcCSM.AcAccountJobID
                nrowDoc("AccountNoBankCharge") = paramMyAcCSM.AccountNoBankCharge
                nrowDoc("AccountNoServiceCharge") = paramMyAcCSM.AccountNoServiceCharge
                nrowDoc("AccountNoDiscount") = paramMyAcCSM.AccountNoDiscount
                nrowDoc("AccountNoTax") = paramMyAcCSM.AccountNoTax
                nrowDoc("AccountNoRoundCent") = paramMyAcCSM.AccountNoRoundCent
                nrowDoc("AccountNoOtherBalance") = paramMyAcCSM.AccountNoOtherBalance
                nrowDoc("AccountNoSalesCashCollect") = paramMyAcCSM.AccountNoSalesCashCollect
                nrowDoc("AccountNoServiceChargeGST") = paramMyAcCSM.AccountNoServiceChargeGST

                nrowDoc("IsGSTFullTaxInv") = paramMyAcCSM.IsGSTFullTaxInv
                nrowDoc("ShipToRemark") = paramMyAcCSM.ShipToRemark
                nrowDoc("ShipToShipVia") = paramMyAcCSM.ShipToShipVia
                nrowDoc("ShipToAddress1") = paramMyAcCSM.ShipToAddress1
                nrowDoc("ShipToAddress2") = paramMyAcCSM.ShipToAddress2
                nrowDoc("ShipToAddress3") = paramMyAcCSM.ShipToAddress3
                nrowDoc("ShipToAddress4") = paramMyAcCSM.ShipToAddress4
                nrowDoc("ShipToPhone1") = paramMyAcCSM.ShipToPhone1
                nrowDoc("ShipToPhone2") = paramMyAcCSM.ShipToPhone2
                nrowDoc("ShipToFax") = paramMyAcCSM.ShipToFax
                nrowDoc("ShipToContact1") = paramMyAcCSM.ShipToContact1
                nrowDoc("ShipToContact2") = paramMyAcCSM.ShipToContact2
                nrowDoc("ShipToAttention") = paramMyAcCSM.ShipToAttention

                nrowDoc("IsRoundCent") = paramMyAcCSM.IsRoundCent
                nrowDoc("ExportDeclarationNumber") = paramMyAcCSM.ExportDeclarationNumber

                ' Channel IDs are not set on the header by DoCalculate.
                nrowDoc("AcDocumentChannelID") = paramMyAcCSM.AcDocumentChannelID
                nrowDoc("AcDocumentChannelOrderID") = paramMyAcCSM.AcDocumentChannelOrderID

                'DONE: [2023-07-03] Insert GST-related info (GST config in menu Company Setting and tab 2 in CusDOsEInvoiceMY)
                nrowDoc("IsEnableSVT") = paramMyAcCSM.IsEnableSVT
                nrowDoc("IsEnableSLT") = paramMyAcCSM.IsEnableSLT
                nrowDoc("SSTExemptionCertNumber") = paramMyAcCSM.SSTExemptionCertNumber

                nrowDoc("AcShippingMethodID") = paramMyAcCSM.AcShippingMethodID

                'DONE: [2023-07-04] Insert E-INVOICE MALAYSIA related info (E-INVOICE MALAYSIA config in menu Company Setting and tab 3 in CusDOsEInvoiceMY)
                nrowDoc("IsEnableEInvoiceMYS") = paramMyAcCSM.IsEnableEInvoiceMYS
                nrowDoc("AcEInvoiceDocumentFlowID") = paramMyAcCSM.AcEInvoiceDocumentFlowID
                nrowDoc("AcEInvoiceDocumentStatusID") = paramMyAcCSM.AcEInvoiceDocumentStatusID
                nrowDoc("AcEInvoiceDocumentOverallStatusID") = paramMyAcCSM.AcEInvoiceDocumentOverallStatusID

                ' An empty date has to be written as DBNull.Value, because a DataRow does not take
                ' Nothing for a date column.
                If paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    nrowDoc("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    nrowDoc("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If

                ' Every optional date below follows this same pattern. Dates such as EInvoiceDate,
                ' which DoCalculate always sets, are assigned directly without the check.
                If paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    nrowDoc("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    nrowDoc("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If

                If paramMyAcCSM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    nrowDoc("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    nrowDoc("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCSM.ConsolidatedEInvoiceScheduledSubmitDate
                End If

                If paramMyAcCSM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    nrowDoc("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    nrowDoc("EInvoiceEligibleSubmitDateFrom") = paramMyAcCSM.EInvoiceEligibleSubmitDateFrom
                End If

                If paramMyAcCSM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    nrowDoc("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    nrowDoc("EInvoiceEligibleSubmitDateTo") = paramMyAcCSM.EInvoiceEligibleSubmitDateTo
                End If

                If paramMyAcCSM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    nrowDoc("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    nrowDoc("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCSM.EInvoiceEligibleScheduledSubmitDate
                End If

                If paramMyAcCSM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    nrowDoc("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    nrowDoc("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCSM.EInvoiceEligibleRequestRejectDateFrom
                End If

                If paramMyAcCSM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    nrowDoc("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    nrowDoc("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCSM.EInvoiceEligibleRequestRejectDateTo
                End If

                If paramMyAcCSM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    nrowDoc("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    nrowDoc("EInvoiceEligibleCancelDateFrom") = paramMyAcCSM.EInvoiceEligibleCancelDateFrom
                End If

                If paramMyAcCSM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    nrowDoc("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    nrowDoc("EInvoiceEligibleCancelDateTo") = paramMyAcCSM.EInvoiceEligibleCancelDateTo
                End If

                nrowDoc("IsConsolidatedEInvoice") = paramMyAcCSM.IsConsolidatedEInvoice
                nrowDoc("EInvoiceDocumentNumber_Consolidated") = paramMyAcCSM.EInvoiceDocumentNumber_Consolidated
                nrowDoc("EInvoiceRegName_Supplier") = paramMyAcCSM.EInvoiceRegName_Supplier
                nrowDoc("EInvoiceRegName_Buyer") = paramMyAcCSM.EInvoiceRegName_Buyer
                nrowDoc("EInvoiceRegTIN_Supplier") = paramMyAcCSM.EInvoiceRegTIN_Supplier
                nrowDoc("EInvoiceRegNumber_Supplier") = paramMyAcCSM.EInvoiceRegNumber_Supplier
                nrowDoc("EInvoiceSupplierIsMalaysian") = paramMyAcCSM.EInvoiceSupplierIsMalaysian
                nrowDoc("EInvoiceSupplierRegType") = paramMyAcCSM.EInvoiceSupplierRegType
                nrowDoc("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCSM.EInvoiceSupplierRegNumber_NRIC
                nrowDoc("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCSM.EInvoiceSupplierRegNumber_PASSPORT
                nrowDoc("EInvoiceSupplierRegNumber_BRN") = paramMyAcCSM.EInvoiceSupplierRegNumber_BRN
                nrowDoc("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCSM.EInvoiceSupplierRegNumber_ARMY
                nrowDoc("EInvoiceRegSSTNumber_Supplier") = paramMyAcCSM.EInvoiceRegSSTNumber_Supplier
                nrowDoc("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCSM.EInvoiceRegTourismTaxRegNumber_Supplier
                nrowDoc("EInvoiceRegEmail_Supplier") = paramMyAcCSM.EInvoiceRegEmail_Supplier
                nrowDoc("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCSM.AcEInvoiceSupplierMSICID_Supplier
                nrowDoc("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCSM.EInvoiceRegBusinessActivityDescription_Supplier
                nrowDoc("EInvoiceRegTIN_Buyer") = paramMyAcCSM.EInvoiceRegTIN_Buyer
                nrowDoc("EInvoiceRegNumber_Buyer") = paramMyAcCSM.EInvoiceRegNumber_Buyer
                nrowDoc("EInvoiceBuyerIsMalaysian") = paramMyAcCSM.EInvoiceBuyerIsMalaysian
                nrowDoc("EInvoiceBuyerRegType") = paramMyAcCSM.EInvoiceBuyerRegType
                nrowDoc("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCSM.EInvoiceBuyerRegNumber_NRIC
                nrowDoc("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCSM.EInvoiceBuyerRegNumber_PASSPORT
                nrowDoc("EInvoiceBuyerRegNumber_BRN") = paramMyAcCSM.EInvoiceBuyerRegNumber_BRN
                nrowDoc("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCSM.EInvoiceBuyerRegNumber_ARMY
                nrowDoc("EInvoiceRegSSTNumber_Buyer") = paramMyAcCSM.EInvoiceRegSSTNumber_Buyer
                nrowDoc("EInvoiceRegEmail_Buyer") = paramMyAcCSM.EInvoiceRegEmail_Buyer
                nrowDoc("EInvoiceAddressLine0_Supplier") = paramMyAcCSM.EInvoiceAddressLine0_Supplier
                nrowDoc("EInvoiceAddressLine1_Supplier") = paramMyAcCSM.EInvoiceAddressLine1_Supplier
                nrowDoc("EInvoiceAddressLine2_Supplier") = paramMyAcCSM.EInvoiceAddressLine2_Supplier
                nrowDoc("EInvoiceAddressPostalZone_Supplier") = paramMyAcCSM.EInvoiceAddressPostalZone_Supplier
                nrowDoc("EInvoiceAddressCityName_Supplier") = paramMyAcCSM.EInvoiceAddressCityName_Supplier
                nrowDoc("AcEInvoiceAddressStateID_Supplier") = paramMyAcCSM.AcEInvoiceAddressStateID_Supplier
                nrowDoc("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCSM.AcEInvoiceAddressCountryID_Supplier
                nrowDoc("EInvoiceAddressLine0_Buyer") = paramMyAcCSM.EInvoiceAddressLine0_Buyer
                nrowDoc("EInvoiceAddressLine1_Buyer") = paramMyAcCSM.EInvoiceAddressLine1_Buyer
                nrowDoc("EInvoiceAddressLine2_Buyer") = paramMyAcCSM.EInvoiceAddressLine2_Buyer
                nrowDoc("EInvoiceAddressPostalZone_Buyer") = paramMyAcCSM.EInvoiceAddressPostalZone_Buyer
                nrowDoc("EInvoiceAddressCityName_Buyer") = paramMyAcCSM.EInvoiceAddressCityName_Buyer
                nrowDoc("AcEInvoiceAddressStateID_Buyer") = paramMyAcCSM.AcEInvoiceAddressStateID_Buyer
                nrowDoc("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCSM.AcEInvoiceAddressCountryID_Buyer
                nrowDoc("EInvoiceRegContactNumber_Supplier") = paramMyAcCSM.EInvoiceRegContactNumber_Supplier
                nrowDoc("EInvoiceRegContactNumber_Buyer") = paramMyAcCSM.EInvoiceRegContactNumber_Buyer
                nrowDoc("EInvoiceVersion") = paramMyAcCSM.EInvoiceVersion
                nrowDoc("AcEInvoiceDocumentTypeID") = paramMyAcCSM.AcEInvoiceDocumentTypeID
                nrowDoc("EInvoiceDocumentNumber") = paramMyAcCSM.EInvoiceDocumentNumber
                ' Empty for an invoice; for a credit note, the UUID looked up from the refund
                ' receipt number.
                nrowDoc("EInvoiceValidationUUID_Original") = paramMyAcCSM.EInvoiceValidationUUID_Original
                nrowDoc("EInvoiceCancelReason") = paramMyAcCSM.EInvoiceCancelReason
                ' Both are always set by DoCalculate, so they are written without the DBNull
                ' check.
                nrowDoc("EInvoiceDate") = paramMyAcCSM.EInvoiceDate
                nrowDoc("EInvoiceDateTime") = paramMyAcCSM.EInvoiceDateTime
                nrowDoc("EInvoiceIssuerDigitalSignature") = paramMyAcCSM.EInvoiceIssuerDigitalSignature
                nrowDoc("AcEInvoiceCurrencyID") = paramMyAcCSM.AcEInvoiceCurrencyID
                nrowDoc("EInvoiceCurrencyRate") = paramMyAcCSM.EInvoiceCurrencyRate
                nrowDoc("AcEInvoiceBillingFrequencyID") = paramMyAcCSM.AcEInvoiceBillingFrequencyID

                If Not (paramMyAcCSM.EInvoiceBillingPeriodStartDate Is Nothing) Then
                    nrowDoc("EInvoiceBillingPeriodStartDate") = paramMyAcCSM.EInvoiceBillingPeriodStartDate
                Else
                    nrowDoc("EInvoiceBillingPeriodStartDate") = DBNull.Value
                End If

                If Not (paramMyAcCSM.EInvoiceBillingPeriodEndDate Is Nothing) Then
                    nrowDoc("EInvoiceBillingPeriodEndDate") = paramMyAcCSM.EInvoiceBillingPeriodEndDate
                Else
                    nrowDoc("EInvoiceBillingPeriodEndDate") = DBNull.Value
                End If

                nrowDoc("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCSM.AcEInvoiceItemTaxTypeID_Document
                nrowDoc("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCSM.EInvoiceDocumentTaxAmountPerTaxType
                nrowDoc("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCSM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                nrowDoc("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCSM.EInvoiceDocumentTaxExemptionDetails
                nrowDoc("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCSM.EInvoiceDocumentAmountExemptedFromTax
                ' The e-invoice totals are written exactly as DoCalculate left them, after any
                ' credit-note sign reversal.
                nrowDoc("EInvoiceTotalExcludingTax") = paramMyAcCSM.EInvoiceTotalExcludingTax
                nrowDoc("EInvoiceTotalIncludingTax") = paramMyAcCSM.EInvoiceTotalIncludingTax
                nrowDoc("EInvoiceTotalNetAmount") = paramMyAcCSM.EInvoiceTotalNetAmount
                nrowDoc("EInvoiceTotalDiscountValue") = paramMyAcCSM.EInvoiceTotalDiscountValue
                nrowDoc("EInvoiceTotalFeeChargeAmount") = paramMyAcCSM.EInvoiceTotalFeeChargeAmount
                nrowDoc("EInvoiceTotalTaxAmount") = paramMyAcCSM.EInvoiceTotalTaxAmount
                nrowDoc("EInvoiceTotalPayableAmount") = paramMyAcCSM.EInvoiceTotalPayableAmount
                nrowDoc("EInvoiceRoundingAmount") = paramMyAcCSM.EInvoiceRoundingAmount
                nrowDoc("AcEInvoicePaymentModeID") = paramMyAcCSM.AcEInvoicePaymentModeID
                nrowDoc("EInvoiceSupplierBankAccountNumber") = paramMyAcCSM.EInvoiceSupplierBankAccountNumber
                nrowDoc("EInvoicePaymentTerms") = paramMyAcCSM.EInvoicePaymentTerms
                ' The excluded-payment sum less AmountOtherBalance, as computed in DoCalculate.
                nrowDoc("EInvoicePrePaymentAmount") = paramMyAcCSM.EInvoicePrePaymentAmount

                If Not (paramMyAcCSM.EInvoicePrePaymentDate Is Nothing) Then
                    nrowDoc("EInvoicePrePaymentDate") = paramMyAcCSM.EInvoicePrePaymentDate
                Else
                    nrowDoc("EInvoicePrePaymentDate") = DBNull.Value
                End If

                If Not (paramMyAcCSM.EInvoicePrePaymentDateTime Is Nothing) Then
                    nrowDoc("EInvoicePrePaymentDateTime") = paramMyAcCSM.EInvoicePrePaymentDateTime
                Else
                    nrowDoc("EInvoicePrePaymentDateTime") = DBNull.Value
                End If

                nrowDoc("EInvoicePrePaymentReferenceNumber") = paramMyAcCSM.EInvoicePrePaymentReferenceNumber
                nrowDoc("EInvoiceBillReferenceNumber") = paramMyAcCSM.EInvoiceBillReferenceNumber
                nrowDoc("EInvoiceIsShippingRecipientApplicable") = paramMyAcCSM.EInvoiceIsShippingRecipientApplicable
                nrowDoc("EInvoiceIsBillingSameAsShipping") = paramMyAcCSM.EInvoiceIsBillingSameAsShipping
                nrowDoc("EInvoiceShippingRecipientName") = paramMyAcCSM.EInvoiceShippingRecipientName
                nrowDoc("EInvoiceShippingRecipientAddressLine0") = paramMyAcCSM.EInvoiceShippingRecipientAddressLine0
                nrowDoc("EInvoiceShippingRecipientAddressLine1") = paramMyAcCSM.EInvoiceShippingRecipientAddressLine1
                nrowDoc("EInvoiceShippingRecipientAddressLine2") = paramMyAcCSM.EInvoiceShippingRecipientAddressLine2
                nrowDoc("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCSM.EInvoiceShippingRecipientAddressPostalZone
                nrowDoc("EInvoiceShippingRecipientAddressCityName") = paramMyAcCSM.EInvoiceShippingRecipientAddressCityName
                nrowDoc("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCSM.AcEInvoiceAddressStateID_ShippingRecipient
                nrowDoc("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCSM.AcEInvoiceAddressCountryID_ShippingRecipient
                nrowDoc("EInvoiceShippingRecipientTIN") = paramMyAcCSM.EInvoiceShippingRecipientTIN
                nrowDoc("EInvoiceShippingRecipientRegNumber") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber
                nrowDoc("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCSM.EInvoiceShippingRecipientIsMalaysian
                nrowDoc("EInvoiceShippingRecipientRegType") = paramMyAcCSM.EInvoiceShippingRecipientRegType
                nrowDoc("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_NRIC
                nrowDoc("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_PASSPORT
                nrowDoc("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_BRN
                nrowDoc("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_ARMY
                nrowDoc("EInvoiceCustomsFormReferenceNumber") = paramMyAcCSM.EInvoiceCustomsFormReferenceNumber
                nrowDoc("EInvoiceIncoterms") = paramMyAcCSM.EInvoiceIncoterms
                nrowDoc("EInvoiceFreeTradeAgreement") = paramMyAcCSM.EInvoiceFreeTradeAgreement
                nrowDoc("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCSM.EInvoiceAuthorisationNumberForCertifiedExporter
                nrowDoc("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCSM.EInvoiceCustomsFormNo2ReferenceNumber

                nrowDoc("EInvoiceAdditionalDiscountAmount") = paramMyAcCSM.EInvoiceAdditionalDiscountAmount
                nrowDoc("EInvoiceAdditionalFeeAmount") = paramMyAcCSM.EInvoiceAdditionalFeeAmount
                nrowDoc("EInvoiceOtherChargesIsEnabled") = paramMyAcCSM.EInvoiceOtherChargesIsEnabled
                nrowDoc("EInvoiceOtherChargesAmount") = paramMyAcCSM.EInvoiceOtherChargesAmount
                nrowDoc("EInvoiceOtherChargesReason") = paramMyAcCSM.EInvoiceOtherChargesReason
                nrowDoc("EInvoiceSubmissionUUID") = paramMyAcCSM.EInvoiceSubmissionUUID
                nrowDoc("EInvoiceValidationUUID") = paramMyAcCSM.EInvoiceValidationUUID

                If Not (paramMyAcCSM.EInvoiceValidationDateTime Is Nothing) Then
                    nrowDoc("EInvoiceValidationDateTime") = paramMyAcCSM.EInvoiceValidationDateTime
                Else
                    nrowDoc("EInvoiceValidationDateTime") = DBNull.Value
                End If

                If Not (paramMyAcCSM.EInvoiceValidationDate Is Nothing) Then
                    nrowDoc("EInvoiceValidationDate") = paramMyAcCSM.EInvoiceValidationDate
                Else
                    nrowDoc("EInvoiceValidationDate") = DBNull.Value
                End If

                nrowDoc("EInvoiceValidationLink") = paramMyAcCSM.EInvoiceValidationLink
                nrowDoc("EInvoiceSubmissionDocumentUUID") = paramMyAcCSM.EInvoiceSubmissionDocumentUUID
                nrowDoc("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCSM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                nrowDoc("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCSM.EInvoiceSubmissionDocumentIsRejected
                nrowDoc("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorCode
                nrowDoc("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorMessage
                nrowDoc("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorTarget
                nrowDoc("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorDetails

                If Not (paramMyAcCSM.EInvoiceSubmissionRequestDate Is Nothing) Then
                    nrowDoc("EInvoiceSubmissionRequestDate") = paramMyAcCSM.EInvoiceSubmissionRequestDate
                Else
                    nrowDoc("EInvoiceSubmissionRequestDate") = DBNull.Value
                End If

                nrowDoc("EInvoiceSubmissionRequestBy") = paramMyAcCSM.EInvoiceSubmissionRequestBy
                nrowDoc("EInvoiceSubmissionRequestBody") = paramMyAcCSM.EInvoiceSubmissionRequestBody

                If Not (paramMyAcCSM.EInvoiceSubmissionResponseDate Is Nothing) Then
                    nrowDoc("EInvoiceSubmissionResponseDate") = paramMyAcCSM.EInvoiceSubmissionResponseDate
                Else
                    nrowDoc("EInvoiceSubmissionResponseDate") = DBNull.Value
                End If

                nrowDoc("EInvoiceSubmissionResponseBy") = paramMyAcCSM.EInvoiceSubmissionResponseBy
                nrowDoc("EInvoiceSubmissionResponseBody") = paramMyAcCSM.EInvoiceSubmissionResponseBody

                nrowDoc("EInvoiceSubmissionResponseIsError") = paramMyAcCSM.EInvoiceSubmissionResponseIsError
                nrowDoc("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCSM.EInvoiceSubmissionResponseErrorHttpStatusCode
                nrowDoc("EInvoiceSubmissionResponseErrorCode") = paramMyAcCSM.EInvoiceSubmissionResponseErrorCode
                nrowDoc("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCSM.EInvoiceSubmissionResponseErrorMessage
                nrowDoc("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCSM.EInvoiceSubmissionResponseErrorTarget
                nrowDoc("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCSM.EInvoiceSubmissionResponseErrorDetails

                If Not (paramMyAcCSM.EInvoiceGetSubmissionRequestDate Is Nothing) Then
                    nrowDoc("EInvoiceGetSubmissionRequestDate") = paramMyAcCSM.EInvoiceGetSubmissionRequestDate
                Else
                    nrowDoc("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                End If

                nrowDoc("EInvoiceGetSubmissionRequestBy") = paramMyAcCSM.EInvoiceGetSubmissionRequestBy
                nrowDoc("EInvoiceGetSubmissionRequestBody") = paramMyAcCSM.EInvoiceGetSubmissionRequestBody

                If Not (paramMyAcCSM.EInvoiceGetSubmissionResponseDate Is Nothing) Then
                    nrowDoc("EInvoiceGetSubmissionResponseDate") = paramMyAcCSM.EInvoiceGetSubmissionResponseDate
                Else
                    nrowDoc("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                End If

                nrowDoc("EInvoiceGetSubmissionResponseBy") = paramMyAcCSM.EInvoiceGetSubmissionResponseBy
                nrowDoc("EInvoiceGetSubmissionResponseBody") = paramMyAcCSM.EInvoiceGetSubmissionResponseBody

                nrowDoc("EInvoiceGetSubmissionResponseIsError") = paramMyAcCSM.EInvoiceGetSubmissionResponseIsError
                nrowDoc("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                nrowDoc("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorCode
                nrowDoc("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorMessage
                nrowDoc("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorTarget
                nrowDoc("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorDetails

                nrowDoc("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCSM.EInvoiceGetSubmissionOutputSubmissionUUID
                nrowDoc("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentCount

                If Not (paramMyAcCSM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing) Then
                    nrowDoc("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCSM.EInvoiceGetSubmissionOutputDateTimeReceived
                Else
                    nrowDoc("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                End If

                nrowDoc("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCSM.EInvoiceGetSubmissionOutputOverallStatus

                nrowDoc("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentUUID
                nrowDoc("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                nrowDoc("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentLongID
                nrowDoc("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentInternalID
                nrowDoc("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTypeName
                nrowDoc("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                nrowDoc("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                nrowDoc("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentIssuerName
                nrowDoc("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentReceiverID
                nrowDoc("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentReceiverName

                If Not (paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing) Then
                    nrowDoc("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                Else
                    nrowDoc("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                End If

                If Not (paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing) Then
                    nrowDoc("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                Else
                    nrowDoc("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                End If

                If Not (paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing) Then
                    nrowDoc("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                Else
                    nrowDoc("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                End If

                nrowDoc("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTotalSales
                nrowDoc("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                nrowDoc("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentNetAmount
                nrowDoc("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTotal
                nrowDoc("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentStatus

                If Not (paramMyAcCSM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing) Then
                    nrowDoc("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCSM.EInvoiceGetSubmissionOutputCancelDateTime
                Else
                    nrowDoc("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                End If

                If Not (paramMyAcCSM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing) Then
                    nrowDoc("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCSM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                Else
                    nrowDoc("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                End If

                nrowDoc("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentStatusReason
                nrowDoc("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID

                If Not (paramMyAcCSM.EInvoiceCancelRequestDate Is Nothing) Then
                    nrowDoc("EInvoiceCancelRequestDate") = paramMyAcCSM.EInvoiceCancelRequestDate
                Else
                    nrowDoc("EInvoiceCancelRequestDate") = DBNull.Value
                End If

                nrowDoc("EInvoiceCancelRequestBy") = paramMyAcCSM.EInvoiceCancelRequestBy
                nrowDoc("EInvoiceCancelRequestBody") = paramMyAcCSM.EInvoiceCancelRequestBody

                If Not (paramMyAcCSM.EInvoiceCancelResponseDate Is Nothing) Then
                    nrowDoc("EInvoiceCancelResponseDate") = paramMyAcCSM.EInvoiceCancelResponseDate
                Else
                    nrowDoc("EInvoiceCancelResponseDate") = DBNull.Value
                End If

                nrowDoc("EInvoiceCancelResponseBy") = paramMyAcCSM.EInvoiceCancelResponseBy
                nrowDoc("EInvoiceCancelResponseBody") = paramMyAcCSM.EInvoiceCancelResponseBody

                nrowDoc("EInvoiceCancelResponseIsError") = paramMyAcCSM.EInvoiceCancelResponseIsError
                nrowDoc("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCSM.EInvoiceCancelResponseErrorHttpStatusCode
                nrowDoc("EInvoiceCancelResponseErrorCode") = paramMyAcCSM.EInvoiceCancelResponseErrorCode
                nrowDoc("EInvoiceCancelResponseErrorMessage") = paramMyAcCSM.EInvoiceCancelResponseErrorMessage
                nrowDoc("EInvoiceCancelResponseErrorTarget") = paramMyAcCSM.EInvoiceCancelResponseErrorTarget
                nrowDoc("EInvoiceCancelResponseErrorDetails") = paramMyAcCSM.EInvoiceCancelResponseErrorDetails

                nrowDoc("EInvoiceProcessStamp") = paramMyAcCSM.EInvoiceProcessStamp
                nrowDoc("EInvoiceProcessName") = paramMyAcCSM.EInvoiceProcessName
                nrowDoc("EInvoiceProcessBy") = paramMyAcCSM.EInvoiceProcessBy

                If Not (paramMyAcCSM.EInvoiceProcessStartDate Is Nothing) Then
                    nrowDoc("EInvoiceProcessStartDate") = paramMyAcCSM.EInvoiceProcessStartDate
                Else
                    nrowDoc("EInvoiceProcessStartDate") = DBNull.Value
                End If

                If Not (paramMyAcCSM.EInvoiceProcessEndDate Is Nothing) Then
                    nrowDoc("EInvoiceProcessEndDate") = paramMyAcCSM.EInvoiceProcessEndDate
                Else
                    nrowDoc("EInvoiceProcessEndDate") = DBNull.Value
                End If

                nrowDoc("EInvoiceProcessLog") = paramMyAcCSM.EInvoiceProcessLog
                nrowDoc("EInvoiceSEPSelfServiceUrl") = paramMyAcCSM.EInvoiceSEPSelfServiceUrl

                ' Filled only for credit notes; empty for invoices.
                nrowDoc("EInvoiceMatchType") = paramMyAcCSM.EInvoiceMatchType
                nrowDoc("EInvoiceMatchDocumentNo") = paramMyAcCSM.EInvoiceMatchDocumentNo
                nrowDoc("EInvoiceMatchReferenceNumber") = paramMyAcCSM.EInvoiceMatchReferenceNumber

                ' Rows added this way are in the Added state, so Update sends an INSERT for each
                ' of them.
                stDocument.Rows.Add(nrowDoc)

                ' One AcCSD row per built line, in the order DoCalculate added them, which is also
                ' ItemNo order.
                For Each rowCSD As AcCSD In paramMyAcCSD

                    Dim nrowDetail As DataRow = stDocDetail.NewRow
                    nrowDetail("DocumentNo") = rowCSD.DocumentNo
                    nrowDetail("ItemNo") = rowCSD.ItemNo
                    nrowDetail("RecNo") = rowCSD.RecNo
                    nrowDetail("AcCompanyID") = rowCSD.AcCompanyID
                    nrowDetail("AcStockID") = rowCSD.AcStockID
                    nrowDetail("AcStockUOMID") = rowCSD.AcStockUOMID
                    nrowDetail("StockBarcode") = rowCSD.StockBarcode
                    nrowDetail("ItemNotes") = rowCSD.ItemNotes
                    ' ItemCost, IsTradeIn and ItemIsGSTExclusive are not set by DoCalculate; they
                    ' go in with the values AcCSD holds.
                    nrowDetail("ItemCost") = rowCSD.ItemCost
                    nrowDetail("ItemQuantity") = rowCSD.ItemQuantity
                    nrowDetail("ItemPrice") = rowCSD.ItemPrice
                    nrowDetail("ItemAmount") = rowCSD.ItemAmount
                    nrowDetail("ItemDiscount1Amount") = rowCSD.ItemDiscount1Amount
                    nrowDetail("ItemDiscount2Amount") = rowCSD.ItemDiscount2Amount
                    nrowDetail("ItemDiscount3Amount") = rowCSD.ItemDiscount3Amount
                    nrowDetail("ItemDiscount1Percent") = rowCSD.ItemDiscount1Percent
                    nrowDetail("ItemDiscount2Percent") = rowCSD.ItemDiscount2Percent
                    nrowDetail("ItemDiscount3Percent") = rowCSD.ItemDiscount3Percent
                    nrowDetail("ItemTotal") = rowCSD.ItemTotal
                    nrowDetail("ItemPromotionPrice") = rowCSD.ItemPromotionPrice
                    nrowDetail("AcSalesmanID") = rowCSD.AcSalesmanID
                    nrowDetail("AcDiscountCode") = rowCSD.AcDiscountCode
                    nrowDetail("DiscountReason") = rowCSD.DiscountReason
                    nrowDetail("VoidReason") = rowCSD.VoidReason
                    nrowDetail("CreateBy") = rowCSD.CreateBy
                    nrowDetail("CreateDate") = rowCSD.CreateDate
                    nrowDetail("EditBy") = rowCSD.EditBy
                    nrowDetail("EditDate") = rowCSD.EditDate
                    nrowDetail("Stamp") = rowCSD.Stamp
                    nrowDetail("IsTradeIn") = rowCSD.IsTradeIn
                    nrowDetail("AcTaxID") = rowCSD.AcTaxID

                    nrowDetail("ItemIsGSTExclusive") = rowCSD.ItemIsGSTExclusive 'disable in Quantum 
                    nrowDetail("ItemGSTPercent") = rowCSD.ItemGSTPercent
                    nrowDetail("ItemPriceInput") = rowCSD.ItemPriceInput
                    nrowDetail("ItemPriceWithGST") = rowCSD.ItemPriceWithGST
                    nrowDetail("ItemPriceWithoutGST") = rowCSD.ItemPriceWithoutGST
                    nrowDetail("ItemDiscountType") = rowCSD.ItemDiscountType
                    nrowDetail("ItemDiscountAmount") = rowCSD.ItemDiscountAmount 'disc amount
                    nrowDetail("ItemDiscountAmountWithGST") = rowCSD.ItemDiscountAmountWithGST
                    nrowDetail("ItemDiscountAmountWithoutGST") = rowCSD.ItemDiscountAmountWithoutGST
                    nrowDetail("ItemTotalWithGST") = rowCSD.ItemTotalWithGST
                    nrowDetail("ItemGSTAmount") = rowCSD.ItemGSTAmount
                    nrowDetail("ItemLocalGSTAmount") = rowCSD.ItemLocalGSTAmount
                    nrowDetail("MatchIsActive") = rowCSD.MatchIsActive
                    nrowDetail("MatchType") = rowCSD.MatchType
                    nrowDetail("MatchDocumentNo") = rowCSD.MatchDocumentNo
                    nrowDetail("MatchItemNo") = rowCSD.MatchItemNo
                    nrowDetail("ItemDisplaySeq") = rowCSD.ItemDisplaySeq
                    nrowDetail("ItemIsGSTInclusive") = rowCSD.ItemIsGSTInclusive 'disabled in Quantum 

                    nrowDetail("ItemIsCapitalGoods") = rowCSD.ItemIsCapitalGoods
                    nrowDetail("ItemTotalWithoutGST") = rowCSD.ItemTotalWithoutGST
                    nrowDetail("AccountNoItem") = rowCSD.AccountNoItem
                    nrowDetail("AccountNoGST") = rowCSD.AccountNoGST
                    nrowDetail("AcAccountDepartmentID") = rowCSD.AcAccountDepartmentID
                    nrowDetail("AcAccountJobID") = rowCSD.AcAccountJobID
                    nrowDetail("AcDocumentChannelID") = rowCSD.AcDocumentChannelID
                    nrowDetail("AcSalesmanID02") = rowCSD.AcSalesmanID02
                    nrowDetail("SalesmanCommissionAmount") = rowCSD.SalesmanCommissionAmount
                    nrowDetail("SalesmanCommissionAmount02") = rowCSD.SalesmanCommissionAmount02
                    nrowDetail("AcTariffID") = rowCSD.AcTariffID
                    nrowDetail("ItemRemark3") = rowCSD.ItemRemark3

                    ' AcCSDID, PositionNo and the auto-coupon fields are also not set by
                    ' DoCalculate.
                    nrowDetail("AcCSDID") = rowCSD.AcCSDID
                    nrowDetail("PositionNo") = rowCSD.PositionNo
                    nrowDetail("AutoCouponFixDiscAmt") = rowCSD.AutoCouponFixDiscAmt
                    nrowDetail("AutoCoupon") = rowCSD.AutoCoupon

                    nrowDetail("AcEInvoiceItemClassificationID") = rowCSD.AcEInvoiceItemClassificationID
                    nrowDetail("EInvoiceItemDescription") = rowCSD.EInvoiceItemDescription
                    nrowDetail("EInvoiceItemUnitPrice") = rowCSD.EInvoiceItemUnitPrice
                    nrowDetail("AcEInvoiceItemTaxTypeID") = rowCSD.AcEInvoiceItemTaxTypeID
                    nrowDetail("EInvoiceItemTaxRate") = rowCSD.EInvoiceItemTaxRate
                    nrowDetail("EInvoiceItemTaxAmount") = rowCSD.EInvoiceItemTaxAmount
                    nrowDetail("EInvoiceItemTaxExemptionDetails") = rowCSD.EInvoiceItemTaxExemptionDetails
                    nrowDetail("EInvoiceItemAmountExemptedFromTax") = rowCSD.EInvoiceItemAmountExemptedFromTax
                    nrowDetail("EInvoiceItemSubTotal") = rowCSD.EInvoiceItemSubTotal
                    nrowDetail("EInvoiceItemTotalExcludingTax") = rowCSD.EInvoiceItemTotalExcludingTax
                    nrowDetail("EInvoiceItemQuantity") = rowCSD.EInvoiceItemQuantity
                    nrowDetail("EInvoiceItemMeasurement") = rowCSD.EInvoiceItemMeasurement
                    nrowDetail("EInvoiceItemDiscountRate") = rowCSD.EInvoiceItemDiscountRate
                    nrowDetail("EInvoiceItemDiscountAmount") = rowCSD.EInvoiceItemDiscountAmount
                    nrowDetail("EInvoiceItemFeeChargeRate") = rowCSD.EInvoiceItemFeeChargeRate
                    nrowDetail("EInvoiceItemFeeChargeAmount") = rowCSD.EInvoiceItemFeeChargeAmount
                    nrowDetail("EInvoiceItemProductTariffCode") = rowCSD.EInvoiceItemProductTariffCode

                    nrowDetail("AcEInvoiceItemOriginCountryID") = rowCSD.AcEInvoiceItemOriginCountryID
                    nrowDetail("AcINCardPointExemptID") = rowCSD.AcINCardPointExemptID

                    stDocDetail.Rows.Add(nrowDetail)
                Next
                ' PaymentType and IsExcludeEInvoiceAmount, which DoCalculate uses for its totals,
                ' are not assigned to any column here; EwalletPaymentType and AcCSMPaymentID are
                ' written with whatever AcCSMPayment holds.
                For Each rowModPayment As AcCSMPayment In paramMyAcCSMPayment
                    Dim nrowPayment As DataRow = stDocPayment.NewRow
                    nrowPayment("DocumentNo") = rowModPayment.DocumentNo
                    nrowPayment("ItemNo") = rowModPayment.ItemNo
                    nrowPayment("AcPaymentCode") = rowModPayment.AcPaymentCode
                    nrowPayment("Amount") = rowModPayment.Amount
                    nrowPayment("CardNo") = rowModPayment.CardNo
                    nrowPayment("ApprovalCode") = rowModPayment.ApprovalCode
                    nrowPayment("BankCharges") = rowModPayment.BankCharges
                    nrowPayment("BankName") = rowModPayment.BankName
                    nrowPayment("CardName") = rowModPayment.CardName
                    nrowPayment("EwalletPaymentType") = rowModPayment.EwalletPaymentType
                    nrowPayment("AcCSMPaymentID") = rowModPayment.AcCSMPaymentID

                    stDocPayment.Rows.Add(nrowPayment)
                Next

                ' The header is written first, then the lines, then the payments, each through its
                ' own adapter, all inside one transaction so that a failure stores none of them.
                oDBConnection.Open()
                ' The connection is opened only now, after all three tables are built, so it stays
                ' open just for the inserts.
                Dim oTransaction As SqlClient.SqlTransaction = oDBConnection.BeginTransaction()
                Try
                    ' Once a local transaction is pending on the connection, every command run on
                    ' it must be enlisted. The SELECT commands are given the transaction before
                    ' GetInsertCommand, which may run them to read the schema.
                    daCSM.SelectCommand.Transaction = oTransaction
                    daCSD.SelectCommand.Transaction = oTransaction
                    daCSMPayment.SelectCommand.Transaction = oTransaction
                    ' GetInsertCommand builds the INSERT from the SELECT's columns; it is set on
                    ' the adapter and enlisted in the same transaction.
                    daCSM.InsertCommand = cmdCSM.GetInsertCommand()
                    daCSM.InsertCommand.Transaction = oTransaction
                    daCSD.InsertCommand = cmdCSD.GetInsertCommand()
                    daCSD.InsertCommand.Transaction = oTransaction
                    daCSMPayment.InsertCommand = cmdCSMPayment.GetInsertCommand()
                    daCSMPayment.InsertCommand.Transaction = oTransaction

                    ' Update sends one INSERT per Added row, so a document with 3 lines and 2
                    ' payments makes 6 inserts in all.
                    daCSM.Update(stDocument)
                    daCSD.Update(stDocDetail)
                    daCSMPayment.Update(stDocPayment)
                    ' Commit makes all the inserts permanent together.
                    oTransaction.Commit()
                Catch
                    ' Rollback undoes any inserts already sent, and Throw passes the original
                    ' exception on to the outer Catch, which returns its message as paramError.
                    oTransaction.Rollback()
                    Throw
                End Try
            End Using

            bIsSaveSuccess = True
        Catch ex As Exception
            paramError = ex.Message
            bIsSaveSuccess = False
        End Try

        Return bIsSaveSuccess

    End Function
    ''' <summary>
    ''' Posts an already saved cash sale by running pfPostCusCashSales on a fresh connection. On
    ''' failure it returns False with the message in paramError.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCSM As AcCSM, ByRef paramError As String) As Boolean
        Dim bIsPostedSuccess As Boolean = False

        Try
            Using oDBConnectio As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                oDBConnectio.Open()
                ' pfPostCusCashSales is called by name in a text batch, with the document number
                ' passed as the @DocumentNo parameter rather than joined into the text.
                Dim comm As New SqlClient.SqlCommand("EXEC pfPostCusCashSales @DocumentNo", oDBConnectio)
                comm.CommandType = CommandType.Text
                ' CommandTimeout is in seconds, so 10 * 60 allows 600 seconds.
                comm.CommandTimeout = 10 * 60

                ' AddWithValue infers the parameter type from the .NET string passed in.
                comm.Parameters.AddWithValue("DocumentNo", paramMyAcCSM.DocumentNo)
                ' An error raised by the procedure, or a timeout after 600 seconds, surfaces here
                ' as an exception, which the Catch turns into a False result with its message.
                comm.ExecuteNonQuery()
                ' Closed explicitly, though leaving the Using block would close the connection
                ' anyway.
                oDBConnectio.Close()
            End Using

            bIsPostedSuccess = True
        Catch ex As Exception
            paramError = ex.Message
            bIsPostedSuccess = False
        End Try

        Return bIsPostedSuccess
    End Function

    ''' <summary>
    ''' Lists the headers that sheet 1 must carry. Sheets 2 and 3 are not checked here; a missing
    ''' column there makes DataView.ToTable throw later, which ends the run.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        ' All 42 names must appear as sheet 1 headers, including the ShipTo and buyer registration
        ' columns that DoCalculate does not read, so a file without them is rejected even though
        ' those values would not be used.
        With FExpectedColumnList
            .Add("DocumentNo")
            .Add("AcLocationID")
            .Add("AcTerminalID")
            .Add("AcCustomerID")
            .Add("AcSalesmanID")
            .Add("DocumentDate")
            .Add("AcPersonalID")

            .Add("AmountCentBalance")
            .Add("DocumentRemark")
            .Add("RefundReceiptNo")
            .Add("ShipToRemark")
            .Add("ShipToShipVia")
            .Add("ShipToAddress1")
            .Add("ShipToAddress2")
            .Add("ShipToAddress3")
            .Add("ShipToAddress4")
            .Add("ShipToPhone1")
            .Add("ShipToPhone2")
            .Add("ShipToFax")
            .Add("ShipToContact1")
            .Add("ShipToContact2")
            .Add("ShipToAttention")
            .Add("IsBuyerInfoFollowCustomerProfile")
            .Add("EInvoiceRegName_Buyer")
            .Add("EInvoiceRegTIN_Buyer")
            .Add("EInvoiceRegNumber_Buyer")
            .Add("EInvoiceBuyerIsMalaysian")
            .Add("EInvoiceBuyerRegType")
            .Add("EInvoiceBuyerRegNumber_NRIC")
            .Add("EInvoiceBuyerRegNumber_PASSPORT")
            .Add("EInvoiceBuyerRegNumber_BRN")
            .Add("EInvoiceBuyerRegNumber_ARMY")
            .Add("EInvoiceRegSSTNumber_Buyer")
            .Add("EInvoiceRegEmail_Buyer")
            .Add("EInvoiceAddressLine0_Buyer")
            .Add("EInvoiceAddressLine1_Buyer")
            .Add("EInvoiceAddressLine2_Buyer")
            .Add("EInvoiceAddressPostalZone_Buyer")
            .Add("EInvoiceAddressCityName_Buyer")
            .Add("AcEInvoiceAddressStateID_Buyer")
            .Add("AcEInvoiceAddressCountryID_Buyer")
            .Add("EInvoiceRegContactNumber_Buyer")
        End With
    End Sub

    ''' <summary>
    ''' Returns True only when every expected column exists in the first table. If reading the
    ''' dataset throws, for example when it has no tables, it returns False and the missing list may
    ''' be empty, so the file goes to Error with no columns named.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim IsValid As Boolean = False

        Try
            ' Counts missing names; every missing name is also collected, so a sheet lacking 3 of
            ' the 42 headers returns False with all 3 listed, not just the first one found.
            Dim iCountColumnsNotFound = 0
            'Get Column Length
            For Each strColumnName As String In FExpectedColumnList
                ' IndexOf returns -1 when no column of that name exists in the first table.
                If dsExcelImported.Tables(0).Columns.IndexOf(strColumnName) < 0 Then
                    iCountColumnsNotFound = iCountColumnsNotFound + 1
                    paramColumnsNotFound.Add(strColumnName)
                End If
            Next

            If iCountColumnsNotFound = 0 Then
                IsValid = True
            Else
                IsValid = False
            End If

        Catch ex As Exception
            IsValid = False
        End Try
        Return IsValid
    End Function

    ''' <summary>
    ''' Returns the PaymentType for a code. It returns empty when no row matches or when the query
    ''' fails, and with several rows the last one wins.
    ''' </summary>
    Private Function GetPaymentType(ByVal paramAcPaymentCode As String, ByVal paramAcDbConnection As AcDBConnection) As String
        ' Starts empty, which is what comes back when no row matches.
        Dim strPaymentType As String = String.Empty
        Using oConnection As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                oConnection.Open()

                Dim oSymeTra As SymeTra = New SymeTra("SELECT PaymentType FROM AcPayment WHERE AcPaymentCode = @AcPaymentCode#s")
                oSymeTra.SetParameter("AcPaymentCode", paramAcPaymentCode, True)
                Dim dtPayment As DataTable = oSymeTra.ExecuteDataTable(oConnection)

                For Each r As DataRow In dtPayment.Rows
                    ' The value is assigned without ToString, so a NULL PaymentType cannot convert
                    ' to String and the Catch returns empty instead.
                    strPaymentType = r("PaymentType")
                Next
                oConnection.Close()
                Return strPaymentType
            Catch ex As Exception
                strPaymentType = String.Empty
                Return strPaymentType
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Returns an AcPayment filled from the matching row. An unmatched code gives an AcPayment with
    ''' nothing filled in, and an exception is thrown on to the caller.
    ''' </summary>
    Private Function GetAcPayment(ByVal paramAcPaymentCode As String, ByVal paramAcDbConnection As AcDBConnection) As AcPayment
        ' Created before the query so that an unmatched code still returns an object, with its
        ' fields left as AcPayment sets them.
        Dim m_AcPayment As AcPayment = New AcPayment
        Using oConnection As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                oConnection.Open()

                Dim oSymeTra As SymeTra = New SymeTra("SELECT AcPaymentCode, AcPaymentDesc, PaymentType, IsExcludeEInvoiceAmount FROM AcPayment WHERE AcPaymentCode = @AcPaymentCode#s")
                oSymeTra.SetParameter("AcPaymentCode", paramAcPaymentCode, True)
                Dim dtPayment As DataTable = oSymeTra.ExecuteDataTable(oConnection)

                For Each r As DataRow In dtPayment.Rows
                    ' ToString turns NULL columns into empty strings, so a payment with no
                    ' PaymentType or exclusion flag gets empty text rather than an error.
                    m_AcPayment.AcPaymentCode = r("AcPaymentCode").ToString
                    m_AcPayment.AcPaymentDesc = r("AcPaymentDesc").ToString
                    m_AcPayment.PaymentType = r("PaymentType").ToString
                    m_AcPayment.IsExcludeEInvoiceAmount = r("IsExcludeEInvoiceAmount").ToString
                Next
                oConnection.Close()
                Return m_AcPayment
            Catch ex As Exception
                ' Throw rethrows the same exception; in DoCalculate it reaches that method's
                ' Catch, and the calculation returns False with this message.
                Throw
            End Try
        End Using

    End Function


End Class
