Imports ValbeRo.EldeNix.DynaMod.Models

''' <summary>
''' Imports point-of-sale cash sale workbooks from ImportPath, one file at a time in name order.
''' Each workbook must give three tables in a fixed order: headers in table 0, item lines in table 1
''' and payments in table 2, each joined on DocumentNo. Every document is built, checked against its
''' payments, saved and then posted.
''' </summary>
Public Class SmartIntegrationTaskRun_DALLETOR_IMPORT_CASH_SALES_IVENDPOS
Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Replaced at 31 with a connection built from myDBConnection on every run.
    ''' </summary>
    Private myConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' These are the column names checked against table 0, filled by DoInit_ExpectedColumnList at
    ''' the start of each run.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' Sets the inherited AcIntegrationTaskMID to this import's IntegrationTaskEnum member when the
    ''' task object is created. No files, connections or column lists are prepared here, because
    ''' DoSyncData builds all of that afresh at the start of each run.
    ''' </summary>
    Sub New()
        AcIntegrationTaskMID = IntegrationTaskEnum.DALLETOR_IMPORT_CASH_SALES_IVENDPOS
    End Sub

    ''' <summary>
    ''' Passes the trigger method straight to the base implementation and adds no behaviour of its
    ''' own, so a change to how this import runs belongs in DoSyncData and the methods it calls.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Runs the import for every matching file in ImportPath. A file with missing columns goes to
    ''' the Error folder, and a file that passes all checks goes to Processed after its documents. A
    ''' file that fails the location, customer, stock or payment check stays in place.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The inherited sync work runs first, so SyncErrorLog may already hold text when the file
        ' loop starts. This method only appends to it and never clears it, while SyncStatus is
        ' overwritten for every file.
        MyBase.DoSyncData()

        Dim datetoday As DateTime = Now
        Dim folderDateString = datetoday.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim folderis As Integer = 0

        ' This must run before the first IsValidExcelColumns call. With an empty expected list the
        ' column check finds no missing names and passes every workbook, including one whose table
        ' 0 lacks DocumentNo.
        DoInit_ExpectedColumnList()

        ' The field is replaced before the company setting and DoCalculate's customer lookups use
        ' it. Those reads depend on this assignment.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        ' Load local company system setting
        Dim myCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)

        ' Only EInvoiceVersion is read from this client, once per document.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' The column list, the connection, the company setting and the e-invoice client are all
        ' set up before this Try. An exception while building them therefore leaves DoSyncData
        ' without the Failed status or the completion text that the catch below sets. From here
        ' on, every exception ends in that single catch and stops the whole run, including the
        ' ones thrown on purpose when a document cannot be calculated, saved or posted.
        Try

            Dim iCount As Integer

            Const cmHeaderKeyColumn = "DocumentNo"

            Dim myIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)
            iCount = 0

            Dim iRecs = 0
            Dim iFiles = 0
            Dim mySourcePath As String = ImportPath
            Dim myErrorPath As String
            Dim myProcessedPath As String
            ' FileFormatFileName is passed to Directory.GetFiles as a search pattern, so it may
            ' hold the * and ? wildcards. A plain file name matches only that one file in
            ' ImportPath.
            Dim myFileSearchPattern = FileFormatFileName
            Dim myFiles As String()
            Dim myFile As String
            ' Keeps a record of failures that SyncStatus would lose, since SyncStatus is set back
            ' to Success at the start of each file. The flag is read once after the loop to decide
            ' the final status of the run.
            Dim myHasFailedFile As Boolean = False

            ' Both target folders sit directly inside the import folder, so ImportPath itself must
            ' be writable. Neither folder has to exist beforehand, because each is created the
            ' first time a file is moved into it.
            myErrorPath = IO.Path.Combine(mySourcePath, "Error")
            myProcessedPath = IO.Path.Combine(mySourcePath, "Processed")

            ' TopDirectoryOnly keeps the Error and Processed subfolders out of the search. The
            ' files are then sorted by name to fix the processing order.
            myFiles = IO.Directory.GetFiles(mySourcePath, myFileSearchPattern, IO.SearchOption.TopDirectoryOnly)
            ' Array.Sort on strings uses the default culture-aware comparer on the full paths, so
            ' the order is textual rather than numeric. A file named Sales10 is processed before
            ' Sales2, because the character 1 sorts before 2. Names with zero-padded numbers keep
            ' their numeric order.
            Array.Sort(myFiles)
            iFiles = myFiles.Length

            ' The master bar advances by one per file, so its maximum is the number of files.
            pbarMaster.Properties.Maximum = iFiles
            pbarMaster.Position = 0

            For Each myFile In myFiles
                ' SyncStatus still holds the previous file's outcome at this point. This line
                ' copies a location, customer, stock, payment or move failure of that file into
                ' myHasFailedFile before the reset below wipes it. The last file's outcome is
                ' never checked here, but if it failed, SyncStatus is simply left at Failed after
                ' the loop. For example, if file A fails its location check and file B passes, B's
                ' pass records A's failure here, and the flag then restores Failed at the end.
                If SyncStatus = SyncStatusEnum.Failed Then myHasFailedFile = True

                ' The status is reset for every file, so one file's validation failure does not
                ' block the checks on the next file.
                Me.SyncStatus = SyncStatusEnum.Success

                ' iRecs counts every file started, including those later sent to Error or left in
                ' place. It is used only in the progress text, together with iFiles.
                iRecs = iRecs + 1
                folderis = folderis + 1
                ' The n0 format adds group separators to both counters, for example 1,205/2,000
                ' files. The same text is then written to the task log by the next line.
                lblProgress.Text = $"Processing file: {myFile} [{iRecs.ToString("n0")}/{iFiles.ToString("n0")} files]"
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' Lets the form repaint the label and progress bar while the loop keeps the thread
                ' busy.
                Application.DoEvents()

                '----Start of Opening record----
                Dim sbErr As New Text.StringBuilder

                Dim myExcelLib As New SmartExcelLib
                ' DatasetForProcessing is expected to hold the header, item and payment tables at
                ' indexes 0, 1 and 2.
                myExcelLib.DoImportFile(myFile, True, True)
                ' DatasetForProcessing is used by position only. A workbook that yields no tables,
                ' or a Nothing dataset, is caught inside IsValidExcelColumns and sent to Error. A
                ' workbook that has table 0 but fewer than three tables passes that check; the
                ' first Tables(1) or Tables(2) lookup reached below then throws, ending the run
                ' through the outer catch and leaving the file in ImportPath.
                Dim myDataset As DataSet = myExcelLib.DatasetForProcessing

                '----Start of Validate Columns----
                Dim myColumnsNotFound As New List(Of String)

                ' Only the columns of table 0 are checked. A column missing from the item or
                ' payment table makes ToTable at 269 or 294 throw, which ends the run through the
                ' outer catch.
                If Not IsValidExcelColumns(myDataset, myColumnsNotFound) Then
                    sbErr.AppendLine()
                    ' The same lines go to two places. sbErr is written to the task log once the
                    ' list is complete. SyncErrorLog keeps growing across all files of the run.
                    sbErr.AppendLine($"Invalid File Format: {myFile}{vbCrLf}Columns must exists for:")
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine($"Invalid File Format: {myFile}{vbCrLf}Columns must exists for:")

                    For Each colName As String In myColumnsNotFound
                        sbErr.AppendLine($"{colName}")
                        SyncErrorLog.AppendLine($"{colName}")
                    Next

                    ' Add into Log File
                    DoAddLog(sbErr.ToString)

                    ' Move files to error folder
                    If Not IO.Directory.Exists(myErrorPath) Then
                        ' The folder is created on first use, so an existing Error folder is not
                        ' required.
                        IO.Directory.CreateDirectory(myErrorPath)
                    End If
                    Try
                        ' Copy with overwrite followed by Delete replaces a file of the same name
                        ' already in the folder. If the delete fails, the file remains in the
                        ' import folder and is read again on the next run.
                        IO.File.Copy(myFile, IO.Path.Combine(myErrorPath, IO.Path.GetFileName(myFile)), True)
                        IO.File.Delete(myFile)
                    Catch ex As Exception
                        ' The failure text goes only to SyncErrorLog. Unlike the move to Processed
                        ' further down, it is not written through DoAddLog and does not touch
                        ' SyncStatus.
                        SyncErrorLog.AppendLine($"Failed to move file to {myErrorPath}. {ex.Message}")
                    End Try

                    ' This flag is the only trace of a column failure, because this path never
                    ' sets SyncStatus to Failed. Without it, a bad-format file would not affect
                    ' the final status of the run, since the check at the top of the next pass
                    ' looks only at SyncStatus.
                    myHasFailedFile = True
                    Continue For
                End If
                '----End of Validate Columns----

                '----Start of Validate Location----
                Dim dvCheckingLocation As New DataView(myDataset.Tables(0))
                ' ToTable with distinct set to True returns one row per different AcLocationID, so
                ' a location used by many headers is looked up once. An empty cell comes back as
                ' an empty string through ToString and is looked up like any other ID.
                Dim distinctLocations As DataTable = dvCheckingLocation.ToTable(True, "AcLocationID")
                Dim sbCheckingLocation As New Text.StringBuilder
                ' The loop does not stop at the first unknown location. Every unknown location in
                ' the file is logged and added to SyncErrorLog in a single run, so the sheet owner
                ' sees the full list at once.
                For Each rowCheckingLocation As DataRow In distinctLocations.Rows
                    Dim locationID As String = rowCheckingLocation("AcLocationID").ToString
                    If SmartIntegrationLib.IsLocationExists(locationID, myDBConnection) = False Then
                        DoAddLog($"Location ID: {locationID} not found.")
                        sbCheckingLocation.AppendLine($"Location ID: {locationID} not found.")
                        SyncErrorLog.AppendLine($"Location ID: {locationID} not found.")
                        ' Failed skips the remaining checks and the import for this file. The file
                        ' is not moved, so it stays in the import folder and is read again on the
                        ' next run.
                        Me.SyncStatus = SyncStatusEnum.Failed
                    End If
                Next
                '----End of Validate Location----

                '----Start of Validate Customer----
                If SyncStatus <> SyncStatusEnum.Failed Then
                    ' The checks form a chain: customers are checked only when every location was
                    ' found, stock only when every customer was found, and payment codes last. A
                    ' file with both unknown locations and unknown customers therefore reports
                    ' only the locations in this run. The customers are reported on a later run,
                    ' once the locations exist and the file is read again.
                    Dim dvCheckingCustomer As New DataView(myDataset.Tables(0))
                    Dim distinctCustomers As DataTable = dvCheckingCustomer.ToTable(True, "AcCustomerID")
                    Dim sbCheckingCustomer As New Text.StringBuilder
                    For Each rowCheckingCustomer As DataRow In distinctCustomers.Rows
                        Dim customerID As String = rowCheckingCustomer("AcCustomerID").ToString
                        If SmartIntegrationLib.IsExists_AcCustomerID(customerID, myDBConnection) = False Then
                            DoAddLog($"Customer ID: {customerID} not found.")
                            sbCheckingCustomer.AppendLine($"Customer ID: {customerID} not found.")
                            SyncErrorLog.AppendLine($"Customer ID: {customerID} not found.")
                            Me.SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next
                End If
                '----End of Validate Customer----

                '----Start of Validate Stock----
                If SyncStatus <> SyncStatusEnum.Failed Then
                    ' Distinct is taken over the pair of columns, so one stock sold in two units
                    ' is checked twice. For example, (A, PCS) and (A, BOX) are two separate
                    ' lookups, while five lines of (A, PCS) make one.
                    Dim dvCheckingStock As New DataView(myDataset.Tables(1))
                    Dim distinctStocks As DataTable = dvCheckingStock.ToTable(True, "AcStockID", "AcStockUOMID")
                    Dim sbCheckingStock As New Text.StringBuilder
                    For Each rowCheckingStock As DataRow In distinctStocks.Rows
                        Dim stockID As String = rowCheckingStock("AcStockID").ToString
                        Dim uomID As String = rowCheckingStock("AcStockUOMID").ToString
                        ' Rows with a blank stock or UOM pass unchecked here, but DoCalculate
                        ' still turns every row into a detail line.
                        If (stockID <> String.Empty) And (uomID <> String.Empty) Then
                            ' This is the only check that passes AcCompanyID. The location,
                            ' customer and payment code lookups are called with the code and the
                            ' connection alone.
                            If SmartIntegrationLib.IsExists_StockID_UomID(AcCompanyID, stockID, uomID, myDBConnection) = False Then
                                DoAddLog($"Stock ID: {stockID}; UOM ID: {uomID} not found.")
                                sbCheckingStock.AppendLine($"Stock ID: {stockID}; UOM ID: {uomID} not found.")
                                SyncErrorLog.AppendLine($"Stock ID: {stockID}; UOM ID: {uomID} not found.")
                                Me.SyncStatus = SyncStatusEnum.Failed
                            End If
                        End If
                    Next
                End If
                '----End of Validate Stock----

                '----Start of Validate Payment Code----
                If SyncStatus <> SyncStatusEnum.Failed Then
                    ' Payment codes are read from table 2. Unlike the stock pairs, a blank code is
                    ' not skipped: it is passed to the lookup as an empty string and fails the
                    ' file unless that lookup accepts it.
                    Dim dvCheckingPayment As New DataView(myDataset.Tables(2))
                    Dim distinctPayments As DataTable = dvCheckingPayment.ToTable(True, "AcPaymentCode")
                    Dim sbCheckingPayment As New Text.StringBuilder
                    For Each rowCheckingPayment As DataRow In distinctPayments.Rows
                        Dim paymentCode As String = rowCheckingPayment("AcPaymentCode").ToString
                        If SmartIntegrationLib.IsExists_AcPaymentCode(paymentCode, myDBConnection) = False Then
                            DoAddLog($"Payment Code: {paymentCode} not found.")
                            sbCheckingPayment.AppendLine($"Payment Code: {paymentCode} not found.")
                            SyncErrorLog.AppendLine($"Payment Code: {paymentCode} not found.")
                            Me.SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next
                End If
                '----End of Validate Payment Code----

                If SyncStatus <> SyncStatusEnum.Failed Then

                    ' Field(Of String) throws if DocumentNo was read as a non-string type.
                    ' Distinct makes each number appear once in the list, but duplicate header
                    ' rows for that number all remain in dtMain.
                    Dim lstDocument = (From row As DataRow In myDataset.Tables(0).Rows
                                       Select row.Field(Of String)("DocumentNo")).Distinct().ToList()


                    Dim rec As Integer = 0
                    ' recs counts distinct document numbers and drives only the progress text. A
                    ' blank DocumentNo cell comes back from Field(Of String) as Nothing and forms
                    ' one entry of its own.
                    Dim recs As Integer = lstDocument.Count
                    ' Collects the payment-mismatch messages of this file, so that after its last
                    ' document they are written to the task log again as one block. It is created
                    ' inside the file loop, so messages never carry over to the next file.
                    Dim sbSkipRecs As New Text.StringBuilder


                    ' Each distinct number is handled on its own. A document that fails the
                    ' payment match is logged and the loop moves on to the next number. A
                    ' calculate, save or post failure throws instead, abandoning the rest of this
                    ' file and of the run.
                    For Each doc As String In lstDocument

                        rec += 1
                        ' rec is declared inside the file's branch, so the document counter starts
                        ' again at 1 for each file while recs gives that file's own total.
                        lblProgress.Text = $"Processing document: {doc} [{rec.ToString("n0")}/{recs.ToString("n0")} documents]"
                        DoAddLog(lblProgress.Text)

                        Application.DoEvents()

                        ' Document numbers that already exist are skipped. Re-running the same
                        ' file therefore does not create duplicates of documents saved earlier.
                        If SmartIntegrationLib.IsExists_CusCashSalesDocumentNo(doc, myDBConnection) = False Then
                            DoAddLog($"Creating New Document: {doc}")
                            Application.DoEvents()

                            '**************************************************
                            '***** Start Import Main Data
                            '**************************************************

                            Dim dv As New DataView(myDataset.Tables(0))
                            ' The same filter is reused at 264 and 289, so all three tables are
                            ' cut by the same document number.
                            Dim fv As New SymeTra($"[DocumentNo] = @DocumentNo#s")
                            fv.SetParameter("DocumentNo", doc, True)
                            dv.RowFilter = fv.GenerateScript(False)

                            ' Every column named here is also in FExpectedColumnList, so the check
                            ' at 87 ensures ToTable finds them. A name added here but not added
                            ' there would let a missing column throw and end the whole run.
                            Dim dtMain As DataTable = dv.ToTable(False, "DocumentNo", "AcLocationID", "AcCustomerID", "AcTerminalID", "AcSalesmanID",
                                                                         "DocumentDate", "AcPersonalID", "AmountCentBalance", "DocumentRemark",
                                                                         "RefundReceiptNo",
                                                                         "ShipToRemark", "ShipToShipVia", "ShipToAddress1", "ShipToAddress2",
                                                                         "ShipToAddress3", "ShipToAddress4", "ShipToPhone1", "ShipToPhone2",
                                                                         "ShipToFax", "ShipToContact1", "ShipToContact2", "ShipToAttention",
                                                                         "IsBuyerInfoFollowCustomerProfile", "EInvoiceRegName_Buyer",
                                                                         "EInvoiceRegTIN_Buyer", "EInvoiceRegNumber_Buyer", "EInvoiceBuyerIsMalaysian",
                                                                         "EInvoiceBuyerRegType", "EInvoiceBuyerRegNumber_NRIC", "EInvoiceBuyerRegNumber_PASSPORT",
                                                                         "EInvoiceBuyerRegNumber_BRN", "EInvoiceBuyerRegNumber_ARMY", "EInvoiceRegSSTNumber_Buyer",
                                                                         "EInvoiceRegEmail_Buyer", "EInvoiceAddressLine0_Buyer", "EInvoiceAddressLine1_Buyer",
                                                                         "EInvoiceAddressLine2_Buyer", "EInvoiceAddressPostalZone_Buyer",
                                                                         "EInvoiceAddressCityName_Buyer", "AcEInvoiceAddressStateID_Buyer",
                                                                         "AcEInvoiceAddressCountryID_Buyer", "EInvoiceRegContactNumber_Buyer")


                            ' Each header row with this number runs the build, check, save and
                            ' post below. A number repeated on two header rows runs it twice, and
                            ' the second pass finds the document already built from both rows.
                            For Each rowMain As DataRow In dtMain.Rows

                                ' These locals feed only the log line below. DoCalculate builds
                                ' the document from dtMain, so the refund receipt number is the
                                ' only one of these values that changes what is saved, because it
                                ' is written back into rowMain.
                                Dim documentDate As String = rowMain("DocumentDate").ToString
                                Dim customerID As String = rowMain("AcCustomerID").ToString
                                Dim salesmanID As String = rowMain("AcSalesmanID").ToString
                                Dim documentRemark As String = rowMain("DocumentRemark").ToString
                                Dim refundReceiptNo As String = rowMain("RefundReceiptNo").ToString

                                DoAddLog($"Creating New Document: {doc}; Document Date: {documentDate}; Refund Receipt No: {refundReceiptNo}; Document Remark: {documentRemark}")
                                Application.DoEvents()

                                ' The truncated value is written back into rowMain, because
                                ' DoCalculate reads dtMain rather than these locals. The warning
                                ' prints the value after it has been cut to 20 characters.
                                If refundReceiptNo.Length > 20 Then
                                    refundReceiptNo = refundReceiptNo.Substring(0, 20)

                                    DoAddLog($"Warning: Refund Receipt No: {refundReceiptNo} truncated to 20 characters.")
                                    rowMain("RefundReceiptNo") = refundReceiptNo
                                End If

                                ' A refund receipt number of "0" is blanked. DoCalculate then
                                ' types the document as "01" and no refund match is looked up.
                                If refundReceiptNo.Equals("0") Then
                                    rowMain("RefundReceiptNo") = String.Empty
                                End If

                                Application.DoEvents()


                                '**************************************************
                                '***** End Import Main Data
                                '**************************************************

                                '**************************************************
                                '***** Start Import Detail Data
                                '**************************************************

                                '----Add items----
                                Dim dvItem As New DataView(myDataset.Tables(1))
                                ' Items are matched on DocumentNo alone with the same filter
                                ' object, so lines are bound to their header only by that number.
                                ' Item rows whose number has no header row in table 0 are never
                                ' imported and produce no message.
                                dvItem.RowFilter = fv.GenerateScript(False)

                                ' The count comes from the filtered view, so it is the number of
                                ' sheet rows for this document. This equals the number of detail
                                ' lines DoCalculate will build, since every row becomes a line.
                                DoAddLog("   Adding Items: " & dvItem.Count.ToString & " records...")
                                Application.DoEvents()

                                ' ToTable copies these seven columns in this order, and
                                ' DoCalculate reads them by name. A name dropped from this list
                                ' would make DoCalculate fail and return False rather than throw
                                ' here.
                                Dim dtItem As DataTable = dvItem.ToTable(False, "AcStockID", "AcStockUOMID", "ItemNotes",
                                                                                "ItemQuantity", "ItemPrice", "ItemDiscountAmount", "ItemTotal")

                                Dim Ctr_1 As Integer = 0

                                ' A non-empty cell that Convert.ToDecimal cannot parse with the
                                ' current culture throws in this pass, before DoCalculate and
                                ' outside its own catch. The exception ends the whole run through
                                ' the outer catch and leaves the file in ImportPath. A blank cell
                                ' is skipped here and later counts as 0.
                                For Each rowItem As DataRow In dtItem.Rows

                                    Ctr_1 += 1
                                    Dim stockID As String = rowItem("AcStockID").ToString
                                    Dim uomID As String = rowItem("AcStockUOMID").ToString
                                    Dim itemNotes As String = rowItem("ItemNotes").ToString
                                    If Not String.IsNullOrEmpty(rowItem("ItemQuantity").ToString) Then Dim itemQuantity As Decimal = Convert.ToDecimal(rowItem("ItemQuantity"))
                                    If Not String.IsNullOrEmpty(rowItem("ItemPrice").ToString) Then Dim itemPrice As Decimal = Convert.ToDecimal(rowItem("ItemPrice"))
                                    If Not String.IsNullOrEmpty(rowItem("ItemDiscountAmount").ToString) Then Dim itemDiscountAmount As Decimal = Convert.ToDecimal(rowItem("ItemDiscountAmount"))
                                    If Not String.IsNullOrEmpty(rowItem("ItemTotal").ToString) Then Dim itemTotal As Decimal = Convert.ToDecimal(rowItem("ItemTotal"))

                                Next

                                '----Add Payments----
                                Dim dvPayment As New DataView(myDataset.Tables(2))
                                dvPayment.RowFilter = fv.GenerateScript(False)

                                ' As with items, the count is the number of payment rows found for
                                ' this document in table 2, and each of them becomes one payment
                                ' record.
                                DoAddLog("   Adding Payments: " & dvPayment.Count.ToString & " records...")
                                Application.DoEvents()

                                Dim dtPayment As DataTable = dvPayment.ToTable(False, "AcPaymentCode", "Amount", "CardNo", "ApprovalCode")

                                Ctr_1 = 0
                                ' The same early conversion applies to payment amounts. Text that
                                ' is not a number in Amount throws here and stops the run, while a
                                ' blank amount passes and is treated as 0 by DoCalculate.
                                For Each rowPayment As DataRow In dtPayment.Rows

                                    Ctr_1 += 1
                                    Dim paymentCode As String = rowPayment("AcPaymentCode").ToString
                                    If Not String.IsNullOrEmpty(rowPayment("Amount").ToString) Then Dim paymentAmount As Decimal = Convert.ToDecimal(rowPayment("Amount"))
                                    Dim cardNo As String = rowPayment("CardNo").ToString
                                    Dim approvalCode As String = rowPayment("ApprovalCode").ToString

                                Next

                                '**************************************************
                                '***** End Import Detail Data
                                '**************************************************

                                '**************************************************
                                '***** Start Data Mapping 
                                '**************************************************

                                Dim myCSM As New AcCSM
                                Dim myCSMDetail As New List(Of AcCSD)
                                Dim myCSMPayment As New List(Of AcCSMPayment)
                                Dim myResult As Boolean = False
                                Dim myError As String = String.Empty

                                ' DoCalculate replaces the three model arguments only after a
                                ' header row has been built in full. If it fails on its first row,
                                ' they remain the empty objects created just above, and myError
                                ' holds the exception message.
                                myResult = DoCalculate(dtMain, dtItem, dtPayment, myCSM, myCSMDetail, myCSMPayment, myCompanySetting, myEInvoiceApiClient, myError)
                                Dim myAmountFinal As Decimal = 0
                                Dim myAmountPayment As Decimal = 0
                                ' The bill amount is the same figure DoCalculate stores as
                                ' AmountFinal. For example, net 10.03 with cent balance -0.03
                                ' gives 10.00. The payment rows must then sum to exactly 10.00,
                                ' because Decimal equality allows no tolerance.
                                myAmountFinal = myCSM.AmountNet + myCSM.AmountCentBalance
                                ' Every payment row counts, whatever its type or its
                                ' IsExcludeEInvoiceAmount flag, and an empty list sums to 0. A
                                ' document without item lines has AmountNet 0, so with no payments
                                ' it matches only when its cent balance is also 0.
                                myAmountPayment = myCSMPayment.Sum(Function(x) x.Amount)

                                ' A document whose payments do not match is only logged and never
                                ' saved. The file is still moved to Processed at 386, so the
                                ' document is not picked up again by a later run.
                                If myAmountFinal = myAmountPayment Then
                                    ' Import to SmartAcc Cloud Database
                                    If Not myResult Then
                                        ' This test sits inside the matching branch, so a
                                        ' DoCalculate failure raises only when the totals compared
                                        ' above are equal; otherwise the document is logged as a
                                        ' mismatch. The exception leaves through the outer catch,
                                        ' so its message becomes the run's error. No later
                                        ' document or file is processed in this run, and the
                                        ' current file stays in ImportPath.
                                        Throw New Exception(myError)
                                    End If

                                    lblProgress.Text = $"Saving document: {doc}..."
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    Dim myResultSaving As Boolean = False
                                    Dim myErrorSaving As String = String.Empty
                                    ' Saving must come before posting, because the posting
                                    ' procedure is called with the DocumentNo alone. If posting
                                    ' throws after a successful save, the document stays saved but
                                    ' unposted. A later run then skips it at the existence check
                                    ' at 200.
                                    myResultSaving = DoSaveToDatabase(myCSM, myCSMDetail, myCSMPayment, myErrorSaving)

                                    ' A failed save commits nothing, because DoSaveToDatabase
                                    ' rolls back its transaction, and this throw stops the run
                                    ' before the file is moved. The document is therefore still
                                    ' new on the next run and is tried again.
                                    If Not myResultSaving Then
                                        Throw New Exception(myErrorSaving)
                                    End If

                                    lblProgress.Text = $"Posting document: {doc}..."
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    Dim myResultPosting As Boolean = False
                                    Dim myErrorPosting As String = String.Empty
                                    ' Posting sends only the DocumentNo of myCSM. It runs on its
                                    ' own connection after the save transaction has committed, and
                                    ' no other field of the model reaches the procedure.
                                    myResultPosting = DoPostingTransaction(myCSM, myErrorPosting)

                                    If Not myResultPosting Then
                                        Throw New Exception(myErrorPosting)
                                    End If
                                Else
                                    ' F2 prints both amounts with two decimals. For example, a
                                    ' document paid 9.50 against a bill of 10.00 logs that total
                                    ' payment amount 9.50 does not match bill amount 10.00.
                                    Dim msgSkipped = $"{doc} Record skipped due to total payment amount {myAmountPayment.ToString("F2")} does not match bill amount {myAmountFinal.ToString("F2")}"
                                    DoAddLog(msgSkipped)
                                    sbSkipRecs.AppendLine(msgSkipped)
                                    Application.DoEvents()
                                End If


                                '**************************************************
                                '***** End Data Mapping 
                                '**************************************************

                            Next

                        Else
                            DoAddLog($"Record skipped due to Document already exists: {doc}")
                            Application.DoEvents()
                        End If

                    Next

                    ' The mismatch messages were already logged one by one inside the loop. This
                    ' repeats them together so that they also appear as a block after the file's
                    ' last document.
                    If sbSkipRecs.Length > 0 Then
                        DoAddLog(sbSkipRecs.ToString)
                    End If

                    ' Move files to processed folder
                    If Not IO.Directory.Exists(myProcessedPath) Then
                        IO.Directory.CreateDirectory(myProcessedPath)
                    End If
                    Try
                        ' If the delete fails, the file stays in the import folder and is imported
                        ' again next run. Documents that were saved are skipped at 200, but
                        ' mismatched ones are re-evaluated.
                        IO.File.Copy(myFile, IO.Path.Combine(myProcessedPath, IO.Path.GetFileName(myFile)), True)
                        IO.File.Delete(myFile)
                    Catch ex As Exception
                        DoAddLog(ex.Message)
                        SyncErrorLog.AppendLine($"Failed to move file to {myProcessedPath}. {ex.Message}")
                        ' Unlike a failed move to Error, this sets SyncStatus, which the top of
                        ' the next pass turns into myHasFailedFile. The run therefore ends as
                        ' Failed even when every document of the file was imported and posted.
                        SyncStatus = SyncStatusEnum.Failed
                        Application.DoEvents()
                    End Try

                End If

            Next

            lblProgress.Text = "Process completed."
            Application.DoEvents()
            ' A file held back by its column, location, customer, stock or payment check, or not moved to
            ' Processed, marks the run Failed.
            If myHasFailedFile Then SyncStatus = SyncStatusEnum.Failed

        Catch ex As Exception
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            ' Only the exception message is kept, without the file or document it came from. The
            ' progress lines written to the task log just before identify which document was being
            ' handled.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Maps one document's header, item and payment tables onto the AcCSM, AcCSD and AcCSMPayment
    ''' models and computes the totals and e-invoice amounts. Errors are returned as False with the
    ''' message instead of being thrown.
    ''' </summary>
    Private Function DoCalculate(ByVal paramCSM As DataTable,
                                 ByVal paramCSD As DataTable,
                                 ByVal paramCSMPayment As DataTable,
                                 ByRef paramAcCSM As AcCSM,
                                 ByRef paramAcCSD As List(Of AcCSD),
                                 ByRef paramAcCSMPayment As List(Of AcCSMPayment),
                                 ByVal paramCompanySetting As SmartCompanySystemSetting,
                                 ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                                 ByRef paramError As String) As Boolean

        Dim myResult As Boolean = False

        Try

            ' Every header and line built in this call carries SMART as creator and editor and
            ' shares the single timestamp taken on the next line. All records of one document
            ' therefore have identical CreateDate and EditDate values.
            Const cmSystemUserID = "SMART"
            Dim cmDateTimeNow = Now

            ' All of paramCSM is walked and the outputs are assigned on every pass. With more than
            ' one header row, only the last row's document is returned, but the item and payment
            ' tables are attached in full each time.
            For Each row As DataRow In paramCSM.Rows
                ' The company comes from the task, not from the sheet. It is stamped on the header
                ' and on each line, and it scopes the stock lookup.
                Dim myAcCompanyID = AcCompanyID
                Dim myDocumentNo = row("DocumentNo").ToString
                Dim myAcLocationID = row("AcLocationID").ToString
                ' Terminal and personal IDs are copied as read. Unlike locations and customers,
                ' they are never checked against the database before the save.
                Dim myAcTerminalID = row("AcTerminalID").ToString
                Dim myAcCustomerID = row("AcCustomerID").ToString
                Dim myAcSalesmanID = row("AcSalesmanID").ToString
                ' ParseExact throws unless the cell's text is exactly a four-digit year, a
                ' two-digit month and a two-digit day separated by hyphens. A cell read as a
                ' DateTime value would turn into culture-formatted text with a time and fail. The
                ' failure returns False with the message.
                Dim myDocumentDate = Date.ParseExact(row("DocumentDate").ToString, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                Dim myAcPersonalID = row("AcPersonalID").ToString
                ' CDec throws on an empty cell, so AmountCentBalance must be filled, even if only
                ' with 0. It is converted using the current culture.
                Dim myAmountCentBalance = CDec(row("AmountCentBalance").ToString)
                Dim myDocumentRemark = row("DocumentRemark").ToString
                Dim myRefundReceiptNo = row("RefundReceiptNo").ToString
                ' A blank cell reads as an empty string through ToString. The String.IsNullOrEmpty
                ' tests further down take that as the signal to use the customer record or the
                ' fixed fallback instead.
                Dim myEInvoiceRegName_Buyer = row("EInvoiceRegName_Buyer").ToString
                Dim myEInvoiceBuyerRegType = row("EInvoiceBuyerRegType").ToString
                Dim myEInvoiceRegEmail_Buyer = row("EInvoiceRegEmail_Buyer").ToString
                Dim myEInvoiceRegContactNumber_Buyer = row("EInvoiceRegContactNumber_Buyer").ToString
                Dim myAcEInvoiceAddressStateID_Buyer = row("AcEInvoiceAddressStateID_Buyer").ToString
                Dim myAcEInvoiceAddressCountryID_Buyer = row("AcEInvoiceAddressCountryID_Buyer").ToString

                '----Start of Assignment to SmartAcc Models----
                Dim myAcCSM As New AcCSM
                Dim myAcCSDList As New List(Of AcCSD)
                Dim myAcCSMPayment As New List(Of AcCSMPayment)
                Dim pCompanySetting As SmartCompanySystemSetting = paramCompanySetting
                Dim pEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                ' The customer record is loaded through the class-level myConnection. The ShipTo
                ' fields and the buyer TIN, registration numbers and address lines come only from
                ' this record, even though the sheet must carry those columns. The buyer name,
                ' registration type, email, contact number, state and country use the sheet's
                ' value first and fall back to the customer record or a fixed value.
                Dim myAcCustomer As New AcCustomer(myAcCustomerID, myConnection)

                ' CSM (Main Data)
                With myAcCSM
                    .DocumentNo = myDocumentNo
                    .AcCompanyID = myAcCompanyID
                    .AcLocationID = myAcLocationID
                    .AcTerminalID = myAcTerminalID
                    .AcCustomerID = myAcCustomerID
                    If Not String.IsNullOrEmpty(myAcSalesmanID) Then
                        .AcSalesmanID = myAcSalesmanID
                    Else
                        ' "NA" is used when the sheet has no salesman, and every detail line
                        ' copies it at 869.
                        .AcSalesmanID = "NA"
                    End If
                    .DocumentDate = myDocumentDate
                    ' The parsed date has no time of day, so DocumentTime is stored at midnight.
                    .DocumentTime = myDocumentDate
                    .DocumentStatus = "C"
                    .AcPersonalID = myAcPersonalID
                    .DocumentRemark = myDocumentRemark
                    ' The value arrives already cut to 20 characters and with "0" blanked, because
                    ' DoSyncData writes those changes into dtMain before calling this method. The
                    ' type test further down therefore sees the adjusted text.
                    .RefundReceiptNo = myRefundReceiptNo
                    .TableNo = String.Empty
                    .PaxCount = 0
                    .ShipToRemark = String.Empty
                    .ShipToShipVia = String.Empty
                    .ShipToAddress1 = myAcCustomer.ShipToAddress1
                    .ShipToAddress2 = myAcCustomer.ShipToAddress2
                    .ShipToAddress3 = myAcCustomer.ShipToAddress3
                    .ShipToAddress4 = myAcCustomer.ShipToAddress4
                    .ShipToPhone1 = myAcCustomer.ShipToPhone1
                    .ShipToPhone2 = myAcCustomer.ShipToPhone2
                    .ShipToFax = myAcCustomer.ShipToFax
                    .ShipToContact1 = myAcCustomer.ShipToContact1
                    .ShipToContact2 = myAcCustomer.ShipToContact2
                    .ShipToAttention = myAcCustomer.ShipToAttention
                    .CreateBy = cmSystemUserID
                    .CreateDate = cmDateTimeNow
                    .EditBy = cmSystemUserID
                    .EditDate = cmDateTimeNow
                    .Stamp = 0
                    .AcCountryID = String.Empty
                    ' GST, SVT and SLT are all switched off, and no tax is computed anywhere in
                    ' this method. That is why every line's tax fields and the document's tax
                    ' totals stay 0.
                    .IsEnableGST = "N"
                    ' The department, job and account numbers come from the company setting loaded
                    ' once per run, so every document of the run uses the same accounts. Only the
                    ' line sales account can differ, through the stock record.
                    .AcAccountDepartmentID = pCompanySetting.AcAccountDepartmentID
                    .AcAccountJobID = pCompanySetting.AcAccountJobID
                    .AccountNoBankCharge = pCompanySetting.AccountNoBankCharge
                    .AccountNoServiceCharge = pCompanySetting.AccountNoServiceCharge
                    .AccountNoRoundCent = pCompanySetting.AccountNoRoundCent
                    .AccountNoOtherBalance = pCompanySetting.AccountNoOtherBalance
                    .AccountNoSalesCashCollect = pCompanySetting.AccountNoSalesCashCollect
                    .AccountNoDiscount = pCompanySetting.AccountNoSalesDiscount
                    .AccountNoTax = pCompanySetting.AccountNoSalesTax
                    .AccountNoServiceChargeGST = pCompanySetting.AccountNoServiceChargeGST
                    .IsDepositTransaction = "N"
                    .IsRoundCent = "Y"
                    .ExportDeclarationNumber = String.Empty
                    .IsEnableSVT = "N"
                    .IsEnableSLT = "N"
                    .SSTExemptionCertNumber = String.Empty
                    .AcShippingMethodID = String.Empty

                    ' The flag depends on each document's own date, not on the run date, so two
                    ' documents of one file can receive different values.
                    If pCompanySetting.IsEInvoiceMYSEffective(myDocumentDate) Then
                        .IsEnableEInvoiceMYS = "Y"
                    Else
                        .IsEnableEInvoiceMYS = "N"
                    End If

                    .AcEInvoiceDocumentFlowID = "Open"
                    .AcEInvoiceDocumentStatusID = String.Empty
                    .AcEInvoiceDocumentOverallStatusID = String.Empty
                    ' Left as Nothing so that DoSaveToDatabase writes DBNull for each of these
                    ' nullable dates.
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

                    '----E-INVOICE FIELDS (SUPPLIER [SELLER])
                    .EInvoiceRegName_Supplier = pCompanySetting.EInvoiceRegName
                    If Not String.IsNullOrEmpty(myEInvoiceRegName_Buyer) Then
                        .EInvoiceRegName_Buyer = myEInvoiceRegName_Buyer
                    Else
                        .EInvoiceRegName_Buyer = myAcCustomer.EInvoiceRegName
                    End If

                    .EInvoiceRegTIN_Supplier = pCompanySetting.EInvoiceRegTIN

                    .EInvoiceRegNumber_Supplier = pCompanySetting.EInvoiceRegNumber

                    ' Supplier identity is copied from the company setting without fallbacks, so a
                    ' blank value there stays blank on every document. Only the SST and tourism
                    ' tax numbers get "NA" in place of a blank.
                    .EInvoiceSupplierIsMalaysian = pCompanySetting.EInvoiceIsMalaysian

                    .EInvoiceSupplierRegType = pCompanySetting.EInvoiceRegType

                    .EInvoiceSupplierRegNumber_NRIC = pCompanySetting.EInvoiceRegNumber_NRIC

                    .EInvoiceSupplierRegNumber_PASSPORT = pCompanySetting.EInvoiceRegNumber_PASSPORT

                    .EInvoiceSupplierRegNumber_BRN = pCompanySetting.EInvoiceRegNumber_BRN

                    .EInvoiceSupplierRegNumber_ARMY = pCompanySetting.EInvoiceRegNumber_ARMY

                    If Not String.IsNullOrEmpty(pCompanySetting.EInvoiceRegSSTNumber) Then
                        .EInvoiceRegSSTNumber_Supplier = pCompanySetting.EInvoiceRegSSTNumber
                    Else
                        ' "NA" stands in for an empty SST or tourism tax number here and at 566
                        ' and 592.
                        .EInvoiceRegSSTNumber_Supplier = "NA"
                    End If

                    If Not String.IsNullOrEmpty(pCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                        .EInvoiceRegTourismTaxRegNumber_Supplier = pCompanySetting.EInvoiceRegTourismTaxRegNumber
                    Else
                        .EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                    End If

                    .EInvoiceRegEmail_Supplier = pCompanySetting.EInvoiceRegEmail

                    .AcEInvoiceSupplierMSICID_Supplier = pCompanySetting.AcEInvoiceSupplierMSICID
                    .EInvoiceRegBusinessActivityDescription_Supplier = pCompanySetting.EInvoiceRegBusinessActivityDescription

                    ' Buyer
                    .EInvoiceRegTIN_Buyer = myAcCustomer.EInvoiceRegTIN
                    .EInvoiceRegNumber_Buyer = myAcCustomer.EInvoiceRegNumber
                    .EInvoiceBuyerIsMalaysian = myAcCustomer.EInvoiceIsMalaysian
                    If Not String.IsNullOrEmpty(myEInvoiceBuyerRegType) Then
                        .EInvoiceBuyerRegType = myEInvoiceBuyerRegType
                    Else
                        .EInvoiceBuyerRegType = myAcCustomer.EInvoiceRegType
                    End If

                    ' The buyer's registration numbers come from the customer record for every
                    ' type, even when the sheet supplies its own value in EInvoiceBuyerRegType.
                    .EInvoiceBuyerRegNumber_NRIC = myAcCustomer.EInvoiceRegNumber_NRIC
                    .EInvoiceBuyerRegNumber_PASSPORT = myAcCustomer.EInvoiceRegNumber_PASSPORT
                    .EInvoiceBuyerRegNumber_BRN = myAcCustomer.EInvoiceRegNumber_BRN
                    .EInvoiceBuyerRegNumber_ARMY = myAcCustomer.EInvoiceRegNumber_ARMY

                    If Not String.IsNullOrEmpty(myAcCustomer.EInvoiceRegSSTNumber) Then
                        .EInvoiceRegSSTNumber_Buyer = myAcCustomer.EInvoiceRegSSTNumber
                    Else
                        .EInvoiceRegSSTNumber_Buyer = "NA"
                    End If
                    If Not String.IsNullOrEmpty(myEInvoiceRegEmail_Buyer) Then
                        .EInvoiceRegEmail_Buyer = myEInvoiceRegEmail_Buyer
                    Else
                        .EInvoiceRegEmail_Buyer = myAcCustomer.EInvoiceRegEmail
                    End If

                    '----E-INVOICE FIELDS (SELLER)
                    .EInvoiceAddressLine0_Supplier = pCompanySetting.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Supplier = pCompanySetting.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Supplier = pCompanySetting.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Supplier = pCompanySetting.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Supplier = pCompanySetting.EInvoiceAddressCityName
                    .AcEInvoiceAddressStateID_Supplier = pCompanySetting.AcEInvoiceAddressStateID
                    .AcEInvoiceAddressCountryID_Supplier = pCompanySetting.AcEInvoiceAddressCountryID

                    '----E-INVOICE FIELDS (BUYER)
                    .EInvoiceAddressLine0_Buyer = myAcCustomer.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Buyer = myAcCustomer.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Buyer = myAcCustomer.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Buyer = myAcCustomer.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Buyer = myAcCustomer.EInvoiceAddressCityName
                    If Not String.IsNullOrEmpty(myAcEInvoiceAddressStateID_Buyer) Then
                        .AcEInvoiceAddressStateID_Buyer = myAcEInvoiceAddressStateID_Buyer
                    Else
                        ' When the sheet is blank, state "00" and country "MYS" are used, and the
                        ' customer record is not consulted for these two fields.
                        .AcEInvoiceAddressStateID_Buyer = "00"
                    End If
                    If Not String.IsNullOrEmpty(myAcEInvoiceAddressCountryID_Buyer) Then
                        .AcEInvoiceAddressCountryID_Buyer = myAcEInvoiceAddressCountryID_Buyer
                    Else
                        .AcEInvoiceAddressCountryID_Buyer = "MYS"
                    End If

                    .EInvoiceRegContactNumber_Supplier = pCompanySetting.EInvoiceRegContactNumber
                    If Not String.IsNullOrEmpty(myEInvoiceRegContactNumber_Buyer) Then
                        .EInvoiceRegContactNumber_Buyer = myEInvoiceRegContactNumber_Buyer
                    Else
                        .EInvoiceRegContactNumber_Buyer = myAcCustomer.EInvoiceRegContactNumber
                    End If

                    .EInvoiceVersion = pEInvoiceApiClient.EInvoiceVersion
                    ' A blank refund receipt number, or one equal to "0", gives "01", and any
                    ' other value gives "04". The checks at 790, 942 and 1042 test for the same
                    ' "04" text and must stay in step with it.
                    If (String.IsNullOrEmpty(myRefundReceiptNo)) Or (myRefundReceiptNo.Equals("0")) Then
                        .AcEInvoiceDocumentTypeID = "01"
                    Else
                        .AcEInvoiceDocumentTypeID = "04"
                    End If
                    ' The e-invoice number is the sheet's document number unchanged, with whatever
                    ' length and characters the sheet used.
                    .EInvoiceDocumentNumber = .DocumentNo
                    .EInvoiceValidationUUID_Original = String.Empty
                    .EInvoiceCancelReason = String.Empty

                    ' The e-invoice date is the sale's document date. Only the time of day on the
                    ' next line is taken from the clock.
                    .EInvoiceDate = myDocumentDate
                    ' The time of day comes from the moment this runs, not from the sale itself.
                    .EInvoiceDateTime = New Date(myDocumentDate.Year, myDocumentDate.Month, myDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)

                    .EInvoiceIssuerDigitalSignature = String.Empty
                    .AcEInvoiceCurrencyID = pCompanySetting.AcCurrencyID
                    ' The company currency is used with rate 1, so none of the amounts below is
                    ' converted.
                    .EInvoiceCurrencyRate = 1


                    .AcEInvoiceBillingFrequencyID = String.Empty
                    .EInvoiceBillingPeriodStartDate = Nothing
                    .EInvoiceBillingPeriodEndDate = Nothing

                    '----E-INVOICE FIELDS (TAX DETAILS)
                    .AcEInvoiceItemTaxTypeID_Document = "06"
                    .EInvoiceDocumentTaxAmountPerTaxType = 0
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    .EInvoiceDocumentTaxExemptionDetails = Nothing
                    .EInvoiceDocumentAmountExemptedFromTax = 0

                    ' All seven totals set to 0 here, and the rounding amount below, are
                    ' recomputed from the lines and payments in the calculation block at the end
                    ' of this pass. The zeros are replaced before the model is handed back.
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

                    ' The prepayment amount is likewise overwritten at the end of the pass. Its
                    ' date, time and reference numbers stay empty.
                    .EInvoicePrePaymentAmount = 0
                    .EInvoicePrePaymentDate = Nothing
                    .EInvoicePrePaymentDateTime = Nothing
                    .EInvoicePrePaymentReferenceNumber = Nothing
                    .EInvoiceBillReferenceNumber = Nothing
                    ' The shipping recipient is marked not applicable and billing as the same as
                    ' shipping. All recipient details therefore stay empty, apart from the fixed
                    ' IsMalaysian and RegType values.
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
                    ' All submission, validation, get-submission and cancel fields start empty,
                    ' "N", 0 or Nothing. This method only creates the document and fills none of
                    ' them.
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
                    .EInvoiceProcessStamp = 0
                    .EInvoiceProcessName = String.Empty
                    .EInvoiceProcessBy = String.Empty
                    .EInvoiceProcessStartDate = Nothing
                    .EInvoiceProcessEndDate = Nothing
                    .EInvoiceProcessLog = String.Empty
                    .EInvoiceSEPSelfServiceUrl = String.Empty

                    ' A refund is linked through its RefundReceiptNo to an earlier cash sale. The
                    ' validation UUID looked up for that number replaces the empty value set at
                    ' 640.
                    If .AcEInvoiceDocumentTypeID.Equals("04") Then
                        Dim myEInvoiceMatchType As String = "Cash Sales"
                        ' Both the match document number and the reference number are
                        ' RefundReceiptNo after the caller's 20-character cut. The original sale
                        ' is therefore looked up by that possibly shortened text.
                        Dim myEInvoiceMatchDocumentNo As String = .RefundReceiptNo
                        Dim myEInvoiceMatchReferenceNumber As String = .RefundReceiptNo
                        Dim myEInvoiceValidationUUID_Original As String = SmartIntegrationLib.GetAcCSM_EInvoiceValidationUUID(myEInvoiceMatchReferenceNumber, myDBConnection)

                        .EInvoiceMatchType = myEInvoiceMatchType
                        .EInvoiceMatchDocumentNo = myEInvoiceMatchDocumentNo
                        .EInvoiceMatchReferenceNumber = myEInvoiceMatchReferenceNumber
                        .EInvoiceValidationUUID_Original = myEInvoiceValidationUUID_Original
                    Else
                        .EInvoiceMatchType = String.Empty
                        .EInvoiceMatchDocumentNo = String.Empty
                        .EInvoiceMatchReferenceNumber = String.Empty
                        .EInvoiceValidationUUID_Original = String.Empty
                    End If

                End With

                ' CSD (Detail Data)
                Dim iCtrDtl As Integer = 0
                ' Lines are numbered from 1 in the order of the sheet, and the same number is used
                ' for ItemNo and ItemDisplaySeq.
                For Each rowDetail As DataRow In paramCSD.Rows

                    iCtrDtl = iCtrDtl + 1
                    Dim myStockID = rowDetail("AcStockID").ToString
                    Dim myStockUOMID = rowDetail("AcStockUOMID").ToString
                    Dim myItemNotes = rowDetail("ItemNotes").ToString
                    Dim myItemQuantity As Decimal = 0
                    Dim myItemPrice As Decimal = 0
                    Dim myDiscount = rowDetail("ItemDiscountAmount").ToString
                    Dim myItemDiscountAmount As Decimal = 0
                    ' With GST off, each line gets GST 0, and the with- and without-GST figures
                    ' below are simply the plain price, discount and total. The e-invoice unit
                    ' price is therefore the sheet's price.
                    Dim myIsGSTInclusive = "N"
                    Dim myGSTAmount As Decimal = 0

                    ' Convert.ToDecimal takes the cell object. A numeric cell converts directly, a
                    ' text cell is parsed with the current culture, and a blank cell leaves the 0
                    ' set above.
                    If Not String.IsNullOrEmpty(rowDetail("ItemQuantity").ToString) Then myItemQuantity = Convert.ToDecimal(rowDetail("ItemQuantity"))
                    If Not String.IsNullOrEmpty(rowDetail("ItemPrice").ToString) Then myItemPrice = Convert.ToDecimal(rowDetail("ItemPrice"))
                    If Not String.IsNullOrEmpty(rowDetail("ItemDiscountAmount").ToString) Then myItemDiscountAmount = Convert.ToDecimal(rowDetail("ItemDiscountAmount"))

                    ' When no stock row is found, the defaults above stay in place. When several
                    ' rows are found, the last one wins. A blank AccountNoSales falls back to the
                    ' company account at 897, but a blank classification or tax type from the
                    ' stock row replaces the defaults with blank.
                    Dim dtStockInfo As DataTable = SmartIntegrationLib.GetStockInfo(myAcCompanyID, myStockID, myStockUOMID, myDBConnection)
                    Dim myStockBarcode As String = String.Empty
                    Dim myAccountNoItem As String = pCompanySetting.AccountNoSales
                    Dim myAcEInvoiceItemClassificationID As String = "022"
                    Dim myAcEInvoiceItemTaxTypeID As String = "06"

                    For Each rowStock As DataRow In dtStockInfo.Rows
                        myStockBarcode = rowStock("StockBarcode").ToString
                        myAccountNoItem = rowStock("AccountNoSales").ToString
                        myAcEInvoiceItemClassificationID = rowStock("AcEInvoiceItemClassificationID").ToString
                        myAcEInvoiceItemTaxTypeID = rowStock("AcEInvoiceItemTaxTypeID").ToString
                    Next

                    Dim myDetail As New AcCSD
                    With myDetail
                        .DocumentNo = myAcCSM.DocumentNo
                        .ItemNo = iCtrDtl
                        .RecNo = String.Empty
                        .ItemDisplaySeq = CDec(iCtrDtl)
                        .AcCompanyID = myAcCompanyID
                        .AcStockID = myStockID
                        .AcStockUOMID = myStockUOMID
                        .StockBarcode = myStockBarcode
                        .ItemNotes = myItemNotes
                        .ItemQuantity = myItemQuantity
                        .ItemPrice = myItemPrice
                        ' This is the line amount before discount, signed by the quantity. For
                        ' example, 3 x 2.50 gives 7.50 and -3 x 2.50 gives -7.50.
                        .ItemAmount = myItemPrice * myItemQuantity
                        .ItemDiscountType = myItemDiscountAmount.ToString
                        .ItemDiscountAmount = myItemDiscountAmount
                        ' The whole discount goes into the first of the three discount slots. The
                        ' other two slots and all three percentages stay 0.
                        .ItemDiscount1Amount = .ItemDiscountAmount
                        .ItemDiscount2Amount = 0
                        .ItemDiscount3Amount = 0
                        .ItemDiscount1Percent = 0
                        .ItemDiscount2Percent = 0
                        .ItemDiscount3Percent = 0
                        ' Negative quantities are treated as return lines, so the discount is
                        ' added back instead of taken off, and either way it shrinks the line's
                        ' size. For example, qty 2 at 5.00 with discount 1.00 gives amount 10.00
                        ' and total 9.00. Qty -2 at 5.00 with discount 1.00 gives amount -10.00
                        ' and total -9.00.
                        If .ItemQuantity < 0 Then
                            .ItemTotal = .ItemAmount + .ItemDiscountAmount
                        Else
                            .ItemTotal = .ItemAmount - .ItemDiscountAmount
                        End If
                        .ItemPromotionPrice = 0
                        .AcSalesmanID = myAcCSM.AcSalesmanID
                        .AcDiscountCode = String.Empty
                        .DiscountReason = String.Empty
                        .VoidReason = String.Empty
                        .CreateBy = cmSystemUserID
                        .CreateDate = cmDateTimeNow
                        .EditBy = cmSystemUserID
                        .EditDate = cmDateTimeNow
                        .Stamp = 0

                        .AcTaxID = String.Empty
                        ' Line-level matching stays off even on type "04" documents. The link to
                        ' the original sale is kept only on the header.
                        .MatchIsActive = "N"
                        .MatchType = String.Empty
                        .MatchDocumentNo = String.Empty
                        .MatchItemNo = 0
                        .ItemIsGSTInclusive = myIsGSTInclusive
                        .ItemIsCapitalGoods = "N"
                        .ItemGSTPercent = 0
                        .ItemPriceInput = .ItemPrice
                        .ItemPriceWithGST = .ItemPrice
                        .ItemPriceWithoutGST = .ItemPrice
                        .ItemDiscountAmountWithGST = .ItemDiscountAmount
                        .ItemDiscountAmountWithoutGST = .ItemDiscountAmount
                        .ItemTotalWithGST = .ItemTotal
                        .ItemTotalWithoutGST = .ItemTotal
                        .ItemGSTAmount = myGSTAmount
                        .ItemLocalGSTAmount = myGSTAmount

                        If myAccountNoItem = String.Empty Then
                            .AccountNoItem = pCompanySetting.AccountNoSales
                        Else
                            .AccountNoItem = myAccountNoItem
                        End If

                        ' The GST account is still taken from the company setting, though with GST
                        ' 0 the lines carry no tax amount for it.
                        .AccountNoGST = pCompanySetting.AccountNoGSTOutputControl
                        .AcAccountDepartmentID = pCompanySetting.AcAccountDepartmentID
                        .AcAccountJobID = pCompanySetting.AcAccountJobID
                        .AcDocumentChannelID = Nothing
                        .AcSalesmanID02 = String.Empty
                        .SalesmanCommissionAmount = 0
                        .SalesmanCommissionAmount02 = 0
                        .AcTariffID = String.Empty
                        .ItemRemark3 = String.Empty

                        ' ---> Begin of E-INVOICE
                        .AcEInvoiceItemClassificationID = myAcEInvoiceItemClassificationID
                        ' The e-invoice description keeps only the first 300 characters of
                        ' ItemNotes.
                        If .ItemNotes.Length <= 300 Then
                            .EInvoiceItemDescription = .ItemNotes
                        Else
                            .EInvoiceItemDescription = .ItemNotes.Substring(0, 300)
                        End If
                        .EInvoiceItemUnitPrice = .ItemPriceWithoutGST
                        .AcEInvoiceItemTaxTypeID = myAcEInvoiceItemTaxTypeID
                        .EInvoiceItemTaxRate = .ItemGSTPercent
                        .EInvoiceItemTaxAmount = .ItemGSTAmount
                        .EInvoiceItemTaxExemptionDetails = String.Empty
                        .EInvoiceItemAmountExemptedFromTax = 0
                        ' SubTotal is price times quantity before discount, the same as
                        ' ItemAmount, while TotalExcludingTax is the discounted ItemTotal. For qty
                        ' 2 at 5.00 with 1.00 off, these are 10.00 and 9.00.
                        .EInvoiceItemSubTotal = .ItemPriceWithoutGST * .ItemQuantity
                        .EInvoiceItemTotalExcludingTax = .ItemTotalWithoutGST
                        .EInvoiceItemQuantity = .ItemQuantity
                        ' The measurement keeps only the first 5 characters of the UOM ID.
                        If .AcStockUOMID.Length <= 5 Then
                            .EInvoiceItemMeasurement = .AcStockUOMID
                        Else
                            .EInvoiceItemMeasurement = .AcStockUOMID.Substring(0, 5)
                        End If
                        ' No discount rate, fee, tariff code or origin country is derived for the
                        ' line. Only the discount amount is carried into the e-invoice fields.
                        .EInvoiceItemDiscountRate = 0
                        .EInvoiceItemDiscountAmount = .ItemDiscountAmount
                        .EInvoiceItemFeeChargeRate = 0
                        .EInvoiceItemFeeChargeAmount = 0
                        .EInvoiceItemProductTariffCode = String.Empty
                        .AcEInvoiceItemOriginCountryID = String.Empty
                        .AcINCardPointExemptID = String.Empty

                        ' On a type "04" document the e-invoice quantity, subtotal, total
                        ' excluding tax and tax amount take the opposite sign of the stored line.
                        ' For example, a line of qty -2 at 5.00 gets EInvoiceItemQuantity 2 and
                        ' EInvoiceItemSubTotal 10.00, while a positive line would turn negative.
                        ' The unit price and discount amount keep their stored sign.
                        If myAcCSM.AcEInvoiceDocumentTypeID.Equals("04") Then
                            .EInvoiceItemTaxAmount = .ItemGSTAmount * -1
                            .EInvoiceItemSubTotal = (.ItemPriceWithoutGST * .ItemQuantity) * -1
                            .EInvoiceItemTotalExcludingTax = .ItemTotalWithoutGST * -1
                            .EInvoiceItemDiscountAmount = .ItemDiscountAmount
                            .EInvoiceItemAmountExemptedFromTax = 0
                            .EInvoiceItemQuantity = .ItemQuantity * -1
                        End If

                    End With
                    ' <--- End of E-INVOICE

                    myAcCSDList.Add(myDetail)

                Next

                ' CSMPayment (Detail Data)
                iCtrDtl = 0
                ' Payments are numbered from 1 in sheet order, reusing the line counter after it
                ' has been reset to 0.
                For Each rowPayment As DataRow In paramCSMPayment.Rows

                    iCtrDtl = iCtrDtl + 1

                    Dim myPaymentCode = rowPayment("AcPaymentCode").ToString
                    Dim myAmount As Decimal = 0
                    Dim myCardNo = rowPayment("CardNo").ToString
                    ' The card number keeps only its first 50 characters.
                    If myCardNo.Length > 50 Then myCardNo = myCardNo.Substring(0, 50)
                    Dim myApprovalCode = rowPayment("ApprovalCode").ToString

                    ' Amount keeps its sheet sign, so a negative document is balanced by negative
                    ' payments. Lines totalling -9.00 with no cent balance need payments summing
                    ' to -9.00 to pass the comparison in DoSyncData.
                    If Not String.IsNullOrEmpty(rowPayment("Amount").ToString) Then myAmount = Convert.ToDecimal(rowPayment("Amount"))

                    Dim myPayment As New AcCSMPayment
                    Dim mySelectPayment As New AcPayment
                    ' If the query fails, GetAcPayment throws the query error. The catch at the
                    ' end of this function turns that into a False result with the message.
                    mySelectPayment = GetAcPayment(myPaymentCode, myDBConnection)

                    With myPayment
                        .DocumentNo = myAcCSM.DocumentNo
                        .ItemNo = iCtrDtl
                        .AcPaymentCode = myPaymentCode
                        ' PaymentType and IsExcludeEInvoiceAmount come from the AcPayment row. For
                        ' a code with no row, they keep the values of a freshly constructed
                        ' AcPayment.
                        .PaymentType = mySelectPayment.PaymentType
                        .Amount = myAmount
                        .CardNo = myCardNo
                        .ApprovalCode = myApprovalCode
                        .BankCharges = 0
                        .BankName = String.Empty
                        .CardName = String.Empty
                        .IsExcludeEInvoiceAmount = mySelectPayment.IsExcludeEInvoiceAmount
                    End With

                    myAcCSMPayment.Add(myPayment)

                Next

                '----End of Assignment to SmartAcc Models----

                '----Start Calculations----
                With myAcCSM
                    'CSM 
                    .AmountGross = myAcCSDList.Sum(Function(x) x.ItemTotal)
                    ' With no GST, ItemTotalWithGST equals ItemTotal, so AmountNet equals
                    ' AmountGross. AmountFinal adds the cent balance, which matches the figure
                    ' compared at 324.
                    .AmountItemDiscountTotal = myAcCSDList.Sum(Function(x) x.ItemDiscountAmount)
                    ' These totals are plain sums, with the signs carried by the lines. Lines of
                    ' (2 x 5.00, 1.00 off) and (-1 x 3.00, 0.50 off) give AmountItemAmountTotal
                    ' 7.00 and AmountItemDiscountTotal 1.50. AmountGross is 9.00 + (-2.50) = 6.50,
                    ' since the return line adds its discount back.
                    .AmountItemAmountTotal = myAcCSDList.Sum(Function(x) x.ItemAmount)
                    .AmountNet = myAcCSDList.Sum(Function(x) x.ItemTotalWithGST)
                    .AmountCentBalance = myAmountCentBalance
                    .AmountFinal = .AmountNet + myAmountCentBalance

                    ' Without payment rows, the cash, card and other amounts are not assigned here
                    ' and keep the values held by a new AcCSM.
                    If myAcCSMPayment.Count > 0 Then
                        ' Buckets are chosen by the payment type read from AcPayment, and the text
                        ' match is exact. CHEQUE payments fall into none of the three buckets. For
                        ' example, CASH 5, CARD 3, CHEQUE 2 and another type 1 give AmountCash 5,
                        ' AmountCard 3 and AmountOther 1. The full 11 still counts in the payment
                        ' total compared at 325.
                        Dim cashAmount As Decimal = myAcCSMPayment.Where(Function(p) p.PaymentType = "CASH").Sum(Function(p) p.Amount)
                        Dim cardAmount As Decimal = myAcCSMPayment.Where(Function(p) p.PaymentType = "CARD").Sum(Function(p) p.Amount)
                        Dim otherAmount As Decimal = myAcCSMPayment.Where(Function(p) (p.PaymentType <> "CASH") AndAlso (p.PaymentType <> "CARD") AndAlso (p.PaymentType <> "CHEQUE")).Sum(Function(p) p.Amount)

                        If Not IsDBNull(cashAmount) Then .AmountCash = cashAmount
                        If Not IsDBNull(cardAmount) Then .AmountCard = cardAmount
                        If Not IsDBNull(otherAmount) Then .AmountOther = otherAmount
                    End If

                    .EInvoiceDocumentTaxAmountPerTaxType = 0
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    .EInvoiceDocumentTaxExemptionDetails = String.Empty
                    .EInvoiceDocumentAmountExemptedFromTax = 0
                    ' The discount total is the sum of the line discounts plus the document-level
                    ' AmountDiscount. With the two example lines, it is 1.50 plus that amount.
                    .EInvoiceTotalDiscountValue = .AmountItemDiscountTotal + .AmountDiscount
                    .EInvoiceTotalFeeChargeAmount = 0
                    ' The rounding amount is the sheet's cent balance as given, for example -0.03,
                    ' not a value recomputed from the lines.
                    .EInvoiceRoundingAmount = .AmountCentBalance
                    .EInvoiceTotalTaxAmount = .AmountGSTTotal
                    .EInvoiceTotalNetAmount = .AmountItemAmountTotal

                    ' Only AmountDiscount is taken off here, not the line discounts, while
                    ' TotalIncludingTax uses AmountNet, which already includes them. With the two
                    ' example lines and AmountDiscount 0, this gives 7.00 excluding tax and 6.50
                    ' including, and EInvoiceTotalNetAmount is 7.00.
                    .EInvoiceTotalExcludingTax = .AmountItemAmountTotal - .AmountDiscount
                    .EInvoiceTotalIncludingTax = .AmountNet


                    Dim myAmountTotalPayment As Decimal = 0
                    ' Only payments whose payment code has IsExcludeEInvoiceAmount = "Y" count
                    ' here. Their sum is reported as prepayment and taken off the payable amount,
                    ' with the payable floored at zero. For example, AmountFinal 100.00 with 30.00
                    ' excluded gives payable 70.00. With 120.00 excluded the payable is 0.
                    myAmountTotalPayment = myAcCSMPayment.Where(Function(x) x.IsExcludeEInvoiceAmount = "Y").Sum(Function(x) x.Amount)

                    myAmountTotalPayment = Convert.ToDecimal(myAmountTotalPayment)
                    ' The prepayment is the excluded payments less AmountOtherBalance. For
                    ' example, 30.00 excluded with AmountOtherBalance 0 reports 30.00.
                    .EInvoicePrePaymentAmount = myAmountTotalPayment - .AmountOtherBalance

                    If .AmountFinal >= myAmountTotalPayment Then
                        .EInvoiceTotalPayableAmount = Convert.ToDecimal(.AmountFinal) - myAmountTotalPayment
                    Else
                        .EInvoiceTotalPayableAmount = 0
                    End If

                    ' For type "04" the e-invoice totals are recomputed as negations of the stored
                    ' amounts and replace the values set above. This includes the payable amount,
                    ' so the excluded-payment reduction from 1036 does not apply. For example,
                    ' AmountFinal -9.00 gives EInvoiceTotalPayableAmount 9.00. The discount total
                    ' is made positive with Math.Abs, not negated.
                    If .AcEInvoiceDocumentTypeID.Equals("04") Then
                        .EInvoiceTotalExcludingTax = .AmountItemAmountTotal * -1
                        .EInvoiceTotalIncludingTax = .AmountFinal * -1
                        .EInvoiceTotalDiscountValue = Math.Abs(.AmountItemDiscountTotal + .AmountDiscount)
                        .EInvoiceTotalFeeChargeAmount = .EInvoiceAdditionalFeeAmount * -1
                        .EInvoiceTotalTaxAmount = .AmountGSTTotal * -1
                        .EInvoiceTotalNetAmount = .AmountNet * -1
                        .EInvoiceTotalPayableAmount = .AmountFinal * -1
                        .EInvoiceRoundingAmount = .AmountCentBalance * -1
                    End If

                End With
                '----End Calculations----

                paramAcCSM = myAcCSM
                paramAcCSD = myAcCSDList
                paramAcCSMPayment = myAcCSMPayment

            Next

            ' True is reached only after every header row has been built. With an empty paramCSM
            ' the loop never runs, the output arguments keep what the caller passed, and the
            ' result is still True.
            myResult = True

        Catch ex As Exception
            ' Any failure ends here, from an unparseable date or cent balance to a failed payment
            ' lookup. The output arguments keep their earlier values, because they are assigned
            ' only at the end of a successful pass.
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Inserts one header, its lines and its payments through generated insert commands. The order
    ''' is header, then lines, then payments. Errors are returned as False with the message instead
    ''' of being thrown.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCSM As AcCSM,
                                      ByRef paramMyAcCSD As List(Of AcCSD),
                                      ByRef paramMyAcCSMPayment As List(Of AcCSMPayment),
                                      ByRef paramError As String) As Boolean

        Dim myResult As Boolean = False

        Try

            ' The 1 = 2 filter returns no rows but gives the tables the full schema. This lets
            ' SqlCommandBuilder generate insert commands for the rows added below.
            Dim SQL_CSM_SELECT As String = "SELECT * FROM AcCSM WHERE 1 = 2"
            Dim SQL_CSD_SELECT As String = "SELECT * FROM AcCSD WHERE 1 = 2"
            Dim SQL_CSMPayment_SELECT As String = "SELECT * FROM AcCSMPayment WHERE 1 = 2"

            ' Works on its own connection built from the connection string, not the class-level
            ' myConnection. The Using block disposes it whether or not the transaction commits.
            Using connection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                Dim adapter_CSM As New SqlClient.SqlDataAdapter(SQL_CSM_SELECT, connection)
                ' SqlCommandBuilder derives each insert statement from the matching SELECT, so the
                ' statement follows the live table schema rather than a column list kept in this
                ' code.
                Dim builder_CSM As New SqlClient.SqlCommandBuilder(adapter_CSM)

                Dim adapter_CSD As New SqlClient.SqlDataAdapter(SQL_CSD_SELECT, connection)
                Dim builder_CSD As New SqlClient.SqlCommandBuilder(adapter_CSD)

                Dim adapter_CSMPayment As New SqlClient.SqlDataAdapter(SQL_CSMPayment_SELECT, connection)
                Dim builder_CSMPayment As New SqlClient.SqlCommandBuilder(adapter_CSMPayment)

                Dim dt_CSM As New DataTable("AcCSM")
                ' Fill opens and closes the still-closed connection on its own. The result has no
                ' rows but carries the table's columns and their types, ready for NewRow.
                adapter_CSM.Fill(dt_CSM)

                Dim dt_CSD As New DataTable("AcCSD")
                adapter_CSD.Fill(dt_CSD)

                Dim dt_CSMPayment As New DataTable("AcCSMPayment")
                adapter_CSMPayment.Fill(dt_CSMPayment)

                '----Create New Data Row for CSM Entry----
                Dim dr_CSM As DataRow
                ' Every column name set on this row must exist in AcCSM, otherwise the Item setter
                ' throws and the save returns False.
                dr_CSM = dt_CSM.NewRow

                With dr_CSM
                    .Item("DocumentNo") = paramMyAcCSM.DocumentNo
                    .Item("AcCompanyID") = paramMyAcCSM.AcCompanyID
                    .Item("AcLocationID") = paramMyAcCSM.AcLocationID
                    .Item("AcTerminalID") = paramMyAcCSM.AcTerminalID
                    .Item("AcCustomerID") = paramMyAcCSM.AcCustomerID
                    .Item("AcSalesmanID") = paramMyAcCSM.AcSalesmanID
                    .Item("DocumentDate") = paramMyAcCSM.DocumentDate
                    .Item("DocumentTime") = paramMyAcCSM.DocumentTime
                    .Item("DocumentStatus") = paramMyAcCSM.DocumentStatus
                    .Item("AcPersonalID") = paramMyAcCSM.AcPersonalID
                    .Item("DocumentRemark") = paramMyAcCSM.DocumentRemark
                    .Item("TableNo") = paramMyAcCSM.TableNo
                    .Item("PaxCount") = paramMyAcCSM.PaxCount
                    .Item("AmountCash") = paramMyAcCSM.AmountCash
                    .Item("AmountCard") = paramMyAcCSM.AmountCard
                    .Item("AmountOther") = paramMyAcCSM.AmountOther
                    .Item("AmountChange") = paramMyAcCSM.AmountChange
                    .Item("AmountGross") = paramMyAcCSM.AmountGross
                    .Item("AmountDiscount") = paramMyAcCSM.AmountDiscount
                    .Item("AmountGovernmentTax") = paramMyAcCSM.AmountGovernmentTax
                    .Item("AmountServiceCharge") = paramMyAcCSM.AmountServiceCharge
                    .Item("AmountBankCharge") = paramMyAcCSM.AmountBankCharge
                    ' AmountCentBalance and AmountFinal are stored as computed by DoCalculate.
                    ' AmountFinal on the saved header therefore equals the bill amount that
                    ' DoSyncData compared against the payments.
                    .Item("AmountCentBalance") = paramMyAcCSM.AmountCentBalance
                    .Item("AmountNet") = paramMyAcCSM.AmountNet
                    .Item("AcDiscountCode") = paramMyAcCSM.AcDiscountCode
                    .Item("DiscountReason") = paramMyAcCSM.DiscountReason
                    .Item("RefundReceiptNo") = paramMyAcCSM.RefundReceiptNo
                    .Item("CreateBy") = paramMyAcCSM.CreateBy
                    .Item("CreateDate") = paramMyAcCSM.CreateDate
                    .Item("EditBy") = paramMyAcCSM.EditBy
                    .Item("EditDate") = paramMyAcCSM.EditDate
                    .Item("Stamp") = paramMyAcCSM.Stamp
                    .Item("AmountFinal") = paramMyAcCSM.AmountFinal
                    .Item("IsDepositTransaction") = paramMyAcCSM.IsDepositTransaction
                    .Item("IsEnableGST") = paramMyAcCSM.IsEnableGST
                    .Item("AmountGST") = paramMyAcCSM.AmountGST
                    .Item("AmountLocalGST") = paramMyAcCSM.AmountLocalGST
                    .Item("AmountGSTExclusive") = paramMyAcCSM.AmountGSTExclusive
                    .Item("AmountLocalGSTExclusive") = paramMyAcCSM.AmountLocalGSTExclusive
                    .Item("AcTaxIDServiceCharge") = paramMyAcCSM.AcTaxIDServiceCharge
                    .Item("IsServiceChargeCompoundTax") = paramMyAcCSM.IsServiceChargeCompoundTax
                    .Item("AmountServiceChargeGSTAmount") = paramMyAcCSM.AmountServiceChargeGSTAmount
                    .Item("AmountServiceChargeWithGSTAmount") = paramMyAcCSM.AmountServiceChargeWithGSTAmount
                    .Item("AmountServiceChargeWithoutGSTAmount") = paramMyAcCSM.AmountServiceChargeWithoutGSTAmount
                    .Item("AcCountryID") = paramMyAcCSM.AcCountryID
                    .Item("AmountItemAmountTotal") = paramMyAcCSM.AmountItemAmountTotal
                    .Item("AmountItemDiscountTotal") = paramMyAcCSM.AmountItemDiscountTotal
                    .Item("AmountGSTTotal") = paramMyAcCSM.AmountGSTTotal
                    .Item("AmountOtherBalance") = paramMyAcCSM.AmountOtherBalance
                    .Item("AcAccountDepartmentID") = paramMyAcCSM.AcAccountDepartmentID
                    .Item("AcAccountJobID") = paramMyAcCSM.AcAccountJobID
                    .Item("AccountNoBankCharge") = paramMyAcCSM.AccountNoBankCharge
                    .Item("AccountNoServiceCharge") = paramMyAcCSM.AccountNoServiceCharge
                    .Item("AccountNoDiscount") = paramMyAcCSM.AccountNoDiscount
                    .Item("AccountNoTax") = paramMyAcCSM.AccountNoTax
                    .Item("AccountNoRoundCent") = paramMyAcCSM.AccountNoRoundCent
                    .Item("AccountNoOtherBalance") = paramMyAcCSM.AccountNoOtherBalance
                    .Item("AccountNoSalesCashCollect") = paramMyAcCSM.AccountNoSalesCashCollect
                    .Item("AccountNoServiceChargeGST") = paramMyAcCSM.AccountNoServiceChargeGST
                    .Item("IsGSTFullTaxInv") = paramMyAcCSM.IsGSTFullTaxInv
                    .Item("ShipToRemark") = paramMyAcCSM.ShipToRemark
                    .Item("ShipToShipVia") = paramMyAcCSM.ShipToShipVia
                    .Item("ShipToAddress1") = paramMyAcCSM.ShipToAddress1
                    .Item("ShipToAddress2") = paramMyAcCSM.ShipToAddress2
                    .Item("ShipToAddress3") = paramMyAcCSM.ShipToAddress3
                    .Item("ShipToAddress4") = paramMyAcCSM.ShipToAddress4
                    .Item("ShipToPhone1") = paramMyAcCSM.ShipToPhone1
                    .Item("ShipToPhone2") = paramMyAcCSM.ShipToPhone2
                    .Item("ShipToFax") = paramMyAcCSM.ShipToFax
                    .Item("ShipToContact1") = paramMyAcCSM.ShipToContact1
                    .Item("ShipToContact2") = paramMyAcCSM.ShipToContact2
                    .Item("ShipToAttention") = paramMyAcCSM.ShipToAttention
                    .Item("IsRoundCent") = paramMyAcCSM.IsRoundCent
                    .Item("ExportDeclarationNumber") = paramMyAcCSM.ExportDeclarationNumber
                    .Item("AcDocumentChannelID") = paramMyAcCSM.AcDocumentChannelID
                    .Item("AcDocumentChannelOrderID") = paramMyAcCSM.AcDocumentChannelOrderID
                    .Item("IsEnableSVT") = paramMyAcCSM.IsEnableSVT
                    .Item("IsEnableSLT") = paramMyAcCSM.IsEnableSLT
                    .Item("SSTExemptionCertNumber") = paramMyAcCSM.SSTExemptionCertNumber
                    .Item("AcShippingMethodID") = paramMyAcCSM.AcShippingMethodID
                    .Item("IsEnableEInvoiceMYS") = paramMyAcCSM.IsEnableEInvoiceMYS
                    .Item("AcEInvoiceDocumentFlowID") = paramMyAcCSM.AcEInvoiceDocumentFlowID
                    .Item("AcEInvoiceDocumentStatusID") = paramMyAcCSM.AcEInvoiceDocumentStatusID
                    .Item("AcEInvoiceDocumentOverallStatusID") = paramMyAcCSM.AcEInvoiceDocumentOverallStatusID

                    ' Empty nullable dates are written as DBNull.Value so that the column is
                    ' stored as NULL.
                    If Not paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateFrom.HasValue Then
                        .Item("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                    Else
                        .Item("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                    End If
                    If Not paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateTo.HasValue Then
                        .Item("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                    Else
                        .Item("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateTo
                    End If
                    If Not paramMyAcCSM.ConsolidatedEInvoiceScheduledSubmitDate.HasValue Then
                        .Item("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                    Else
                        .Item("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCSM.ConsolidatedEInvoiceScheduledSubmitDate
                    End If
                    If Not paramMyAcCSM.EInvoiceEligibleSubmitDateFrom.HasValue Then
                        .Item("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                    Else
                        .Item("EInvoiceEligibleSubmitDateFrom") = paramMyAcCSM.EInvoiceEligibleSubmitDateFrom
                    End If
                    If Not paramMyAcCSM.EInvoiceEligibleSubmitDateTo.HasValue Then
                        .Item("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                    Else
                        .Item("EInvoiceEligibleSubmitDateTo") = paramMyAcCSM.EInvoiceEligibleSubmitDateTo
                    End If
                    If Not paramMyAcCSM.EInvoiceEligibleScheduledSubmitDate.HasValue Then
                        .Item("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                    Else
                        .Item("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCSM.EInvoiceEligibleScheduledSubmitDate
                    End If
                    If Not paramMyAcCSM.EInvoiceEligibleRequestRejectDateFrom.HasValue Then
                        .Item("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                    Else
                        .Item("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCSM.EInvoiceEligibleRequestRejectDateFrom
                    End If
                    If Not paramMyAcCSM.EInvoiceEligibleRequestRejectDateTo.HasValue Then
                        .Item("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                    Else
                        .Item("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCSM.EInvoiceEligibleRequestRejectDateTo
                    End If
                    If Not paramMyAcCSM.EInvoiceEligibleCancelDateFrom.HasValue Then
                        .Item("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                    Else
                        .Item("EInvoiceEligibleCancelDateFrom") = paramMyAcCSM.EInvoiceEligibleCancelDateFrom
                    End If
                    If Not paramMyAcCSM.EInvoiceEligibleCancelDateTo.HasValue Then
                        .Item("EInvoiceEligibleCancelDateTo") = DBNull.Value
                    Else
                        .Item("EInvoiceEligibleCancelDateTo") = paramMyAcCSM.EInvoiceEligibleCancelDateTo
                    End If
                    .Item("IsConsolidatedEInvoice") = paramMyAcCSM.IsConsolidatedEInvoice
                    .Item("EInvoiceDocumentNumber_Consolidated") = paramMyAcCSM.EInvoiceDocumentNumber_Consolidated
                    .Item("EInvoiceRegName_Supplier") = paramMyAcCSM.EInvoiceRegName_Supplier
                    .Item("EInvoiceRegName_Buyer") = paramMyAcCSM.EInvoiceRegName_Buyer
                    .Item("EInvoiceRegTIN_Supplier") = paramMyAcCSM.EInvoiceRegTIN_Supplier
                    .Item("EInvoiceRegNumber_Supplier") = paramMyAcCSM.EInvoiceRegNumber_Supplier
                    .Item("EInvoiceSupplierIsMalaysian") = paramMyAcCSM.EInvoiceSupplierIsMalaysian
                    .Item("EInvoiceSupplierRegType") = paramMyAcCSM.EInvoiceSupplierRegType
                    .Item("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCSM.EInvoiceSupplierRegNumber_NRIC
                    .Item("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCSM.EInvoiceSupplierRegNumber_PASSPORT
                    .Item("EInvoiceSupplierRegNumber_BRN") = paramMyAcCSM.EInvoiceSupplierRegNumber_BRN
                    .Item("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCSM.EInvoiceSupplierRegNumber_ARMY
                    .Item("EInvoiceRegSSTNumber_Supplier") = paramMyAcCSM.EInvoiceRegSSTNumber_Supplier
                    .Item("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCSM.EInvoiceRegTourismTaxRegNumber_Supplier
                    .Item("EInvoiceRegEmail_Supplier") = paramMyAcCSM.EInvoiceRegEmail_Supplier
                    .Item("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCSM.AcEInvoiceSupplierMSICID_Supplier
                    .Item("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCSM.EInvoiceRegBusinessActivityDescription_Supplier
                    .Item("EInvoiceRegTIN_Buyer") = paramMyAcCSM.EInvoiceRegTIN_Buyer
                    .Item("EInvoiceRegNumber_Buyer") = paramMyAcCSM.EInvoiceRegNumber_Buyer
                    .Item("EInvoiceBuyerIsMalaysian") = paramMyAcCSM.EInvoiceBuyerIsMalaysian
                    .Item("EInvoiceBuyerRegType") = paramMyAcCSM.EInvoiceBuyerRegType
                    .Item("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCSM.EInvoiceBuyerRegNumber_NRIC
                    .Item("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCSM.EInvoiceBuyerRegNumber_PASSPORT
                    .Item("EInvoiceBuyerRegNumber_BRN") = paramMyAcCSM.EInvoiceBuyerRegNumber_BRN
                    .Item("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCSM.EInvoiceBuyerRegNumber_ARMY
                    .Item("EInvoiceRegSSTNumber_Buyer") = paramMyAcCSM.EInvoiceRegSSTNumber_Buyer
                    .Item("EInvoiceRegEmail_Buyer") = paramMyAcCSM.EInvoiceRegEmail_Buyer
                    .Item("EInvoiceAddressLine0_Supplier") = paramMyAcCSM.EInvoiceAddressLine0_Supplier
                    .Item("EInvoiceAddressLine1_Supplier") = paramMyAcCSM.EInvoiceAddressLine1_Supplier
                    .Item("EInvoiceAddressLine2_Supplier") = paramMyAcCSM.EInvoiceAddressLine2_Supplier
                    .Item("EInvoiceAddressPostalZone_Supplier") = paramMyAcCSM.EInvoiceAddressPostalZone_Supplier
                    .Item("EInvoiceAddressCityName_Supplier") = paramMyAcCSM.EInvoiceAddressCityName_Supplier
                    .Item("AcEInvoiceAddressStateID_Supplier") = paramMyAcCSM.AcEInvoiceAddressStateID_Supplier
                    .Item("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCSM.AcEInvoiceAddressCountryID_Supplier
                    .Item("EInvoiceAddressLine0_Buyer") = paramMyAcCSM.EInvoiceAddressLine0_Buyer
                    .Item("EInvoiceAddressLine1_Buyer") = paramMyAcCSM.EInvoiceAddressLine1_Buyer
                    .Item("EInvoiceAddressLine2_Buyer") = paramMyAcCSM.EInvoiceAddressLine2_Buyer
                    .Item("EInvoiceAddressPostalZone_Buyer") = paramMyAcCSM.EInvoiceAddressPostalZone_Buyer
                    .Item("EInvoiceAddressCityName_Buyer") = paramMyAcCSM.EInvoiceAddressCityName_Buyer
                    .Item("AcEInvoiceAddressStateID_Buyer") = paramMyAcCSM.AcEInvoiceAddressStateID_Buyer
                    .Item("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCSM.AcEInvoiceAddressCountryID_Buyer
                    .Item("EInvoiceRegContactNumber_Supplier") = paramMyAcCSM.EInvoiceRegContactNumber_Supplier
                    .Item("EInvoiceRegContactNumber_Buyer") = paramMyAcCSM.EInvoiceRegContactNumber_Buyer
                    .Item("EInvoiceVersion") = paramMyAcCSM.EInvoiceVersion
                    .Item("AcEInvoiceDocumentTypeID") = paramMyAcCSM.AcEInvoiceDocumentTypeID
                    .Item("EInvoiceDocumentNumber") = paramMyAcCSM.EInvoiceDocumentNumber
                    .Item("EInvoiceValidationUUID_Original") = paramMyAcCSM.EInvoiceValidationUUID_Original
                    .Item("EInvoiceCancelReason") = paramMyAcCSM.EInvoiceCancelReason
                    .Item("EInvoiceDate") = paramMyAcCSM.EInvoiceDate
                    .Item("EInvoiceDateTime") = paramMyAcCSM.EInvoiceDateTime
                    .Item("EInvoiceIssuerDigitalSignature") = paramMyAcCSM.EInvoiceIssuerDigitalSignature
                    .Item("AcEInvoiceCurrencyID") = paramMyAcCSM.AcEInvoiceCurrencyID
                    .Item("EInvoiceCurrencyRate") = paramMyAcCSM.EInvoiceCurrencyRate
                    .Item("AcEInvoiceBillingFrequencyID") = paramMyAcCSM.AcEInvoiceBillingFrequencyID

                    If Not paramMyAcCSM.EInvoiceBillingPeriodStartDate.HasValue Then
                        .Item("EInvoiceBillingPeriodStartDate") = DBNull.Value
                    Else
                        .Item("EInvoiceBillingPeriodStartDate") = paramMyAcCSM.EInvoiceBillingPeriodStartDate
                    End If
                    If Not paramMyAcCSM.EInvoiceBillingPeriodEndDate.HasValue Then
                        .Item("EInvoiceBillingPeriodEndDate") = DBNull.Value
                    Else
                        .Item("EInvoiceBillingPeriodEndDate") = paramMyAcCSM.EInvoiceBillingPeriodEndDate
                    End If

                    .Item("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCSM.AcEInvoiceItemTaxTypeID_Document
                    .Item("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCSM.EInvoiceDocumentTaxAmountPerTaxType
                    .Item("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCSM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                    .Item("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCSM.EInvoiceDocumentTaxExemptionDetails
                    .Item("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCSM.EInvoiceDocumentAmountExemptedFromTax
                    .Item("EInvoiceTotalExcludingTax") = paramMyAcCSM.EInvoiceTotalExcludingTax
                    .Item("EInvoiceTotalIncludingTax") = paramMyAcCSM.EInvoiceTotalIncludingTax
                    .Item("EInvoiceTotalNetAmount") = paramMyAcCSM.EInvoiceTotalNetAmount
                    .Item("EInvoiceTotalDiscountValue") = paramMyAcCSM.EInvoiceTotalDiscountValue
                    .Item("EInvoiceTotalFeeChargeAmount") = paramMyAcCSM.EInvoiceTotalFeeChargeAmount
                    .Item("EInvoiceTotalTaxAmount") = paramMyAcCSM.EInvoiceTotalTaxAmount
                    .Item("EInvoiceTotalPayableAmount") = paramMyAcCSM.EInvoiceTotalPayableAmount
                    .Item("EInvoiceRoundingAmount") = paramMyAcCSM.EInvoiceRoundingAmount
                    .Item("AcEInvoicePaymentModeID") = paramMyAcCSM.AcEInvoicePaymentModeID
                    .Item("EInvoiceSupplierBankAccountNumber") = paramMyAcCSM.EInvoiceSupplierBankAccountNumber
                    .Item("EInvoicePaymentTerms") = paramMyAcCSM.EInvoicePaymentTerms
                    .Item("EInvoicePrePaymentAmount") = paramMyAcCSM.EInvoicePrePaymentAmount

                    If Not paramMyAcCSM.EInvoicePrePaymentDate.HasValue Then
                        .Item("EInvoicePrePaymentDate") = DBNull.Value
                    Else
                        .Item("EInvoicePrePaymentDate") = paramMyAcCSM.EInvoicePrePaymentDate
                    End If
                    If Not paramMyAcCSM.EInvoicePrePaymentDateTime.HasValue Then
                        .Item("EInvoicePrePaymentDateTime") = DBNull.Value
                    Else
                        .Item("EInvoicePrePaymentDateTime") = paramMyAcCSM.EInvoicePrePaymentDateTime
                    End If

                    .Item("EInvoicePrePaymentReferenceNumber") = paramMyAcCSM.EInvoicePrePaymentReferenceNumber
                    .Item("EInvoiceBillReferenceNumber") = paramMyAcCSM.EInvoiceBillReferenceNumber
                    .Item("EInvoiceIsShippingRecipientApplicable") = paramMyAcCSM.EInvoiceIsShippingRecipientApplicable
                    .Item("EInvoiceIsBillingSameAsShipping") = paramMyAcCSM.EInvoiceIsBillingSameAsShipping
                    .Item("EInvoiceShippingRecipientName") = paramMyAcCSM.EInvoiceShippingRecipientName
                    .Item("EInvoiceShippingRecipientAddressLine0") = paramMyAcCSM.EInvoiceShippingRecipientAddressLine0
                    .Item("EInvoiceShippingRecipientAddressLine1") = paramMyAcCSM.EInvoiceShippingRecipientAddressLine1
                    .Item("EInvoiceShippingRecipientAddressLine2") = paramMyAcCSM.EInvoiceShippingRecipientAddressLine2
                    .Item("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCSM.EInvoiceShippingRecipientAddressPostalZone
                    .Item("EInvoiceShippingRecipientAddressCityName") = paramMyAcCSM.EInvoiceShippingRecipientAddressCityName
                    .Item("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCSM.AcEInvoiceAddressStateID_ShippingRecipient
                    .Item("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCSM.AcEInvoiceAddressCountryID_ShippingRecipient
                    .Item("EInvoiceShippingRecipientTIN") = paramMyAcCSM.EInvoiceShippingRecipientTIN
                    .Item("EInvoiceShippingRecipientRegNumber") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber
                    .Item("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCSM.EInvoiceShippingRecipientIsMalaysian
                    .Item("EInvoiceShippingRecipientRegType") = paramMyAcCSM.EInvoiceShippingRecipientRegType
                    .Item("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_NRIC
                    .Item("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_PASSPORT
                    .Item("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_BRN
                    .Item("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_ARMY
                    .Item("EInvoiceCustomsFormReferenceNumber") = paramMyAcCSM.EInvoiceCustomsFormReferenceNumber
                    .Item("EInvoiceIncoterms") = paramMyAcCSM.EInvoiceIncoterms
                    .Item("EInvoiceFreeTradeAgreement") = paramMyAcCSM.EInvoiceFreeTradeAgreement
                    .Item("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCSM.EInvoiceAuthorisationNumberForCertifiedExporter
                    .Item("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCSM.EInvoiceCustomsFormNo2ReferenceNumber
                    .Item("EInvoiceAdditionalDiscountAmount") = paramMyAcCSM.EInvoiceAdditionalDiscountAmount
                    .Item("EInvoiceAdditionalFeeAmount") = paramMyAcCSM.EInvoiceAdditionalFeeAmount
                    .Item("EInvoiceOtherChargesIsEnabled") = paramMyAcCSM.EInvoiceOtherChargesIsEnabled
                    .Item("EInvoiceOtherChargesAmount") = paramMyAcCSM.EInvoiceOtherChargesAmount
                    .Item("EInvoiceOtherChargesReason") = paramMyAcCSM.EInvoiceOtherChargesReason
                    .Item("EInvoiceSubmissionUUID") = paramMyAcCSM.EInvoiceSubmissionUUID
                    .Item("EInvoiceValidationUUID") = paramMyAcCSM.EInvoiceValidationUUID

                    If Not paramMyAcCSM.EInvoiceValidationDateTime.HasValue Then
                        .Item("EInvoiceValidationDateTime") = DBNull.Value
                    Else
                        .Item("EInvoiceValidationDateTime") = paramMyAcCSM.EInvoiceValidationDateTime
                    End If
                    If Not paramMyAcCSM.EInvoiceValidationDate.HasValue Then
                        .Item("EInvoiceValidationDate") = DBNull.Value
                    Else
                        .Item("EInvoiceValidationDate") = paramMyAcCSM.EInvoiceValidationDate
                    End If

                    .Item("EInvoiceValidationLink") = paramMyAcCSM.EInvoiceValidationLink
                    .Item("EInvoiceSubmissionDocumentUUID") = paramMyAcCSM.EInvoiceSubmissionDocumentUUID
                    .Item("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCSM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                    .Item("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCSM.EInvoiceSubmissionDocumentIsRejected
                    .Item("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorCode
                    .Item("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorMessage
                    .Item("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorTarget
                    .Item("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorDetails

                    If Not paramMyAcCSM.EInvoiceSubmissionRequestDate.HasValue Then
                        .Item("EInvoiceSubmissionRequestDate") = DBNull.Value
                    Else
                        .Item("EInvoiceSubmissionRequestDate") = paramMyAcCSM.EInvoiceSubmissionRequestDate
                    End If
                    If Not paramMyAcCSM.EInvoiceSubmissionResponseDate.HasValue Then
                        .Item("EInvoiceSubmissionResponseDate") = DBNull.Value
                    Else
                        .Item("EInvoiceSubmissionResponseDate") = paramMyAcCSM.EInvoiceSubmissionResponseDate
                    End If

                    .Item("EInvoiceSubmissionRequestBy") = paramMyAcCSM.EInvoiceSubmissionRequestBy
                    .Item("EInvoiceSubmissionRequestBody") = paramMyAcCSM.EInvoiceSubmissionRequestBody
                    .Item("EInvoiceSubmissionResponseBy") = paramMyAcCSM.EInvoiceSubmissionResponseBy
                    .Item("EInvoiceSubmissionResponseBody") = paramMyAcCSM.EInvoiceSubmissionResponseBody
                    .Item("EInvoiceSubmissionResponseIsError") = paramMyAcCSM.EInvoiceSubmissionResponseIsError
                    .Item("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCSM.EInvoiceSubmissionResponseErrorHttpStatusCode
                    .Item("EInvoiceSubmissionResponseErrorCode") = paramMyAcCSM.EInvoiceSubmissionResponseErrorCode
                    .Item("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCSM.EInvoiceSubmissionResponseErrorMessage
                    .Item("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCSM.EInvoiceSubmissionResponseErrorTarget
                    .Item("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCSM.EInvoiceSubmissionResponseErrorDetails

                    If Not paramMyAcCSM.EInvoiceGetSubmissionRequestDate.HasValue Then
                        .Item("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                    Else
                        .Item("EInvoiceGetSubmissionRequestDate") = paramMyAcCSM.EInvoiceGetSubmissionRequestDate
                    End If
                    If Not paramMyAcCSM.EInvoiceGetSubmissionResponseDate.HasValue Then
                        .Item("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                    Else
                        .Item("EInvoiceGetSubmissionResponseDate") = paramMyAcCSM.EInvoiceGetSubmissionResponseDate
                    End If

                    .Item("EInvoiceGetSubmissionRequestBy") = paramMyAcCSM.EInvoiceGetSubmissionRequestBy
                    .Item("EInvoiceGetSubmissionRequestBody") = paramMyAcCSM.EInvoiceGetSubmissionRequestBody
                    .Item("EInvoiceGetSubmissionResponseBy") = paramMyAcCSM.EInvoiceGetSubmissionResponseBy
                    .Item("EInvoiceGetSubmissionResponseBody") = paramMyAcCSM.EInvoiceGetSubmissionResponseBody
                    .Item("EInvoiceGetSubmissionResponseIsError") = paramMyAcCSM.EInvoiceGetSubmissionResponseIsError
                    .Item("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                    .Item("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorCode
                    .Item("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorMessage
                    .Item("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorTarget
                    .Item("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorDetails
                    .Item("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCSM.EInvoiceGetSubmissionOutputSubmissionUUID
                    .Item("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentCount

                    If Not paramMyAcCSM.EInvoiceGetSubmissionOutputDateTimeReceived.HasValue Then
                        .Item("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                    Else
                        .Item("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCSM.EInvoiceGetSubmissionOutputDateTimeReceived
                    End If

                    .Item("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCSM.EInvoiceGetSubmissionOutputOverallStatus
                    .Item("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentUUID
                    .Item("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                    .Item("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentLongID
                    .Item("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentInternalID
                    .Item("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTypeName
                    .Item("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                    .Item("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                    .Item("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentIssuerName
                    .Item("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentReceiverID
                    .Item("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentReceiverName

                    If Not paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued.HasValue Then
                        .Item("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                    Else
                        .Item("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                    End If
                    If Not paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived.HasValue Then
                        .Item("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                    Else
                        .Item("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                    End If
                    If Not paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated.HasValue Then
                        .Item("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                    Else
                        .Item("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                    End If

                    .Item("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTotalSales
                    .Item("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                    .Item("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentNetAmount
                    .Item("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTotal
                    .Item("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentStatus

                    If Not paramMyAcCSM.EInvoiceGetSubmissionOutputCancelDateTime.HasValue Then
                        .Item("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                    Else
                        .Item("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCSM.EInvoiceGetSubmissionOutputCancelDateTime
                    End If
                    If Not paramMyAcCSM.EInvoiceGetSubmissionOutputRejectRequestDateTime.HasValue Then
                        .Item("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                    Else
                        .Item("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCSM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                    End If

                    .Item("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentStatusReason
                    .Item("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID

                    If Not paramMyAcCSM.EInvoiceCancelRequestDate.HasValue Then
                        .Item("EInvoiceCancelRequestDate") = DBNull.Value
                    Else
                        .Item("EInvoiceCancelRequestDate") = paramMyAcCSM.EInvoiceCancelRequestDate
                    End If
                    If Not paramMyAcCSM.EInvoiceCancelResponseDate.HasValue Then
                        .Item("EInvoiceCancelResponseDate") = DBNull.Value
                    Else
                        .Item("EInvoiceCancelResponseDate") = paramMyAcCSM.EInvoiceCancelResponseDate
                    End If

                    .Item("EInvoiceCancelRequestBy") = paramMyAcCSM.EInvoiceCancelRequestBy
                    .Item("EInvoiceCancelRequestBody") = paramMyAcCSM.EInvoiceCancelRequestBody
                    .Item("EInvoiceCancelResponseBy") = paramMyAcCSM.EInvoiceCancelResponseBy
                    .Item("EInvoiceCancelResponseBody") = paramMyAcCSM.EInvoiceCancelResponseBody
                    .Item("EInvoiceCancelResponseIsError") = paramMyAcCSM.EInvoiceCancelResponseIsError
                    .Item("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCSM.EInvoiceCancelResponseErrorHttpStatusCode
                    .Item("EInvoiceCancelResponseErrorCode") = paramMyAcCSM.EInvoiceCancelResponseErrorCode
                    .Item("EInvoiceCancelResponseErrorMessage") = paramMyAcCSM.EInvoiceCancelResponseErrorMessage
                    .Item("EInvoiceCancelResponseErrorTarget") = paramMyAcCSM.EInvoiceCancelResponseErrorTarget
                    .Item("EInvoiceCancelResponseErrorDetails") = paramMyAcCSM.EInvoiceCancelResponseErrorDetails
                    .Item("EInvoiceProcessStamp") = paramMyAcCSM.EInvoiceProcessStamp
                    .Item("EInvoiceProcessName") = paramMyAcCSM.EInvoiceProcessName
                    .Item("EInvoiceProcessBy") = paramMyAcCSM.EInvoiceProcessBy

                    If Not paramMyAcCSM.EInvoiceProcessStartDate.HasValue Then
                        .Item("EInvoiceProcessStartDate") = DBNull.Value
                    Else
                        .Item("EInvoiceProcessStartDate") = paramMyAcCSM.EInvoiceProcessStartDate
                    End If
                    If Not paramMyAcCSM.EInvoiceProcessEndDate.HasValue Then
                        .Item("EInvoiceProcessEndDate") = DBNull.Value
                    Else
                        .Item("EInvoiceProcessEndDate") = paramMyAcCSM.EInvoiceProcessEndDate
                    End If

                    .Item("EInvoiceProcessLog") = paramMyAcCSM.EInvoiceProcessLog
                    .Item("EInvoiceSEPSelfServiceUrl") = paramMyAcCSM.EInvoiceSEPSelfServiceUrl
                    .Item("EInvoiceMatchType") = paramMyAcCSM.EInvoiceMatchType
                    .Item("EInvoiceMatchDocumentNo") = paramMyAcCSM.EInvoiceMatchDocumentNo
                    .Item("EInvoiceMatchReferenceNumber") = paramMyAcCSM.EInvoiceMatchReferenceNumber
                End With

                'Add the new Invoice Data Row
                dt_CSM.Rows.Add(dr_CSM)

                ' Each AcCSD becomes one new row, added in list order, so the lines reach the
                ' insert in ItemNo order 1, 2, 3 and onward.
                For Each item As AcCSD In paramMyAcCSD
                    Dim dr_CSD As DataRow
                    dr_CSD = dt_CSD.NewRow

                    With dr_CSD
                        .Item("DocumentNo") = item.DocumentNo
                        .Item("ItemNo") = item.ItemNo
                        .Item("RecNo") = item.RecNo
                        .Item("AcCompanyID") = item.AcCompanyID
                        .Item("AcStockID") = item.AcStockID
                        .Item("AcStockUOMID") = item.AcStockUOMID
                        .Item("StockBarcode") = item.StockBarcode
                        .Item("ItemNotes") = item.ItemNotes
                        .Item("ItemCost") = item.ItemCost
                        .Item("ItemQuantity") = item.ItemQuantity
                        .Item("ItemPrice") = item.ItemPrice
                        .Item("ItemAmount") = item.ItemAmount
                        .Item("ItemDiscount1Amount") = item.ItemDiscount1Amount
                        .Item("ItemDiscount2Amount") = item.ItemDiscount2Amount
                        .Item("ItemDiscount3Amount") = item.ItemDiscount3Amount
                        .Item("ItemDiscount1Percent") = item.ItemDiscount1Percent
                        .Item("ItemDiscount2Percent") = item.ItemDiscount2Percent
                        .Item("ItemDiscount3Percent") = item.ItemDiscount3Percent
                        .Item("ItemTotal") = item.ItemTotal
                        .Item("ItemPromotionPrice") = item.ItemPromotionPrice
                        .Item("AcSalesmanID") = item.AcSalesmanID
                        .Item("AcDiscountCode") = item.AcDiscountCode
                        .Item("DiscountReason") = item.DiscountReason
                        .Item("VoidReason") = item.VoidReason
                        .Item("CreateBy") = item.CreateBy
                        .Item("CreateDate") = item.CreateDate
                        .Item("EditBy") = item.EditBy
                        .Item("EditDate") = item.EditDate
                        .Item("Stamp") = item.Stamp
                        .Item("IsTradeIn") = item.IsTradeIn
                        .Item("AcTaxID") = item.AcTaxID
                        .Item("ItemIsGSTExclusive") = item.ItemIsGSTExclusive
                        .Item("ItemGSTPercent") = item.ItemGSTPercent
                        .Item("ItemPriceInput") = item.ItemPriceInput
                        .Item("ItemPriceWithGST") = item.ItemPriceWithGST
                        .Item("ItemPriceWithoutGST") = item.ItemPriceWithoutGST
                        .Item("ItemDiscountType") = item.ItemDiscountType
                        .Item("ItemDiscountAmount") = item.ItemDiscountAmount
                        .Item("ItemDiscountAmountWithGST") = item.ItemDiscountAmountWithGST
                        .Item("ItemDiscountAmountWithoutGST") = item.ItemDiscountAmountWithoutGST
                        .Item("ItemTotalWithGST") = item.ItemTotalWithGST
                        .Item("ItemGSTAmount") = item.ItemGSTAmount
                        .Item("ItemLocalGSTAmount") = item.ItemLocalGSTAmount
                        .Item("MatchIsActive") = item.MatchIsActive
                        .Item("MatchType") = item.MatchType
                        .Item("MatchDocumentNo") = item.MatchDocumentNo
                        .Item("MatchItemNo") = item.MatchItemNo
                        .Item("ItemDisplaySeq") = item.ItemDisplaySeq
                        .Item("ItemIsGSTInclusive") = item.ItemIsGSTInclusive
                        .Item("ItemIsCapitalGoods") = item.ItemIsCapitalGoods
                        .Item("ItemTotalWithoutGST") = item.ItemTotalWithoutGST
                        .Item("AccountNoItem") = item.AccountNoItem
                        .Item("AccountNoGST") = item.AccountNoGST
                        .Item("AcAccountDepartmentID") = item.AcAccountDepartmentID
                        .Item("AcAccountJobID") = item.AcAccountJobID
                        .Item("AcDocumentChannelID") = item.AcDocumentChannelID
                        .Item("AcSalesmanID02") = item.AcSalesmanID02
                        .Item("SalesmanCommissionAmount") = item.SalesmanCommissionAmount
                        .Item("SalesmanCommissionAmount02") = item.SalesmanCommissionAmount02
                        .Item("AcTariffID") = item.AcTariffID
                        .Item("ItemRemark3") = item.ItemRemark3
                        .Item("AcCSDID") = item.AcCSDID
                        .Item("PositionNo") = item.PositionNo
                        .Item("AutoCouponFixDiscAmt") = item.AutoCouponFixDiscAmt
                        .Item("AutoCoupon") = item.AutoCoupon
                        .Item("AcEInvoiceItemClassificationID") = item.AcEInvoiceItemClassificationID
                        .Item("EInvoiceItemDescription") = item.EInvoiceItemDescription
                        .Item("EInvoiceItemUnitPrice") = item.EInvoiceItemUnitPrice
                        .Item("AcEInvoiceItemTaxTypeID") = item.AcEInvoiceItemTaxTypeID
                        .Item("EInvoiceItemTaxRate") = item.EInvoiceItemTaxRate
                        .Item("EInvoiceItemTaxAmount") = item.EInvoiceItemTaxAmount
                        .Item("EInvoiceItemTaxExemptionDetails") = item.EInvoiceItemTaxExemptionDetails
                        .Item("EInvoiceItemAmountExemptedFromTax") = item.EInvoiceItemAmountExemptedFromTax
                        .Item("EInvoiceItemSubTotal") = item.EInvoiceItemSubTotal
                        .Item("EInvoiceItemTotalExcludingTax") = item.EInvoiceItemTotalExcludingTax
                        .Item("EInvoiceItemQuantity") = item.EInvoiceItemQuantity
                        .Item("EInvoiceItemMeasurement") = item.EInvoiceItemMeasurement
                        .Item("EInvoiceItemDiscountRate") = item.EInvoiceItemDiscountRate
                        .Item("EInvoiceItemDiscountAmount") = item.EInvoiceItemDiscountAmount
                        .Item("EInvoiceItemFeeChargeRate") = item.EInvoiceItemFeeChargeRate
                        .Item("EInvoiceItemFeeChargeAmount") = item.EInvoiceItemFeeChargeAmount
                        .Item("EInvoiceItemProductTariffCode") = item.EInvoiceItemProductTariffCode
                        .Item("AcEInvoiceItemOriginCountryID") = item.AcEInvoiceItemOriginCountryID
                        .Item("AcINCardPointExemptID") = item.AcINCardPointExemptID
                    End With

                    dt_CSD.Rows.Add(dr_CSD)

                Next

                For Each item As AcCSMPayment In paramMyAcCSMPayment
                    Dim dr_Payment As DataRow
                    dr_Payment = dt_CSMPayment.NewRow

                    With dr_Payment
                        ' Only the fields listed here are stored. PaymentType and
                        ' IsExcludeEInvoiceAmount on the model serve the totals in DoCalculate and
                        ' are not written to AcCSMPayment.
                        .Item("DocumentNo") = item.DocumentNo
                        .Item("ItemNo") = item.ItemNo
                        .Item("AcPaymentCode") = item.AcPaymentCode
                        .Item("Amount") = item.Amount
                        .Item("CardNo") = item.CardNo
                        .Item("ApprovalCode") = item.ApprovalCode
                        .Item("BankCharges") = item.BankCharges
                        .Item("BankName") = item.BankName
                        .Item("CardName") = item.CardName
                        .Item("EwalletPaymentType") = item.EwalletPaymentType
                        .Item("AcCSMPaymentID") = item.AcCSMPaymentID
                    End With

                    dt_CSMPayment.Rows.Add(dr_Payment)
                Next

                ' The three updates share one transaction. If the line or payment insert fails,
                ' the header row is rolled back with them, so a later run imports the document
                ' again.
                adapter_CSM.InsertCommand = builder_CSM.GetInsertCommand()
                adapter_CSD.InsertCommand = builder_CSD.GetInsertCommand()
                adapter_CSMPayment.InsertCommand = builder_CSMPayment.GetInsertCommand()
                ' The builders read their table schema through the select commands when
                ' GetInsertCommand runs, which happens just above while no transaction is pending.
                ' The connection is opened only after that.
                connection.Open()
                Using myTransaction As SqlClient.SqlTransaction = connection.BeginTransaction()
                    ' SqlClient refuses to run a command on a connection with a pending local
                    ' transaction unless the command's Transaction is set. Every select and insert
                    ' command held by the three adapters is therefore enlisted before Update runs.
                    adapter_CSM.SelectCommand.Transaction = myTransaction
                    adapter_CSD.SelectCommand.Transaction = myTransaction
                    adapter_CSMPayment.SelectCommand.Transaction = myTransaction
                    adapter_CSM.InsertCommand.Transaction = myTransaction
                    adapter_CSD.InsertCommand.Transaction = myTransaction
                    adapter_CSMPayment.InsertCommand.Transaction = myTransaction
                    ' Each Update sends one INSERT per added row, header first, then lines, then
                    ' payments. An error in any of them throws before Commit.
                    adapter_CSM.Update(dt_CSM)
                    adapter_CSD.Update(dt_CSD)
                    adapter_CSMPayment.Update(dt_CSMPayment)
                    myTransaction.Commit()
                End Using

            End Using

            ' True means the three inserts were committed together. DoSyncData posts the document
            ' only after this result.
            myResult = True

        Catch ex As Exception
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Posts one saved document. Any SQL error is returned as False with its message, and the
    ''' caller turns that into an exception that ends the run.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCSM As AcCSM,
                                      ByRef paramError As String) As Boolean

        Dim myResult As Boolean = False

        Try

            Using mySqlConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                mySqlConnection.Open()

                ' Runs the posting procedure for one saved document on its own connection. The
                ' 600-second timeout gives the procedure up to ten minutes.
                Dim sqlCmd As String = "EXEC pfPostCusCashSales @DocumentNo"
                Dim myCommand As New SqlClient.SqlCommand(sqlCmd, mySqlConnection)
                myCommand.CommandType = CommandType.Text
                myCommand.CommandTimeout = 600
                ' AddWithValue infers NVarChar from the string DocumentNo, so the number reaches
                ' the procedure as text.
                myCommand.Parameters.AddWithValue("DocumentNo", paramMyAcCSM.DocumentNo)
                ' The affected-row count is not read. Only an exception raised by the procedure or
                ' the connection counts as a posting failure.
                myCommand.ExecuteNonQuery()

                mySqlConnection.Close()

            End Using

            myResult = True

        Catch ex As Exception
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' These are the columns table 0 must carry. The list must match the column names passed to
    ''' ToTable at 213.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            ' DocumentNo is needed here because DoSyncData reads it with Field(Of String), filters
            ' all three tables on it and builds the header from it. Its presence in table 0 guards
            ' each of those steps.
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
            ' IsBuyerInfoFollowCustomerProfile and most buyer e-invoice names must exist in the
            ' sheet. DoCalculate, however, reads only the buyer name, registration type, email,
            ' contact number, state and country from it.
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
    ''' Compares FExpectedColumnList against table 0 only and appends each missing name to the
    ''' caller's list. Any exception, such as a workbook that yields no table, returns False with
    ''' the list possibly empty. In that case the log line names no columns.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean

        Dim res = False

        Try

            Dim ctr As Integer = 0

            For Each columnName As String In FExpectedColumnList
                ' Columns.IndexOf finds a name regardless of case, so a header spelled documentno
                ' satisfies DocumentNo. The later row and ToTable lookups by name accept the same
                ' spelling.
                If dsExcelImported.Tables(0).Columns.IndexOf(columnName) < 0 Then
                    ctr = ctr + 1
                    paramColumnsNotFound.Add(columnName)
                End If
            Next

            ' res is True only when no name was missing. The caller's list receives the missing
            ' names in the order of FExpectedColumnList.
            If ctr = 0 Then
                res = True
            Else
                res = False
            End If

        Catch ex As Exception
            res = False
        End Try

        Return res
    End Function

    Private Function GetPaymentType(ByVal paramAcPaymentCode As String,
                                    ByVal paramAcDbConnection As AcDBConnection) As String

        Dim myResult = String.Empty

        Using sqlConnection As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)

            Try
                sqlConnection.Open()

                Dim sqlSelect As New SymeTra("SELECT PaymentType FROM AcPayment WHERE AcPaymentCode = @AcPaymentCode#s")
                sqlSelect.SetParameter("AcPaymentCode", paramAcPaymentCode, True)
                Dim dt As DataTable = sqlSelect.ExecuteDataTable(sqlConnection)

                For Each row As DataRow In dt.Rows
                    myResult = row.Item("PaymentType")
                Next

                sqlConnection.Close()

            Catch ex As Exception
                myResult = String.Empty
            End Try

        End Using

        Return myResult

    End Function

    ''' <summary>
    ''' Returns the AcPayment for the code, filled from its single row. With no row it returns a
    ''' new, unfilled AcPayment, with several rows the last wins, and on a query error it throws
    ''' that error. DBNull values come back as empty strings through ToString.
    ''' </summary>
    Private Function GetAcPayment(ByVal paramAcPaymentCode As String,
                                    ByVal paramAcDbConnection As AcDBConnection) As AcPayment

        ' Starts as a new AcPayment, so a code with no row returns an object with the type's own
        ' defaults rather than Nothing. DoCalculate can then read its fields without a null check.
        Dim myResult As New AcPayment

        Using sqlConnection As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)

            Try
                sqlConnection.Open()

                Dim sqlSelect As New SymeTra("SELECT AcPaymentCode, AcPaymentDesc, PaymentType, IsExcludeEInvoiceAmount FROM AcPayment WHERE AcPaymentCode = @AcPaymentCode#s")
                sqlSelect.SetParameter("AcPaymentCode", paramAcPaymentCode, True)
                Dim dt As DataTable = sqlSelect.ExecuteDataTable(sqlConnection)

                For Each row As DataRow In dt.Rows
                    myResult.AcPaymentCode = row.Item("AcPaymentCode").ToString
                    myResult.AcPaymentDesc = row.Item("AcPaymentDesc").ToString
                    myResult.PaymentType = row.Item("PaymentType").ToString
                    myResult.IsExcludeEInvoiceAmount = row.Item("IsExcludeEInvoiceAmount").ToString
                Next

                sqlConnection.Close()

            Catch ex As Exception
                ' Throw without an argument rethrows with the original stack trace, and the Using
                ' block still disposes the connection on the way out.
                Throw
            End Try

        End Using

        Return myResult

    End Function


End Class
