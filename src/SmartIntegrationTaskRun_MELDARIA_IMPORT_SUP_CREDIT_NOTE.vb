Imports ValbeRo.EldeNix.DynaMod.Models
Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Scheduled task that imports supplier credit notes from spreadsheet files in ImportPath. Each
''' distinct AcSupCreditNoteMID in a file becomes one document, which is built, saved and posted in
''' turn. IDs reported as already existing are skipped. Files end in the Error or Processed
''' subfolder. A file stays in ImportPath after a run-wide exception, or after a duplicate; in the
''' duplicate case it is also copied to Processed.
''' </summary>
Public Class SmartIntegrationTaskRun_MELDARIA_IMPORT_SUP_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' The class-wide connection used by the AcCurrency and AcTax lookups in DoCalculate, and
    ''' handed to the SmartCompanySystemSetting and AcSupplier constructors. DoSyncData replaces it
    ''' with a new connection at the start of every run, built from myDBConnection. DoSaveToDatabase
    ''' and DoPostingTransaction each declare a local connection with the same name. Inside those
    ''' two methods the name refers to the local one, so nothing there touches this field.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Column names a spreadsheet must have. DoInit_ExpectedColumnList fills this list at the start
    ''' of each run, and IsValidExcelColumns reads it for every file. Entries are only ever added
    ''' and never removed. A repeated name tests the same column again, so it does not change
    ''' whether a file passes or fails.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' Set by DoCalculate when a document fails a check. DoSyncData reads it and clears it before
    ''' the next document.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' Holds the text of the last failed check in DoCalculate, or the message of a date, rate or
    ''' amount that did not convert there. DoSyncData writes it to the on-screen log and to
    ''' SyncErrorLog, prefixed with the document ID. It then empties it together with isHasError, so
    ''' a message never carries over to the next document in the file.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Marks the current file for the Error folder. It is reset after each file is moved.
    ''' </summary>
    Private isMoveToError As Boolean = False

    ''' <summary>
    ''' Adds nothing to the base behaviour. The trigger method is passed to the base class
    ''' unchanged.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Identifies this task by storing its enum value in AcIntegrationTaskMID. Nothing else is
    ''' prepared here, so per-run state such as the expected column list, the connection and the
    ''' company settings is set up at the start of DoSyncData.
    ''' </summary>
    Public Sub New()
        AcIntegrationTaskMID = IntegrationTaskEnum.MELDARIA_IMPORT_SUP_CREDIT_NOTE
    End Sub

    ''' <summary>
    ''' Drives the whole import. It lists the matching files in ImportPath and rejects any file
    ''' whose first table lacks an expected column. For each credit-note ID not reported as
    ''' existing, it builds the document with DoCalculate, writes it with DoSaveToDatabase and posts
    ''' it with DoPostingTransaction, and it finally moves the file. DoCalculate reports its verdict
    ''' through the class fields isHasError, ErrorMsg and isMoveToError. The run ends Success only
    ''' when no file set hasError, and any exception that escapes the file loop ends it as Failed.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base implementation runs first, before any of the per-run flags below are reset.
        MyBase.DoSyncData()
        ' The instance outlives a single run, so the flags left by a previous run are cleared
        ' first.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False
        Dim dtTimeStart As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim intCountRows As Integer = 0
        Dim txErrorLog As String = String.Empty

        ' Must run before the first call to IsValidExcelColumns, which compares each file's first
        ' table with the names this fills in. It appends to FExpectedColumnList rather than
        ' replacing its contents.
        DoInit_ExpectedColumnList()

        ' DoCalculate's currency and tax lookups go through this connection. The save and the post
        ' each open their own.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        ' Created once per run and shared by every document of every file in it. The location,
        ' account numbers and e-invoice registration values that DoCalculate copies all come from
        ' this one object. It and the client below are built before the Try, so an exception from
        ' either constructor is not handled by this method's Catch, and SyncStatus is not set here
        ' in that case.
        Dim mySystemSetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' Built once per run. DoCalculate reads only its EInvoiceVersion, which is copied to every
        ' document header.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' Any exception raised inside the file loop lands in the Catch at the end of this method
        ' and stops all remaining files. That includes the exceptions this method throws itself
        ' after a failed DoCalculate, save or post. Whatever was saved and posted before that
        ' point stays in the database.
        Try
            Dim myImportErrorFolder As String
            Dim myImportProcessedFolder As String
            Dim myBackupProcessFileName As String

            ' Run-level failure flag. It is never cleared inside the loop, so one bad file is
            ' enough for the run to finish as Failed, even when every later file imports without
            ' trouble.
            Dim hasError As Boolean = False

            Dim myIntegrationManager As SmartIntegrationManager = New SmartIntegrationManager(myDBConnection.DBConnectionString)

            Dim myResultRunning As String = ""
            Dim myTotalFiles As Integer = 0
            ' Counts the files started so far, for the [n/total] part of the progress text.
            ' Example: with three matching files, the second pass shows [2/3 files].
            Dim myTotalFile As Integer = 0

            ' Passed as the search pattern to Directory.GetFiles, so it may contain the wildcards
            ' * and ?. Only files whose names match it are imported.
            myBackupProcessFileName = FileFormatFileName
            ' The Error and Processed folders are not created up front. Each is created only when
            ' a file first has to be moved there.
            myImportErrorFolder = IO.Path.Combine(ImportPath, "Error")
            ' Both subfolders sit inside ImportPath. The top-directory-only search below keeps
            ' files already moved there from being picked up again.
            myImportProcessedFolder = IO.Path.Combine(ImportPath, "Processed")

            'Process files in the Import folder level only
            Dim filePaths As String() = IO.Directory.GetFiles(ImportPath, myBackupProcessFileName, SearchOption.TopDirectoryOnly)

            ' Optional: Sort by filename
            Array.Sort(filePaths)

            'File Format check
            myTotalFiles = filePaths.Length

            ' One step per file; the position is advanced as each file starts.
            pbarMaster.Properties.Maximum = myTotalFiles
            ' The bar starts empty for each run. With no matching files, Maximum is zero and the
            ' loop body never runs, so the run ends with hasError False and status Success.
            pbarMaster.Position = 0

            ' The file list is read once, before the loop. A file dropped into ImportPath during
            ' the run waits for the next run. Files are taken in the order Array.Sort gave them: a
            ' culture-sensitive comparison of full paths, so with a shared folder the file names
            ' decide the order.
            For Each file As String In filePaths
                ' Reset for each file. The final status after the loop depends only on hasError.
                Me.SyncStatus = SyncStatusEnum.Success
                ' Set only when a document is skipped as a duplicate within the sheet. It keeps
                ' the source file in ImportPath after the file is copied to Processed. Unlike
                ' hasError, it is declared inside the loop and starts False for every file.
                Dim hasFileError As Boolean = False

                myTotalFile += 1
                intCountRows += 1

                ' Example: the second of 1,250 files shows [2/1,250 files]. The n0 format prints
                ' no decimals and uses the group separator of the current culture.
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", file, myTotalFile.ToString("n0"), myTotalFiles.ToString("n0"))
                DoAddLog(lblProgress.Text)

                ' Position is raised before the file is read, so the bar counts a file as done
                ' while it is still being processed. After the last file it equals Maximum.
                pbarMaster.Position += 1
                ' Lets the form repaint the label and progress bar. The work otherwise runs in
                ' this method without yielding.
                Application.DoEvents()

                ' Collects the missing-column report for this file only; a new builder per file
                ' keeps earlier files' text out of it. Nothing else in the loop writes to it.
                Dim SB As New Text.StringBuilder 'Untuk log yang akan dikirimkan kepada user

                ' A new reader per file, so nothing from the previous file's dataset is seen here.
                ' If DoImportFile throws, the exception is not caught in the loop. It ends the run
                ' through the outer Catch, and this file and all later ones stay in ImportPath.
                Dim myExcel As New SmartExcelLib
                ' Only the first table of DatasetForProcessing is used.
                myExcel.DoImportFile(file, True)

                Dim myDataset As DataSet = myExcel.DatasetForProcessing
                'Prepare procedure
                'Validate the data in Excel by checking specific fields.
                Dim myColumnNotFound As New List(Of String)
                ' A file missing any expected column is rejected as a whole. The missing names go
                ' to both the user log and SyncErrorLog.
                If Not IsValidExcelColumns(myDataset, myColumnNotFound) Then
                    'header not found
                    SB.AppendLine()
                    ' Example of what both logs receive for a sheet that lacks CurrencyRate and
                    ' ItemRemark3: a blank line, then Invalid File Format: and the path, then a
                    ' line reading Columns must exists for:, then the two names on lines of their
                    ' own, in the order of FExpectedColumnList.
                    SB.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", file, vbCrLf))

                    ' SyncErrorLog receives the report one line at a time. DoAddLog receives it as
                    ' a single block once the loop over missing names has finished.
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", file, vbCrLf))

                    For Each Col In myColumnNotFound
                        SB.AppendLine(String.Format("{0}", Col))
                        SyncErrorLog.AppendLine(String.Format("{0}", Col))
                    Next

                    DoAddLog(SB.ToString())

                    ' Created outside the inner Try, so a failure to create the folder is not
                    ' logged as a failed move. It escapes to the outer Catch and ends the run,
                    ' with this file still in ImportPath. CreateDirectory also creates any missing
                    ' parent folders.
                    If Not IO.Directory.Exists(myImportErrorFolder) Then IO.Directory.CreateDirectory(myImportErrorFolder)

                    Try
                        ' A copy that overwrites, followed by a delete, replaces a same-named file
                        ' already in Error, where File.Move would throw. If the delete fails, the
                        ' source stays in ImportPath and is read again on the next run.
                        IO.File.Copy(file, Path.Combine(myImportErrorFolder, IO.Path.GetFileName(file)), True)
                        ' Reached only if the copy succeeded, because a failed copy jumps straight
                        ' to the Catch. A file whose copy fails therefore stays in ImportPath as
                        ' well and is checked again on the next run.
                        IO.File.Delete(file)
                    Catch ex As Exception
                        ' The failure is recorded only in SyncErrorLog, not through DoAddLog, and
                        ' the loop carries on. hasError is set just after this block, so the run
                        ' still ends as Failed.
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myImportErrorFolder, ex.Message))
                    End Try

                    ' No document from a file with missing columns is imported.
                    hasError = True
                    ' Skips the document loop and the final move block for this file, which has
                    ' already been handled above. Without it the file would go on to the Processed
                    ' branch even though its columns were rejected.
                    Continue For
                End If

                'Loopthru the each document within the excel
                Dim myDocList As IEnumerable(Of DataRow) =
                        From row As DataRow In myDataset.Tables(0).Rows()
                        Select row

                'Get all unique documents
                Dim myListOfUniqueDocumentID As List(Of String) =
                        (From row In myDocList
                            Select row.Field(Of String)("AcSupCreditNoteMID")).Distinct.ToList()

                ' Each distinct AcSupCreditNoteMID is one document, handled in the order it first
                ' appears. All rows carrying that ID are its item lines.
                Dim intCountActiveDocument As Integer = 0
                ' Counts the documents started within the current file, for the [n/total] progress
                ' text. Both counters are declared inside the file loop, so they restart at zero
                ' for each file.
                Dim intActiveDocument As Integer = 0

                intCountActiveDocument = myListOfUniqueDocumentID.Count

                ' The ID list is built with Field(Of String). A blank ID cell therefore becomes
                ' Nothing, and Distinct keeps it as an entry of its own. If the reader typed the
                ' ID column as something other than text, Field(Of String) throws
                ' InvalidCastException while the list is built, which ends the run through the
                ' outer Catch.
                For Each myDocumentID In myListOfUniqueDocumentID
                    intActiveDocument += 1

                    ' Example: in a file with five distinct IDs, the third shows [3/5 documents]
                    ' after its ID. The count restarts with every file.
                    lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", myDocumentID, intActiveDocument.ToString("n0"), intCountActiveDocument.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    'Checking if the record document number is already exist or not
                    If Not SmartIntegrationLib.IsExists_AcSupCreditNoteMID(myDocumentID, myDBConnection) Then '<--- Remember to select correct function to avoid unexpected error!!!

                        ' Logged only for IDs the existence check does not report. Everything from
                        ' here down to the posting runs for this single ID before the next ID is
                        ' looked at.
                        DoAddLog(String.Format("Creating New Document: {0}", myDocumentID))

                        Application.DoEvents()

                        'Prepare dataview, autofilter and ready to insert to database
                        Dim dvSourceM As New DataView(myDataset.Tables(0))
                        ' The same filter selects the item rows further down, so the header and
                        ' the lines come from the same set of rows.
                        Dim cmdSQLD As New SymeTra("[AcSupCreditNoteMID] = @DocumentNumber#s")
                        ' Binds the current ID to the DocumentNumber placeholder.
                        ' GenerateScript(False) on the next line turns the template into the
                        ' filter text, and the same object is reused unchanged for the item view
                        ' further down.
                        cmdSQLD.SetParameter("DocumentNumber", myDocumentID, True)
                        ' The view now holds only this ID's rows, in the sheet's row order. Both
                        ' the header table and the item table below are copied out of views
                        ' filtered this way.
                        dvSourceM.RowFilter = cmdSQLD.GenerateScript(False)

                        ' Header columns copied out of the filtered view. Besides the date,
                        ' currency and match number that DoCalculate reads, the fourteen supplier
                        ' e-invoice columns in this list are the ones DoSaveToDatabase later reads
                        ' straight from the first row of this table.
                        Dim arrFields As String() = {
                        "AcSupCreditNoteMID",
                        "DocumentDate",
                        "TaxType",
                        "AcEInvoiceItemClassificationID",
                        "AcEInvoiceItemTaxTypeID",
                        "EInvoiceRegName_Supplier",
                        "EInvoiceRegTIN_Supplier",
                        "EInvoiceRegNumber_Supplier",
                        "EInvoiceSupplierRegType",
                        "EInvoiceRegSSTNumber_Supplier",
                        "EInvoiceRegEmail_Supplier",
                        "EInvoiceAddressLine0_Supplier",
                        "EInvoiceAddressLine1_Supplier",
                        "EInvoiceAddressLine2_Supplier",
                        "EInvoiceAddressPostalZone_Supplier",
                        "EInvoiceAddressCityName_Supplier",
                        "AcEInvoiceAddressStateID_Supplier",
                        "AcEInvoiceAddressCountryID_Supplier",
                        "EInvoiceRegContactNumber_Supplier",
                        "CurrencyCode",
                        "CurrencyRate",
                        "MatchDocumentNo"
                        }

                        ' ToTable with False keeps one row per spreadsheet line. Every name in the
                        ' list is in FExpectedColumnList, so the column check guarantees that
                        ' ToTable finds them all.
                        Dim MyTable As DataTable = dvSourceM.ToTable(False, arrFields)
                        ' Rows are grouped by ID and DocumentDate, and one row is kept per group.
                        ' All rows here share the same ID, so more than one group means the lines
                        ' disagree on DocumentDate. Two rows are then left and the whole document
                        ' is skipped. The other columns, TaxType among them, are taken from the
                        ' first row of each group and are not compared.
                        MyTable = MyTable.AsEnumerable().GroupBy(Function(row) New With {
                                                            Key .AcSupCreditNoteMID = row("AcSupCreditNoteMID"),
                                                            Key .DocumentDate = row("DocumentDate")
                                                            }).Select(Function(grp) grp.First()).CopyToDataTable()
                        ' A skipped duplicate sets hasError, not isMoveToError. The file therefore
                        ' goes through the Processed branch rather than to Error. No part of this
                        ' document is saved.
                        If MyTable.Rows.Count > 1 Then
                            ' Unlike a failed check, this case writes nothing to SyncErrorLog. The
                            ' message appears only through DoAddLog, and outside the on-screen log
                            ' the only trace is the run's Failed status.
                            DoAddLog("----------------------------------------------------------------------------------------------------")
                            DoAddLog(String.Format("Record skipped due to Duplicate AcSupCreditNoteMID within the Excel: {0}", myDocumentID))
                            DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                            Application.DoEvents()

                            ' hasError makes the run end as Failed. hasFileError, on the next
                            ' line, keeps the source file in ImportPath after its copy to
                            ' Processed. The whole sheet is therefore read again on the next run,
                            ' where any IDs that the existence check then reports are skipped.
                            hasError = True
                            hasFileError = True
                        Else
                            ' MyTable has exactly one row in this branch, so the body runs once
                            ' per document.
                            For Each dtRow As DataRow In MyTable.Rows
                                ' The values below are only logged. DoCalculate reads the rows
                                ' again and sets the same supplier and term.
                                Dim DocumentDate = dtRow("DocumentDate").ToString()
                                Dim DocumentSupplierID As String = "SUPPLIER"
                                Dim DocumentAcTermID As String = "CASH"
                                Dim DocumentReference As String = String.Empty
                                Dim DocumentRemark As String = String.Empty

                                ' These log lines show the raw header values and the fixed
                                ' supplier and term. Nothing is validated here, so a badly formed
                                ' date is still logged as text before DoCalculate rejects it.
                                DoAddLog(String.Format("Document Date: {0}", DocumentDate))
                                DoAddLog(String.Format("Supplier ID : {0}", DocumentSupplierID))
                                DoAddLog(String.Format("AcTerm ID : {0}", DocumentAcTermID))
                                DoAddLog(String.Format("Document Reference : {0}", DocumentReference))
                                DoAddLog(String.Format("Document Remark : {0}", DocumentRemark))
                                Application.DoEvents()

                                ' A second view over the same table, with the same filter. The
                                ' header table above keeps one row per ID and date, so the item
                                ' lines must be taken again from here. This view keeps every row
                                ' that carries the ID.
                                Dim dvSourceD As New DataView(myDataset.Tables(0))
                                dvSourceD.RowFilter = cmdSQLD.GenerateScript(False)
                                ' Item columns, giving one output row per sheet line. TaxType,
                                ' AcEInvoiceItemTaxTypeID, AcEInvoiceItemClassificationID and
                                ' MatchDocumentNo are also in the header list, but DoCalculate
                                ' reads them per line from this table. Lines of one document may
                                ' therefore carry different tax codes and tax types.
                                Dim arrItemFields As String() = {
                        "ItemRemark1",
                        "ItemQuantity",
                        "ItemUnitPrice",
                        "ItemDiscountAmount",
                        "TaxType",
                        "ItemTaxAmount",
                        "AcEInvoiceItemClassificationID",
                        "MatchDocumentNo",
                        "AcEInvoiceItemTaxTypeID",
                        "ItemGrossTotal", 'Tied with calculation. Don't change.
                        "ItemTotalPrice",
                        "ItemRemark3"
                        }

                                ' ToTable(False, ...) keeps repeated rows. Two identical sheet
                                ' lines for one ID become two item lines, numbered 1 and 2.
                                Dim MyTableItem As DataTable = dvSourceD.ToTable(False, arrItemFields)

                                ' Numbering for the log only. DoCalculate numbers the same rows
                                ' again, in the same order, so the logged numbers match the saved
                                ' ItemNo values.
                                Dim ItemNo = 0
                                ' This loop only writes to the log. None of the values it converts
                                ' are passed on; DoCalculate reads and converts every cell again
                                ' itself.
                                For Each ItemDtRow As DataRow In MyTableItem.Rows
                                    ItemNo += 1

                                    Dim ItemStockID As String = String.Empty
                                    Dim ItemStockUOMID As String = String.Empty
                                    Dim ItemMargin As String = ItemDtRow("ItemRemark1").ToString()
                                    Dim ItemRemark3 As String = ItemDtRow("ItemRemark3").ToString()

                                    Dim ItemCostOfGoods As Decimal = 0
                                    Dim ItemQty As Decimal = 0
                                    Dim ItemUnitPrice As Decimal = 0
                                    Dim ItemDisc As Decimal = 0
                                    ' Logged untrimmed. DoCalculate trims the code only after
                                    ' AcTax has accepted it.
                                    Dim ItemTaxCode As String = ItemDtRow("TaxType").ToString()
                                    Dim ItemTaxAmount As Decimal = 0
                                    Dim AcEInvoiceItemClassificationID As String = ItemDtRow("AcEInvoiceItemClassificationID").ToString()

                                    ' These conversions run before DoCalculate's checks. A
                                    ' non-numeric amount already throws here; its message is
                                    ' logged, and DoCalculate fails the document on it.
                                    Try
                                    ' The four conversions share one Try, so the first one that
                                    ' fails skips the rest. Example: if ItemTaxAmount is not a
                                    ' number, the quantity, unit price and discount are all logged
                                    ' as zero, even when their own cells are valid.
                                    If Not String.IsNullOrEmpty(ItemDtRow("ItemTaxAmount").ToString()) Then
                                        ItemTaxAmount = Convert.ToDecimal(ItemDtRow("ItemTaxAmount"))
                                    End If
                                    If Not String.IsNullOrEmpty(ItemDtRow("ItemQuantity").ToString()) Then
                                        ItemQty = Convert.ToDecimal(ItemDtRow("ItemQuantity"))
                                    End If
                                    If Not String.IsNullOrEmpty(ItemDtRow("ItemUnitPrice").ToString()) Then
                                        ItemUnitPrice = Convert.ToDecimal(ItemDtRow("ItemUnitPrice"))
                                    End If
                                    If Not String.IsNullOrEmpty(ItemDtRow("ItemDiscountAmount").ToString()) Then
                                        ItemDisc = Convert.ToDecimal(ItemDtRow("ItemDiscountAmount"))
                                    End If
                                    Catch exLog As Exception
                                        ' Only the exception message is logged, without the column
                                        ' name, and logging carries on with the next field and
                                        ' line.
                                        DoAddLog(exLog.Message)
                                    End Try

                                    DoAddLog(String.Format("   Item No: {0}", ItemNo.ToString))
                                    DoAddLog(String.Format("   Stock ID: {0}", ItemStockID))
                                    DoAddLog(String.Format("   UOM ID: {0}", ItemStockUOMID))
                                    DoAddLog(String.Format("   Item Remark 1 : {0}", ItemMargin))
                                    DoAddLog(String.Format("   Item Remark 3 : {0}", ItemRemark3))
                                    ' N0 shows no decimals and rounds a half away from zero, so a
                                    ' quantity of 2.5 is logged as 3 while DoCalculate works with
                                    ' 2.5. The N2 lines below do the same at two places: a unit
                                    ' price of 12.345 is logged as 12.35.
                                    DoAddLog(String.Format("   Quantity : {0}", ItemQty.ToString("N0")))
                                    DoAddLog(String.Format("   Unit Price : {0}", ItemUnitPrice.ToString("N2")))
                                    DoAddLog(String.Format("   Discount : {0}", ItemDisc.ToString("N2")))
                                    DoAddLog(String.Format("   Tax : {0}", ItemTaxCode))
                                    DoAddLog(String.Format("   TaxAmt : {0}", ItemTaxAmount.ToString("N2")))
                                    DoAddLog(String.Format("   Classification : {0}", AcEInvoiceItemClassificationID))
                                    Application.DoEvents()
                                Next

                                ' Created again for each document, so a document never inherits
                                ' header values or lines from the one before it in the same file.
                                Dim paramMyAcSupCreditNoteM As New AcSupCreditNoteM
                                Dim paramMyAcSupCreditNoteD As New List(Of AcSupCreditNoteD)

                                Dim IsCalculateOK As Boolean = False
                                Dim mymessage As String = String.Empty
                                ' An empty or non-numeric CurrencyRate also counts as a failed
                                ' document rather than a run-wide stop. CDec rejects it with an
                                ' InvalidCastException, and DoCalculate's Catch sets isHasError
                                ' for that type.
                                IsCalculateOK = DoCalculate(MyTable, MyTableItem, paramMyAcSupCreditNoteM, paramMyAcSupCreditNoteD, mySystemSetting, myEInvoiceApiClient, mymessage)

                                ' isHasError must be tested before IsCalculateOK. A failed check
                                ' inside DoCalculate also returns False, but it leaves mymessage
                                ' empty. If IsCalculateOK were tested first, an exception with an
                                ' empty message would be thrown and the whole run would abort,
                                ' instead of the file going to Error with the reason in the log.
                                If isHasError Then
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    DoAddLog(ErrorMsg)
                                    ' Example entry: CN001: Tax Type not found in DB, Import
                                    ' failed. Each failed document adds its own line, so a file
                                    ' with two bad documents leaves two entries.
                                    SyncErrorLog.AppendLine(String.Format("{0}: {1}", myDocumentID, ErrorMsg))
                                    hasError = True
                                    DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)

                                    ' DoCalculate only ever sets these fields and never clears
                                    ' them. Without this reset, the next document in the file
                                    ' would be reported as failed even if all of its checks
                                    ' passed.
                                    isHasError = False
                                    ErrorMsg = ""

                                    ' Marks the file, not the document. It stays set for the rest
                                    ' of this file's documents and is cleared only after the file
                                    ' has been moved.
                                    isMoveToError = True
                                    ' Exit For leaves only the loop over this document's single
                                    ' header row. The loop over document IDs carries on, so the
                                    ' remaining documents of the same file are still built, saved
                                    ' and posted. The file is then sent to the Error folder
                                    ' because isMoveToError is set. A file found in Error can
                                    ' therefore contain documents that were already written, and
                                    ' importing it again sends those IDs through the existence
                                    ' check first.
                                    Exit For
                                End If
                                If Not IsCalculateOK Then
                                    ' A False result without isHasError means DoCalculate caught
                                    ' an exception other than a date or amount that does not
                                    ' convert, and mymessage holds its text. Throwing here,
                                    ' like the save and post failures below, goes straight to the
                                    ' outer Catch of DoSyncData, which sits outside the file loop.
                                    ' No later file is read in this run. Neither move branch runs
                                    ' for this file, so it stays in ImportPath and is read again
                                    ' on the next run.
                                    Throw New Exception(mymessage)
                                End If
                                lblProgress.Text = String.Format("Saving document: {0}...", myDocumentID)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim strMsg As String = String.Empty
                                ' Saved before posting, because the post is given only the
                                ' document ID.
                                If Not DoSaveToDatabase(paramMyAcSupCreditNoteM, paramMyAcSupCreditNoteD, strMsg, MyTable) Then
                                    ' Reached when the save failed. Commit is not reached in that
                                    ' case, so this document has no rows, while earlier documents
                                    ' of the same file are already saved and posted. The run ends
                                    ' here and the file stays in ImportPath. On the next run, any
                                    ' IDs the existence check reports are skipped and this one is
                                    ' tried again.
                                    Throw New Exception(strMsg)
                                End If

                                lblProgress.Text = String.Format("Posting document: {0}...", myDocumentID)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim strMsgTmp As String = String.Empty
                                If Not DoPostingTransaction(paramMyAcSupCreditNoteM, strMsgTmp) Then
                                    ' The document was committed before posting began, and posting
                                    ' runs on a separate connection with no shared transaction. A
                                    ' failed post therefore leaves the credit note saved but not
                                    ' posted. If the existence check reports this ID on the next
                                    ' run, the document is skipped and this task does not post it
                                    ' again.
                                    Throw New Exception(strMsgTmp)
                                End If

                            Next
                        End If
                    Else
                        ' Nothing is built or changed for such an ID, and it does not mark the
                        ' file as failed.
                        DoAddLog(String.Format("Record skipped due to Document already exists: {0}", myDocumentID))
                        Application.DoEvents()

                    End If
                Next

                ' Only a failed check in DoCalculate sets isMoveToError. A file with missing
                ' columns was already moved earlier.
                If Me.isMoveToError Then
                    ' As in the missing-columns branch, the folder is created outside the inner
                    ' Try. A failure to create it ends the run instead of being logged as a failed
                    ' move.
                    If Not IO.Directory.Exists(myImportErrorFolder) Then IO.Directory.CreateDirectory(myImportErrorFolder)

                    Try
                        IO.File.Copy(file, Path.Combine(myImportErrorFolder, IO.Path.GetFileName(file)), True)
                        IO.File.Delete(file)
                    Catch ex As Exception
                        ' A failed move here is recorded only in SyncErrorLog and does not set
                        ' hasError itself. hasError is already True, because the failed check that
                        ' set isMoveToError also set it.
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myImportErrorFolder, ex.Message))
                    End Try
                    ' Cleared so the next file starts in the Processed route.
                    Me.isMoveToError = False
                Else
                    ' Created outside the Try below, so a failure here ends the run and does not
                    ' reach the Catch that logs a failed move.
                    If Not IO.Directory.Exists(myImportProcessedFolder) Then IO.Directory.CreateDirectory(myImportProcessedFolder)

                    Try
                        ' The copy overwrites any file of the same name already in Processed.
                        ' Importing a later file with a reused name therefore replaces the earlier
                        ' copy.
                        IO.File.Copy(file, Path.Combine(myImportProcessedFolder, IO.Path.GetFileName(file)), True)
                        ' A file with a skipped duplicate is copied to Processed but stays in
                        ' ImportPath, and is read again on the next run. hasError makes the run
                        ' end as Failed.
                        If Not hasFileError Then
                            ' Example: a sheet holds documents A, B and C, and B's lines carry two
                            ' different dates. A and C are saved and posted, and the file is
                            ' copied to Processed but left in ImportPath. On the next run, if the
                            ' existence check reports A and C, both are skipped and B is skipped
                            ' as a duplicate again.
                            IO.File.Delete(file)
                        End If
                    Catch ex As Exception
                        ' A failed copy is written with DoAddLog and to SyncErrorLog, and fails
                        ' the run. The file stays in ImportPath.
                        DoAddLog(ex.Message)
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myImportProcessedFolder, ex.Message))
                        ' This Failed status does not last: the next file resets SyncStatus to
                        ' Success, and after the loop the status is set from hasError alone.
                        ' hasError, set on the next line, is what carries this failure to the end
                        ' of the run.
                        Me.SyncStatus = SyncStatusEnum.Failed
                        hasError = True
                        Application.DoEvents()
                    End Try
                End If
            Next

            ' hasError is set by a file with missing columns, a skipped duplicate, a document that
            ' failed a check (its file is sent to Error, its reason to SyncErrorLog) or a failed
            ' move to Processed.
            If Not hasError Then
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                Me.SyncStatus = SyncStatusEnum.Success
            Else
                ' Reached when any file set hasError, however many other files imported without
                ' trouble. The label does not say how many files failed.
                lblProgress.Text = "Process completed with errors."
                Me.SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If
        Catch ex As Exception
            ' Reached by a failed DoCalculate, save or post thrown from the loop, or by any other
            ' exception in it. The file being processed is not moved, and files not yet reached
            ' stay in ImportPath untouched.
            lblProgress.Text = "Process completed with errors."
            Me.SyncStatus = SyncStatusEnum.Failed
            ' Only the exception message is recorded, without the document ID or the file name.
            ' Those appear only in the on-screen log, through the progress lines written before
            ' the failure.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Turns one document's header row and its item rows into an AcSupCreditNoteM with its
    ''' AcSupCreditNoteD lines. On the way it checks the currency, the tax codes and the arithmetic
    ''' of each line. Nothing is written to the database here; the only database access is the
    ''' AcCurrency and AcTax lookups. A check failure sets isHasError and ErrorMsg and returns
    ''' False. An exception returns False with its message in paramError.
    ''' </summary>
    Private Function DoCalculate(paramSupCreditNoteM As DataTable,
                                 paramSupCreditNoteD As DataTable,
                                 ByRef paramAcSupCreditNoteM As AcSupCreditNoteM,
                                 ByRef paramAcSupCreditNoteD As List(Of AcSupCreditNoteD),
                                 paramCompanySetting As SmartCompanySystemSetting,
                                 paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                                 ByRef paramError As String) As Boolean
        ' myResult stays False on every Exit Function path, and paramError is left untouched
        ' there. The caller tells validation failures apart from exceptions by reading isHasError.
        Dim myResult As Boolean = False

        Dim mySystemSetting As SmartCompanySystemSetting
        mySystemSetting = paramCompanySetting

        ' Every Exit Function below leaves through this Try with myResult still False. Only a pass
        ' through the header and every line check reaches the assignment of True after the loop.
        Try
            'header
            Dim myMasterUserID As String = "SMART"
            ' One timestamp, taken when the method starts, is used for the create and edit dates
            ' of the header and of every line. All rows of one document therefore share the same
            ' time.
            Dim myMasterTimeStart As DateTime = Now
            ' The caller passes a table already reduced to exactly one row per document, so this
            ' loop runs once.
            For Each paramDR As DataRow In paramSupCreditNoteM.Rows
                Dim myAcCompanyID As String = AcCompanyID
                Dim acSupCreditNoteMID As String = paramDR("AcSupCreditNoteMID").ToString()

                ' DocumentDate must be text in exactly dd/MM/yyyy form. Any other form throws a
                ' FormatException, which is caught below and fails the document, so the caller
                ' sends the file to Error. A cell that reaches here as a DateTime value fails the
                ' same way, because its ToString includes a time part.
                Dim AcCreditNoteDate As Date = Date.ParseExact(paramDR("DocumentDate").ToString(), "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)

                ' The location comes from the company settings, not from the sheet. Every line
                ' below uses the same setting.
                Dim acLocationID As String = mySystemSetting.AcLocationID
                ' The supplier and the term are fixed for every imported document. The sheet's
                ' supplier columns only feed the e-invoice supplier fields written by
                ' DoSaveToDatabase.
                Dim acSupplierID As String = "SUPPLIER"
                Dim acTermID As String = "CASH"

                Dim SupplierCreditNoteNumber = paramDR("MatchDocumentNo").ToString()

                Dim DocumentRemark As String = String.Empty
                ' A blank code is kept as an empty AcCurrencyID and skips the lookup below. Only a
                ' non-blank code has to exist in AcCurrency.
                Dim DocumentCurrencyCode As String = paramDR("CurrencyCode").ToString()
                ' CDec parses the text using the current culture. An empty CurrencyRate cell
                ' throws, so the rate is required even when CurrencyCode is blank. That exception
                ' ends the run the same way as a bad date. The rate is not checked for zero or
                ' sign.
                Dim ItemCurrencyRate As Decimal = CDec(paramDR("CurrencyRate").ToString())

                'Prepare data
                Dim TaxCodeFromDocument As String = acSupCreditNoteMID

                'Validate the currency code in document whether existed in master data or not
                If paramDR.Table.Columns.IndexOf("CurrencyCode") >= 0 Then
                    ' The test is on the untrimmed text. A code with surrounding spaces is looked
                    ' up as it stands, and the same text is stored as AcCurrencyID.
                    If paramDR("CurrencyCode").ToString() <> String.Empty Then
                        Dim dtCurrency As New DataTable

                        ' Only existence is tested. The query returns the ID itself, and nothing
                        ' from the returned row is used.
                        Dim cmdSQLCurrencyDT As New SymeTra("SELECT AcCurrencyID FROM AcCurrency WHERE AcCurrencyID=@AcCurrencyID#s")
                        cmdSQLCurrencyDT.SetParameter("AcCurrencyID", paramDR("CurrencyCode").ToString(), True)
                        Dim myCmdSQLCurrencyDT As String = cmdSQLCurrencyDT.GenerateScript(False)

                        ' SqlDataAdapter.Fill opens the shared connection when it is closed and
                        ' closes it again afterwards, so no explicit Open is needed for these
                        ' lookups.
                        Using dbSQLCurrencyDT As New SqlDataAdapter(myCmdSQLCurrencyDT, myConnection)
                            ' The lookup runs once per document, even when many documents in one
                            ' file share the same currency.
                            dbSQLCurrencyDT.Fill(dtCurrency)
                            Application.DoEvents()
                        End Using

                        ' An unknown currency stops this document with a validation error. The
                        ' caller logs ErrorMsg and sends the file to Error.
                        If dtCurrency.Rows.Count = 0 Then
                            ' This check runs before any line is read, so no tax lookup is made
                            ' for a document whose currency is unknown.
                            isHasError = True
                            ErrorMsg = "Currency Code not found in DB, Import failed."
                            Exit Function
                        End If
                    End If
                End If

                Dim paramMyAcSupCreditNoteM As New AcSupCreditNoteM
                Dim paramMyAcSupCreditNoteD As New List(Of AcSupCreditNoteD)

                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                Dim _myAcSupplier = New AcSupplier(acSupplierID, myConnection)

                ' The header ID, and through it every line's AcSupCreditNoteMID and the e-invoice
                ' document number, all come from the sheet's AcSupCreditNoteMID.
                paramMyAcSupCreditNoteM.AcSupCreditNoteMID = acSupCreditNoteMID
                paramMyAcSupCreditNoteM.AcSupplierID = acSupplierID
                paramMyAcSupCreditNoteM.AcLocationID = acLocationID
                ' DocumentDate, GSTDocumentDate and EInvoiceDate all take the parsed sheet date,
                ' which has no time part because it was parsed from dd/MM/yyyy text.
                paramMyAcSupCreditNoteM.DocumentDate = AcCreditNoteDate
                paramMyAcSupCreditNoteM.AcTermID = acTermID
                ' SupplierCreditNoteNumber receives the document ID itself. The spreadsheet's
                ' MatchDocumentNo goes to RefDocumentNo and to each line's MatchDocumentNo.
                paramMyAcSupCreditNoteM.SupplierCreditNoteNumber = TaxCodeFromDocument

                ' The header totals start at zero here. The summary after the line loop overwrites
                ' most of them with sums over the lines; the ones it does not recompute, such as
                ' DocumentCentBalance, stay zero.
                paramMyAcSupCreditNoteM.DocumentItemGrossTotal = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemDiscountTotal = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemTaxTotal = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemTotalPrice = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentDiscountType = String.Empty
                paramMyAcSupCreditNoteM.DocumentDiscountAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentNetAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentCentBalance = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentFinalAmount = Decimal.Zero
                ' The currency code and rate are copied as read. A blank code is stored empty, and
                ' the rate is never compared with anything held for the currency.
                paramMyAcSupCreditNoteM.AcCurrencyID = DocumentCurrencyCode
                paramMyAcSupCreditNoteM.CurrencyRate = ItemCurrencyRate
                paramMyAcSupCreditNoteM.DocumentLocalItemTaxTotal = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentLocalItemTotalPrice = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentLocalDiscountAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentLocalNetAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentLocalCentBalance = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentLocalFinalAmount = Decimal.Zero

                ' The applied and unapplied amounts stay zero; nothing later in this method gives
                ' them another value.
                paramMyAcSupCreditNoteM.DocumentItemAppliedAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentUnappliedAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.RefDocumentNo = SupplierCreditNoteNumber
                paramMyAcSupCreditNoteM.DocumentRemark = DocumentRemark
                paramMyAcSupCreditNoteM.ExtraRemark1 = String.Empty
                paramMyAcSupCreditNoteM.ExtraRemark2 = String.Empty
                paramMyAcSupCreditNoteM.ExtraRemark3 = String.Empty
                paramMyAcSupCreditNoteM.ExtraRemark4 = String.Empty
                paramMyAcSupCreditNoteM.DocumentNote = String.Empty
                ' Every imported document starts as not cancelled, with Stamp 0.
                paramMyAcSupCreditNoteM.IsCancel = "N"
                paramMyAcSupCreditNoteM.CreateBy = myMasterUserID
                paramMyAcSupCreditNoteM.CreateDate = myMasterTimeStart
                paramMyAcSupCreditNoteM.EditBy = myMasterUserID
                paramMyAcSupCreditNoteM.EditDate = myMasterTimeStart
                paramMyAcSupCreditNoteM.Stamp = 0
                paramMyAcSupCreditNoteM.ImportDeclarationNumber = String.Empty

                ' The company ID comes from the task, not from the sheet. Every line copies the
                ' same value.
                paramMyAcSupCreditNoteM.AcCompanyID = myAcCompanyID
                ' GST is marked off on the header, while the lines below still fill their WithGST
                ' figures from the AcTax percent of their tax code.
                paramMyAcSupCreditNoteM.IsEnableGST = "N"
                paramMyAcSupCreditNoteM.DocumentItemGrossTotalWithGST = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemGrossTotalWithoutGST = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemDiscountAmountWithGST = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemDiscountAmountWithoutGST = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemTotalPriceWithGST = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemTotalPriceWithoutGST = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemGSTAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemLocalGSTAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotal = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotalWithGST = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotalWithoutGST = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentLocalItemDiscountTotalWithGST = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST = Decimal.Zero

                ' The posting accounts, department and job come from the company settings for
                ' every document. Nothing in the sheet can change them.
                paramMyAcSupCreditNoteM.AccountNoTrade = mySystemSetting.AccountNoTradeCreditorControl
                paramMyAcSupCreditNoteM.AcAccountDepartmentID = mySystemSetting.AcAccountDepartmentID
                paramMyAcSupCreditNoteM.AcAccountJobID = mySystemSetting.AcAccountJobID
                paramMyAcSupCreditNoteM.AccountNoDiscount = mySystemSetting.AccountNoSalesDiscount
                paramMyAcSupCreditNoteM.AccountNoTax = mySystemSetting.AccountNoSalesTax
                paramMyAcSupCreditNoteM.DocumentItemGSTAdjustmentAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemLocalGSTAdjustmentAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemGSTSystemAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemLocalGSTSystemAmount = Decimal.Zero
                ' The document discount is always zero in this import, so the tax code and GST
                ' flags set for it carry no amount.
                paramMyAcSupCreditNoteM.AcTaxIDDocumentDiscount = mySystemSetting.AcTaxIDPurchaseStandardRate
                paramMyAcSupCreditNoteM.DocumentDiscountIsGSTInclusive = "Y"
                paramMyAcSupCreditNoteM.DocumentDiscountGSTPercent = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentDiscountGSTAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentLocalDiscountGSTAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentDiscountAmountWithGST = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentDiscountAmountWithoutGST = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentLocalDiscountAmountWithGST = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentLocalDiscountAmountWithoutGST = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentTotalGSTAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentTotalLocalGSTAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.AccountNoGSTForDiscount = mySystemSetting.AccountNoGSTInputControl
                paramMyAcSupCreditNoteM.IsDeferredGST = "N"
                paramMyAcSupCreditNoteM.GSTDocumentDate = AcCreditNoteDate

                paramMyAcSupCreditNoteM.DocumentItemCurrencyAppliedAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentUnappliedCurrencyAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemExchangeGainAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemExchangeLossAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemExchangeGainLossAmount = Decimal.Zero
                ' The purchase group is fixed for every import.
                paramMyAcSupCreditNoteM.AcPurchaseGroupMID = "SYSTEM"
                paramMyAcSupCreditNoteM.AccountNoTradeBadDebt = mySystemSetting.AccountNoTradeCreditorBadDebtControl
                paramMyAcSupCreditNoteM.SSTExemptionCertNumber = String.Empty

                ' Both header tax flags stay N, whatever the lines' tax codes map to in AcTax.
                paramMyAcSupCreditNoteM.IsEnableSVT = "N"
                paramMyAcSupCreditNoteM.IsEnableSLT = "N"

                ' The e-invoice flag follows the document date checked against the company
                ' setting, not the date of the run.
                If mySystemSetting.IsEInvoiceMYSEffective(AcCreditNoteDate) = True Then
                    ' When IsEInvoiceMYSEffective returns False for the document date, the flag is
                    ' N, but the e-invoice fields below are filled all the same and are saved with
                    ' the header.
                    paramMyAcSupCreditNoteM.IsEnableEInvoiceMYS = "Y"
                Else
                    paramMyAcSupCreditNoteM.IsEnableEInvoiceMYS = "N"
                End If

                paramMyAcSupCreditNoteM.AcEInvoiceDocumentFlowID = "Open"
                paramMyAcSupCreditNoteM.AcEInvoiceDocumentStatusID = String.Empty
                paramMyAcSupCreditNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty

                ' These optional dates stay Nothing, and DoSaveToDatabase writes each of them as
                ' NULL.
                paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                paramMyAcSupCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateFrom = Nothing
                paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateTo = Nothing
                paramMyAcSupCreditNoteM.EInvoiceEligibleScheduledSubmitDate = Nothing
                paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateTo = Nothing
                paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateFrom = Nothing
                paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateTo = Nothing
                paramMyAcSupCreditNoteM.IsConsolidatedEInvoice = "N"
                paramMyAcSupCreditNoteM.EInvoiceDocumentNumber_Consolidated = Nothing

                '' Start of e-Invoice data fields
                'Supplier Details
                paramMyAcSupCreditNoteM.EInvoiceRegName_Supplier = mySystemSetting.EInvoiceRegName
                paramMyAcSupCreditNoteM.EInvoiceRegName_Buyer = mySystemSetting.EInvoiceRegName

                ' Several supplier fields filled in this block are not what gets saved.
                ' DoSaveToDatabase writes these from the spreadsheet's header row instead: name,
                ' TIN, registration number, registration type, SST number, email, address lines,
                ' postal zone, city, state, country and contact number. The company-setting values
                ' kept here stay only in the object. The buyer fields do reach the database.
                paramMyAcSupCreditNoteM.EInvoiceRegTIN_Supplier = mySystemSetting.EInvoiceRegTIN

                paramMyAcSupCreditNoteM.EInvoiceRegNumber_Supplier = mySystemSetting.EInvoiceRegNumber
                ' Not every supplier field is replaced when the header is saved. This flag, the
                ' NRIC, passport, BRN and army numbers, the tourism tax number, the MSIC code and
                ' the business activity description are all saved from these company-setting
                ' values. They sit beside the name, TIN, address and other supplier fields taken
                ' from the sheet.
                paramMyAcSupCreditNoteM.EInvoiceSupplierIsMalaysian = mySystemSetting.EInvoiceIsMalaysian
                paramMyAcSupCreditNoteM.EInvoiceSupplierRegType = mySystemSetting.EInvoiceRegType
                paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_NRIC = mySystemSetting.EInvoiceRegNumber_NRIC
                paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT = mySystemSetting.EInvoiceRegNumber_PASSPORT
                paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_BRN = mySystemSetting.EInvoiceRegNumber_BRN
                paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_ARMY = mySystemSetting.EInvoiceRegNumber_ARMY
                ' The NA fallback for the supplier SST number stays in the object only, since the
                ' saved value comes from the spreadsheet. The buyer SST fallback below is the one
                ' that reaches the database.
                If Not String.IsNullOrEmpty(mySystemSetting.EInvoiceRegSSTNumber) Then
                    paramMyAcSupCreditNoteM.EInvoiceRegSSTNumber_Supplier = mySystemSetting.EInvoiceRegSSTNumber
                Else
                    paramMyAcSupCreditNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If
                ' Unlike the supplier SST number, this NA fallback reaches the database, because
                ' DoSaveToDatabase saves the tourism tax number from this object.
                If Not String.IsNullOrEmpty(mySystemSetting.EInvoiceRegTourismTaxRegNumber) Then
                    paramMyAcSupCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = mySystemSetting.EInvoiceRegTourismTaxRegNumber
                Else
                    paramMyAcSupCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If
                paramMyAcSupCreditNoteM.EInvoiceRegEmail_Supplier = mySystemSetting.EInvoiceRegEmail
                paramMyAcSupCreditNoteM.AcEInvoiceSupplierMSICID_Supplier = mySystemSetting.AcEInvoiceSupplierMSICID
                paramMyAcSupCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier = mySystemSetting.EInvoiceRegBusinessActivityDescription

                'Buyer Details
                paramMyAcSupCreditNoteM.EInvoiceRegTIN_Buyer = mySystemSetting.EInvoiceRegTIN

                ' The buyer details are the company's own registration values, copied from the
                ' same settings as the supplier defaults above. All of them are saved as set here.
                paramMyAcSupCreditNoteM.EInvoiceRegNumber_Buyer = mySystemSetting.EInvoiceRegNumber
                paramMyAcSupCreditNoteM.EInvoiceBuyerIsMalaysian = mySystemSetting.EInvoiceIsMalaysian
                paramMyAcSupCreditNoteM.EInvoiceBuyerRegType = mySystemSetting.EInvoiceRegType
                paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_NRIC = mySystemSetting.EInvoiceRegNumber_NRIC
                paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT = mySystemSetting.EInvoiceRegNumber_PASSPORT
                paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_BRN = mySystemSetting.EInvoiceRegNumber_BRN
                paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_ARMY = mySystemSetting.EInvoiceRegNumber_ARMY
                ' Example: with no SST number in the settings, EInvoiceRegSSTNumber_Buyer is saved
                ' as NA. The supplier SST column is saved from whatever the sheet holds, a blank
                ' cell included.
                If Not String.IsNullOrEmpty(mySystemSetting.EInvoiceRegSSTNumber) Then
                    paramMyAcSupCreditNoteM.EInvoiceRegSSTNumber_Buyer = mySystemSetting.EInvoiceRegSSTNumber
                Else
                    paramMyAcSupCreditNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If
                paramMyAcSupCreditNoteM.EInvoiceRegEmail_Buyer = mySystemSetting.EInvoiceRegEmail

                paramMyAcSupCreditNoteM.EInvoiceAddressLine0_Supplier = mySystemSetting.EInvoiceAddressLine0
                paramMyAcSupCreditNoteM.EInvoiceAddressLine1_Supplier = mySystemSetting.EInvoiceAddressLine1
                paramMyAcSupCreditNoteM.EInvoiceAddressLine2_Supplier = mySystemSetting.EInvoiceAddressLine2
                paramMyAcSupCreditNoteM.EInvoiceAddressPostalZone_Supplier = mySystemSetting.EInvoiceAddressPostalZone
                paramMyAcSupCreditNoteM.EInvoiceAddressCityName_Supplier = mySystemSetting.EInvoiceAddressCityName
                paramMyAcSupCreditNoteM.AcEInvoiceAddressStateID_Supplier = mySystemSetting.AcEInvoiceAddressStateID
                paramMyAcSupCreditNoteM.AcEInvoiceAddressCountryID_Supplier = mySystemSetting.AcEInvoiceAddressCountryID

                ' The buyer address is the company address from the settings, and it is saved
                ' exactly as set here.
                paramMyAcSupCreditNoteM.EInvoiceAddressLine0_Buyer = mySystemSetting.EInvoiceAddressLine0
                paramMyAcSupCreditNoteM.EInvoiceAddressLine1_Buyer = mySystemSetting.EInvoiceAddressLine1
                paramMyAcSupCreditNoteM.EInvoiceAddressLine2_Buyer = mySystemSetting.EInvoiceAddressLine2
                paramMyAcSupCreditNoteM.EInvoiceAddressPostalZone_Buyer = mySystemSetting.EInvoiceAddressPostalZone
                paramMyAcSupCreditNoteM.EInvoiceAddressCityName_Buyer = mySystemSetting.EInvoiceAddressCityName
                paramMyAcSupCreditNoteM.AcEInvoiceAddressStateID_Buyer = mySystemSetting.AcEInvoiceAddressStateID
                paramMyAcSupCreditNoteM.AcEInvoiceAddressCountryID_Buyer = mySystemSetting.AcEInvoiceAddressCountryID

                paramMyAcSupCreditNoteM.EInvoiceRegContactNumber_Supplier = mySystemSetting.EInvoiceRegContactNumber
                paramMyAcSupCreditNoteM.EInvoiceRegContactNumber_Buyer = mySystemSetting.EInvoiceRegContactNumber

                ' The only value this import takes from the e-invoice client.
                paramMyAcSupCreditNoteM.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion
                ' A fixed document type code, the same for every credit note this task imports.
                paramMyAcSupCreditNoteM.AcEInvoiceDocumentTypeID = "12"
                ' The e-invoice document number repeats the credit-note ID, so two documents can
                ' share it only if they share an ID.
                paramMyAcSupCreditNoteM.EInvoiceDocumentNumber = paramMyAcSupCreditNoteM.AcSupCreditNoteMID
                paramMyAcSupCreditNoteM.EInvoiceValidationUUID_Original = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceCancelReason = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceDate = AcCreditNoteDate
                ' The date part comes from the document. The time of day comes from the clock when
                ' the import runs.
                paramMyAcSupCreditNoteM.EInvoiceDateTime = New Date(AcCreditNoteDate.Year, AcCreditNoteDate.Month, AcCreditNoteDate.Day, Now.Hour, Now.Minute, Now.Second)

                paramMyAcSupCreditNoteM.EInvoiceIssuerDigitalSignature = String.Empty
                ' The currency and rate are repeated in the e-invoice fields unchanged. A blank
                ' currency code gives a blank e-invoice currency as well.
                paramMyAcSupCreditNoteM.AcEInvoiceCurrencyID = DocumentCurrencyCode
                paramMyAcSupCreditNoteM.EInvoiceCurrencyRate = ItemCurrencyRate
                paramMyAcSupCreditNoteM.AcEInvoiceBillingFrequencyID = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceBillingPeriodStartDate = Nothing
                paramMyAcSupCreditNoteM.EInvoiceBillingPeriodEndDate = Nothing
                ' The same literal that a line with a blank TaxType must carry in
                ' AcEInvoiceItemTaxTypeID. It is set for the whole document, whatever tax types
                ' the lines carry.
                paramMyAcSupCreditNoteM.AcEInvoiceItemTaxTypeID_Document = "06"
                ' The e-invoice totals start at zero. The summary recomputes the discount, tax,
                ' net, excluding, including and payable amounts, and sets the fee, rounding and
                ' per-tax-type figures to zero again.
                paramMyAcSupCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing
                paramMyAcSupCreditNoteM.EInvoiceDocumentAmountExemptedFromTax = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceTotalExcludingTax = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceTotalIncludingTax = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceTotalNetAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceTotalDiscountValue = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceTotalFeeChargeAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceTotalTaxAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceTotalPayableAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceRoundingAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.AcEInvoicePaymentModeID = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceSupplierBankAccountNumber = String.Empty
                paramMyAcSupCreditNoteM.EInvoicePaymentTerms = String.Empty
                paramMyAcSupCreditNoteM.EInvoicePrePaymentAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoicePrePaymentDate = Nothing
                paramMyAcSupCreditNoteM.EInvoicePrePaymentDateTime = Nothing
                paramMyAcSupCreditNoteM.EInvoicePrePaymentReferenceNumber = Nothing
                paramMyAcSupCreditNoteM.EInvoiceBillReferenceNumber = Nothing
                ' Shipping is marked not applicable, with billing the same as shipping. The
                ' shipping recipient fields below only receive empty or fixed defaults, and those
                ' are saved as set.
                paramMyAcSupCreditNoteM.EInvoiceIsShippingRecipientApplicable = "N"
                paramMyAcSupCreditNoteM.EInvoiceIsBillingSameAsShipping = "Y"
                paramMyAcSupCreditNoteM.EInvoiceShippingRecipientName = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressCityName = String.Empty
                paramMyAcSupCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                paramMyAcSupCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceShippingRecipientTIN = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceShippingRecipientIsMalaysian = "Y"
                paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegType = "BRN"
                paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceCustomsFormReferenceNumber = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceIncoterms = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceFreeTradeAgreement = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceAdditionalDiscountAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceAdditionalFeeAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceOtherChargesIsEnabled = "N"
                paramMyAcSupCreditNoteM.EInvoiceOtherChargesAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceOtherChargesReason = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceSubmissionUUID = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceValidationUUID = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceValidationDateTime = Nothing
                paramMyAcSupCreditNoteM.EInvoiceValidationDate = Nothing
                paramMyAcSupCreditNoteM.EInvoiceValidationLink = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentUUID = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                ' This import sends nothing to any e-invoice service. The submission, response and
                ' cancel fields only receive their initial values of empty text, N, zero or
                ' Nothing, and are saved as such.
                paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentIsRejected = "N"
                paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestDate = Nothing
                paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestBy = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestBody = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseDate = Nothing
                paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseBy = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseBody = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseIsError = "N"
                paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorCode = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestDate = Nothing
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestBy = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestBody = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseDate = Nothing
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseBy = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseBody = Nothing
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseIsError = "N"
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount = 0
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceCancelRequestDate = Nothing
                paramMyAcSupCreditNoteM.EInvoiceCancelRequestBy = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceCancelRequestBody = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceCancelResponseDate = Nothing
                paramMyAcSupCreditNoteM.EInvoiceCancelResponseBy = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceCancelResponseBody = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceCancelResponseIsError = "N"
                paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorCode = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorMessage = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorTarget = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorDetails = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceProcessStamp = 0
                paramMyAcSupCreditNoteM.EInvoiceProcessName = String.Empty
                ''EInvoiceProcessBy, EInvoiceProcessStartDate,EInvoiceProcessEndDate to update during Processing E-Invoice
                paramMyAcSupCreditNoteM.EInvoiceProcessBy = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceProcessStartDate = Nothing
                paramMyAcSupCreditNoteM.EInvoiceProcessEndDate = Nothing
                paramMyAcSupCreditNoteM.EInvoiceProcessLog = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceSEPSelfServiceUrl = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceMatchType = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceMatchDocumentNo = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceMatchReferenceNumber = String.Empty

                '' End of e-Invoice data fields

                paramMyAcSupCreditNoteM.DocumentItemAdvanceCostAmount = Decimal.Zero
                ' Advance cost stays zero on the header and on every line. The summary only adds
                ' up zero line values.
                paramMyAcSupCreditNoteM.DocumentItemLocalAdvanceCostAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.AdvanceCostCalculationMethod = String.Empty

                Dim ItemNo = 0
                ' Each pass either stops the whole document through Exit Function or appends one
                ' line. ItemNo is the 1-based position of the row within this document's filtered
                ' rows, and it is used for both ItemNo and ItemDisplaySeq.
                For Each paramItemDR As DataRow In paramSupCreditNoteD.Rows
                    ItemNo += 1

                    ' Every line is saved without a stock item or unit. It is described only by
                    ' ItemRemark1, which also becomes the e-invoice description.
                    Dim ItemStockID As String = String.Empty
                    Dim ItemStockUOMID As String = String.Empty
                    Dim ItemMargin As String = paramItemDR("ItemRemark1").ToString()
                    Dim ItemRemark3 As String = paramItemDR("ItemRemark3").ToString()

                    Dim ItemQty As Decimal = Decimal.Zero
                    Dim ItemUnitPrice As Decimal = Decimal.Zero
                    ' ItemTaxInput is saved empty on every line.
                    Dim ItemTaxInput As String = String.Empty
                    Dim ItemDisc As Decimal = Decimal.Zero
                    Dim ItemIsGSTInclusive = "N"
                    ' Copied to the line as it stands, with no lookup or check against any table.
                    Dim ItemTaxClassificationID As String = paramItemDR("AcEInvoiceItemClassificationID").ToString()
                    ' A one-character value such as 1 or 6 is padded to 01 or 06. This matches the
                    ' two-character codes returned by the AcTax query and the 06 test below.
                    ' Values of two or more characters are left as they are, and a blank cell
                    ' becomes 00.
                    Dim TaxTypeOfAcEInvoiceItemTaxTypeID As String = paramItemDR("AcEInvoiceItemTaxTypeID").ToString().PadLeft(2, "0"c)
                    ' Filled from AcTax when TaxType is given. With a blank TaxType it stays zero,
                    ' so the tax check further down then requires a tax amount within 0.01 of
                    ' zero.
                    Dim ItemTaxPercent As Decimal = Decimal.Zero
                    ' Starts as the raw cell text. After a successful lookup it is replaced by the
                    ' trimmed code; otherwise it is kept, so a blank TaxType is saved as an empty
                    ' AcTaxID.
                    Dim ItemTaxCode As String = paramItemDR("TaxType").ToString()
                    Dim TaxPercent As Integer = 0
                    Dim ItemTaxAmount As Decimal = Decimal.Zero
                    ' Holds the line's MatchDocumentNo cell, which becomes the saved line's
                    ' MatchDocumentNo.
                    Dim DocumentTaxCodeAccountNo As String = paramItemDR("MatchDocumentNo").ToString()

                    ' The column check run before processing guarantees that TaxType exists, so
                    ' this test always passes here. The branches inside decide the outcome.
                    If paramItemDR.Table.Columns.IndexOf("TaxType") >= 0 Then

                        ' The emptiness test is on the untrimmed text. A cell holding only spaces
                        ' is looked up in AcTax rather than treated as blank, and it takes the 06
                        ' test only if it is truly empty.
                        If paramItemDR("TaxType").ToString() <> String.Empty Then
                            Dim dtSVT As New DataTable
                            'Check Tax Type
                            Dim cmdSQLTaxDT1 As New SymeTra("SELECT TaxPercent, CASE TaxType WHEN 'SLT' THEN '01' WHEN 'SVT' THEN '02' ELSE 'UNKNOWN' END AS TaxType FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                            ' The code is bound untrimmed. Only after the lookup succeeds is the
                            ' trimmed value kept as the line's tax code.
                            cmdSQLTaxDT1.SetParameter("AcTaxID", paramItemDR("TaxType").ToString(), True)
                            Dim myCmdSQLTaxDT1 As String = cmdSQLTaxDT1.GenerateScript(False)

                            Using dbSQLTaxDT1 As New SqlDataAdapter(myCmdSQLTaxDT1, myConnection)
                                ' One AcTax lookup per line, so a document with ten lines using
                                ' the same code queries AcTax ten times.
                                dbSQLTaxDT1.Fill(dtSVT)
                                Application.DoEvents()
                            End Using

                            ' A tax code that is not in AcTax stops the whole document. No line of
                            ' it is kept, and the file is routed to Error.
                            If dtSVT.Rows.Count = 0 Then
                                isHasError = True
                                ErrorMsg = "Tax Type not found in DB, Import failed."
                                Exit Function
                            Else
                                ItemTaxCode = paramItemDR("TaxType").ToString().Trim
                                ' TaxPercent comes back as an Object and is converted implicitly.
                                ' A NULL TaxPercent in AcTax makes the conversion throw
                                ' InvalidCastException, which the Catch turns into a failed
                                ' document rather than a run-wide stop.
                                ItemTaxPercent = dtSVT.Rows(0)("TaxPercent")
                                ' The item tax type is cross-checked only when the tax code maps
                                ' to 01 or 02. For a code that maps to UNKNOWN, any
                                ' AcEInvoiceItemTaxTypeID is accepted.
                                If (dtSVT.Rows(0)("TaxType") = "01" Or dtSVT.Rows(0)("TaxType") = "02") AndAlso dtSVT.Rows(0)("TaxType") <> TaxTypeOfAcEInvoiceItemTaxTypeID Then
                                    ' Example: AcTax maps the code to 01 while the sheet has 2,
                                    ' which is padded to 02. The two differ, so the document
                                    ' fails. With 1 in the sheet, padding gives 01 and the line
                                    ' passes.
                                    isHasError = True
                                    ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                    Exit Function
                                End If
                            End If

                        ElseIf TaxTypeOfAcEInvoiceItemTaxTypeID <> "06" Then
                            ' Example: a blank TaxType with AcEInvoiceItemTaxTypeID 6 passes after
                            ' padding to 06. With 1, or a blank cell, padded to 01 or 00, the
                            ' whole document fails here.
                            isHasError = True
                            ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                            Exit Function

                        End If

                    End If

                    ' Blank numeric cells count as zero. Non-blank text that is not a number makes
                    ' Convert.ToDecimal throw, using the current culture, and the caller turns
                    ' that into a run-wide abort.
                    If Not String.IsNullOrEmpty(paramItemDR("ItemQuantity").ToString()) Then
                        ' Convert.ToDecimal takes the cell value itself. A numeric cell converts
                        ' directly, while text is parsed with the current culture, so text such as
                        ' 1,5 or 1.5 can give different amounts on machines with different
                        ' cultures.
                        ItemQty = Convert.ToDecimal(paramItemDR("ItemQuantity"))
                    End If
                    If Not String.IsNullOrEmpty(paramItemDR("ItemUnitPrice").ToString()) Then
                        ItemUnitPrice = Convert.ToDecimal(paramItemDR("ItemUnitPrice"))
                    End If
                    If Not String.IsNullOrEmpty(paramItemDR("ItemDiscountAmount").ToString()) Then
                        ' A blank discount counts as zero. The discount is not compared with the
                        ' gross, so it can exceed it and give a negative line total.
                        ItemDisc = Convert.ToDecimal(paramItemDR("ItemDiscountAmount"))
                    End If

                    If TaxPercent = 0 Then
                        ItemIsGSTInclusive = "N"
                    Else
                        ItemIsGSTInclusive = "Y"
                    End If

                    If Not String.IsNullOrEmpty(paramItemDR("ItemTaxAmount").ToString()) Then
                        ' This is the sheet's tax amount. It is what the line stores; the AcTax
                        ' percent is used only to check it.
                        ItemTaxAmount = Convert.ToDecimal(paramItemDR("ItemTaxAmount"))
                    End If

                    ' The gross check below uses Math.Round's default for Decimal, which rounds a
                    ' midpoint to the even neighbour: 0.125 becomes 0.12 and 0.135 becomes 0.14.
                    ' The total-price check made later on the built line rounds midpoints away
                    ' from zero instead.
                    Dim ItemGrossTotal As Decimal = Decimal.Zero
                    If Not String.IsNullOrEmpty(paramItemDR("ItemGrossTotal").ToString()) Then
                        ItemGrossTotal = Convert.ToDecimal(paramItemDR("ItemGrossTotal"))
                    End If

                    'grosstotal = unitprice * qty. if there has different between grosstotal column amount vs this formula. The import struct will end.
                    'if Eg, grosstotal in stru = 1800, unitprice * qty = 2000, then Abs (2000-1800) >0.01, will end the import structur.
                    If Math.Abs(Math.Round((ItemUnitPrice * ItemQty), 2) - ItemGrossTotal) > 0.01D Then
                        ' Example: a unit price of 12.50 and a quantity of 10 give 125.00. A sheet
                        ' gross of 125.01 passes, because the difference is not more than 0.01,
                        ' while 125.02 fails here.
                        isHasError = True
                        ErrorMsg = "The value of Item Gross Total is incorrect. Import failed."
                        Exit Function
                    End If

                    Dim ItemTotalPrice As Decimal = Decimal.Zero
                    If Not String.IsNullOrEmpty(paramItemDR("ItemTotalPrice").ToString()) Then
                        ItemTotalPrice = Convert.ToDecimal(paramItemDR("ItemTotalPrice"))
                    End If

                    '(notax*qty) - disc + taxamount = "unitprice * qty - disc + taxamount". 
                    'The value is not same as totalprice column amount, the import structur will end.
                    If Math.Abs(Math.Round(((ItemUnitPrice * ItemQty) - ItemDisc) + ItemTaxAmount, 2) - ItemTotalPrice) > 0.01D Then
                        ' Example: 10 × 12.50 = 125.00, less a 5.00 discount, plus 7.20 tax, gives
                        ' 127.20. A sheet total of 127.21 passes and 127.22 fails.
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If

                    'taxrate = ( (( notaxprice *qty )-disc ) * tax % ) /100
                    If Math.Abs(Math.Round(((((ItemUnitPrice * ItemQty) - ItemDisc) * ItemTaxPercent) / 100), 2) - ItemTaxAmount) > 0.01D Then
                        ' Example: 125.00 − 5.00 = 120.00 at 6 percent gives 7.20. A sheet tax of
                        ' 7.21 passes and 7.22 fails. With a blank TaxType the percent is zero, so
                        ' any tax amount above 0.01 fails here.
                        isHasError = True
                        ErrorMsg = "The value of Item Tax Amount is incorrect. Import failed."
                        Exit Function
                    End If

                    ' Each sheet line that has passed the checks so far becomes one line object.
                    ' It is added to the list only at the end of this pass, so a line that fails
                    ' the later total check takes the whole document down with it.
                    Dim myAcSupCreditNoteD As New AcSupCreditNoteD
                    ' A new GUID string on every import. Line IDs never come from the sheet and
                    ' differ between two imports of the same file.
                    myAcSupCreditNoteD.AcSupCreditNoteDID = Guid.NewGuid.ToString
                    myAcSupCreditNoteD.AcSupCreditNoteMID = paramMyAcSupCreditNoteM.AcSupCreditNoteMID
                    myAcSupCreditNoteD.ItemNo = ItemNo
                    myAcSupCreditNoteD.ItemDisplaySeq = ItemNo
                    myAcSupCreditNoteD.AcCompanyID = myAcCompanyID
                    myAcSupCreditNoteD.AcStockID = ItemStockID
                    myAcSupCreditNoteD.AcStockUOMID = ItemStockUOMID
                    myAcSupCreditNoteD.ItemUnitPrice = ItemUnitPrice
                    myAcSupCreditNoteD.ItemQuantity = ItemQty
                    ' The stored gross is the unrounded product, not the spreadsheet's
                    ' ItemGrossTotal, which was used only for the check above. Example: 33.333 × 3
                    ' is stored as 99.999. Every WithGST, WithoutGST and local figure on the line
                    ' derives from this value.
                    myAcSupCreditNoteD.ItemGrossTotal = ItemUnitPrice * ItemQty
                    'ItemDiscountType
                    myAcSupCreditNoteD.ItemDiscountType = CStr(ItemDisc).ToString
                    ' ItemDiscountType, set just above, holds the same discount amount as text
                    ' from CStr. A discount converted from the number 5 gives 5, while one parsed
                    ' from the text 5.00 gives 5.00, because Decimal keeps the scale it was parsed
                    ' with.
                    myAcSupCreditNoteD.ItemDiscountAmount = ItemDisc
                    myAcSupCreditNoteD.ItemTaxInput = String.Empty
                    ' The stored tax is the sheet amount. The check above allows it to differ from
                    ' percent × net by up to 0.01.
                    myAcSupCreditNoteD.ItemTaxAmount = ItemTaxAmount
                    ' The line's ItemTotalPrice excludes tax: gross minus discount. The
                    ' spreadsheet column of the same name includes tax, which is why the exact
                    ' check further down adds ItemTaxAmount back before comparing. Example: 125.00
                    ' gross, 5.00 discount and 7.20 tax give a stored 120.00 against a sheet value
                    ' of 127.20.
                    myAcSupCreditNoteD.ItemTotalPrice = myAcSupCreditNoteD.ItemGrossTotal - myAcSupCreditNoteD.ItemDiscountAmount
                    ' The header's currency rate is copied to every line. All local amounts on the
                    ' line are computed with it.
                    myAcSupCreditNoteD.ItemCurrencyRate = ItemCurrencyRate
                    ' Local amounts are the document amounts multiplied by CurrencyRate, with no
                    ' rounding. Example: a rate of 4.5 on a 120.00 line total gives 540.00.
                    myAcSupCreditNoteD.ItemLocalGrossTotal = myAcSupCreditNoteD.ItemGrossTotal * myAcSupCreditNoteD.ItemCurrencyRate
                    myAcSupCreditNoteD.ItemLocalDiscountAmount = myAcSupCreditNoteD.ItemDiscountAmount * myAcSupCreditNoteD.ItemCurrencyRate
                    myAcSupCreditNoteD.ItemLocalTaxAmount = myAcSupCreditNoteD.ItemTaxAmount * myAcSupCreditNoteD.ItemCurrencyRate
                    myAcSupCreditNoteD.ItemLocalTotalPrice = myAcSupCreditNoteD.ItemTotalPrice * myAcSupCreditNoteD.ItemCurrencyRate
                    ' ItemRemark1 keeps the full text. Only the e-invoice description copy below
                    ' is cut to 300 characters.
                    myAcSupCreditNoteD.ItemRemark1 = ItemMargin
                    myAcSupCreditNoteD.ItemRemark2 = String.Empty
                    ' The line carries the sheet's MatchDocumentNo but is marked inactive for
                    ' matching, with no matched item number.
                    myAcSupCreditNoteD.MatchIsActive = "N"
                    myAcSupCreditNoteD.MatchType = String.Empty
                    myAcSupCreditNoteD.MatchDocumentNo = DocumentTaxCodeAccountNo
                    myAcSupCreditNoteD.MatchItemNo = 0
                    myAcSupCreditNoteD.SupplierSKU = String.Empty

                    myAcSupCreditNoteD.CreateBy = myMasterUserID
                    myAcSupCreditNoteD.CreateDate = myMasterTimeStart
                    myAcSupCreditNoteD.EditBy = myMasterUserID
                    myAcSupCreditNoteD.EditDate = myMasterTimeStart
                    myAcSupCreditNoteD.Stamp = 0

                    myAcSupCreditNoteD.AcLocationID = mySystemSetting.AcLocationID
                    ' The trimmed AcTax code, or an empty string when TaxType was blank. An empty
                    ' string is stored as empty text, not NULL, because DoSaveToDatabase maps only
                    ' Nothing to DBNull.
                    myAcSupCreditNoteD.AcTaxID = ItemTaxCode
                    myAcSupCreditNoteD.ItemIsGSTInclusive = ItemIsGSTInclusive
                    myAcSupCreditNoteD.ItemIsCapitalGoods = "N"
                    ' The AcTax percent, or zero for a blank TaxType. It drives the WithGST
                    ' figures and the e-invoice tax rate, while the tax amount itself comes from
                    ' the sheet.
                    myAcSupCreditNoteD.ItemGSTPercent = ItemTaxPercent
                    myAcSupCreditNoteD.ItemUnitPriceInput = myAcSupCreditNoteD.ItemUnitPrice
                    ' The WithGST figures add the AcTax percent to the unit price, the gross and
                    ' the discount. Example: 12.50 at 6 percent gives 12.50 + 0.75 = 13.25.
                    myAcSupCreditNoteD.ItemUnitPriceWithGST = myAcSupCreditNoteD.ItemUnitPrice + ((myAcSupCreditNoteD.ItemUnitPrice * ItemTaxPercent) / 100)
                    myAcSupCreditNoteD.ItemUnitPriceWithoutGST = myAcSupCreditNoteD.ItemUnitPrice
                    myAcSupCreditNoteD.ItemGrossTotalWithGST = myAcSupCreditNoteD.ItemGrossTotal + ((myAcSupCreditNoteD.ItemGrossTotal * ItemTaxPercent) / 100)
                    ' Example: a gross of 125.00 at 6 percent gives 132.50 with GST and 125.00
                    ' without. A 5.00 discount gives 5.30 with GST and 5.00 without.
                    myAcSupCreditNoteD.ItemGrossTotalWithoutGST = myAcSupCreditNoteD.ItemGrossTotal
                    myAcSupCreditNoteD.ItemDiscountAmountWithGST = myAcSupCreditNoteD.ItemDiscountAmount + ((myAcSupCreditNoteD.ItemDiscountAmount * ItemTaxPercent) / 100)
                    myAcSupCreditNoteD.ItemDiscountAmountWithoutGST = myAcSupCreditNoteD.ItemDiscountAmount

                    ' Like the rounded checks above, unit price times quantity, minus discount,
                    ' plus tax, rounded to two places, must be within 0.01 of the sheet total.
                    ' Example: unit price 33.333, quantity 3, no discount or tax, gives 99.999,
                    ' which rounds to 100.00 and passes against a sheet total of 100.00.
                    If Math.Abs(Math.Round(myAcSupCreditNoteD.ItemTotalPrice + ItemTaxAmount, 2, MidpointRounding.AwayFromZero) - ItemTotalPrice) > 0.01D Then
                        ' Example where only this check fails: a unit price of 33.335 and a
                        ' quantity of 3 give 100.005, with no discount or tax. The earlier check
                        ' rounds that to the even 100.00 and accepts a sheet total of 99.99. This
                        ' one rounds away from zero to 100.01, a difference of 0.02, and rejects
                        ' the document.
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If

                    ' The WithGST total uses the tax amount from the spreadsheet, not the percent.
                    ' It is not rounded and may differ slightly from the sheet's ItemTotalPrice.
                    myAcSupCreditNoteD.ItemTotalPriceWithGST = myAcSupCreditNoteD.ItemTotalPrice + ItemTaxAmount
                    ' The tax-exclusive total is gross minus discount, the same value as the
                    ' line's ItemTotalPrice.
                    myAcSupCreditNoteD.ItemTotalPriceWithoutGST = myAcSupCreditNoteD.ItemTotalPrice
                    myAcSupCreditNoteD.ItemGSTAmount = ItemTaxAmount
                    ' Example: 7.20 tax at a rate of 4.5 gives a local GST amount of 32.40.
                    myAcSupCreditNoteD.ItemLocalGSTAmount = ItemTaxAmount * myAcSupCreditNoteD.ItemCurrencyRate
                    ' The WithGST gross is scaled by the same rate: 132.50 at 4.5 gives 596.25 in
                    ' local terms.
                    myAcSupCreditNoteD.ItemLocalGrossTotalWithGST = myAcSupCreditNoteD.ItemGrossTotalWithGST * myAcSupCreditNoteD.ItemCurrencyRate
                    myAcSupCreditNoteD.ItemLocalGrossTotalWithoutGST = myAcSupCreditNoteD.ItemGrossTotalWithoutGST * myAcSupCreditNoteD.ItemCurrencyRate
                    myAcSupCreditNoteD.ItemLocalDiscountAmountWithGST = myAcSupCreditNoteD.ItemDiscountAmountWithGST * myAcSupCreditNoteD.ItemCurrencyRate
                    myAcSupCreditNoteD.ItemLocalDiscountAmountWithoutGST = myAcSupCreditNoteD.ItemDiscountAmountWithoutGST * myAcSupCreditNoteD.ItemCurrencyRate
                    myAcSupCreditNoteD.ItemLocalTotalPriceWithGST = myAcSupCreditNoteD.ItemTotalPriceWithGST * myAcSupCreditNoteD.ItemCurrencyRate
                    myAcSupCreditNoteD.ItemLocalTotalPriceWithoutGST = myAcSupCreditNoteD.ItemTotalPriceWithoutGST * myAcSupCreditNoteD.ItemCurrencyRate
                    ' The item and GST accounts come from the company settings, the same for every
                    ' line of every document.
                    myAcSupCreditNoteD.AccountNoItem = mySystemSetting.AccountNoSales
                    myAcSupCreditNoteD.AccountNoGST = mySystemSetting.AccountNoGSTOutputControl
                    myAcSupCreditNoteD.AcAccountDepartmentID = mySystemSetting.AcAccountDepartmentID
                    myAcSupCreditNoteD.AcAccountJobID = mySystemSetting.AcAccountJobID
                    ' The adjustment and system GST amounts are zero on every line, so their
                    ' header sums in the summary are zero as well.
                    myAcSupCreditNoteD.ItemGSTAdjustmentAmount = Decimal.Zero
                    myAcSupCreditNoteD.ItemGSTSystemAmount = Decimal.Zero
                    myAcSupCreditNoteD.ItemLocalGSTAdjustmentAmount = Decimal.Zero
                    myAcSupCreditNoteD.ItemLocalGSTSystemAmount = Decimal.Zero
                    myAcSupCreditNoteD.AccountNoDeferredGST = mySystemSetting.AccountNoDeferredGSTInput
                    myAcSupCreditNoteD.AcTariffID = String.Empty
                    myAcSupCreditNoteD.StockBarcode = String.Empty
                    myAcSupCreditNoteD.ItemRemark3 = ItemRemark3
                    myAcSupCreditNoteD.AcEInvoiceItemClassificationID = ItemTaxClassificationID

                    ' ItemRemark1 comes from ToString and is never Nothing. Descriptions longer
                    ' than 300 characters are cut to the first 300.
                    If myAcSupCreditNoteD.ItemRemark1.Length <= 300 Then
                        ' Example: a 350-character ItemRemark1 is saved in full, while
                        ' EInvoiceItemDescription keeps only its first 300 characters.
                        myAcSupCreditNoteD.EInvoiceItemDescription = myAcSupCreditNoteD.ItemRemark1
                    Else
                        myAcSupCreditNoteD.EInvoiceItemDescription = myAcSupCreditNoteD.ItemRemark1.Substring(0, 300)
                    End If

                    ' The e-invoice item figures reuse the line's tax-exclusive values: the unit
                    ' price without GST, a subtotal equal to the gross, and a total excluding tax
                    ' equal to gross minus discount.
                    myAcSupCreditNoteD.EInvoiceItemUnitPrice = myAcSupCreditNoteD.ItemUnitPriceWithoutGST
                    myAcSupCreditNoteD.AcEInvoiceItemTaxTypeID = TaxTypeOfAcEInvoiceItemTaxTypeID
                    myAcSupCreditNoteD.EInvoiceItemTaxRate = myAcSupCreditNoteD.ItemGSTPercent
                    ' The e-invoice tax amount is the sheet amount, while the tax rate beside it
                    ' is the AcTax percent.
                    myAcSupCreditNoteD.EInvoiceItemTaxAmount = myAcSupCreditNoteD.ItemGSTAmount
                    myAcSupCreditNoteD.EInvoiceItemTaxExemptionDetails = String.Empty
                    myAcSupCreditNoteD.EInvoiceItemAmountExemptedFromTax = Decimal.Zero
                    myAcSupCreditNoteD.EInvoiceItemSubTotal = myAcSupCreditNoteD.ItemGrossTotalWithoutGST
                    myAcSupCreditNoteD.EInvoiceItemTotalExcludingTax = myAcSupCreditNoteD.ItemTotalPriceWithoutGST
                    myAcSupCreditNoteD.EInvoiceItemQuantity = myAcSupCreditNoteD.ItemQuantity
                    ' AcStockUOMID is always empty in this import, so the measurement is empty.
                    ' The cut to five characters only matters if a unit is ever filled in.
                    If myAcSupCreditNoteD.AcStockUOMID.Length <= 5 Then
                        myAcSupCreditNoteD.EInvoiceItemMeasurement = myAcSupCreditNoteD.AcStockUOMID
                    Else
                        myAcSupCreditNoteD.EInvoiceItemMeasurement = myAcSupCreditNoteD.AcStockUOMID.Substring(0, 5)
                    End If
                    myAcSupCreditNoteD.EInvoiceItemDiscountRate = Decimal.Zero
                    ' The e-invoice discount is the line's discount amount, with the discount rate
                    ' left at zero.
                    myAcSupCreditNoteD.EInvoiceItemDiscountAmount = myAcSupCreditNoteD.ItemDiscountAmount
                    myAcSupCreditNoteD.EInvoiceItemFeeChargeRate = Decimal.Zero
                    myAcSupCreditNoteD.EInvoiceItemFeeChargeAmount = Decimal.Zero
                    myAcSupCreditNoteD.EInvoiceItemProductTariffCode = String.Empty
                    myAcSupCreditNoteD.AcEInvoiceItemOriginCountryID = String.Empty

                    myAcSupCreditNoteD.ItemAdvanceCostAmount = Decimal.Zero
                    myAcSupCreditNoteD.ItemLocalAdvanceCostAmount = Decimal.Zero

                    ' Only a line that passed every check reaches the list. A failure on any later
                    ' line still discards every line added so far, because the list reaches the
                    ' caller only at the end.
                    paramMyAcSupCreditNoteD.Add(myAcSupCreditNoteD)
                Next

                ''Summary
                paramMyAcSupCreditNoteM.DocumentItemGrossTotal = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemGrossTotal)
                ' Header totals are sums over the lines just built. DocumentItemTotalPrice sums
                ' the tax-exclusive line totals, while DocumentNetAmount and DocumentFinalAmount
                ' sum the tax-inclusive ItemTotalPriceWithGST.
                paramMyAcSupCreditNoteM.DocumentItemDiscountTotal = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemDiscountAmount)
                paramMyAcSupCreditNoteM.DocumentItemTaxTotal = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemTaxAmount)
                paramMyAcSupCreditNoteM.DocumentItemTotalPrice = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemTotalPrice)
                paramMyAcSupCreditNoteM.DocumentDiscountType = String.Empty
                paramMyAcSupCreditNoteM.DocumentDiscountAmount = Decimal.Zero
                ' Example: two lines with tax-exclusive totals of 50.00 and 20.00 and tax of 3.00
                ' and 1.20 give a net and final amount of 74.20. DocumentItemTotalPrice for the
                ' same lines is 70.00.
                paramMyAcSupCreditNoteM.DocumentNetAmount = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                paramMyAcSupCreditNoteM.DocumentCentBalance = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentFinalAmount = paramMyAcSupCreditNoteM.DocumentNetAmount
                ' Example: line tax amounts of 7.20 and 4.80 at a rate of 4.5 give local taxes of
                ' 32.40 and 21.60, for a local tax total of 54.00.
                paramMyAcSupCreditNoteM.DocumentLocalItemTaxTotal = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemLocalTaxAmount)
                paramMyAcSupCreditNoteM.DocumentLocalItemTotalPrice = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemLocalTotalPrice)
                ' The document discount is zero, so the local discount stays zero and the local
                ' net amount is the sum of the lines' local WithGST totals.
                paramMyAcSupCreditNoteM.DocumentLocalDiscountAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentLocalNetAmount = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                paramMyAcSupCreditNoteM.DocumentLocalCentBalance = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentLocalFinalAmount = paramMyAcSupCreditNoteM.DocumentLocalNetAmount
                paramMyAcSupCreditNoteM.DocumentItemAppliedAmount = paramMyAcSupCreditNoteM.DocumentItemAppliedAmount
                paramMyAcSupCreditNoteM.DocumentUnappliedAmount = paramMyAcSupCreditNoteM.DocumentUnappliedAmount
                paramMyAcSupCreditNoteM.DocumentItemGrossTotalWithGST = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemGrossTotalWithGST)
                paramMyAcSupCreditNoteM.DocumentItemGrossTotalWithoutGST = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                paramMyAcSupCreditNoteM.DocumentItemDiscountAmountWithGST = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                paramMyAcSupCreditNoteM.DocumentItemDiscountAmountWithoutGST = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                paramMyAcSupCreditNoteM.DocumentItemTotalPriceWithGST = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                paramMyAcSupCreditNoteM.DocumentItemTotalPriceWithoutGST = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                ' Sums the sheet tax amounts again, giving the same figure as DocumentItemTaxTotal
                ' above.
                paramMyAcSupCreditNoteM.DocumentItemGSTAmount = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemGSTAmount)
                paramMyAcSupCreditNoteM.DocumentItemLocalGSTAmount = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemLocalGSTAmount)
                paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotal = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotal)
                paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotalWithGST = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotalWithoutGST = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                paramMyAcSupCreditNoteM.DocumentLocalItemDiscountTotalWithGST = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                paramMyAcSupCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)
                paramMyAcSupCreditNoteM.DocumentItemGSTAdjustmentAmount = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemGSTAdjustmentAmount)
                paramMyAcSupCreditNoteM.DocumentItemLocalGSTAdjustmentAmount = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemLocalGSTAdjustmentAmount)
                paramMyAcSupCreditNoteM.DocumentItemGSTSystemAmount = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemGSTSystemAmount)
                paramMyAcSupCreditNoteM.DocumentItemLocalGSTSystemAmount = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemLocalGSTSystemAmount)
                ' The document-level discount and GST fields are set to zero; nothing in this
                ' import fills them.
                paramMyAcSupCreditNoteM.DocumentDiscountGSTPercent = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentDiscountGSTAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentLocalDiscountGSTAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentDiscountAmountWithGST = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentDiscountAmountWithoutGST = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentLocalDiscountAmountWithGST = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentLocalDiscountAmountWithoutGST = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentTotalGSTAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentTotalLocalGSTAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemCurrencyAppliedAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentUnappliedCurrencyAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemExchangeGainAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemExchangeLossAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.DocumentItemExchangeGainLossAmount = Decimal.Zero

                paramMyAcSupCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                paramMyAcSupCreditNoteM.EInvoiceDocumentAmountExemptedFromTax = Decimal.Zero
                ' Example: discounts of 5.00 and 2.00 on two lines give an e-invoice total
                ' discount of 7.00.
                paramMyAcSupCreditNoteM.EInvoiceTotalDiscountValue = paramMyAcSupCreditNoteM.DocumentItemDiscountAmountWithoutGST
                paramMyAcSupCreditNoteM.EInvoiceTotalFeeChargeAmount = Decimal.Zero
                paramMyAcSupCreditNoteM.EInvoiceRoundingAmount = Decimal.Zero
                ' The e-invoice tax is the sum of the sheet tax amounts. The net amount on the
                ' next line is the sum of the tax-exclusive line totals.
                paramMyAcSupCreditNoteM.EInvoiceTotalTaxAmount = paramMyAcSupCreditNoteM.DocumentItemGSTAmount
                paramMyAcSupCreditNoteM.EInvoiceTotalNetAmount = paramMyAcSupCreditNoteM.DocumentItemTotalPriceWithoutGST
                ' The document discount is always zero here. Example with two lines of 120.00 and
                ' 80.00 carrying tax of 7.20 and 4.80: the total excluding tax is 200.00,
                ' including tax 212.00, and payable 212.00 taken from DocumentFinalAmount.
                paramMyAcSupCreditNoteM.EInvoiceTotalExcludingTax = paramMyAcSupCreditNoteM.DocumentItemTotalPriceWithoutGST - paramMyAcSupCreditNoteM.DocumentDiscountAmount
                paramMyAcSupCreditNoteM.EInvoiceTotalIncludingTax = paramMyAcSupCreditNoteM.EInvoiceTotalExcludingTax + paramMyAcSupCreditNoteM.DocumentItemGSTAmount
                ' The payable amount equals the final amount, the sum of the tax-inclusive line
                ' totals, with no rounding or cent balance applied.
                paramMyAcSupCreditNoteM.EInvoiceTotalPayableAmount = paramMyAcSupCreditNoteM.DocumentFinalAmount

                paramMyAcSupCreditNoteM.DocumentItemAdvanceCostAmount = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemAdvanceCostAmount)
                paramMyAcSupCreditNoteM.DocumentItemLocalAdvanceCostAmount = paramMyAcSupCreditNoteD.Sum(Function(x) x.ItemLocalAdvanceCostAmount)

                ' Results reach the caller only after every line has passed. On any early exit the
                ' caller keeps the empty objects it created before the call.
                paramAcSupCreditNoteM = paramMyAcSupCreditNoteM
                paramAcSupCreditNoteD = paramMyAcSupCreditNoteD
            Next

            ' Reached only when the loop over header rows finished with no Exit Function and no
            ' exception.
            myResult = True

        Catch ex As Exception
            ' A date or amount that does not convert fails the document like a failed check, so
            ' the caller sends the file to Error. Any other exception ends the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                isHasError = True
                ErrorMsg = ex.Message
            End If
            ' paramError receives the message for both kinds of exception. The caller looks at
            ' isHasError first, so for a conversion failure this copy is never read.
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' Inserts one header row into AcSupCreditNoteM and its lines into AcSupCreditNoteD. Most
    ''' values come from the built objects. The supplier e-invoice fields are read from the first
    ''' row of the spreadsheet header table, which the caller has reduced to one row. Failures
    ''' return False with the exception message.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcSupCreditNoteM As AcSupCreditNoteM, ByRef paramMyAcSupCreditNoteD As List(Of AcSupCreditNoteD), ByRef paramError As String, ByRef paramAcSupCreditNoteMFromExcel As DataTable) As Boolean
        ' Stays False until both updates have been committed. Any exception, from reading the
        ' schemas, filling the rows or running the updates, returns False with its message.
        Dim myResult As Boolean = False

        Try

            ' The 1 = 2 condition returns no rows but brings back the full column schema. NewRow
            ' then has every table column, and SqlCommandBuilder can generate the INSERT commands
            ' that Update uses.
            Dim strSQLM As String = "SELECT * FROM AcSupCreditNoteM WHERE 1 = 2"
            ' The same empty-result query for the line table. Both schemas are read through the
            ' one connection declared below.
            Dim strSQLD As String = "SELECT * FROM AcSupCreditNoteD WHERE 1 = 2"

            ' This method uses a connection of its own, which shadows the class field. The
            ' adapters open and close it around Fill; it is opened before the two updates so
            ' that both run in one transaction.
            Using myConnection As New SqlConnection(myDBConnection.DBConnectionString)
                Dim dbSQLM As New SqlDataAdapter(strSQLM, myConnection)
                ' The builder generates the INSERT command from the schema of the select. The new
                ' rows added below are the only rows in each table, so Update sends inserts only.
                Dim dbSQLBM As New SqlCommandBuilder(dbSQLM)

                Dim dbSQLD As New SqlDataAdapter(strSQLD, myConnection)
                Dim dbSQLBD As New SqlCommandBuilder(dbSQLD)

                Dim dtSQLM As New DataTable("AcSupCreditNoteM") 're-map the objects
                dbSQLM.Fill(dtSQLM)

                Dim dtSQLD As New DataTable("AcSupCreditNoteD") 're-map the objects
                dbSQLD.Fill(dtSQLD)

                Dim drSQL As DataRow
                ' The row has every column of AcSupCreditNoteM. Each assignment below names a
                ' column; a name missing from the table throws, the save returns False, and
                ' DoSyncData ends the run.
                drSQL = dtSQLM.NewRow()
                drSQL("AcSupCreditNoteMID") = paramMyAcSupCreditNoteM.AcSupCreditNoteMID
                drSQL("AcSupplierID") = paramMyAcSupCreditNoteM.AcSupplierID
                drSQL("AcLocationID") = paramMyAcSupCreditNoteM.AcLocationID
                ' The date has no time part, since DoCalculate parsed it from dd/MM/yyyy text.
                drSQL("DocumentDate") = paramMyAcSupCreditNoteM.DocumentDate
                ' DoCalculate always sets CASH, so this fallback only matters if that ever
                ' changes.
                drSQL("AcTermID") = If(String.IsNullOrEmpty(paramMyAcSupCreditNoteM.AcTermID), "CASH", paramMyAcSupCreditNoteM.AcTermID)
                ' The document ID itself, as set in DoCalculate.
                drSQL("SupplierCreditNoteNumber") = paramMyAcSupCreditNoteM.SupplierCreditNoteNumber
                drSQL("DocumentItemGrossTotal") = paramMyAcSupCreditNoteM.DocumentItemGrossTotal
                drSQL("DocumentItemDiscountTotal") = paramMyAcSupCreditNoteM.DocumentItemDiscountTotal
                drSQL("DocumentItemTaxTotal") = paramMyAcSupCreditNoteM.DocumentItemTaxTotal
                drSQL("DocumentItemTotalPrice") = paramMyAcSupCreditNoteM.DocumentItemTotalPrice
                drSQL("DocumentDiscountType") = paramMyAcSupCreditNoteM.DocumentDiscountType
                drSQL("DocumentDiscountAmount") = paramMyAcSupCreditNoteM.DocumentDiscountAmount
                drSQL("DocumentNetAmount") = paramMyAcSupCreditNoteM.DocumentNetAmount
                drSQL("DocumentCentBalance") = paramMyAcSupCreditNoteM.DocumentCentBalance
                drSQL("DocumentFinalAmount") = paramMyAcSupCreditNoteM.DocumentFinalAmount
                drSQL("AcCurrencyID") = paramMyAcSupCreditNoteM.AcCurrencyID
                drSQL("CurrencyRate") = paramMyAcSupCreditNoteM.CurrencyRate

                drSQL("DocumentLocalItemTaxTotal") = paramMyAcSupCreditNoteM.DocumentLocalItemTaxTotal
                drSQL("DocumentLocalItemTotalPrice") = paramMyAcSupCreditNoteM.DocumentLocalItemTotalPrice
                drSQL("DocumentLocalDiscountAmount") = paramMyAcSupCreditNoteM.DocumentLocalDiscountAmount
                drSQL("DocumentLocalNetAmount") = paramMyAcSupCreditNoteM.DocumentLocalNetAmount
                drSQL("DocumentLocalCentBalance") = paramMyAcSupCreditNoteM.DocumentLocalCentBalance
                drSQL("DocumentLocalFinalAmount") = paramMyAcSupCreditNoteM.DocumentLocalFinalAmount

                drSQL("DocumentItemAppliedAmount") = paramMyAcSupCreditNoteM.DocumentItemAppliedAmount
                drSQL("DocumentUnappliedAmount") = paramMyAcSupCreditNoteM.DocumentUnappliedAmount
                ' The sheet's MatchDocumentNo, taken from the document's header row.
                drSQL("RefDocumentNo") = paramMyAcSupCreditNoteM.RefDocumentNo
                drSQL("DocumentRemark") = paramMyAcSupCreditNoteM.DocumentRemark
                drSQL("ExtraRemark1") = paramMyAcSupCreditNoteM.ExtraRemark1
                drSQL("ExtraRemark2") = paramMyAcSupCreditNoteM.ExtraRemark2
                drSQL("ExtraRemark3") = paramMyAcSupCreditNoteM.ExtraRemark3
                drSQL("ExtraRemark4") = paramMyAcSupCreditNoteM.ExtraRemark4
                drSQL("DocumentNote") = paramMyAcSupCreditNoteM.DocumentNote
                drSQL("IsCancel") = paramMyAcSupCreditNoteM.IsCancel
                drSQL("CreateBy") = paramMyAcSupCreditNoteM.CreateBy
                ' CreateDate and EditDate are the moment DoCalculate began on this document, not
                ' the time of the insert.
                drSQL("CreateDate") = paramMyAcSupCreditNoteM.CreateDate
                drSQL("EditBy") = paramMyAcSupCreditNoteM.EditBy
                drSQL("EditDate") = paramMyAcSupCreditNoteM.EditDate
                drSQL("Stamp") = paramMyAcSupCreditNoteM.Stamp
                drSQL("ImportDeclarationNumber") = paramMyAcSupCreditNoteM.ImportDeclarationNumber

                drSQL("AcCompanyID") = paramMyAcSupCreditNoteM.AcCompanyID
                drSQL("IsEnableGST") = paramMyAcSupCreditNoteM.IsEnableGST
                drSQL("DocumentItemGrossTotalWithGST") = paramMyAcSupCreditNoteM.DocumentItemGrossTotalWithGST
                drSQL("DocumentItemGrossTotalWithoutGST") = paramMyAcSupCreditNoteM.DocumentItemGrossTotalWithoutGST
                drSQL("DocumentItemDiscountAmountWithGST") = paramMyAcSupCreditNoteM.DocumentItemDiscountAmountWithGST
                drSQL("DocumentItemDiscountAmountWithoutGST") = paramMyAcSupCreditNoteM.DocumentItemDiscountAmountWithoutGST
                drSQL("DocumentItemTotalPriceWithGST") = paramMyAcSupCreditNoteM.DocumentItemTotalPriceWithGST
                drSQL("DocumentItemTotalPriceWithoutGST") = paramMyAcSupCreditNoteM.DocumentItemTotalPriceWithoutGST
                drSQL("DocumentItemGSTAmount") = paramMyAcSupCreditNoteM.DocumentItemGSTAmount
                drSQL("DocumentItemLocalGSTAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalGSTAmount
                drSQL("DocumentLocalItemGrossTotal") = paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotal
                drSQL("DocumentLocalItemGrossTotalWithGST") = paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotalWithGST
                drSQL("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotalWithoutGST
                drSQL("DocumentLocalItemDiscountTotalWithGST") = paramMyAcSupCreditNoteM.DocumentLocalItemDiscountTotalWithGST
                drSQL("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcSupCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST

                drSQL("AccountNoTrade") = paramMyAcSupCreditNoteM.AccountNoTrade
                drSQL("AcAccountDepartmentID") = paramMyAcSupCreditNoteM.AcAccountDepartmentID
                drSQL("AcAccountJobID") = paramMyAcSupCreditNoteM.AcAccountJobID
                drSQL("AccountNoDiscount") = paramMyAcSupCreditNoteM.AccountNoDiscount
                drSQL("AccountNoTax") = paramMyAcSupCreditNoteM.AccountNoTax
                drSQL("DocumentItemGSTAdjustmentAmount") = paramMyAcSupCreditNoteM.DocumentItemGSTAdjustmentAmount
                drSQL("DocumentItemLocalGSTAdjustmentAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalGSTAdjustmentAmount
                drSQL("DocumentItemGSTSystemAmount") = paramMyAcSupCreditNoteM.DocumentItemGSTSystemAmount
                drSQL("DocumentItemLocalGSTSystemAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalGSTSystemAmount
                drSQL("AcTaxIDDocumentDiscount") = paramMyAcSupCreditNoteM.AcTaxIDDocumentDiscount
                drSQL("DocumentDiscountIsGSTInclusive") = paramMyAcSupCreditNoteM.DocumentDiscountIsGSTInclusive
                drSQL("DocumentDiscountGSTPercent") = paramMyAcSupCreditNoteM.DocumentDiscountGSTPercent
                drSQL("DocumentDiscountGSTAmount") = paramMyAcSupCreditNoteM.DocumentDiscountGSTAmount
                drSQL("DocumentLocalDiscountGSTAmount") = paramMyAcSupCreditNoteM.DocumentLocalDiscountGSTAmount
                drSQL("DocumentDiscountAmountWithGST") = paramMyAcSupCreditNoteM.DocumentDiscountAmountWithGST
                drSQL("DocumentDiscountAmountWithoutGST") = paramMyAcSupCreditNoteM.DocumentDiscountAmountWithoutGST
                drSQL("DocumentLocalDiscountAmountWithGST") = paramMyAcSupCreditNoteM.DocumentLocalDiscountAmountWithGST
                drSQL("DocumentLocalDiscountAmountWithoutGST") = paramMyAcSupCreditNoteM.DocumentLocalDiscountAmountWithoutGST
                drSQL("DocumentTotalGSTAmount") = paramMyAcSupCreditNoteM.DocumentTotalGSTAmount
                drSQL("DocumentTotalLocalGSTAmount") = paramMyAcSupCreditNoteM.DocumentTotalLocalGSTAmount
                drSQL("AccountNoGSTForDiscount") = paramMyAcSupCreditNoteM.AccountNoGSTForDiscount
                drSQL("IsDeferredGST") = paramMyAcSupCreditNoteM.IsDeferredGST
                drSQL("GSTDocumentDate") = paramMyAcSupCreditNoteM.GSTDocumentDate

                drSQL("DocumentItemCurrencyAppliedAmount") = paramMyAcSupCreditNoteM.DocumentItemCurrencyAppliedAmount
                drSQL("DocumentUnappliedCurrencyAmount") = paramMyAcSupCreditNoteM.DocumentUnappliedCurrencyAmount
                drSQL("DocumentItemExchangeGainAmount") = paramMyAcSupCreditNoteM.DocumentItemExchangeGainAmount
                drSQL("DocumentItemExchangeLossAmount") = paramMyAcSupCreditNoteM.DocumentItemExchangeLossAmount
                drSQL("DocumentItemExchangeGainLossAmount") = paramMyAcSupCreditNoteM.DocumentItemExchangeGainLossAmount
                drSQL("AcPurchaseGroupMID") = paramMyAcSupCreditNoteM.AcPurchaseGroupMID
                drSQL("AccountNoTradeBadDebt") = paramMyAcSupCreditNoteM.AccountNoTradeBadDebt
                drSQL("SSTExemptionCertNumber") = paramMyAcSupCreditNoteM.SSTExemptionCertNumber

                drSQL("IsEnableSVT") = paramMyAcSupCreditNoteM.IsEnableSVT
                drSQL("IsEnableSLT") = paramMyAcSupCreditNoteM.IsEnableSLT

                ' Y or N, as decided from the document date in DoCalculate.
                drSQL("IsEnableEInvoiceMYS") = paramMyAcSupCreditNoteM.IsEnableEInvoiceMYS

                drSQL("AcEInvoiceDocumentFlowID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentFlowID
                drSQL("AcEInvoiceDocumentStatusID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentStatusID
                drSQL("AcEInvoiceDocumentOverallStatusID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentOverallStatusID

                ' Optional dates left unset are written as DBNull, so these columns are stored as
                ' NULL. The same pattern repeats for every nullable date below.
                If paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    drSQL("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drSQL("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    drSQL("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drSQL("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcSupCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    drSQL("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    drSQL("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcSupCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    drSQL("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drSQL("EInvoiceEligibleSubmitDateFrom") = paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    drSQL("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drSQL("EInvoiceEligibleSubmitDateTo") = paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    drSQL("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    drSQL("EInvoiceEligibleScheduledSubmitDate") = paramMyAcSupCreditNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    drSQL("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    drSQL("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    drSQL("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    drSQL("EInvoiceEligibleRequestRejectDateTo") = paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    drSQL("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    drSQL("EInvoiceEligibleCancelDateFrom") = paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    drSQL("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    drSQL("EInvoiceEligibleCancelDateTo") = paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateTo
                End If

                drSQL("IsConsolidatedEInvoice") = paramMyAcSupCreditNoteM.IsConsolidatedEInvoice
                drSQL("EInvoiceDocumentNumber_Consolidated") = paramMyAcSupCreditNoteM.EInvoiceDocumentNumber_Consolidated

                ' This value comes from the spreadsheet, not from the object. DoCalculate filled
                ' the supplier fields from company settings, and those values are replaced here
                ' and in the supplier columns below.
                drSQL("EInvoiceRegName_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceRegName_Supplier")

                ' The buyer side is the company's own registration, copied from the settings in
                ' DoCalculate.
                drSQL("EInvoiceRegName_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegName_Buyer
                ' The supplier columns are copied from the cell value itself, not through
                ' ToString. A cell held as DBNull is stored as NULL, and any other value is
                ' converted to the type of the table column when it is assigned.
                drSQL("EInvoiceRegTIN_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceRegTIN_Supplier")

                drSQL("EInvoiceRegNumber_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceRegNumber_Supplier")

                drSQL("EInvoiceSupplierIsMalaysian") = paramMyAcSupCreditNoteM.EInvoiceSupplierIsMalaysian
                drSQL("EInvoiceSupplierRegType") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceSupplierRegType")
                drSQL("EInvoiceSupplierRegNumber_NRIC") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_NRIC
                drSQL("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT
                drSQL("EInvoiceSupplierRegNumber_BRN") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_BRN
                drSQL("EInvoiceSupplierRegNumber_ARMY") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_ARMY
                drSQL("EInvoiceRegSSTNumber_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceRegSSTNumber_Supplier")
                drSQL("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                drSQL("EInvoiceRegEmail_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceRegEmail_Supplier")

                drSQL("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcSupCreditNoteM.AcEInvoiceSupplierMSICID_Supplier
                drSQL("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier

                drSQL("EInvoiceRegTIN_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegTIN_Buyer

                drSQL("EInvoiceRegNumber_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegNumber_Buyer
                drSQL("EInvoiceBuyerIsMalaysian") = paramMyAcSupCreditNoteM.EInvoiceBuyerIsMalaysian
                drSQL("EInvoiceBuyerRegType") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegType
                drSQL("EInvoiceBuyerRegNumber_NRIC") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_NRIC
                drSQL("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT
                drSQL("EInvoiceBuyerRegNumber_BRN") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_BRN
                drSQL("EInvoiceBuyerRegNumber_ARMY") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_ARMY
                drSQL("EInvoiceRegSSTNumber_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegSSTNumber_Buyer
                drSQL("EInvoiceRegEmail_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegEmail_Buyer

                ' The whole supplier address, state and country come from the sheet's first header
                ' row. The buyer address below comes from the company settings.
                drSQL("EInvoiceAddressLine0_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceAddressLine0_Supplier")
                drSQL("EInvoiceAddressLine1_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceAddressLine1_Supplier")
                drSQL("EInvoiceAddressLine2_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceAddressLine2_Supplier")
                drSQL("EInvoiceAddressPostalZone_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceAddressPostalZone_Supplier")
                drSQL("EInvoiceAddressCityName_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceAddressCityName_Supplier")
                drSQL("AcEInvoiceAddressStateID_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("AcEInvoiceAddressStateID_Supplier")
                drSQL("AcEInvoiceAddressCountryID_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("AcEInvoiceAddressCountryID_Supplier")
                drSQL("EInvoiceAddressLine0_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressLine0_Buyer
                drSQL("EInvoiceAddressLine1_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressLine1_Buyer
                drSQL("EInvoiceAddressLine2_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressLine2_Buyer
                drSQL("EInvoiceAddressPostalZone_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressPostalZone_Buyer
                drSQL("EInvoiceAddressCityName_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressCityName_Buyer
                drSQL("AcEInvoiceAddressStateID_Buyer") = paramMyAcSupCreditNoteM.AcEInvoiceAddressStateID_Buyer
                drSQL("AcEInvoiceAddressCountryID_Buyer") = paramMyAcSupCreditNoteM.AcEInvoiceAddressCountryID_Buyer

                drSQL("EInvoiceRegContactNumber_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceRegContactNumber_Supplier")
                drSQL("EInvoiceRegContactNumber_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegContactNumber_Buyer

                drSQL("EInvoiceVersion") = paramMyAcSupCreditNoteM.EInvoiceVersion
                drSQL("AcEInvoiceDocumentTypeID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentTypeID
                drSQL("EInvoiceDocumentNumber") = paramMyAcSupCreditNoteM.EInvoiceDocumentNumber
                drSQL("EInvoiceValidationUUID_Original") = paramMyAcSupCreditNoteM.EInvoiceValidationUUID_Original
                drSQL("EInvoiceCancelReason") = paramMyAcSupCreditNoteM.EInvoiceCancelReason
                drSQL("EInvoiceDate") = paramMyAcSupCreditNoteM.EInvoiceDate
                ' The date comes from the document; the time of day is the clock time when
                ' DoCalculate ran.
                drSQL("EInvoiceDateTime") = paramMyAcSupCreditNoteM.EInvoiceDateTime
                drSQL("EInvoiceIssuerDigitalSignature") = paramMyAcSupCreditNoteM.EInvoiceIssuerDigitalSignature
                drSQL("AcEInvoiceCurrencyID") = paramMyAcSupCreditNoteM.AcEInvoiceCurrencyID
                drSQL("EInvoiceCurrencyRate") = paramMyAcSupCreditNoteM.EInvoiceCurrencyRate
                drSQL("AcEInvoiceBillingFrequencyID") = paramMyAcSupCreditNoteM.AcEInvoiceBillingFrequencyID
                If paramMyAcSupCreditNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    drSQL("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    drSQL("EInvoiceBillingPeriodStartDate") = paramMyAcSupCreditNoteM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcSupCreditNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    drSQL("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    drSQL("EInvoiceBillingPeriodEndDate") = paramMyAcSupCreditNoteM.EInvoiceBillingPeriodEndDate
                End If
                ' The fixed document-level tax type set in DoCalculate.
                drSQL("AcEInvoiceItemTaxTypeID_Document") = paramMyAcSupCreditNoteM.AcEInvoiceItemTaxTypeID_Document

                drSQL("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcSupCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType
                drSQL("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcSupCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                drSQL("EInvoiceDocumentTaxExemptionDetails") = paramMyAcSupCreditNoteM.EInvoiceDocumentTaxExemptionDetails
                drSQL("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcSupCreditNoteM.EInvoiceDocumentAmountExemptedFromTax
                ' The e-invoice totals from DoCalculate's summary are written as they are, with no
                ' rounding applied in this code.
                drSQL("EInvoiceTotalExcludingTax") = paramMyAcSupCreditNoteM.EInvoiceTotalExcludingTax
                drSQL("EInvoiceTotalIncludingTax") = paramMyAcSupCreditNoteM.EInvoiceTotalIncludingTax
                drSQL("EInvoiceTotalNetAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalNetAmount
                drSQL("EInvoiceTotalDiscountValue") = paramMyAcSupCreditNoteM.EInvoiceTotalDiscountValue
                drSQL("EInvoiceTotalFeeChargeAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalFeeChargeAmount
                drSQL("EInvoiceTotalTaxAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalTaxAmount
                drSQL("EInvoiceTotalPayableAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalPayableAmount
                drSQL("EInvoiceRoundingAmount") = paramMyAcSupCreditNoteM.EInvoiceRoundingAmount
                drSQL("AcEInvoicePaymentModeID") = paramMyAcSupCreditNoteM.AcEInvoicePaymentModeID
                drSQL("EInvoiceSupplierBankAccountNumber") = paramMyAcSupCreditNoteM.EInvoiceSupplierBankAccountNumber
                drSQL("EInvoicePaymentTerms") = paramMyAcSupCreditNoteM.EInvoicePaymentTerms
                drSQL("EInvoicePrePaymentAmount") = paramMyAcSupCreditNoteM.EInvoicePrePaymentAmount
                If paramMyAcSupCreditNoteM.EInvoicePrePaymentDate Is Nothing Then
                    drSQL("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    drSQL("EInvoicePrePaymentDate") = paramMyAcSupCreditNoteM.EInvoicePrePaymentDate
                End If
                If paramMyAcSupCreditNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    drSQL("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    drSQL("EInvoicePrePaymentDateTime") = paramMyAcSupCreditNoteM.EInvoicePrePaymentDateTime
                End If
                drSQL("EInvoicePrePaymentReferenceNumber") = paramMyAcSupCreditNoteM.EInvoicePrePaymentReferenceNumber

                drSQL("EInvoiceBillReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceBillReferenceNumber
                drSQL("EInvoiceIsShippingRecipientApplicable") = paramMyAcSupCreditNoteM.EInvoiceIsShippingRecipientApplicable
                drSQL("EInvoiceIsBillingSameAsShipping") = paramMyAcSupCreditNoteM.EInvoiceIsBillingSameAsShipping
                drSQL("EInvoiceShippingRecipientName") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientName
                drSQL("EInvoiceShippingRecipientAddressLine0") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine0
                drSQL("EInvoiceShippingRecipientAddressLine1") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine1
                drSQL("EInvoiceShippingRecipientAddressLine2") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine2
                drSQL("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressPostalZone
                drSQL("EInvoiceShippingRecipientAddressCityName") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressCityName
                drSQL("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcSupCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                drSQL("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcSupCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                drSQL("EInvoiceShippingRecipientTIN") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientTIN
                drSQL("EInvoiceShippingRecipientRegNumber") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber
                drSQL("EInvoiceShippingRecipientIsMalaysian") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientIsMalaysian
                drSQL("EInvoiceShippingRecipientRegType") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegType
                drSQL("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                drSQL("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                drSQL("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN
                drSQL("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                drSQL("EInvoiceCustomsFormReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceCustomsFormReferenceNumber
                drSQL("EInvoiceIncoterms") = paramMyAcSupCreditNoteM.EInvoiceIncoterms
                drSQL("EInvoiceFreeTradeAgreement") = paramMyAcSupCreditNoteM.EInvoiceFreeTradeAgreement
                drSQL("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcSupCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                drSQL("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                drSQL("EInvoiceAdditionalDiscountAmount") = paramMyAcSupCreditNoteM.EInvoiceAdditionalDiscountAmount
                drSQL("EInvoiceAdditionalFeeAmount") = paramMyAcSupCreditNoteM.EInvoiceAdditionalFeeAmount
                drSQL("EInvoiceOtherChargesIsEnabled") = paramMyAcSupCreditNoteM.EInvoiceOtherChargesIsEnabled
                drSQL("EInvoiceOtherChargesAmount") = paramMyAcSupCreditNoteM.EInvoiceOtherChargesAmount
                drSQL("EInvoiceOtherChargesReason") = paramMyAcSupCreditNoteM.EInvoiceOtherChargesReason
                drSQL("EInvoiceSubmissionUUID") = paramMyAcSupCreditNoteM.EInvoiceSubmissionUUID

                drSQL("EInvoiceValidationUUID") = paramMyAcSupCreditNoteM.EInvoiceValidationUUID
                If paramMyAcSupCreditNoteM.EInvoiceValidationDateTime Is Nothing Then
                    drSQL("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    drSQL("EInvoiceValidationDateTime") = paramMyAcSupCreditNoteM.EInvoiceValidationDateTime
                End If
                If paramMyAcSupCreditNoteM.EInvoiceValidationDate Is Nothing Then
                    drSQL("EInvoiceValidationDate") = DBNull.Value
                Else
                    drSQL("EInvoiceValidationDate") = paramMyAcSupCreditNoteM.EInvoiceValidationDate
                End If
                drSQL("EInvoiceValidationLink") = paramMyAcSupCreditNoteM.EInvoiceValidationLink

                drSQL("EInvoiceSubmissionDocumentUUID") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentUUID
                drSQL("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                drSQL("EInvoiceSubmissionDocumentIsRejected") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentIsRejected
                drSQL("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                drSQL("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                drSQL("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                drSQL("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    drSQL("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    drSQL("EInvoiceSubmissionRequestDate") = paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestDate
                End If
                drSQL("EInvoiceSubmissionRequestBy") = paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestBy
                drSQL("EInvoiceSubmissionRequestBody") = paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestBody
                If paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    drSQL("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    drSQL("EInvoiceSubmissionResponseDate") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseDate
                End If
                drSQL("EInvoiceSubmissionResponseBy") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseBy
                drSQL("EInvoiceSubmissionResponseBody") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseBody
                drSQL("EInvoiceSubmissionResponseIsError") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseIsError
                drSQL("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                drSQL("EInvoiceSubmissionResponseErrorCode") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorCode
                drSQL("EInvoiceSubmissionResponseErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorMessage
                drSQL("EInvoiceSubmissionResponseErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorTarget
                drSQL("EInvoiceSubmissionResponseErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    drSQL("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    drSQL("EInvoiceGetSubmissionRequestDate") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestDate
                End If
                drSQL("EInvoiceGetSubmissionRequestBy") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestBy
                drSQL("EInvoiceGetSubmissionRequestBody") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestBody

                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    drSQL("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    drSQL("EInvoiceGetSubmissionResponseDate") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseDate
                End If
                drSQL("EInvoiceGetSubmissionResponseBy") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseBy
                drSQL("EInvoiceGetSubmissionResponseBody") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseBody

                drSQL("EInvoiceGetSubmissionResponseIsError") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseIsError
                drSQL("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                drSQL("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorCode
                drSQL("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage
                drSQL("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget
                drSQL("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails
                drSQL("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                drSQL("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    drSQL("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    drSQL("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                drSQL("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus
                drSQL("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                drSQL("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                drSQL("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                drSQL("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                drSQL("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                drSQL("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                drSQL("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                drSQL("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                drSQL("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                drSQL("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    drSQL("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    drSQL("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    drSQL("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    drSQL("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    drSQL("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    drSQL("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                drSQL("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                drSQL("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                drSQL("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                drSQL("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                drSQL("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    drSQL("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    drSQL("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    drSQL("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    drSQL("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                drSQL("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                drSQL("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcSupCreditNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    drSQL("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    drSQL("EInvoiceCancelRequestDate") = paramMyAcSupCreditNoteM.EInvoiceCancelRequestDate
                End If
                drSQL("EInvoiceCancelRequestBy") = paramMyAcSupCreditNoteM.EInvoiceCancelRequestBy
                drSQL("EInvoiceCancelRequestBody") = paramMyAcSupCreditNoteM.EInvoiceCancelRequestBody
                If paramMyAcSupCreditNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    drSQL("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    drSQL("EInvoiceCancelResponseDate") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseDate
                End If
                drSQL("EInvoiceCancelResponseBy") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseBy
                drSQL("EInvoiceCancelResponseBody") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseBody
                drSQL("EInvoiceCancelResponseIsError") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseIsError
                drSQL("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                drSQL("EInvoiceCancelResponseErrorCode") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorCode
                drSQL("EInvoiceCancelResponseErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorMessage
                drSQL("EInvoiceCancelResponseErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorTarget
                drSQL("EInvoiceCancelResponseErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorDetails
                drSQL("EInvoiceProcessStamp") = paramMyAcSupCreditNoteM.EInvoiceProcessStamp
                drSQL("EInvoiceProcessName") = paramMyAcSupCreditNoteM.EInvoiceProcessName
                drSQL("EInvoiceProcessBy") = paramMyAcSupCreditNoteM.EInvoiceProcessBy
                If paramMyAcSupCreditNoteM.EInvoiceProcessStartDate Is Nothing Then
                    drSQL("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    drSQL("EInvoiceProcessStartDate") = paramMyAcSupCreditNoteM.EInvoiceProcessStartDate
                End If
                If paramMyAcSupCreditNoteM.EInvoiceProcessEndDate Is Nothing Then
                    drSQL("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    drSQL("EInvoiceProcessEndDate") = paramMyAcSupCreditNoteM.EInvoiceProcessEndDate
                End If
                drSQL("EInvoiceProcessLog") = paramMyAcSupCreditNoteM.EInvoiceProcessLog
                drSQL("EInvoiceSEPSelfServiceUrl") = paramMyAcSupCreditNoteM.EInvoiceSEPSelfServiceUrl
                drSQL("EInvoiceMatchType") = paramMyAcSupCreditNoteM.EInvoiceMatchType
                drSQL("EInvoiceMatchDocumentNo") = paramMyAcSupCreditNoteM.EInvoiceMatchDocumentNo
                drSQL("EInvoiceMatchReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceMatchReferenceNumber

                drSQL("DocumentItemAdvanceCostAmount") = paramMyAcSupCreditNoteM.DocumentItemAdvanceCostAmount
                drSQL("DocumentItemLocalAdvanceCostAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalAdvanceCostAmount
                drSQL("AdvanceCostCalculationMethod") = paramMyAcSupCreditNoteM.AdvanceCostCalculationMethod

                ' Adding the row marks it as Added, which is what makes Update issue an INSERT for
                ' it.
                dtSQLM.Rows.Add(drSQL)

                ' One line row per object, in list order, so the line with ItemNo 1 is added
                ' first.
                For Each myAcSupCreditNoteD As AcSupCreditNoteD In paramMyAcSupCreditNoteD
                    Dim drSQLD As DataRow
                    drSQLD = dtSQLD.NewRow()

                    ' The GUID string made in DoCalculate.
                    drSQLD("AcSupCreditNoteDID") = myAcSupCreditNoteD.AcSupCreditNoteDID
                    drSQLD("AcSupCreditNoteMID") = myAcSupCreditNoteD.AcSupCreditNoteMID
                    drSQLD("ItemNo") = myAcSupCreditNoteD.ItemNo
                    drSQLD("ItemDisplaySeq") = myAcSupCreditNoteD.ItemDisplaySeq
                    drSQLD("AcCompanyID") = myAcSupCreditNoteD.AcCompanyID

                    drSQLD("AcStockID") = myAcSupCreditNoteD.AcStockID
                    drSQLD("AcStockUOMID") = myAcSupCreditNoteD.AcStockUOMID
                    drSQLD("ItemUnitPrice") = myAcSupCreditNoteD.ItemUnitPrice
                    drSQLD("ItemQuantity") = myAcSupCreditNoteD.ItemQuantity
                    drSQLD("ItemGrossTotal") = myAcSupCreditNoteD.ItemGrossTotal
                    ' This If pattern maps Nothing to DBNull for the optional fields. A value that
                    ' is an empty string is stored as an empty string.
                    drSQLD("ItemDiscountType") = If(myAcSupCreditNoteD.ItemDiscountType Is Nothing, DBNull.Value, myAcSupCreditNoteD.ItemDiscountType)
                    drSQLD("ItemDiscountAmount") = myAcSupCreditNoteD.ItemDiscountAmount
                    drSQLD("ItemTaxInput") = myAcSupCreditNoteD.ItemTaxInput
                    drSQLD("ItemTaxAmount") = myAcSupCreditNoteD.ItemTaxAmount
                    ' The tax-exclusive line total, gross minus discount, not the sheet's
                    ' ItemTotalPrice.
                    drSQLD("ItemTotalPrice") = myAcSupCreditNoteD.ItemTotalPrice
                    drSQLD("ItemCurrencyRate") = myAcSupCreditNoteD.ItemCurrencyRate
                    drSQLD("ItemLocalGrossTotal") = myAcSupCreditNoteD.ItemLocalGrossTotal
                    drSQLD("ItemLocalDiscountAmount") = myAcSupCreditNoteD.ItemLocalDiscountAmount
                    drSQLD("ItemLocalTaxAmount") = myAcSupCreditNoteD.ItemLocalTaxAmount
                    drSQLD("ItemLocalTotalPrice") = myAcSupCreditNoteD.ItemLocalTotalPrice
                    drSQLD("ItemRemark1") = If(myAcSupCreditNoteD.ItemRemark1 Is Nothing, DBNull.Value, myAcSupCreditNoteD.ItemRemark1)
                    drSQLD("ItemRemark2") = If(myAcSupCreditNoteD.ItemRemark2 Is Nothing, DBNull.Value, myAcSupCreditNoteD.ItemRemark2)
                    drSQLD("MatchIsActive") = myAcSupCreditNoteD.MatchIsActive
                    drSQLD("MatchType") = If(myAcSupCreditNoteD.MatchType Is Nothing, DBNull.Value, myAcSupCreditNoteD.MatchType)
                    drSQLD("MatchDocumentNo") = If(myAcSupCreditNoteD.MatchDocumentNo Is Nothing, DBNull.Value, myAcSupCreditNoteD.MatchDocumentNo)
                    drSQLD("MatchItemNo") = myAcSupCreditNoteD.MatchItemNo
                    drSQLD("SupplierSKU") = myAcSupCreditNoteD.SupplierSKU
                    drSQLD("CreateBy") = If(myAcSupCreditNoteD.CreateBy Is Nothing, DBNull.Value, myAcSupCreditNoteD.CreateBy)
                    drSQLD("CreateDate") = If(myAcSupCreditNoteD.CreateDate Is Nothing, DBNull.Value, myAcSupCreditNoteD.CreateDate)
                    drSQLD("EditBy") = If(myAcSupCreditNoteD.EditBy Is Nothing, DBNull.Value, myAcSupCreditNoteD.EditBy)
                    drSQLD("EditDate") = If(myAcSupCreditNoteD.EditDate Is Nothing, DBNull.Value, myAcSupCreditNoteD.EditDate)
                    drSQLD("Stamp") = myAcSupCreditNoteD.Stamp
                    drSQLD("AcLocationID") = myAcSupCreditNoteD.AcLocationID
                    drSQLD("AcTaxID") = If(myAcSupCreditNoteD.AcTaxID Is Nothing, DBNull.Value, myAcSupCreditNoteD.AcTaxID)
                    drSQLD("ItemIsGSTInclusive") = myAcSupCreditNoteD.ItemIsGSTInclusive
                    drSQLD("ItemIsCapitalGoods") = myAcSupCreditNoteD.ItemIsCapitalGoods
                    drSQLD("ItemGSTPercent") = myAcSupCreditNoteD.ItemGSTPercent

                    drSQLD("ItemUnitPriceInput") = myAcSupCreditNoteD.ItemUnitPriceInput
                    drSQLD("ItemUnitPriceWithGST") = myAcSupCreditNoteD.ItemUnitPriceWithGST
                    drSQLD("ItemUnitPriceWithoutGST") = myAcSupCreditNoteD.ItemUnitPriceWithoutGST
                    drSQLD("ItemGrossTotalWithGST") = myAcSupCreditNoteD.ItemGrossTotalWithGST
                    drSQLD("ItemGrossTotalWithoutGST") = myAcSupCreditNoteD.ItemGrossTotalWithoutGST
                    drSQLD("ItemDiscountAmountWithGST") = myAcSupCreditNoteD.ItemDiscountAmountWithGST
                    drSQLD("ItemDiscountAmountWithoutGST") = myAcSupCreditNoteD.ItemDiscountAmountWithoutGST
                    ' The tax-inclusive total, the line value that DocumentNetAmount and
                    ' DocumentFinalAmount add up.
                    drSQLD("ItemTotalPriceWithGST") = myAcSupCreditNoteD.ItemTotalPriceWithGST
                    drSQLD("ItemTotalPriceWithoutGST") = myAcSupCreditNoteD.ItemTotalPriceWithoutGST
                    drSQLD("ItemGSTAmount") = myAcSupCreditNoteD.ItemGSTAmount
                    drSQLD("ItemLocalGSTAmount") = myAcSupCreditNoteD.ItemLocalGSTAmount
                    drSQLD("ItemLocalGrossTotalWithGST") = myAcSupCreditNoteD.ItemLocalGrossTotalWithGST
                    drSQLD("ItemLocalGrossTotalWithoutGST") = myAcSupCreditNoteD.ItemLocalGrossTotalWithoutGST
                    drSQLD("ItemLocalDiscountAmountWithGST") = myAcSupCreditNoteD.ItemLocalDiscountAmountWithGST
                    drSQLD("ItemLocalDiscountAmountWithoutGST") = myAcSupCreditNoteD.ItemLocalDiscountAmountWithoutGST
                    drSQLD("ItemLocalTotalPriceWithGST") = myAcSupCreditNoteD.ItemLocalTotalPriceWithGST
                    drSQLD("ItemLocalTotalPriceWithoutGST") = myAcSupCreditNoteD.ItemLocalTotalPriceWithoutGST

                    drSQLD("AccountNoItem") = myAcSupCreditNoteD.AccountNoItem
                    drSQLD("AccountNoGST") = myAcSupCreditNoteD.AccountNoGST
                    drSQLD("AcAccountDepartmentID") = myAcSupCreditNoteD.AcAccountDepartmentID
                    drSQLD("AcAccountJobID") = myAcSupCreditNoteD.AcAccountJobID
                    drSQLD("ItemGSTAdjustmentAmount") = myAcSupCreditNoteD.ItemGSTAdjustmentAmount
                    drSQLD("ItemGSTSystemAmount") = myAcSupCreditNoteD.ItemGSTSystemAmount
                    drSQLD("ItemLocalGSTAdjustmentAmount") = myAcSupCreditNoteD.ItemLocalGSTAdjustmentAmount
                    drSQLD("ItemLocalGSTSystemAmount") = myAcSupCreditNoteD.ItemLocalGSTSystemAmount
                    drSQLD("AccountNoDeferredGST") = myAcSupCreditNoteD.AccountNoDeferredGST
                    drSQLD("AcTariffID") = If(myAcSupCreditNoteD.AcTariffID Is Nothing, DBNull.Value, myAcSupCreditNoteD.AcTariffID)
                    drSQLD("StockBarcode") = If(myAcSupCreditNoteD.StockBarcode Is Nothing, DBNull.Value, myAcSupCreditNoteD.StockBarcode)
                    drSQLD("ItemRemark3") = If(myAcSupCreditNoteD.ItemRemark3 Is Nothing, DBNull.Value, myAcSupCreditNoteD.ItemRemark3)
                    drSQLD("AcEInvoiceItemClassificationID") = If(myAcSupCreditNoteD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, myAcSupCreditNoteD.AcEInvoiceItemClassificationID)
                    ' The first 300 characters of ItemRemark1, or all of it when shorter.
                    drSQLD("EInvoiceItemDescription") = myAcSupCreditNoteD.EInvoiceItemDescription
                    drSQLD("EInvoiceItemUnitPrice") = myAcSupCreditNoteD.EInvoiceItemUnitPrice
                    drSQLD("AcEInvoiceItemTaxTypeID") = myAcSupCreditNoteD.AcEInvoiceItemTaxTypeID
                    drSQLD("EInvoiceItemTaxRate") = myAcSupCreditNoteD.EInvoiceItemTaxRate
                    drSQLD("EInvoiceItemTaxAmount") = myAcSupCreditNoteD.EInvoiceItemTaxAmount
                    drSQLD("EInvoiceItemTaxExemptionDetails") = If(myAcSupCreditNoteD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, myAcSupCreditNoteD.EInvoiceItemTaxExemptionDetails)
                    drSQLD("EInvoiceItemAmountExemptedFromTax") = myAcSupCreditNoteD.EInvoiceItemAmountExemptedFromTax
                    drSQLD("EInvoiceItemSubTotal") = myAcSupCreditNoteD.EInvoiceItemSubTotal
                    drSQLD("EInvoiceItemTotalExcludingTax") = myAcSupCreditNoteD.EInvoiceItemTotalExcludingTax
                    drSQLD("EInvoiceItemQuantity") = myAcSupCreditNoteD.EInvoiceItemQuantity
                    drSQLD("EInvoiceItemMeasurement") = If(myAcSupCreditNoteD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, myAcSupCreditNoteD.EInvoiceItemMeasurement)
                    drSQLD("EInvoiceItemDiscountRate") = myAcSupCreditNoteD.EInvoiceItemDiscountRate
                    drSQLD("EInvoiceItemDiscountAmount") = myAcSupCreditNoteD.EInvoiceItemDiscountAmount
                    drSQLD("EInvoiceItemFeeChargeRate") = myAcSupCreditNoteD.EInvoiceItemFeeChargeRate
                    drSQLD("EInvoiceItemFeeChargeAmount") = myAcSupCreditNoteD.EInvoiceItemFeeChargeAmount
                    drSQLD("EInvoiceItemProductTariffCode") = If(myAcSupCreditNoteD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, myAcSupCreditNoteD.EInvoiceItemProductTariffCode)
                    drSQLD("AcEInvoiceItemOriginCountryID") = If(myAcSupCreditNoteD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, myAcSupCreditNoteD.AcEInvoiceItemOriginCountryID)

                    drSQLD("ItemAdvanceCostAmount") = myAcSupCreditNoteD.ItemAdvanceCostAmount
                    drSQLD("ItemLocalAdvanceCostAmount") = myAcSupCreditNoteD.ItemLocalAdvanceCostAmount

                    dtSQLD.Rows.Add(drSQLD)

                Next

                ' Header rows go in before line rows, so the header already exists when its lines
                ' are inserted. If the lines fail, the header insert is rolled back.
                myConnection.Open()
                Using myTransaction As SqlTransaction = myConnection.BeginTransaction()
                    ' The transaction goes on each adapter's SelectCommand, from which its builder
                    ' takes the connection and transaction for the insert commands it generates.
                    dbSQLM.SelectCommand.Transaction = myTransaction
                    dbSQLD.SelectCommand.Transaction = myTransaction
                    ' The header insert runs first. If it or the line inserts throw, Commit is
                    ' never reached, and disposing the uncommitted transaction at the end of the
                    ' Using block rolls back both tables.
                    dbSQLM.Update(dtSQLM)
                    dbSQLD.Update(dtSQLD)
                    ' Only after this commit does DoSyncData go on to posting, which opens a
                    ' connection of its own.
                    myTransaction.Commit()
                End Using
            End Using

            myResult = True

        Catch ex As Exception
            ' The message is passed up. DoSyncData throws it, which ends the run and leaves the
            ' file in ImportPath.
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' Runs pfPostSupCreditNoteEInvoice for one saved document. It receives only the document ID,
    ''' so it is called after DoSaveToDatabase has written the rows.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcSupCreditNoteM As AcSupCreditNoteM, ByRef paramError As String) As Boolean
        ' Stays False unless the procedure call returned without an exception.
        Dim myResult As Boolean = False

        Try

            'Prepare command
            Using myConnection As New SqlConnection(myDBConnection.DBConnectionString)

                ' Opened explicitly, because ExecuteNonQuery, unlike a data adapter's Fill, needs
                ' an open connection.
                myConnection.Open()

                ' The procedure receives only the ID. This call runs after DoSaveToDatabase has
                ' committed, on a separate connection.
                Dim myCommand As New SqlCommand("EXEC pfPostSupCreditNoteEInvoice @AcSupCreditNoteMID", myConnection)
                myCommand.CommandType = CommandType.Text
                ' 600 seconds, compared with the 30-second default for SqlCommand.
                myCommand.CommandTimeout = 10 * 60 'set to 10 minutes

                ' AddWithValue infers the SQL type from the value, which is a string here.
                myCommand.Parameters.AddWithValue("AcSupCreditNoteMID", paramMyAcSupCreditNoteM.AcSupCreditNoteMID)

                ' Runs with no transaction from this method. An exception raised by the procedure
                ' is caught below and turned into False, and DoSyncData then throws its message.
                myCommand.ExecuteNonQuery()

                ' The Using block would also close the connection. This explicit Close is reached
                ' only when the call succeeded.
                myConnection.Close()

            End Using

            myResult = True

        Catch ex As Exception
            paramError = ex.Message
            myResult = False

        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' Every column later read by name, in the header and item field lists and in the save, must be
    ''' listed here. A name added to those lists but not here makes ToTable or the row access throw
    ''' and abort the run, instead of the file going to Error with a list of missing columns.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        ' Appends 30 names. Sheet columns beyond these are never read by the import.
        With FExpectedColumnList
            ' The ID and the date drive the grouping in DoSyncData. The currency columns and the
            ' match number are read from the header row in DoCalculate.
            .Add("AcSupCreditNoteMID")
            .Add("DocumentDate")
            .Add("CurrencyCode")
            .Add("CurrencyRate")
            ' Item columns, read once per sheet line in DoCalculate.
            .Add("ItemRemark1")
            .Add("ItemUnitPrice")
            .Add("ItemQuantity")
            .Add("ItemGrossTotal")
            .Add("ItemDiscountAmount")
            .Add("TaxType")
            .Add("ItemTaxAmount")
            .Add("ItemTotalPrice")
            .Add("MatchDocumentNo")
            .Add("AcEInvoiceItemClassificationID")
            .Add("AcEInvoiceItemTaxTypeID")
            ' The supplier e-invoice columns, which DoSaveToDatabase reads from the first header
            ' row of each document.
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
            ' Copied to each line's ItemRemark3 unchanged.
            .Add("ItemRemark3")
        End With
    End Sub

    ''' <summary>
    ''' Returns True only when every expected column is present in the first table. An exception,
    ''' for example when the dataset has no table, also returns False, but nothing is added to the
    ''' list. The error log then shows the header line with no column names under it.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim myResult As Boolean = False

        Try
            ' Counts the missing names. It always equals the number of names added to
            ' paramColumnsNotFound during this call.
            Dim myTotalColumnsNotFound As Integer = 0

            ' Every expected name is tested, so all missing columns are reported together rather
            ' than only the first.
            For Each expectedColumnName In FExpectedColumnList
                ' Only the header names are checked. A column that is present but entirely empty
                ' still passes.
                If dsExcelImported.Tables(0).Columns.IndexOf(expectedColumnName) < 0 Then
                    myTotalColumnsNotFound += 1
                    ' Appended to the caller's list in FExpectedColumnList order, which is the
                    ' order the error report prints them in.
                    paramColumnsNotFound.Add(expectedColumnName)
                End If
            Next

            If myTotalColumnsNotFound = 0 Then
                myResult = True
            Else
                myResult = False
            End If

        Catch ex As Exception
            myResult = False
        End Try

        Return myResult
    End Function

End Class
