' Imports supplier invoices from spreadsheet files in the task's import folder into the database
' and posts each new one. DoSyncData takes the matching files in sorted order, rejects any sheet
' missing a column listed by DoInit_ExpectedColumnList, and handles each distinct AcSupInvoiceMID
' in the sheet on its own. For a number not yet in the database, DoCalculate checks the lines and
' builds the header and line objects, DoSaveToDatabase inserts them in one transaction, and
' DoPostingTransaction runs the posting procedure. DoCalculate reports a failed check through the
' isHasError and ErrorMsg fields, which DoSyncData reads and clears. isMoveToError then sends the
' file to the Error folder instead of Processed.
Imports System.Data.SqlClient
Imports System.Text
Imports ValbeRo.EldeNix.DynaMod.Models

''' <summary>
''' Per-run state shared between the methods lives in the four fields below. DoSyncData rebuilds or
''' resets each one before use, so the same instance can run again without carrying values over.
''' </summary>
Public Class SmartIntegrationTaskRun_BRAVATEC_IMPORT_SUP_INVOICE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Replaced by a new connection object at the start of every DoSyncData run. The company
    ''' settings, the AcSupplier object and the currency and tax lookups in DoCalculate use it.
    ''' DoSaveToDatabase and DoPostingTransaction open their own connections from the same
    ''' connection string.
    ''' </summary>
    Private myConnection As New SqlConnection

    ''' <summary>
    ''' Names of the columns every sheet must have. DoInit_ExpectedColumnList clears and refills it
    ''' at the start of each run, and IsValidExcelColumns compares each file's first table against
    ''' it.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)

    'Handle IMport Error
    Private isHasError As Boolean = 0
    ''' <summary>
    ''' Together with isHasError above, ErrorMsg carries a failed check out of DoCalculate:
    ''' DoCalculate sets both and returns False, usually without filling its paramError. DoSyncData
    ''' tests isHasError before the return value, logs ErrorMsg, and clears both so the next
    ''' document starts clean.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Set by DoSyncData when any document of the current file fails a check. At the end of that
    ''' file it selects the Error folder over Processed and is then cleared.
    ''' </summary>
    Private isMoveToError As Boolean = 0

#Region "INIT"
    ''' <summary>
    ''' Hands the trigger method to the base class with no steps of its own; the import work itself
    ''' is in DoSyncData.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        '1. RUN PROCESS
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        ' Identifies this task to the base class as BRAVATEC_IMPORT_SUP_INVOICE.
        Me.AcIntegrationTaskMID = IntegrationTaskEnum.BRAVATEC_IMPORT_SUP_INVOICE
    End Sub

#End Region

    ''' <summary>
    ''' Runs one import pass over every matching file. Each file's sheet is read and rejected as a
    ''' whole when columns are missing; otherwise it is split by AcSupInvoiceMID. Numbers already in
    ''' the database are skipped. The rest are checked and built by DoCalculate, inserted by
    ''' DoSaveToDatabase and posted by DoPostingTransaction. The file then goes to the Error or
    ''' Processed folder, and SyncStatus ends as Success or Failed. A failed save or post, or an
    ''' unexpected exception inside DoCalculate, stops the whole pass in the outer handler.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base implementation runs before anything here, including the reset of the shared
        ' fields below.
        MyBase.DoSyncData()

        'SMART-1145 Reset Default for the variable
        isHasError = 0
        ' The shared fields are cleared because a run that ended in the outer handler can leave
        ' isMoveToError True, and that would send this run's first file to Error even without a
        ' failed check. Assigning 0 to these Boolean fields makes them False.
        ErrorMsg = ""
        isMoveToError = 0

        'Begin Syncing
        '-------------
        Dim StartDateString As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim totalAffectedRows As Integer = 0
        Dim myNewGuid As String = String.Empty

        ' The expected column list is rebuilt before the first file is checked, so every file in
        ' the run is compared with the same list.
        DoInit_ExpectedColumnList()

        ' A new connection object for each run, from the same connection string that saving and
        ' posting use. It is not opened here; a SqlDataAdapter fill on a closed connection opens
        ' it and closes it again afterwards.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)


        ' Built once per run and passed into DoCalculate for every document. DoCalculate reads the
        ' location, the ledger accounts, the company's own e-invoice details and the e-invoice
        ' date check from it.
        Dim myCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)

        ' Built once per run; DoCalculate reads only its EInvoiceVersion, which is copied onto
        ' each header.
        Dim EInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' Anything thrown in this block and not caught locally ends the whole run in the handler
        ' at the bottom with the status Failed. This includes the exceptions raised below for a
        ' failed convert, save or post.
        Try
            ' Run-wide failure flag. Any file or document that goes wrong sets it, nothing in the
            ' loop clears it, and after the loop it alone decides between Success and Failed.
            Dim isHasErrorDuringImport As Boolean = False
            Dim myServerTrigger As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            'Param         
            Dim myTotalFilesCount As Integer = 0
            ' Counts files as they are picked up, for the progress text; it reaches the file count
            ' only if no exception ends the loop early.
            Dim myTotalProcessedFilesCount As Integer = 0
            ' Files come from ImportPath with FileFormatFileName as the search pattern, top folder
            ' only. The Error and Processed folders created inside ImportPath are never searched,
            ' so moved files are not picked up again. If ImportPath does not exist, GetFiles
            ' throws and the outer handler fails the run before any file is read.
            Dim myFilePath As String = Me.ImportPath
            ' FileFormatFileName is used as a search pattern, so a wildcard in it can match
            ' several files, each of which is handled as an import of its own.
            Dim myFileName As String = Me.FileFormatFileName
            Dim myErrorPath As String = IO.Path.Combine(myFilePath, "Error")
            Dim myProcessedPath As String = IO.Path.Combine(myFilePath, "Processed")

            'Process Import type 2 (Support multiple file import)
            '-----------------------------------------------------
            Dim AllFiles() As String = IO.Directory.GetFiles(myFilePath, myFileName, IO.SearchOption.TopDirectoryOnly)

            'Sort A-Z
            Array.Sort(AllFiles)

            ' Files are handled in the order Array.Sort leaves them: by full path under the
            ' default string comparison, which within one folder means by file name. With no
            ' matching files the loop body never runs and the run ends as Success.
            myTotalFilesCount = AllFiles.Length
            ' The bar counts files, one step per file in the loop, not documents or lines.
            pbarMaster.Properties.Maximum = myTotalFilesCount
            pbarMaster.Position = 0

            ' SyncStatus is set to Success at the top of each file. It is set again after the loop
            ' from isHasErrorDuringImport, so this reset does not hide an earlier file's failure.
            For Each iFile As String In AllFiles
                'Set Default Status
                SyncStatus = SyncStatusEnum.Success

                myTotalProcessedFilesCount += 1
                totalAffectedRows += 1

                ' The progress text gives the file path and its position, such as 2/5, and the
                ' same text goes to the run log.
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", iFile, myTotalProcessedFilesCount.ToString("n0"), myTotalFilesCount.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' DoEvents lets the window process pending messages so the label and bar repaint
                ' while the import runs; the same call follows most log lines below.
                Application.DoEvents()

                ' sbError gathers only this file's column errors for the run log, while
                ' SyncErrorLog receives the same lines alongside those of other files.
                Dim sbError As New StringBuilder
                ' Set when a document of this file is skipped for having more than one header row.
                ' Such a file is copied to Processed and left in place, while a file with a failed
                ' check goes to Error through isMoveToError.
                Dim isFileHasErrorDuringImport As Boolean = False

                Dim linq As New SmartExcelLib()

                ' The first table of DatasetForProcessing is the sheet used by everything below.
                ' It has one row per invoice line, and the header values are read from the lines
                ' that share an AcSupInvoiceMID.
                linq.DoImportFile(iFile, True)
                Dim dsExcelImported As DataSet = linq.DatasetForProcessing

                'Check Import Format
                'This is template checking, mainly for first import the file
                Dim ColumnNotFoundList As New List(Of String)
                ' A missing column rejects the whole file before any document is read, because the
                ' views below select these columns by name. A file with every column passes even
                ' if it has no rows; it then has no documents and goes to Processed.
                If Not IsValidExcelColumns(dsExcelImported, ColumnNotFoundList) Then
                    sbError.AppendLine()
                    ' The message names the file and is followed by one missing column per line.
                    ' It is written both to sbError, which is logged once, and to SyncErrorLog.
                    sbError.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", iFile, vbNewLine))
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", iFile, vbNewLine))
                    For Each iColumn As String In ColumnNotFoundList
                        sbError.AppendLine(String.Format("{0}", iColumn))
                        SyncErrorLog.AppendLine(String.Format("{0}", iColumn))
                    Next
                    DoAddLog(sbError.ToString)
                    ' The Error folder is created on first use.
                    If Not IO.Directory.Exists(myErrorPath) Then
                        IO.Directory.CreateDirectory(myErrorPath)
                    End If

                    Try
                        ' Copy with overwrite, then delete, so a file of the same name already in
                        ' Error is replaced. If the delete fails after the copy, the file stays in
                        ' the import folder and is read again next run; the failure goes only to
                        ' SyncErrorLog.
                        IO.File.Copy(iFile, IO.Path.Combine(myErrorPath, IO.Path.GetFileName(iFile)), True)
                        IO.File.Delete(iFile)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myErrorPath, ex.Message))
                    End Try
                    ' The run will end as Failed. Continue For moves to the next file without
                    ' reading any document of this one, and isMoveToError is not touched.
                    isHasErrorDuringImport = True
                    Continue For
                End If
                'Group by No very important
                Dim DocumentNoList = (From row As DataRow In dsExcelImported.Tables(0).Rows
                                      Select row.Field(Of String)("AcSupInvoiceMID")
                                      Distinct).ToList

                ' Progress counters for this file's documents; TotalFloatingStockCount is the
                ' number of distinct AcSupInvoiceMID values in the sheet. The distinct list above
                ' reads the column with Field(Of String). That throws InvalidCastException if the
                ' column is not typed as text, and the outer handler then ends the run.
                Dim TotalDocumentCount As Integer = 0
                Dim TotalFloatingStockCount As Integer = DocumentNoList.Count
                ' Documents are handled one after another and mostly independently. A skipped
                ' document, or one that fails a check, does not stop the next, but an exception
                ' thrown below ends the whole run.
                For Each DocumentNo As String In DocumentNoList
                    TotalDocumentCount += 1
                    ' The document and its counter go to the label and the run log before the
                    ' existence check, so documents that are then skipped are listed too.
                    lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", DocumentNo, TotalDocumentCount.ToString("n0"), TotalFloatingStockCount.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()
                    ' The existence check goes through myDBConnection, not the field connection.
                    ' Only numbers for which it returns False are built; the others are logged and
                    ' left alone.
                    If SmartIntegrationLib.IsExists_AcSupInvoiceMID(DocumentNo, myDBConnection) = False Then
                        DoAddLog(String.Format("Creating New Document: {0}", DocumentNo))
                        Application.DoEvents()
                        'Arrange Item No 
                        Dim myView As New DataView(dsExcelImported.Tables(0))
                        ' The same filter text selects this document's rows here and again for the
                        ' line view below, so header and lines come from exactly the rows with
                        ' this AcSupInvoiceMID. DocumentNo goes in through SetParameter rather
                        ' than being pasted into the filter string.
                        Dim CmdLine As New SymeTra("[AcSupInvoiceMID] = @DocumentNumber#s")
                        CmdLine.SetParameter("DocumentNumber", DocumentNo, True)
                        ' GenerateScript(False) supplies the filter text used as RowFilter; the
                        ' same CmdLine is reused unchanged for the line view.
                        myView.RowFilter = CmdLine.GenerateScript(False)
                        ' Each column named here must also be in FExpectedColumnList, or ToTable
                        ' throws for a sheet that passed the column check. Per-line columns such
                        ' as TaxType come along, but after grouping only the first row's value is
                        ' kept.
                        Dim myMViewColumnArr() As String = {"AcSupInvoiceMID", "DocumentDate", "TaxType", "AcEInvoiceItemClassificationID", "AcEInvoiceItemTaxTypeID", "EInvoiceRegName_Supplier", "EInvoiceRegTIN_Supplier", "EInvoiceRegNumber_Supplier", "EInvoiceSupplierRegType", "EInvoiceRegSSTNumber_Supplier",
                            "EInvoiceRegEmail_Supplier", "EInvoiceAddressLine0_Supplier", "EInvoiceAddressLine1_Supplier", "EInvoiceAddressLine2_Supplier", "EInvoiceAddressPostalZone_Supplier", "EInvoiceAddressCityName_Supplier", "AcEInvoiceAddressStateID_Supplier", "AcEInvoiceAddressCountryID_Supplier", "EInvoiceRegContactNumber_Supplier",
                            "SupplierInvoiceNumber", "CurrencyCode", "CurrencyRate"}
                        ' ToTable with False keeps one row per line, duplicates included, so a
                        ' document of three lines gives three rows before grouping.
                        Dim myGroupTable As DataTable = myView.ToTable(False, myMViewColumnArr)
                        ' Groups the document's rows by AcSupInvoiceMID and DocumentDate and
                        ' keeps the first row of each group as the header. If every line shares
                        ' one date, this yields one row. Lines with two dates yield two rows, and
                        ' the document is skipped below. Other columns, such as the per-line
                        ' TaxType, CurrencyCode, CurrencyRate or the supplier fields, are not
                        ' compared; the first row of the group supplies them.
                        Dim dtGrouped = (From row In myGroupTable
                                         Group By AcSupInvoiceMID = row.Item("AcSupInvoiceMID"), DocumentDate = row.Item("DocumentDate") Into Group
                                         Select Group.First).CopyToDataTable()
                        ' From here myGroupTable holds the grouped header rows. It is passed to
                        ' DoCalculate and also to DoSaveToDatabase, which takes the supplier's
                        ' details from its first row.
                        myGroupTable = dtGrouped
                        'Finally Validate Record Existing--If found more than 1 records, Skip the Import
                        If myGroupTable.Rows.Count > 1 Then
                            ' The message says duplicate, but this branch is reached whenever the
                            ' grouping gives more than one header row for the number, for example
                            ' mixed dates. No part of the document is saved. Setting
                            ' isHasErrorDuringImport makes the run end as Failed. It also leaves
                            ' this file in the import folder after its copy to Processed.
                            DoAddLog("----------------------------------------------------------------------------------------------------")
                            DoAddLog(String.Format("Record skipped due to Duplicate AcSupInvoiceMID within the Excel: {0}", DocumentNo))
                            DoAddLog("----------------------------------------------------------------------------------------------------" + vbCrLf)
                            Application.DoEvents()
                            isHasErrorDuringImport = True
                            isFileHasErrorDuringImport = True
                        Else

                            ' The branch above takes every case with more than one row, and
                            ' grouping a non-empty view gives at least one, so this loop runs
                            ' exactly once, for the single header row.
                            For Each dRowFromHeader As DataRow In myGroupTable.Rows

                                ' These header values feed only the log. DoCalculate parses the
                                ' date again and sets its own fixed supplier, term, reference and
                                ' remark.
                                Dim myDocumentDate As String = dRowFromHeader("DocumentDate").ToString
                                Dim myAcSupplierID As String = "SUPPLIER"
                                Dim myAcTermID As String = "CASH"
                                Dim myRefDocumentNo As String = String.Empty
                                Dim myDocumentRemark As String = String.Empty

                                DoAddLog(String.Format("Document Date: {0}", myDocumentDate))
                                DoAddLog(String.Format("Supplier ID : {0}", myAcSupplierID))
                                DoAddLog(String.Format("AcTerm ID : {0}", myAcTermID))
                                DoAddLog(String.Format("Document Reference : {0}", myRefDocumentNo))
                                DoAddLog(String.Format("Document Remark : {0}", myDocumentRemark))

                                Application.DoEvents()

                                ' Line columns handed to DoCalculate; like the header list, each
                                ' must be among the expected columns.
                                Dim myDViewColumnArr() As String = {"ItemRemark1", "ItemQuantity", "ItemUnitPrice", "ItemDiscountAmount", "TaxType", "ItemTaxAmount",
                                                                "AcEInvoiceItemClassificationID", "AcEInvoiceItemTaxTypeID", "ItemGrossTotal", "ItemTotalPrice"}
                                Dim myDetailView As New DataView(dsExcelImported.Tables(0))
                                ' Reuses the header filter, so the lines keep their sheet order,
                                ' which DoCalculate turns into item numbers 1, 2, 3 and so on.
                                myDetailView.RowFilter = CmdLine.GenerateScript(False)
                                Dim myGroupDetailTable As DataTable = myDetailView.ToTable(False, myDViewColumnArr)

                                Dim myNoItem As Integer = 0
                                ' This loop only logs each line. Its parsed values are not passed
                                ' on; DoCalculate reads the same cells again from
                                ' myGroupDetailTable.
                                For Each dRowFromDetail As DataRow In myGroupDetailTable.Rows
                                    myNoItem = myNoItem + 1
                                    Dim myAcStockID As String = String.Empty
                                    Dim myUOMID As String = String.Empty
                                    Dim myItemRemark1 As String = dRowFromDetail("ItemRemark1").ToString
                                    Dim myQty As Decimal = 0D
                                    Dim myUnitPrice As Decimal = 0D
                                    Dim myTaxValue As Decimal = 0D
                                    Dim myDiscountValue As Decimal = 0D
                                    Dim myTaxCode As String = dRowFromDetail("TaxType").ToString
                                    Dim myAmount As Decimal = 0D
                                    Dim myEInvoiceClassification As String = dRowFromDetail("AcEInvoiceItemClassificationID").ToString

                                    ' Empty cells count as 0. Non-numeric text makes
                                    ' Convert.ToDecimal throw; its message is logged, and
                                    ' DoCalculate fails the document on the same value.
                                    Try
                                    If Not String.IsNullOrEmpty(dRowFromDetail("ItemTaxAmount").ToString) Then
                                        myTaxValue = Convert.ToDecimal(dRowFromDetail("ItemTaxAmount"))
                                    End If

                                    If Not String.IsNullOrEmpty(dRowFromDetail("ItemQuantity").ToString) Then
                                        myQty = Convert.ToDecimal(dRowFromDetail("ItemQuantity"))
                                    End If
                                    If Not String.IsNullOrEmpty(dRowFromDetail("ItemUnitPrice").ToString) Then
                                        myUnitPrice = Convert.ToDecimal(dRowFromDetail("ItemUnitPrice"))
                                    End If
                                    If Not String.IsNullOrEmpty(dRowFromDetail("ItemDiscountAmount").ToString) Then
                                        myDiscountValue = Convert.ToDecimal(dRowFromDetail("ItemDiscountAmount"))
                                    End If
                                    Catch exLog As Exception
                                        DoAddLog(exLog.Message)
                                    End Try

                                    ' Stock ID, UOM ID and Amount are logged as empty or 0 here,
                                    ' since this loop never assigns them.
                                    DoAddLog(String.Format("   Item No: {0}", myNoItem.ToString))
                                    DoAddLog(String.Format("   Stock ID: {0}", myAcStockID))
                                    DoAddLog(String.Format("   UOM ID: {0}", myUOMID))
                                    DoAddLog(String.Format("   Item Remark 1 : {0}", myItemRemark1))
                                    DoAddLog(String.Format("   Quantity : {0}", myQty.ToString("N0")))
                                    DoAddLog(String.Format("   Unit Price : {0}", myUnitPrice.ToString("N2")))
                                    DoAddLog(String.Format("   Discount : {0}", myDiscountValue.ToString("N2")))
                                    DoAddLog(String.Format("   Tax : {0}", myTaxCode))
                                    DoAddLog(String.Format("   Amount : {0}", myAmount.ToString("N2")))
                                    DoAddLog(String.Format("   Classification : {0}", myEInvoiceClassification))
                                    Application.DoEvents()
                                Next

                                'Do Save Record
                                Dim myAcSupInvoiceM = New AcSupInvoiceM
                                ' Fresh objects for DoCalculate to fill. It replaces them through
                                ' its ByRef parameters only after the whole document has passed
                                ' every check.
                                Dim myAcSupInvoiceD = New List(Of AcSupInvoiceD)
                                Dim isSuccessConvert As Boolean = 0
                                Dim myErrorMsg As String = String.Empty
                                ' A False return has two meanings: a failed check, shown by
                                ' isHasError with ErrorMsg, or another exception, shown only by
                                ' myErrorMsg. The isHasError test must come first, because a check
                                ' that fails in a test leaves myErrorMsg empty, and throwing it
                                ' would end the run with a blank message.
                                isSuccessConvert = Me.DoCalculate(myGroupTable, myGroupDetailTable, myAcSupInvoiceM, myAcSupInvoiceD, myCompanySetting, EInvoiceApiClient, myErrorMsg)

                                'SMART-1145 Handle Error

                                If isHasError = True Then
                                    'SMART-1145 Write Log
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    ' The error goes to the run log and, prefixed with the
                                    ' document number, to SyncErrorLog, so a failed run lists each
                                    ' failed document.
                                    DoAddLog(ErrorMsg)
                                    SyncErrorLog.AppendLine(String.Format("{0}: {1}", DocumentNo, ErrorMsg))
                                    isHasErrorDuringImport = True
                                    DoAddLog("----------------------------------------------------------------------------------------------------" + vbCrLf)
                                    ' Cleared here so the next document's DoCalculate call starts
                                    ' without a stale flag or message.
                                    isHasError = False
                                    ErrorMsg = ""
                                    ' The file goes to Error at the end even when its other
                                    ' documents were saved and posted, because setting this flag
                                    ' does not stop the loop over the remaining numbers.
                                    isMoveToError = 1
                                    ' Exit For leaves only the header-row loop. The outer loop
                                    ' carries on with the next AcSupInvoiceMID of the same file,
                                    ' which is built, saved and posted as usual.
                                    Exit For
                                End If

                                'Do Convert
                                If isSuccessConvert = False Then
                                    ' An exception here is caught by the outer handler. The
                                    ' remaining documents of this file and all remaining files are
                                    ' not processed, this file is not moved, and the run ends as
                                    ' Failed with the message in SyncErrorLog. Documents of this
                                    ' file that were saved and posted before this point stay in
                                    ' the database. A date or amount that does not convert took
                                    ' the isHasError path above.
                                    Throw New Exception(myErrorMsg)
                                End If

                                'Do Save
                                lblProgress.Text = String.Format("Saving document: {0}...", DocumentNo)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()
                                Dim isSuccessSaving As Boolean = 0
                                Dim mySaveErrorMsg As String = String.Empty
                                ' The grouped header table goes along so that the saved header
                                ' takes the supplier's name, TIN, address, email and contact
                                ' values from the sheet rather than from the objects DoCalculate
                                ' built.
                                isSuccessSaving = Me.DoSaveToDatabase(myAcSupInvoiceM, myAcSupInvoiceD, mySaveErrorMsg, myGroupTable)
                                If isSuccessSaving = False Then
                                    ' A save failure ends the run through the outer handler.
                                    ' DoSaveToDatabase inserts in one transaction, so none of this
                                    ' document's rows are kept.
                                    Throw New Exception(mySaveErrorMsg)
                                End If

                                'Do GL Posting
                                '-------------
                                lblProgress.Text = String.Format("Posting document: {0}...", DocumentNo)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()
                                Dim isSuccessPosting As Boolean = 0
                                Dim myPostingError As String = String.Empty
                                ' Posting runs only after the insert has been committed, on a
                                ' separate connection. If it fails, the exception ends the run and
                                ' the saved document stays in the database unposted.
                                isSuccessPosting = DoPostingTransaction(myAcSupInvoiceM, myPostingError)
                                If isSuccessPosting = False Then
                                    Throw New Exception(myPostingError)
                                End If

                            Next
                        End If
                    Else
                        ' An existing number is not counted as an error, so the run can still end
                        ' as Success and the file can still go to Processed.
                        DoAddLog(String.Format("Record skipped due to Document already exists: {0}", DocumentNo))
                        Application.DoEvents()
                    End If
                Next

                'Move File to Error / Processed 
                If isMoveToError Then
                    If Not IO.Directory.Exists(myErrorPath) Then
                        IO.Directory.CreateDirectory(myErrorPath)
                    End If

                    Try
                        ' Same copy-then-delete as for a rejected file. A failed move here goes
                        ' only to SyncErrorLog, but the failed check that set isMoveToError has
                        ' already marked the run as Failed.
                        IO.File.Copy(iFile, IO.Path.Combine(myErrorPath, IO.Path.GetFileName(iFile)), True)
                        IO.File.Delete(iFile)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myErrorPath, ex.Message))
                    End Try
                    ' Cleared after the move so the next file starts on the Processed path.
                    isMoveToError = False
                Else
                    ' Files with no failed check come here, including those whose documents were
                    ' all skipped as already existing.
                    If Not IO.Directory.Exists(myProcessedPath) Then
                        IO.Directory.CreateDirectory(myProcessedPath)
                    End If
                    Try
                        ' Copied with overwrite, as for Error; whether the original is then
                        ' deleted depends on the per-file flag below.
                        IO.File.Copy(iFile, IO.Path.Combine(myProcessedPath, IO.Path.GetFileName(iFile)), True)
                        ' A file with a skipped document is still copied to Processed but is also
                        ' left in the import folder, so the next run reads it again. On that run
                        ' its documents that were saved are skipped as already existing.
                        If isFileHasErrorDuringImport = False Then
                            IO.File.Delete(iFile)
                        End If

                    Catch ex As Exception
                        ' A failure to copy or delete here goes to the run log and to
                        ' SyncErrorLog, and fails the run.
                        DoAddLog(ex.Message)
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myProcessedPath, ex.Message))
                        ' SyncStatus is set again after the loop; isHasErrorDuringImport is what
                        ' keeps the run Failed.
                        SyncStatus = SyncStatusEnum.Failed
                        isHasErrorDuringImport = True
                        Application.DoEvents()
                    End Try
                End If

            Next

            ' The run is Failed when a file lacked required columns, a document was skipped for
            ' having more than one header row or failed a check (its file is in Error), or a file
            ' could not be moved to Processed.
            If isHasErrorDuringImport = False Then
                ' Reached only when the loop ran to its end; isHasErrorDuringImport then picks the
                ' status.
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' An exception that escapes the loop stops the pass at once. The current file stays
            ' where it is, later files are not read, and only the exception message is added to
            ' SyncErrorLog.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try


    End Sub

    ''' <summary>
    ''' Checks one document and builds its header and line objects for saving. paramCusInvoiceM
    ''' holds the grouped header row and paramCusInvoiceD the document's lines, both from
    ''' DoSyncData. Each line's tax type is checked against AcTax, and its gross total, total price
    ''' and tax amount are checked against its own figures. The first failure sets isHasError and
    ''' ErrorMsg and returns False at once. When all lines pass, the built objects go back through
    ''' paramAcSupInvoiceM and paramAcSupInvoiceD and True is returned.
    ''' </summary>
    Private Function DoCalculate(paramCusInvoiceM As DataTable, paramCusInvoiceD As DataTable, ByRef paramAcSupInvoiceM As AcSupInvoiceM, ByRef paramAcSupInvoiceD As List(Of AcSupInvoiceD), paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean

        ' Starts False, so every Exit Function below returns a failure.
        Dim VReturn As Boolean = False

        Dim myCompanySetting As SmartCompanySystemSetting = paramCompanySetting

        Try
            ' Written as CreateBy and EditBy on the header and on every line.
            Dim myUserID As String = "SMART"

            ' One timestamp, taken before the loop, is used for every create and edit date of the
            ' document, so the header and its lines carry the same value.
            Dim myUpdateDate As DateTime = DateAndTime.Now

            ' The caller passes a single header row. If several were passed, each would be built
            ' in turn and only the last would be handed back.
            For Each rowCusInvoiceM As DataRow In paramCusInvoiceM.Rows
                Dim myAcCompanyID As String = Me.AcCompanyID
                ' The key is read from the sheet as text. It becomes AcSupInvoiceMID on the
                ' header, on every line and as the e-invoice document number.
                Dim myAcSupInvoiceMID As String = rowCusInvoiceM("AcSupInvoiceMID").ToString
                ' DocumentDate must be text in exactly dd/MM/yyyy with a two-digit day and month.
                ' "05/03/yyyy" reads as 5 March, never 3 May, and "5/3/..." fails. A cell that
                ' arrives as a date value becomes text with a time part and does not match. The
                ' FormatException fails the document, and DoSyncData sends the file to Error.
                Dim myDocumentDate As Date = Date.ParseExact(rowCusInvoiceM.Item("DocumentDate").ToString, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                ' Location comes from the company settings for the header and for every line, not
                ' from the sheet.
                Dim myAcLocationID As String = myCompanySetting.AcLocationID
                ' Supplier and term are the same fixed values for every imported document. The
                ' supplier's e-invoice identity on the saved header comes from the sheet instead,
                ' written by DoSaveToDatabase.
                Dim myAcSupplierID As String = "SUPPLIER"

                Dim myAcTermID As String = "CASH"
                Dim myRefDocumentNo As String = String.Empty
                Dim myDocumentRemark As String = String.Empty

                ' The currency code is stored as read from the sheet; an empty code skips the
                ' lookup below and is stored as empty.
                Dim myCurrencyCodeID As String = rowCusInvoiceM.Item("CurrencyCode").ToString
                ' The text is converted to Decimal implicitly. An empty cell or non-numeric text
                ' throws InvalidCastException, which the handler at the bottom records as a failed
                ' check.
                Dim myCurrencyRate As Decimal = rowCusInvoiceM.Item("CurrencyRate").ToString
                ' When SupplierInvoiceNumber is empty, the document's AcSupInvoiceMID is stored in
                ' its place.
                Dim mySupplierInvoiceNumber As String = rowCusInvoiceM.Item("SupplierInvoiceNumber").ToString
                If String.IsNullOrEmpty(mySupplierInvoiceNumber) Then
                    mySupplierInvoiceNumber = rowCusInvoiceM.Item("AcSupInvoiceMID").ToString
                End If
                ' CurrencyCode is a required column and is in the header view, so this test passes
                ' for every validated file; only the emptiness test and the lookup decide
                ' anything.
                If rowCusInvoiceM.Table.Columns.IndexOf("CurrencyCode") >= 0 Then
                    If Not rowCusInvoiceM.Item("CurrencyCode").ToString = String.Empty Then
                        Dim myDTCheckExist As New DataTable
                        ' A non-empty currency code must exist in AcCurrency. The code goes in
                        ' through SetParameter, and the only thing tested is whether a row comes
                        ' back.
                        Dim myCmd As New SymeTra("SELECT AcCurrencyID FROM AcCurrency WHERE AcCurrencyID=@AcCurrencyID#s")
                        myCmd.SetParameter("AcCurrencyID", rowCusInvoiceM.Item("CurrencyCode").ToString, True)
                        Dim mySQLScript As String = myCmd.GenerateScript(False)

                        ' If the field connection is closed, Fill opens it and closes it again
                        ' afterwards, so each lookup is its own short round trip.
                        Using myDA As New SqlClient.SqlDataAdapter(mySQLScript, myConnection)
                            myDA.Fill(myDTCheckExist)
                            Application.DoEvents()
                        End Using
                        ' Exit Function returns False with paramError untouched; the caller learns
                        ' of the failure through isHasError.
                        If myDTCheckExist.Rows.Count = 0 Then
                            isHasError = True
                            ErrorMsg = "Currency Code not found in DB, Import failed."
                            Exit Function
                        End If
                    End If
                End If

                Dim myAcSupInvoiceM = New AcSupInvoiceM
                Dim myAcSupInvoiceDList = New List(Of AcSupInvoiceD)

                'Setup Einvoice
                Dim mySmartEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                Dim myAcSupplier As New AcSupplier(myAcSupplierID, myConnection)

                '-------------------------------------------------------
                'COPY DATA FROM CusInvoiceM(Old) To AcSupInvoiceM(NEW)
                '----------------------------------------------------

                'Hiddent field
                myAcSupInvoiceM.AcSupInvoiceMID = myAcSupInvoiceMID
                myAcSupInvoiceM.AcSupplierID = myAcSupplierID
                myAcSupInvoiceM.AcLocationID = myAcLocationID
                myAcSupInvoiceM.DocumentDate = myDocumentDate
                myAcSupInvoiceM.AcTermID = myAcTermID
                myAcSupInvoiceM.SupplierDONumber = String.Empty
                myAcSupInvoiceM.SupplierInvoiceNumber = mySupplierInvoiceNumber
                ' The totals start at zero here and are replaced by sums over the built lines
                ' after the line loop.
                myAcSupInvoiceM.DocumentItemGrossTotal = 0D
                myAcSupInvoiceM.DocumentItemDiscountTotal = 0D
                myAcSupInvoiceM.DocumentItemTaxTotal = 0D
                myAcSupInvoiceM.DocumentItemTotalPrice = 0D

                myAcSupInvoiceM.DocumentDiscountType = String.Empty
                myAcSupInvoiceM.DocumentDiscountAmount = 0D
                myAcSupInvoiceM.DocumentNetAmount = 0D
                myAcSupInvoiceM.DocumentCentBalance = 0D
                myAcSupInvoiceM.DocumentFinalAmount = 0D
                myAcSupInvoiceM.AcCurrencyID = myCurrencyCodeID
                myAcSupInvoiceM.CurrencyRate = myCurrencyRate

                myAcSupInvoiceM.DocumentLocalItemTaxTotal = 0D
                myAcSupInvoiceM.DocumentLocalItemTotalPrice = 0D
                myAcSupInvoiceM.DocumentLocalDiscountAmount = 0D
                myAcSupInvoiceM.DocumentLocalNetAmount = 0D
                myAcSupInvoiceM.DocumentLocalCentBalance = 0D
                myAcSupInvoiceM.DocumentLocalFinalAmount = 0D

                myAcSupInvoiceM.RefDocumentNo = myRefDocumentNo
                myAcSupInvoiceM.DocumentRemark = myDocumentRemark
                myAcSupInvoiceM.ExtraRemark1 = String.Empty
                myAcSupInvoiceM.ExtraRemark2 = String.Empty
                myAcSupInvoiceM.ExtraRemark3 = String.Empty
                myAcSupInvoiceM.ExtraRemark4 = String.Empty
                myAcSupInvoiceM.DocumentNote = String.Empty
                myAcSupInvoiceM.IsCancel = "N"
                myAcSupInvoiceM.CreateBy = myUserID
                myAcSupInvoiceM.CreateDate = myUpdateDate
                myAcSupInvoiceM.EditBy = myUserID
                myAcSupInvoiceM.EditDate = myUpdateDate
                myAcSupInvoiceM.Stamp = 0

                myAcSupInvoiceM.DocumentIsGSTSelfBilled = "N"
                myAcSupInvoiceM.DocumentGSTSelfBilledApprovalNumber = String.Empty
                myAcSupInvoiceM.ImportDeclarationNumber = String.Empty

                '2019-01-18 - Enahance SUP005 CSS014 GST Standard Rate Import
                myAcSupInvoiceM.AcCompanyID = myAcCompanyID
                ' GST and the SVT and SLT flags below are stored as N for imported documents; only
                ' the e-invoice flag depends on a setting.
                myAcSupInvoiceM.IsEnableGST = "N"
                myAcSupInvoiceM.DocumentItemGrossTotalWithGST = 0D
                myAcSupInvoiceM.DocumentItemGrossTotalWithoutGST = 0D
                myAcSupInvoiceM.DocumentItemDiscountAmountWithGST = 0D
                myAcSupInvoiceM.DocumentItemDiscountAmountWithoutGST = 0D
                myAcSupInvoiceM.DocumentItemTotalPriceWithGST = 0D
                myAcSupInvoiceM.DocumentItemTotalPriceWithoutGST = 0D
                myAcSupInvoiceM.DocumentItemGSTAmount = 0D
                myAcSupInvoiceM.DocumentItemLocalGSTAmount = 0D
                myAcSupInvoiceM.DocumentLocalItemGrossTotal = 0D
                myAcSupInvoiceM.DocumentLocalItemGrossTotalWithGST = 0D
                myAcSupInvoiceM.DocumentLocalItemGrossTotalWithoutGST = 0D
                myAcSupInvoiceM.DocumentLocalItemDiscountTotalWithGST = 0D
                myAcSupInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = 0D

                ' The header's trade, discount and tax accounts, department and job all come from
                ' the company settings.
                myAcSupInvoiceM.AccountNoTrade = myCompanySetting.AccountNoTradeCreditorControl
                myAcSupInvoiceM.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                myAcSupInvoiceM.AcAccountJobID = myCompanySetting.AcAccountJobID

                myAcSupInvoiceM.AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
                myAcSupInvoiceM.AccountNoTax = myCompanySetting.AccountNoSalesTax
                myAcSupInvoiceM.DocumentItemGSTAdjustmentAmount = 0D
                myAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount = 0D
                myAcSupInvoiceM.DocumentItemGSTSystemAmount = 0D
                myAcSupInvoiceM.DocumentItemLocalGSTSystemAmount = 0D

                myAcSupInvoiceM.AcTaxIDDocumentDiscount = myCompanySetting.AcTaxIDPurchaseStandardRate
                myAcSupInvoiceM.DocumentDiscountIsGSTInclusive = "Y"

                myAcSupInvoiceM.DocumentDiscountGSTPercent = 0D
                myAcSupInvoiceM.DocumentDiscountGSTAmount = 0D
                myAcSupInvoiceM.DocumentLocalDiscountGSTAmount = 0D
                myAcSupInvoiceM.DocumentDiscountAmountWithGST = 0D
                myAcSupInvoiceM.DocumentDiscountAmountWithoutGST = 0D
                myAcSupInvoiceM.DocumentLocalDiscountAmountWithGST = 0D
                myAcSupInvoiceM.DocumentLocalDiscountAmountWithoutGST = 0D

                myAcSupInvoiceM.DocumentTotalGSTAmount = 0D
                myAcSupInvoiceM.DocumentTotalLocalGSTAmount = 0D
                myAcSupInvoiceM.AccountNoGSTForDiscount = myCompanySetting.AccountNoGSTInputControl

                myAcSupInvoiceM.IsDeferredGST = "N"
                myAcSupInvoiceM.GSTDocumentDate = myDocumentDate

                '2021-12-14: Implement SAPV-74 SUP001/CSS004
                myAcSupInvoiceM.AcPurchaseGroupMID = "SYSTEM"

                '2022-02-07 Imeplement GST_CL_14 SRCA(C)
                myAcSupInvoiceM.DocumentItemGSTAdjustmentAmount_SRCA_C = 0D
                myAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount_SRCA_C = 0D

                '2022-08-26 Implement Maintenance SMART-572
                myAcSupInvoiceM.SSTExemptionCertNumber = String.Empty

                '2023-12-11 : Implement SMART-832 New SST Framework
                myAcSupInvoiceM.IsEnableSVT = "N"
                myAcSupInvoiceM.IsEnableSLT = "N"

                ' The e-invoice flag is decided for each document from the company setting's
                ' answer for the document date.
                If myCompanySetting.IsEInvoiceMYSEffective(myDocumentDate) Then
                    myAcSupInvoiceM.IsEnableEInvoiceMYS = "Y"
                Else
                    myAcSupInvoiceM.IsEnableEInvoiceMYS = "N"
                End If

                ' Every imported document starts in the Open e-invoice flow with empty status
                ' fields. The submission, validation and cancellation fields below all start as
                ' empty, Nothing, N or zero.
                myAcSupInvoiceM.AcEInvoiceDocumentFlowID = "Open"
                myAcSupInvoiceM.AcEInvoiceDocumentStatusID = String.Empty
                myAcSupInvoiceM.AcEInvoiceDocumentOverallStatusID = String.Empty

                myAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myAcSupInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing

                myAcSupInvoiceM.EInvoiceEligibleSubmitDateFrom = Nothing
                myAcSupInvoiceM.EInvoiceEligibleSubmitDateTo = Nothing
                myAcSupInvoiceM.EInvoiceEligibleScheduledSubmitDate = Nothing

                myAcSupInvoiceM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myAcSupInvoiceM.EInvoiceEligibleRequestRejectDateTo = Nothing

                myAcSupInvoiceM.EInvoiceEligibleCancelDateFrom = Nothing
                myAcSupInvoiceM.EInvoiceEligibleCancelDateTo = Nothing

                myAcSupInvoiceM.IsConsolidatedEInvoice = "N"
                myAcSupInvoiceM.EInvoiceDocumentNumber_Consolidated = Nothing

                'Supplier  
                myAcSupInvoiceM.EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName
                myAcSupInvoiceM.EInvoiceRegName_Buyer = myCompanySetting.EInvoiceRegName
                ' The supplier fields here repeat the company's own details. For name, TIN,
                ' registration number, registration type, SST number, email, address and contact
                ' number, DoSaveToDatabase writes the sheet's values instead, so only the other
                ' supplier fields keep these.
                myAcSupInvoiceM.EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN
                myAcSupInvoiceM.EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber

                myAcSupInvoiceM.EInvoiceSupplierIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                myAcSupInvoiceM.EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType
                myAcSupInvoiceM.EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                myAcSupInvoiceM.EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                myAcSupInvoiceM.EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                myAcSupInvoiceM.EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY

                ' An empty SST or tourism tax number is stored as NA, the same default the buyer's
                ' SST number gets below.
                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                    myAcSupInvoiceM.EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
                Else
                    myAcSupInvoiceM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If

                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                    myAcSupInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    myAcSupInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If

                myAcSupInvoiceM.EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail

                myAcSupInvoiceM.AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID

                myAcSupInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription

                'Buyer
                myAcSupInvoiceM.EInvoiceRegTIN_Buyer = myCompanySetting.EInvoiceRegTIN
                ' The buyer side is the company itself: its TIN, registration details, address and
                ' contact all come from the company settings.
                myAcSupInvoiceM.EInvoiceRegNumber_Buyer = myCompanySetting.EInvoiceRegNumber

                myAcSupInvoiceM.EInvoiceBuyerIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                myAcSupInvoiceM.EInvoiceBuyerRegType = myCompanySetting.EInvoiceRegType
                myAcSupInvoiceM.EInvoiceBuyerRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                myAcSupInvoiceM.EInvoiceBuyerRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                myAcSupInvoiceM.EInvoiceBuyerRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                myAcSupInvoiceM.EInvoiceBuyerRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY

                'Why IF.ELSE, cause not empty otherwise will have validation ERROR
                '"No Tourism, no SST" default value must be "NA" https://myinvois.hasil.gov.my/kod-struktur/
                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                    myAcSupInvoiceM.EInvoiceRegSSTNumber_Buyer = myCompanySetting.EInvoiceRegSSTNumber
                Else
                    myAcSupInvoiceM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If

                myAcSupInvoiceM.EInvoiceRegEmail_Buyer = myCompanySetting.EInvoiceRegEmail

                'Supplier
                myAcSupInvoiceM.EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0
                myAcSupInvoiceM.EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1
                myAcSupInvoiceM.EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2
                myAcSupInvoiceM.EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone
                myAcSupInvoiceM.EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName
                myAcSupInvoiceM.AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID
                myAcSupInvoiceM.AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID

                'Buyer
                myAcSupInvoiceM.EInvoiceAddressLine0_Buyer = myCompanySetting.EInvoiceAddressLine0
                myAcSupInvoiceM.EInvoiceAddressLine1_Buyer = myCompanySetting.EInvoiceAddressLine1
                myAcSupInvoiceM.EInvoiceAddressLine2_Buyer = myCompanySetting.EInvoiceAddressLine2
                myAcSupInvoiceM.EInvoiceAddressPostalZone_Buyer = myCompanySetting.EInvoiceAddressPostalZone
                myAcSupInvoiceM.EInvoiceAddressCityName_Buyer = myCompanySetting.EInvoiceAddressCityName
                myAcSupInvoiceM.AcEInvoiceAddressStateID_Buyer = myCompanySetting.AcEInvoiceAddressStateID
                myAcSupInvoiceM.AcEInvoiceAddressCountryID_Buyer = myCompanySetting.AcEInvoiceAddressCountryID

                'Contact Number
                myAcSupInvoiceM.EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber
                myAcSupInvoiceM.EInvoiceRegContactNumber_Buyer = myCompanySetting.EInvoiceRegContactNumber

                ' The e-invoice version is the only value this method takes from the API client.
                myAcSupInvoiceM.EInvoiceVersion = mySmartEInvoiceApiClient.EInvoiceVersion

                myAcSupInvoiceM.AcEInvoiceDocumentTypeID = "11"
                myAcSupInvoiceM.EInvoiceDocumentNumber = myAcSupInvoiceM.AcSupInvoiceMID
                myAcSupInvoiceM.EInvoiceValidationUUID_Original = String.Empty
                myAcSupInvoiceM.EInvoiceCancelReason = String.Empty

                myAcSupInvoiceM.EInvoiceDate = myDocumentDate
                ' The date part comes from the document date and the time of day from the clock
                ' when the document is built, to whole seconds.
                myAcSupInvoiceM.EInvoiceDateTime = New DateTime(myDocumentDate.Year, myDocumentDate.Month, myDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                myAcSupInvoiceM.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency and rate mirror the header's AcCurrencyID and
                ' CurrencyRate.
                myAcSupInvoiceM.AcEInvoiceCurrencyID = myCurrencyCodeID

                myAcSupInvoiceM.EInvoiceCurrencyRate = myCurrencyRate

                myAcSupInvoiceM.AcEInvoiceBillingFrequencyID = String.Empty
                myAcSupInvoiceM.EInvoiceBillingPeriodStartDate = Nothing
                myAcSupInvoiceM.EInvoiceBillingPeriodEndDate = Nothing

                ' The document-level tax type is fixed at 06, the same code a line must carry when
                ' its TaxType is empty.
                myAcSupInvoiceM.AcEInvoiceItemTaxTypeID_Document = "06"
                myAcSupInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0D
                myAcSupInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0D
                myAcSupInvoiceM.EInvoiceDocumentTaxExemptionDetails = Nothing
                myAcSupInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0D

                ' These e-invoice totals are zero here and are recomputed from the line sums after
                ' the loop.
                myAcSupInvoiceM.EInvoiceTotalExcludingTax = 0D
                myAcSupInvoiceM.EInvoiceTotalIncludingTax = 0D
                myAcSupInvoiceM.EInvoiceTotalNetAmount = 0D

                myAcSupInvoiceM.EInvoiceTotalDiscountValue = 0D
                myAcSupInvoiceM.EInvoiceTotalFeeChargeAmount = 0D
                myAcSupInvoiceM.EInvoiceTotalTaxAmount = 0D

                myAcSupInvoiceM.EInvoiceTotalPayableAmount = 0D
                myAcSupInvoiceM.EInvoiceRoundingAmount = 0D

                myAcSupInvoiceM.AcEInvoicePaymentModeID = String.Empty
                myAcSupInvoiceM.EInvoiceSupplierBankAccountNumber = String.Empty
                myAcSupInvoiceM.EInvoicePaymentTerms = String.Empty

                myAcSupInvoiceM.EInvoicePrePaymentAmount = 0D
                myAcSupInvoiceM.EInvoicePrePaymentDate = Nothing
                myAcSupInvoiceM.EInvoicePrePaymentDateTime = Nothing
                myAcSupInvoiceM.EInvoicePrePaymentReferenceNumber = Nothing

                myAcSupInvoiceM.EInvoiceBillReferenceNumber = Nothing
                myAcSupInvoiceM.EInvoiceIsShippingRecipientApplicable = "N"
                myAcSupInvoiceM.EInvoiceIsBillingSameAsShipping = "Y"
                myAcSupInvoiceM.EInvoiceShippingRecipientName = String.Empty
                myAcSupInvoiceM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myAcSupInvoiceM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myAcSupInvoiceM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myAcSupInvoiceM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myAcSupInvoiceM.EInvoiceShippingRecipientAddressCityName = String.Empty
                myAcSupInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myAcSupInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty

                myAcSupInvoiceM.EInvoiceShippingRecipientTIN = String.Empty
                myAcSupInvoiceM.EInvoiceShippingRecipientRegNumber = String.Empty

                myAcSupInvoiceM.EInvoiceShippingRecipientIsMalaysian = "Y"
                myAcSupInvoiceM.EInvoiceShippingRecipientRegType = "BRN"
                myAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty

                myAcSupInvoiceM.EInvoiceCustomsFormReferenceNumber = String.Empty
                myAcSupInvoiceM.EInvoiceIncoterms = String.Empty
                myAcSupInvoiceM.EInvoiceFreeTradeAgreement = String.Empty
                myAcSupInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myAcSupInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty

                myAcSupInvoiceM.EInvoiceAdditionalDiscountAmount = 0D
                myAcSupInvoiceM.EInvoiceAdditionalFeeAmount = 0D
                myAcSupInvoiceM.EInvoiceOtherChargesIsEnabled = "N"
                myAcSupInvoiceM.EInvoiceOtherChargesAmount = 0D
                myAcSupInvoiceM.EInvoiceOtherChargesReason = String.Empty

                myAcSupInvoiceM.EInvoiceSubmissionUUID = String.Empty
                myAcSupInvoiceM.EInvoiceValidationUUID = String.Empty
                myAcSupInvoiceM.EInvoiceValidationDateTime = Nothing
                myAcSupInvoiceM.EInvoiceValidationDate = Nothing
                myAcSupInvoiceM.EInvoiceValidationLink = String.Empty
                myAcSupInvoiceM.EInvoiceSubmissionDocumentUUID = String.Empty
                myAcSupInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                myAcSupInvoiceM.EInvoiceSubmissionDocumentIsRejected = "N"
                myAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                myAcSupInvoiceM.EInvoiceSubmissionRequestDate = Nothing
                myAcSupInvoiceM.EInvoiceSubmissionRequestBy = String.Empty
                myAcSupInvoiceM.EInvoiceSubmissionRequestBody = String.Empty
                myAcSupInvoiceM.EInvoiceSubmissionResponseDate = Nothing
                myAcSupInvoiceM.EInvoiceSubmissionResponseBy = String.Empty
                myAcSupInvoiceM.EInvoiceSubmissionResponseBody = String.Empty
                myAcSupInvoiceM.EInvoiceSubmissionResponseIsError = "N"
                myAcSupInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcSupInvoiceM.EInvoiceSubmissionResponseErrorCode = String.Empty
                myAcSupInvoiceM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myAcSupInvoiceM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myAcSupInvoiceM.EInvoiceSubmissionResponseErrorDetails = String.Empty

                myAcSupInvoiceM.EInvoiceGetSubmissionRequestDate = Nothing
                myAcSupInvoiceM.EInvoiceGetSubmissionRequestBy = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionRequestBody = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseDate = Nothing
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseBy = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseBody = Nothing
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseIsError = "N"
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty

                myAcSupInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentCount = 0
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0D
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0D
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0D
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal = 0D
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty

                myAcSupInvoiceM.EInvoiceCancelRequestDate = Nothing
                myAcSupInvoiceM.EInvoiceCancelRequestBy = String.Empty
                myAcSupInvoiceM.EInvoiceCancelRequestBody = String.Empty
                myAcSupInvoiceM.EInvoiceCancelResponseDate = Nothing
                myAcSupInvoiceM.EInvoiceCancelResponseBy = String.Empty
                myAcSupInvoiceM.EInvoiceCancelResponseBody = String.Empty
                myAcSupInvoiceM.EInvoiceCancelResponseIsError = "N"
                myAcSupInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myAcSupInvoiceM.EInvoiceCancelResponseErrorCode = String.Empty
                myAcSupInvoiceM.EInvoiceCancelResponseErrorMessage = String.Empty
                myAcSupInvoiceM.EInvoiceCancelResponseErrorTarget = String.Empty
                myAcSupInvoiceM.EInvoiceCancelResponseErrorDetails = String.Empty
                myAcSupInvoiceM.EInvoiceProcessStamp = 0
                myAcSupInvoiceM.EInvoiceProcessName = String.Empty
                myAcSupInvoiceM.EInvoiceProcessBy = String.Empty
                myAcSupInvoiceM.EInvoiceProcessStartDate = Nothing
                myAcSupInvoiceM.EInvoiceProcessEndDate = Nothing
                myAcSupInvoiceM.EInvoiceProcessLog = String.Empty

                myAcSupInvoiceM.EInvoiceSEPSelfServiceUrl = String.Empty
                myAcSupInvoiceM.EInvoiceMatchType = String.Empty
                myAcSupInvoiceM.EInvoiceMatchDocumentNo = String.Empty
                myAcSupInvoiceM.EInvoiceMatchReferenceNumber = String.Empty

                myAcSupInvoiceM.DocumentItemAdvanceCostAmount = 0D
                myAcSupInvoiceM.DocumentItemLocalAdvanceCostAmount = 0D
                myAcSupInvoiceM.AdvanceCostCalculationMethod = String.Empty

                ' Item numbers start at 1 and follow the order of paramCusInvoiceD, which is the
                ' order of the lines in the sheet; ItemNo and ItemDisplaySeq both take the number.
                Dim iNoItem As Integer = 0
                For Each rowCusInvoiceD As DataRow In paramCusInvoiceD.Rows

                    iNoItem += 1

                    Dim myAcStockID As String = String.Empty
                    Dim myAcStockUOMID As String = String.Empty
                    ' ItemRemark1 is the line's only description. It is stored as given and also
                    ' feeds the e-invoice description.
                    Dim myItemRemark1 As String = rowCusInvoiceD("ItemRemark1").ToString
                    Dim myItemQty As Decimal = 0D
                    Dim myItemUnitPrice As Decimal = 0D
                    Dim myItemDiscountType As String = String.Empty
                    Dim myItemDiscountAmount As Decimal = 0D
                    ' Despite its name, myAcTaxID holds the tax-inclusive flag. It ends up in
                    ' ItemIsGSTInclusive, while the line's AcTaxID comes from myAcTaxIDPurchase.
                    Dim myAcTaxID As String = "N"
                    ' The classification is stored as read from the sheet, with no lookup.
                    Dim myEInvoiceClassification As String = rowCusInvoiceD("AcEInvoiceItemClassificationID").ToString
                    ' Padded to two characters so that a cell read as 1 compares equal to 01. An
                    ' empty cell becomes 00, and a value of two or more characters is left as it
                    ' is.
                    Dim myAcEInvoiceItemTaxTypeID As String = rowCusInvoiceD("AcEInvoiceItemTaxTypeID").ToString.PadLeft(2, "0"c)
                    ' Starts as the raw TaxType cell. When a tax type is given, it is replaced by
                    ' the trimmed value after the lookup succeeds.
                    Dim myAcTaxIDPurchase As String = rowCusInvoiceD("TaxType").ToString
                    Dim myInclusiveCheck As Integer = 0
                    ' Stays 0 when TaxType is empty, so the tax check then requires a tax amount
                    ' within 0.01 of zero.
                    Dim myItemTaxPercent As Decimal = 0D
                    Dim myItemGSTAmount As Decimal = 0D

                    'hanle special tax type
                    If rowCusInvoiceD.Table.Columns.IndexOf("TaxType") >= 0 Then
                        ' TaxType is a required column, so the outer column test passes for every
                        ' validated file, and the branch depends only on whether the cell is
                        ' empty. A cell holding only spaces is not empty and is looked up as it
                        ' is.
                        If Not rowCusInvoiceD.Item("TaxType").ToString = String.Empty Then
                            Dim myDTCheckExist As New DataTable
                            ' The query returns the tax rate and turns the tax record's type into
                            ' a line code: SLT gives 01, SVT gives 02, anything else UNKNOWN. The
                            ' cell is looked up untrimmed, while the stored AcTaxID is the trimmed
                            ' value.
                            Dim myCmd As New SymeTra("SELECT TaxPercent, CASE TaxType WHEN 'SLT' THEN '01' WHEN 'SVT' THEN '02' ELSE 'UNKNOWN' END AS TaxType FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                            myCmd.SetParameter("AcTaxID", rowCusInvoiceD.Item("TaxType").ToString, True)
                            Dim mySQLScript As String = myCmd.GenerateScript(False)

                            Using myDA As New SqlClient.SqlDataAdapter(mySQLScript, myConnection)
                                myDA.Fill(myDTCheckExist)
                                Application.DoEvents()
                            End Using
                            ' A tax type missing from AcTax fails the document.
                            If myDTCheckExist.Rows.Count = 0 Then
                                isHasError = True
                                ErrorMsg = "Tax Type not found in DB, Import failed."
                                Exit Function
                            End If
                            myAcTaxIDPurchase = rowCusInvoiceD.Item("TaxType").ToString.Trim
                            ' TaxPercent is used as a whole percentage and divided by 100 in the
                            ' checks below, so a record holding 6 means 6 per cent.
                            myItemTaxPercent = myDTCheckExist.Rows(0)("TaxPercent")
                            ' Only SLT and SVT records are tied to the line's
                            ' AcEInvoiceItemTaxTypeID. An SLT tax type on a line coded 02 fails,
                            ' while a record of any other type accepts whatever code the line
                            ' carries.
                            If myDTCheckExist.Rows(0)("TaxType") = "01" Or myDTCheckExist.Rows(0)("TaxType") = "02" Then
                                If myDTCheckExist.Rows(0)("TaxType") <> myAcEInvoiceItemTaxTypeID Then
                                    isHasError = True
                                    ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                    Exit Function
                                End If
                            End If
                        Else
                            'SMART-1672
                            If Not myAcEInvoiceItemTaxTypeID = "06" Then
                                ' With no TaxType, the line must be coded 06; any other code,
                                ' including an empty cell padded to 00, fails the document.
                                isHasError = True
                                ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                Exit Function
                            End If

                        End If
                    End If

                    ' Empty cells count as 0. Text that is not a number makes Convert.ToDecimal
                    ' throw FormatException, which the handler at the bottom records as a failed
                    ' check for this document.
                    If Not String.IsNullOrEmpty(rowCusInvoiceD("ItemQuantity").ToString) Then
                        myItemQty = Convert.ToDecimal(rowCusInvoiceD("ItemQuantity"))
                    End If
                    If Not String.IsNullOrEmpty(rowCusInvoiceD("ItemUnitPrice").ToString) Then
                        myItemUnitPrice = Convert.ToDecimal(rowCusInvoiceD("ItemUnitPrice"))
                    End If
                    If Not String.IsNullOrEmpty(rowCusInvoiceD("ItemDiscountAmount").ToString) Then
                        myItemDiscountAmount = Convert.ToDecimal(rowCusInvoiceD("ItemDiscountAmount"))
                    End If
                    ' With myInclusiveCheck at 0 this sets N, so every line is stored as not tax
                    ' inclusive.
                    If myInclusiveCheck = 0 Then
                        myAcTaxID = "N"
                    Else
                        myAcTaxID = "Y"
                    End If

                    ' The sheet's tax amount is stored as given; the rate is used only to check
                    ' it.
                    If Not String.IsNullOrEmpty(rowCusInvoiceD("ItemTaxAmount").ToString) Then
                        myItemGSTAmount = Convert.ToDecimal(rowCusInvoiceD("ItemTaxAmount"))
                    End If

                    Dim myItemGrossTotal As Decimal = 0D
                    ' ItemGrossTotal is read only to be checked; the stored gross is recomputed
                    ' from unit price and quantity.
                    If Not String.IsNullOrEmpty(rowCusInvoiceD("ItemGrossTotal").ToString) Then
                        myItemGrossTotal = Convert.ToDecimal(rowCusInvoiceD("ItemGrossTotal"))
                    End If
                    ' Gross check: unit price times quantity, rounded to 2 places away from zero,
                    ' must be within 0.01 of the sheet's ItemGrossTotal. Example: 3.335 × 3 =
                    ' 10.005, which rounds to 10.01. A sheet value of 10.00 differs by exactly
                    ' 0.01 and passes, while 9.99 differs by 0.02 and fails.
                    Dim difItemGrossTotal As Decimal = Math.Abs(Math.Round(myItemUnitPrice * myItemQty, 2, MidpointRounding.AwayFromZero) - myItemGrossTotal)

                    If difItemGrossTotal > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Gross Total is incorrect. Import failed."
                        Exit Function
                    End If

                    Dim myItemTotalPrice As Decimal = 0D
                    ' Like the gross, the sheet's ItemTotalPrice is only compared; the stored
                    ' total is rebuilt from gross and discount.
                    If Not String.IsNullOrEmpty(rowCusInvoiceD("ItemTotalPrice").ToString) Then
                        myItemTotalPrice = Convert.ToDecimal(rowCusInvoiceD("ItemTotalPrice"))
                    End If
                    ' Total check: gross minus discount plus tax, rounded to 2 places, must be
                    ' within 0.01 of ItemTotalPrice. Example: 10 × 2 − 1 + 1.14 = 20.14, so a
                    ' sheet total of 20.14 passes, and 19.00, a total without tax, fails.
                    Dim difItemTotalPrice As Decimal = Math.Abs(Math.Round((myItemUnitPrice * myItemQty) - myItemDiscountAmount + myItemGSTAmount, 2, MidpointRounding.AwayFromZero) - myItemTotalPrice)

                    If difItemTotalPrice > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If

                    ' Tax check: the amount after discount, times the rate over 100 and rounded,
                    ' must be within 0.01 of ItemTaxAmount. Example at 6 per cent: (20 − 1) × 6 /
                    ' 100 = 1.14. The checks run in the order gross, total, tax, and the first one
                    ' to fail sets ErrorMsg.
                    Dim difTaxAmount As Decimal = Math.Abs(Math.Round((((myItemUnitPrice * myItemQty) - myItemDiscountAmount) * myItemTaxPercent) / 100, 2, MidpointRounding.AwayFromZero) - myItemGSTAmount)
                    If difTaxAmount > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Tax Amount is incorrect. Import failed."
                        Exit Function
                    End If

                    ' A line object is built only after all three checks pass for this line. Lines
                    ' built earlier are still discarded if a later line fails, because nothing is
                    ' handed back then.
                    Dim myAcSupInvoiceD = New AcSupInvoiceD
                    ' Each line gets a new GUID as its key, and AcSupInvoiceMID on the next line
                    ' ties it to the header.
                    myAcSupInvoiceD.AcSupInvoiceDID = Guid.NewGuid.ToString
                    myAcSupInvoiceD.AcSupInvoiceMID = myAcSupInvoiceM.AcSupInvoiceMID
                    myAcSupInvoiceD.ItemNo = iNoItem
                    myAcSupInvoiceD.ItemDisplaySeq = iNoItem
                    myAcSupInvoiceD.AcCompanyID = myAcCompanyID
                    ' Stock and UOM are stored empty for every line, so the lines carry no stock
                    ' item and the measurement below is empty too.
                    myAcSupInvoiceD.AcStockID = myAcStockID

                    myAcSupInvoiceD.AcStockUOMID = myAcStockUOMID

                    '2026-01-30: Import ItemUnitPrice already excluded GST
                    myAcSupInvoiceD.ItemUnitPrice = myItemUnitPrice


                    myAcSupInvoiceD.ItemQuantity = myItemQty
                    '2026-01-30: Import ItemGrossTotal already excluded GST
                    myAcSupInvoiceD.ItemGrossTotal = myItemUnitPrice * myItemQty

                    ' ItemDiscountType holds the discount amount converted to text rather than a
                    ' type code.
                    myAcSupInvoiceD.ItemDiscountType = CStr(myItemDiscountAmount).ToString
                    myAcSupInvoiceD.ItemDiscountAmount = myItemDiscountAmount
                    myAcSupInvoiceD.ItemTaxInput = String.Empty
                    '2026-01-30: Import Has GST Amount
                    myAcSupInvoiceD.ItemTaxAmount = myItemGSTAmount

                    ' The stored total price excludes tax and is not rounded: it is gross minus
                    ' discount. Example: 10 × 2 − 1 = 19, while the sheet's ItemTotalPrice of
                    ' 20.14 includes the 1.14 tax. The gross set above is unrounded too, so 3.335
                    ' × 3 is kept as 10.005.
                    myAcSupInvoiceD.ItemTotalPrice = myAcSupInvoiceD.ItemGrossTotal - myAcSupInvoiceD.ItemDiscountAmount
                    ' Every line carries the header's currency rate, so all lines of a document
                    ' convert at one rate.
                    myAcSupInvoiceD.ItemCurrencyRate = myCurrencyRate
                    ' Local amounts are the document amounts times the currency rate, unrounded;
                    ' at a rate of 4.5 a total of 19 becomes 85.5. The discount, tax and total
                    ' lines below follow the same rule.
                    myAcSupInvoiceD.ItemLocalGrossTotal = myAcSupInvoiceD.ItemGrossTotal * myAcSupInvoiceD.ItemCurrencyRate
                    myAcSupInvoiceD.ItemLocalDiscountAmount = myAcSupInvoiceD.ItemDiscountAmount * myAcSupInvoiceD.ItemCurrencyRate
                    myAcSupInvoiceD.ItemLocalTaxAmount = myAcSupInvoiceD.ItemTaxAmount * myAcSupInvoiceD.ItemCurrencyRate
                    myAcSupInvoiceD.ItemLocalTotalPrice = myAcSupInvoiceD.ItemTotalPrice * myAcSupInvoiceD.ItemCurrencyRate

                    myAcSupInvoiceD.ItemRemark1 = myItemRemark1
                    myAcSupInvoiceD.ItemRemark2 = String.Empty

                    myAcSupInvoiceD.MatchIsActive = "N"
                    myAcSupInvoiceD.MatchType = String.Empty
                    myAcSupInvoiceD.MatchDocumentNo = String.Empty
                    myAcSupInvoiceD.MatchItemNo = 0
                    myAcSupInvoiceD.SupplierSKU = String.Empty
                    myAcSupInvoiceD.CreateBy = myUserID
                    myAcSupInvoiceD.CreateDate = myUpdateDate
                    myAcSupInvoiceD.EditBy = myUserID
                    myAcSupInvoiceD.EditDate = myUpdateDate
                    myAcSupInvoiceD.Stamp = 0

                    myAcSupInvoiceD.AcLocationID = myCompanySetting.AcLocationID
                    ' The line's tax code is the trimmed TaxType from the sheet, or the empty cell
                    ' when none was given.
                    myAcSupInvoiceD.AcTaxID = myAcTaxIDPurchase
                    myAcSupInvoiceD.ItemIsGSTInclusive = myAcTaxID

                    myAcSupInvoiceD.ItemIsCapitalGoods = "N"
                    ' The rate from AcTax is stored both as ItemGSTPercent and, further down, as
                    ' the e-invoice tax rate.
                    myAcSupInvoiceD.ItemGSTPercent = myItemTaxPercent

                    ' The input unit price is the sheet's unit price. The WithGST unit price,
                    ' gross and discount below add the rate to the stored figures: at 6 per cent a
                    ' unit price of 10 becomes 10.6, a gross of 20 becomes 21.2 and a discount of
                    ' 1 becomes 1.06. The WithoutGST values are the figures unchanged.
                    myAcSupInvoiceD.ItemUnitPriceInput = myAcSupInvoiceD.ItemUnitPrice
                    '2026-01-30: Import ItemUnitPriceWithGST = ItemUnitPrice + GST
                    myAcSupInvoiceD.ItemUnitPriceWithGST = myAcSupInvoiceD.ItemUnitPrice + ((myAcSupInvoiceD.ItemUnitPrice * myItemTaxPercent) / 100)
                    '2026-01-30: Import ItemUnitPrice already excluded GST
                    myAcSupInvoiceD.ItemUnitPriceWithoutGST = myAcSupInvoiceD.ItemUnitPrice

                    '2026-01-30: Import ItemGrossTotalWithGST = ItemGrossTotal + GST
                    myAcSupInvoiceD.ItemGrossTotalWithGST = myAcSupInvoiceD.ItemGrossTotal + (myAcSupInvoiceD.ItemGrossTotal * myItemTaxPercent / 100)
                    '2026-01-30: Import ItemGrossTotal already excluded GST
                    myAcSupInvoiceD.ItemGrossTotalWithoutGST = myAcSupInvoiceD.ItemGrossTotal

                    '2026-01-30: Import ItemDiscountAmountWithGST = ItemDiscountAmount + GST
                    myAcSupInvoiceD.ItemDiscountAmountWithGST = myAcSupInvoiceD.ItemDiscountAmount + (myAcSupInvoiceD.ItemDiscountAmount * myItemTaxPercent / 100)
                    '2026-01-30: Import ItemDiscountAmount already excluded GST
                    myAcSupInvoiceD.ItemDiscountAmountWithoutGST = myAcSupInvoiceD.ItemDiscountAmount

                    '2026-01-30: ItemTotalPrice already excluded GST
                    Dim chkTotalPrice As Decimal = Math.Round(myAcSupInvoiceD.ItemTotalPrice + myItemGSTAmount, 2, MidpointRounding.AwayFromZero) - myItemTotalPrice
                    ' Like the rounded total check above, the computed total is rounded to 2
                    ' places and compared with the sheet total using the same 0.01 tolerance.
                    ' Example: 3 × 3.335 = 10.005 rounds to 10.01 and passes against a sheet
                    ' value of 10.01. It reports the same message as the rounded total check.
                    If Math.Abs(chkTotalPrice) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If

                    '2026-01-30: Import ItemTotalPriceWithGST = ItemTotalPrice + GST
                    myAcSupInvoiceD.ItemTotalPriceWithGST = myAcSupInvoiceD.ItemTotalPrice + myItemGSTAmount
                    ' The total with tax, set just above, adds the sheet's tax amount rather than
                    ' applying the rate: 19 + 1.14 = 20.14. It equals 21.2 − 1.06 from the
                    ' rate-based gross and discount only when the sheet's tax is exact to the
                    ' cent.
                    myAcSupInvoiceD.ItemTotalPriceWithoutGST = myAcSupInvoiceD.ItemTotalPrice
                    myAcSupInvoiceD.ItemGSTAmount = myItemGSTAmount
                    ' The local tax is the sheet's tax amount times the currency rate; the local
                    ' WithGST and WithoutGST figures below use the same multiplication on their
                    ' own amounts.
                    myAcSupInvoiceD.ItemLocalGSTAmount = myItemGSTAmount * myAcSupInvoiceD.ItemCurrencyRate
                    myAcSupInvoiceD.ItemLocalGrossTotalWithGST = myAcSupInvoiceD.ItemGrossTotalWithGST * myAcSupInvoiceD.ItemCurrencyRate
                    myAcSupInvoiceD.ItemLocalGrossTotalWithoutGST = myAcSupInvoiceD.ItemGrossTotalWithoutGST * myAcSupInvoiceD.ItemCurrencyRate

                    myAcSupInvoiceD.ItemLocalDiscountAmountWithGST = myAcSupInvoiceD.ItemDiscountAmountWithGST * myAcSupInvoiceD.ItemCurrencyRate
                    myAcSupInvoiceD.ItemLocalDiscountAmountWithoutGST = myAcSupInvoiceD.ItemDiscountAmountWithoutGST * myAcSupInvoiceD.ItemCurrencyRate
                    myAcSupInvoiceD.ItemLocalTotalPriceWithGST = myAcSupInvoiceD.ItemTotalPriceWithGST * myAcSupInvoiceD.ItemCurrencyRate
                    myAcSupInvoiceD.ItemLocalTotalPriceWithoutGST = myAcSupInvoiceD.ItemTotalPriceWithoutGST * myAcSupInvoiceD.ItemCurrencyRate

                    ' Item, tax, department and job accounts for every line come from the company
                    ' settings.
                    myAcSupInvoiceD.AccountNoItem = myCompanySetting.AccountNoSales
                    myAcSupInvoiceD.AccountNoGST = myCompanySetting.AccountNoGSTOutputControl
                    myAcSupInvoiceD.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                    myAcSupInvoiceD.AcAccountJobID = myCompanySetting.AcAccountJobID
                    ' The adjustment and system tax amounts are zero for imported lines, so their
                    ' header sums below are zero as well.
                    myAcSupInvoiceD.ItemGSTAdjustmentAmount = 0D
                    myAcSupInvoiceD.ItemGSTSystemAmount = 0D
                    myAcSupInvoiceD.ItemLocalGSTAdjustmentAmount = 0D
                    myAcSupInvoiceD.ItemLocalGSTSystemAmount = 0D

                    '2021-12-14: Implement SAPV-74 SUP001/CSS004
                    myAcSupInvoiceD.AccountNoDeferredGST = myCompanySetting.AccountNoDeferredGSTInput
                    myAcSupInvoiceD.AcTaxID_SRCA_C = String.Empty
                    myAcSupInvoiceD.AccountNoGST_SRCA_C = myCompanySetting.AccountNoGSTOutputControl
                    myAcSupInvoiceD.ItemGSTAdjustmentAmount_SRCA_C = 0D
                    myAcSupInvoiceD.ItemLocalGSTAdjustmentAmount_SRCA_C = 0D
                    myAcSupInvoiceD.AcTariffID = String.Empty
                    myAcSupInvoiceD.StockBarcode = String.Empty

                    'Smart Remark
                    myAcSupInvoiceD.ItemRemark3 = String.Empty

                    '2022-05-22: Enhance Invoice IBS012 - CSS013 Integration change the value from ItemRemark1
                    myAcSupInvoiceD.AcEInvoiceItemClassificationID = myEInvoiceClassification

                    ' The e-invoice description is ItemRemark1 cut to its first 300 characters.
                    If myAcSupInvoiceD.ItemRemark1.Length <= 300 Then
                        myAcSupInvoiceD.EInvoiceItemDescription = myAcSupInvoiceD.ItemRemark1
                    Else
                        myAcSupInvoiceD.EInvoiceItemDescription = myAcSupInvoiceD.ItemRemark1.Substring(0, 300)
                    End If

                    ' The e-invoice unit price excludes tax, matching the sheet's unit price.
                    myAcSupInvoiceD.EInvoiceItemUnitPrice = myAcSupInvoiceD.ItemUnitPriceWithoutGST

                    '2022-06-13: Enhance Invoice IBS012 CSS013 - change our default TaxType which is 999
                    '            IRB (Demo E-Invoice Platform v1.2 pdf page 74) has no reponse code 999
                    '            https://myinvois.hasil.gov.my/kod-cukai/
                    '            Response code like 01, 02...etc..
                    myAcSupInvoiceD.AcEInvoiceItemTaxTypeID = myAcEInvoiceItemTaxTypeID

                    '2022-05-22: Enhance Invoice IBS012 - CSS013 Integration change the value from EInvoiceItemTaxRate
                    myAcSupInvoiceD.EInvoiceItemTaxRate = myAcSupInvoiceD.ItemGSTPercent

                    ' The e-invoice tax amount is the sheet's tax amount, not a value recomputed
                    ' from the rate.
                    myAcSupInvoiceD.EInvoiceItemTaxAmount = myAcSupInvoiceD.ItemGSTAmount
                    myAcSupInvoiceD.EInvoiceItemTaxExemptionDetails = String.Empty
                    myAcSupInvoiceD.EInvoiceItemAmountExemptedFromTax = 0D

                    ' The e-invoice subtotal is the unrounded gross, and the total excluding tax
                    ' is gross minus discount.
                    myAcSupInvoiceD.EInvoiceItemSubTotal = myAcSupInvoiceD.ItemGrossTotalWithoutGST
                    myAcSupInvoiceD.EInvoiceItemTotalExcludingTax = myAcSupInvoiceD.ItemTotalPriceWithoutGST

                    myAcSupInvoiceD.EInvoiceItemQuantity = myAcSupInvoiceD.ItemQuantity

                    '2022-11-08: [GST_CL_27] NO Need change Data Foramt to unit or frequency
                    If myAcSupInvoiceD.AcStockUOMID.Length <= 5 Then
                        ' The unit of measure is cut to 5 characters; with the empty AcStockUOMID
                        ' set above, it stays empty.
                        myAcSupInvoiceD.EInvoiceItemMeasurement = myAcSupInvoiceD.AcStockUOMID
                    Else
                        myAcSupInvoiceD.EInvoiceItemMeasurement = myAcSupInvoiceD.AcStockUOMID.Substring(0, 5)
                    End If

                    myAcSupInvoiceD.EInvoiceItemDiscountRate = 0D
                    myAcSupInvoiceD.EInvoiceItemDiscountAmount = myAcSupInvoiceD.ItemDiscountAmount

                    myAcSupInvoiceD.EInvoiceItemFeeChargeRate = 0D
                    myAcSupInvoiceD.EInvoiceItemFeeChargeAmount = 0D

                    myAcSupInvoiceD.EInvoiceItemProductTariffCode = String.Empty
                    myAcSupInvoiceD.AcEInvoiceItemOriginCountryID = String.Empty

                    myAcSupInvoiceD.ItemAdvanceCostAmount = 0D
                    myAcSupInvoiceD.ItemLocalAdvanceCostAmount = 0D

                    'Add Item
                    myAcSupInvoiceDList.Add(myAcSupInvoiceD)
                Next

                '*****************************************
                'Header
                '******************************************
                '2. Sum Total from Detail
                myAcSupInvoiceM.DocumentItemGrossTotal = myAcSupInvoiceDList.Sum(Function(x) x.ItemGrossTotal)
                ' Header totals are plain sums over the built lines and are not rounded, so a line
                ' gross of 10.005 reaches DocumentItemGrossTotal as it is. DocumentItemTotalPrice
                ' below sums totals without tax.
                myAcSupInvoiceM.DocumentItemDiscountTotal = myAcSupInvoiceDList.Sum(Function(x) x.ItemDiscountAmount)
                myAcSupInvoiceM.DocumentItemTaxTotal = myAcSupInvoiceDList.Sum(Function(x) x.ItemTaxAmount)
                myAcSupInvoiceM.DocumentItemTotalPrice = myAcSupInvoiceDList.Sum(Function(x) x.ItemTotalPrice)

                '2. Total Summary from Detail
                '--------------------
                'Total Amount
                'Cent Balance
                'Final Total Amount
                '-------------------
                myAcSupInvoiceM.DocumentDiscountType = String.Empty
                myAcSupInvoiceM.DocumentDiscountAmount = 0D
                ' The net and final amounts include tax: one line of 19 with 1.14 tax gives 20.14
                ' for both. No cent balance or document discount is applied.
                myAcSupInvoiceM.DocumentNetAmount = myAcSupInvoiceDList.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcSupInvoiceM.DocumentCentBalance = 0D
                myAcSupInvoiceM.DocumentFinalAmount = myAcSupInvoiceM.DocumentNetAmount

                ' The local tax and local total price sum the lines' local figures; like the
                ' document figure, this total price excludes tax.
                myAcSupInvoiceM.DocumentLocalItemTaxTotal = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalTaxAmount)
                myAcSupInvoiceM.DocumentLocalItemTotalPrice = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalTotalPrice)
                myAcSupInvoiceM.DocumentLocalDiscountAmount = 0D
                ' The local net and final amounts sum the lines' local totals with tax. Every line
                ' uses the header's rate, so at 4.5 a net of 20.14 gives 90.63.
                myAcSupInvoiceM.DocumentLocalNetAmount = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                myAcSupInvoiceM.DocumentLocalCentBalance = 0D
                myAcSupInvoiceM.DocumentLocalFinalAmount = myAcSupInvoiceM.DocumentLocalNetAmount

                '2022-02-07 Imeplement GST_CL_14 SRCA(C)
                myAcSupInvoiceM.DocumentItemGrossTotalWithGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemGrossTotalWithGST)
                ' These WithGST and WithoutGST header figures are sums of the matching line
                ' figures; with one line of gross 20 at 6 per cent, DocumentItemGrossTotalWithGST
                ' is 21.2.
                myAcSupInvoiceM.DocumentItemGrossTotalWithoutGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                myAcSupInvoiceM.DocumentItemDiscountAmountWithGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemDiscountAmountWithGST)
                myAcSupInvoiceM.DocumentItemDiscountAmountWithoutGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                myAcSupInvoiceM.DocumentItemTotalPriceWithGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcSupInvoiceM.DocumentItemTotalPriceWithoutGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                myAcSupInvoiceM.DocumentItemGSTAmount = myAcSupInvoiceDList.Sum(Function(x) x.ItemGSTAmount)
                myAcSupInvoiceM.DocumentItemLocalGSTAmount = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalGSTAmount)
                myAcSupInvoiceM.DocumentLocalItemGrossTotal = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalGrossTotal)
                myAcSupInvoiceM.DocumentLocalItemGrossTotalWithGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                myAcSupInvoiceM.DocumentLocalItemGrossTotalWithoutGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                myAcSupInvoiceM.DocumentLocalItemDiscountTotalWithGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                myAcSupInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)
                myAcSupInvoiceM.DocumentItemGSTAdjustmentAmount = myAcSupInvoiceDList.Sum(Function(x) x.ItemGSTAdjustmentAmount)
                myAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalGSTAdjustmentAmount)
                myAcSupInvoiceM.DocumentItemGSTSystemAmount = myAcSupInvoiceDList.Sum(Function(x) x.ItemGSTSystemAmount)
                myAcSupInvoiceM.DocumentItemLocalGSTSystemAmount = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalGSTSystemAmount)
                ' The document-level discount tax and total GST fields stay zero; the summed line
                ' figures above carry the tax.
                myAcSupInvoiceM.DocumentDiscountGSTPercent = 0
                myAcSupInvoiceM.DocumentDiscountGSTAmount = 0
                myAcSupInvoiceM.DocumentLocalDiscountGSTAmount = 0
                myAcSupInvoiceM.DocumentDiscountAmountWithGST = 0
                myAcSupInvoiceM.DocumentDiscountAmountWithoutGST = 0
                myAcSupInvoiceM.DocumentLocalDiscountAmountWithGST = 0
                myAcSupInvoiceM.DocumentLocalDiscountAmountWithoutGST = 0

                myAcSupInvoiceM.DocumentTotalGSTAmount = 0
                myAcSupInvoiceM.DocumentTotalLocalGSTAmount = 0

                myAcSupInvoiceM.DocumentItemGSTAdjustmentAmount_SRCA_C = 0 'Enhance GST_CL_14 SR(C) 
                myAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount_SRCA_C = 0 'Enhance GST_CL_14 SR(C) 

                'Maintanence JEW-59
                myAcSupInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcSupInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myAcSupInvoiceM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myAcSupInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0

                ' E-invoice totals follow the line sums. The discount is the discount without tax,
                ' the tax is the summed line tax, and the net is the total without tax. Excluding
                ' tax subtracts the document discount, which is zero here; including tax adds the
                ' line tax back; payable is the final amount. Example: one line of 19 with 1.14
                ' tax gives 19 excluding tax, and 20.14 including tax and payable.
                myAcSupInvoiceM.EInvoiceTotalDiscountValue = myAcSupInvoiceM.DocumentItemDiscountAmountWithoutGST
                myAcSupInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                myAcSupInvoiceM.EInvoiceRoundingAmount = 0

                myAcSupInvoiceM.EInvoiceTotalTaxAmount = myAcSupInvoiceM.DocumentItemGSTAmount
                myAcSupInvoiceM.EInvoiceTotalNetAmount = myAcSupInvoiceM.DocumentItemTotalPriceWithoutGST
                myAcSupInvoiceM.EInvoiceTotalExcludingTax = myAcSupInvoiceM.DocumentItemTotalPriceWithoutGST - myAcSupInvoiceM.DocumentDiscountAmount
                myAcSupInvoiceM.EInvoiceTotalIncludingTax = myAcSupInvoiceM.EInvoiceTotalExcludingTax + myAcSupInvoiceM.DocumentItemGSTAmount
                myAcSupInvoiceM.EInvoiceTotalPayableAmount = myAcSupInvoiceM.DocumentFinalAmount

                '2022-05-06 Enhance BRAVATEC_SAP004
                myAcSupInvoiceM.DocumentItemAdvanceCostAmount = myAcSupInvoiceDList.Sum(Function(x) x.ItemAdvanceCostAmount)
                myAcSupInvoiceM.DocumentItemLocalAdvanceCostAmount = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalAdvanceCostAmount)

                ' The built objects reach the caller only here, after every line has passed; an
                ' early exit leaves the caller's empty objects in place.
                paramAcSupInvoiceM = myAcSupInvoiceM
                paramAcSupInvoiceD = myAcSupInvoiceDList

            Next

            ' True only when the loop finished with no early exit and no exception.
            VReturn = True

        Catch ex As Exception
            ' A date or amount that does not convert fails the document like a failed check, so
            ' the caller sends the file to Error. Any other exception ends the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                isHasError = True
                ErrorMsg = ex.Message
            End If
            ' paramError gets every exception message, including those that also set isHasError;
            ' the caller checks isHasError first.
            paramError = ex.Message
            VReturn = False
        End Try

        Return VReturn

    End Function

    ''' <summary>
    ''' Inserts one header and its lines on a connection of its own, in a single transaction. Any
    ''' exception returns False with its message in paramError.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcSupInvoiceM As AcSupInvoiceM, ByRef paramMyAcSupInvoiceD As List(Of AcSupInvoiceD), ByRef paramError As String, ByRef paramAcSupInvoiceMFromExcel As DataTable) As Boolean

        Dim VReturn As Boolean = False

        Try
            ' WHERE 1 = 2 returns no rows but the full column schema. The empty tables below take
            ' on that schema, and the command builders produce their INSERT commands from it.
            Dim SQL As String = "SELECT * FROM AcSupInvoiceM WHERE 1 = 2"
            Dim SQLD As String = "SELECT * FROM AcSupInvoiceD WHERE 1 = 2"

            ' A connection of its own, so the transaction below involves nothing done on the field
            ' connection used for the lookups.
            Using db As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                'Header
                '-------
                Dim da As New SqlDataAdapter(SQL, db)
                ' The builder derives the INSERT statement from the adapter's select, so the
                ' insert covers the columns that select returned.
                Dim cb As New SqlCommandBuilder(da)

                'Detail
                '-------
                Dim daD As New SqlDataAdapter(SQLD, db)
                ' The line adapter works like the header adapter, on the same connection, so both
                ' inserts can share one transaction.
                Dim cbD As New SqlCommandBuilder(daD)

                Dim dt As New DataTable("AcSupInvoiceM")  'Name Use for Update MasterDetail
                ' Fill opens and closes the connection itself. The tables get the database's
                ' columns and no rows, so the only rows present at Update are the ones added here.
                da.Fill(dt)
                Dim dtD As New DataTable("AcSupInvoiceD")  'Name Use for Update MasterDetail
                daD.Fill(dtD)

                ' Setting a column the table does not have throws, which becomes a save failure,
                ' so each name assigned below must exist in AcSupInvoiceM.
                Dim row As DataRow = dt.NewRow
                row("AcSupInvoiceMID") = paramMyAcSupInvoiceM.AcSupInvoiceMID
                row("AcSupplierID") = paramMyAcSupInvoiceM.AcSupplierID
                row("AcLocationID") = paramMyAcSupInvoiceM.AcLocationID
                ' The document date is the date parsed in DoCalculate, with no time part.
                row("DocumentDate") = paramMyAcSupInvoiceM.DocumentDate

                ' An empty or missing term falls back to CASH.
                row("AcTermID") = If(String.IsNullOrEmpty(paramMyAcSupInvoiceM.AcTermID), "CASH", paramMyAcSupInvoiceM.AcTermID)
                row("SupplierDONumber") = paramMyAcSupInvoiceM.SupplierDONumber
                row("SupplierInvoiceNumber") = paramMyAcSupInvoiceM.SupplierInvoiceNumber
                row("DocumentItemGrossTotal") = paramMyAcSupInvoiceM.DocumentItemGrossTotal
                row("DocumentItemDiscountTotal") = paramMyAcSupInvoiceM.DocumentItemDiscountTotal
                row("DocumentItemTaxTotal") = paramMyAcSupInvoiceM.DocumentItemTaxTotal
                row("DocumentItemTotalPrice") = paramMyAcSupInvoiceM.DocumentItemTotalPrice

                row("DocumentDiscountType") = paramMyAcSupInvoiceM.DocumentDiscountType
                row("DocumentDiscountAmount") = paramMyAcSupInvoiceM.DocumentDiscountAmount
                row("DocumentNetAmount") = paramMyAcSupInvoiceM.DocumentNetAmount
                row("DocumentCentBalance") = paramMyAcSupInvoiceM.DocumentCentBalance
                row("DocumentFinalAmount") = paramMyAcSupInvoiceM.DocumentFinalAmount
                row("AcCurrencyID") = paramMyAcSupInvoiceM.AcCurrencyID
                row("CurrencyRate") = paramMyAcSupInvoiceM.CurrencyRate

                row("DocumentLocalItemTaxTotal") = paramMyAcSupInvoiceM.DocumentLocalItemTaxTotal
                row("DocumentLocalItemTotalPrice") = paramMyAcSupInvoiceM.DocumentLocalItemTotalPrice
                row("DocumentLocalDiscountAmount") = paramMyAcSupInvoiceM.DocumentLocalDiscountAmount
                row("DocumentLocalNetAmount") = paramMyAcSupInvoiceM.DocumentLocalNetAmount
                row("DocumentLocalCentBalance") = paramMyAcSupInvoiceM.DocumentLocalCentBalance
                row("DocumentLocalFinalAmount") = paramMyAcSupInvoiceM.DocumentLocalFinalAmount

                row("RefDocumentNo") = paramMyAcSupInvoiceM.RefDocumentNo
                row("DocumentRemark") = paramMyAcSupInvoiceM.DocumentRemark
                row("ExtraRemark1") = paramMyAcSupInvoiceM.ExtraRemark1
                row("ExtraRemark2") = paramMyAcSupInvoiceM.ExtraRemark2
                row("ExtraRemark3") = paramMyAcSupInvoiceM.ExtraRemark3
                row("ExtraRemark4") = paramMyAcSupInvoiceM.ExtraRemark4
                row("DocumentNote") = paramMyAcSupInvoiceM.DocumentNote
                row("IsCancel") = paramMyAcSupInvoiceM.IsCancel
                row("CreateBy") = paramMyAcSupInvoiceM.CreateBy
                row("CreateDate") = paramMyAcSupInvoiceM.CreateDate
                row("EditBy") = paramMyAcSupInvoiceM.EditBy
                row("EditDate") = paramMyAcSupInvoiceM.EditDate
                row("Stamp") = paramMyAcSupInvoiceM.Stamp

                row("DocumentIsGSTSelfBilled") = paramMyAcSupInvoiceM.DocumentIsGSTSelfBilled
                row("DocumentGSTSelfBilledApprovalNumber") = paramMyAcSupInvoiceM.DocumentGSTSelfBilledApprovalNumber
                row("ImportDeclarationNumber") = paramMyAcSupInvoiceM.ImportDeclarationNumber

                '2019-01-18 - Enahance SUP005 CSS014 GST Standard Rate Import
                row("AcCompanyID") = paramMyAcSupInvoiceM.AcCompanyID
                row("IsEnableGST") = paramMyAcSupInvoiceM.IsEnableGST
                row("DocumentItemGrossTotalWithGST") = paramMyAcSupInvoiceM.DocumentItemGrossTotalWithGST
                row("DocumentItemGrossTotalWithoutGST") = paramMyAcSupInvoiceM.DocumentItemGrossTotalWithoutGST
                row("DocumentItemDiscountAmountWithGST") = paramMyAcSupInvoiceM.DocumentItemDiscountAmountWithGST
                row("DocumentItemDiscountAmountWithoutGST") = paramMyAcSupInvoiceM.DocumentItemDiscountAmountWithoutGST
                row("DocumentItemTotalPriceWithGST") = paramMyAcSupInvoiceM.DocumentItemTotalPriceWithGST
                row("DocumentItemTotalPriceWithoutGST") = paramMyAcSupInvoiceM.DocumentItemTotalPriceWithoutGST
                row("DocumentItemGSTAmount") = paramMyAcSupInvoiceM.DocumentItemGSTAmount
                row("DocumentItemLocalGSTAmount") = paramMyAcSupInvoiceM.DocumentItemLocalGSTAmount
                row("DocumentLocalItemGrossTotal") = paramMyAcSupInvoiceM.DocumentLocalItemGrossTotal
                row("DocumentLocalItemGrossTotalWithGST") = paramMyAcSupInvoiceM.DocumentLocalItemGrossTotalWithGST
                row("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcSupInvoiceM.DocumentLocalItemGrossTotalWithoutGST
                row("DocumentLocalItemDiscountTotalWithGST") = paramMyAcSupInvoiceM.DocumentLocalItemDiscountTotalWithGST
                row("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcSupInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                row("AccountNoTrade") = paramMyAcSupInvoiceM.AccountNoTrade
                row("AcAccountDepartmentID") = paramMyAcSupInvoiceM.AcAccountDepartmentID
                row("AcAccountJobID") = paramMyAcSupInvoiceM.AcAccountJobID
                row("AccountNoDiscount") = paramMyAcSupInvoiceM.AccountNoDiscount
                row("AccountNoTax") = paramMyAcSupInvoiceM.AccountNoTax
                row("DocumentItemGSTAdjustmentAmount") = paramMyAcSupInvoiceM.DocumentItemGSTAdjustmentAmount
                row("DocumentItemLocalGSTAdjustmentAmount") = paramMyAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount
                row("DocumentItemGSTSystemAmount") = paramMyAcSupInvoiceM.DocumentItemGSTSystemAmount
                row("DocumentItemLocalGSTSystemAmount") = paramMyAcSupInvoiceM.DocumentItemLocalGSTSystemAmount
                row("AcTaxIDDocumentDiscount") = paramMyAcSupInvoiceM.AcTaxIDDocumentDiscount
                row("DocumentDiscountIsGSTInclusive") = paramMyAcSupInvoiceM.DocumentDiscountIsGSTInclusive

                row("DocumentDiscountGSTPercent") = paramMyAcSupInvoiceM.DocumentDiscountGSTPercent
                row("DocumentDiscountGSTAmount") = paramMyAcSupInvoiceM.DocumentDiscountGSTAmount
                row("DocumentLocalDiscountGSTAmount") = paramMyAcSupInvoiceM.DocumentLocalDiscountGSTAmount
                row("DocumentDiscountAmountWithGST") = paramMyAcSupInvoiceM.DocumentDiscountAmountWithGST
                row("DocumentDiscountAmountWithoutGST") = paramMyAcSupInvoiceM.DocumentDiscountAmountWithoutGST
                row("DocumentLocalDiscountAmountWithGST") = paramMyAcSupInvoiceM.DocumentLocalDiscountAmountWithGST
                row("DocumentLocalDiscountAmountWithoutGST") = paramMyAcSupInvoiceM.DocumentLocalDiscountAmountWithoutGST

                row("DocumentTotalGSTAmount") = paramMyAcSupInvoiceM.DocumentTotalGSTAmount
                row("DocumentTotalLocalGSTAmount") = paramMyAcSupInvoiceM.DocumentTotalLocalGSTAmount
                row("AccountNoGSTForDiscount") = paramMyAcSupInvoiceM.AccountNoGSTForDiscount

                row("IsDeferredGST") = paramMyAcSupInvoiceM.IsDeferredGST
                row("GSTDocumentDate") = paramMyAcSupInvoiceM.GSTDocumentDate

                '2021-12-14: Implement SAPV-74 SUP001/CSS004
                row("AcPurchaseGroupMID") = paramMyAcSupInvoiceM.AcPurchaseGroupMID

                '2022-02-07 Imeplement GST_CL_14 SRCA(C)
                row("DocumentItemGSTAdjustmentAmount_SRCA_C") = paramMyAcSupInvoiceM.DocumentItemGSTAdjustmentAmount_SRCA_C
                row("DocumentItemLocalGSTAdjustmentAmount_SRCA_C") = paramMyAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount_SRCA_C

                '2022-08-26 Implement Maintenance SMART-572
                row("SSTExemptionCertNumber") = paramMyAcSupInvoiceM.SSTExemptionCertNumber

                '2023-12-11 : Implement SMART-832 New SST Framework
                row("IsEnableSVT") = paramMyAcSupInvoiceM.IsEnableSVT
                row("IsEnableSLT") = paramMyAcSupInvoiceM.IsEnableSLT

                row("IsEnableEInvoiceMYS") = paramMyAcSupInvoiceM.IsEnableEInvoiceMYS
                row("AcEInvoiceDocumentFlowID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentFlowID
                row("AcEInvoiceDocumentStatusID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentStatusID
                row("AcEInvoiceDocumentOverallStatusID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentOverallStatusID
                ' Optional dates with no value are written explicitly as DBNull; the same pattern
                ' repeats for every optional date below.
                If Not paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom.HasValue Then
                    row("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    row("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If Not paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo.HasValue Then
                    row("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    row("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If

                If Not paramMyAcSupInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate.HasValue Then
                    row("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    row("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcSupInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate
                End If

                If Not paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateFrom.HasValue Then
                    row("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    row("EInvoiceEligibleSubmitDateFrom") = paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateFrom
                End If
                If Not paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateTo.HasValue Then
                    row("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    row("EInvoiceEligibleSubmitDateTo") = paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateTo
                End If

                If Not paramMyAcSupInvoiceM.EInvoiceEligibleScheduledSubmitDate.HasValue Then
                    row("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    row("EInvoiceEligibleScheduledSubmitDate") = paramMyAcSupInvoiceM.EInvoiceEligibleScheduledSubmitDate
                End If

                If Not paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateFrom.HasValue Then
                    row("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    row("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If Not paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateTo.HasValue Then
                    row("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    row("EInvoiceEligibleRequestRejectDateTo") = paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateTo
                End If
                If Not paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateFrom.HasValue Then
                    row("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    row("EInvoiceEligibleCancelDateFrom") = paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateFrom
                End If
                If Not paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateTo.HasValue Then
                    row("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    row("EInvoiceEligibleCancelDateTo") = paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateTo
                End If


                row("IsConsolidatedEInvoice") = paramMyAcSupInvoiceM.IsConsolidatedEInvoice
                row("EInvoiceDocumentNumber_Consolidated") = paramMyAcSupInvoiceM.EInvoiceDocumentNumber_Consolidated

                ' These supplier columns take the sheet's values from the first row of the grouped
                ' header table, not the company values DoCalculate put on the object. Each cell's
                ' raw value is written as it is.
                row("EInvoiceRegName_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0).Item("EInvoiceRegName_Supplier")
                row("EInvoiceRegName_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegName_Buyer
                row("EInvoiceRegTIN_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0).Item("EInvoiceRegTIN_Supplier")
                row("EInvoiceRegNumber_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0).Item("EInvoiceRegNumber_Supplier")
                row("EInvoiceSupplierIsMalaysian") = paramMyAcSupInvoiceM.EInvoiceSupplierIsMalaysian
                row("EInvoiceSupplierRegType") = paramAcSupInvoiceMFromExcel.Rows(0).Item("EInvoiceSupplierRegType")
                row("EInvoiceSupplierRegNumber_NRIC") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_NRIC
                row("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_PASSPORT
                row("EInvoiceSupplierRegNumber_BRN") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_BRN
                row("EInvoiceSupplierRegNumber_ARMY") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_ARMY

                row("EInvoiceRegSSTNumber_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0).Item("EInvoiceRegSSTNumber_Supplier")
                row("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier
                row("EInvoiceRegEmail_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0).Item("EInvoiceRegEmail_Supplier")
                row("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcSupInvoiceM.AcEInvoiceSupplierMSICID_Supplier
                row("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier

                ' Buyer columns, unlike the supplier ones above, come from the object and so from
                ' the company settings.
                row("EInvoiceRegTIN_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegTIN_Buyer
                row("EInvoiceRegNumber_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegNumber_Buyer
                row("EInvoiceBuyerIsMalaysian") = paramMyAcSupInvoiceM.EInvoiceBuyerIsMalaysian
                row("EInvoiceBuyerRegType") = paramMyAcSupInvoiceM.EInvoiceBuyerRegType
                row("EInvoiceBuyerRegNumber_NRIC") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_NRIC
                row("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_PASSPORT
                row("EInvoiceBuyerRegNumber_BRN") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_BRN
                row("EInvoiceBuyerRegNumber_ARMY") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_ARMY

                row("EInvoiceRegSSTNumber_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegSSTNumber_Buyer
                row("EInvoiceRegEmail_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegEmail_Buyer

                row("EInvoiceAddressLine0_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0).Item("EInvoiceAddressLine0_Supplier")
                row("EInvoiceAddressLine1_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0).Item("EInvoiceAddressLine1_Supplier")
                row("EInvoiceAddressLine2_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0).Item("EInvoiceAddressLine2_Supplier")
                row("EInvoiceAddressPostalZone_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0).Item("EInvoiceAddressPostalZone_Supplier")
                row("EInvoiceAddressCityName_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0).Item("EInvoiceAddressCityName_Supplier")
                row("AcEInvoiceAddressStateID_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0).Item("AcEInvoiceAddressStateID_Supplier")
                row("AcEInvoiceAddressCountryID_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0).Item("AcEInvoiceAddressCountryID_Supplier")

                row("EInvoiceAddressLine0_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressLine0_Buyer
                row("EInvoiceAddressLine1_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressLine1_Buyer
                row("EInvoiceAddressLine2_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressLine2_Buyer
                row("EInvoiceAddressPostalZone_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressPostalZone_Buyer
                row("EInvoiceAddressCityName_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressCityName_Buyer
                row("AcEInvoiceAddressStateID_Buyer") = paramMyAcSupInvoiceM.AcEInvoiceAddressStateID_Buyer
                row("AcEInvoiceAddressCountryID_Buyer") = paramMyAcSupInvoiceM.AcEInvoiceAddressCountryID_Buyer

                row("EInvoiceRegContactNumber_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0).Item("EInvoiceRegContactNumber_Supplier")
                row("EInvoiceRegContactNumber_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegContactNumber_Buyer

                row("EInvoiceVersion") = paramMyAcSupInvoiceM.EInvoiceVersion
                row("AcEInvoiceDocumentTypeID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentTypeID
                row("EInvoiceDocumentNumber") = paramMyAcSupInvoiceM.EInvoiceDocumentNumber
                row("EInvoiceValidationUUID_Original") = paramMyAcSupInvoiceM.EInvoiceValidationUUID_Original
                row("EInvoiceCancelReason") = paramMyAcSupInvoiceM.EInvoiceCancelReason
                row("EInvoiceDate") = paramMyAcSupInvoiceM.EInvoiceDate
                row("EInvoiceDateTime") = paramMyAcSupInvoiceM.EInvoiceDateTime
                row("EInvoiceIssuerDigitalSignature") = paramMyAcSupInvoiceM.EInvoiceIssuerDigitalSignature
                row("AcEInvoiceCurrencyID") = paramMyAcSupInvoiceM.AcEInvoiceCurrencyID
                row("EInvoiceCurrencyRate") = paramMyAcSupInvoiceM.EInvoiceCurrencyRate
                row("AcEInvoiceBillingFrequencyID") = paramMyAcSupInvoiceM.AcEInvoiceBillingFrequencyID
                If Not paramMyAcSupInvoiceM.EInvoiceBillingPeriodStartDate.HasValue Then
                    row("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    row("EInvoiceBillingPeriodStartDate") = paramMyAcSupInvoiceM.EInvoiceBillingPeriodStartDate
                End If
                If Not paramMyAcSupInvoiceM.EInvoiceBillingPeriodEndDate.HasValue Then
                    row("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    row("EInvoiceBillingPeriodEndDate") = paramMyAcSupInvoiceM.EInvoiceBillingPeriodEndDate
                End If

                row("AcEInvoiceItemTaxTypeID_Document") = paramMyAcSupInvoiceM.AcEInvoiceItemTaxTypeID_Document
                row("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcSupInvoiceM.EInvoiceDocumentTaxAmountPerTaxType
                row("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcSupInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                row("EInvoiceDocumentTaxExemptionDetails") = paramMyAcSupInvoiceM.EInvoiceDocumentTaxExemptionDetails
                row("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcSupInvoiceM.EInvoiceDocumentAmountExemptedFromTax

                row("EInvoiceTotalExcludingTax") = paramMyAcSupInvoiceM.EInvoiceTotalExcludingTax
                row("EInvoiceTotalIncludingTax") = paramMyAcSupInvoiceM.EInvoiceTotalIncludingTax
                row("EInvoiceTotalNetAmount") = paramMyAcSupInvoiceM.EInvoiceTotalNetAmount
                row("EInvoiceTotalDiscountValue") = paramMyAcSupInvoiceM.EInvoiceTotalDiscountValue
                row("EInvoiceTotalFeeChargeAmount") = paramMyAcSupInvoiceM.EInvoiceTotalFeeChargeAmount
                row("EInvoiceTotalTaxAmount") = paramMyAcSupInvoiceM.EInvoiceTotalTaxAmount
                row("EInvoiceTotalPayableAmount") = paramMyAcSupInvoiceM.EInvoiceTotalPayableAmount
                row("EInvoiceRoundingAmount") = paramMyAcSupInvoiceM.EInvoiceRoundingAmount

                row("AcEInvoicePaymentModeID") = paramMyAcSupInvoiceM.AcEInvoicePaymentModeID
                row("EInvoiceSupplierBankAccountNumber") = paramMyAcSupInvoiceM.EInvoiceSupplierBankAccountNumber
                row("EInvoicePaymentTerms") = paramMyAcSupInvoiceM.EInvoicePaymentTerms

                row("EInvoicePrePaymentAmount") = paramMyAcSupInvoiceM.EInvoicePrePaymentAmount
                If Not paramMyAcSupInvoiceM.EInvoicePrePaymentDate.HasValue Then
                    row("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    row("EInvoicePrePaymentDate") = paramMyAcSupInvoiceM.EInvoicePrePaymentDate
                End If
                If Not paramMyAcSupInvoiceM.EInvoicePrePaymentDateTime.HasValue Then
                    row("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    row("EInvoicePrePaymentDateTime") = paramMyAcSupInvoiceM.EInvoicePrePaymentDateTime
                End If
                row("EInvoicePrePaymentReferenceNumber") = paramMyAcSupInvoiceM.EInvoicePrePaymentReferenceNumber

                row("EInvoiceBillReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceBillReferenceNumber
                row("EInvoiceIsShippingRecipientApplicable") = paramMyAcSupInvoiceM.EInvoiceIsShippingRecipientApplicable
                row("EInvoiceIsBillingSameAsShipping") = paramMyAcSupInvoiceM.EInvoiceIsBillingSameAsShipping
                row("EInvoiceShippingRecipientName") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientName
                row("EInvoiceShippingRecipientAddressLine0") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressLine0
                row("EInvoiceShippingRecipientAddressLine1") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressLine1
                row("EInvoiceShippingRecipientAddressLine2") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressLine2
                row("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressPostalZone
                row("EInvoiceShippingRecipientAddressCityName") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressCityName
                row("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcSupInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient
                row("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcSupInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient

                row("EInvoiceShippingRecipientTIN") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientTIN
                row("EInvoiceShippingRecipientRegNumber") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber

                row("EInvoiceShippingRecipientIsMalaysian") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientIsMalaysian
                row("EInvoiceShippingRecipientRegType") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegType
                row("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC
                row("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT
                row("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_BRN
                row("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY

                row("EInvoiceCustomsFormReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceCustomsFormReferenceNumber
                row("EInvoiceIncoterms") = paramMyAcSupInvoiceM.EInvoiceIncoterms
                row("EInvoiceFreeTradeAgreement") = paramMyAcSupInvoiceM.EInvoiceFreeTradeAgreement
                row("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcSupInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter
                row("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber

                row("EInvoiceAdditionalDiscountAmount") = paramMyAcSupInvoiceM.EInvoiceAdditionalDiscountAmount
                row("EInvoiceAdditionalFeeAmount") = paramMyAcSupInvoiceM.EInvoiceAdditionalFeeAmount
                row("EInvoiceOtherChargesIsEnabled") = paramMyAcSupInvoiceM.EInvoiceOtherChargesIsEnabled
                row("EInvoiceOtherChargesAmount") = paramMyAcSupInvoiceM.EInvoiceOtherChargesAmount
                row("EInvoiceOtherChargesReason") = paramMyAcSupInvoiceM.EInvoiceOtherChargesReason

                row("EInvoiceSubmissionUUID") = paramMyAcSupInvoiceM.EInvoiceSubmissionUUID
                row("EInvoiceValidationUUID") = paramMyAcSupInvoiceM.EInvoiceValidationUUID
                If Not paramMyAcSupInvoiceM.EInvoiceValidationDateTime.HasValue Then
                    row("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    row("EInvoiceValidationDateTime") = paramMyAcSupInvoiceM.EInvoiceValidationDateTime
                End If

                If Not paramMyAcSupInvoiceM.EInvoiceValidationDate.HasValue Then
                    row("EInvoiceValidationDate") = DBNull.Value
                Else
                    row("EInvoiceValidationDate") = paramMyAcSupInvoiceM.EInvoiceValidationDate
                End If

                row("EInvoiceValidationLink") = paramMyAcSupInvoiceM.EInvoiceValidationLink
                row("EInvoiceSubmissionDocumentUUID") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentUUID
                row("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                row("EInvoiceSubmissionDocumentIsRejected") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentIsRejected
                row("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode
                row("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage
                row("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget
                row("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If Not paramMyAcSupInvoiceM.EInvoiceSubmissionRequestDate.HasValue Then
                    row("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    row("EInvoiceSubmissionRequestDate") = paramMyAcSupInvoiceM.EInvoiceSubmissionRequestDate
                End If
                row("EInvoiceSubmissionRequestBy") = paramMyAcSupInvoiceM.EInvoiceSubmissionRequestBy
                row("EInvoiceSubmissionRequestBody") = paramMyAcSupInvoiceM.EInvoiceSubmissionRequestBody
                If Not paramMyAcSupInvoiceM.EInvoiceSubmissionResponseDate.HasValue Then
                    row("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    row("EInvoiceSubmissionResponseDate") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseDate
                End If
                row("EInvoiceSubmissionResponseBy") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseBy
                row("EInvoiceSubmissionResponseBody") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseBody
                row("EInvoiceSubmissionResponseIsError") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseIsError
                row("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode
                row("EInvoiceSubmissionResponseErrorCode") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorCode
                row("EInvoiceSubmissionResponseErrorMessage") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorMessage
                row("EInvoiceSubmissionResponseErrorTarget") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorTarget
                row("EInvoiceSubmissionResponseErrorDetails") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorDetails

                If Not paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestDate.HasValue Then
                    row("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    row("EInvoiceGetSubmissionRequestDate") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestDate
                End If
                row("EInvoiceGetSubmissionRequestBy") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestBy
                row("EInvoiceGetSubmissionRequestBody") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestBody
                If Not paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseDate.HasValue Then
                    row("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    row("EInvoiceGetSubmissionResponseDate") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseDate
                End If
                row("EInvoiceGetSubmissionResponseBy") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseBy
                row("EInvoiceGetSubmissionResponseBody") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseBody
                row("EInvoiceGetSubmissionResponseIsError") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseIsError
                row("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                row("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorCode
                row("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorMessage
                row("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorTarget
                row("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorDetails

                row("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID
                row("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentCount
                If Not paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived.HasValue Then
                    row("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    row("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                row("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputOverallStatus
                row("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID
                row("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                row("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID
                row("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID
                row("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName
                row("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                row("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                row("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName
                row("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID
                row("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If Not paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued.HasValue Then
                    row("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    row("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If Not paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived.HasValue Then
                    row("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    row("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If Not paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated.HasValue Then
                    row("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    row("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                row("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales
                row("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                row("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount
                row("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal
                row("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus
                If Not paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime.HasValue Then
                    row("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    row("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If Not paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime.HasValue Then
                    row("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    row("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                row("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason
                row("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID

                If Not paramMyAcSupInvoiceM.EInvoiceCancelRequestDate.HasValue Then
                    row("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    row("EInvoiceCancelRequestDate") = paramMyAcSupInvoiceM.EInvoiceCancelRequestDate
                End If
                row("EInvoiceCancelRequestBy") = paramMyAcSupInvoiceM.EInvoiceCancelRequestBy
                row("EInvoiceCancelRequestBody") = paramMyAcSupInvoiceM.EInvoiceCancelRequestBody
                If Not paramMyAcSupInvoiceM.EInvoiceCancelResponseDate.HasValue Then
                    row("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    row("EInvoiceCancelResponseDate") = paramMyAcSupInvoiceM.EInvoiceCancelResponseDate
                End If
                row("EInvoiceCancelResponseBy") = paramMyAcSupInvoiceM.EInvoiceCancelResponseBy
                row("EInvoiceCancelResponseBody") = paramMyAcSupInvoiceM.EInvoiceCancelResponseBody
                row("EInvoiceCancelResponseIsError") = paramMyAcSupInvoiceM.EInvoiceCancelResponseIsError
                row("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode
                row("EInvoiceCancelResponseErrorCode") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorCode
                row("EInvoiceCancelResponseErrorMessage") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorMessage
                row("EInvoiceCancelResponseErrorTarget") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorTarget
                row("EInvoiceCancelResponseErrorDetails") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorDetails

                row("EInvoiceProcessStamp") = paramMyAcSupInvoiceM.EInvoiceProcessStamp
                row("EInvoiceProcessName") = paramMyAcSupInvoiceM.EInvoiceProcessName
                row("EInvoiceProcessBy") = paramMyAcSupInvoiceM.EInvoiceProcessBy
                If Not paramMyAcSupInvoiceM.EInvoiceProcessStartDate.HasValue Then
                    row("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    row("EInvoiceProcessStartDate") = paramMyAcSupInvoiceM.EInvoiceProcessStartDate
                End If
                If Not paramMyAcSupInvoiceM.EInvoiceProcessEndDate.HasValue Then
                    row("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    row("EInvoiceProcessEndDate") = paramMyAcSupInvoiceM.EInvoiceProcessEndDate
                End If
                row("EInvoiceProcessLog") = paramMyAcSupInvoiceM.EInvoiceProcessLog

                row("EInvoiceSEPSelfServiceUrl") = paramMyAcSupInvoiceM.EInvoiceSEPSelfServiceUrl
                row("EInvoiceMatchType") = paramMyAcSupInvoiceM.EInvoiceMatchType
                row("EInvoiceMatchDocumentNo") = paramMyAcSupInvoiceM.EInvoiceMatchDocumentNo
                row("EInvoiceMatchReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceMatchReferenceNumber

                row("DocumentItemAdvanceCostAmount") = paramMyAcSupInvoiceM.DocumentItemAdvanceCostAmount
                row("DocumentItemLocalAdvanceCostAmount") = paramMyAcSupInvoiceM.DocumentItemLocalAdvanceCostAmount
                row("AdvanceCostCalculationMethod") = paramMyAcSupInvoiceM.AdvanceCostCalculationMethod

                ' The header row is only added to the in-memory table here; nothing reaches the
                ' database until the Update calls below.
                dt.Rows.Add(row)

                'Loop and add to Detail
                For Each objOld As AcSupInvoiceD In paramMyAcSupInvoiceD

                    ' One detail row per built line, in item order; each carries the header's
                    ' AcSupInvoiceMID set in DoCalculate.
                    Dim rowD As DataRow = dtD.NewRow

                    rowD("AcSupInvoiceDID") = objOld.AcSupInvoiceDID
                    rowD("AcSupInvoiceMID") = objOld.AcSupInvoiceMID
                    rowD("ItemNo") = objOld.ItemNo
                    rowD("ItemDisplaySeq") = objOld.ItemDisplaySeq
                    rowD("AcCompanyID") = objOld.AcCompanyID
                    rowD("AcStockID") = objOld.AcStockID
                    rowD("AcStockUOMID") = objOld.AcStockUOMID
                    rowD("ItemUnitPrice") = objOld.ItemUnitPrice
                    rowD("ItemQuantity") = objOld.ItemQuantity
                    rowD("ItemGrossTotal") = objOld.ItemGrossTotal
                    ' String fields that may be Nothing are written as DBNull; fields not wrapped
                    ' this way are written as they are.
                    rowD("ItemDiscountType") = If(objOld.ItemDiscountType Is Nothing, DBNull.Value, objOld.ItemDiscountType)
                    rowD("ItemDiscountAmount") = objOld.ItemDiscountAmount
                    rowD("ItemTaxInput") = objOld.ItemTaxInput
                    rowD("ItemTaxAmount") = objOld.ItemTaxAmount
                    rowD("ItemTotalPrice") = objOld.ItemTotalPrice
                    rowD("ItemCurrencyRate") = objOld.ItemCurrencyRate
                    rowD("ItemLocalGrossTotal") = objOld.ItemLocalGrossTotal
                    rowD("ItemLocalDiscountAmount") = objOld.ItemLocalDiscountAmount
                    rowD("ItemLocalTaxAmount") = objOld.ItemLocalTaxAmount
                    rowD("ItemLocalTotalPrice") = objOld.ItemLocalTotalPrice
                    rowD("ItemRemark1") = If(objOld.ItemRemark1 Is Nothing, DBNull.Value, objOld.ItemRemark1)
                    rowD("ItemRemark2") = If(objOld.ItemRemark2 Is Nothing, DBNull.Value, objOld.ItemRemark2)
                    rowD("MatchIsActive") = objOld.MatchIsActive
                    rowD("MatchType") = If(objOld.MatchType Is Nothing, DBNull.Value, objOld.MatchType)
                    rowD("MatchDocumentNo") = If(objOld.MatchDocumentNo Is Nothing, DBNull.Value, objOld.MatchDocumentNo)
                    rowD("MatchItemNo") = objOld.MatchItemNo
                    rowD("SupplierSKU") = objOld.SupplierSKU
                    rowD("CreateBy") = If(objOld.CreateBy Is Nothing, DBNull.Value, objOld.CreateBy)
                    ' CreateDate and EditDate are nullable on the line object; a missing value
                    ' becomes DBNull.
                    rowD("CreateDate") = If(Not objOld.CreateDate.HasValue, DBNull.Value, objOld.CreateDate.Value)
                    rowD("EditBy") = If(objOld.EditBy Is Nothing, DBNull.Value, objOld.EditBy)
                    rowD("EditDate") = If(Not objOld.EditDate.HasValue, DBNull.Value, objOld.EditDate.Value)
                    rowD("Stamp") = objOld.Stamp
                    rowD("AcLocationID") = objOld.AcLocationID
                    rowD("AcTaxID") = If(objOld.AcTaxID Is Nothing, DBNull.Value, objOld.AcTaxID)
                    rowD("ItemIsGSTInclusive") = objOld.ItemIsGSTInclusive
                    rowD("ItemIsCapitalGoods") = objOld.ItemIsCapitalGoods
                    rowD("ItemGSTPercent") = objOld.ItemGSTPercent
                    rowD("ItemUnitPriceInput") = objOld.ItemUnitPriceInput
                    rowD("ItemUnitPriceWithGST") = objOld.ItemUnitPriceWithGST
                    rowD("ItemUnitPriceWithoutGST") = objOld.ItemUnitPriceWithoutGST
                    rowD("ItemGrossTotalWithGST") = objOld.ItemGrossTotalWithGST
                    rowD("ItemGrossTotalWithoutGST") = objOld.ItemGrossTotalWithoutGST
                    rowD("ItemDiscountAmountWithGST") = objOld.ItemDiscountAmountWithGST
                    rowD("ItemDiscountAmountWithoutGST") = objOld.ItemDiscountAmountWithoutGST
                    rowD("ItemTotalPriceWithGST") = objOld.ItemTotalPriceWithGST
                    rowD("ItemTotalPriceWithoutGST") = objOld.ItemTotalPriceWithoutGST
                    rowD("ItemGSTAmount") = objOld.ItemGSTAmount
                    rowD("ItemLocalGSTAmount") = objOld.ItemLocalGSTAmount
                    rowD("ItemLocalGrossTotalWithGST") = objOld.ItemLocalGrossTotalWithGST
                    rowD("ItemLocalGrossTotalWithoutGST") = objOld.ItemLocalGrossTotalWithoutGST
                    rowD("ItemLocalDiscountAmountWithGST") = objOld.ItemLocalDiscountAmountWithGST
                    rowD("ItemLocalDiscountAmountWithoutGST") = objOld.ItemLocalDiscountAmountWithoutGST
                    rowD("ItemLocalTotalPriceWithGST") = objOld.ItemLocalTotalPriceWithGST
                    rowD("ItemLocalTotalPriceWithoutGST") = objOld.ItemLocalTotalPriceWithoutGST
                    rowD("AccountNoItem") = objOld.AccountNoItem
                    rowD("AccountNoGST") = objOld.AccountNoGST
                    rowD("AcAccountDepartmentID") = objOld.AcAccountDepartmentID
                    rowD("AcAccountJobID") = objOld.AcAccountJobID
                    rowD("ItemGSTAdjustmentAmount") = objOld.ItemGSTAdjustmentAmount
                    rowD("ItemGSTSystemAmount") = objOld.ItemGSTSystemAmount
                    rowD("ItemLocalGSTAdjustmentAmount") = objOld.ItemLocalGSTAdjustmentAmount
                    rowD("ItemLocalGSTSystemAmount") = objOld.ItemLocalGSTSystemAmount

                    '2021-12-14: Implement SAPV-74 SUP001/CSS004
                    rowD("AccountNoDeferredGST") = objOld.AccountNoDeferredGST
                    rowD("AcTaxID_SRCA_C") = objOld.AcTaxID_SRCA_C
                    rowD("AccountNoGST_SRCA_C") = objOld.AccountNoGST_SRCA_C
                    rowD("ItemGSTAdjustmentAmount_SRCA_C") = objOld.ItemGSTAdjustmentAmount_SRCA_C
                    rowD("ItemLocalGSTAdjustmentAmount_SRCA_C") = objOld.ItemLocalGSTAdjustmentAmount_SRCA_C
                    rowD("AcTariffID") = If(objOld.AcTariffID Is Nothing, DBNull.Value, objOld.AcTariffID)
                    rowD("StockBarcode") = If(objOld.StockBarcode Is Nothing, DBNull.Value, objOld.StockBarcode)
                    rowD("ItemRemark3") = If(objOld.ItemRemark3 Is Nothing, DBNull.Value, objOld.ItemRemark3)

                    '2022-05-22: Enhance Invoice IBS012 - CSS013 Integration change the value from ItemRemark1
                    rowD("AcEInvoiceItemClassificationID") = If(objOld.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, objOld.AcEInvoiceItemClassificationID)
                    rowD("EInvoiceItemDescription") = objOld.EInvoiceItemDescription
                    rowD("EInvoiceItemUnitPrice") = objOld.EInvoiceItemUnitPrice

                    rowD("AcEInvoiceItemTaxTypeID") = objOld.AcEInvoiceItemTaxTypeID

                    '2022-05-22: Enhance Invoice IBS012 - CSS013 Integration change the value from EInvoiceItemTaxRate
                    rowD("EInvoiceItemTaxRate") = objOld.EInvoiceItemTaxRate

                    rowD("EInvoiceItemTaxAmount") = objOld.EInvoiceItemTaxAmount
                    rowD("EInvoiceItemTaxExemptionDetails") = If(objOld.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, objOld.EInvoiceItemTaxExemptionDetails)
                    rowD("EInvoiceItemAmountExemptedFromTax") = objOld.EInvoiceItemAmountExemptedFromTax

                    rowD("EInvoiceItemSubTotal") = objOld.EInvoiceItemSubTotal
                    rowD("EInvoiceItemTotalExcludingTax") = objOld.EInvoiceItemTotalExcludingTax
                    rowD("EInvoiceItemQuantity") = objOld.EInvoiceItemQuantity
                    rowD("EInvoiceItemMeasurement") = If(objOld.EInvoiceItemMeasurement Is Nothing, DBNull.Value, objOld.EInvoiceItemMeasurement)

                    rowD("EInvoiceItemDiscountRate") = objOld.EInvoiceItemDiscountRate
                    rowD("EInvoiceItemDiscountAmount") = objOld.EInvoiceItemDiscountAmount
                    rowD("EInvoiceItemFeeChargeRate") = objOld.EInvoiceItemFeeChargeRate
                    rowD("EInvoiceItemFeeChargeAmount") = objOld.EInvoiceItemFeeChargeAmount

                    rowD("EInvoiceItemProductTariffCode") = If(objOld.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, objOld.EInvoiceItemProductTariffCode)
                    rowD("AcEInvoiceItemOriginCountryID") = If(objOld.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, objOld.AcEInvoiceItemOriginCountryID)

                    rowD("ItemAdvanceCostAmount") = objOld.ItemAdvanceCostAmount
                    rowD("ItemLocalAdvanceCostAmount") = objOld.ItemLocalAdvanceCostAmount

                    dtD.Rows.Add(rowD)

                Next

                ' The header row is inserted first, then the lines, which carry its
                ' AcSupInvoiceMID. One transaction spans the two updates, so a failure while
                ' inserting the lines also undoes the header.
                db.Open()
                ' Every command on the connection must be enlisted in the open transaction, so
                ' both the select command and the generated insert command of each adapter get it
                ' before Update.
                Using tx As SqlTransaction = db.BeginTransaction()
                    da.SelectCommand.Transaction = tx
                    da.InsertCommand = cb.GetInsertCommand()
                    da.InsertCommand.Transaction = tx
                    daD.SelectCommand.Transaction = tx
                    daD.InsertCommand = cbD.GetInsertCommand()
                    daD.InsertCommand.Transaction = tx

                    ' Update sends the generated INSERT for each row added above.
                    da.Update(dt)

                    daD.Update(dtD)
                    ' If either Update throws, Commit is skipped and disposing the transaction
                    ' rolls both inserts back; the exception then becomes a False return below.
                    tx.Commit()
                End Using
            End Using

            VReturn = True

        Catch ex As Exception
            ' The caller throws this message, which ends the run in DoSyncData's outer handler.
            paramError = ex.Message
            VReturn = False
        End Try

        Return VReturn

    End Function

    ''' <summary>
    ''' Posts one saved supplier invoice by running the pfPostSupInvoiceEInvoice procedure with its
    ''' AcSupInvoiceMID. Any exception, a timeout included, returns False with its message in
    ''' paramError.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcSupInvoiceM As AcSupInvoiceM, ByRef paramError As String) As Boolean

        Dim VReturn As Boolean = False

        Try

            ' The local connection has the same name as the field and hides it here, so posting
            ' runs on its own connection and leaves the lookup connection alone.
            Using myConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                myConnection.Open()
                ' The timeout is 600 seconds, well above the SqlCommand default of 30, so a long
                ' posting is not cut short.
                Dim myCmd As New SqlClient.SqlCommand("EXEC pfPostSupInvoiceEInvoice @AcSupInvoiceMID", myConnection) With {.CommandType = CommandType.Text, .CommandTimeout = 600}
                ' The AcSupInvoiceMID goes in as a command parameter rather than being pasted into
                ' the command text.
                myCmd.Parameters.AddWithValue("AcSupInvoiceMID", paramMyAcSupInvoiceM.AcSupInvoiceMID)
                ' Nothing the procedure returns is read; success means only that no exception was
                ' raised.
                myCmd.ExecuteNonQuery()
                myConnection.Close()
            End Using
            VReturn = True

        Catch ex As Exception
            paramError = ex.Message
            VReturn = False
        End Try

        Return VReturn
    End Function


#Region "Check Import Format"
    ''' <summary>
    ''' Lists the 29 columns every import sheet must contain. It covers each column that
    ''' DoSyncData's header and line views select, so ToTable cannot fail on a sheet that passed
    ''' IsValidExcelColumns. A column added to those views must also be added here.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            ' Cleared first so that repeated runs on the same instance do not add the names twice.
            .Clear()
            .Add("AcSupInvoiceMID")
            .Add("SupplierInvoiceNumber")
            .Add("DocumentDate")
            .Add("CurrencyCode")
            .Add("CurrencyRate")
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
            .Add("EInvoiceRegName_Supplier")
            .Add("EInvoiceRegTIN_Supplier")
            .Add("EInvoiceRegNumber_Supplier")
            .Add("EInvoiceSupplierRegType")
            .Add("EInvoiceRegSSTNumber_Supplier")
            .Add("EInvoiceRegEmail_Supplier")
            .Add("EInvoiceAddressLine0_Supplier")
            .Add("EInvoiceAddressLine1_Supplier")
            .Add("EInvoiceAddressLine2_Supplier")
            .Add("EInvoiceAddressPostalZone_Supplier")
            .Add("EInvoiceAddressCityName_Supplier")
            .Add("AcEInvoiceAddressStateID_Supplier")
            .Add("AcEInvoiceAddressCountryID_Supplier")
            .Add("EInvoiceRegContactNumber_Supplier")


        End With
    End Sub

    ''' <summary>
    ''' Checks the first table of the imported dataset for every expected column. Each missing name
    ''' is appended to paramColumnsNotFound, and True is returned only when none is missing. Any
    ''' exception, such as a dataset with no table, returns False, possibly with an empty list, so
    ''' the caller's message may then name no column.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim VReturn As Boolean = False
        Try
            Dim iColumnsNotFound As Integer = 0
            For Each i As String In FExpectedColumnList
                If dsExcelImported.Tables(0).Columns.IndexOf(i) < 0 Then
                    iColumnsNotFound += 1
                    paramColumnsNotFound.Add(i)
                End If
            Next

            ' Example: a sheet lacking CurrencyCode and TaxType leaves the count at 2 and returns
            ' False, having added both names in list order.
            If iColumnsNotFound = 0 Then VReturn = True Else VReturn = False
        Catch ex As Exception
            VReturn = False
        End Try

        Return VReturn
    End Function
#End Region

End Class
