Imports System.Text
Imports SmartEInvoiceRestClient

''' <summary>
''' Integration task that imports cash-sale customer invoices from Excel files in ImportPath. Each
''' file may hold several invoices keyed by AcCusInvoiceMID, one row per line. Each new invoice is
''' validated, saved and posted. Each file then moves to the Error subfolder or the Processed
''' subfolder.
''' </summary>
Public Class SmartIntegrationTaskRun_MELDARIA_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Replaced at the start of each DoSyncData run with a connection built from the configured
    ''' connection string. The company settings, the CASH customer load and every tax-rate query in
    ''' DoCalculate go through it. Saving and posting open connections of their own instead.
    ''' </summary>
    Dim myConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Filled by DoInit_ExpectedColumnList at the start of each run and read by
    ''' IsValidExcelColumns.
    ''' </summary>
    Dim FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' isHasError and ErrorMsg carry a validation rejection out of DoCalculate. DoSyncData logs
    ''' them and clears them.
    ''' </summary>
    Dim isHasError As Boolean = False
    Dim ErrorMsg As String = ""
    ''' <summary>
    ''' isMoveToError marks the current file for the Error folder and is cleared after the move.
    ''' </summary>
    Dim isMoveToError As Boolean = False

    ''' <summary>
    ''' Adds nothing to the base run and passes the trigger method straight through. The import work
    ''' itself lives in the DoSyncData override below.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' Only the task identifier is set here. The connection, the expected column list and the
    ''' shared flags are all prepared per run inside DoSyncData, not in the constructor.
    ''' </summary>
    Public Sub New()
        AcIntegrationTaskMID = IntegrationTaskEnum.MELDARIA_IMPORT_CUS_INVOICE
    End Sub

    ''' <summary>
    ''' Processes every matching file in the import folder. Per document ID, the outcome is: skipped
    ''' if it already exists; skipped as a duplicate; rejected by validation, which sends the file
    ''' to Error; or saved and posted. An exception from calculation, save or posting ends the whole
    ''' run with status Failed.
    ''' </summary>
    Protected Overrides Sub DoSyncData()

        MyBase.DoSyncData()
        ' These fields are shared with DoCalculate. Resetting them per run keeps a previous run's
        ' rejection from carrying over.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False
        Dim currentDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim _processCount As Integer = 0
        Dim ErrorMessage As String = String.Empty
        'Custom Coding

        'Inset Expected Column List
        Call DoInit_ExpectedColumnList()

        ' DoCalculate uses this connection for the customer and tax lookups, so it has to be
        ' assigned before any document is calculated.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        ' Company settings are read once per run and handed to every DoCalculate call. The
        ' location, account numbers, currency and supplier e-invoice details therefore come from
        ' the same object for every document imported in the run, across all files.
        Dim mySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' DoCalculate reads only EInvoiceVersion from this client.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)


        ' Everything from here to the end of the file loop sits under one handler. Any exception,
        ' including the ones thrown on purpose after a failed calculation, save or posting, jumps
        ' to the catch at the end and skips the remaining files and the current file's move.
        Try
            ' This flag spans the whole run and decides the final status.
            Dim isError As Boolean = False

            Dim myProcessLib As New SmartIntegrationManager(myDBConnection.DBConnectionString)
            Dim itemCount As Integer = 0
            Dim processedCount As Integer = 0

            ' Read once into a local, so the scanned folder, the Error folder and the Processed
            ' folder all derive from the same value for the whole run.
            Dim ImportPath As String = Me.ImportPath
            ' Used as the Directory.GetFiles search pattern, so its wildcards follow that method's
            ' matching rules. A folder with no matching file gives an empty array, the loop does
            ' nothing and the run ends as Success. A missing import folder makes GetFiles throw,
            ' and the outer handler ends the run as Failed.
            Dim ImportFileMask As String = FileFormatFileName
            ' Error and Processed sit inside the import folder. GetFiles uses TopDirectoryOnly, so
            ' moved files are not picked up again.
            Dim ErrorPath As String = System.IO.Path.Combine(ImportPath, "Error")
            Dim ProcessedPath As String = System.IO.Path.Combine(ImportPath, "Processed")

            'Get files in sorted order
            Dim myFiles As String() = System.IO.Directory.GetFiles(ImportPath, ImportFileMask, IO.SearchOption.TopDirectoryOnly)
            ' Files are handled in sorted path order.
            Array.Sort(myFiles)
            ' processedCount is the number of files found. It serves as the progress maximum and
            ' as the denominator in the progress text.
            processedCount = myFiles.Length
            ' The bar counts files, not documents. It advances once per file at the start of that
            ' file's iteration, so it reaches its maximum while the last file is still being
            ' processed.
            pbarMaster.Properties.Maximum = processedCount
            ' Reset so the position of a previous run does not carry into this run's count.
            pbarMaster.Position = 0

            ' Each pass handles exactly one file: the column check, then every document ID in it,
            ' then one move to Error or Processed. The column-check failure leaves early through
            ' Continue For after its own move.
            For Each item As String In myFiles

                '----------------------------------------------------------------------
                ' Process the file here
                '----------------------------------------------------------------------
                SyncStatus = SyncStatusEnum.Success
                ' Set only in the duplicate-date branch below. It does not choose between Error
                ' and Processed. It only decides whether the original is deleted after its copy
                ' lands in Processed.
                Dim isFileError As Boolean = False
                ' itemCount and processedCount give the 1-based position shown in the progress
                ' text. For example, the third of twelve files shows [3/12 files].
                itemCount += 1
                _processCount += 1

                ' The n0 format adds group separators under the current culture. A count of 1200
                ' files therefore shows as 1,200 under a typical English culture.
                lblProgress.Text = $"Processing file: {item} [{itemCount.ToString("n0")}/{processedCount.ToString("n0")} files]"
                ' Every progress label is also written to the task log, so the log reads as a
                ' trace of file and document order.
                Call DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' DoEvents runs queued UI messages so the labels and progress bar repaint during
                ' the long loop. The same call follows later log lines for the same reason.
                Application.DoEvents()

                ' Holds the missing-column report for this file only and is rebuilt for each file.
                ' SyncErrorLog gets the same text and accumulates it across all files of the run.
                Dim sbLogDetailError As New System.Text.StringBuilder

                'Import excel to Dataset
                Dim myExcelLib As New SmartExcelLib
                ' After this call the sheet is read through DatasetForProcessing as a DataSet.
                ' Every later step for this file works on that DataSet. Each file gets its own
                ' library instance, so nothing parsed from one file reaches the next.
                myExcelLib.DoImportFile(item, True)

                Dim dsExcelImported As DataSet = myExcelLib.DatasetForProcessing
                Dim isValidColumnImported As Boolean
                ' Starts empty for each file. IsValidExcelColumns fills it in the order of
                ' FExpectedColumnList, so the report lists missing names in that order.
                Dim columnNotFound As New List(Of String)
                ' Only the first table is checked, and every column in FExpectedColumnList must be
                ' present.
                isValidColumnImported = IsValidExcelColumns(dsExcelImported, columnNotFound)

                ' On this path no document of the file is created at all. A validation rejection
                ' later is different: other documents in the same file may still be saved and
                ' posted.
                If Not isValidColumnImported Then

                    sbLogDetailError.AppendLine()
                    ' The file path and the heading go into both logs, so the task log and the
                    ' run's error log read the same. The missing column names follow, one per
                    ' line.
                    sbLogDetailError.AppendLine($"Invalid File Format: {item}{vbCrLf}Columns must exists for:")

                    ' An empty line comes first in SyncErrorLog, so the reports of several failing
                    ' files in one run stay visually apart.
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine($"Invalid File Format: {item}{vbCrLf}Columns must exists for:")

                    ' For a sheet lacking TaxType and ItemRemark3, the report ends with those two
                    ' names on separate lines, in the order the expected list declares them.
                    For Each itemColumn In columnNotFound
                        sbLogDetailError.AppendLine($"{itemColumn}")
                        SyncErrorLog.AppendLine($"{itemColumn}")
                    Next

                    ' A file missing any expected column is logged to both logs and moved to Error
                    ' without any of its rows being read.
                    Call DoAddLog(sbLogDetailError.ToString)

                    'Move the file to Error folder
                    If Not System.IO.Directory.Exists(ErrorPath) Then
                        ' The Error folder is created on first need, so a run with no failing
                        ' files creates no Error folder.
                        System.IO.Directory.CreateDirectory(ErrorPath)
                    End If
                    Try
                        ' Copy with overwrite, then delete, so an earlier file of the same name in
                        ' Error is replaced. If the delete fails, the file stays in both places
                        ' and is read again on the next run; the failure is only recorded in
                        ' SyncErrorLog.
                        System.IO.File.Copy(item, System.IO.Path.Combine(ErrorPath, System.IO.Path.GetFileName(item)), True)
                        System.IO.File.Delete(item)
                    Catch ex As Exception
                        ' When the copy itself fails, the file stays only in the import folder.
                        ' The next run reads it again and rejects it for the same missing columns.
                        SyncErrorLog.AppendLine($"Failed to move file to {ErrorPath}. {ex.Message}")

                    End Try

                    'Skip to next file
                    isError = True
                    ' Continue For also skips the Error-or-Processed decision at the bottom of the
                    ' loop, so the file is moved only once. isMoveToError is not set on this path
                    ' and stays False for the next file.
                    Continue For

                End If

                ' Rows are taken from the first table only, the same table the column check
                ' inspected. Any further tables in the data set are ignored.
                Dim dr As IEnumerable(Of DataRow) = dsExcelImported.Tables(0).Rows.Cast(Of DataRow)
                ' Distinct keeps first-appearance order, so documents are created in the order
                ' their IDs first occur in the sheet. A blank ID cell becomes Nothing, and all
                ' such rows form a single entry. If the Excel library types this column as a
                ' number, Field(Of String) throws InvalidCastException and the run stops.
                Dim lDocumentID As List(Of String) = dr.Select(Function(row) row.Field(Of String)("AcCusInvoiceMID")).Distinct.ToList

                ' iProcess and iCount drive the per-document progress text. For example, the
                ' second of five IDs in a file shows [2/5 documents].
                Dim iProcess = 0
                Dim iCount = lDocumentID.Count
                ' Each distinct ID is handled on its own: the existence check, then the
                ' duplicate-date check, then calculate, save and post. A validation rejection of
                ' one ID does not stop the others in the same file.
                For Each myID In lDocumentID
                    iProcess += 1
                    lblProgress.Text = $"Processing document: {myID} [{iProcess.ToString("n0")}/{iCount.ToString("n0")} documents]"
                    Call DoAddLog(lblProgress.Text)
                    Application.DoEvents()
                    ' Documents whose ID already exists are skipped, so reprocessing a file
                    ' creates only the missing ones.
                    If Not SmartIntegrationLib.IsExists_AcCusInvoiceMID(myID, myDBConnection) Then
                        Call DoAddLog($"Creating New Document: {myID}")
                        Application.DoEvents()


                        ' Filter the DataTable
                        ' Sample excel only one row, can take first
                        ' If there’s more than one row, filter the row need to use
                        Dim dv As New DataView(dsExcelImported.Tables(0))

                        ' The same generated filter is reused for the detail view below, so the
                        ' header and the lines select the same rows.
                        Dim scriptFormatter As New SymeTra("[AcCusInvoiceMID] = @DocumentNumber#s")
                        ' The current document ID fills the DocumentNumber placeholder of the
                        ' filter template, so the generated filter selects the rows carrying this
                        ' ID.
                        scriptFormatter.SetParameter("DocumentNumber", myID, True)
                        ' After this, the view exposes only the rows of the current document.
                        ' ToTable then copies just the named header columns from those rows.
                        dv.RowFilter = scriptFormatter.GenerateScript(False)

                        ' Create a new DataTable with the filtered data
                        Dim tblMasterFromExcel As DataTable = dv.ToTable(False, "AcCusInvoiceMID", "DocumentDate", "TaxType", "AcEInvoiceItemClassificationID", "AcEInvoiceItemTaxTypeID", "EInvoiceRegName_Buyer", "EInvoiceRegTIN_Buyer", "EInvoiceRegNumber_Buyer", "EInvoiceBuyerRegType", "EInvoiceRegSSTNumber_Buyer", "EInvoiceRegEmail_Buyer", "EInvoiceAddressLine0_Buyer", "EInvoiceAddressLine1_Buyer", "EInvoiceAddressLine2_Buyer", "EInvoiceAddressPostalZone_Buyer", "EInvoiceAddressCityName_Buyer", "AcEInvoiceAddressStateID_Buyer", "AcEInvoiceAddressCountryID_Buyer", "EInvoiceRegContactNumber_Buyer", "DocumentRemark", "RefDocumentNo")

                        ' Rows are grouped on ID and DocumentDate, and one row is kept per
                        ' group. More than one group means the same ID appears with a different
                        ' date, and the document is then treated as a duplicate below. Rows that
                        ' differ only in tax code, buyer, remark or reference fields collapse into
                        ' the first row, so the first row's buyer data is what gets saved.
                        Dim groupedD = tblMasterFromExcel.AsEnumerable().GroupBy(Function(row) New With {Key .AcCusInvoiceMID = row("AcCusInvoiceMID"), Key .DocumentDate = row("DocumentDate")}) _
                        .Select(Function(grp) grp.First())

                        ' CopyToDataTable rebuilds a table with the projected columns from the
                        ' kept rows. It throws InvalidOperationException if the filter matched no
                        ' row, and the outer handler then ends the run.
                        tblMasterFromExcel = groupedD.CopyToDataTable()

                        ' A single ID with a single date leaves one row. For example, three lines
                        ' of one invoice that share a date collapse to one header row and pass.
                        ' The same ID on two dates leaves two rows and is skipped.
                        If tblMasterFromExcel.Rows.Count > 1 Then
                            DoAddLog("----------------------------------------------------------------------------------------------------")
                            ' The duplicate message goes only to the task log, not to
                            ' SyncErrorLog. The run's error log therefore does not name this ID,
                            ' even though the run ends Failed.
                            DoAddLog($"Record skipped due to Duplicate AcCusInvoiceMID within the Excel: {myID}")
                            DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                            Application.DoEvents()
                            ' isError is never reset inside the file loop, so the run ends with
                            ' status Failed. isFileError leaves this file in the import folder
                            ' after its copy to Processed.
                            isError = True
                            isFileError = True
                        Else

                            ' The count check above lets only one row reach this loop, so each
                            ' pass handles one whole document.
                            For Each drMaster As DataRow In tblMasterFromExcel.Rows

                                ' These reads feed only the log lines below. DoCalculate reads the
                                ' same cells again from the same row and repeats the fixed CASH,
                                ' NA and CASH values itself.
                                Dim documentDate As String = drMaster("DocumentDate").ToString()
                                Dim CustomerID As String = "CASH"

                                Dim SalemanID As String = "NA"
                                Dim payment As String = "CASH"
                                Dim Reference As String = drMaster("RefDocumentNo").ToString()
                                Dim Remark As String = drMaster("DocumentRemark").ToString()

                                ' The header values are logged before any validation. A document
                                ' that DoCalculate later rejects still shows them in the log,
                                ' which helps trace the rejected row.
                                DoAddLog($"Document Date: {documentDate}")
                                DoAddLog($"Customer ID : {CustomerID}")
                                DoAddLog($"Salesman ID : {SalemanID}")
                                DoAddLog($"AcTerm ID : {payment}")
                                DoAddLog($"Document Reference : {Reference}")
                                DoAddLog($"Document Remark : {Remark}")
                                Application.DoEvents()

                                ' Detail rows keep sheet order, which becomes ItemNo and
                                ' ItemDisplaySeq in DoCalculate.
                                Dim dv2 As New DataView(dsExcelImported.Tables(0))
                                ' The filter text is generated again by the same formatter, so the
                                ' line rows are selected by the same document ID condition as the
                                ' header row.
                                dv2.RowFilter = scriptFormatter.GenerateScript(False)
                                ' Create a new DataTable with the filtered data
                                Dim tblDetailsFromExcel As DataTable = dv2.ToTable(False, "ItemRemark1", "ItemQuantity", "ItemUnitPrice", "ItemDiscountAmount", "TaxType", "ItemTaxAmount", "AcEInvoiceItemClassificationID", "AcEInvoiceItemTaxTypeID", "ItemGrossTotal", "ItemTotalPrice", "ItemRemark3")

                                ' Counts lines for the log only. DoCalculate numbers the lines
                                ' with its own counter, which follows the same row order, so the
                                ' logged numbers match the stored ItemNo values.
                                Dim itemNo As Integer = 0

                                ' Logs each line as read from the sheet. Nothing in this loop
                                ' changes the detail table, which goes to DoCalculate unchanged.
                                For Each drDetails As DataRow In tblDetailsFromExcel.Rows

                                    itemNo += 1

                                    ' Stock and UOM are never read from the sheet. They log as
                                    ' empty here, and DoCalculate stores them empty as well.
                                    Dim StockID As String = String.Empty
                                    Dim StockUOMID As String = String.Empty
                                    Dim ItemRemark As String = drDetails("ItemRemark1").ToString()

                                    Dim ItemQty As Decimal = 0

                                    Dim UnitPrice As Decimal = 0

                                    Dim ItemDiscount As Decimal = 0

                                    Dim TaxType As String = drDetails("TaxType").ToString()
                                    Dim taxAmount As Decimal = 0

                                    ' The classification and the third remark are read here only
                                    ' for the log. DoCalculate reads them again for the stored
                                    ' line.
                                    Dim ClassificationList As String = drDetails("AcEInvoiceItemClassificationID").ToString()
                                    Dim ItemRemark3 As String = drDetails("ItemRemark3").ToString()
                                    Dim grossTAmount As Decimal = 0

                                    ' The values parsed here are only logged; DoCalculate reads
                                    ' and validates the same cells again. A non-numeric amount
                                    ' logs its message here, and DoCalculate fails the document on it.
                                    Try
                                    ' The four conversions share one Try, so when one throws, the
                                    ' ones after it are skipped and log as 0. For example, a text
                                    ' quantity still converts the tax first, but leaves price and
                                    ' discount at 0 in the log even when their cells are valid.
                                    If Not String.IsNullOrEmpty(drDetails("ItemTaxAmount").ToString()) Then taxAmount = Convert.ToDecimal(drDetails("ItemTaxAmount"))
                                    If Not String.IsNullOrEmpty(drDetails("ItemQuantity").ToString()) Then ItemQty = Convert.ToDecimal(drDetails("ItemQuantity"))
                                    If Not String.IsNullOrEmpty(drDetails("ItemUnitPrice").ToString()) Then UnitPrice = Convert.ToDecimal(drDetails("ItemUnitPrice"))
                                    If Not String.IsNullOrEmpty(drDetails("ItemDiscountAmount").ToString()) Then ItemDiscount = Convert.ToDecimal(drDetails("ItemDiscountAmount"))
                                    Catch exLog As Exception
                                        ' Only the exception message is logged. The loop goes on
                                        ' to the next line, and the document still goes to
                                        ' DoCalculate, where the same cell causes the rejection.
                                        DoAddLog(exLog.Message)
                                    End Try

                                    Call DoAddLog($"   Item No: {itemNo.ToString}")
                                    Call DoAddLog($"   Stock ID: {StockID}")
                                    Call DoAddLog($"   UOM ID: {StockUOMID}")
                                    Call DoAddLog($"   Item Remark 1 : {ItemRemark}")
                                    Call DoAddLog($"   Item Remark 3 : {ItemRemark3}")
                                    ' N0 shows no decimals, so a quantity of 1.25 logs as 1.
                                    ' DoCalculate uses the full value.
                                    Call DoAddLog($"   Quantity : {ItemQty.ToString("N0")}")
                                    ' Price and discount are logged with two decimals and the
                                    ' current culture's separators, so 1234.5 logs as 1,234.50
                                    ' under a typical English culture.
                                    Call DoAddLog($"   Unit Price : {UnitPrice.ToString("N2")}")
                                    Call DoAddLog($"   Discount : {ItemDiscount.ToString("N2")}")
                                    Call DoAddLog($"   Tax : {TaxType}")
                                    Call DoAddLog($"   Amount : {grossTAmount.ToString("N2")}")
                                    Call DoAddLog($"   Classification : {ClassificationList}")


                                    Application.DoEvents()

                                Next
                                ' Fresh empty models are passed ByRef to DoCalculate. It replaces
                                ' them only after every line passes, so on a rejection they stay
                                ' empty and are never saved.
                                Dim tblMaster As New ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceM
                                Dim tblDetail As New List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceD)
                                ' Starts False and is overwritten by each of the three steps in
                                ' turn: calculate, save, post.
                                Dim isOk As Boolean = False
                                ' Written only when DoCalculate catches an exception. A data
                                ' rejection leaves it empty and reports through isHasError
                                ' instead.
                                Dim myError As String = String.Empty

                                ' Returns True only when every line passed its checks. A rejection
                                ' and an exception both return False, and the two are told apart
                                ' by isHasError as handled next.
                                isOk = DoCalculate(tblMasterFromExcel, tblDetailsFromExcel, tblMaster, tblDetail, mySetting, myEInvoiceApiClient, myError)

                                ' DoCalculate reports a data-validation rejection through the
                                ' isHasError and ErrorMsg fields. It then returns False without
                                ' setting myError. This check therefore has to come before the
                                ' isOk test; otherwise the document would be thrown as an
                                ' exception with an empty message and the whole run would stop.
                                ' The flags are cleared here so the next document starts clean.
                                ' isMoveToError sends this file to the Error folder once all its
                                ' documents have been handled.
                                If Me.isHasError Then
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    DoAddLog(ErrorMsg)
                                    ' Each rejection adds one line to the error log: the ID, a
                                    ' colon and the reason. For example: "A100: The value of Item
                                    ' Tax Amount is incorrect. Import failed."
                                    SyncErrorLog.AppendLine($"{myID}: {ErrorMsg}")
                                    isError = True
                                    DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                    isHasError = False
                                    ErrorMsg = ""
                                    ' Set per document but read once per file, after the loop over
                                    ' IDs. A single rejected ID is enough to send the whole file
                                    ' to Error.
                                    isMoveToError = True
                                    ' Exit For leaves only the loop over master rows. The loop
                                    ' over document IDs carries on, so other documents in the same
                                    ' file are still created and posted, even though the file ends
                                    ' up in the Error folder.
                                    Exit For
                                End If

                                ' Reached with isHasError False, so myError holds the message of
                                ' an exception that DoCalculate caught but did not class as bad
                                ' data. One example is an exception from the customer load or the
                                ' tax query.
                                If Not isOk Then
                                    ' A thrown exception is caught by the outer handler of this
                                    ' method. The run stops, the remaining files are not
                                    ' processed, and the current file is not moved, so it stays in
                                    ' the import folder. A date or amount that does not convert
                                    ' took the isHasError path above.
                                    Throw New Exception(myError)
                                End If

                                'save
                                lblProgress.Text = $"Saving document: {myID}..."
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()
                                ' Filled only when DoSaveToDatabase fails. It becomes the message
                                ' of the exception thrown below, and the outer handler writes it
                                ' to SyncErrorLog.
                                Dim errSave As String = String.Empty
                                ' A save failure throws and stops the run. If only the header was
                                ' stored, the next run finds the ID existing and skips the whole
                                ' document.
                                isOk = DoSaveToDatabase(tblMaster, tblDetail, errSave, tblMasterFromExcel)
                                If Not isOk Then
                                    Throw New Exception(errSave)
                                End If


                                'posting
                                lblProgress.Text = $"Posting document: {myID}..."
                                ' The posting label is reached only after the save committed, so a
                                ' posting failure always concerns an invoice that is already
                                ' stored.
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()
                                ' Filled only by a failed posting. It is then passed on as the
                                ' thrown message, in the same way as the save error.
                                Dim errPostingTransaction As String = String.Empty
                                ' Posting runs only after a successful save. If posting fails, the
                                ' invoice stays saved but unposted. The next run skips it as an
                                ' existing document, so this task does not retry the posting.
                                isOk = DoPostingTransaction(tblMaster, errPostingTransaction)

                                If Not isOk Then
                                    Throw New Exception(errPostingTransaction)
                                End If


                            Next
                        End If
                    Else
                        ' The existence check runs before any filtering or calculation, so an
                        ' existing document is not validated again. A re-run over a partly
                        ' imported file logs each known ID and moves on to the rest.
                        Call DoAddLog($"Record skipped due to Document already exists: {myID}")
                        Application.DoEvents()
                    End If
                Next

                'move file to process if success
                If isMoveToError Then
                    ' Same on-demand creation of the Error folder as in the missing-column path.
                    If Not System.IO.Directory.Exists(ErrorPath) Then
                        System.IO.Directory.CreateDirectory(ErrorPath)
                    End If
                    Try
                        ' This is the same copy-then-delete move; a failed delete leaves the file
                        ' to be read again on the next run.
                        System.IO.File.Copy(item, System.IO.Path.Combine(ErrorPath, System.IO.Path.GetFileName(item)), True)
                        System.IO.File.Delete(item)
                    Catch ex As Exception
                        ' A failed move is recorded but does not set isError. The run still ends
                        ' Failed, because the rejection that set isMoveToError also set isError.
                        SyncErrorLog.AppendLine($"Failed to move file to {ErrorPath}. {ex.Message}")

                    End Try
                    ' Reset so the next file is judged on its own documents.
                    isMoveToError = False
                Else
                    ' Files with no rejected document land here. These include fully imported
                    ' files, files whose IDs all existed already, and files where a duplicate-date
                    ' ID was skipped.
                    If Not System.IO.Directory.Exists(ProcessedPath) Then
                        System.IO.Directory.CreateDirectory(ProcessedPath)
                    End If

                    Try
                        ' The overwrite flag means a later file with the same name replaces the
                        ' earlier copy in Processed. The previous copy is not kept.
                        System.IO.File.Copy(item, System.IO.Path.Combine(ProcessedPath, System.IO.Path.GetFileName(item)), True)
                        ' The source file is removed only while isFileError is False. Otherwise a
                        ' copy sits in Processed and the original stays in the import folder to be
                        ' read again on the next run, where documents that now exist are skipped.
                        If Not isFileError Then
                            System.IO.File.Delete(item)
                        End If

                    Catch ex As Exception
                        ' Unlike the Error-folder moves, a failed move here is also written to the
                        ' task log and marks the run as failed.
                        DoAddLog(ex.Message)
                        SyncErrorLog.AppendLine($"Failed to move file to {ProcessedPath}. {ex.Message}")
                        ' The next file's iteration sets SyncStatus back to Success. The Failed
                        ' status that stands at the end of the run comes from isError in the final
                        ' check.
                        SyncStatus = SyncStatusEnum.Failed
                        isError = True
                        Application.DoEvents()

                    End Try
                End If


            Next


            ' isError is set by a file with missing columns, by the duplicate-ID case, by failed
            ' validation (the file is sent to the Error folder) and by a failed move to Processed.
            If Not isError Then
                ' Success requires that no file failed its column check, held a duplicate-date ID,
                ' had a rejected document, or failed to move to Processed.
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                SyncStatus = SyncStatusEnum.Success
            Else
                ' The label only summarises. Details of what failed are in the task log and,
                ' except for the duplicate-date case, also in SyncErrorLog.
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Reached when an exception escapes anywhere in the loop: a failed calculation, save
            ' or posting, an exception while reading the folder or the workbook, or an ID cell of
            ' an unexpected type.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            ' Only the message is kept, without the document ID or file path. The last "Processing
            ' document", "Saving document" or "Posting document" line in the task log shows where
            ' the run stopped.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try


    End Sub

    ''' <summary>
    ''' Validates one document from its deduplicated Excel header row and its line rows, then builds
    ''' the header and line models. The header is a cash sale to customer CASH with the company
    ''' defaults. Returns False on a data-validation rejection with isHasError and ErrorMsg set and
    ''' paramError untouched; returns False on an exception with paramError set. One bad line
    ''' rejects the whole document.
    ''' </summary>
    Private Function DoCalculate(paramCusInvoiceM As DataTable, paramCusInvoiceD As DataTable, ByRef paramAcCusInvoiceM As ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceM, ByRef paramAcCusInvoiceD As List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceD), ByVal paramCompanySetting As SmartCompanySystemSetting, ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' Starts False, so every exit through Exit Function in the line checks returns False
        ' without reaching the assignment after the loop.
        Dim isOK As Boolean = False
        ' The settings object is only read here. DoSyncData passes the same instance for every
        ' document of the run.
        Dim mySetting As SmartCompanySystemSetting = paramCompanySetting
        Try
            ' Every header and line built here is stamped as created and edited by this fixed user
            ' ID, whatever account runs the task.
            Dim UserID As String = "SMART"
            ' Local machine time. The header and every line share it as their create and edit
            ' stamp.
            Dim ServerDateTime As Date = Now

            ' The caller passes the deduplicated header table with one row, so this body runs
            ' once. The outputs are still assigned inside the loop, per row.
            For Each drMaster As DataRow In paramCusInvoiceM.Rows

                ' Copied from the task, so the header and every line carry the company the task
                ' runs for. No company value is read from the sheet.
                Dim AcCompanyID As String = Me.AcCompanyID
                ' The ID is stored as it appears in the cell, without trimming. It is also reused
                ' below as the e-invoice document number.
                Dim AcCusInvoiceMID As String = drMaster("AcCusInvoiceMID").ToString()
                ' DocumentDate must render through ToString as day/month/year: two-digit day and
                ' month, four-digit year, and no time part. Anything else throws FormatException,
                ' which the catch below turns into a failed document.
                Dim DocumentDate As Date = DateTime.ParseExact(drMaster("DocumentDate").ToString(), "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                ' The location is not read from the sheet. Each imported invoice is booked to the
                ' company's default location from settings.
                Dim AcLocationID As String = mySetting.AcLocationID
                ' The customer is fixed as CASH for every invoice. The sheet's buyer details reach
                ' the saved header only through DoSaveToDatabase, which takes them from the header
                ' row of the sheet.
                Dim AcCustomerID As String = "CASH"

                Dim AcSalesmanID As String = "NA"
                Dim AcTermID As String = "CASH"
                ' ToString turns a DBNull cell into an empty string, as the log lines in
                ' DoSyncData do for the same fields.
                Dim RefDocumentNo As String = drMaster("RefDocumentNo").ToString()
                Dim DocumentRemark As String = drMaster("DocumentRemark").ToString()


                ' A new model is built for each master row. It reaches the ByRef outputs only
                ' after all its lines pass.
                Dim tblAcCusInvoiceM As New ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceM
                Dim tblAcCusInvoiceD As New List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceD)

                Dim EInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                'Customer
                Dim myAcCustomer As New ValbeRo.EldeNix.DynaMod.Models.AcCustomer(AcCustomerID, myConnection)


                With tblAcCusInvoiceM

                    .AcCusInvoiceMID = AcCusInvoiceMID
                    .AcCustomerID = AcCustomerID
                    .AcLocationID = AcLocationID
                    .DocumentDate = DocumentDate
                    .AcTermID = AcTermID
                    .AcSalesmanID = AcSalesmanID
                    ' The totals here are zero placeholders, overwritten from the line sums once
                    ' every line has passed.
                    .DocumentItemGrossTotal = 0
                    .DocumentItemDiscountTotal = 0
                    .DocumentItemTotalPrice = 0
                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0
                    .DocumentNetAmount = 0
                    .DocumentCentBalance = 0
                    .DocumentFinalAmount = 0
                    ' The currency is fixed at MYR with rate 1, so every Local amount equals its
                    ' document amount.
                    .AcCurrencyID = "MYR"
                    .CurrencyRate = 1
                    .DocumentLocalItemTotalPrice = 0
                    .DocumentLocalDiscountAmount = 0
                    .DocumentLocalNetAmount = 0
                    .DocumentLocalCentBalance = 0
                    .DocumentLocalFinalAmount = 0
                    .RefDocumentNo = RefDocumentNo
                    .DocumentRemark = DocumentRemark
                    .ExtraRemark1 = String.Empty
                    .ExtraRemark2 = String.Empty
                    .ExtraRemark3 = String.Empty
                    .ExtraRemark4 = String.Empty
                    .DocumentNote = String.Empty
                    ' The invoice is created active: not cancelled, not a deposit and not linked
                    ' to a sales order.
                    .IsCancel = "N"
                    .DocumentYourReference = String.Empty
                    .ShipToRemark = String.Empty
                    .ShipToShipVia = String.Empty
                    ' The ship-to address, phones and contacts all come from the CASH customer
                    ' record, not from the sheet, so every imported invoice carries the same
                    ' delivery details.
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
                    ' CreateDate and EditDate both use the single timestamp taken at the start of
                    ' the method, so the header and its lines carry identical times.
                    .CreateBy = UserID
                    .CreateDate = ServerDateTime
                    .EditBy = UserID
                    .EditDate = ServerDateTime
                    ' A new record starts with Stamp 0. DoSaveToDatabase writes the value as it
                    ' is.
                    .Stamp = 0
                    .AcCountryID = String.Empty
                    .AcCompanyID = AcCompanyID
                    ' GST is switched off for the invoice. The WithGST fields set to 0 here are
                    ' refilled later from line sums that apply the AcTax rate.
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
                    ' The posting accounts come from company settings: the trade account from the
                    ' debtor control account, plus the discount and tax accounts, the department
                    ' and the job.
                    .AccountNoTrade = mySetting.AccountNoTradeDebtorControl
                    .AcAccountDepartmentID = mySetting.AcAccountDepartmentID
                    .AcAccountJobID = mySetting.AcAccountJobID
                    .AccountNoDiscount = mySetting.AccountNoSalesDiscount
                    .AccountNoTax = mySetting.AccountNoSalesTax
                    .IsDepositTransaction = "N"
                    .AcCusSalesOrderMID = String.Empty
                    ' No cent rounding is requested, so the cent balances stay 0 in the totals
                    ' block after the line loop.
                    .IsRoundCent = "N"
                    .ExportDeclarationNumber = String.Empty
                    .SubCompanyIsImport = "N"
                    .SubCompanyActionBy = String.Empty
                    ' Nothing here becomes DBNull in the database. DoSaveToDatabase checks
                    ' HasValue for this date and for the other nullable dates.
                    .SubCompanyActionDate = Nothing
                    .IsEnableSVT = "N"
                    .IsEnableSLT = "N"
                    .SSTExemptionCertNumber = String.Empty
                    .AcShippingMethodID = String.Empty

                    ' E-invoice is enabled per document date, so one file can hold documents on
                    ' both sides of the effective date.
                    If mySetting.IsEInvoiceMYSEffective(DocumentDate) Then
                        .IsEnableEInvoiceMYS = "Y"
                    Else
                        .IsEnableEInvoiceMYS = "N"
                    End If

                    ' New invoices enter the e-invoice flow as Open with no status yet. They carry
                    ' no submission, validation or rejection marks.
                    .AcEInvoiceDocumentFlowID = "Open"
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
                    ' Each imported invoice is a stand-alone e-invoice, not part of a consolidated
                    ' one, so the consolidated dates and number stay empty.
                    .IsConsolidatedEInvoice = "N"
                    .EInvoiceDocumentNumber_Consolidated = Nothing
                    ' The supplier's identity, registration numbers, contact details and address
                    ' all come from company settings and are the same for every invoice in the
                    ' run.
                    .EInvoiceRegName_Supplier = mySetting.EInvoiceRegName
                    .EInvoiceRegName_Buyer = myAcCustomer.EInvoiceRegName
                    .EInvoiceRegTIN_Supplier = mySetting.EInvoiceRegTIN
                    .EInvoiceRegNumber_Supplier = mySetting.EInvoiceRegNumber
                    .EInvoiceSupplierIsMalaysian = mySetting.EInvoiceIsMalaysian
                    .EInvoiceSupplierRegType = mySetting.EInvoiceRegType
                    .EInvoiceSupplierRegNumber_NRIC = mySetting.EInvoiceRegNumber_NRIC
                    .EInvoiceSupplierRegNumber_PASSPORT = mySetting.EInvoiceRegNumber_PASSPORT
                    .EInvoiceSupplierRegNumber_BRN = mySetting.EInvoiceRegNumber_BRN
                    .EInvoiceSupplierRegNumber_ARMY = mySetting.EInvoiceRegNumber_ARMY
                    ' Blank supplier SST and tourism tax numbers are stored as "NA".
                    If Not String.IsNullOrEmpty(mySetting.EInvoiceRegSSTNumber) Then
                        .EInvoiceRegSSTNumber_Supplier = mySetting.EInvoiceRegSSTNumber
                    Else
                        .EInvoiceRegSSTNumber_Supplier = "NA"
                    End If
                    If Not String.IsNullOrEmpty(mySetting.EInvoiceRegTourismTaxRegNumber) Then
                        .EInvoiceRegTourismTaxRegNumber_Supplier = mySetting.EInvoiceRegTourismTaxRegNumber
                    Else
                        .EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                    End If
                    .EInvoiceRegEmail_Supplier = mySetting.EInvoiceRegEmail
                    .AcEInvoiceSupplierMSICID_Supplier = mySetting.AcEInvoiceSupplierMSICID
                    .EInvoiceRegBusinessActivityDescription_Supplier = mySetting.EInvoiceRegBusinessActivityDescription
                    ' The buyer registration fields are taken from the CASH customer here.
                    ' DoSaveToDatabase replaces the TIN, number, registration type, SST number,
                    ' email, address lines and contact number with the sheet's values when it
                    ' writes the row.
                    .EInvoiceRegTIN_Buyer = myAcCustomer.EInvoiceRegTIN
                    .EInvoiceRegNumber_Buyer = myAcCustomer.EInvoiceRegNumber
                    .EInvoiceBuyerIsMalaysian = myAcCustomer.EInvoiceIsMalaysian
                    .EInvoiceBuyerRegType = myAcCustomer.EInvoiceRegType
                    .EInvoiceBuyerRegNumber_NRIC = myAcCustomer.EInvoiceRegNumber_NRIC
                    .EInvoiceBuyerRegNumber_PASSPORT = myAcCustomer.EInvoiceRegNumber_PASSPORT
                    .EInvoiceBuyerRegNumber_BRN = myAcCustomer.EInvoiceRegNumber_BRN
                    .EInvoiceBuyerRegNumber_ARMY = myAcCustomer.EInvoiceRegNumber_ARMY
                    If Not String.IsNullOrEmpty(myAcCustomer.EInvoiceRegSSTNumber) Then
                        .EInvoiceRegSSTNumber_Buyer = myAcCustomer.EInvoiceRegSSTNumber
                    Else
                        .EInvoiceRegSSTNumber_Buyer = "NA"
                    End If
                    .EInvoiceRegEmail_Buyer = myAcCustomer.EInvoiceRegEmail
                    .EInvoiceAddressLine0_Supplier = mySetting.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Supplier = mySetting.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Supplier = mySetting.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Supplier = mySetting.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Supplier = mySetting.EInvoiceAddressCityName
                    .AcEInvoiceAddressStateID_Supplier = mySetting.AcEInvoiceAddressStateID
                    .AcEInvoiceAddressCountryID_Supplier = mySetting.AcEInvoiceAddressCountryID
                    .EInvoiceAddressLine0_Buyer = myAcCustomer.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Buyer = myAcCustomer.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Buyer = myAcCustomer.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Buyer = myAcCustomer.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Buyer = myAcCustomer.EInvoiceAddressCityName
                    .AcEInvoiceAddressStateID_Buyer = myAcCustomer.AcEInvoiceAddressStateID
                    .AcEInvoiceAddressCountryID_Buyer = myAcCustomer.AcEInvoiceAddressCountryID
                    .EInvoiceRegContactNumber_Supplier = mySetting.EInvoiceRegContactNumber
                    .EInvoiceRegContactNumber_Buyer = myAcCustomer.EInvoiceRegContactNumber
                    ' This is the only value the method takes from the e-invoice client passed in
                    ' by DoSyncData.
                    .EInvoiceVersion = EInvoiceApiClient.EInvoiceVersion

                    ' The e-invoice document type code is fixed and is the same for every imported
                    ' invoice.
                    .AcEInvoiceDocumentTypeID = "01"
                    ' The e-invoice number is the invoice ID itself.
                    .EInvoiceDocumentNumber = .AcCusInvoiceMID
                    ' A new invoice carries no original validation UUID and no cancel reason.
                    .EInvoiceValidationUUID_Original = String.Empty
                    .EInvoiceCancelReason = String.Empty
                    ' EInvoiceDate keeps the document date at midnight, as ParseExact returns it.
                    .EInvoiceDate = DocumentDate
                    ' The date part comes from the document and the time of day from the import
                    ' clock.
                    .EInvoiceDateTime = New Date(DocumentDate.Year, DocumentDate.Month, DocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                    .EInvoiceIssuerDigitalSignature = String.Empty

                    ' The e-invoice currency comes from settings, while AcCurrencyID is fixed
                    ' above. The e-invoice rate is 1 in every case.
                    .AcEInvoiceCurrencyID = mySetting.AcCurrencyID
                    .EInvoiceCurrencyRate = 1
                    .AcEInvoiceBillingFrequencyID = String.Empty
                    .EInvoiceBillingPeriodStartDate = Nothing
                    .EInvoiceBillingPeriodEndDate = Nothing
                    ' This code is fixed at document level, whatever the lines carry. Each line
                    ' keeps its own code from the sheet.
                    .AcEInvoiceItemTaxTypeID_Document = "06"
                    ' The per-tax-type figures and the e-invoice totals start at 0. The totals
                    ' block after the line loop fills the e-invoice totals from the line sums and
                    ' keeps the per-type figures at 0.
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
                    ' Shipping to a separate recipient is off and billing equals shipping, so the
                    ' recipient block is left empty apart from its fixed defaults.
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
                    ' Fixed defaults for the unused recipient: marked Malaysian, with registration
                    ' type BRN and no numbers.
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
                    ' The submission, status-query and cancel fields all start empty, with their
                    ' error flags at N, because nothing has been sent for this invoice yet.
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
                    .EInvoiceMatchType = String.Empty
                    .EInvoiceMatchDocumentNo = String.Empty
                    .EInvoiceMatchReferenceNumber = String.Empty

                End With

                ' A 1-based line counter. It becomes both ItemNo and ItemDisplaySeq of each built
                ' line, so three sheet lines for the ID produce 1, 2 and 3 in sheet order.
                Dim itemCount As Integer = 0
                ' One pass per sheet line of this document. Any failing check leaves through Exit
                ' Function, so a document is either built whole or not at all.
                For Each drDetail As DataRow In paramCusInvoiceD.Rows

                    itemCount += 1

                    ' Imported lines are not tied to stock items or units. The text in ItemRemark1
                    ' describes the item instead.
                    Dim AcStockID As String = String.Empty
                    Dim AcStockUOMID As String = String.Empty

                    ' ToString turns an empty cell into an empty string, so a missing remark is
                    ' stored as empty text rather than DBNull.
                    Dim ItemRemark1 As String = drDetail("ItemRemark1").ToString()

                    Dim ItemRemark3 As String = drDetail("ItemRemark3").ToString()

                    Dim ItemQuantity As Decimal = 0
                    Dim ItemUnitPrice As Decimal = 0
                    Dim ItemGrossUnitPrice As Decimal = 0
                    Dim ItemDiscountPercent As String = String.Empty
                    Dim ItemDiscount As Decimal = 0


                    Dim ItemIsGSTInclusive As String = "N"
                    ' The classification cell is copied as text without any check, so whatever the
                    ' sheet holds is what gets stored.
                    Dim EInvoiceClassificationList As String = drDetail("AcEInvoiceItemClassificationID").ToString()
                    ' Padding lets a cell read as "1" match the two-character code from the tax
                    ' query, and "6" becomes "06". Values of two or more characters are unchanged,
                    ' and an empty cell becomes "00".
                    Dim AcEInvoiceItemTaxTypeID As String = drDetail("AcEInvoiceItemTaxTypeID").ToString().PadLeft(2, "0"c)

                    Dim ItemGSTPercent As Decimal = 0
                    ' For lines without a TaxType this keeps the empty cell text as AcTaxID. Lines
                    ' with one get the trimmed value further down.
                    Dim AcTaxID As String = drDetail("TaxType").ToString()

                    Dim ItemDisplaySeq As Integer = 0
                    Dim ItemTaxAmount As Decimal = 0
                    Dim ItemGrossTotal As Decimal = 0
                    Dim ItemTotalPrice As Decimal = 0
                    ' TaxType is part of the detail projection built in DoSyncData, so this
                    ' condition holds for tables built there.
                    If drDetail.Table.Columns.IndexOf("TaxType") >= 0 Then
                        ' An empty TaxType cell takes the else branch, which checks only the
                        ' e-invoice tax code and leaves the rate at 0.
                        If drDetail("TaxType").ToString() <> String.Empty Then
                            Dim sqlTaxPercent As String
                            ' The sheet's TaxType is looked up as an AcTaxID. The query maps that
                            ' row's TaxType SLT to 01, SVT to 02, and anything else to UNKNOWN,
                            ' which skips the code check below.
                            sqlTaxPercent = "SELECT TaxPercent, CASE TaxType WHEN 'SLT' THEN '01' WHEN 'SVT' THEN '02' ELSE 'UNKNOWN' END AS TaxType FROM AcTax WHERE AcTaxID=@AcTaxID#s"
                            ' The TaxType cell fills the AcTaxID placeholder of the query
                            ' template, and GenerateScript produces the SQL text run below.
                            Dim scriptFormatterTax As New SymeTra(sqlTaxPercent)
                            scriptFormatterTax.SetParameter("AcTaxID", drDetail("TaxType").ToString(), True)
                            sqlTaxPercent = scriptFormatterTax.GenerateScript(False)
                            Dim DT_AcCusInvoiceD As New DataTable
                            ' Fill opens the shared connection if it is closed and closes it again
                            ' afterwards, so myConnection does not need to be opened beforehand.
                            Using sqlDA As New SqlClient.SqlDataAdapter(sqlTaxPercent, myConnection)
                                ' Only the first returned row's rate and mapped type are used
                                ' below.
                                sqlDA.Fill(DT_AcCusInvoiceD)
                                Application.DoEvents()
                            End Using
                            ' A tax code missing from AcTax rejects the whole document. Exit
                            ' Function returns False with the ByRef outputs untouched, and any
                            ' lines built so far are dropped.
                            If DT_AcCusInvoiceD.Rows.Count = 0 Then
                                isHasError = True
                                ErrorMsg = "Tax Type not found in DB, Import failed."
                                Exit Function
                            End If

                            ' Only the stored value is trimmed. The lookup above used the cell as
                            ' it stands.
                            AcTaxID = drDetail("TaxType").ToString().Trim()
                            ' This rate drives the tax check and the WithGST amounts below. A line
                            ' without TaxType leaves it at 0.
                            ItemGSTPercent = DT_AcCusInvoiceD.Rows(0)("TaxPercent")

                            ' Ignore the value checking for EInvoice Tax Type if sales tax type is Tax Exempt
                            If DT_AcCusInvoiceD.Rows(0)("TaxType") = "01" Or DT_AcCusInvoiceD.Rows(0)("TaxType") = "02" Then
                                If DT_AcCusInvoiceD.Rows(0)("TaxType") <> AcEInvoiceItemTaxTypeID Then
                                    isHasError = True
                                    ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                    Exit Function
                                End If
                            End If

                        Else
                            ' A line with no TaxType must carry code 06 in the sheet; a cell of 6
                            ' also passes after padding.
                            If AcEInvoiceItemTaxTypeID <> "06" Then
                                isHasError = True
                                ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                Exit Function
                            End If
                        End If
                    End If
                    ' Convert.ToDecimal reads text cells with the current culture. A blank cell
                    ' leaves the value at 0. Text that is not a number throws FormatException,
                    ' which the catch turns into a rejection of the document.
                    If Not String.IsNullOrEmpty(drDetail("ItemQuantity").ToString()) Then ItemQuantity = Convert.ToDecimal(drDetail("ItemQuantity"))
                    If Not String.IsNullOrEmpty(drDetail("ItemUnitPrice").ToString()) Then ItemUnitPrice = Convert.ToDecimal(drDetail("ItemUnitPrice"))
                    If Not String.IsNullOrEmpty(drDetail("ItemDiscountAmount").ToString()) Then ItemDiscount = Convert.ToDecimal(drDetail("ItemDiscountAmount"))
                    ' ItemDisplaySeq is still 0 at this point, so the flag is always N.
                    If ItemDisplaySeq = 0 Then
                        ItemIsGSTInclusive = "N"
                    Else
                        ItemIsGSTInclusive = "Y"
                    End If
                    ' A blank tax cell counts as 0, and that 0 must still agree with the rate
                    ' check below.
                    If Not String.IsNullOrEmpty(drDetail("ItemTaxAmount").ToString()) Then ItemTaxAmount = Convert.ToDecimal(drDetail("ItemTaxAmount"))
                    Dim ItemAmount As Decimal = 0
                    ' A blank ItemGrossTotal counts as 0. Any line with a non-zero price and
                    ' quantity then fails the next check.
                    If Not String.IsNullOrEmpty(drDetail("ItemGrossTotal").ToString()) Then ItemAmount = Convert.ToDecimal(drDetail("ItemGrossTotal"))
                    ' Price times quantity, rounded to 2 decimals, must be within 0.01 of the
                    ' sheet's ItemGrossTotal; a difference of exactly 0.01 passes. Math.Round on
                    ' Decimal rounds half to even, so 2.345 becomes 2.34. Example: 3 × 3.333 =
                    ' 9.999, which rounds to 10.00; a sheet value of 10.00 or 9.99 passes and 9.98
                    ' fails.
                    If Math.Abs((Math.Round(ItemUnitPrice * ItemQuantity, 2)) - ItemAmount) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Gross Total is incorrect. Import failed."
                        Exit Function
                    End If
                    Dim ItemFinalAmount As Decimal = 0
                    ' A blank ItemTotalPrice also counts as 0 and fails the check after it, unless
                    ' the computed total rounds to within 0.01 of zero.
                    If Not String.IsNullOrEmpty(drDetail("ItemTotalPrice").ToString()) Then ItemFinalAmount = Convert.ToDecimal(drDetail("ItemTotalPrice"))
                    ' Price times quantity, minus discount, plus the sheet's tax, rounded to 2
                    ' decimals, must be within 0.01 of ItemTotalPrice. Example: 10 × 2.50 − 1.00 +
                    ' 1.44 = 25.44.
                    If Math.Abs((Math.Round(((ItemUnitPrice * ItemQuantity) - ItemDiscount + ItemTaxAmount), 2)) - ItemFinalAmount) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If
                    ' The tax must match the AcTax rate applied after discount, rounded to 2
                    ' decimals, within 0.01. With gross 25.00, discount 1.00 and a rate of 6, the
                    ' expected tax is 1.44, so the sheet may hold 1.43 to 1.45. With a blank
                    ' TaxType the rate stays 0, so the sheet tax must lie between −0.01 and 0.01.
                    If Math.Abs((Math.Round(((ItemUnitPrice * ItemQuantity) - ItemDiscount) * ItemGSTPercent / 100, 2)) - ItemTaxAmount) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Tax Amount is incorrect. Import failed."
                        Exit Function
                    End If
                    Dim tblInvoiceD As New ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceD

                    With tblInvoiceD
                        ' Line keys are generated here, not read from the sheet, so the sheet
                        ' needs no line identifier.
                        .AcCusInvoiceDID = Guid.NewGuid().ToString()
                        ' The line points back to its header through the invoice ID.
                        ' DoSaveToDatabase inserts both under that shared ID.
                        .AcCusInvoiceMID = tblAcCusInvoiceM.AcCusInvoiceMID
                        .ItemNo = itemCount
                        .ItemDisplaySeq = itemCount
                        .AcCompanyID = AcCompanyID

                        .AcStockID = AcStockID
                        .AcStockUOMID = AcStockUOMID
                        .ItemUnitPrice = ItemUnitPrice
                        .ItemQuantity = ItemQuantity
                        ' Stored unrounded: quantity 3 at price 3.333 gives 9.999 here, not the
                        ' sheet's 10.00. Every line and header total derived below inherits this
                        ' value.
                        .ItemGrossTotal = ItemUnitPrice * ItemQuantity

                        ' The discount amount is also written as text into the discount type,
                        ' formatted by CStr under the current culture. For example, a discount of
                        ' 1.5 becomes the text 1.5 under a culture that uses a dot.
                        .ItemDiscountType = CStr(ItemDiscount).ToString()
                        .ItemDiscountAmount = ItemDiscount

                        ' The Local amounts equal the line amounts because ItemCurrencyRate is
                        ' fixed at 1.
                        .ItemTotalPrice = .ItemGrossTotal - .ItemDiscountAmount
                        ' With the rate fixed at 1, each Local field below equals the matching
                        ' line field.
                        .ItemCurrencyRate = 1
                        .ItemLocalGrossTotal = .ItemGrossTotal * .ItemCurrencyRate
                        .ItemLocalDiscountAmount = .ItemDiscountAmount * .ItemCurrencyRate
                        .ItemLocalTotalPrice = .ItemTotalPrice * .ItemCurrencyRate
                        .ItemRemark1 = ItemRemark1
                        .ItemRemark2 = String.Empty
                        .MatchIsActive = "N"
                        .MatchType = String.Empty
                        .MatchDocumentNo = String.Empty
                        .MatchItemNo = 0
                        .CreateBy = UserID
                        .CreateDate = ServerDateTime
                        .EditBy = UserID
                        .EditDate = ServerDateTime
                        .Stamp = 0
                        ' Lines with a TaxType store the trimmed code. Lines without one store the
                        ' empty cell text.
                        .AcTaxID = AcTaxID
                        .ItemIsGSTInclusive = ItemIsGSTInclusive
                        .ItemIsCapitalGoods = "N"
                        .ItemGSTPercent = ItemGSTPercent
                        ' The input price and the price without GST both keep the sheet's price as
                        ' entered.
                        .ItemUnitPriceInput = .ItemUnitPrice
                        ' The WithGST figures add the AcTax rate on top. A unit price of 2.50 at
                        ' rate 6 gives 2.65, and a gross of 25.00 gives 26.50.
                        .ItemUnitPriceWithGST = .ItemUnitPrice + (.ItemUnitPrice * ItemGSTPercent / 100)
                        .ItemUnitPriceWithoutGST = .ItemUnitPrice
                        .ItemGrossTotalWithGST = .ItemGrossTotal + (.ItemGrossTotal * ItemGSTPercent / 100)
                        .ItemGrossTotalWithoutGST = .ItemGrossTotal

                        ' The discount is scaled by the same rate, so a discount of 1.00 at rate 6
                        ' becomes 1.06.
                        .ItemDiscountAmountWithGST = .ItemDiscountAmount + (.ItemDiscountAmount * ItemGSTPercent / 100)
                        .ItemDiscountAmountWithoutGST = .ItemDiscountAmount

                        ' Like the rounded checks above, the price times quantity, minus the
                        ' discount, plus the sheet's tax, rounded to two places, must be within
                        ' 0.01 of the sheet's Item Total Price.
                        If Math.Abs(Math.Round(.ItemTotalPrice + ItemTaxAmount, 2, MidpointRounding.AwayFromZero) - ItemFinalAmount) > 0.01D Then

                            isHasError = True
                            ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                            Exit Function
                        End If

                        ' The total with tax uses the sheet's tax amount, not the rate. For
                        ' example, 24.00 plus a sheet tax of 1.44 gives 25.44, whichever value
                        ' from 1.43 to 1.45 the rate check would have allowed.
                        .ItemTotalPriceWithGST = .ItemTotalPrice + ItemTaxAmount
                        .ItemTotalPriceWithoutGST = .ItemTotalPrice
                        ' ItemGSTAmount holds the sheet's tax. The header's tax totals and the
                        ' e-invoice tax amount add up this value.
                        .ItemGSTAmount = ItemTaxAmount
                        .ItemLocalGSTAmount = ItemTaxAmount * .ItemCurrencyRate
                        .ItemLocalGrossTotalWithGST = .ItemGrossTotalWithGST * .ItemCurrencyRate
                        .ItemLocalGrossTotalWithoutGST = .ItemGrossTotalWithoutGST * .ItemCurrencyRate
                        .ItemLocalDiscountAmountWithGST = .ItemDiscountAmountWithGST * .ItemCurrencyRate
                        .ItemLocalDiscountAmountWithoutGST = .ItemDiscountAmountWithoutGST * .ItemCurrencyRate
                        .ItemLocalTotalPriceWithGST = .ItemTotalPriceWithGST * .ItemCurrencyRate
                        .ItemLocalTotalPriceWithoutGST = .ItemTotalPriceWithoutGST * .ItemCurrencyRate
                        ' The sales and output-tax accounts come from company settings and are the
                        ' same for every imported line.
                        .AccountNoItem = mySetting.AccountNoSales
                        .AccountNoGST = mySetting.AccountNoGSTOutputControl
                        .AcAccountDepartmentID = mySetting.AcAccountDepartmentID
                        .AcAccountJobID = mySetting.AcAccountJobID
                        ' Channel references are Nothing and become DBNull on save. The salesman,
                        ' tariff, marketplace and barcode fields below are empty text and are
                        ' stored as such.
                        .AcDocumentChannelID = Nothing
                        .AcDocumentChannelStoreID = Nothing
                        .AcDocumentChannelOrderID = Nothing
                        .AcDocumentChannelOrderItemID = Nothing
                        .AcSalesmanID = String.Empty
                        .AcSalesmanID02 = String.Empty
                        .SalesmanCommissionAmount = 0
                        .SalesmanCommissionAmount02 = 0
                        .AcTariffID = String.Empty
                        .AcDocumentMarketplaceOrderID = String.Empty
                        .AcDocumentMarketplaceChannelName = String.Empty
                        .StockBarcode = String.Empty
                        .ItemRemark3 = ItemRemark3
                        ' The classification is stored as the raw sheet text. This method does not
                        ' look it up against any classification list.
                        .AcEInvoiceItemClassificationID = EInvoiceClassificationList
                        ' The e-invoice description is capped at 300 characters. Longer remarks
                        ' are cut here, while ItemRemark1 keeps the full text.
                        If .ItemRemark1.Length <= 300 Then
                            .EInvoiceItemDescription = .ItemRemark1
                        Else
                            .EInvoiceItemDescription = .ItemRemark1.Substring(0, 300)
                        End If
                        ' The e-invoice unit price and subtotal use the figures before tax and
                        ' discount, so the e-invoice line reports price times quantity.
                        .EInvoiceItemUnitPrice = .ItemUnitPriceWithoutGST
                        ' The padded code is stored, so a sheet value of 1 is saved as 01.
                        .AcEInvoiceItemTaxTypeID = AcEInvoiceItemTaxTypeID
                        .EInvoiceItemTaxRate = .ItemGSTPercent
                        .EInvoiceItemTaxAmount = .ItemGSTAmount
                        .EInvoiceItemTaxExemptionDetails = String.Empty
                        .EInvoiceItemAmountExemptedFromTax = 0
                        ' SubTotal is the gross before discount, and TotalExcludingTax is the
                        ' total after discount. For a gross of 25.00 and a discount of 1.00, these
                        ' are 25.00 and 24.00.
                        .EInvoiceItemSubTotal = .ItemGrossTotalWithoutGST
                        .EInvoiceItemTotalExcludingTax = .ItemTotalPriceWithoutGST
                        ' The quantity goes to the e-invoice unchanged, fractions included.
                        .EInvoiceItemQuantity = .ItemQuantity
                        ' The measurement is capped at 5 characters. AcStockUOMID is empty for
                        ' imported lines, so this stays empty.
                        If .AcStockUOMID.Length <= 5 Then
                            .EInvoiceItemMeasurement = .AcStockUOMID
                        Else
                            .EInvoiceItemMeasurement = .AcStockUOMID.Substring(0, 5)
                        End If
                        ' The discount goes to the e-invoice as an amount with a rate of 0. The
                        ' fee and charge fields stay 0.
                        .EInvoiceItemDiscountRate = 0
                        .EInvoiceItemDiscountAmount = .ItemDiscountAmount
                        .EInvoiceItemFeeChargeRate = 0
                        .EInvoiceItemFeeChargeAmount = 0
                        .EInvoiceItemProductTariffCode = String.Empty
                        .AcEInvoiceItemOriginCountryID = String.Empty
                        .AcINCardPointExemptID = String.Empty
                    End With
                    ' A line is added only after all its checks have passed, so a rejection part
                    ' way through a document never leaves a partial list in the outputs.
                    tblAcCusInvoiceD.Add(tblInvoiceD)

                Next


                ' Header totals are rebuilt from the finished lines. The zeros set when the header
                ' was created were only placeholders.
                With tblAcCusInvoiceM

                    '********************
                    ' Calculate M
                    '********************
                    .DocumentItemGrossTotal = tblAcCusInvoiceD.Sum(Function(x) x.ItemGrossTotal)
                    ' With two lines of gross 25.00 and 10.00 and discounts of 1.00 and 0, the
                    ' header holds 35.00 gross, 1.00 discount and 34.00 total price.
                    .DocumentItemDiscountTotal = tblAcCusInvoiceD.Sum(Function(x) x.ItemDiscountAmount)
                    .DocumentItemTotalPrice = tblAcCusInvoiceD.Sum(Function(x) x.ItemTotalPrice)
                    ' No discount is applied at document level. All discounts live on the lines.
                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0

                    ' No cent rounding is applied, since IsRoundCent is N and the cent balance is
                    ' 0. Net, final, local and payable amounts all equal the sum of line totals
                    ' with tax. Example: lines of 24.00 and 10.00 with 1.44 tax give 35.44.
                    .DocumentNetAmount = tblAcCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithGST)

                    .DocumentCentBalance = 0
                    .DocumentFinalAmount = .DocumentNetAmount
                    ' Sums the line local totals, which equal the line totals at rate 1.
                    .DocumentLocalItemTotalPrice = tblAcCusInvoiceD.Sum(Function(x) x.ItemLocalTotalPrice)

                    .DocumentLocalDiscountAmount = 0
                    .DocumentLocalNetAmount = .DocumentNetAmount
                    .DocumentLocalCentBalance = 0
                    .DocumentLocalFinalAmount = .DocumentNetAmount


                    ' The WithGST sums come from the rate-based line figures.
                    ' DocumentItemGSTAmount below sums the sheet's tax amounts instead.
                    .DocumentItemGrossTotalWithGST = tblAcCusInvoiceD.Sum(Function(x) x.ItemGrossTotalWithGST)
                    .DocumentItemGrossTotalWithoutGST = tblAcCusInvoiceD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                    .DocumentItemDiscountAmountWithGST = tblAcCusInvoiceD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                    .DocumentItemDiscountAmountWithoutGST = tblAcCusInvoiceD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                    .DocumentItemTotalPriceWithGST = tblAcCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentItemTotalPriceWithoutGST = tblAcCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                    .DocumentItemGSTAmount = tblAcCusInvoiceD.Sum(Function(x) x.ItemGSTAmount)
                    .DocumentItemLocalGSTAmount = tblAcCusInvoiceD.Sum(Function(x) x.ItemLocalGSTAmount)
                    .DocumentLocalItemGrossTotal = tblAcCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotal)
                    .DocumentLocalItemGrossTotalWithGST = tblAcCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                    .DocumentLocalItemGrossTotalWithoutGST = tblAcCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                    .DocumentLocalItemDiscountTotalWithGST = tblAcCusInvoiceD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                    .DocumentLocalItemDiscountTotalWithoutGST = tblAcCusInvoiceD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)
                    .EInvoiceDocumentTaxAmountPerTaxType = 0
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    .EInvoiceDocumentTaxExemptionDetails = String.Empty
                    .EInvoiceDocumentAmountExemptedFromTax = 0
                    ' The total discount sent to the e-invoice is the sum of line discounts
                    ' without tax. At rate 1 this equals DocumentItemDiscountTotal.
                    .EInvoiceTotalDiscountValue = .DocumentLocalItemDiscountTotalWithoutGST
                    .EInvoiceTotalFeeChargeAmount = 0
                    .EInvoiceRoundingAmount = 0

                    ' The e-invoice tax and net amounts come from the same sums. In the two-line
                    ' example they are 1.44 tax and 34.00 net.
                    .EInvoiceTotalTaxAmount = .DocumentItemGSTAmount
                    .EInvoiceTotalNetAmount = .DocumentItemTotalPriceWithoutGST
                    ' DocumentDiscountAmount is 0 here, so the total excluding tax equals the sum
                    ' of line totals without tax.
                    .EInvoiceTotalExcludingTax = .DocumentItemTotalPriceWithoutGST - .DocumentDiscountAmount
                    ' 34.00 plus 1.44 gives 35.44, the same as DocumentNetAmount. The total
                    ' including tax and the payable amount therefore agree.
                    .EInvoiceTotalIncludingTax = .EInvoiceTotalExcludingTax + .DocumentItemGSTAmount
                    .EInvoiceTotalPayableAmount = .DocumentFinalAmount
                    ' The outputs are assigned once per master row. The caller passes a single
                    ' row; with several rows, the last one would be returned.
                    paramAcCusInvoiceM = tblAcCusInvoiceM
                    paramAcCusInvoiceD = tblAcCusInvoiceD

                End With
            Next

            ' Reached only after every master row and every line passed. The ByRef outputs have
            ' been assigned by then.
            isOK = True

        Catch ex As Exception
            ' A date or amount that does not convert fails the document like a validation
            ' rejection, so the caller sends the file to Error. Any other exception lands here
            ' with paramError set but isHasError left False. The caller then throws it and the
            ' run stops.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                isHasError = True
                ErrorMsg = ex.Message
            End If
            ' paramError is set for every caught exception, including the reclassified ones. The
            ' caller checks isHasError first and does not use it for those.
            paramError = ex.Message
            isOK = False
        End Try

        Return isOK


    End Function

    ''' <summary>
    ''' Inserts the built header and lines as new rows through command-builder adapters. Buyer
    ''' identity, address and contact fields are taken from the Excel header row, not from the
    ''' model. Returns False with the exception message on any failure.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusInvoiceM As ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceM, ByRef paramMyAcCusInvoiceD As List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceD), ByRef paramError As String, ByRef paramAcCusInvoiceMFromExcel As DataTable) As Boolean

        Dim isSaved As Boolean = False

        ' Any failure, from the schema load to the commit, is reported as False with its message.
        ' The caller turns that into an exception.
        Try

            ' "WHERE 1 = 2" returns no rows, so Fill loads only the table schema.
            ' SqlCommandBuilder derives the INSERT command from that SELECT, so every row added
            ' below becomes an insert.
            Dim sqlTabMaster As String = "SELECT * FROM AcCusInvoiceM WHERE 1 = 2"
            Dim sqlTabDetail As String = "SELECT * FROM AcCusInvoiceD WHERE 1 = 2"

            ' This connection is separate from myConnection. Fill opens and closes it as needed;
            ' it is opened before the two updates so that both run in one transaction.
            Using myConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                ' Each command builder is tied to its adapter and supplies the INSERT that Update
                ' needs for the Added rows.
                Dim sqlDAMaster As New SqlClient.SqlDataAdapter(sqlTabMaster, myConn)
                Dim sqlCBMaster As New SqlClient.SqlCommandBuilder(sqlDAMaster)
                Dim sqlDADetail As New SqlClient.SqlDataAdapter(sqlTabDetail, myConn)
                Dim sqlCBDetail As New SqlClient.SqlCommandBuilder(sqlDADetail)

                'Header:
                '*******
                Dim tabMaster As New DataTable("AcCusInvoiceM")

                ' Fill opens and closes a closed connection by itself, so both schema loads happen
                ' before the explicit Open further down.
                sqlDAMaster.Fill(tabMaster)

                'Details:
                '********
                Dim tabDetail As New DataTable("AcCusInvoiceD")

                sqlDADetail.Fill(tabDetail)

                ' Columns of AcCusInvoiceM that are not assigned below keep the DataColumn default
                ' of a schema loaded by Fill, which is DBNull.
                Dim rowMaster As DataRow = tabMaster.NewRow()

                ' DoSyncData checks that this ID does not exist before calling here. This method
                ' itself inserts without checking.
                rowMaster("AcCusInvoiceMID") = paramMyAcCusInvoiceM.AcCusInvoiceMID
                rowMaster("AcCustomerID") = paramMyAcCusInvoiceM.AcCustomerID
                rowMaster("AcLocationID") = paramMyAcCusInvoiceM.AcLocationID
                rowMaster("DocumentDate") = paramMyAcCusInvoiceM.DocumentDate
                ' Defaults for an empty term or salesman. DoCalculate always sets CASH and NA.
                rowMaster("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcTermID), "CASH", paramMyAcCusInvoiceM.AcTermID)

                rowMaster("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcSalesmanID), "NA", paramMyAcCusInvoiceM.AcSalesmanID)
                ' The amounts are copied as DoCalculate summed them, with no further rounding.
                ' Unrounded line values such as 9.999 are handed to these columns as they are.
                rowMaster("DocumentItemGrossTotal") = paramMyAcCusInvoiceM.DocumentItemGrossTotal
                rowMaster("DocumentItemDiscountTotal") = paramMyAcCusInvoiceM.DocumentItemDiscountTotal
                rowMaster("DocumentItemTotalPrice") = paramMyAcCusInvoiceM.DocumentItemTotalPrice
                rowMaster("DocumentDiscountType") = paramMyAcCusInvoiceM.DocumentDiscountType
                rowMaster("DocumentDiscountAmount") = paramMyAcCusInvoiceM.DocumentDiscountAmount
                rowMaster("DocumentNetAmount") = paramMyAcCusInvoiceM.DocumentNetAmount
                rowMaster("DocumentCentBalance") = paramMyAcCusInvoiceM.DocumentCentBalance
                rowMaster("DocumentFinalAmount") = paramMyAcCusInvoiceM.DocumentFinalAmount
                rowMaster("AcCurrencyID") = paramMyAcCusInvoiceM.AcCurrencyID
                rowMaster("CurrencyRate") = paramMyAcCusInvoiceM.CurrencyRate
                rowMaster("DocumentLocalItemTotalPrice") = paramMyAcCusInvoiceM.DocumentLocalItemTotalPrice
                rowMaster("DocumentLocalDiscountAmount") = paramMyAcCusInvoiceM.DocumentLocalDiscountAmount
                rowMaster("DocumentLocalNetAmount") = paramMyAcCusInvoiceM.DocumentLocalNetAmount
                rowMaster("DocumentLocalCentBalance") = paramMyAcCusInvoiceM.DocumentLocalCentBalance
                rowMaster("DocumentLocalFinalAmount") = paramMyAcCusInvoiceM.DocumentLocalFinalAmount
                ' The remark and reference are the sheet text, empty when the cell was blank.
                rowMaster("RefDocumentNo") = paramMyAcCusInvoiceM.RefDocumentNo
                rowMaster("DocumentRemark") = paramMyAcCusInvoiceM.DocumentRemark
                rowMaster("ExtraRemark1") = paramMyAcCusInvoiceM.ExtraRemark1
                rowMaster("ExtraRemark2") = paramMyAcCusInvoiceM.ExtraRemark2
                rowMaster("ExtraRemark3") = paramMyAcCusInvoiceM.ExtraRemark3
                rowMaster("ExtraRemark4") = paramMyAcCusInvoiceM.ExtraRemark4
                rowMaster("DocumentNote") = paramMyAcCusInvoiceM.DocumentNote
                rowMaster("IsCancel") = paramMyAcCusInvoiceM.IsCancel
                rowMaster("DocumentYourReference") = paramMyAcCusInvoiceM.DocumentYourReference
                rowMaster("ShipToRemark") = paramMyAcCusInvoiceM.ShipToRemark
                rowMaster("ShipToShipVia") = paramMyAcCusInvoiceM.ShipToShipVia
                rowMaster("ShipToAddress1") = paramMyAcCusInvoiceM.ShipToAddress1
                rowMaster("ShipToAddress2") = paramMyAcCusInvoiceM.ShipToAddress2
                rowMaster("ShipToAddress3") = paramMyAcCusInvoiceM.ShipToAddress3
                rowMaster("ShipToAddress4") = paramMyAcCusInvoiceM.ShipToAddress4
                rowMaster("ShipToPhone1") = paramMyAcCusInvoiceM.ShipToPhone1
                rowMaster("ShipToPhone2") = paramMyAcCusInvoiceM.ShipToPhone2
                rowMaster("ShipToFax") = paramMyAcCusInvoiceM.ShipToFax
                rowMaster("ShipToContact1") = paramMyAcCusInvoiceM.ShipToContact1
                rowMaster("ShipToContact2") = paramMyAcCusInvoiceM.ShipToContact2
                rowMaster("ShipToAttention") = paramMyAcCusInvoiceM.ShipToAttention
                rowMaster("CreateBy") = paramMyAcCusInvoiceM.CreateBy
                rowMaster("CreateDate") = paramMyAcCusInvoiceM.CreateDate
                rowMaster("EditBy") = paramMyAcCusInvoiceM.EditBy
                rowMaster("EditDate") = paramMyAcCusInvoiceM.EditDate
                rowMaster("Stamp") = paramMyAcCusInvoiceM.Stamp
                rowMaster("AcCountryID") = paramMyAcCusInvoiceM.AcCountryID
                rowMaster("AcCompanyID") = paramMyAcCusInvoiceM.AcCompanyID
                rowMaster("IsEnableGST") = paramMyAcCusInvoiceM.IsEnableGST
                rowMaster("DocumentItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithGST
                rowMaster("DocumentItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithoutGST
                rowMaster("DocumentItemDiscountAmountWithGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithGST
                rowMaster("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST
                rowMaster("DocumentItemTotalPriceWithGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithGST
                rowMaster("DocumentItemTotalPriceWithoutGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithoutGST
                rowMaster("DocumentItemGSTAmount") = paramMyAcCusInvoiceM.DocumentItemGSTAmount
                rowMaster("DocumentItemLocalGSTAmount") = paramMyAcCusInvoiceM.DocumentItemLocalGSTAmount
                rowMaster("DocumentLocalItemGrossTotal") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotal
                rowMaster("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST
                rowMaster("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST
                rowMaster("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST
                rowMaster("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                rowMaster("AccountNoTrade") = paramMyAcCusInvoiceM.AccountNoTrade
                rowMaster("AcAccountDepartmentID") = paramMyAcCusInvoiceM.AcAccountDepartmentID
                rowMaster("AcAccountJobID") = paramMyAcCusInvoiceM.AcAccountJobID
                rowMaster("AccountNoDiscount") = paramMyAcCusInvoiceM.AccountNoDiscount
                rowMaster("AccountNoTax") = paramMyAcCusInvoiceM.AccountNoTax
                rowMaster("IsDepositTransaction") = paramMyAcCusInvoiceM.IsDepositTransaction
                rowMaster("AcCusSalesOrderMID") = paramMyAcCusInvoiceM.AcCusSalesOrderMID
                rowMaster("IsRoundCent") = paramMyAcCusInvoiceM.IsRoundCent
                rowMaster("ExportDeclarationNumber") = paramMyAcCusInvoiceM.ExportDeclarationNumber
                rowMaster("SubCompanyIsImport") = paramMyAcCusInvoiceM.SubCompanyIsImport
                rowMaster("SubCompanyActionBy") = paramMyAcCusInvoiceM.SubCompanyActionBy
                ' Nullable dates without a value are written as DBNull, and the same pattern
                ' repeats for every nullable date below.
                If Not paramMyAcCusInvoiceM.SubCompanyActionDate.HasValue Then
                    rowMaster("SubCompanyActionDate") = DBNull.Value
                Else
                    rowMaster("SubCompanyActionDate") = paramMyAcCusInvoiceM.SubCompanyActionDate
                End If
                rowMaster("IsEnableSVT") = paramMyAcCusInvoiceM.IsEnableSVT
                rowMaster("IsEnableSLT") = paramMyAcCusInvoiceM.IsEnableSLT
                rowMaster("SSTExemptionCertNumber") = paramMyAcCusInvoiceM.SSTExemptionCertNumber
                rowMaster("AcShippingMethodID") = paramMyAcCusInvoiceM.AcShippingMethodID
                ' The e-invoice flag, decided per document date in DoCalculate, is stored as Y or
                ' N.
                rowMaster("IsEnableEInvoiceMYS") = paramMyAcCusInvoiceM.IsEnableEInvoiceMYS
                rowMaster("AcEInvoiceDocumentFlowID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentFlowID
                rowMaster("AcEInvoiceDocumentStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentStatusID
                rowMaster("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentOverallStatusID
                If Not paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom.HasValue Then
                    rowMaster("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    rowMaster("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If Not paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo.HasValue Then
                    rowMaster("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    rowMaster("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If Not paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate.HasValue Then
                    rowMaster("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    rowMaster("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom.HasValue Then
                    rowMaster("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    rowMaster("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo.HasValue Then
                    rowMaster("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    rowMaster("EInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate.HasValue Then
                    rowMaster("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom.HasValue Then
                    rowMaster("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    rowMaster("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo.HasValue Then
                    rowMaster("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    rowMaster("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom.HasValue Then
                    rowMaster("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    rowMaster("EInvoiceEligibleCancelDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo.HasValue Then
                    rowMaster("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    rowMaster("EInvoiceEligibleCancelDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo
                End If
                rowMaster("IsConsolidatedEInvoice") = paramMyAcCusInvoiceM.IsConsolidatedEInvoice
                rowMaster("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber_Consolidated
                rowMaster("EInvoiceRegName_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegName_Supplier
                ' The buyer fields in this block come from the first row of the deduplicated Excel
                ' master table, not from the CASH customer record that DoCalculate loaded into the
                ' model. Buyer fields not taken from Excel here keep the customer's values: the
                ' Malaysian flag and the NRIC, passport, BRN and army numbers. The buyer SST
                ' number is written as the raw Excel value, so the "NA" fallback set in
                ' DoCalculate does not reach the database.
                rowMaster("EInvoiceRegName_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegName_Buyer")
                rowMaster("EInvoiceRegTIN_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Supplier
                rowMaster("EInvoiceRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Supplier
                rowMaster("EInvoiceSupplierIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceSupplierIsMalaysian
                rowMaster("EInvoiceSupplierRegType") = paramMyAcCusInvoiceM.EInvoiceSupplierRegType
                rowMaster("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_NRIC
                rowMaster("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT
                rowMaster("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_BRN
                rowMaster("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_ARMY
                rowMaster("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier
                rowMaster("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier
                rowMaster("EInvoiceRegEmail_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Supplier
                rowMaster("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier
                rowMaster("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier
                rowMaster("EInvoiceRegTIN_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegTIN_Buyer")
                rowMaster("EInvoiceRegNumber_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegNumber_Buyer")
                rowMaster("EInvoiceBuyerIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceBuyerIsMalaysian
                rowMaster("EInvoiceBuyerRegType") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceBuyerRegType")
                rowMaster("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_NRIC
                rowMaster("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT
                rowMaster("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_BRN
                rowMaster("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_ARMY
                rowMaster("EInvoiceRegSSTNumber_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegSSTNumber_Buyer")
                rowMaster("EInvoiceRegEmail_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegEmail_Buyer")

                rowMaster("EInvoiceAddressLine0_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Supplier
                rowMaster("EInvoiceAddressLine1_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Supplier
                rowMaster("EInvoiceAddressLine2_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Supplier
                rowMaster("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Supplier
                rowMaster("EInvoiceAddressCityName_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Supplier
                rowMaster("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Supplier
                rowMaster("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Supplier

                rowMaster("EInvoiceAddressLine0_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceAddressLine0_Buyer")
                rowMaster("EInvoiceAddressLine1_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceAddressLine1_Buyer")
                rowMaster("EInvoiceAddressLine2_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceAddressLine2_Buyer")
                rowMaster("EInvoiceAddressPostalZone_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceAddressPostalZone_Buyer")
                rowMaster("EInvoiceAddressCityName_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceAddressCityName_Buyer")
                rowMaster("AcEInvoiceAddressStateID_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("AcEInvoiceAddressStateID_Buyer")
                rowMaster("AcEInvoiceAddressCountryID_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("AcEInvoiceAddressCountryID_Buyer")


                rowMaster("EInvoiceRegContactNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Supplier
                rowMaster("EInvoiceRegContactNumber_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegContactNumber_Buyer")

                rowMaster("EInvoiceVersion") = paramMyAcCusInvoiceM.EInvoiceVersion
                rowMaster("AcEInvoiceDocumentTypeID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentTypeID
                rowMaster("EInvoiceDocumentNumber") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber
                rowMaster("EInvoiceValidationUUID_Original") = paramMyAcCusInvoiceM.EInvoiceValidationUUID_Original
                rowMaster("EInvoiceCancelReason") = paramMyAcCusInvoiceM.EInvoiceCancelReason
                rowMaster("EInvoiceDate") = paramMyAcCusInvoiceM.EInvoiceDate
                ' The stored e-invoice time is the one DoCalculate composed: the date from the
                ' sheet and the clock time of the import.
                rowMaster("EInvoiceDateTime") = paramMyAcCusInvoiceM.EInvoiceDateTime
                rowMaster("EInvoiceIssuerDigitalSignature") = paramMyAcCusInvoiceM.EInvoiceIssuerDigitalSignature
                rowMaster("AcEInvoiceCurrencyID") = paramMyAcCusInvoiceM.AcEInvoiceCurrencyID
                rowMaster("EInvoiceCurrencyRate") = paramMyAcCusInvoiceM.EInvoiceCurrencyRate
                rowMaster("AcEInvoiceBillingFrequencyID") = paramMyAcCusInvoiceM.AcEInvoiceBillingFrequencyID
                If Not paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate.HasValue Then
                    rowMaster("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceBillingPeriodStartDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate.HasValue Then
                    rowMaster("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceBillingPeriodEndDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate
                End If
                ' Stores the fixed document-level tax type code set by DoCalculate.
                rowMaster("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusInvoiceM.AcEInvoiceItemTaxTypeID_Document
                rowMaster("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType
                rowMaster("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                rowMaster("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails
                rowMaster("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax
                rowMaster("EInvoiceTotalExcludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalExcludingTax
                rowMaster("EInvoiceTotalIncludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalIncludingTax
                rowMaster("EInvoiceTotalNetAmount") = paramMyAcCusInvoiceM.EInvoiceTotalNetAmount
                rowMaster("EInvoiceTotalDiscountValue") = paramMyAcCusInvoiceM.EInvoiceTotalDiscountValue
                rowMaster("EInvoiceTotalFeeChargeAmount") = paramMyAcCusInvoiceM.EInvoiceTotalFeeChargeAmount
                rowMaster("EInvoiceTotalTaxAmount") = paramMyAcCusInvoiceM.EInvoiceTotalTaxAmount
                rowMaster("EInvoiceTotalPayableAmount") = paramMyAcCusInvoiceM.EInvoiceTotalPayableAmount
                rowMaster("EInvoiceRoundingAmount") = paramMyAcCusInvoiceM.EInvoiceRoundingAmount
                rowMaster("AcEInvoicePaymentModeID") = paramMyAcCusInvoiceM.AcEInvoicePaymentModeID
                rowMaster("EInvoiceSupplierBankAccountNumber") = paramMyAcCusInvoiceM.EInvoiceSupplierBankAccountNumber
                rowMaster("EInvoicePaymentTerms") = paramMyAcCusInvoiceM.EInvoicePaymentTerms
                rowMaster("EInvoicePrePaymentAmount") = paramMyAcCusInvoiceM.EInvoicePrePaymentAmount
                If Not paramMyAcCusInvoiceM.EInvoicePrePaymentDate.HasValue Then
                    rowMaster("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    rowMaster("EInvoicePrePaymentDate") = paramMyAcCusInvoiceM.EInvoicePrePaymentDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime.HasValue Then
                    rowMaster("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    rowMaster("EInvoicePrePaymentDateTime") = paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime
                End If
                rowMaster("EInvoicePrePaymentReferenceNumber") = paramMyAcCusInvoiceM.EInvoicePrePaymentReferenceNumber
                rowMaster("EInvoiceBillReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceBillReferenceNumber
                rowMaster("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusInvoiceM.EInvoiceIsShippingRecipientApplicable
                rowMaster("EInvoiceIsBillingSameAsShipping") = paramMyAcCusInvoiceM.EInvoiceIsBillingSameAsShipping
                rowMaster("EInvoiceShippingRecipientName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientName
                rowMaster("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine0
                rowMaster("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine1
                rowMaster("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine2
                rowMaster("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone
                rowMaster("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressCityName
                rowMaster("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient
                rowMaster("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient
                rowMaster("EInvoiceShippingRecipientTIN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientTIN
                rowMaster("EInvoiceShippingRecipientRegNumber") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber
                rowMaster("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientIsMalaysian
                rowMaster("EInvoiceShippingRecipientRegType") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegType
                rowMaster("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC
                rowMaster("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT
                rowMaster("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN
                rowMaster("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY
                rowMaster("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormReferenceNumber
                rowMaster("EInvoiceIncoterms") = paramMyAcCusInvoiceM.EInvoiceIncoterms
                rowMaster("EInvoiceFreeTradeAgreement") = paramMyAcCusInvoiceM.EInvoiceFreeTradeAgreement
                rowMaster("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter
                rowMaster("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber
                rowMaster("EInvoiceAdditionalDiscountAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalDiscountAmount
                rowMaster("EInvoiceAdditionalFeeAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalFeeAmount
                rowMaster("EInvoiceOtherChargesIsEnabled") = paramMyAcCusInvoiceM.EInvoiceOtherChargesIsEnabled
                rowMaster("EInvoiceOtherChargesAmount") = paramMyAcCusInvoiceM.EInvoiceOtherChargesAmount
                rowMaster("EInvoiceOtherChargesReason") = paramMyAcCusInvoiceM.EInvoiceOtherChargesReason
                rowMaster("EInvoiceSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionUUID
                rowMaster("EInvoiceValidationUUID") = paramMyAcCusInvoiceM.EInvoiceValidationUUID
                If Not paramMyAcCusInvoiceM.EInvoiceValidationDateTime.HasValue Then
                    rowMaster("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    rowMaster("EInvoiceValidationDateTime") = paramMyAcCusInvoiceM.EInvoiceValidationDateTime
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceValidationDate.HasValue Then
                    rowMaster("EInvoiceValidationDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceValidationDate") = paramMyAcCusInvoiceM.EInvoiceValidationDate
                End If
                rowMaster("EInvoiceValidationLink") = paramMyAcCusInvoiceM.EInvoiceValidationLink
                rowMaster("EInvoiceSubmissionDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentUUID
                rowMaster("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                rowMaster("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentIsRejected
                rowMaster("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode
                rowMaster("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage
                rowMaster("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget
                rowMaster("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If Not paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate.HasValue Then
                    rowMaster("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate
                End If
                rowMaster("EInvoiceSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBy
                rowMaster("EInvoiceSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBody
                If Not paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate.HasValue Then
                    rowMaster("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate
                End If
                rowMaster("EInvoiceSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBy
                rowMaster("EInvoiceSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBody
                rowMaster("EInvoiceSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseIsError
                rowMaster("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode
                rowMaster("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorCode
                rowMaster("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorMessage
                rowMaster("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorTarget
                rowMaster("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorDetails
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate.HasValue Then
                    rowMaster("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceGetSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate
                End If
                rowMaster("EInvoiceGetSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBy
                rowMaster("EInvoiceGetSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBody
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate.HasValue Then
                    rowMaster("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceGetSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate
                End If
                rowMaster("EInvoiceGetSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBy
                rowMaster("EInvoiceGetSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBody
                rowMaster("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseIsError
                rowMaster("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                rowMaster("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode
                rowMaster("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage
                rowMaster("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget
                rowMaster("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails
                rowMaster("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID
                rowMaster("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived.HasValue Then
                    rowMaster("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    rowMaster("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                rowMaster("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus
                rowMaster("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID
                rowMaster("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                rowMaster("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID
                rowMaster("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID
                rowMaster("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName
                rowMaster("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                rowMaster("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                rowMaster("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName
                rowMaster("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID
                rowMaster("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued.HasValue Then
                    rowMaster("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    rowMaster("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived.HasValue Then
                    rowMaster("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    rowMaster("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated.HasValue Then
                    rowMaster("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    rowMaster("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                rowMaster("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales
                rowMaster("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                rowMaster("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount
                rowMaster("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal
                rowMaster("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime.HasValue Then
                    rowMaster("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    rowMaster("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime.HasValue Then
                    rowMaster("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    rowMaster("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                rowMaster("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason
                rowMaster("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If Not paramMyAcCusInvoiceM.EInvoiceCancelRequestDate.HasValue Then
                    rowMaster("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceCancelRequestDate") = paramMyAcCusInvoiceM.EInvoiceCancelRequestDate
                End If
                rowMaster("EInvoiceCancelRequestBy") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBy
                rowMaster("EInvoiceCancelRequestBody") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBody
                If Not paramMyAcCusInvoiceM.EInvoiceCancelResponseDate.HasValue Then
                    rowMaster("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceCancelResponseDate") = paramMyAcCusInvoiceM.EInvoiceCancelResponseDate
                End If
                rowMaster("EInvoiceCancelResponseBy") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBy
                rowMaster("EInvoiceCancelResponseBody") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBody
                rowMaster("EInvoiceCancelResponseIsError") = paramMyAcCusInvoiceM.EInvoiceCancelResponseIsError
                rowMaster("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode
                rowMaster("EInvoiceCancelResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorCode
                rowMaster("EInvoiceCancelResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorMessage
                rowMaster("EInvoiceCancelResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorTarget
                rowMaster("EInvoiceCancelResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorDetails
                rowMaster("EInvoiceProcessStamp") = paramMyAcCusInvoiceM.EInvoiceProcessStamp
                rowMaster("EInvoiceProcessName") = paramMyAcCusInvoiceM.EInvoiceProcessName
                rowMaster("EInvoiceProcessBy") = paramMyAcCusInvoiceM.EInvoiceProcessBy
                If Not paramMyAcCusInvoiceM.EInvoiceProcessStartDate.HasValue Then
                    rowMaster("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceProcessStartDate") = paramMyAcCusInvoiceM.EInvoiceProcessStartDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceProcessEndDate.HasValue Then
                    rowMaster("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceProcessEndDate") = paramMyAcCusInvoiceM.EInvoiceProcessEndDate
                End If
                rowMaster("EInvoiceProcessLog") = paramMyAcCusInvoiceM.EInvoiceProcessLog
                rowMaster("EInvoiceSEPSelfServiceUrl") = paramMyAcCusInvoiceM.EInvoiceSEPSelfServiceUrl
                rowMaster("EInvoiceMatchType") = paramMyAcCusInvoiceM.EInvoiceMatchType
                rowMaster("EInvoiceMatchDocumentNo") = paramMyAcCusInvoiceM.EInvoiceMatchDocumentNo
                rowMaster("EInvoiceMatchReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceMatchReferenceNumber

                ' Adding the row marks it as Added, so the master adapter's Update sends an INSERT
                ' for it.
                tabMaster.Rows.Add(rowMaster)


                ' Lines are added in list order, which is sheet order, with their ItemNo values
                ' already set.
                For Each tblRowDetail In paramMyAcCusInvoiceD

                    Dim rowDetail As DataRow = tabDetail.NewRow()

                    rowDetail("AcCusInvoiceDID") = tblRowDetail.AcCusInvoiceDID
                    rowDetail("AcCusInvoiceMID") = tblRowDetail.AcCusInvoiceMID
                    rowDetail("ItemNo") = tblRowDetail.ItemNo
                    rowDetail("ItemDisplaySeq") = tblRowDetail.ItemDisplaySeq
                    rowDetail("AcCompanyID") = tblRowDetail.AcCompanyID
                    rowDetail("AcStockID") = tblRowDetail.AcStockID
                    rowDetail("AcStockUOMID") = tblRowDetail.AcStockUOMID
                    rowDetail("ItemUnitPrice") = tblRowDetail.ItemUnitPrice
                    rowDetail("ItemQuantity") = tblRowDetail.ItemQuantity
                    ' The stored line gross is the unrounded product of price and quantity from
                    ' DoCalculate.
                    rowDetail("ItemGrossTotal") = tblRowDetail.ItemGrossTotal
                    ' Strings that are Nothing go in as DBNull; empty strings are stored as empty.
                    rowDetail("ItemDiscountType") = If(tblRowDetail.ItemDiscountType Is Nothing, DBNull.Value, tblRowDetail.ItemDiscountType)
                    rowDetail("ItemDiscountAmount") = tblRowDetail.ItemDiscountAmount
                    rowDetail("ItemTotalPrice") = tblRowDetail.ItemTotalPrice
                    rowDetail("ItemCurrencyRate") = tblRowDetail.ItemCurrencyRate
                    rowDetail("ItemLocalGrossTotal") = tblRowDetail.ItemLocalGrossTotal
                    rowDetail("ItemLocalDiscountAmount") = tblRowDetail.ItemLocalDiscountAmount
                    rowDetail("ItemLocalTotalPrice") = tblRowDetail.ItemLocalTotalPrice
                    ' ItemRemark1 keeps the full description text. Only EInvoiceItemDescription is
                    ' capped.
                    rowDetail("ItemRemark1") = If(tblRowDetail.ItemRemark1 Is Nothing, DBNull.Value, tblRowDetail.ItemRemark1)
                    rowDetail("ItemRemark2") = If(tblRowDetail.ItemRemark2 Is Nothing, DBNull.Value, tblRowDetail.ItemRemark2)
                    rowDetail("MatchIsActive") = tblRowDetail.MatchIsActive
                    rowDetail("MatchType") = If(tblRowDetail.MatchType Is Nothing, DBNull.Value, tblRowDetail.MatchType)
                    rowDetail("MatchDocumentNo") = If(tblRowDetail.MatchDocumentNo Is Nothing, DBNull.Value, tblRowDetail.MatchDocumentNo)
                    rowDetail("MatchItemNo") = tblRowDetail.MatchItemNo
                    rowDetail("CreateBy") = If(tblRowDetail.CreateBy Is Nothing, DBNull.Value, tblRowDetail.CreateBy)
                    rowDetail("CreateDate") = If(tblRowDetail.CreateDate Is Nothing, DBNull.Value, tblRowDetail.CreateDate)
                    rowDetail("EditBy") = If(tblRowDetail.EditBy Is Nothing, DBNull.Value, tblRowDetail.EditBy)
                    rowDetail("EditDate") = If(tblRowDetail.EditDate Is Nothing, DBNull.Value, tblRowDetail.EditDate)
                    rowDetail("Stamp") = tblRowDetail.Stamp
                    ' Lines with a blank TaxType store an empty AcTaxID rather than DBNull,
                    ' because DoCalculate gives them empty text, not Nothing.
                    rowDetail("AcTaxID") = If(tblRowDetail.AcTaxID Is Nothing, DBNull.Value, tblRowDetail.AcTaxID)
                    rowDetail("ItemIsGSTInclusive") = tblRowDetail.ItemIsGSTInclusive
                    rowDetail("ItemIsCapitalGoods") = tblRowDetail.ItemIsCapitalGoods
                    rowDetail("ItemGSTPercent") = tblRowDetail.ItemGSTPercent
                    rowDetail("ItemUnitPriceInput") = tblRowDetail.ItemUnitPriceInput
                    rowDetail("ItemUnitPriceWithGST") = tblRowDetail.ItemUnitPriceWithGST
                    rowDetail("ItemUnitPriceWithoutGST") = tblRowDetail.ItemUnitPriceWithoutGST
                    rowDetail("ItemGrossTotalWithGST") = tblRowDetail.ItemGrossTotalWithGST
                    rowDetail("ItemGrossTotalWithoutGST") = tblRowDetail.ItemGrossTotalWithoutGST
                    rowDetail("ItemDiscountAmountWithGST") = tblRowDetail.ItemDiscountAmountWithGST
                    rowDetail("ItemDiscountAmountWithoutGST") = tblRowDetail.ItemDiscountAmountWithoutGST
                    rowDetail("ItemTotalPriceWithGST") = tblRowDetail.ItemTotalPriceWithGST
                    rowDetail("ItemTotalPriceWithoutGST") = tblRowDetail.ItemTotalPriceWithoutGST
                    rowDetail("ItemGSTAmount") = tblRowDetail.ItemGSTAmount
                    rowDetail("ItemLocalGSTAmount") = tblRowDetail.ItemLocalGSTAmount
                    rowDetail("ItemLocalGrossTotalWithGST") = tblRowDetail.ItemLocalGrossTotalWithGST
                    rowDetail("ItemLocalGrossTotalWithoutGST") = tblRowDetail.ItemLocalGrossTotalWithoutGST
                    rowDetail("ItemLocalDiscountAmountWithGST") = tblRowDetail.ItemLocalDiscountAmountWithGST
                    rowDetail("ItemLocalDiscountAmountWithoutGST") = tblRowDetail.ItemLocalDiscountAmountWithoutGST
                    rowDetail("ItemLocalTotalPriceWithGST") = tblRowDetail.ItemLocalTotalPriceWithGST
                    rowDetail("ItemLocalTotalPriceWithoutGST") = tblRowDetail.ItemLocalTotalPriceWithoutGST
                    rowDetail("AccountNoItem") = tblRowDetail.AccountNoItem
                    rowDetail("AccountNoGST") = tblRowDetail.AccountNoGST
                    rowDetail("AcAccountDepartmentID") = tblRowDetail.AcAccountDepartmentID
                    rowDetail("AcAccountJobID") = tblRowDetail.AcAccountJobID
                    rowDetail("AcDocumentChannelID") = If(tblRowDetail.AcDocumentChannelID Is Nothing, DBNull.Value, tblRowDetail.AcDocumentChannelID)
                    rowDetail("AcDocumentChannelStoreID") = If(tblRowDetail.AcDocumentChannelStoreID Is Nothing, DBNull.Value, tblRowDetail.AcDocumentChannelStoreID)
                    rowDetail("AcDocumentChannelOrderID") = If(tblRowDetail.AcDocumentChannelOrderID Is Nothing, DBNull.Value, tblRowDetail.AcDocumentChannelOrderID)
                    rowDetail("AcDocumentChannelOrderItemID") = If(tblRowDetail.AcDocumentChannelOrderItemID Is Nothing, DBNull.Value, tblRowDetail.AcDocumentChannelOrderItemID)
                    ' A line's salesman falls back to the header's, then to "NA". DoCalculate sets
                    ' line salesmen to empty and the header's to NA, so imported lines get NA.
                    rowDetail("AcSalesmanID") = If(Not String.IsNullOrEmpty(tblRowDetail.AcSalesmanID), tblRowDetail.AcSalesmanID, If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcSalesmanID), "NA", paramMyAcCusInvoiceM.AcSalesmanID))
                    rowDetail("AcSalesmanID02") = If(tblRowDetail.AcSalesmanID02 Is Nothing, DBNull.Value, tblRowDetail.AcSalesmanID02)
                    rowDetail("SalesmanCommissionAmount") = tblRowDetail.SalesmanCommissionAmount
                    rowDetail("SalesmanCommissionAmount02") = tblRowDetail.SalesmanCommissionAmount02
                    rowDetail("AcTariffID") = If(tblRowDetail.AcTariffID Is Nothing, DBNull.Value, tblRowDetail.AcTariffID)
                    rowDetail("AcDocumentMarketplaceOrderID") = If(tblRowDetail.AcDocumentMarketplaceOrderID Is Nothing, DBNull.Value, tblRowDetail.AcDocumentMarketplaceOrderID)
                    rowDetail("AcDocumentMarketplaceChannelName") = If(tblRowDetail.AcDocumentMarketplaceChannelName Is Nothing, DBNull.Value, tblRowDetail.AcDocumentMarketplaceChannelName)
                    rowDetail("StockBarcode") = If(tblRowDetail.StockBarcode Is Nothing, DBNull.Value, tblRowDetail.StockBarcode)
                    rowDetail("ItemRemark3") = If(tblRowDetail.ItemRemark3 Is Nothing, DBNull.Value, tblRowDetail.ItemRemark3)
                    rowDetail("AcEInvoiceItemClassificationID") = If(tblRowDetail.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, tblRowDetail.AcEInvoiceItemClassificationID)
                    ' Already capped at 300 characters in DoCalculate and written as it is.
                    rowDetail("EInvoiceItemDescription") = tblRowDetail.EInvoiceItemDescription
                    rowDetail("EInvoiceItemUnitPrice") = tblRowDetail.EInvoiceItemUnitPrice
                    ' The padded two-character code is stored as it left DoCalculate.
                    rowDetail("AcEInvoiceItemTaxTypeID") = tblRowDetail.AcEInvoiceItemTaxTypeID
                    rowDetail("EInvoiceItemTaxRate") = tblRowDetail.EInvoiceItemTaxRate
                    rowDetail("EInvoiceItemTaxAmount") = tblRowDetail.EInvoiceItemTaxAmount
                    rowDetail("EInvoiceItemTaxExemptionDetails") = If(tblRowDetail.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, tblRowDetail.EInvoiceItemTaxExemptionDetails)
                    rowDetail("EInvoiceItemAmountExemptedFromTax") = tblRowDetail.EInvoiceItemAmountExemptedFromTax
                    rowDetail("EInvoiceItemSubTotal") = tblRowDetail.EInvoiceItemSubTotal
                    rowDetail("EInvoiceItemTotalExcludingTax") = tblRowDetail.EInvoiceItemTotalExcludingTax
                    rowDetail("EInvoiceItemQuantity") = tblRowDetail.EInvoiceItemQuantity
                    rowDetail("EInvoiceItemMeasurement") = If(tblRowDetail.EInvoiceItemMeasurement Is Nothing, DBNull.Value, tblRowDetail.EInvoiceItemMeasurement)
                    rowDetail("EInvoiceItemDiscountRate") = tblRowDetail.EInvoiceItemDiscountRate
                    rowDetail("EInvoiceItemDiscountAmount") = tblRowDetail.EInvoiceItemDiscountAmount
                    rowDetail("EInvoiceItemFeeChargeRate") = tblRowDetail.EInvoiceItemFeeChargeRate
                    rowDetail("EInvoiceItemFeeChargeAmount") = tblRowDetail.EInvoiceItemFeeChargeAmount
                    rowDetail("EInvoiceItemProductTariffCode") = If(tblRowDetail.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, tblRowDetail.EInvoiceItemProductTariffCode)
                    rowDetail("AcEInvoiceItemOriginCountryID") = If(tblRowDetail.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, tblRowDetail.AcEInvoiceItemOriginCountryID)
                    rowDetail("AcINCardPointExemptID") = If(tblRowDetail.AcINCardPointExemptID Is Nothing, DBNull.Value, tblRowDetail.AcINCardPointExemptID)

                    tabDetail.Rows.Add(rowDetail)

                Next

                ' The header is inserted before the lines, which carry its AcCusInvoiceMID. The
                ' two updates run in one transaction. If the detail update throws, the header
                ' insert is rolled back, and the method returns False with the exception message.
                myConn.Open()
                ' The Using block disposes the transaction. If Commit is not reached, disposing an
                ' uncommitted SqlTransaction rolls it back.
                Using myTrans As SqlClient.SqlTransaction = myConn.BeginTransaction()
                    ' The commands generated by the command builders take their transaction from
                    ' the adapter's SelectCommand, so setting it here puts the inserts in this
                    ' transaction.
                    sqlDAMaster.SelectCommand.Transaction = myTrans
                    sqlDADetail.SelectCommand.Transaction = myTrans
                    sqlDAMaster.Update(tabMaster)
                    sqlDADetail.Update(tabDetail)
                    ' Commit runs only when both updates succeeded. Afterwards the rows are
                    ' committed and visible to the posting step, which opens its own connection.
                    myTrans.Commit()
                End Using

            End Using

            isSaved = True

        Catch ex As Exception
            ' The message goes back to DoSyncData, which throws it and stops the run.
            paramError = ex.Message
            isSaved = False
        End Try

        Return isSaved

    End Function

    ''' <summary>
    ''' Posts a saved invoice by running the stored procedure pfPostCusInvoiceEInvoice with its ID
    ''' on a connection of its own. Returns False with the exception message on failure.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusInvoiceM As ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceM, ByRef paramError As String) As Boolean

        Dim isPosted As Boolean = False

        Try

            ' A connection of its own, opened after the save's connection has been disposed, so
            ' the procedure runs against the committed header and lines.
            Using myConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                myConn.Open()

                'Execute Posting Transaction
                Dim cmdCommand As New SqlClient.SqlCommand("EXEC pfPostCusInvoiceEInvoice @AcCusInvoiceMID", myConn)
                cmdCommand.CommandType = CommandType.Text
                ' The procedure gets 600 seconds, ten minutes, before SqlClient raises a timeout
                ' exception.
                cmdCommand.CommandTimeout = 600
                ' AddWithValue infers the SQL type from the .NET string, so the ID is sent as
                ' NVarChar.
                cmdCommand.Parameters.AddWithValue("AcCusInvoiceMID", paramMyAcCusInvoiceM.AcCusInvoiceMID)
                ' The procedure's result is not read. Success here means only that it ran without
                ' raising an error within the timeout.
                cmdCommand.ExecuteNonQuery()

                myConn.Close()

            End Using

            isPosted = True

        Catch ex As Exception
            ' The procedure's error text, or the timeout message, becomes the message thrown in
            ' DoSyncData. The invoice stays saved.
            paramError = ex.Message
            isPosted = False
        End Try

        Return isPosted

    End Function

    ''' <summary>
    ''' Lists every column the import reads. Both ToTable projections in DoSyncData name only
    ''' columns from this list, so a file that passes the column check cannot fail there for a
    ''' missing column. A column added to either projection must be added here too.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()

        With FExpectedColumnList

            ' The list is a field kept between runs. Clearing it first stops names from piling up,
            ' which would otherwise report each missing column once for every earlier run.
            .Clear()
            ' The document key and date, read from the deduplicated header row of each document.
            .Add("AcCusInvoiceMID")
            .Add("DocumentDate")
            ' Line columns read by DoCalculate for each line: description, price, quantity,
            ' totals, discount, tax and the two e-invoice codes.
            .Add("ItemRemark1")
            .Add("ItemUnitPrice")
            .Add("ItemQuantity")
            .Add("ItemGrossTotal")
            .Add("ItemDiscountAmount")
            .Add("TaxType")
            .Add("ItemTaxAmount")
            .Add("ItemTotalPrice")
            .Add("AcEInvoiceItemClassificationID")
            .Add("AcEInvoiceItemTaxTypeID")

            ' Buyer columns that DoSaveToDatabase copies from the sheet into the saved header.
            .Add("EInvoiceRegName_Buyer")
            .Add("EInvoiceRegTIN_Buyer")

            .Add("EInvoiceRegNumber_Buyer")
            .Add("EInvoiceBuyerRegType")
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
            ' The header remark and reference, then the third line remark. There are 29 names in
            ' all: the union of the 21-column header projection and the 11-column line projection,
            ' which share three columns.
            .Add("DocumentRemark")
            .Add("RefDocumentNo")
            .Add("ItemRemark3")
        End With

    End Sub
    ''' <summary>
    ''' Adds each expected column missing from the first table to paramColumnsNotFound. If the data
    ''' set has no table, Tables(0) throws and the catch returns False with the list still empty, so
    ''' the caller logs an invalid format without naming any column.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean

        Dim isValid As Boolean = False

        Try

            ' Counts misses so that the result is decided only after all names are checked. The
            ' loop does not stop at the first miss, so the caller can report every missing column
            ' at once.
            Dim countNotExists As Integer = 0

            For Each itemColumn In FExpectedColumnList
                ' The lookup by name ignores letter case, so a heading typed as taxtype still
                ' matches TaxType.
                If dsExcelImported.Tables(0).Columns.IndexOf(itemColumn) < 0 Then
                    countNotExists += 1
                    paramColumnsNotFound.Add(itemColumn)
                End If
            Next

            ' The list argument is appended to, not cleared. The caller passes a new list for each
            ' file.
            If countNotExists = 0 Then
                isValid = True
            Else
                isValid = False
            End If

        Catch ex As Exception
            isValid = False
        End Try

        Return isValid

    End Function
End Class
