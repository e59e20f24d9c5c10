Imports ValbeRo.EldeNix.DynaMod.Models
Imports ValbeRo.EldeNix.DynaMod.Models.Base
Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' One run imports every matching file in ImportPath. Each file holds three tables, joined by
''' DocumentNo: header rows, item lines and payments. For each document not already in the database
''' it builds a cash-sales document, saves it, posts it, and then moves the file to Processed or
''' Error.
''' </summary>
Public Class SmartIntegrationTaskRun_Bridador_IMPORT_CASH_SALES
    Inherits SmartIntegrationTaskBase
    ''' <summary>
    ''' Used for company settings, customer records and AcTax lookups during calculation. Saving and
    ''' posting each open their own connection.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Set by DoCalculate when its failure is a date or amount that does not convert.
    ''' </summary>
    Private FIsInputError As Boolean = False

    ''' <summary>
    ''' Hands the trigger method straight to the base implementation. This class adds nothing to how
    ''' a run is started; its own work is in the DoSyncData override.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub


    ''' <summary>
    ''' Sets the integration task identifier to the cash-sales import value. Nothing else is
    ''' prepared here. The database connection, company settings, e-invoice client and
    ''' expected-column lists are all set up inside DoSyncData at the start of a run.
    ''' </summary>
    Sub New()
        AcIntegrationTaskMID = IntegrationTaskEnum.BRIDADOR_IMPORT_CUS_CASH_SALES
    End Sub

    ''' <summary>
    ''' Per file: check columns, then locations, customers and payment codes. Then, per new
    ''' DocumentNo, calculate, compare bill total to payments, save and post.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' Calls the base implementation first, so whatever the base prepares is in place before
        ' this class sets up its connection and scans the import folder.
        MyBase.DoSyncData()
        Dim myLogTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myNo = 0

        ' Fills the three expected-column lists that IsValidExcelColumns reads, so it has to run
        ' before the first file is checked. With empty lists no column could be found missing, and
        ' any dataset, even one with no tables, would pass the column check.
        DoInit_ExpectedColumnList()

        ' Replaced at the start of every run, so calculation always uses the current connection
        ' string.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        ' Constructed once before the file loop and passed to DoCalculate for every document of
        ' the run. DoCalculate reads department, job and posting accounts from it, along with the
        ' supplier e-invoice details and the e-invoice effective-date test.
        Dim myCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)

        ' Created once per run; every document built in the run gets its EInvoiceVersion from this
        ' client.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try
            Dim myMgr = New SmartIntegrationManager(myDBConnection.DBConnectionString)

            ' myTotalFile counts files started so far and only feeds the progress text.
            ' myTotalFileInFolder is taken once from the scan, so a file dropped into the folder
            ' during the run is not included until the next run.
            Dim myTotalFile As Integer = 0
            Dim myTotalFileInFolder As Integer = 0
            ' SyncStatus is reset at the start of each file, so this flag carries the failure of
            ' an earlier file through to the end of the run.
            Dim myHasFailedFile As Boolean = False

            ' ImportPath is both the folder scanned for new files and the parent of the Error and
            ' Processed folders.
            Dim myFolderToUpload As String = ImportPath
            ' Used as the search pattern for Directory.GetFiles, so wildcards in
            ' FileFormatFileName select which files are imported.
            Dim myFileFormat As String = FileFormatFileName
            ' Both subfolders sit inside the import folder and are created on demand, just before
            ' the first file is moved into them.
            Dim myFolderError As String = Path.Combine(myFolderToUpload, "Error")
            Dim myFolderProcessed As String = Path.Combine(myFolderToUpload, "Processed")

            ' Only the top folder is scanned, so files already moved into the Error and Processed
            ' subfolders are not picked up again.
            Dim myFiles() As String = Directory.GetFiles(myFolderToUpload, myFileFormat, SearchOption.TopDirectoryOnly)
            ' Files are processed in sorted name order. When two files share a DocumentNo, the one
            ' sorting later finds it already saved and skips it.
            Array.Sort(myFiles)

            ' Fixed from the scan and used for the progress bar maximum and the "[n/total files]"
            ' text.
            myTotalFileInFolder = myFiles.Length

            ' The bar moves up by one as each file starts, so it reaches its maximum when the last
            ' file begins, not when it finishes.
            pbarMaster.Properties.Maximum = myTotalFileInFolder
            pbarMaster.Position = 0
            For Each myFile As String In myFiles
                ' Reads the status left by the previous file before it is reset. Example: file A
                ' fails its location check and file B succeeds. When B starts, the status is still
                ' Failed from A, so the flag is set. The last file's own failure is not seen here,
                ' but SyncStatus keeps that value after the loop, so the run still ends as Failed.
                If SyncStatus = SyncStatusEnum.Failed Then myHasFailedFile = True
                ' The status is reset per file, so a validation failure only holds back its own
                ' file.
                SyncStatus = SyncStatusEnum.Success 'reset the syncstatus as success

                ' Counts files that have started, including those later held back or sent to
                ' Error.
                myTotalFile += 1
                myNo += 1

                ' Example: the third of twelve files shows its full path followed by "[3/12
                ' files]". The n0 format adds group separators once a count reaches four digits.
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", myFile, myTotalFile.ToString("n0"), myTotalFileInFolder.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1

                ' Lets the form repaint and take input between files while this loop runs on the
                ' UI thread.
                Application.DoEvents()

                ' Collects the missing-column messages for this file only. They go to the run log
                ' in one block, while SyncErrorLog receives the same lines as they are built.
                Dim myErr As New Text.StringBuilder
                ' A new importer for each file, so no table from an earlier file carries over into
                ' this one.
                Dim myExcelLib As New SmartExcelLib
                ' Reads the whole file before any check runs. If the read throws, the outer catch
                ' ends the run and the file stays in the import folder.
                myExcelLib.DoImportFile(myFile, True, True)

                ' Tables are read by position below: 0 is the header sheet, 1 the line sheet and 2
                ' the payment sheet. The column check relies on that order.
                Dim myDs = myExcelLib.DatasetForProcessing

                Dim myColumnNotFoundList As New List(Of String)
                ' Runs before any cell is read. A dataset with fewer than three tables also lands
                ' here, because IsValidExcelColumns returns False when indexing a missing table
                ' throws.
                If Not IsValidExcelColumns(myDs, myColumnNotFoundList) Then
                    myErr.AppendLine()
                    myErr.AppendLine($"Invalid File Format: {myFile}{Environment.NewLine}Columns must exists for:")
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine($"Invalid File Format: {myFile}{Environment.NewLine}Columns must exists for:")
                    ' Lists each missing column on its own line after the heading: header sheet
                    ' first, then line sheet, then payment sheet, in the order IsValidExcelColumns
                    ' collected them.
                    For Each myColumn In myColumnNotFoundList
                        myErr.AppendLine($"{myColumn}")
                        SyncErrorLog.AppendLine($"{myColumn}")
                    Next
                    ' The whole column report for the file goes to the run log as one entry.
                    DoAddLog(myErr.ToString)

                    ' The Error folder is created only when the first failing file needs it.
                    If Not Directory.Exists(myFolderError) Then
                        Directory.CreateDirectory(myFolderError)
                    End If
                    Try
                        ' Copy with overwrite then delete. A file of the same name already in
                        ' Error is replaced. If the delete fails the original stays and is read
                        ' again next run.
                        File.Copy(myFile, Path.Combine(myFolderError, Path.GetFileName(myFile)), True)
                        ' The delete runs only after the copy has succeeded. If the copy throws,
                        ' nothing is deleted and the file stays in the import folder.
                        File.Delete(myFile)
                    Catch ex As Exception
                        ' A failed move is recorded but does not stop the loop, and the file is
                        ' still counted as failed below.
                        SyncErrorLog.AppendLine($"Failed to move file to {myFolderError}. {ex.Message}")
                    End Try

                    ' A file with missing columns is logged to SyncErrorLog, moved to Error and
                    ' marks the run Failed.
                    myHasFailedFile = True
                    ' Skips the location, customer and payment-code checks and all document work
                    ' for this file.
                    Continue For
                End If

                'validate master column data
                Dim myDvLocId As New DataView(myDs.Tables(0))
                Dim myArrLocId() = New String() {"AcLocationID"}
                ' Distinct values only, so each location is looked up once per file however many
                ' rows repeat it. A blank cell is checked as an empty ID.
                Dim myDtLocId As DataTable = myDvLocId.ToTable(True, myArrLocId)

                Dim myErrLoc As New Text.StringBuilder
                For Each myRowLoc As DataRow In myDtLocId.Rows
                    Dim myAcLocationID As String = myRowLoc.Item("AcLocationID").ToString
                    ' One database lookup for each distinct location, through myDBConnection
                    ' rather than the myConnection field.
                    If Not SmartIntegrationLib.IsLocationExists(myAcLocationID, myDBConnection) Then
                        DoAddLog($"Location ID: {myAcLocationID} not found.")
                        myErrLoc.AppendLine($"Location ID: {myAcLocationID} not found.")
                        SyncErrorLog.AppendLine($"Location ID: {myAcLocationID} not found.")
                        ' The loop keeps going after a miss, so every unknown location in the file
                        ' is logged in one pass before the file is held back.
                        SyncStatus = SyncStatusEnum.Failed
                    End If
                Next

                ' A file failing location, customer or payment-code checks is not moved, so the
                ' next run reads it again. Its messages go only to the run log. The checks stop at
                ' the first category with a failure, so later categories are not reported for that
                ' file.
                If SyncStatus = SyncStatusEnum.Failed Then
                    Continue For
                End If

                Dim myDvCus As New DataView(myDs.Tables(0))
                Dim myArrCus() = New String() {"AcCustomerID"}
                ' Distinct customer IDs from the header sheet, each looked up once. The line and
                ' payment sheets carry no customer column, so this covers every customer the file
                ' can name.
                Dim myDtCus As DataTable = myDvCus.ToTable(True, myArrCus)

                Dim myErrCus As New Text.StringBuilder
                For Each myRowArray As DataRow In myDtCus.Rows
                    Dim myAcCusID As String = myRowArray.Item("AcCustomerID").ToString
                    If Not SmartIntegrationLib.IsExists_AcCustomerID(myAcCusID, myDBConnection) Then
                        DoAddLog($"Customer ID: {myAcCusID} not found.")
                        myErrCus.AppendLine($"Customer ID: {myAcCusID} not found.")
                        SyncErrorLog.AppendLine($"Customer ID: {myAcCusID} not found.")
                        ' As with locations, every unknown customer in the file is logged before
                        ' the file is held back.
                        SyncStatus = SyncStatusEnum.Failed
                    End If
                Next

                If SyncStatus = SyncStatusEnum.Failed Then
                    Continue For
                End If

                ' Payment codes are checked across all documents in the file before any document
                ' is built. One unknown code holds back the whole file.
                Dim myDvPaymentCode As New DataView(myDs.Tables(2))
                Dim myArrPaymentCode() = New String() {"AcPaymentCode"}
                ' Codes come from every row of the payment sheet, including rows whose DocumentNo
                ' has no header row and will therefore never be built.
                Dim myDtPaymentCode As DataTable = myDvPaymentCode.ToTable(True, myArrPaymentCode)

                Dim myErrPaymentCode As New Text.StringBuilder
                For Each myRowArray As DataRow In myDtPaymentCode.Rows
                    Dim myAcPaymentCode As String = myRowArray.Item("AcPaymentCode").ToString
                    ' DoCalculate looks each code up again through GetAcPayment to read its
                    ' PaymentType and IsExcludeEInvoiceAmount.
                    If Not SmartIntegrationLib.IsExists_AcPaymentCode(myAcPaymentCode, myDBConnection) Then
                        DoAddLog($"Payment Code: {myAcPaymentCode} not found.")
                        myErrPaymentCode.AppendLine($"Payment Code: {myAcPaymentCode} not found.")
                        SyncErrorLog.AppendLine($"Payment Code: {myAcPaymentCode} not found.")
                        SyncStatus = SyncStatusEnum.Failed
                    End If
                Next

                If SyncStatus = SyncStatusEnum.Failed Then
                    Continue For
                End If

                ' DocumentNo must be a text column. Field(Of String) throws InvalidCastException
                ' on another column type, and the outer catch then stops the whole run. Distinct
                ' makes each document number process once, however many detail or payment rows it
                ' has.
                Dim myDsDistinctData As List(Of String) = myDs.Tables(0).Rows.Cast(Of Object).Select(Function(row) CType(row, DataRow)).
                    Select(Function(row) row.Field(Of String)("DocumentNo")).Distinct().ToList()
                ' Used only for the progress text. Distinct keeps the order in which each
                ' DocumentNo first appears in the header sheet, so documents are built in that
                ' order.
                Dim myTotalDocument = myDsDistinctData.Count
                Dim myTotalDocumentProcessed = 0
                ' Gathers payment-mismatch messages for this file. It is created per file, so
                ' messages from one file never appear in another file's block.
                Dim mySkipLog As New Text.StringBuilder

                For Each eachDocument In myDsDistinctData
                    myTotalDocumentProcessed += 1
                    ' Example: the fifth of forty documents shows the document number followed by
                    ' "[5/40 documents]".
                    lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", eachDocument, myTotalDocumentProcessed.ToString("n0"), myTotalDocument.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    'Check document number is exists
                    If Not SmartIntegrationLib.IsExists_CusCashSalesDocumentNo(eachDocument, myDBConnection) Then
                        ' Reached only when no cash-sales document with this number is in the
                        ' database yet. A file read a second time therefore only builds the
                        ' documents that were not saved before.
                        DoAddLog($"Creating New Document: {eachDocument}")
                        Application.DoEvents()

                        'Bridador Format
                        Dim myDvCSM As New DataView(myDs.Tables(0))
                        ' The same DocumentNo filter is applied to the header, line and payment
                        ' views. Lines and payments attach to a document only through DocumentNo,
                        ' never through a particular header row.
                        Dim myFilterCommand As New SymeTra("[DocumentNo] = @DocumentNo#s")
                        ' Binds the sheet's DocumentNo to the @DocumentNo placeholder of the
                        ' template. The same object then produces the filter text for all three
                        ' views of this document.
                        myFilterCommand.SetParameter("DocumentNo", eachDocument, True)
                        ' GenerateScript(False) returns the filter as text, which the DataView
                        ' applies as its RowFilter expression.
                        myDvCSM.RowFilter = myFilterCommand.GenerateScript(False)

                        ' Every name here is also in FExpectedColumnList, so once the column check
                        ' has passed, ToTable below does not fail on a missing header column.
                        Dim myArrColumnCSM() = New String() {"DocumentNo", "AcLocationID", "AcTerminalID", "AcCustomerID", "DocumentDate",
                            "AcPersonalID", "AmountCentBalance", "AmountServiceCharge",
                            "DocumentRemark", "RefundReceiptNo",
                            "EInvoiceRegName_Buyer", "EInvoiceRegTIN_Buyer", "EInvoiceRegNumber_Buyer", "EInvoiceBuyerRegType",
                            "EInvoiceRegSSTNumber_Buyer", "EInvoiceRegEmail_Buyer",
                            "EInvoiceAddressLine0_Buyer", "EInvoiceAddressLine1_Buyer",
                            "EInvoiceAddressLine2_Buyer", "EInvoiceAddressPostalZone_Buyer", "EInvoiceAddressCityName_Buyer",
                            "AcEInvoiceAddressStateID_Buyer", "AcEInvoiceAddressCountryID_Buyer", "EInvoiceRegContactNumber_Buyer"}

                        ' Distinct is off, so every header row with this DocumentNo is kept, and
                        ' those rows are what the loop below iterates.
                        Dim myDtCSM As DataTable = myDvCSM.ToTable(False, myArrColumnCSM)

                        ' Each header row with this DocumentNo builds, saves and posts a full
                        ' document, and each one carries every item and payment row of the
                        ' DocumentNo. The sheet is therefore expected to hold one header row per
                        ' DocumentNo; a second row would try to insert the same DocumentNo again.
                        For Each myRowMaster As DataRow In myDtCSM.Rows
                            ' These values are read for the log line and the refund-number fixes.
                            ' DoCalculate reads the same row again on its own, so edits written
                            ' back into myRowMaster are what it sees.
                            Dim myDocumentDate = myRowMaster.Item("DocumentDate").ToString
                            Dim myAcCustomerID = myRowMaster.Item("AcCustomerID").ToString
                            Dim myDocumentRemark = myRowMaster.Item("DocumentRemark").ToString

                            Dim myRefundReceiptNo = myRowMaster.Item("RefundReceiptNo").ToString
                            DoAddLog($"Creating New Document: {eachDocument}; Document Date: {myDocumentDate}; Refund Receipt No: {myRefundReceiptNo}; Document Remark: {myDocumentRemark}")
                            Application.DoEvents()

                            'Limit RefundReceiptNo to 20 characters
                            If myRefundReceiptNo.Length > 20 Then
                                ' Keeps the first 20 characters. Example: a 25-character refund
                                ' number loses its last five.
                                myRefundReceiptNo = myRefundReceiptNo.Substring(0, 20)
                                ' The warning shows the value after it was shortened, not the
                                ' original text.
                                DoAddLog($"Warning: Refund Receipt No: {myRefundReceiptNo} truncated to 20 characters.")
                                ' Written back into myDtCSM, the table DoCalculate receives, so
                                ' the saved RefundReceiptNo and the refund match lookup both use
                                ' the shortened value.
                                myRowMaster.Item("RefundReceiptNo") = myRefundReceiptNo
                            End If
                            ' "0" means no refund, and clearing it makes DoCalculate pick the sale
                            ' document type instead of the refund type.
                            If myRefundReceiptNo.Equals("0") Then
                                ' The saved RefundReceiptNo is then empty rather than "0", and no
                                ' refund match is looked up.
                                myRowMaster.Item("RefundReceiptNo") = String.Empty
                            End If
                            Application.DoEvents()

                            Dim myDvCSD As New DataView(myDs.Tables(1))
                            ' Same filter text as the header view, so the lines are all rows of
                            ' the line sheet that carry this DocumentNo, wherever they sit in the
                            ' sheet.
                            myDvCSD.RowFilter = myFilterCommand.GenerateScript(False)

                            ' The count is the number of filtered rows. Lines that DoCalculate
                            ' later leaves out for an unknown TaxType are still counted here.
                            DoAddLog($"   Adding Items: {myDvCSD.Count.ToString} records...")
                            Application.DoEvents()

                            Dim myArrColumCSD() = New String() {"AcStockID", "AcStockUOMID", "ItemNotes",
                                      "ItemQuantity", "ItemPrice", "ItemDiscountAmount",
                                      "ItemTotal", "TaxType", "ItemTaxAmount",
                                      "AcEInvoiceItemClassificationID",
                                      "AcEInvoiceItemTaxTypeID"}
                            ' ToTable with distinct off keeps repeated identical lines, so each
                            ' counts separately in the totals.
                            Dim myDtCSD As DataTable = myDvCSD.ToTable(False, myArrColumCSD)

                            Dim myDvCSMPayment As New DataView(myDs.Tables(2))
                            ' Payment rows are matched by DocumentNo alone. Their ItemNo column is
                            ' not used to order them.
                            myDvCSMPayment.RowFilter = myFilterCommand.GenerateScript(False)

                            DoAddLog($"   Adding Payments: {myDvCSMPayment.Count.ToString} records...")
                            Application.DoEvents()

                            Dim myArrColumnCSMPayment() = New String() {"AcPaymentCode", "Amount"}
                            ' Only code and amount are copied, so DoCalculate sees no other
                            ' payment columns.
                            Dim myDtCSMPayment As DataTable = myDvCSMPayment.ToTable(False, myArrColumnCSMPayment)

                            'Process data and saved to database
                            Dim myMyAcCSM As New AcCSM
                            ' New, empty objects for each header row. DoCalculate replaces them
                            ' through ByRef only when it finishes, so after a failure they are
                            ' still the empty objects created here.
                            Dim myMyAcCSD As New List(Of AcCSD)
                            Dim myMyAcCSMPayment As New List(Of AcCSMPayment)

                            ' myIsBalance is DoCalculate's success flag, not a balance test; the
                            ' balance test is the bill-total comparison below. myError is filled
                            ' only when DoCalculate fails.
                            Dim myIsBalance As Boolean = False
                            Dim myError As String = String.Empty

                            ' DoCalculate walks every row of myDtCSM and hands back only the
                            ' document built from the last one. Because this call sits inside a
                            ' loop over the same rows, a DocumentNo with two header rows is
                            ' calculated twice, and each pass returns that last row's document.
                            myIsBalance = DoCalculate(myDtCSM, myDtCSD, myDtCSMPayment,
                                    myMyAcCSM, myMyAcCSD, myMyAcCSMPayment,
                                    myCompanySetting, myEInvoiceApiClient,
                                    myError)

                            ' A date or amount that does not convert only fails this document:
                            ' the file goes to Error and the run ends as Failed.
                            If Not myIsBalance AndAlso FIsInputError Then
                                ' Example: a DocumentDate written with slashes fails ParseExact
                                ' with a FormatException. FIsInputError becomes True, and the
                                ' message is logged against this DocumentNo.
                                DoAddLog($"{eachDocument}: {myError}")
                                SyncErrorLog.AppendLine($"{eachDocument}: {myError}")
                                SyncStatus = SyncStatusEnum.Failed
                                ' Exit For leaves only the header-row loop. The outer loop moves
                                ' on to the next DocumentNo, so later documents in the same file
                                ' are still built, saved and posted; only the file's final move
                                ' goes to Error.
                                Exit For
                            End If

                            Dim myBillTotal As Decimal = 0.0
                            Dim myTotalPayment As Decimal = 0.0

                            ' AmountNet already holds the line totals with tax plus the service
                            ' charge, so adding the cent balance gives the same figure DoCalculate
                            ' stores as AmountFinal. Example: net 99.98 and cent balance 0.02 give
                            ' a bill total of 100.00.
                            myBillTotal = myMyAcCSM.AmountNet + myMyAcCSM.AmountCentBalance

                            ' Sums every payment row of this document, including payments whose
                            ' code is flagged to be left out of the e-invoice amount. The
                            ' comparison below is exact decimal equality with no tolerance, so
                            ' 100.00 against 99.99 is a mismatch.
                            myTotalPayment = myMyAcCSMPayment.Sum(Function(x) x.Amount)

                            ' The amount check runs before myIsBalance is looked at. If
                            ' DoCalculate fails before it hands back its results, the objects
                            ' created at the top of this loop stay as they were. Such a failure
                            ' only reaches the throw below when those untouched totals still
                            ' match; otherwise it is reported as a payment mismatch and skipped.
                            If myBillTotal = myTotalPayment Then
                                ' Checked only after the totals match, so a successful calculation
                                ' with mismatched payments never reaches the save.
                                If myIsBalance Then
                                    lblProgress.Text = $"Saving document: {eachDocument}..."
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    'saving process
                                    Dim mySavingError = String.Empty
                                    ' Saving and posting use separate connections, so a posting
                                    ' failure leaves the saved document in the database, unposted.
                                    If Not DoSaveToDatabase(myMyAcCSM, myMyAcCSD, myMyAcCSMPayment, mySavingError) Then
                                        ' A save failure stops the whole run through the outer
                                        ' catch. The insert transaction was not committed, so no
                                        ' row of this document is kept.
                                        Throw New Exception(mySavingError)
                                    Else

                                        lblProgress.Text = $"Posting document: {eachDocument}..."
                                        DoAddLog(lblProgress.Text)
                                        Application.DoEvents()

                                        Dim myPostingError = String.Empty
                                        ' The next run skips this document as existing, so this
                                        ' import does not try to post it again.
                                        If Not DoPostingTransaction(myMyAcCSM, myPostingError) Then
                                            Throw New Exception(myPostingError)
                                        End If

                                    End If
                                Else
                                    ' Only a failure that is not a conversion error can get here,
                                    ' because a conversion error has already left the loop above.
                                    ' The message then ends the run.
                                    Throw New Exception(myError)
                                End If
                            Else
                                ' Example: payments of 95.00 against a bill of 100.00 produce
                                ' "total payment amount 95.00 does not match bill amount 100.00".
                                ' The document is not saved, and the mismatch alone does not send
                                ' the file to Error.
                                Dim mySkipPaymentMsg = $"{eachDocument} Record skipped due to total payment amount {myTotalPayment.ToString("F2")} does not match bill amount {myBillTotal.ToString("F2")}"
                                DoAddLog(mySkipPaymentMsg)
                                ' Kept so that all mismatches of the file can be logged together
                                ' after its last document.
                                mySkipLog.AppendLine(mySkipPaymentMsg)
                                Application.DoEvents()
                            End If

                        Next

                    Else
                        ' An existing document is not compared with the sheet, so a figure changed
                        ' in a re-imported file is ignored.
                        DoAddLog($"Record skipped due to Document already exists: {eachDocument}")
                        Application.DoEvents()
                        ' Moves on to the next DocumentNo, the same as reaching the end of the
                        ' loop body.
                        Continue For
                    End If

                Next

                ' The mismatch messages were logged one by one above; this repeats them as a
                ' single block at the end of the file.
                If mySkipLog.Length > 0 Then
                    DoAddLog(mySkipLog.ToString)
                End If

                ' A file with a document that failed on a date or amount goes to Error.
                Dim myFolderTarget As String = If(SyncStatus = SyncStatusEnum.Failed, myFolderError, myFolderProcessed)
                ' Processed or Error is created just before the first file needs it.
                If Not Directory.Exists(myFolderTarget) Then
                    Directory.CreateDirectory(myFolderTarget)
                End If
                ' The file moves to Processed even when some of its documents were skipped for a
                ' payment mismatch or because they already existed. Those documents are not
                ' retried unless the file is put back.
                Try
                    ' Overwrites a file of the same name already in the target folder, so a
                    ' re-imported file replaces its earlier copy there.
                    File.Copy(myFile, Path.Combine(myFolderTarget, Path.GetFileName(myFile)), True)
                    File.Delete(myFile)
                Catch ex As Exception
                    ' A failed move is only logged and does not count as a failure. The file stays
                    ' in the import folder, and on the next run its saved documents are skipped as
                    ' existing.
                    DoAddLog(ex.Message)
                    Application.DoEvents()
                    Continue For
                End Try

                Continue For
            Next

            ' Shown whenever the loop ends without an exception, even if files failed. Failures
            ' show in SyncStatus and the logs.
            lblProgress.Text = $"Process completed."
            Application.DoEvents()
            ' A file held back by its column, location, customer or payment-code check, or sent to
            ' Error for a date or amount, marks the run Failed.
            If myHasFailedFile Then SyncStatus = SyncStatusEnum.Failed

        Catch ex As Exception
            lblProgress.Text = $"Process completed with errors."
            ' The first exception from any document ends the run for all remaining files. The file
            ' being processed stays in the import folder. Documents of that file already saved and
            ' posted stay in the database and are skipped as existing when it is read again.
            SyncStatus = SyncStatusEnum.Failed
            ' Only the exception message is recorded, not the file or document it came from. The
            ' run log does show the last file and document that were started.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Builds the header, line and payment objects for one document from its header, line and
    ''' payment tables. On any exception it returns False with the message in paramError and leaves
    ''' the ByRef outputs as they were.
    ''' </summary>
    Private Function DoCalculate(paramCSM As DataTable, paramCSD As DataTable, paramCSMPayment As DataTable,
                                 ByRef paramAcCSM As AcCSM, ByRef paramAcCSD As List(Of AcCSD),
                                 ByRef paramAcCSMPayment As List(Of AcCSMPayment),
                                 paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                                 ByRef paramError As String) As Boolean
        ' Stays False unless every header row in paramCSM is built without an exception.
        Dim result As Boolean = False
        Try
            ' Stamped as CreateBy and EditBy on the header and every line.
            Dim myUser = "SMART"
            ' One timestamp is shared by the header and all its lines, so they carry identical
            ' create and edit times.
            Dim myLastEditDate As DateTime = Now()

            ' Builds one full document for each row, overwriting the ByRef outputs each time. An
            ' empty paramCSM leaves the outputs untouched and still returns True.
            For Each row As DataRow In paramCSM.Rows
                ' The company comes from the task, not from the sheet; the sheet has no company
                ' column.
                Dim myAcCompanyID = AcCompanyID
                ' Read from the filtered header row, so it equals the DocumentNo the caller
                ' filtered on. Lines and payments are given this value as well.
                Dim myDocumentNo = row.Item("DocumentNo").ToString
                Dim myAcLocationID = row.Item("AcLocationID").ToString
                Dim myAcTerminalID = row.Item("AcTerminalID").ToString
                Dim myAcCustomerID = row.Item("AcCustomerID").ToString
                ' Every document gets the salesman "NA", because the sheet carries no salesman
                ' column.
                Dim myAcSalesmanID = "NA"
                ' DocumentDate must be text in yyyy-MM-dd form. Any other text, including a cell
                ' imported as a date value with a time part, throws here, and DoCalculate returns
                ' False with the parse message.
                Dim myDocumentDate As Date = Date.ParseExact(row.Item("DocumentDate").ToString, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
                Dim myAcPersonalID = row.Item("AcPersonalID").ToString
                Dim myAmountCentBalance = row.Item("AmountCentBalance").ToString
                ' Parsed with the current culture. Example: "0.02" gives 0.02, while "abc" or an
                ' empty cell gives 0, and the document then carries no cent balance.
                Dim myAmountCentBalanceDec As Decimal = 0
                ' Cent balance and service charge fall back to 0 when unparseable. Quantity,
                ' price, discount and payment amount use Convert.ToDecimal instead, and bad text
                ' there fails the whole document.
                If Not Decimal.TryParse(myAmountCentBalance, myAmountCentBalanceDec) Then
                    myAmountCentBalanceDec = 0
                End If
                Dim myAmountServiceCharge = row.Item("AmountServiceCharge").ToString
                Dim myAmountServiceChargeDec As Decimal = 0
                If Not Decimal.TryParse(myAmountServiceCharge, myAmountServiceChargeDec) Then
                    myAmountServiceChargeDec = 0
                End If

                Dim myDocumentRemark = row.Item("DocumentRemark").ToString
                ' DoSyncData has already shortened this to 20 characters and cleared it when it
                ' was "0".
                Dim myRefundReceiptNo = row.Item("RefundReceiptNo").ToString

                Dim myEInvRegName_Buyer = row.Item("EInvoiceRegName_Buyer").ToString
                Dim myEInvBuyerRegType = row.Item("EInvoiceBuyerRegType").ToString
                Dim myEInvBuyerContactEmail = row.Item("EInvoiceRegEmail_Buyer").ToString
                Dim myEInvBuyerContactNumber = row.Item("EInvoiceRegContactNumber_Buyer").ToString
                Dim myAcEInvoiceAddressStateID_Buyer = row.Item("AcEInvoiceAddressStateID_Buyer").ToString
                Dim myAcEInvoiceAddressCountryID_Buyer = row.Item("AcEInvoiceAddressCountryID_Buyer").ToString

                ' A fresh set for each header row, handed back to the caller only after that row's
                ' lines and payments are all built.
                Dim myAcCSM As New AcCSM
                Dim myAcCSD As New List(Of AcCSD)
                Dim myAcCSMPayment As New List(Of AcCSMPayment)

                Dim myCompanySetting = paramCompanySetting
                Dim myEInvoiceApiClient = paramEInvoiceApiClient
                ' Built for each header row through the myConnection field. Its ship-to and
                ' e-invoice fields supply the customer-side values of the header. DoSyncData
                ' checked that the customer exists before any document of the file was built.
                Dim myAcCustomer As New AcCustomer(myAcCustomerID, myConnection)

                With myAcCSM
                    .DocumentNo = myDocumentNo
                    .AcCompanyID = myAcCompanyID
                    .AcLocationID = myAcLocationID
                    .AcTerminalID = myAcTerminalID
                    .AcCustomerID = myAcCustomerID
                    If Not String.IsNullOrEmpty(myAcSalesmanID) Then
                        .AcSalesmanID = myAcSalesmanID
                    Else
                        .AcSalesmanID = "NA"
                    End If

                    ' ParseExact with a date-only format yields midnight, so DocumentDate carries
                    ' no time of day.
                    .DocumentDate = myDocumentDate
                    ' DocumentTime therefore holds the same midnight value as DocumentDate.
                    .DocumentTime = myDocumentDate 'dummy only as document time is not imported
                    .DocumentStatus = "C"
                    ' AcPersonalID is copied from the sheet unchanged.
                    .AcPersonalID = myAcPersonalID

                    .DocumentRemark = myDocumentRemark
                    .RefundReceiptNo = myRefundReceiptNo
                    ' Table number, pax count and ship-to remark and ship-via are fixed empty or
                    ' zero for imported sales.
                    .TableNo = String.Empty
                    .PaxCount = 0
                    .ShipToRemark = String.Empty
                    .ShipToShipVia = String.Empty

                    ' Ship-to address, phones, fax and contacts come from the customer record,
                    ' because the sheet has no ship-to columns.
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

                    ' CreateBy and EditBy are both "SMART", and CreateDate equals EditDate, so an
                    ' imported document shows no edit after it was created.
                    .CreateBy = myUser
                    .CreateDate = myLastEditDate
                    .EditBy = myUser
                    .EditDate = myLastEditDate
                    ' Stamp starts at 0 for a new row.
                    .Stamp = 0
                    .AcCountryID = String.Empty
                    ' GST is switched off on the header, while the SVT and SLT switches follow the
                    ' company setting.
                    .IsEnableGST = "N"
                    ' Department, job and every posting account on the header come from the
                    ' company setting, so they are the same for every document in the run.
                    .AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                    .AcAccountJobID = myCompanySetting.AcAccountJobID
                    .AccountNoBankCharge = myCompanySetting.AccountNoBankCharge
                    .AccountNoServiceCharge = myCompanySetting.AccountNoServiceCharge
                    .AccountNoRoundCent = myCompanySetting.AccountNoRoundCent
                    .AccountNoOtherBalance = myCompanySetting.AccountNoOtherBalance
                    .AccountNoSalesCashCollect = myCompanySetting.AccountNoSalesCashCollect
                    .AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
                    .AccountNoTax = myCompanySetting.AccountNoSalesTax
                    .AccountNoServiceChargeGST = myCompanySetting.AccountNoServiceChargeGST
                    .IsDepositTransaction = "N"
                    ' Cent rounding is switched on; the sheet's cent balance is stored as
                    ' AmountCentBalance further down.
                    .IsRoundCent = "Y"
                    .ExportDeclarationNumber = String.Empty
                    .IsEnableSVT = myCompanySetting.IsEnableSVT
                    .IsEnableSLT = myCompanySetting.IsEnableSLT
                    .SSTExemptionCertNumber = String.Empty
                    .AcShippingMethodID = String.Empty

                    ' The e-invoice flag follows the document date, not the import date, so
                    ' back-dated sales before the effective date are saved with "N".
                    If myCompanySetting.IsEInvoiceMYSEffective(myDocumentDate) Then
                        .IsEnableEInvoiceMYS = "Y"
                    Else
                        .IsEnableEInvoiceMYS = "N"
                    End If

                    ' A new document starts in flow "Open" with empty status fields.
                    .AcEInvoiceDocumentFlowID = "Open"
                    .AcEInvoiceDocumentStatusID = String.Empty
                    .AcEInvoiceDocumentOverallStatusID = String.Empty
                    ' Eligibility and scheduling dates stay unset and are written as NULL when
                    ' saved.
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
                    ' Supplier details come from the company setting; buyer details come from the
                    ' sheet or the customer record.
                    .EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName

                    ' For buyer name, registration type, email, contact number, state and country,
                    ' a non-empty sheet value wins over the customer record. TIN, registration
                    ' number, SST number and address lines below always come from the customer
                    ' record, even though the sheet must carry those columns.
                    If Not String.IsNullOrEmpty(myEInvRegName_Buyer) Then
                        .EInvoiceRegName_Buyer = myEInvRegName_Buyer
                    Else
                        ' An empty sheet name falls back to the customer's registered e-invoice
                        ' name.
                        .EInvoiceRegName_Buyer = myAcCustomer.EInvoiceRegName
                    End If

                    .EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN
                    .EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber
                    .EInvoiceSupplierIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                    .EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType
                    .EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                    .EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                    .EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                    .EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY

                    If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                        .EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
                    Else
                        ' "NA" is stored in place of an empty SST or tourism tax number, never an
                        ' empty string. The buyer SST number below follows the same rule.
                        .EInvoiceRegSSTNumber_Supplier = "NA"
                    End If

                    If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                        .EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
                    Else
                        .EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                    End If

                    ' Supplier email, MSIC, activity description, address and contact number are
                    ' copied as stored, with no default for an empty value.
                    .EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail

                    .AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID
                    .EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription

                    .EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName
                    .AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID
                    .AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID
                    .EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber

                    .EInvoiceRegTIN_Buyer = myAcCustomer.EInvoiceRegTIN
                    .EInvoiceRegNumber_Buyer = myAcCustomer.EInvoiceRegNumber
                    .EInvoiceBuyerIsMalaysian = myAcCustomer.EInvoiceIsMalaysian

                    If Not String.IsNullOrEmpty(myEInvBuyerRegType) Then
                        .EInvoiceBuyerRegType = myEInvBuyerRegType
                    Else
                        .EInvoiceBuyerRegType = myAcCustomer.EInvoiceRegType
                    End If

                    ' The four per-type buyer registration numbers also come from the customer
                    ' record.
                    .EInvoiceBuyerRegNumber_NRIC = myAcCustomer.EInvoiceRegNumber_NRIC
                    .EInvoiceBuyerRegNumber_PASSPORT = myAcCustomer.EInvoiceRegNumber_PASSPORT
                    .EInvoiceBuyerRegNumber_BRN = myAcCustomer.EInvoiceRegNumber_BRN
                    .EInvoiceBuyerRegNumber_ARMY = myAcCustomer.EInvoiceRegNumber_ARMY
                    If Not String.IsNullOrEmpty(myAcCustomer.EInvoiceRegSSTNumber) Then
                        .EInvoiceRegSSTNumber_Buyer = myAcCustomer.EInvoiceRegSSTNumber
                    Else
                        .EInvoiceRegSSTNumber_Buyer = "NA"
                    End If

                    If Not String.IsNullOrEmpty(myEInvBuyerContactEmail) Then
                        .EInvoiceRegEmail_Buyer = myEInvBuyerContactEmail
                    Else
                        .EInvoiceRegEmail_Buyer = myAcCustomer.EInvoiceRegEmail
                    End If

                    .EInvoiceAddressLine0_Buyer = myAcCustomer.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Buyer = myAcCustomer.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Buyer = myAcCustomer.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Buyer = myAcCustomer.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Buyer = myAcCustomer.EInvoiceAddressCityName

                    If Not String.IsNullOrEmpty(myAcEInvoiceAddressStateID_Buyer) Then
                        .AcEInvoiceAddressStateID_Buyer = myAcEInvoiceAddressStateID_Buyer
                    Else
                        ' Unlike name, email and contact number, an empty state cell does not fall
                        ' back to the customer record; it becomes "00".
                        .AcEInvoiceAddressStateID_Buyer = "00" 'Default as '00' if not defined
                    End If

                    If Not String.IsNullOrEmpty(myAcEInvoiceAddressCountryID_Buyer) Then
                        .AcEInvoiceAddressCountryID_Buyer = myAcEInvoiceAddressCountryID_Buyer
                    Else
                        ' Country works the same way: an empty cell becomes "MYS", not the
                        ' customer's country.
                        .AcEInvoiceAddressCountryID_Buyer = "MYS" 'Default as 'MYS' if not defined
                    End If

                    If Not String.IsNullOrEmpty(myEInvBuyerContactNumber) Then
                        .EInvoiceRegContactNumber_Buyer = myEInvBuyerContactNumber
                    Else
                        .EInvoiceRegContactNumber_Buyer = myAcCustomer.EInvoiceRegContactNumber
                    End If
                    ' Taken from the client created once per run in DoSyncData, so every document
                    ' of the run carries the same version.
                    .EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion
                    ' The refund type "04" is used whenever a refund receipt number is present;
                    ' otherwise the type is "01". Both the header match block below and the sign
                    ' flips on lines and totals key off this value.
                    If String.IsNullOrEmpty(myRefundReceiptNo) Or myRefundReceiptNo.Equals("0") Then
                        .AcEInvoiceDocumentTypeID = "01"
                    Else
                        .AcEInvoiceDocumentTypeID = "04"
                    End If
                    ' The e-invoice document number is the sheet's DocumentNo, unchanged.
                    .EInvoiceDocumentNumber = .DocumentNo
                    .EInvoiceValidationUUID_Original = String.Empty
                    .EInvoiceCancelReason = String.Empty
                    ' EInvoiceDate is the import day, not DocumentDate. EInvoiceDateTime combines
                    ' that day with the current time to the second.
                    .EInvoiceDate = Now.Date
                    ' Example: an import run at 14:05:09 gives the import day's date with time
                    ' 14:05:09, whatever DocumentDate says.
                    .EInvoiceDateTime = New DateTime(.EInvoiceDate.Value.Year, .EInvoiceDate.Value.Month, .EInvoiceDate.Value.Day, Now.Hour, Now.Minute, Now.Second)
                    .EInvoiceIssuerDigitalSignature = String.Empty
                    ' The currency is the company's, with a fixed rate of 1, so amounts are not
                    ' converted.
                    .AcEInvoiceCurrencyID = myCompanySetting.AcCurrencyID
                    .EInvoiceCurrencyRate = 1
                    .AcEInvoiceBillingFrequencyID = String.Empty
                    .EInvoiceBillingPeriodStartDate = Nothing
                    .EInvoiceBillingPeriodEndDate = Nothing
                    ' The document-level tax type is fixed to "06"; line tax types come from the
                    ' stock master or the sheet.
                    .AcEInvoiceItemTaxTypeID_Document = "06"
                    ' These e-invoice totals start at zero and are recomputed from the built lines
                    ' and payments after the line and payment loops.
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
                    ' The pre-payment amount starts at zero and is set later from the flagged
                    ' payments. Its date, time and reference stay unset.
                    .EInvoicePrePaymentAmount = 0
                    .EInvoicePrePaymentDate = Nothing
                    .EInvoicePrePaymentDateTime = Nothing
                    .EInvoicePrePaymentReferenceNumber = Nothing
                    .EInvoiceBillReferenceNumber = Nothing
                    ' No separate shipping recipient: billing is marked as the same as shipping,
                    ' and the recipient fields stay empty.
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
                    ' Submission, validation, lookup and cancel fields start empty, zero or unset,
                    ' with their IsError and IsRejected flags set to "N".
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
                    .EInvoiceGetSubmissionOutputDocumentTotalSales = Decimal.Zero
                    .EInvoiceGetSubmissionOutputDocumentTotalDiscount = Decimal.Zero
                    .EInvoiceGetSubmissionOutputDocumentNetAmount = Decimal.Zero
                    .EInvoiceGetSubmissionOutputDocumentTotal = Decimal.Zero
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
                    ' Process tracking starts at stamp 0 with no name, user, dates or log.
                    .EInvoiceProcessStamp = 0
                    .EInvoiceProcessName = String.Empty
                    .EInvoiceProcessBy = String.Empty
                    .EInvoiceProcessStartDate = Nothing
                    .EInvoiceProcessEndDate = Nothing
                    .EInvoiceProcessLog = String.Empty
                    .EInvoiceSEPSelfServiceUrl = String.Empty
                    ' A refund is matched to the cash sale named in RefundReceiptNo, and the
                    ' original validation UUID is read from the database. A sale imported in the
                    ' same run is only found once it has been saved, which depends on file and row
                    ' order.
                    If .AcEInvoiceDocumentTypeID.Equals("04") Then
                        ' The match type is the fixed text "Cash Sales", and the refund receipt
                        ' number serves as both the match document and the reference number.
                        Dim myMatchType = "Cash Sales"
                        Dim myMatchNo = .RefundReceiptNo
                        .EInvoiceMatchType = myMatchType
                        .EInvoiceMatchDocumentNo = myMatchNo
                        .EInvoiceMatchReferenceNumber = myMatchNo
                        .EInvoiceValidationUUID_Original = SmartIntegrationLib.GetAcCSM_EInvoiceValidationUUID(myMatchNo, myDBConnection) 'Must get from database for existing document creadited by user.
                    Else
                        ' A sale carries no match and no original validation UUID.
                        .EInvoiceMatchType = String.Empty
                        .EInvoiceMatchDocumentNo = String.Empty
                        .EInvoiceMatchReferenceNumber = String.Empty
                        .EInvoiceValidationUUID_Original = String.Empty
                    End If
                End With

                ' Line numbers restart at 1 for each header row and become both ItemNo and
                ' ItemDisplaySeq.
                Dim mySequence As Integer = 0
                ' Adds up each line's EInvoiceItemFeeChargeAmount. This method sets that amount to
                ' zero on every line it keeps, so the sum stays zero; it only feeds the refund fee
                ' total at the end.
                Dim myTotalGST_Item As Decimal = 0.0

                'Transaction Detail Processing
                For Each rowCSD As DataRow In paramCSD.Rows

                    ' Counted before the tax check, so a line that is left out still uses up a
                    ' number. Example: of three lines, if the second is left out, the saved lines
                    ' are ItemNo 1 and 3.
                    mySequence = mySequence + 1
                    Dim myAcStockID = rowCSD.Item("AcStockID").ToString
                    Dim myAcStockUOMID = rowCSD.Item("AcStockUOMID").ToString
                    Dim myItemNotes = rowCSD.Item("ItemNotes").ToString
                    Dim myQty As Decimal = 0.0
                    Dim myPrice As Decimal = 0.0
                    Dim myDiscount = rowCSD.Item("ItemDiscountAmount").ToString
                    Dim myDiscountDec As Decimal = 0
                    Dim myTotal = 0
                    ' Lines are not marked tax-inclusive; any tax is added on top, as the price
                    ' fields below show.
                    Dim myIsGSTInclusive = "N"
                    Dim myTaxAmount As Decimal = 0.0

                    ' An empty cell leaves 0; non-numeric text throws and ends DoCalculate with
                    ' that message.
                    If Not String.IsNullOrEmpty(rowCSD.Item("ItemQuantity").ToString) Then
                        ' Convert.ToDecimal takes a numeric cell as it is and parses text with the
                        ' current culture, so a decimal comma or point is read according to the
                        ' machine's regional settings.
                        myQty = Convert.ToDecimal(rowCSD.Item("ItemQuantity"))
                    End If

                    If Not String.IsNullOrEmpty(rowCSD.Item("ItemPrice").ToString) Then
                        ' Price follows the same rules as quantity: an empty cell means 0, and bad
                        ' text fails the document.
                        myPrice = Convert.ToDecimal(rowCSD.Item("ItemPrice"))
                    End If

                    If Not String.IsNullOrEmpty(rowCSD.Item("ItemDiscountAmount").ToString) Then
                        ' The discount is an amount, not a percent. It is also stored as text in
                        ' ItemDiscountType below.
                        myDiscountDec = Convert.ToDecimal(rowCSD.Item("ItemDiscountAmount"))
                    End If

                    ' Tax is read only when TaxType names an existing AcTax row. Otherwise
                    ' myTaxAmount stays 0, and an unparseable ItemTaxAmount also gives 0.
                    If rowCSD.Table.Columns.IndexOf("TaxType") >= 0 AndAlso rowCSD.Item("TaxType").ToString.Trim <> String.Empty Then
                        ' One query for each line with a non-blank TaxType; nothing is cached
                        ' across lines that share a tax.
                        Dim myDt As New DataTable
                        Dim myCommand As New SymeTra("SELECT 1 AS Result FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                        ' The trimmed TaxType is bound to the AcTaxID placeholder.
                        myCommand.SetParameter("AcTaxID", rowCSD.Item("TaxType").ToString.Trim, True)
                        Dim myScript = myCommand.GenerateScript(False)

                        ' Fill opens the closed field connection for the query and closes it again
                        ' afterwards.
                        Using oAdapterAcTax = New SqlDataAdapter(myScript, myConnection)
                            oAdapterAcTax.Fill(myDt)
                            Application.DoEvents()
                        End Using

                        ' A line whose TaxType is not found in AcTax is left out of the document
                        ' entirely, and mySequence has already counted it. The header totals then
                        ' exclude the line, so the payment check in DoSyncData usually skips the
                        ' document.
                        If myDt.Rows.Count = 0 Then
                            Continue For
                        Else
                            Dim myAcTaxID As String = rowCSD.Item("TaxType").ToString.Trim

                            ' An empty ItemTaxAmount leaves the tax at 0 without trying to parse
                            ' it.
                            If Not String.IsNullOrEmpty(rowCSD.Item("ItemTaxAmount").ToString) Then
                                If Not Decimal.TryParse(rowCSD.Item("ItemTaxAmount").ToString, myTaxAmount) Then
                                    ' TryParse already sets the out value to 0 when it fails; this
                                    ' assignment states the fallback explicitly.
                                    myTaxAmount = 0
                                End If
                            End If

                        End If

                    End If

                    ' One stock-master query for each line, by company, stock ID and UOM. Its rows
                    ' override sheet values in the loop below.
                    Dim myStockInfo As DataTable = SmartIntegrationLib.GetStockInfo(myAcCompanyID, myAcStockID, myAcStockUOMID, myDBConnection)

                    Dim myStockBarcode As String = String.Empty
                    ' The company sales account is the default, used when the stock master returns
                    ' no rows.
                    Dim myAccountNoItem As String = myCompanySetting.AccountNoSales 'default
                    Dim myAcEInvoiceItemClassificationID = rowCSD.Item("AcEInvoiceItemClassificationID").ToString 'MSIC Code
                    Dim myAcEInvoiceItemTaxTypeID = rowCSD.Item("AcEInvoiceItemTaxTypeID").ToString 'Tax Type Code

                    ' When the stock master returns rows, its barcode, sales account,
                    ' classification and tax type replace the sheet values, even when the master's
                    ' values are empty; with several rows the last one wins. With no rows the
                    ' sheet's classification and tax type stay, the barcode is empty, and the
                    ' company sales account is used.
                    For Each rowInfo As DataRow In myStockInfo.Rows
                        myStockBarcode = rowInfo.Item("StockBarcode").ToString
                        myAccountNoItem = rowInfo.Item("AccountNoSales").ToString
                        myAcEInvoiceItemClassificationID = rowInfo.Item("AcEInvoiceItemClassificationID").ToString
                        myAcEInvoiceItemTaxTypeID = rowInfo.Item("AcEInvoiceItemTaxTypeID").ToString
                    Next

                    Dim myAcCSDDetail As New AcCSD
                    With myAcCSDDetail
                        .DocumentNo = myAcCSM.DocumentNo
                        ' ItemNo and ItemDisplaySeq are the same running number within this
                        ' document.
                        .ItemNo = mySequence
                        ' RecNo is stored empty for imported lines.
                        .RecNo = String.Empty
                        .ItemDisplaySeq = mySequence
                        .AcCompanyID = myAcCompanyID

                        .AcStockID = myAcStockID
                        .AcStockUOMID = myAcStockUOMID
                        .StockBarcode = myStockBarcode

                        .ItemNotes = myItemNotes
                        .ItemQuantity = myQty
                        .ItemPrice = myPrice
                        ' ItemAmount is the gross amount before discount. Example: quantity 3 at
                        ' 4.50 gives 13.50.
                        .ItemAmount = myPrice * myQty
                        ' ItemDiscountType receives the discount amount in its text form, and only
                        ' the first of the three discount slots carries the amount.
                        .ItemDiscountType = myDiscountDec.ToString
                        .ItemDiscountAmount = myDiscountDec
                        .ItemDiscount1Amount = .ItemDiscountAmount
                        .ItemDiscount2Amount = Decimal.Zero
                        .ItemDiscount3Amount = Decimal.Zero
                        .ItemDiscount1Percent = Decimal.Zero
                        .ItemDiscount2Percent = Decimal.Zero
                        .ItemDiscount3Percent = Decimal.Zero
                        ' On a return line the discount shrinks the refunded amount instead of
                        ' adding to it. Example: qty 2 at 10.00 with discount 1.00 gives 20.00 -
                        ' 1.00 = 19.00. Qty -2 gives -20.00 + 1.00 = -19.00.
                        If .ItemQuantity < 0 Then
                            .ItemTotal = .ItemAmount + .ItemDiscountAmount
                        Else
                            .ItemTotal = .ItemAmount - .ItemDiscountAmount
                        End If

                        .ItemPromotionPrice = Decimal.Zero
                        .AcSalesmanID = myAcCSM.AcSalesmanID
                        .AcDiscountCode = String.Empty
                        .DiscountReason = String.Empty
                        .VoidReason = String.Empty
                        .CreateBy = myUser
                        .CreateDate = myLastEditDate
                        .EditBy = myUser
                        .EditDate = myLastEditDate
                        .Stamp = 0
                        ' The line's AcTaxID is left empty even when TaxType matched an AcTax row;
                        ' the tax appears only as amounts.
                        .AcTaxID = String.Empty

                        ' Lines are not matched to another document, even on a refund; the refund
                        ' link is kept on the header.
                        .MatchIsActive = "N"
                        .MatchType = String.Empty
                        .MatchDocumentNo = String.Empty
                        .MatchItemNo = 0


                        .ItemIsGSTInclusive = myIsGSTInclusive
                        .ItemIsCapitalGoods = "N"
                        .ItemGSTPercent = Decimal.Zero
                        ' ItemPriceInput keeps the sheet price without tax.
                        .ItemPriceInput = .ItemPrice
                        ' The sheet's line tax amount is added on top of price and total; it is
                        ' not derived from a rate, and ItemGSTPercent stays zero. Example: price
                        ' 10.00, qty 2, tax 1.20 gives ItemPriceWithGST 11.20 and ItemTotalWithGST
                        ' 21.20.
                        .ItemPriceWithGST = .ItemPrice + myTaxAmount
                        .ItemPriceWithoutGST = .ItemPrice
                        ' Discount with and without tax are the same amount, because no tax is
                        ' applied to the discount.
                        .ItemDiscountAmountWithGST = .ItemDiscountAmount
                        .ItemDiscountAmountWithoutGST = .ItemDiscountAmount
                        .ItemTotalWithGST = .ItemTotal + myTaxAmount
                        .ItemTotalWithoutGST = .ItemTotal
                        ' Both the GST amount and its local copy take the sheet tax amount
                        ' unchanged.
                        .ItemGSTAmount = myTaxAmount
                        .ItemLocalGSTAmount = myTaxAmount

                        ' An empty account from the stock master falls back to the company sales
                        ' account.
                        If myAccountNoItem = String.Empty Then
                            .AccountNoItem = myCompanySetting.AccountNoSales
                        Else
                            .AccountNoItem = myAccountNoItem
                        End If
                        ' The tax account comes from the company setting, not from the stock
                        ' master.
                        .AccountNoGST = myCompanySetting.AccountNoGSTOutputControl
                        .AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                        .AcAccountJobID = myCompanySetting.AcAccountJobID
                        .AcDocumentChannelID = Nothing
                        .AcSalesmanID02 = String.Empty
                        .SalesmanCommissionAmount = Decimal.Zero
                        .SalesmanCommissionAmount02 = Decimal.Zero
                        .AcTariffID = String.Empty
                        .ItemRemark3 = String.Empty

                        ' An empty classification from both sheet and stock master becomes "022".
                        ' IIf evaluates both branches and returns Object, which is assigned here
                        ' as the string.
                        .AcEInvoiceItemClassificationID = IIf(String.IsNullOrEmpty(myAcEInvoiceItemClassificationID), "022", myAcEInvoiceItemClassificationID)
                        ' Notes longer than 300 characters are cut, not rejected, so a long note
                        ' never fails the save.
                        If .ItemNotes.Length <= 300 Then
                            ' The e-invoice description uses the note as it is. ItemNotes itself
                            ' is saved in full whatever its length; only the e-invoice description
                            ' is shortened.
                            .EInvoiceItemDescription = .ItemNotes 'max 300 char.
                        Else
                            .EInvoiceItemDescription = .ItemNotes.Substring(0, 300)
                        End If
                        ' The e-invoice unit price excludes tax.
                        .EInvoiceItemUnitPrice = .ItemPriceWithoutGST
                        .AcEInvoiceItemTaxTypeID = IIf(String.IsNullOrEmpty(myAcEInvoiceItemTaxTypeID), "06", myAcEInvoiceItemTaxTypeID)
                        ' The rate is zero because ItemGSTPercent is zero; the tax is reported
                        ' only as an amount.
                        .EInvoiceItemTaxRate = .ItemGSTPercent
                        .EInvoiceItemTaxAmount = .ItemGSTAmount
                        .EInvoiceItemTaxExemptionDetails = String.Empty
                        .EInvoiceItemAmountExemptedFromTax = Decimal.Zero

                        ' Example for a sale: quantity 2 at 10.00 gives a sub total of 20.00
                        ' before discount.
                        .EInvoiceItemSubTotal = .ItemPriceWithoutGST * .ItemQuantity
                        ' The e-invoice total excluding tax is the line total after discount, for
                        ' example 19.00 for the line above with a 1.00 discount.
                        .EInvoiceItemTotalExcludingTax = .ItemTotalWithoutGST
                        .EInvoiceItemQuantity = .ItemQuantity

                        ' Longer UOM codes keep their first five characters, for example "PIECES"
                        ' becomes "PIECE".
                        If .AcStockUOMID.Length <= 5 Then
                            .EInvoiceItemMeasurement = .AcStockUOMID 'max 5 char. eg. UNIT
                        Else
                            .EInvoiceItemMeasurement = .AcStockUOMID.Substring(0, 5)
                        End If
                        .EInvoiceItemDiscountRate = Decimal.Zero
                        .EInvoiceItemDiscountAmount = .ItemDiscountAmount
                        .EInvoiceItemFeeChargeRate = Decimal.Zero
                        .EInvoiceItemFeeChargeAmount = Decimal.Zero
                        .EInvoiceItemProductTariffCode = String.Empty
                        .AcEInvoiceItemOriginCountryID = String.Empty
                        .AcINCardPointExemptID = String.Empty
                        ' Refund documents carry negative quantities, and this block turns the
                        ' e-invoice line figures positive. Example: qty -2, price 10.00, discount
                        ' 1.00, no tax gives ItemTotal -19.00, e-invoice sub total 20.00, total
                        ' excluding tax 19.00 and quantity 2. The e-invoice discount keeps the
                        ' sheet's sign.
                        If myAcCSM.AcEInvoiceDocumentTypeID.Equals("04") Then
                            ' Example: a refund line with tax -1.20 reports an e-invoice tax
                            ' amount of 1.20.
                            .EInvoiceItemTaxAmount = .ItemGSTAmount * -1
                            .EInvoiceItemSubTotal = (.ItemPriceWithoutGST * .ItemQuantity) * -1
                            .EInvoiceItemTotalExcludingTax = .ItemTotalWithoutGST * -1
                            .EInvoiceItemDiscountAmount = .ItemDiscountAmount
                            .EInvoiceItemAmountExemptedFromTax = 0
                            .EInvoiceItemQuantity = .ItemQuantity * -1
                        End If
                        myTotalGST_Item = myTotalGST_Item + .EInvoiceItemFeeChargeAmount
                    End With

                    ' Lines are added in sheet order; a line with an unknown TaxType is not added.
                    myAcCSD.Add(myAcCSDDetail)
                Next

                ' Reset so that payment numbering starts again at 1, separate from the line
                ' numbering just used.
                mySequence = 0
                For Each rowPayment As DataRow In paramCSMPayment.Rows
                    mySequence = mySequence + 1
                    Dim myAcPaymentCode = rowPayment.Item("AcPaymentCode").ToString
                    Dim myAmountPayment As Decimal = 0
                    Dim myCardNo As String = String.Empty
                    Dim myApprovalCode As String = String.Empty

                    ' paramCSMPayment holds only AcPaymentCode and Amount, so this column is not
                    ' found and CardNo stays empty; the same holds for ApprovalCode below.
                    If rowPayment.Table.Columns.IndexOf("CardNo") > -1 Then
                        myCardNo = rowPayment.Item("CardNo").ToString
                        If myCardNo.Length > 50 Then
                            ' Keeps the first 50 characters when the column is present.
                            myCardNo = myCardNo.Substring(0, 50) 'DB field limit.
                        End If
                    End If

                    If rowPayment.Table.Columns.IndexOf("ApprovalCode") > -1 Then
                        myApprovalCode = rowPayment.Item("ApprovalCode").ToString
                    End If

                    If Not String.IsNullOrEmpty(rowPayment.Item("Amount").ToString) Then
                        ' An empty Amount gives a 0 payment; bad text fails the document.
                        myAmountPayment = Convert.ToDecimal(rowPayment.Item("Amount"))
                    End If

                    Dim myAcCSMPaymentDetail As New AcCSMPayment
                    Dim myAcPayment As New AcPayment

                    ' A failed lookup throws, failing the whole document with the lookup's own
                    ' message. An unknown code returns a blank payment whose
                    ' empty type counts under AmountOther.
                    myAcPayment = GetAcPayment(myAcPaymentCode, myDBConnection)

                    With myAcCSMPaymentDetail
                        .DocumentNo = myAcCSM.DocumentNo
                        .ItemNo = mySequence
                        .AcPaymentCode = myAcPaymentCode
                        .PaymentType = myAcPayment.PaymentType 'payment type of the payment code
                        ' Stored with the sheet's sign. Example: a refund bill of -19.00 needs
                        ' payments summing to -19.00, and a positive 19.00 payment is reported as
                        ' a mismatch.
                        .Amount = myAmountPayment
                        .CardNo = myCardNo
                        .ApprovalCode = myApprovalCode
                        ' Bank charge, bank name and card name are stored empty.
                        .BankCharges = Decimal.Zero
                        .BankName = String.Empty
                        .CardName = String.Empty
                        ' Copied from the payment code so that the pre-payment calculation below
                        ' can pick out flagged payments.
                        .IsExcludeEInvoiceAmount = myAcPayment.IsExcludeEInvoiceAmount
                    End With
                    myAcCSMPayment.Add(myAcCSMPaymentDetail)
                Next

                With myAcCSM
                    ' Gross is after line discounts and before tax. Example: a line of 20.00 with
                    ' 1.00 discount and a line of 5.50 give AmountGross 24.50,
                    ' AmountItemAmountTotal 25.50 and AmountItemDiscountTotal 1.00.
                    .AmountGross = myAcCSD.Sum(Function(x) x.ItemTotal)
                    ' Sums over the built lines only, so a line left out affects none of these
                    ' totals.
                    .AmountItemDiscountTotal = myAcCSD.Sum(Function(x) x.ItemDiscountAmount)
                    .AmountItemAmountTotal = myAcCSD.Sum(Function(x) x.ItemAmount)
                    .AmountServiceCharge = myAmountServiceChargeDec 'Header level not item level
                    .AmountNet = myAcCSD.Sum(Function(x) x.ItemTotalWithGST) + myAmountServiceChargeDec 'this includes the sc amount whereas item total with gst does not include it.
                    .AmountCentBalance = myAmountCentBalanceDec
                    ' This is the same figure DoSyncData compares against the sum of all payments.
                    .AmountFinal = .AmountNet + myAmountCentBalanceDec
                    ' Each tax figure on the header is the plain sum of the line tax amounts; no
                    ' exclusive or local split is computed.
                    .AmountGST = myAcCSD.Sum(Function(x) x.ItemGSTAmount)
                    .AmountLocalGST = .AmountGST
                    .AmountGSTExclusive = .AmountGST
                    .AmountLocalGSTExclusive = .AmountGST
                    ' No tax is applied to the service charge, so the with-tax and without-tax
                    ' amounts both equal the service charge.
                    .AmountServiceChargeWithGSTAmount = .AmountServiceCharge
                    .AmountServiceChargeWithoutGSTAmount = .AmountServiceCharge

                    .AmountGSTTotal = .AmountGST

                    ' With no payment rows, the cash, card and other amounts are not assigned
                    ' here.
                    If myAcCSMPayment.Count > 0 Then
                        ' Buckets use exact, case-sensitive PaymentType matches. CHEQUE payments
                        ' land in none of the three buckets. Example: CASH 10, CARD 5, CHEQUE 3
                        ' and a 2.00 payment of another type give AmountCash 10, AmountCard 5 and
                        ' AmountOther 2, and the 3.00 cheque is not in any of them.
                        Dim myPaymentCash = myAcCSMPayment.Where(Function(p) p.PaymentType = "CASH").Sum(Function(p) p.Amount)
                        Dim myPaymentCard = myAcCSMPayment.Where(Function(p) p.PaymentType = "CARD").Sum(Function(p) p.Amount)
                        Dim myPaymentOther = myAcCSMPayment.Where(Function(p) p.PaymentType <> "CASH" AndAlso
                                                              p.PaymentType <> "CARD" AndAlso
                                                              p.PaymentType <> "CHEQUE").Sum(Function(p) p.Amount)
                        ' Sum over no matching payments returns 0, so a bucket with no payments is
                        ' stored as 0.
                        If Not IsDBNull(myPaymentCash) Then
                            .AmountCash = myPaymentCash
                        End If
                        If Not IsDBNull(myPaymentCard) Then
                            .AmountCard = myPaymentCard
                        End If
                        If Not IsDBNull(myPaymentOther) Then
                            .AmountOther = myPaymentOther
                        End If
                    End If

                    ' Per-tax-type figures are reset to zero; the document-level tax type stays
                    ' "06" as set earlier.
                    .EInvoiceDocumentTaxAmountPerTaxType = 0
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    .EInvoiceDocumentTaxExemptionDetails = String.Empty
                    .EInvoiceDocumentAmountExemptedFromTax = 0
                    ' AmountDiscount is not assigned in this method, so its current value is added
                    ' to the line discount total as it stands.
                    .EInvoiceTotalDiscountValue = .AmountItemDiscountTotal + .AmountDiscount
                    ' The fee charge total is zero for a sale; for a refund it is recomputed
                    ' below.
                    .EInvoiceTotalFeeChargeAmount = Decimal.Zero
                    ' The cent balance is reported as the e-invoice rounding amount, sign-flipped
                    ' for refunds below.
                    .EInvoiceRoundingAmount = .AmountCentBalance
                    .EInvoiceTotalTaxAmount = .AmountGSTTotal
                    ' For a sale, the e-invoice net amount is the item amount total before
                    ' discount; for a refund it is replaced below.
                    .EInvoiceTotalNetAmount = .AmountItemAmountTotal
                    .EInvoiceTotalExcludingTax = .AmountItemAmountTotal - .AmountDiscount
                    ' For a sale, the including-tax total is AmountNet, which contains the service
                    ' charge but not the cent balance.
                    .EInvoiceTotalIncludingTax = .AmountNet

                    Dim myTotalPayment As Decimal = 0
                    ' Only payments whose payment code has IsExcludeEInvoiceAmount = "Y" count
                    ' here; the name myTotalPayment does not mean all payments. Example:
                    ' AmountFinal 100.00 with CASH 70.00 (N) and a 30.00 payment flagged Y,
                    ' AmountOtherBalance 0, gives prepayment 30.00 and payable 70.00. Flagged
                    ' payments above AmountFinal give payable 0.
                    myTotalPayment = myAcCSMPayment.Where(Function(x) x.IsExcludeEInvoiceAmount = "Y").Sum(Function(x) x.Amount)
                    myTotalPayment = Convert.ToDecimal(myTotalPayment)
                    ' AmountOtherBalance is not assigned in this method; its current value is
                    ' subtracted as it stands.
                    .EInvoicePrePaymentAmount = myTotalPayment - .AmountOtherBalance

                    If Not .AcEInvoiceDocumentTypeID.Equals("04") Then
                        ' Applies to sales only; refunds compute the payable amount in the block
                        ' below.
                        If .AmountFinal >= myTotalPayment Then
                            .EInvoiceTotalPayableAmount = Convert.ToDecimal(.AmountFinal) - myTotalPayment
                        Else
                            .EInvoiceTotalPayableAmount = Decimal.Zero
                        End If
                    End If

                    ' For refunds every e-invoice header total is sign-flipped, and payable is
                    ' only set when AmountFinal is at or below the excluded-payment sum. Example:
                    ' AmountFinal -50.00 and flagged payments -20.00 give prepayment 20.00 and
                    ' payable 30.00. Flagged payments of -60.00 give payable 0.
                    If .AcEInvoiceDocumentTypeID.Equals("04") Then
                        ' Example: a refund with AmountNet -50.00 and tax -3.00 gives net and
                        ' excluding-tax amounts of 47.00.
                        .EInvoiceTotalNetAmount = (.AmountNet - .AmountGSTTotal) * -1
                        .EInvoiceTotalExcludingTax = (.AmountNet - .AmountGSTTotal) * -1
                        ' AmountFinal includes the cent balance, so a refund's including-tax total
                        ' includes it too, unlike the sale branch, which uses AmountNet.
                        .EInvoiceTotalIncludingTax = .AmountFinal * -1
                        ' The discount is reported as a positive value whatever the sign of the
                        ' line discounts.
                        .EInvoiceTotalDiscountValue = Math.Abs(.AmountItemDiscountTotal + .AmountDiscount)
                        .EInvoicePrePaymentAmount = (myTotalPayment - .AmountOtherBalance) * -1
                        If .AmountFinal <= myTotalPayment Then
                            .EInvoiceTotalPayableAmount = (.AmountFinal - myTotalPayment) * -1
                        Else
                            .EInvoiceTotalPayableAmount = Decimal.Zero
                        End If
                        ' myTotalGST_Item is zero here, so this is the additional fee amount
                        ' negated.
                        .EInvoiceTotalFeeChargeAmount = (.EInvoiceAdditionalFeeAmount + myTotalGST_Item) * -1
                        .EInvoiceTotalTaxAmount = .AmountGSTTotal * -1
                        .EInvoiceRoundingAmount = .AmountCentBalance * -1
                    End If

                End With

                ' Reassigned for every header row, so the caller receives the document from the
                ' last row.
                paramAcCSM = myAcCSM
                paramAcCSD = myAcCSD
                paramAcCSMPayment = myAcCSMPayment
            Next
            result = True
        Catch ex As Exception
            ' A date or amount that does not convert fails only the document. For any other
            ' exception the caller throws this message when the totals still match, which stops
            ' the run.
            FIsInputError = TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            ' paramError gets only the message text, without the exception type or stack.
            paramError = ex.Message
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Inserts one document as a header row, its line rows and its payment rows. Returns False with
    ''' the message on any failure, including failures after earlier tables were written.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCSM As AcCSM, ByRef paramMyAcCSD As List(Of AcCSD), ByRef paramMyAcCSMPayment As List(Of AcCSMPayment), ByRef paramError As String) As Boolean
        Dim result As Boolean = False
        Try
            ' The 1 = 2 condition returns no rows, only the table's columns. Every row added below
            ' is therefore in the Added state, and Update issues INSERT statements only.
            Dim mySQL_HEADER = "SELECT * FROM AcCSM WHERE 1 = 2"
            Dim mySQL_DETAIL = "SELECT * FROM AcCSD WHERE 1 = 2"
            Dim mySQL_PAYMENT = "SELECT * FROM AcCSMPayment WHERE 1 = 2"

            ' Its own connection, separate from the myConnection field, which this local name
            ' hides inside the block. The adapters open and close it around Fill; it is held open
            ' for the Update calls.
            Using myConnection = New SqlConnection(myDBConnection.DBConnectionString)
                ' Each adapter's SELECT gives its command builder the table layout, from which the
                ' builder derives the INSERT statement for that table.
                Dim myAdapterMaster As New SqlDataAdapter(mySQL_HEADER, myConnection)
                Dim mycmdBuilderMaster As New SqlCommandBuilder(myAdapterMaster)
                Dim myAdapterDetail As New SqlDataAdapter(mySQL_DETAIL, myConnection)
                Dim mycmdBuilderDetail As New SqlCommandBuilder(myAdapterDetail)
                Dim myAdapterPayment As New SqlDataAdapter(mySQL_PAYMENT, myConnection)
                Dim myBuilderPayment As New SqlCommandBuilder(myAdapterPayment)

                Dim myDtMaster = New DataTable("AcCSM")
                ' Fill only loads the column layout here, because the query returns no rows.
                myAdapterMaster.Fill(myDtMaster)

                Dim myDtDetail = New DataTable("AcCSD")
                myAdapterDetail.Fill(myDtDetail)

                Dim myDtPayment = New DataTable("AcCSMPayment")
                myAdapterPayment.Fill(myDtPayment)

                ' Any table column not assigned below stays DBNull in the new row and is inserted
                ' as NULL.
                Dim myNewMasterRow = myDtMaster.NewRow

                With myNewMasterRow
                    ' Header values are copied field by field. A name missing from the table
                    ' throws here and fails the save before anything is written.
                    .Item("DocumentNo") = paramMyAcCSM.DocumentNo
                    .Item("AcCompanyID") = paramMyAcCSM.AcCompanyID
                    .Item("AcLocationID") = paramMyAcCSM.AcLocationID
                    .Item("AcTerminalID") = paramMyAcCSM.AcTerminalID
                    .Item("AcCustomerID") = paramMyAcCSM.AcCustomerID
                    .Item("AcSalesmanID") = paramMyAcCSM.AcSalesmanID
                    ' DocumentDate and DocumentTime both hold the parsed date at midnight.
                    .Item("DocumentDate") = paramMyAcCSM.DocumentDate
                    .Item("DocumentTime") = paramMyAcCSM.DocumentTime
                    .Item("DocumentStatus") = paramMyAcCSM.DocumentStatus
                    .Item("AcPersonalID") = paramMyAcCSM.AcPersonalID
                    .Item("DocumentRemark") = paramMyAcCSM.DocumentRemark
                    .Item("TableNo") = paramMyAcCSM.TableNo
                    .Item("PaxCount") = paramMyAcCSM.PaxCount
                    ' The cash, card and other amounts come from DoCalculate's payment buckets.
                    ' AmountChange, AmountDiscount, AmountGovernmentTax and AmountBankCharge are
                    ' not assigned in DoCalculate and are saved as they stand on the object.
                    .Item("AmountCash") = paramMyAcCSM.AmountCash
                    .Item("AmountCard") = paramMyAcCSM.AmountCard
                    .Item("AmountOther") = paramMyAcCSM.AmountOther
                    .Item("AmountChange") = paramMyAcCSM.AmountChange
                    .Item("AmountGross") = paramMyAcCSM.AmountGross
                    .Item("AmountDiscount") = paramMyAcCSM.AmountDiscount
                    .Item("AmountGovernmentTax") = paramMyAcCSM.AmountGovernmentTax
                    .Item("AmountServiceCharge") = paramMyAcCSM.AmountServiceCharge
                    .Item("AmountBankCharge") = paramMyAcCSM.AmountBankCharge
                    ' The sheet's cent balance, parsed in DoCalculate, or 0 when it could not be
                    ' read.
                    .Item("AmountCentBalance") = paramMyAcCSM.AmountCentBalance
                    .Item("AmountNet") = paramMyAcCSM.AmountNet
                    .Item("AcDiscountCode") = paramMyAcCSM.AcDiscountCode
                    .Item("DiscountReason") = paramMyAcCSM.DiscountReason
                    ' Empty for a sale, including a sheet value of "0"; otherwise the first 20
                    ' characters of the sheet value.
                    .Item("RefundReceiptNo") = paramMyAcCSM.RefundReceiptNo
                    .Item("CreateBy") = paramMyAcCSM.CreateBy
                    .Item("CreateDate") = paramMyAcCSM.CreateDate
                    .Item("EditBy") = paramMyAcCSM.EditBy
                    .Item("EditDate") = paramMyAcCSM.EditDate
                    .Item("Stamp") = paramMyAcCSM.Stamp
                    ' AmountFinal is the bill total that DoSyncData compared with the payments.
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
                    ' IsGSTFullTaxInv, AcTaxIDServiceCharge, IsServiceChargeCompoundTax and
                    ' AmountServiceChargeGSTAmount are not assigned in DoCalculate and are saved
                    ' with the object's values.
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
                    ' The header's document channel fields are not assigned in DoCalculate either.
                    .Item("AcDocumentChannelID") = paramMyAcCSM.AcDocumentChannelID
                    .Item("AcDocumentChannelOrderID") = paramMyAcCSM.AcDocumentChannelOrderID
                    .Item("IsEnableSVT") = paramMyAcCSM.IsEnableSVT
                    .Item("IsEnableSLT") = paramMyAcCSM.IsEnableSLT
                    .Item("SSTExemptionCertNumber") = paramMyAcCSM.SSTExemptionCertNumber
                    .Item("AcShippingMethodID") = paramMyAcCSM.AcShippingMethodID
                    ' "Y" or "N", depending on whether the e-invoice effective date is reached on
                    ' DocumentDate.
                    .Item("IsEnableEInvoiceMYS") = paramMyAcCSM.IsEnableEInvoiceMYS
                    .Item("AcEInvoiceDocumentFlowID") = paramMyAcCSM.AcEInvoiceDocumentFlowID
                    .Item("AcEInvoiceDocumentStatusID") = paramMyAcCSM.AcEInvoiceDocumentStatusID
                    .Item("AcEInvoiceDocumentOverallStatusID") = paramMyAcCSM.AcEInvoiceDocumentOverallStatusID
                    ' Nullable dates without a value are written as DBNull so the column stores
                    ' NULL. Every nullable date below follows the same rule.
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
                    ' "01" for a sale, "04" for a refund.
                    .Item("AcEInvoiceDocumentTypeID") = paramMyAcCSM.AcEInvoiceDocumentTypeID
                    .Item("EInvoiceDocumentNumber") = paramMyAcCSM.EInvoiceDocumentNumber
                    ' For a refund, the original validation UUID read from the matched sale; empty
                    ' for a sale.
                    .Item("EInvoiceValidationUUID_Original") = paramMyAcCSM.EInvoiceValidationUUID_Original
                    .Item("EInvoiceCancelReason") = paramMyAcCSM.EInvoiceCancelReason
                    ' Written directly without a HasValue test; DoCalculate sets it
                    ' unconditionally.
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
                    ' Flagged payments less AmountOtherBalance, negated for a refund.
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
                    .Item("EInvoiceSubmissionRequestBy") = paramMyAcCSM.EInvoiceSubmissionRequestBy
                    .Item("EInvoiceSubmissionRequestBody") = paramMyAcCSM.EInvoiceSubmissionRequestBody
                    If Not paramMyAcCSM.EInvoiceSubmissionResponseDate.HasValue Then
                        .Item("EInvoiceSubmissionResponseDate") = DBNull.Value
                    Else
                        .Item("EInvoiceSubmissionResponseDate") = paramMyAcCSM.EInvoiceSubmissionResponseDate
                    End If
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
                    .Item("EInvoiceGetSubmissionRequestBy") = paramMyAcCSM.EInvoiceGetSubmissionRequestBy
                    .Item("EInvoiceGetSubmissionRequestBody") = paramMyAcCSM.EInvoiceGetSubmissionRequestBody
                    If Not paramMyAcCSM.EInvoiceGetSubmissionResponseDate.HasValue Then
                        .Item("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                    Else
                        .Item("EInvoiceGetSubmissionResponseDate") = paramMyAcCSM.EInvoiceGetSubmissionResponseDate
                    End If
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
                    .Item("EInvoiceCancelRequestBy") = paramMyAcCSM.EInvoiceCancelRequestBy
                    .Item("EInvoiceCancelRequestBody") = paramMyAcCSM.EInvoiceCancelRequestBody
                    If Not paramMyAcCSM.EInvoiceCancelResponseDate.HasValue Then
                        .Item("EInvoiceCancelResponseDate") = DBNull.Value
                    Else
                        .Item("EInvoiceCancelResponseDate") = paramMyAcCSM.EInvoiceCancelResponseDate
                    End If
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
                    ' The match fields carry the refund link built in DoCalculate and are empty
                    ' for a sale.
                    .Item("EInvoiceMatchReferenceNumber") = paramMyAcCSM.EInvoiceMatchReferenceNumber
                End With

                ' Rows.Add marks the row as Added, which is what makes Update insert it.
                myDtMaster.Rows.Add(myNewMasterRow)

                'insert ACSD
                For Each eachMyAcCSD In paramMyAcCSD

                    ' One new row for each built line, in the order DoCalculate added them.
                    Dim myNewDtailRow = myDtDetail.NewRow

                    With myNewDtailRow
                        .Item("DocumentNo") = eachMyAcCSD.DocumentNo
                        ' Running number from DoCalculate; a gap appears where a line was left out
                        ' for an unknown TaxType.
                        .Item("ItemNo") = eachMyAcCSD.ItemNo
                        .Item("RecNo") = eachMyAcCSD.RecNo
                        .Item("AcCompanyID") = eachMyAcCSD.AcCompanyID
                        .Item("AcStockID") = eachMyAcCSD.AcStockID
                        .Item("AcStockUOMID") = eachMyAcCSD.AcStockUOMID
                        .Item("StockBarcode") = eachMyAcCSD.StockBarcode
                        .Item("ItemNotes") = eachMyAcCSD.ItemNotes
                        ' ItemCost, IsTradeIn, ItemIsGSTExclusive, AcCSDID, PositionNo and the
                        ' AutoCoupon fields are not assigned in DoCalculate and are saved with the
                        ' AcCSD object's values.
                        .Item("ItemCost") = eachMyAcCSD.ItemCost
                        .Item("ItemQuantity") = eachMyAcCSD.ItemQuantity
                        .Item("ItemPrice") = eachMyAcCSD.ItemPrice
                        .Item("ItemAmount") = eachMyAcCSD.ItemAmount
                        .Item("ItemDiscount1Amount") = eachMyAcCSD.ItemDiscount1Amount
                        .Item("ItemDiscount2Amount") = eachMyAcCSD.ItemDiscount2Amount
                        .Item("ItemDiscount3Amount") = eachMyAcCSD.ItemDiscount3Amount
                        .Item("ItemDiscount1Percent") = eachMyAcCSD.ItemDiscount1Percent
                        .Item("ItemDiscount2Percent") = eachMyAcCSD.ItemDiscount2Percent
                        .Item("ItemDiscount3Percent") = eachMyAcCSD.ItemDiscount3Percent
                        ' The line total after discount, computed in DoCalculate rather than taken
                        ' from the sheet's ItemTotal.
                        .Item("ItemTotal") = eachMyAcCSD.ItemTotal
                        .Item("ItemPromotionPrice") = eachMyAcCSD.ItemPromotionPrice
                        .Item("AcSalesmanID") = eachMyAcCSD.AcSalesmanID
                        .Item("AcDiscountCode") = eachMyAcCSD.AcDiscountCode
                        .Item("DiscountReason") = eachMyAcCSD.DiscountReason
                        .Item("VoidReason") = eachMyAcCSD.VoidReason
                        .Item("CreateBy") = eachMyAcCSD.CreateBy
                        .Item("CreateDate") = eachMyAcCSD.CreateDate
                        .Item("EditBy") = eachMyAcCSD.EditBy
                        .Item("EditDate") = eachMyAcCSD.EditDate
                        .Item("Stamp") = eachMyAcCSD.Stamp
                        .Item("IsTradeIn") = eachMyAcCSD.IsTradeIn
                        .Item("AcTaxID") = eachMyAcCSD.AcTaxID
                        .Item("ItemIsGSTExclusive") = eachMyAcCSD.ItemIsGSTExclusive
                        .Item("ItemGSTPercent") = eachMyAcCSD.ItemGSTPercent
                        .Item("ItemPriceInput") = eachMyAcCSD.ItemPriceInput
                        .Item("ItemPriceWithGST") = eachMyAcCSD.ItemPriceWithGST
                        .Item("ItemPriceWithoutGST") = eachMyAcCSD.ItemPriceWithoutGST
                        ' Holds the discount amount as text.
                        .Item("ItemDiscountType") = eachMyAcCSD.ItemDiscountType
                        .Item("ItemDiscountAmount") = eachMyAcCSD.ItemDiscountAmount
                        .Item("ItemDiscountAmountWithGST") = eachMyAcCSD.ItemDiscountAmountWithGST
                        .Item("ItemDiscountAmountWithoutGST") = eachMyAcCSD.ItemDiscountAmountWithoutGST
                        ' The line total plus the sheet's tax amount.
                        .Item("ItemTotalWithGST") = eachMyAcCSD.ItemTotalWithGST
                        .Item("ItemGSTAmount") = eachMyAcCSD.ItemGSTAmount
                        .Item("ItemLocalGSTAmount") = eachMyAcCSD.ItemLocalGSTAmount
                        .Item("MatchIsActive") = eachMyAcCSD.MatchIsActive
                        .Item("MatchType") = eachMyAcCSD.MatchType
                        .Item("MatchDocumentNo") = eachMyAcCSD.MatchDocumentNo
                        .Item("MatchItemNo") = eachMyAcCSD.MatchItemNo
                        .Item("ItemDisplaySeq") = eachMyAcCSD.ItemDisplaySeq
                        .Item("ItemIsGSTInclusive") = eachMyAcCSD.ItemIsGSTInclusive
                        .Item("ItemIsCapitalGoods") = eachMyAcCSD.ItemIsCapitalGoods
                        .Item("ItemTotalWithoutGST") = eachMyAcCSD.ItemTotalWithoutGST
                        .Item("AccountNoItem") = eachMyAcCSD.AccountNoItem
                        .Item("AccountNoGST") = eachMyAcCSD.AccountNoGST
                        .Item("AcAccountDepartmentID") = eachMyAcCSD.AcAccountDepartmentID
                        .Item("AcAccountJobID") = eachMyAcCSD.AcAccountJobID
                        .Item("AcDocumentChannelID") = eachMyAcCSD.AcDocumentChannelID
                        .Item("AcSalesmanID02") = eachMyAcCSD.AcSalesmanID02
                        .Item("SalesmanCommissionAmount") = eachMyAcCSD.SalesmanCommissionAmount
                        .Item("SalesmanCommissionAmount02") = eachMyAcCSD.SalesmanCommissionAmount02
                        .Item("AcTariffID") = eachMyAcCSD.AcTariffID
                        .Item("ItemRemark3") = eachMyAcCSD.ItemRemark3
                        .Item("AcCSDID") = eachMyAcCSD.AcCSDID
                        .Item("PositionNo") = eachMyAcCSD.PositionNo
                        .Item("AutoCouponFixDiscAmt") = eachMyAcCSD.AutoCouponFixDiscAmt
                        .Item("AutoCoupon") = eachMyAcCSD.AutoCoupon
                        ' "022" when neither the stock master nor the sheet gave a classification.
                        .Item("AcEInvoiceItemClassificationID") = eachMyAcCSD.AcEInvoiceItemClassificationID
                        .Item("EInvoiceItemDescription") = eachMyAcCSD.EInvoiceItemDescription
                        .Item("EInvoiceItemUnitPrice") = eachMyAcCSD.EInvoiceItemUnitPrice
                        .Item("AcEInvoiceItemTaxTypeID") = eachMyAcCSD.AcEInvoiceItemTaxTypeID
                        .Item("EInvoiceItemTaxRate") = eachMyAcCSD.EInvoiceItemTaxRate
                        .Item("EInvoiceItemTaxAmount") = eachMyAcCSD.EInvoiceItemTaxAmount
                        .Item("EInvoiceItemTaxExemptionDetails") = eachMyAcCSD.EInvoiceItemTaxExemptionDetails
                        .Item("EInvoiceItemAmountExemptedFromTax") = eachMyAcCSD.EInvoiceItemAmountExemptedFromTax
                        ' Positive for a refund after the sign flip in DoCalculate.
                        .Item("EInvoiceItemSubTotal") = eachMyAcCSD.EInvoiceItemSubTotal
                        .Item("EInvoiceItemTotalExcludingTax") = eachMyAcCSD.EInvoiceItemTotalExcludingTax
                        .Item("EInvoiceItemQuantity") = eachMyAcCSD.EInvoiceItemQuantity
                        .Item("EInvoiceItemMeasurement") = eachMyAcCSD.EInvoiceItemMeasurement
                        .Item("EInvoiceItemDiscountRate") = eachMyAcCSD.EInvoiceItemDiscountRate
                        .Item("EInvoiceItemDiscountAmount") = eachMyAcCSD.EInvoiceItemDiscountAmount
                        .Item("EInvoiceItemFeeChargeRate") = eachMyAcCSD.EInvoiceItemFeeChargeRate
                        .Item("EInvoiceItemFeeChargeAmount") = eachMyAcCSD.EInvoiceItemFeeChargeAmount
                        .Item("EInvoiceItemProductTariffCode") = eachMyAcCSD.EInvoiceItemProductTariffCode
                        .Item("AcEInvoiceItemOriginCountryID") = eachMyAcCSD.AcEInvoiceItemOriginCountryID
                        .Item("AcINCardPointExemptID") = eachMyAcCSD.AcINCardPointExemptID
                    End With

                    myDtDetail.Rows.Add(myNewDtailRow)
                Next

                'insert ACSMPayment
                For Each eachMyAcCSMPayment In paramMyAcCSMPayment

                    ' One row for each payment, in sheet order, numbered from 1.
                    Dim myNewPaymentRow = myDtPayment.NewRow

                    With myNewPaymentRow
                        .Item("DocumentNo") = eachMyAcCSMPayment.DocumentNo
                        .Item("ItemNo") = eachMyAcCSMPayment.ItemNo
                        .Item("AcPaymentCode") = eachMyAcCSMPayment.AcPaymentCode
                        .Item("Amount") = eachMyAcCSMPayment.Amount
                        .Item("CardNo") = eachMyAcCSMPayment.CardNo
                        .Item("ApprovalCode") = eachMyAcCSMPayment.ApprovalCode
                        .Item("BankCharges") = eachMyAcCSMPayment.BankCharges
                        .Item("BankName") = eachMyAcCSMPayment.BankName
                        .Item("CardName") = eachMyAcCSMPayment.CardName
                        ' EwalletPaymentType and AcCSMPaymentID are not assigned in DoCalculate
                        ' and are saved with the object's values.
                        .Item("EwalletPaymentType") = eachMyAcCSMPayment.EwalletPaymentType
                        .Item("AcCSMPaymentID") = eachMyAcCSMPayment.AcCSMPaymentID
                    End With

                    myDtPayment.Rows.Add(myNewPaymentRow)
                Next

                ' Header rows are written first, then lines, then payments. One transaction spans
                ' the three, so a failure in any of them keeps none.
                myAdapterMaster.InsertCommand = mycmdBuilderMaster.GetInsertCommand()
                myAdapterDetail.InsertCommand = mycmdBuilderDetail.GetInsertCommand()
                myAdapterPayment.InsertCommand = myBuilderPayment.GetInsertCommand()
                myConnection.Open()
                ' If an Update or the Commit throws, leaving this block disposes the uncommitted
                ' transaction, which rolls back the inserts already sent.
                Using myTrans = myConnection.BeginTransaction()
                    ' Each insert command is given the transaction explicitly, because a command
                    ' run on a connection with a pending local transaction must be enlisted in it.
                    myAdapterMaster.InsertCommand.Transaction = myTrans
                    myAdapterDetail.InsertCommand.Transaction = myTrans
                    myAdapterPayment.InsertCommand.Transaction = myTrans
                    ' If the header insert fails, the line and payment inserts are not attempted.
                    myAdapterMaster.Update(myDtMaster)
                    myAdapterDetail.Update(myDtDetail)
                    myAdapterPayment.Update(myDtPayment)
                    myTrans.Commit()
                End Using


            End Using

            ' Set only after the commit, so True means all three tables were written.
            result = True
        Catch ex As Exception
            paramError = ex.Message
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Runs the posting procedure for one saved document and returns False with the message if it
    ''' throws.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcCSM As AcCSM, ByRef paramError As String) As Boolean
        Dim result As Boolean = False
        Try

            ' A separate connection from the save, so posting runs outside the save's transaction.
            Using myConnection = New SqlConnection(myDBConnection.DBConnectionString)

                ' Opened after the save has finished, so the procedure reads the rows written by
                ' the three Update calls.
                myConnection.Open()

                ' The procedure receives only the document number, so everything else it needs
                ' must come from the saved rows.
                Dim myCmdPosting As New SqlCommand("EXEC pfPostCusCashSales @DocumentNo", myConnection)
                myCmdPosting.CommandType = CommandType.Text
                ' Up to 600 seconds (10 minutes) before the command times out and the run stops
                ' through the throw in DoSyncData.
                myCmdPosting.CommandTimeout = 600
                ' Binds the header's DocumentNo as saved; AddWithValue takes the parameter type
                ' from the String value.
                myCmdPosting.Parameters.AddWithValue("DocumentNo", paramMyAcCSM.DocumentNo)
                ' Nothing is read back from the procedure. Success means only that the call did
                ' not throw.
                myCmdPosting.ExecuteNonQuery()

                myConnection.Close()

            End Using
            result = True
        Catch ex As Exception
            paramError = ex.Message
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Header-sheet column names, filled by DoInit_ExpectedColumnList and checked against table 0.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' Line-sheet column names, checked against table 1.
    ''' </summary>
    Private FExpectedColumnList_AcCSD As New List(Of String)
    ''' <summary>
    ''' Payment-sheet column names, checked against table 2.
    ''' </summary>
    Private FExpectedColumnList_Payment As New List(Of String)

    ''' <summary>
    ''' Builds the column names each of the three sheets must have; IsValidExcelColumns checks them
    ''' before any data is read.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        ' All fourteen buyer columns must exist. Eight of them are copied along but never read
        ' into the document, so an empty cell in those is enough.
        With FExpectedColumnList
            'Bridador - CSM
            .Add("DocumentNo")
            .Add("AcLocationID")
            .Add("AcTerminalID")
            .Add("AcCustomerID")
            .Add("DocumentDate")
            .Add("AcPersonalID")
            .Add("AmountCentBalance")
            .Add("AmountServiceCharge")
            .Add("DocumentRemark")
            .Add("RefundReceiptNo")

            .Add("EInvoiceRegName_Buyer")
            .Add("EInvoiceRegTIN_Buyer")
            .Add("EInvoiceRegNumber_Buyer")
            .Add("EInvoiceBuyerRegType")
            .Add("EInvoiceRegSSTNumber_Buyer")
            .Add("EInvoiceRegEmail_Buyer")
            .Add("EInvoiceRegContactNumber_Buyer")
            .Add("EInvoiceAddressLine0_Buyer")
            .Add("EInvoiceAddressLine1_Buyer")
            .Add("EInvoiceAddressLine2_Buyer")
            .Add("EInvoiceAddressPostalZone_Buyer")
            .Add("EInvoiceAddressCityName_Buyer")
            .Add("AcEInvoiceAddressStateID_Buyer")
            .Add("AcEInvoiceAddressCountryID_Buyer")

        End With

        ' DoCalculate also reads DocumentNo, AcStockID and AcStockUOMID from the line sheet, and
        ' the row filter needs DocumentNo. These are not listed here, so a file without them
        ' passes this check and stops the run with an exception when a document is built.
        ' ItemTotal is required but the line total is recomputed from price, quantity and
        ' discount.
        With FExpectedColumnList_AcCSD
            .Add("ItemNotes")
            .Add("ItemQuantity")
            .Add("ItemPrice")
            .Add("ItemDiscountAmount")
            .Add("ItemTotal")
            .Add("TaxType")
            .Add("ItemTaxAmount")
            .Add("AcEInvoiceItemClassificationID")
            .Add("AcEInvoiceItemTaxTypeID")
        End With

        ' ItemNo must be present, yet payment lines are numbered by their position within the
        ' document. CardNo and ApprovalCode are optional.
        With FExpectedColumnList_Payment
            .Add("DocumentNo")
            .Add("ItemNo")
            .Add("AcPaymentCode")
            .Add("Amount")
        End With

    End Sub

    ''' <summary>
    ''' Returns True only when every expected column is present on its sheet: header at table 0,
    ''' lines at table 1, payments at table 2. A dataset with fewer tables, or none, throws inside
    ''' the loops. The catch then returns False with only the columns found missing so far in
    ''' paramColumnsNotFound.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean

        Dim Result As Boolean = False
        Try
            ' Counts missing columns across all three sheets, so a single call reports every
            ' missing name instead of stopping at the first.
            Dim myColumnCount = 0

            'CSM
            For Each myColumnName In FExpectedColumnList
                ' IndexOf returns -1 for a column that is not in the table.
                If dsExcelImported.Tables(0).Columns.IndexOf(myColumnName) < 0 Then
                    myColumnCount += 1
                    paramColumnsNotFound.Add(myColumnName)
                End If
            Next

            'CSD
            For Each myColumnName In FExpectedColumnList_AcCSD
                If dsExcelImported.Tables(1).Columns.IndexOf(myColumnName) < 0 Then
                    myColumnCount += 1
                    paramColumnsNotFound.Add(myColumnName)
                End If
            Next

            'Payment
            For Each myColumnName In FExpectedColumnList_Payment
                If dsExcelImported.Tables(2).Columns.IndexOf(myColumnName) < 0 Then
                    myColumnCount += 1
                    paramColumnsNotFound.Add(myColumnName)
                End If
            Next

            ' True only when no column was missing on any sheet.
            If myColumnCount = 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' Reached when a table index is out of range. The names gathered before the throw stay
            ' in paramColumnsNotFound.
            Result = False
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns the PaymentType of the last matching AcPayment row. It returns an empty string when
    ''' no row matches, or when opening, querying or converting throws, because the catch replaces
    ''' the failure with an empty result.
    ''' </summary>
    Private Function GetPaymentType(paramAcPaymentCode As String, paramAcDbConnection As AcDBConnection) As String
        Dim result As String = String.Empty
        Using cn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                ' Opened inside the Try, so a failed open also yields the empty result.
                cn.Open()
                Dim myCmd As New SymeTra("SELECT PaymentType FROM AcPayment WHERE AcPaymentCode = @AcPaymentCode#s")
                myCmd.SetParameter("AcPaymentCode", paramAcPaymentCode, True)

                Dim dt = myCmd.ExecuteDataTable(cn)
                For Each row As DataRow In dt.Rows
                    ' row.Item returns Object. A NULL PaymentType arrives as DBNull, which fails
                    ' the conversion to String and ends in the empty result.
                    result = row.Item("PaymentType")
                Next
                cn.Close()
            Catch ex As Exception
                result = String.Empty
            End Try
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns a blank AcPayment when no row matches and passes on the exception when the query throws. With
    ''' several rows the last one wins.
    ''' </summary>
    Private Function GetAcPayment(paramAcPaymentCode As String, paramAcDbConnection As AcDBConnection) As AcPayment
        ' Starts blank, so for an unmatched code the returned AcPayment keeps its default field
        ' values.
        Dim result = New AcPayment

        ' Opened for each call. DoCalculate calls this once per payment row, so a document with
        ' five payments opens five connections here.
        Using cn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                cn.Open()
                ' IsExcludeEInvoiceAmount is read as text, and DoCalculate compares it with "Y".
                Dim myCmd As New SymeTra("SELECT AcPaymentCode, AcPaymentDesc, PaymentType, IsExcludeEInvoiceAmount FROM AcPayment WHERE AcPaymentCode = @AcPaymentCode#s")
                myCmd.SetParameter("AcPaymentCode", paramAcPaymentCode, True)

                Dim dt = myCmd.ExecuteDataTable(cn)
                For Each row As DataRow In dt.Rows
                    ' ToString turns NULL columns into empty strings, so a NULL PaymentType falls
                    ' into AmountOther.
                    result.AcPaymentCode = row.Item("AcPaymentCode").ToString
                    result.AcPaymentDesc = row.Item("AcPaymentDesc").ToString
                    result.PaymentType = row.Item("PaymentType").ToString
                    result.IsExcludeEInvoiceAmount = row.Item("IsExcludeEInvoiceAmount").ToString
                Next
                cn.Close()
            Catch ex As Exception
                ' Rethrows with the original stack; the Using still disposes the connection on the
                ' way out.
                Throw
            End Try
        End Using
        Return result
    End Function
End Class
