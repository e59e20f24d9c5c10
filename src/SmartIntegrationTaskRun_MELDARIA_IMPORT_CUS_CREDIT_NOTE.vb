Imports System.Data.SqlClient
Imports System.Text
Imports DevExpress.XtraEditors
Imports ValbeRo.EldeNix.DynaMod.Models
Imports CsvHelper

''' <summary>
''' Imports customer credit notes from spreadsheet files and turns each document number in them into
''' a saved and posted AcCusCreditNoteM with its AcCusCreditNoteD lines. DoSyncData walks the files
''' and checks their columns with IsValidExcelColumns against the list that
''' DoInit_ExpectedColumnList builds. It then hands each new document to DoCalculate,
''' DoSaveToDatabase and DoPostingTransaction, in that order. DoCalculate reports back through the
''' isHasError and ErrorMsg fields as well as its return value. isMoveToError carries a file's
''' outcome from its documents to the folder move at the end of the file.
''' </summary>
Public Class SmartIntegrationTaskRun_MELDARIA_IMPORT_CUS_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Created again at the start of each run. It is shared by the company setting, the customer
    ''' record and the tax lookups in DoCalculate. It is not opened here: SqlDataAdapter.Fill opens
    ''' a closed connection for the call and closes it afterwards.
    ''' </summary>
    Dim myConnection As New SqlClient.SqlConnection

    ''' <summary>
    ''' Holds the names of the columns every imported sheet must have. DoSyncData fills it through
    ''' DoInit_ExpectedColumnList before its first file, and IsValidExcelColumns only reads it. The
    ''' list must therefore be built before any column check runs.
    ''' </summary>
    Private FExpectedColumnList As List(Of String) = New List(Of String)
    ''' <summary>
    ''' isHasError and ErrorMsg are how DoCalculate reports a failed data check to DoSyncData. In
    ''' that case DoCalculate returns False without filling paramError.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' Holds one message at a time. DoCalculate stops at its first failed check, so each failing
    ''' document leaves exactly one message here. DoSyncData writes that message to the log and to
    ''' SyncErrorLog with the document number in front, then clears it before the next document.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Set when any document in the current file fails a data check. It decides whether the file
    ''' goes to Error and is cleared after the move.
    ''' </summary>
    Private isMoveToError As Boolean = False
    ''' <summary>
    ''' Adds nothing of its own and passes the trigger method straight to the base class.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()
        ' The task ID is assigned after the base constructor has returned, so it holds this
        ' import's enum value for the rest of the object's life.
        AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.MELDARIA_IMPORT_CUS_CREDIT_NOTE
    End Sub

    ''' <summary>
    ''' Main run. Each matching file is read and its columns checked. Each document number in it is
    ''' then built, saved and posted. A failed data check sends the file to Error but lets the other
    ''' documents in it continue. A thrown exception ends the whole run through the outer Catch.
    ''' </summary>
    Protected Overloads Overrides Sub DoSyncData()
        ' The base routine runs first, before this class clears its fields, builds the column list
        ' or creates its connection. None of this run's own setup is in place while it runs.
        MyBase.DoSyncData()

        ' These fields outlive a run, so they are cleared before the first file.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        Dim vLogDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Goes up by one for each file the loop starts, so after the loop it equals the number of
        ' files begun, the same count that iSuccessCount reaches.
        Dim vRecLimit As Integer = 0

        Dim vFirstSupplierID As String = String.Empty

        ' Must come before the file loop because IsValidExcelColumns reads the list it builds. It
        ' clears the list first, so a second run on the same object does not add every name twice.
        DoInit_ExpectedColumnList()

        ' A fresh connection object for this run, built from the same connection string that
        ' DoSaveToDatabase and DoPostingTransaction use for their own connections. It must exist
        ' before the next line, which passes it to SmartCompanySystemSetting.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        ' Built once per run and passed to DoCalculate for every document, so company settings
        ' read at this point apply to every file in the run.
        Dim vCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' DoCalculate reads only EInvoiceVersion from this client, so every document in the run
        ' gets the same version value.
        Dim vEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' vCompanySetting and vEInvoiceApiClient are built before this Try. An exception while
        ' constructing them is not caught here and leaves DoSyncData without this method setting
        ' any status or progress text.
        Try
            ' Run-wide and never cleared inside the loop. One problem file makes the run end as
            ' Failed, even when every later file imports without trouble.
            Dim IsAborted As Boolean = False
            Dim myIntegration As New SmartIntegrationManager(myDBConnection.DBConnectionString)
            Dim iSuccessCount As Integer = 0
            Dim iTotalCount As Integer = 0
            ' ImportPath and FileFormatFileName come from the base class. The file name is used as
            ' a search pattern, so it may hold the usual * and ? wildcards to select several files
            ' at once.
            Dim vImportSourcePath As String = Me.ImportPath
            Dim vFileFormatFileName As String = Me.FileFormatFileName
            ' Error and Processed are subfolders of the import folder itself.
            Dim vErrorPath As String = IO.Path.Combine(vImportSourcePath, "Error")
            Dim vProcessedPath As String = IO.Path.Combine(vImportSourcePath, "Processed")
            ' TopDirectoryOnly keeps files already moved into the Error or Processed subfolders
            ' from being picked up again.
            Dim vSourceFiles() As String = IO.Directory.GetFiles(vImportSourcePath, vFileFormatFileName, SearchOption.TopDirectoryOnly)
            ' Sorting fixes the processing order by file name, and the progress counter follows
            ' the same order.
            Array.Sort(vSourceFiles)
            ' With no matching files the loop below does not run. IsAborted stays False, and the
            ' run ends with "Process completed." and status Success.
            iTotalCount = vSourceFiles.Length

            ' The bar counts files, not documents. Its position goes up by one as each file
            ' starts, so it shows the last file as done while that file is still being read.
            pbarMaster.Properties.Maximum = iTotalCount
            pbarMaster.Position = 0
            For Each itm As String In vSourceFiles
                ' Set per file, but it does not decide the result. After the loop, IsAborted alone
                ' chooses between Success and Failed and overwrites whatever this holds.
                SyncStatus = SyncStatusEnum.Success
                ' Declared inside the loop, so each file starts with it False. Only the
                ' duplicate-header case sets it, and only the move to Processed reads it.
                Dim IsFileAborted As Boolean = False
                ' Counts files started, not files that succeeded. It is the 1-based position shown
                ' in the progress text.
                iSuccessCount += 1
                vRecLimit = vRecLimit + 1

                ' Show which file is being processed
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", itm, iSuccessCount.ToString("n0"), iTotalCount.ToString("n0"))
                ' The label text is copied to the log, so the log keeps one "Processing file" line
                ' per file and shows the 1-based file position next to the total.
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' DoEvents lets the form repaint and the log update during the long synchronous
                ' run. The other DoEvents calls serve the same purpose.
                Application.DoEvents()

                ' A per-file buffer used only for the missing-column message. A new one is created
                ' for each file, so it never carries text from the previous file into the
                ' on-screen log.
                Dim SyncErrorLogFile As New StringBuilder()
                ' A new importer for every file, so the data set read below belongs to this file
                ' alone.
                Dim excelImporter As New SmartExcelLib

                ' Import the file 
                excelImporter.DoImportFile(itm, True)     ' One Time Run

                ' Only Tables(0) of this data set is used from here on. The column check, the
                ' document list and both filtered views all read the first table, so any further
                ' tables in the data set are ignored.
                Dim chk_resultset As DataSet = excelImporter.DatasetForProcessing
                ' Filled ByRef by IsValidExcelColumns with each expected name the first table
                ' lacks, in the order in which the names were added to FExpectedColumnList.
                Dim columnNotFound As New List(Of String)

                ' Passing this check also guarantees that both ToTable calls further down find
                ' every column they ask for. Each header and detail column they list is in the
                ' expected list, so a file that gets past here cannot fail on a missing column
                ' later.
                If Not IsValidExcelColumns(chk_resultset, columnNotFound) Then ' Missing Column?
                    SyncErrorLogFile.AppendLine()
                    ' The message goes both to this file's own builder, which feeds the on-screen
                    ' log, and to the run-wide SyncErrorLog.
                    SyncErrorLogFile.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", itm, vbCrLf))

                    ' SyncErrorLog is run-wide and is not cleared in this method. It collects
                    ' every file's problems in the order the files are processed, after any text
                    ' the base class put there.
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", itm, vbCrLf))

                    ' Each missing name gets its own line in both logs. A file lacking TaxType and
                    ' ItemRemark3, for example, shows the heading followed by those two names, in
                    ' that order.
                    For Each col As String In columnNotFound
                        SyncErrorLogFile.AppendLine(String.Format("{0}", col))
                        SyncErrorLog.AppendLine(String.Format("{0}", col))
                    Next

                    ' Log to UI
                    Me.DoAddLog(SyncErrorLogFile.ToString)

                    ' Move file to Error folder
                    If Not IO.Directory.Exists(vErrorPath) Then
                        IO.Directory.CreateDirectory(vErrorPath)
                    End If

                    Try
                        ' Copy with overwrite followed by Delete replaces a same-named file
                        ' already in Error, where File.Move would throw. If Delete fails, the file
                        ' also stays in the import folder, and the failure is only logged.
                        IO.File.Copy(itm, IO.Path.Combine(vErrorPath, IO.Path.GetFileName(itm)), True)
                        IO.File.Delete(itm)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", vErrorPath, ex.Message))
                    End Try

                    ' Continue For skips both the document loop and the move at the end of the
                    ' file loop. That matters because the file has already been moved to Error
                    ' here and must not be moved again.
                    IsAborted = True
                    Continue For
                End If

                ' Rows are copied into a list so LINQ can read them as DataRow.
                Dim rowList = chk_resultset.Tables(0).Rows.Cast(Of Object)().
                                                Select(Function(row) CType(row, DataRow)).
                                                ToList()

                ' One entry per distinct document number. "AcCusCreditnoteMID" and
                ' "AcCusCreditNoteMID" name the same column, because DataTable column lookup
                ' ignores case when no two columns differ only by case.
                Dim docNoList = rowList.Select(Function(row) row.Field(Of String)("AcCusCreditnoteMID")).
                                        Distinct.
                                        ToList

                ' Counts documents started in this file and restarts with each file. For a file
                ' with three document numbers, the progress text reads "[1/3 documents]" through
                ' "[3/3 documents]".
                Dim docNo_Cnt As Integer = 0
                ' Field(Of String) needs the document-number cells to be strings or empty. A blank
                ' cell yields Nothing, which Distinct treats as one more value. A cell held as a
                ' non-string type makes the cast throw InvalidCastException, and the outer Catch
                ' then ends the run.
                Dim docNoTotalCnt As Integer = docNoList.Count
                ' Each document number is handled on its own. A duplicate, an existing document or
                ' a failed data check affects only that number, and the next number in the file is
                ' still tried. Only a thrown exception stops the remaining numbers, and the
                ' remaining files with them.
                For Each itmDocNo In docNoList
                    docNo_Cnt += 1
                    ' Show which document is being processed
                    lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", itmDocNo, docNo_Cnt.ToString("n0"), docNoTotalCnt.ToString("n0"))
                    ' Each document's progress line goes to the log as well as the label. The log
                    ' therefore shows which document was current when a later error was written.
                    DoAddLog(lblProgress.Text)
                    '--Check in system
                    Application.DoEvents()

                    'check existing
                    If Not SmartIntegrationLib.IsExists_AcCusCreditNoteMID(itmDocNo, myDBConnection) Then

                        'new document
                        DoAddLog($"Creating New Document: {itmDocNo}")
                        Application.DoEvents()

                        '--Header
                        Dim dvImport As DataView = New DataView(chk_resultset.Tables(0))

                        ' One filter is built and reused for the header view and the detail view,
                        ' so both see exactly the rows of the current document.
                        Dim s1 As SymeTra = New SymeTra("[AcCusCreditnoteMID] = @DocumentNumber#s")
                        s1.SetParameter("DocumentNumber", itmDocNo, True)

                        dvImport.RowFilter = s1.GenerateScript(False)

                        '--Header
                        Dim expHeaderCols() As String = {
                                        "AcCusCreditNoteMID",
                                        "DocumentDate",
                                        "TaxType",
                                        "AcEInvoiceItemClassificationID",
                                        "AcEInvoiceItemTaxTypeID",
                                        "EInvoiceRegName_Buyer",
                                        "EInvoiceRegTIN_Buyer",
                                        "EInvoiceRegNumber_Buyer",
                                        "EInvoiceBuyerRegType",
                                        "EInvoiceRegSSTNumber_Buyer",
                                        "EInvoiceRegEmail_Buyer",
                                        "EInvoiceAddressLine0_Buyer",
                                        "EInvoiceAddressLine1_Buyer",
                                        "EInvoiceAddressLine2_Buyer",
                                        "EInvoiceAddressPostalZone_Buyer",
                                        "EInvoiceAddressCityName_Buyer",
                                        "AcEInvoiceAddressStateID_Buyer",
                                        "AcEInvoiceAddressCountryID_Buyer",
                                        "EInvoiceRegContactNumber_Buyer",
                                        "DocumentRemark",
                                        "RefDocumentNo"
                                        }
                        ' ToTable keeps one row per sheet line. The grouping below reduces them to
                        ' header rows.
                        Dim expHeaderTbl As DataTable = dvImport.ToTable(False, expHeaderCols)

                        ' Rows are grouped by number and date, and the first row of each group
                        ' is kept. Lines of one document that differ in DocumentDate produce more
                        ' than one header row, which is treated as a duplicate below. So every
                        ' line of a document needs the same date. TaxType, buyer and remark
                        ' columns are not in the key, so for them the first line's values win.
                        expHeaderTbl = expHeaderTbl.AsEnumerable().
                                                GroupBy(Function(row) New With {
                                                   Key .AcCusCreditNoteMID = row("AcCusCreditNoteMID"),
                                                   Key .DocumentDate = row("DocumentDate")
                                                }).
                                                Select(Function(grp) grp.First).
                                                CopyToDataTable

                        ' The log calls this a duplicate, but the view holds the lines of a single
                        ' document number. More than one group can only come from lines that
                        ' disagree on DocumentDate, so the date cells of that document are the
                        ' place to look.
                        If expHeaderTbl.Rows.Count > 1 Then
                            'skip if duplicated found

                            DoAddLog("----------------------------------------------------------------------------------------------------")
                            DoAddLog($"Record skipped due to Duplicate AcCusCreditnoteMID within the Excel: {itmDocNo}")
                            DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                            Application.DoEvents()

                            ' IsAborted is declared outside the file loop and makes the run end
                            ' as Failed. IsFileAborted leaves this file in the import folder after
                            ' its copy to Processed. This document is not saved. The file itself
                            ' still goes to Processed unless another document in it set
                            ' isMoveToError.
                            IsAborted = True
                            IsFileAborted = True

                        Else

                            'header level data validation/ setting
                            Dim sDocDateStr As String, sCustCode As String, sSalesmanCode As String, sRefNo As String
                            Dim sDocDesc As String
                            Dim sDocRefNo As String

                            ' Exactly one header row reaches this loop, because larger counts were
                            ' rejected above.
                            For Each expDocRow As DataRow In expHeaderTbl.Rows
                                ' The date is logged as raw cell text and not parsed here. A date
                                ' that DoCalculate will reject still appears in the log before the
                                ' failure message.
                                sDocDateStr = expDocRow("DocumentDate").ToString
                                ' Customer, salesman and term are the same fixed values
                                ' DoCalculate uses. These lines only feed the log.
                                sCustCode = "CASH"
                                sSalesmanCode = "NA"
                                sRefNo = "CASH"
                                ' RefDocumentNo and DocumentRemark come from the first sheet line
                                ' of the document, because the grouping above kept only that
                                ' line's values.
                                sDocRefNo = expDocRow("RefDocumentNo").ToString
                                sDocDesc = expDocRow("DocumentRemark").ToString
                                ' Never assigned after this, so the "Original" line in the log
                                ' always shows an empty value.
                                Dim sOrigDocID As String = String.Empty

                                DoAddLog($"Document Date: {sDocDateStr}")
                                DoAddLog($"Customer ID : {sCustCode}")
                                DoAddLog($"Salesman ID : {sSalesmanCode}")
                                DoAddLog($"AcTerm ID : {sRefNo}")
                                DoAddLog($"Document Reference : {sDocRefNo}")
                                DoAddLog($"Document Remark : {sDocDesc}")
                                DoAddLog($"AcCusCreditnoteMID Original : {sOrigDocID}")
                                Application.DoEvents()
                                '-----

                                '--Detail
                                Dim dvImportDtl As DataView = New DataView(chk_resultset.Tables(0))
                                ' Same filter as the header view, so the detail lines belong to
                                ' the same document.
                                dvImportDtl.RowFilter = s1.GenerateScript(False)

                                '--Detail
                                Dim expDtlCols() As String = {
                                                "ItemRemark1",
                                                "ItemQuantity",
                                                "ItemUnitPrice",
                                                "ItemDiscountAmount",
                                                "TaxType",
                                                "ItemTaxAmount",
                                                "AcEInvoiceItemClassificationID",
                                                "MatchDocumentNo",
                                                "AcEInvoiceItemTaxTypeID",
                                                "ItemGrossTotal",
                                                "ItemTotalPrice",
                                                "ItemRemark3"
                                                }

                                ' Sheet row order is kept. DoCalculate numbers the lines in this
                                ' order.
                                Dim expDtlTbl As DataTable = dvImportDtl.ToTable(False, expDtlCols)

                                ' Counts lines for the log only. DoCalculate numbers the stored
                                ' lines with its own counter, which also starts at 1 and follows
                                ' the same sheet order.
                                Dim itmNo = 0
                                ' This loop only logs. DoCalculate parses the same cells again,
                                ' and its values are the ones stored.
                                For Each dtlRow As DataRow In expDtlTbl.Rows
                                    itmNo += 1

                                    ' Stock and UOM are not read from the sheet. DoCalculate also
                                    ' stores AcStockID and AcStockUOMID empty, so the imported
                                    ' credit note lines carry no stock item.
                                    Dim sStockCode As String = String.Empty
                                    Dim sUOMCode As String = String.Empty
                                    Dim sDescription As String = dtlRow("ItemRemark1").ToString
                                    Dim pQuantity As Decimal = 0
                                    Dim pUnitPrice As Decimal = 0
                                    Dim pDiscount As Decimal = 0
                                    Dim sTaxCode As String = dtlRow("TaxType").ToString
                                    Dim pTaxAmount As Decimal = 0
                                    Dim sClassificationCode As String = dtlRow("AcEInvoiceItemClassificationID").ToString
                                    Dim sItemRemark3 As String = dtlRow("ItemRemark3").ToString

                                    ' A blank cell converts to an empty string and leaves the
                                    ' value at 0. A non-numeric cell makes Convert.ToDecimal
                                    ' throw; its message is logged, and DoCalculate fails the
                                    ' document on it. Strings are parsed with the machine's
                                    ' current culture, so decimal separators follow its settings.
                                    Try
                                    ' All four conversions share one Try. If ItemTaxAmount fails
                                    ' to convert, quantity, price and discount are logged as 0,
                                    ' even when their own cells are valid. The values here are for
                                    ' display only.
                                    If Not String.IsNullOrEmpty(dtlRow("ItemTaxAmount").ToString) Then pTaxAmount = Convert.ToDecimal(dtlRow("ItemTaxAmount"))
                                    If Not String.IsNullOrEmpty(dtlRow("ItemQuantity").ToString) Then pQuantity = Convert.ToDecimal(dtlRow("ItemQuantity"))
                                    If Not String.IsNullOrEmpty(dtlRow("ItemUnitPrice").ToString) Then pUnitPrice = Convert.ToDecimal(dtlRow("ItemUnitPrice"))
                                    If Not String.IsNullOrEmpty(dtlRow("ItemDiscountAmount").ToString) Then pDiscount = Convert.ToDecimal(dtlRow("ItemDiscountAmount"))
                                    Catch exLog As Exception
                                        ' Only the exception message is logged. The loop then logs
                                        ' the line with whatever values were converted before the
                                        ' failure.
                                        DoAddLog(exLog.Message)
                                    End Try

                                    ' The item number restarts at 1 for each document, because
                                    ' itmNo is declared inside the header-row loop.
                                    DoAddLog($"   Item No: {itmNo.ToString()}")
                                    DoAddLog($"   Stock ID: {sStockCode}")
                                    DoAddLog($"   UOM ID: {sUOMCode}")
                                    DoAddLog($"   Item Remark 1 : {sDescription}")
                                    DoAddLog($"   Item Remark 3 : {sItemRemark3}")
                                    ' N0 shows the quantity with no decimal places, so a
                                    ' fractional quantity appears rounded in the log. DoCalculate
                                    ' keeps the full value for its checks and for the stored line.
                                    DoAddLog($"   Quantity : {pQuantity.ToString("N0")}")
                                    DoAddLog($"   Unit Price : {pUnitPrice.ToString("N2")}")
                                    DoAddLog($"   Discount : {pDiscount.ToString("N2")}")
                                    DoAddLog($"   Tax : {sTaxCode}")
                                    ' This is the sheet's own tax value. The tax rate it must
                                    ' agree with is looked up only later, in DoCalculate, so a
                                    ' wrong tax amount looks normal here.
                                    DoAddLog($"   TaxAmt : {pTaxAmount.ToString("N2")}")
                                    DoAddLog($"   Classification : {sClassificationCode}")
                                    Application.DoEvents()

                                Next
                                '-----

                                Dim iNewAcCusCreditNoteM As New AcCusCreditNoteM

                                ' The empty list is replaced by DoCalculate's list only on
                                ' success. After a failed data check the caller leaves this
                                ' document without saving, so these empty objects are never
                                ' written.
                                Dim iNewAcCusCreditNoteD As New List(Of AcCusCreditNoteD)

                                ' isSuccess and the outputs above are declared inside the
                                ' header-row loop, so each document starts from False and from
                                ' new, empty objects.
                                Dim isSuccess As Boolean = False

                                Dim isSaveSuccess As Boolean = False
                                ' Receives DoCalculate's exception message. It is read only on the
                                ' path where isHasError is False; for a failed data check the text
                                ' in ErrorMsg is used instead.
                                Dim sErrMsg As String = String.Empty

                                ' The outputs are filled ByRef only when DoCalculate completes.
                                ' After a failed data check they keep the empty objects created
                                ' above.
                                isSuccess = DoCalculate(expHeaderTbl, expDtlTbl, iNewAcCusCreditNoteM, iNewAcCusCreditNoteD, vCompanySetting, vEInvoiceApiClient, sErrMsg)

                                ' isHasError must be tested before isSuccess. A failed data check
                                ' also returns False, but its message is in ErrorMsg, not sErrMsg.
                                ' Testing it first sends the file to Error and moves on to the
                                ' next document instead of throwing.
                                If isHasError Then
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    DoAddLog(ErrorMsg)
                                    ' The entry in the run-wide log starts with the document
                                    ' number, because ErrorMsg itself does not name the document.
                                    SyncErrorLog.AppendLine($"{itmDocNo}: {ErrorMsg}")
                                    ' The run is marked Failed even though the other documents of
                                    ' this file may still be saved and posted in the iterations
                                    ' that follow.
                                    IsAborted = True
                                    DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)

                                    ' These are class fields, so they are reset here before the
                                    ' next document is built. isMoveToError stays set until the
                                    ' file is moved.
                                    isHasError = False
                                    ErrorMsg = ""
                                    isMoveToError = True

                                    ' Leaves only the header-row loop. The outer loop continues
                                    ' with the next document number in the same file.
                                    Exit For
                                Else

                                    ' False here means DoCalculate caught an exception other than
                                    ' an unparsable DocumentDate or a non-numeric amount (those
                                    ' took the isHasError path), for example a failed query. The
                                    ' throw ends the whole run through the outer Catch, and the
                                    ' current file stays in the import folder.
                                    If Not isSuccess Then
                                        Throw New Exception(sErrMsg)
                                    End If

                                    'insert 
                                    lblProgress.Text = $"Saving document: {itmDocNo}..."
                                    ' The save step gets its own progress line, so a failure
                                    ' during the insert is logged right after "Saving document".
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    ' Calculate, save and post each have their own message
                                    ' variable. Whichever step fails, its message becomes the text
                                    ' of the exception that the outer Catch writes to
                                    ' SyncErrorLog.
                                    Dim sSaveErrMsg As String = String.Empty
                                    ' Saving and posting use separate connections with no shared
                                    ' transaction. A posting failure therefore leaves the saved
                                    ' credit note in the database without posting.
                                    isSaveSuccess = DoSaveToDatabase(iNewAcCusCreditNoteM, iNewAcCusCreditNoteD, sSaveErrMsg, expHeaderTbl)
                                    ' A failed save throws before posting is tried.
                                    ' DoPostingTransaction therefore only runs for a credit note
                                    ' whose insert committed.
                                    If Not isSaveSuccess Then
                                        Throw New Exception(sSaveErrMsg)
                                    End If

                                    'posting
                                    lblProgress.Text = $"Posting document: {itmDocNo}..."
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    Dim sPostErrMsg As String = String.Empty
                                    ' DoPostingTransaction gets the whole built header, but only
                                    ' its AcCusCreditNoteMID reaches the database, as the single
                                    ' parameter of the stored procedure.
                                    Dim isPostSuccess As Boolean = DoPostingTransaction(iNewAcCusCreditNoteM, sPostErrMsg)
                                    If Not isPostSuccess Then
                                        ' The posting error text becomes the exception message,
                                        ' and the outer Catch writes it to SyncErrorLog without
                                        ' the document number. The last "Posting document" line in
                                        ' the log names the document.
                                        Throw New Exception(sPostErrMsg)
                                    End If

                                End If

                            Next

                        End If

                    Else
                        ' An existing document is skipped without setting IsAborted or
                        ' isMoveToError. A file whose documents were all imported before still
                        ' goes to Processed, and the run can end as Success.
                        DoAddLog($"Record skipped due to Document already exists: {itmDocNo}")
                        Application.DoEvents()
                    End If

                Next


                ' A file goes to Error if any of its documents failed a data check, even when
                ' other documents in it were saved and posted.
                If isMoveToError Then
                    ' Move file to Error folder
                    If Not IO.Directory.Exists(vErrorPath) Then
                        IO.Directory.CreateDirectory(vErrorPath)
                    End If

                    ' Same copy-then-delete move as for a file with missing columns.
                    Try
                        IO.File.Copy(itm, IO.Path.Combine(vErrorPath, IO.Path.GetFileName(itm)), True)
                        IO.File.Delete(itm)

                    Catch ex As Exception
                        ' A failed move leaves the file in the import folder, where the next run
                        ' picks it up again. The documents saved this time are then skipped as
                        ' existing, and unless the file has been corrected, the failing ones fail
                        ' again.
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", vErrorPath, ex.Message))
                    End Try

                    ' Cleared so the next file starts clean. isHasError and ErrorMsg were already
                    ' cleared when the failure was logged.
                    isMoveToError = False
                Else
                    ' Move file to Processed folder
                    If Not IO.Directory.Exists(vProcessedPath) Then
                        IO.Directory.CreateDirectory(vProcessedPath)
                    End If

                    ' The file is copied to Processed, and the source is deleted only when no
                    ' document of this file was skipped as a duplicate.
                    Try
                        IO.File.Copy(itm, IO.Path.Combine(vProcessedPath, IO.Path.GetFileName(itm)), True)
                        ' With IsFileAborted set, the file stays in the import folder after its
                        ' copy. On the next run, documents saved now are skipped as existing, and
                        ' the document whose lines disagree on DocumentDate is skipped again. The
                        ' file keeps coming back, and the run keeps ending as Failed, until it is
                        ' changed or removed.
                        If Not IsFileAborted Then IO.File.Delete(itm)
                    Catch ex As Exception
                        ' Unlike a failed move to Error, a failed move to Processed is also shown
                        ' in the on-screen log and marks the run as failed.
                        DoAddLog(ex.Message)
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", vProcessedPath, ex.Message))
                        ' This Failed is set again after the loop anyway, because IsAborted is now
                        ' True.
                        SyncStatus = SyncStatusEnum.Failed
                        IsAborted = True
                        Application.DoEvents()
                    End Try
                End If

            Next

            ' A file without its columns, a duplicate document number, a failed data check (its
            ' file is sent to Error) or a failed move to Processed sets IsAborted.
            If Not IsAborted Then
                ' Reached only when no file set IsAborted. Documents skipped because they already
                ' exist do not count against success.
                lblProgress.Text = "Process completed."
                Application.DoEvents()

                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."

                ' Failed here can hide partial success. Documents from other files, and even other
                ' documents of a failing file, may already be saved and posted.
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Any exception that reaches here stops the run. The current file is not moved, and
            ' the files after it are not read.
            lblProgress.Text = "Process completed with errors."
            ' Work done before the exception stays. Earlier files keep their moves, and any
            ' document already saved or posted stays in the database.
            SyncStatus = SyncStatusEnum.Failed

            ' Only the exception text is written, without the file or document name. The last
            ' "Processing" lines in the on-screen log show which one it was.
            Me.SyncErrorLog.AppendLine(ex.Message)

            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Builds one AcCusCreditNoteM and its AcCusCreditNoteD lines from the grouped header row and
    ''' the document's sheet lines, checking each line's totals and tax code. It writes nothing to
    ''' the database. On success it returns True and fills the ByRef outputs. On a failed data check
    ''' it sets isHasError and ErrorMsg and returns False, with paramError and the outputs
    ''' untouched. On an exception it returns False with the message in paramError.
    ''' </summary>
    Private Function DoCalculate(ByVal paramCusCreditNoteM As DataTable, ByVal paramCusCreditNoteD As DataTable,
                                 ByRef paramAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramAcCusCreditNoteD As List(Of AcCusCreditNoteD),
                                 ByVal paramCompanySetting As SmartCompanySystemSetting, ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                                 ByRef paramError As String) As Boolean

        ' Starts False and becomes True only after the header loop finishes, so every early Exit
        ' Function returns False.
        Dim isCompleteSuccess As Boolean = False
        Dim vNow As Date

        isCompleteSuccess = False

        Dim iCompanySetting As SmartCompanySystemSetting
        iCompanySetting = paramCompanySetting

        Try
            ' "SMART" fills CreateBy and EditBy on the header and on each line, so every row
            ' written by this import carries the same user value.
            Dim createBy As String = "SMART"
            ' One timestamp serves as create and edit date for the header and all its lines.
            vNow = Now


            ' The caller guarantees exactly one row here. With more rows, each would overwrite the
            ' outputs and the last would win.
            For Each rstRow As DataRow In paramCusCreditNoteM.Rows

                ' AcCompanyID comes from the base class. The header and each line carry the same
                ' value.
                Dim vAcCompanyID As String = AcCompanyID
                Dim vAcCusCreditNoteMID As String = rstRow("AcCusCreditNoteMID").ToString
                ' DocumentDate must read exactly as two-digit day, two-digit month and four-digit
                ' year, separated by slashes. A single-digit day or month, another separator, or
                ' text that includes a time throws FormatException, which fails the document.
                Dim vDocumentDate As Date = Date.ParseExact(rstRow("DocumentDate").ToString, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                ' The location comes from company settings, not from the sheet, so every document
                ' in a run gets the same location.
                Dim vAcLocationID As String = iCompanySetting.AcLocationID
                ' Every imported credit note uses the CASH customer, the NA salesman and the CASH
                ' term.
                Dim vAcCustomerID As String = "CASH"
                Dim vAcSalesmanID As String = "NA"
                Dim vAcTermID As String = "CASH"
                ' A blank cell arrives as DBNull, which ToString turns into an empty string.
                ' RefDocumentNo and DocumentRemark are therefore never Nothing when they are
                ' stored.
                Dim vRefDocumentNo As String = rstRow("RefDocumentNo").ToString
                Dim vDocumentRemark As String = rstRow("DocumentRemark").ToString

                Dim vErrorMsg As String = String.Empty

                ' The header and lines are built in locals and copied to the ByRef outputs only at
                ' the end. A failure part-way never hands the caller a half-filled document.
                Dim iAcCusCreditNoteM As New AcCusCreditNoteM
                Dim iAcCusCreditNoteD As New List(Of AcCusCreditNoteD)
                Dim iEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                ' The customer record is loaded for the fixed CASH ID. Its ship-to and buyer
                ' e-invoice fields fill the header, though several buyer fields are replaced from
                ' the sheet when saving.
                Dim iAcCustomer As New AcCustomer(vAcCustomerID, myConnection)

                iAcCusCreditNoteM.AcCusCreditNoteMID = vAcCusCreditNoteMID
                iAcCusCreditNoteM.AcCustomerID = vAcCustomerID
                iAcCusCreditNoteM.AcLocationID = vAcLocationID
                iAcCusCreditNoteM.DocumentDate = vDocumentDate
                iAcCusCreditNoteM.AcTermID = vAcTermID
                iAcCusCreditNoteM.AcSalesmanID = vAcSalesmanID
                ' These totals start at 0 and are replaced by sums after the line loop. The same
                ' holds for the local and tax-split totals set to 0 further down.
                iAcCusCreditNoteM.DocumentItemGrossTotal = 0
                iAcCusCreditNoteM.DocumentItemDiscountTotal = 0
                iAcCusCreditNoteM.DocumentItemTotalPrice = 0
                iAcCusCreditNoteM.DocumentDiscountType = String.Empty
                iAcCusCreditNoteM.DocumentDiscountAmount = 0
                iAcCusCreditNoteM.DocumentNetAmount = 0
                iAcCusCreditNoteM.DocumentCentBalance = 0
                iAcCusCreditNoteM.DocumentFinalAmount = 0
                ' The document currency is fixed at MYR with rate 1. The e-invoice currency below
                ' comes from the company settings instead.
                iAcCusCreditNoteM.AcCurrencyID = "MYR"
                iAcCusCreditNoteM.CurrencyRate = 1
                iAcCusCreditNoteM.DocumentLocalItemTotalPrice = 0
                iAcCusCreditNoteM.DocumentLocalDiscountAmount = 0
                iAcCusCreditNoteM.DocumentLocalNetAmount = 0
                iAcCusCreditNoteM.DocumentLocalCentBalance = 0
                iAcCusCreditNoteM.DocumentLocalFinalAmount = 0
                iAcCusCreditNoteM.DocumentRemark = vDocumentRemark
                iAcCusCreditNoteM.ExtraRemark1 = String.Empty
                iAcCusCreditNoteM.ExtraRemark2 = String.Empty
                iAcCusCreditNoteM.ExtraRemark3 = String.Empty
                iAcCusCreditNoteM.ExtraRemark4 = String.Empty
                iAcCusCreditNoteM.DocumentNote = String.Empty
                ' New credit notes are stored as not cancelled.
                iAcCusCreditNoteM.IsCancel = "N"
                iAcCusCreditNoteM.RefDocumentNo = vRefDocumentNo
                Dim listDocMatch As New List(Of String)
                ' Collects the trimmed, non-blank MatchDocumentNo of every line into a
                ' comma-separated DocumentYourReference. Duplicates are kept: lines "A1", blank
                ' and "A1 " give "A1,A1". With no match numbers the result is an empty string.
                For Each dtlRow As DataRow In paramCusCreditNoteD.Rows
                    Dim strDocNo = dtlRow("MatchDocumentNo").ToString.Trim
                    If Not String.IsNullOrEmpty(strDocNo) Then
                        listDocMatch.Add(strDocNo)
                    End If
                Next
                Dim vDocumentYourReference As String = String.Join(",", listDocMatch)
                iAcCusCreditNoteM.DocumentYourReference = vDocumentYourReference
                ' Ship-to remark and ship-via stay empty. The address, phone, fax, contact and
                ' attention fields below are copied from the CASH customer record.
                iAcCusCreditNoteM.ShipToRemark = String.Empty
                iAcCusCreditNoteM.ShipToShipVia = String.Empty
                iAcCusCreditNoteM.ShipToAddress1 = iAcCustomer.ShipToAddress1
                iAcCusCreditNoteM.ShipToAddress2 = iAcCustomer.ShipToAddress2
                iAcCusCreditNoteM.ShipToAddress3 = iAcCustomer.ShipToAddress3
                iAcCusCreditNoteM.ShipToAddress4 = iAcCustomer.ShipToAddress4
                iAcCusCreditNoteM.ShipToPhone1 = iAcCustomer.ShipToPhone1
                iAcCusCreditNoteM.ShipToPhone2 = iAcCustomer.ShipToPhone2
                iAcCusCreditNoteM.ShipToFax = iAcCustomer.ShipToFax
                iAcCusCreditNoteM.ShipToContact1 = iAcCustomer.ShipToContact1
                iAcCusCreditNoteM.ShipToContact2 = iAcCustomer.ShipToContact2
                iAcCusCreditNoteM.ShipToAttention = iAcCustomer.ShipToAttention
                ' Create and edit values are the same because the row is new. Stamp starts at 0.
                iAcCusCreditNoteM.CreateBy = createBy
                iAcCusCreditNoteM.CreateDate = vNow
                iAcCusCreditNoteM.EditBy = createBy
                iAcCusCreditNoteM.EditDate = vNow
                iAcCusCreditNoteM.Stamp = 0
                iAcCusCreditNoteM.AcCountryID = String.Empty
                iAcCusCreditNoteM.AcCompanyID = vAcCompanyID
                ' The GST, SVT and SLT switches on the header are all "N", while the WithGST
                ' totals set after the line loop still hold the line tax figures.
                iAcCusCreditNoteM.IsEnableGST = "N"
                iAcCusCreditNoteM.DocumentItemGrossTotalWithGST = 0
                iAcCusCreditNoteM.DocumentItemGrossTotalWithoutGST = 0
                iAcCusCreditNoteM.DocumentItemDiscountAmountWithGST = 0
                iAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST = 0
                iAcCusCreditNoteM.DocumentItemTotalPriceWithGST = 0
                iAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST = 0
                iAcCusCreditNoteM.DocumentItemGSTAmount = 0
                iAcCusCreditNoteM.DocumentItemLocalGSTAmount = 0
                iAcCusCreditNoteM.DocumentLocalItemGrossTotal = 0
                iAcCusCreditNoteM.DocumentLocalItemGrossTotalWithGST = 0
                iAcCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST = 0
                iAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST = 0
                iAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST = 0
                ' Ledger accounts, department and job all come from the company settings. None of
                ' them is read from the sheet or from the customer.
                iAcCusCreditNoteM.AccountNoTrade = iCompanySetting.AccountNoTradeDebtorControl
                iAcCusCreditNoteM.AcAccountDepartmentID = iCompanySetting.AcAccountDepartmentID
                iAcCusCreditNoteM.AcAccountJobID = iCompanySetting.AcAccountJobID
                iAcCusCreditNoteM.AccountNoDiscount = iCompanySetting.AccountNoSalesDiscount
                iAcCusCreditNoteM.AccountNoTax = iCompanySetting.AccountNoSalesTax
                ' Cent rounding is off, which matches the cent balance fields that stay 0 and the
                ' final amount that equals the net amount.
                iAcCusCreditNoteM.IsRoundCent = "N"
                iAcCusCreditNoteM.ExportDeclarationNumber = String.Empty
                iAcCusCreditNoteM.IsEnableSVT = "N"
                iAcCusCreditNoteM.IsEnableSLT = "N"
                iAcCusCreditNoteM.SSTExemptionCertNumber = String.Empty
                iAcCusCreditNoteM.AcShippingMethodID = String.Empty
                ' Whether the document takes part in e-invoicing depends on its own date, not on
                ' the run date.
                If iCompanySetting.IsEInvoiceMYSEffective(vDocumentDate) Then
                    iAcCusCreditNoteM.IsEnableEInvoiceMYS = "Y"
                Else
                    iAcCusCreditNoteM.IsEnableEInvoiceMYS = "N"
                End If
                ' A new document starts in flow "Open" with empty status IDs.
                iAcCusCreditNoteM.AcEInvoiceDocumentFlowID = "Open"
                iAcCusCreditNoteM.AcEInvoiceDocumentStatusID = String.Empty
                iAcCusCreditNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty
                ' Dates left as Nothing here are written as DBNull by DoSaveToDatabase, so these
                ' columns store NULL.
                iAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                iAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                iAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                iAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom = Nothing
                iAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo = Nothing
                iAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate = Nothing
                iAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                iAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo = Nothing
                iAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom = Nothing
                iAcCusCreditNoteM.EInvoiceEligibleCancelDateTo = Nothing
                iAcCusCreditNoteM.IsConsolidatedEInvoice = "N"
                iAcCusCreditNoteM.EInvoiceDocumentNumber_Consolidated = Nothing
                ' All supplier e-invoice details come from company settings, while the buyer
                ' details on the header start from the CASH customer record.
                iAcCusCreditNoteM.EInvoiceRegName_Supplier = iCompanySetting.EInvoiceRegName
                iAcCusCreditNoteM.EInvoiceRegName_Buyer = iAcCustomer.EInvoiceRegName
                iAcCusCreditNoteM.EInvoiceRegTIN_Supplier = iCompanySetting.EInvoiceRegTIN
                iAcCusCreditNoteM.EInvoiceRegNumber_Supplier = iCompanySetting.EInvoiceRegNumber
                iAcCusCreditNoteM.EInvoiceSupplierIsMalaysian = iCompanySetting.EInvoiceIsMalaysian
                iAcCusCreditNoteM.EInvoiceSupplierRegType = iCompanySetting.EInvoiceRegType
                iAcCusCreditNoteM.EInvoiceSupplierRegNumber_NRIC = iCompanySetting.EInvoiceRegNumber_NRIC
                iAcCusCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT = iCompanySetting.EInvoiceRegNumber_PASSPORT
                iAcCusCreditNoteM.EInvoiceSupplierRegNumber_BRN = iCompanySetting.EInvoiceRegNumber_BRN
                iAcCusCreditNoteM.EInvoiceSupplierRegNumber_ARMY = iCompanySetting.EInvoiceRegNumber_ARMY
                ' An empty supplier SST or tourism tax number is stored as "NA" instead of blank.
                ' The buyer SST number follows the same rule below.
                If Not String.IsNullOrEmpty(iCompanySetting.EInvoiceRegSSTNumber) Then
                    iAcCusCreditNoteM.EInvoiceRegSSTNumber_Supplier = iCompanySetting.EInvoiceRegSSTNumber
                Else
                    iAcCusCreditNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If
                If Not String.IsNullOrEmpty(iCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                    iAcCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = iCompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    iAcCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If
                iAcCusCreditNoteM.EInvoiceRegEmail_Supplier = iCompanySetting.EInvoiceRegEmail
                iAcCusCreditNoteM.AcEInvoiceSupplierMSICID_Supplier = iCompanySetting.AcEInvoiceSupplierMSICID
                iAcCusCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier = iCompanySetting.EInvoiceRegBusinessActivityDescription
                iAcCusCreditNoteM.EInvoiceRegTIN_Buyer = iAcCustomer.EInvoiceRegTIN
                iAcCusCreditNoteM.EInvoiceRegNumber_Buyer = iAcCustomer.EInvoiceRegNumber
                iAcCusCreditNoteM.EInvoiceBuyerIsMalaysian = iAcCustomer.EInvoiceIsMalaysian
                iAcCusCreditNoteM.EInvoiceBuyerRegType = iAcCustomer.EInvoiceRegType
                iAcCusCreditNoteM.EInvoiceBuyerRegNumber_NRIC = iAcCustomer.EInvoiceRegNumber_NRIC
                iAcCusCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT = iAcCustomer.EInvoiceRegNumber_PASSPORT
                iAcCusCreditNoteM.EInvoiceBuyerRegNumber_BRN = iAcCustomer.EInvoiceRegNumber_BRN
                iAcCusCreditNoteM.EInvoiceBuyerRegNumber_ARMY = iAcCustomer.EInvoiceRegNumber_ARMY
                If Not String.IsNullOrEmpty(iAcCustomer.EInvoiceRegSSTNumber) Then
                    iAcCusCreditNoteM.EInvoiceRegSSTNumber_Buyer = iAcCustomer.EInvoiceRegSSTNumber
                Else
                    iAcCusCreditNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If
                iAcCusCreditNoteM.EInvoiceRegEmail_Buyer = iAcCustomer.EInvoiceRegEmail
                iAcCusCreditNoteM.EInvoiceAddressLine0_Supplier = iCompanySetting.EInvoiceAddressLine0
                iAcCusCreditNoteM.EInvoiceAddressLine1_Supplier = iCompanySetting.EInvoiceAddressLine1
                iAcCusCreditNoteM.EInvoiceAddressLine2_Supplier = iCompanySetting.EInvoiceAddressLine2
                iAcCusCreditNoteM.EInvoiceAddressPostalZone_Supplier = iCompanySetting.EInvoiceAddressPostalZone
                iAcCusCreditNoteM.EInvoiceAddressCityName_Supplier = iCompanySetting.EInvoiceAddressCityName
                iAcCusCreditNoteM.AcEInvoiceAddressStateID_Supplier = iCompanySetting.AcEInvoiceAddressStateID
                iAcCusCreditNoteM.AcEInvoiceAddressCountryID_Supplier = iCompanySetting.AcEInvoiceAddressCountryID
                iAcCusCreditNoteM.EInvoiceAddressLine0_Buyer = iAcCustomer.EInvoiceAddressLine0
                iAcCusCreditNoteM.EInvoiceAddressLine1_Buyer = iAcCustomer.EInvoiceAddressLine1
                iAcCusCreditNoteM.EInvoiceAddressLine2_Buyer = iAcCustomer.EInvoiceAddressLine2
                iAcCusCreditNoteM.EInvoiceAddressPostalZone_Buyer = iAcCustomer.EInvoiceAddressPostalZone
                iAcCusCreditNoteM.EInvoiceAddressCityName_Buyer = iAcCustomer.EInvoiceAddressCityName
                iAcCusCreditNoteM.AcEInvoiceAddressStateID_Buyer = iAcCustomer.AcEInvoiceAddressStateID
                iAcCusCreditNoteM.AcEInvoiceAddressCountryID_Buyer = iAcCustomer.AcEInvoiceAddressCountryID
                iAcCusCreditNoteM.EInvoiceRegContactNumber_Supplier = iCompanySetting.EInvoiceRegContactNumber
                iAcCusCreditNoteM.EInvoiceRegContactNumber_Buyer = iAcCustomer.EInvoiceRegContactNumber
                iAcCusCreditNoteM.EInvoiceVersion = iEInvoiceApiClient.EInvoiceVersion
                iAcCusCreditNoteM.AcEInvoiceDocumentTypeID = "02"
                ' The e-invoice document number is the credit note number from the sheet.
                iAcCusCreditNoteM.EInvoiceDocumentNumber = iAcCusCreditNoteM.AcCusCreditNoteMID
                ' Left empty, like the e-invoice match fields at the end of the header, so no link
                ' to an earlier e-invoice is stored on the header.
                iAcCusCreditNoteM.EInvoiceValidationUUID_Original = String.Empty
                iAcCusCreditNoteM.EInvoiceCancelReason = String.Empty
                iAcCusCreditNoteM.EInvoiceDate = vDocumentDate
                ' The date comes from the sheet and the time of day from the clock when the
                ' document is built.
                iAcCusCreditNoteM.EInvoiceDateTime = New DateTime(vDocumentDate.Year, vDocumentDate.Month, vDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                iAcCusCreditNoteM.EInvoiceIssuerDigitalSignature = String.Empty
                iAcCusCreditNoteM.AcEInvoiceCurrencyID = iCompanySetting.AcCurrencyID
                iAcCusCreditNoteM.EInvoiceCurrencyRate = 1
                iAcCusCreditNoteM.AcEInvoiceBillingFrequencyID = String.Empty
                iAcCusCreditNoteM.EInvoiceBillingPeriodStartDate = Nothing
                iAcCusCreditNoteM.EInvoiceBillingPeriodEndDate = Nothing
                iAcCusCreditNoteM.AcEInvoiceItemTaxTypeID_Document = "06"   '  06= not applicable
                ' These e-invoice totals start as placeholders. The tax, net, discount, exclusive,
                ' inclusive and payable totals are overwritten after the lines are built, and the
                ' fee and rounding amounts stay 0.
                iAcCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                iAcCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                iAcCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing
                iAcCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                iAcCusCreditNoteM.EInvoiceTotalExcludingTax = 0
                iAcCusCreditNoteM.EInvoiceTotalIncludingTax = 0
                iAcCusCreditNoteM.EInvoiceTotalNetAmount = 0
                iAcCusCreditNoteM.EInvoiceTotalDiscountValue = 0
                iAcCusCreditNoteM.EInvoiceTotalFeeChargeAmount = 0
                iAcCusCreditNoteM.EInvoiceTotalTaxAmount = 0
                iAcCusCreditNoteM.EInvoiceTotalPayableAmount = 0
                iAcCusCreditNoteM.EInvoiceRoundingAmount = 0
                iAcCusCreditNoteM.AcEInvoicePaymentModeID = String.Empty
                iAcCusCreditNoteM.EInvoiceSupplierBankAccountNumber = String.Empty
                iAcCusCreditNoteM.EInvoicePaymentTerms = String.Empty
                iAcCusCreditNoteM.EInvoicePrePaymentAmount = 0
                iAcCusCreditNoteM.EInvoicePrePaymentDate = Nothing
                iAcCusCreditNoteM.EInvoicePrePaymentDateTime = Nothing
                iAcCusCreditNoteM.EInvoicePrePaymentReferenceNumber = Nothing
                iAcCusCreditNoteM.EInvoiceBillReferenceNumber = Nothing
                ' The shipping recipient is marked not applicable and billing the same as
                ' shipping. The recipient fields stay empty apart from the "Y" and "BRN" defaults.
                iAcCusCreditNoteM.EInvoiceIsShippingRecipientApplicable = "N"
                iAcCusCreditNoteM.EInvoiceIsBillingSameAsShipping = "Y"
                iAcCusCreditNoteM.EInvoiceShippingRecipientName = String.Empty
                iAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                iAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                iAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                iAcCusCreditNoteM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                iAcCusCreditNoteM.EInvoiceShippingRecipientAddressCityName = String.Empty
                iAcCusCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                iAcCusCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                iAcCusCreditNoteM.EInvoiceShippingRecipientTIN = String.Empty
                iAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber = String.Empty
                iAcCusCreditNoteM.EInvoiceShippingRecipientIsMalaysian = "Y"
                iAcCusCreditNoteM.EInvoiceShippingRecipientRegType = "BRN"
                iAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                iAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                iAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                iAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                iAcCusCreditNoteM.EInvoiceCustomsFormReferenceNumber = String.Empty
                iAcCusCreditNoteM.EInvoiceIncoterms = String.Empty
                iAcCusCreditNoteM.EInvoiceFreeTradeAgreement = String.Empty
                iAcCusCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                iAcCusCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                iAcCusCreditNoteM.EInvoiceAdditionalDiscountAmount = 0
                iAcCusCreditNoteM.EInvoiceAdditionalFeeAmount = 0
                iAcCusCreditNoteM.EInvoiceOtherChargesIsEnabled = "N"
                iAcCusCreditNoteM.EInvoiceOtherChargesAmount = 0
                iAcCusCreditNoteM.EInvoiceOtherChargesReason = String.Empty
                ' A new document has no submission history, so every submission, get-submission
                ' and cancel field from here on starts empty, "N", 0 or Nothing.
                iAcCusCreditNoteM.EInvoiceSubmissionUUID = String.Empty
                iAcCusCreditNoteM.EInvoiceValidationUUID = String.Empty
                iAcCusCreditNoteM.EInvoiceValidationDateTime = Nothing
                iAcCusCreditNoteM.EInvoiceValidationDate = Nothing
                iAcCusCreditNoteM.EInvoiceValidationLink = String.Empty
                iAcCusCreditNoteM.EInvoiceSubmissionDocumentUUID = String.Empty
                iAcCusCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                iAcCusCreditNoteM.EInvoiceSubmissionDocumentIsRejected = "N"
                iAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                iAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                iAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                iAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                iAcCusCreditNoteM.EInvoiceSubmissionRequestDate = Nothing
                iAcCusCreditNoteM.EInvoiceSubmissionRequestBy = String.Empty
                iAcCusCreditNoteM.EInvoiceSubmissionRequestBody = String.Empty
                iAcCusCreditNoteM.EInvoiceSubmissionResponseDate = Nothing
                iAcCusCreditNoteM.EInvoiceSubmissionResponseBy = String.Empty
                iAcCusCreditNoteM.EInvoiceSubmissionResponseBody = String.Empty
                iAcCusCreditNoteM.EInvoiceSubmissionResponseIsError = "N"
                iAcCusCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                iAcCusCreditNoteM.EInvoiceSubmissionResponseErrorCode = String.Empty
                iAcCusCreditNoteM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                iAcCusCreditNoteM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                iAcCusCreditNoteM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate = Nothing
                iAcCusCreditNoteM.EInvoiceGetSubmissionRequestBy = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionRequestBody = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate = Nothing
                iAcCusCreditNoteM.EInvoiceGetSubmissionResponseBy = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionResponseBody = Nothing
                iAcCusCreditNoteM.EInvoiceGetSubmissionResponseIsError = "N"
                iAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount = 0
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                iAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                iAcCusCreditNoteM.EInvoiceCancelRequestDate = Nothing
                iAcCusCreditNoteM.EInvoiceCancelRequestBy = String.Empty
                iAcCusCreditNoteM.EInvoiceCancelRequestBody = String.Empty
                iAcCusCreditNoteM.EInvoiceCancelResponseDate = Nothing
                iAcCusCreditNoteM.EInvoiceCancelResponseBy = String.Empty
                iAcCusCreditNoteM.EInvoiceCancelResponseBody = String.Empty
                iAcCusCreditNoteM.EInvoiceCancelResponseIsError = "N"
                iAcCusCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                iAcCusCreditNoteM.EInvoiceCancelResponseErrorCode = String.Empty
                iAcCusCreditNoteM.EInvoiceCancelResponseErrorMessage = String.Empty
                iAcCusCreditNoteM.EInvoiceCancelResponseErrorTarget = String.Empty
                iAcCusCreditNoteM.EInvoiceCancelResponseErrorDetails = String.Empty
                iAcCusCreditNoteM.EInvoiceProcessStamp = 0
                iAcCusCreditNoteM.EInvoiceProcessName = String.Empty
                iAcCusCreditNoteM.EInvoiceProcessBy = String.Empty
                iAcCusCreditNoteM.EInvoiceProcessStartDate = Nothing
                iAcCusCreditNoteM.EInvoiceProcessEndDate = Nothing
                iAcCusCreditNoteM.EInvoiceProcessLog = String.Empty
                iAcCusCreditNoteM.EInvoiceSEPSelfServiceUrl = String.Empty
                iAcCusCreditNoteM.EInvoiceMatchType = String.Empty
                iAcCusCreditNoteM.EInvoiceMatchDocumentNo = String.Empty
                iAcCusCreditNoteM.EInvoiceMatchReferenceNumber = String.Empty

                ' Counts the lines of this document only and starts at 0 on each call.
                Dim vItemNo As Integer = 0
                ' Lines are numbered from 1 in sheet order.
                For Each rstDtlRow As DataRow In paramCusCreditNoteD.Rows
                    vItemNo += 1

                    Dim vStockID As String = String.Empty
                    Dim vStockUOMID As String = String.Empty
                    Dim vItemRemark1 As String = rstDtlRow("ItemRemark1").ToString
                    Dim vItemRemark3 As String = rstDtlRow("ItemRemark3").ToString
                    Dim vItemUnitPrice As Decimal = 0
                    Dim vItemQuantity As Decimal = 0
                    Dim vTariffID As String = String.Empty
                    Dim vItemDiscountAmount As Decimal = 0
                    ' vExcludeDiscount is 0 and nothing in this loop changes it. The branch below
                    ' therefore always leaves vItemDiscountType at "N", which is the value later
                    ' stored in ItemIsGSTInclusive.
                    Dim vItemDiscountType As String = "N"
                    Dim vTaxPercent As Decimal = 0
                    Dim vExcludeDiscount As Integer = 0
                    ' Read untrimmed here and trimmed only after an AcTax row is found. A blank
                    ' TaxType therefore ends up as an empty AcTaxID on the line.
                    Dim vTaxType As String = rstDtlRow("TaxType").ToString
                    Dim vItemTaxAmount As Decimal = 0
                    ' The classification code is passed through to the line without any check
                    ' against a list of codes.
                    Dim vAcEInvoiceItemClassificationID As String = rstDtlRow("AcEInvoiceItemClassificationID").ToString
                    ' The code is left-padded to two characters, so "1" compares equal to "01"
                    ' from the tax query and "6" equal to "06". Longer values are not shortened.
                    Dim vAcEInvoiceItemTaxTypeID As String = rstDtlRow("AcEInvoiceItemTaxTypeID").ToString.PadLeft(2, "0"c)

                    ' Without a TaxType column no tax check runs and the tax percent stays 0.
                    If rstDtlRow.Table.Columns.IndexOf("TaxType") >= 0 Then
                        ' The detail table is always built with a TaxType column, so the outer
                        ' test holds for tables from DoSyncData. This test on whether the cell is
                        ' blank is the branch that decides which tax rule applies.
                        If rstDtlRow("TaxType").ToString <> String.Empty Then
                            '--Extra Checking

                            Dim TaxRateDT As New DataTable
                            ' The query returns the tax rate and maps the tax's type to "01", "02"
                            ' or "UNKNOWN", so it can be compared with the sheet's e-invoice tax
                            ' type code.
                            Dim Sl As SymeTra = New SymeTra("SELECT TaxPercent, CASE TaxType WHEN 'SLT' THEN '01' WHEN 'SVT' THEN '02' ELSE 'UNKNOWN' END AS TaxType FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                            Sl.SetParameter("AcTaxID", rstDtlRow("TaxType").ToString, True)

                            Dim sql As String = Sl.GenerateScript(False)

                            Using dad As New SqlDataAdapter(sql, myConnection)
                                dad.Fill(TaxRateDT)
                                Application.DoEvents()
                            End Using

                            ' A TaxType with no AcTax row stops the whole document. Exit Function
                            ' returns the result still set to False, and the caller learns the
                            ' reason from isHasError and ErrorMsg.
                            If TaxRateDT.Rows.Count = 0 Then
                                isHasError = True
                                ErrorMsg = "Tax Type not found in DB, Import failed."
                                Exit Function
                            Else
                                ' Surrounding spaces are removed only in this branch, so a found
                                ' tax's AcTaxID is stored without padding. The TaxPercent
                                ' assignment that follows converts the database value implicitly.
                                ' A NULL TaxPercent throws InvalidCastException there, which the
                                ' Catch treats as a failed data check.
                                vTaxType = rstDtlRow("TaxType").ToString.Trim
                                ' TaxPercent comes from AcTax as a whole percentage. A value of 6
                                ' means 6 percent and is divided by 100 in the checks below.
                                vTaxPercent = TaxRateDT.Rows(0)("TaxPercent")

                                ' For taxes the query maps to "01" or "02", the sheet's
                                ' AcEInvoiceItemTaxTypeID must be the same code. A tax mapped to
                                ' "UNKNOWN" passes with any code.
                                If (TaxRateDT.Rows(0)("TaxType") = "01" Or TaxRateDT.Rows(0)("TaxType") = "02") AndAlso TaxRateDT.Rows(0)("TaxType") <> vAcEInvoiceItemTaxTypeID Then
                                    isHasError = True
                                    ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                    Exit Function
                                End If
                            End If

                        Else
                            ' A line with a blank TaxType must carry "06", the same code the
                            ' header sets as its document-level tax type.
                            If vAcEInvoiceItemTaxTypeID <> "06" Then
                                isHasError = True
                                ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                Exit Function
                            End If
                        End If
                    End If

                    ' A blank cell leaves the value at 0.
                    If Not String.IsNullOrEmpty(rstDtlRow("ItemQuantity").ToString) Then vItemQuantity = Convert.ToDecimal(rstDtlRow("ItemQuantity"))
                    If Not String.IsNullOrEmpty(rstDtlRow("ItemUnitPrice").ToString) Then vItemUnitPrice = Convert.ToDecimal(rstDtlRow("ItemUnitPrice"))
                    ' Cells the importer holds as numbers convert directly. Text cells are parsed,
                    ' and text that is not a number throws FormatException, which the Catch turns
                    ' into a failed data check for this document.
                    If Not String.IsNullOrEmpty(rstDtlRow("ItemDiscountAmount").ToString) Then vItemDiscountAmount = Convert.ToDecimal(rstDtlRow("ItemDiscountAmount"))

                    If vExcludeDiscount = 0 Then
                        vItemDiscountType = "N"
                    Else
                        vItemDiscountType = "Y"

                    End If

                    If Not String.IsNullOrEmpty(rstDtlRow("ItemTaxAmount").ToString) Then vItemTaxAmount = Convert.ToDecimal(rstDtlRow("ItemTaxAmount"))
                    ' The three checks below run in a fixed order: gross total, line total, then
                    ' tax. The first that fails decides the message, so a line that is wrong in
                    ' all three reports only the gross total.
                    Dim vItemGrossTotal As Decimal = 0
                    ' The sheet's gross total is read only to be checked. The stored gross total
                    ' is recomputed from price and quantity.
                    If Not String.IsNullOrEmpty(rstDtlRow("ItemGrossTotal").ToString) Then vItemGrossTotal = Convert.ToDecimal(rstDtlRow("ItemGrossTotal"))
                    ' The sheet's gross total must equal unit price times quantity, rounded to
                    ' cents, within 0.01. Example: 3.333 × 3 = 9.999, which rounds to 10.00. A
                    ' sheet value of 10.00 or 9.99 passes, and 9.98 fails.
                    If Math.Abs(Math.Round(vItemUnitPrice * vItemQuantity, 2) - vItemGrossTotal) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Gross Total is incorrect. Import failed."
                        Exit Function
                    End If

                    Dim vItem_TotalPrice As Decimal = 0
                    ' The sheet's total price is also only compared. The stored totals are
                    ' computed, except that the sheet's tax amount is used as it stands.
                    If Not String.IsNullOrEmpty(rstDtlRow("ItemTotalPrice").ToString) Then vItem_TotalPrice = Convert.ToDecimal(rstDtlRow("ItemTotalPrice"))
                    ' The line total must equal gross minus discount plus tax, rounded to cents,
                    ' within 0.01. Example: 100.00 − 10.00 + 5.40 = 95.40.
                    If Math.Abs(Math.Round((vItemUnitPrice * vItemQuantity) - vItemDiscountAmount + vItemTaxAmount, 2) - vItem_TotalPrice) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If

                    ' The tax amount must match (gross − discount) × rate / 100, rounded to cents,
                    ' within 0.01. Example: (100.00 − 10.00) × 6 / 100 = 5.40. With no TaxType the
                    ' rate stays 0, so the sheet tax must be 0 within 0.01.
                    If Math.Abs(Math.Round(((vItemUnitPrice * vItemQuantity) - vItemDiscountAmount) * vTaxPercent / 100, 2) - vItemTaxAmount) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Tax Amount is incorrect. Import failed."
                        Exit Function
                    End If


                    ' A new line object for each sheet line. It is added to the list only after
                    ' every check for that line has passed.
                    Dim iNewAcCusCreditNoteD As New AcCusCreditNoteD

                    ' Each line gets a new GUID as its key.
                    iNewAcCusCreditNoteD.AcCusCreditNoteDID = Guid.NewGuid.ToString()
                    iNewAcCusCreditNoteD.AcCusCreditNoteMID = iAcCusCreditNoteM.AcCusCreditNoteMID
                    ' ItemNo and ItemDisplaySeq are the same running number, so the display order
                    ' matches the sheet order.
                    iNewAcCusCreditNoteD.ItemNo = vItemNo
                    iNewAcCusCreditNoteD.ItemDisplaySeq = vItemNo
                    iNewAcCusCreditNoteD.AcCompanyID = vAcCompanyID
                    iNewAcCusCreditNoteD.AcStockID = vStockID
                    iNewAcCusCreditNoteD.AcStockUOMID = vStockUOMID
                    iNewAcCusCreditNoteD.ItemUnitPrice = vItemUnitPrice
                    iNewAcCusCreditNoteD.ItemQuantity = vItemQuantity
                    ' Stored unrounded: 3.333 × 3 keeps 9.999.
                    iNewAcCusCreditNoteD.ItemGrossTotal = vItemUnitPrice * vItemQuantity
                    iNewAcCusCreditNoteD.ItemDiscountType = CStr(vItemDiscountAmount).ToString()
                    iNewAcCusCreditNoteD.ItemDiscountAmount = vItemDiscountAmount
                    ' Line total before tax. The tax is added only in ItemTotalPriceWithGST.
                    iNewAcCusCreditNoteD.ItemTotalPrice = iNewAcCusCreditNoteD.ItemGrossTotal - iNewAcCusCreditNoteD.ItemDiscountAmount
                    iNewAcCusCreditNoteD.ItemCurrencyRate = 1
                    ' With the rate fixed at 1, local amounts equal document amounts.
                    iNewAcCusCreditNoteD.ItemLocalGrossTotal = iNewAcCusCreditNoteD.ItemGrossTotal * iNewAcCusCreditNoteD.ItemCurrencyRate
                    iNewAcCusCreditNoteD.ItemLocalDiscountAmount = iNewAcCusCreditNoteD.ItemDiscountAmount * iNewAcCusCreditNoteD.ItemCurrencyRate
                    iNewAcCusCreditNoteD.ItemLocalTotalPrice = iNewAcCusCreditNoteD.ItemTotalPrice * iNewAcCusCreditNoteD.ItemCurrencyRate
                    iNewAcCusCreditNoteD.ItemRemark1 = vItemRemark1
                    ' ItemRemark2 is always empty, and the match fields below are blank too.
                    ' MatchDocumentNo from the sheet reaches only the header's
                    ' DocumentYourReference, never the line's own MatchDocumentNo.
                    iNewAcCusCreditNoteD.ItemRemark2 = String.Empty
                    iNewAcCusCreditNoteD.MatchIsActive = "N"
                    iNewAcCusCreditNoteD.MatchType = String.Empty
                    iNewAcCusCreditNoteD.MatchDocumentNo = String.Empty
                    iNewAcCusCreditNoteD.MatchItemNo = 0
                    iNewAcCusCreditNoteD.CreateBy = createBy
                    iNewAcCusCreditNoteD.CreateDate = vNow
                    iNewAcCusCreditNoteD.EditBy = createBy
                    iNewAcCusCreditNoteD.EditDate = vNow
                    iNewAcCusCreditNoteD.Stamp = 0
                    ' The trimmed tax code when an AcTax row was found, otherwise the cell text,
                    ' which is empty for a blank TaxType.
                    iNewAcCusCreditNoteD.AcTaxID = vTaxType
                    ' Holds the "N" from vItemDiscountType, so every imported line is stored as
                    ' tax-exclusive.
                    iNewAcCusCreditNoteD.ItemIsGSTInclusive = vItemDiscountType
                    iNewAcCusCreditNoteD.ItemIsCapitalGoods = "N"
                    ' The percentage as stored in AcTax, for example 6 for six percent, or 0 when
                    ' TaxType is blank.
                    iNewAcCusCreditNoteD.ItemGSTPercent = vTaxPercent
                    iNewAcCusCreditNoteD.ItemUnitPriceInput = iNewAcCusCreditNoteD.ItemUnitPrice
                    ' These with-tax figures apply the rate to price, gross and discount: 100.00
                    ' at 6 percent gives 106.00. The line total with tax below uses the sheet's
                    ' tax amount instead.
                    iNewAcCusCreditNoteD.ItemUnitPriceWithGST = iNewAcCusCreditNoteD.ItemUnitPrice + (iNewAcCusCreditNoteD.ItemUnitPrice * vTaxPercent / 100)
                    iNewAcCusCreditNoteD.ItemUnitPriceWithoutGST = iNewAcCusCreditNoteD.ItemUnitPrice
                    ' Example: a gross total of 100.00 and a discount of 10.00 at 6 percent give
                    ' 106.00 and 10.60. Neither result is rounded, so a rate or price with more
                    ' decimals can leave more than two places.
                    iNewAcCusCreditNoteD.ItemGrossTotalWithGST = iNewAcCusCreditNoteD.ItemGrossTotal + (iNewAcCusCreditNoteD.ItemGrossTotal * vTaxPercent / 100)
                    iNewAcCusCreditNoteD.ItemGrossTotalWithoutGST = iNewAcCusCreditNoteD.ItemGrossTotal
                    iNewAcCusCreditNoteD.ItemDiscountAmountWithGST = iNewAcCusCreditNoteD.ItemDiscountAmount + (iNewAcCusCreditNoteD.ItemDiscountAmount * vTaxPercent / 100)
                    iNewAcCusCreditNoteD.ItemDiscountAmountWithoutGST = iNewAcCusCreditNoteD.ItemDiscountAmount
                    ' Like the 0.01 check above, the gross minus discount, plus the sheet tax,
                    ' rounded to two places, must be within 0.01 of the sheet total.
                    If Math.Abs(Math.Round(iNewAcCusCreditNoteD.ItemTotalPrice + vItemTaxAmount, 2, MidpointRounding.AwayFromZero) - vItem_TotalPrice) > 0.01D Then
                        ' This can fail even after the earlier total check passed. That check
                        ' rounds to even, and this one rounds away from zero. An exact sum of
                        ' 10.125 becomes 10.12 there and 10.13 here, so a sheet total of 10.11
                        ' passes the first check and fails this one.
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    Else
                        ' The stored total with tax uses the sheet's tax amount without rounding.
                        ' The header's net amount is later the sum of these values.
                        iNewAcCusCreditNoteD.ItemTotalPriceWithGST = iNewAcCusCreditNoteD.ItemTotalPrice + vItemTaxAmount
                        iNewAcCusCreditNoteD.ItemTotalPriceWithoutGST = iNewAcCusCreditNoteD.ItemTotalPrice
                    End If

                    ' The line tax is the sheet's value, already checked against the rate. The
                    ' local tax amount equals it because the rate is 1.
                    iNewAcCusCreditNoteD.ItemGSTAmount = vItemTaxAmount
                    iNewAcCusCreditNoteD.ItemLocalGSTAmount = vItemTaxAmount * iNewAcCusCreditNoteD.ItemCurrencyRate
                    iNewAcCusCreditNoteD.ItemLocalGrossTotalWithGST = iNewAcCusCreditNoteD.ItemGrossTotalWithGST * iNewAcCusCreditNoteD.ItemCurrencyRate
                    iNewAcCusCreditNoteD.ItemLocalGrossTotalWithoutGST = iNewAcCusCreditNoteD.ItemGrossTotalWithoutGST * iNewAcCusCreditNoteD.ItemCurrencyRate
                    iNewAcCusCreditNoteD.ItemLocalDiscountAmountWithGST = iNewAcCusCreditNoteD.ItemDiscountAmountWithGST * iNewAcCusCreditNoteD.ItemCurrencyRate
                    iNewAcCusCreditNoteD.ItemLocalDiscountAmountWithoutGST = iNewAcCusCreditNoteD.ItemDiscountAmountWithoutGST * iNewAcCusCreditNoteD.ItemCurrencyRate
                    iNewAcCusCreditNoteD.ItemLocalTotalPriceWithGST = iNewAcCusCreditNoteD.ItemTotalPriceWithGST * iNewAcCusCreditNoteD.ItemCurrencyRate
                    iNewAcCusCreditNoteD.ItemLocalTotalPriceWithoutGST = iNewAcCusCreditNoteD.ItemTotalPriceWithoutGST * iNewAcCusCreditNoteD.ItemCurrencyRate
                    ' Every line posts to the same sales and tax output accounts from company
                    ' settings. The tax code does not change the account in this code.
                    iNewAcCusCreditNoteD.AccountNoItem = iCompanySetting.AccountNoSales
                    iNewAcCusCreditNoteD.AccountNoGST = iCompanySetting.AccountNoGSTOutputControl
                    iNewAcCusCreditNoteD.AcAccountDepartmentID = iCompanySetting.AcAccountDepartmentID
                    iNewAcCusCreditNoteD.AcAccountJobID = iCompanySetting.AcAccountJobID
                    iNewAcCusCreditNoteD.AcTariffID = String.Empty
                    iNewAcCusCreditNoteD.StockBarcode = String.Empty
                    iNewAcCusCreditNoteD.ItemRemark3 = vItemRemark3
                    iNewAcCusCreditNoteD.AcEInvoiceItemClassificationID = vAcEInvoiceItemClassificationID
                    ' The e-invoice description is capped at 300 characters. The full text stays
                    ' in ItemRemark1.
                    If iNewAcCusCreditNoteD.ItemRemark1.Length() <= 300 Then
                        iNewAcCusCreditNoteD.EInvoiceItemDescription = iNewAcCusCreditNoteD.ItemRemark1
                    Else
                        ' Example: a 350-character remark keeps all 350 characters in ItemRemark1
                        ' and only its first 300 in EInvoiceItemDescription.
                        iNewAcCusCreditNoteD.EInvoiceItemDescription = iNewAcCusCreditNoteD.ItemRemark1.Substring(0, 300)
                    End If
                    ' The e-invoice unit price, subtotal and total excluding tax all use the
                    ' figures without tax. Only EInvoiceItemTaxAmount carries the tax.
                    iNewAcCusCreditNoteD.EInvoiceItemUnitPrice = iNewAcCusCreditNoteD.ItemUnitPriceWithoutGST
                    iNewAcCusCreditNoteD.AcEInvoiceItemTaxTypeID = vAcEInvoiceItemTaxTypeID
                    iNewAcCusCreditNoteD.EInvoiceItemTaxRate = iNewAcCusCreditNoteD.ItemGSTPercent
                    iNewAcCusCreditNoteD.EInvoiceItemTaxAmount = iNewAcCusCreditNoteD.ItemGSTAmount
                    iNewAcCusCreditNoteD.EInvoiceItemTaxExemptionDetails = String.Empty
                    iNewAcCusCreditNoteD.EInvoiceItemAmountExemptedFromTax = 0
                    iNewAcCusCreditNoteD.EInvoiceItemSubTotal = iNewAcCusCreditNoteD.ItemGrossTotalWithoutGST
                    iNewAcCusCreditNoteD.EInvoiceItemTotalExcludingTax = iNewAcCusCreditNoteD.ItemTotalPriceWithoutGST
                    iNewAcCusCreditNoteD.EInvoiceItemQuantity = iNewAcCusCreditNoteD.ItemQuantity
                    ' AcStockUOMID is empty for imported lines, so the measurement is empty. The
                    ' five-character cap matters only when a UOM is set.
                    If iNewAcCusCreditNoteD.AcStockUOMID.Length <= 5 Then
                        iNewAcCusCreditNoteD.EInvoiceItemMeasurement = iNewAcCusCreditNoteD.AcStockUOMID
                    Else
                        iNewAcCusCreditNoteD.EInvoiceItemMeasurement = iNewAcCusCreditNoteD.AcStockUOMID.Substring(0, 5)
                    End If
                    ' No discount rate is computed. Only the discount amount reaches the e-invoice
                    ' fields, and the fee rate and fee amount stay 0.
                    iNewAcCusCreditNoteD.EInvoiceItemDiscountRate = 0
                    iNewAcCusCreditNoteD.EInvoiceItemDiscountAmount = iNewAcCusCreditNoteD.ItemDiscountAmount
                    iNewAcCusCreditNoteD.EInvoiceItemFeeChargeRate = 0
                    iNewAcCusCreditNoteD.EInvoiceItemFeeChargeAmount = 0
                    iNewAcCusCreditNoteD.EInvoiceItemProductTariffCode = String.Empty
                    iNewAcCusCreditNoteD.AcEInvoiceItemOriginCountryID = String.Empty

                    ' Reached only after all checks for the line have passed. An earlier Exit
                    ' Function leaves this list short, and the list is then dropped with the rest
                    ' of the locals.
                    iAcCusCreditNoteD.Add(iNewAcCusCreditNoteD)

                Next

                ' Header totals are sums over the lines. Example: one line of 90.00 with 5.40 tax
                ' and one of 50.00 with no tax. DocumentItemTotalPrice is 140.00,
                ' DocumentNetAmount and DocumentFinalAmount are 145.40, and DocumentItemGSTAmount
                ' is 5.40.
                iAcCusCreditNoteM.DocumentItemGrossTotal = iAcCusCreditNoteD.Sum(Function(x) x.ItemGrossTotal)
                ' The discount total is the plain sum of the sheet discounts. No document-level
                ' discount is added, so DocumentDiscountAmount below stays 0.
                iAcCusCreditNoteM.DocumentItemDiscountTotal = iAcCusCreditNoteD.Sum(Function(x) x.ItemDiscountAmount)
                iAcCusCreditNoteM.DocumentItemTotalPrice = iAcCusCreditNoteD.Sum(Function(x) x.ItemTotalPrice)
                iAcCusCreditNoteM.DocumentDiscountType = String.Empty
                iAcCusCreditNoteM.DocumentDiscountAmount = 0
                iAcCusCreditNoteM.DocumentNetAmount = iAcCusCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                iAcCusCreditNoteM.DocumentCentBalance = 0
                iAcCusCreditNoteM.DocumentFinalAmount = iAcCusCreditNoteM.DocumentNetAmount   'final amount here will be the same as net amount
                ' Local figures are sums of the line local figures, which equal the document
                ' figures because every line rate is 1.
                iAcCusCreditNoteM.DocumentLocalItemTotalPrice = iAcCusCreditNoteD.Sum(Function(x) x.ItemLocalTotalPrice)
                iAcCusCreditNoteM.DocumentLocalDiscountAmount = 0
                ' The local net and final amounts copy the document net amount directly instead of
                ' summing local line values. With a rate of 1 the two give the same number.
                iAcCusCreditNoteM.DocumentLocalNetAmount = iAcCusCreditNoteM.DocumentNetAmount
                iAcCusCreditNoteM.DocumentLocalCentBalance = 0
                iAcCusCreditNoteM.DocumentLocalFinalAmount = iAcCusCreditNoteM.DocumentNetAmount   'final amount here will be the same as net amount
                iAcCusCreditNoteM.DocumentItemGrossTotalWithGST = iAcCusCreditNoteD.Sum(Function(x) x.ItemGrossTotalWithGST)
                iAcCusCreditNoteM.DocumentItemGrossTotalWithoutGST = iAcCusCreditNoteD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                iAcCusCreditNoteM.DocumentItemDiscountAmountWithGST = iAcCusCreditNoteD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                iAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST = iAcCusCreditNoteD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                iAcCusCreditNoteM.DocumentItemTotalPriceWithGST = iAcCusCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                iAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST = iAcCusCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                ' The header tax is the sum of the sheet tax amounts, 5.40 in the example above.
                iAcCusCreditNoteM.DocumentItemGSTAmount = iAcCusCreditNoteD.Sum(Function(x) x.ItemGSTAmount)
                iAcCusCreditNoteM.DocumentItemLocalGSTAmount = iAcCusCreditNoteD.Sum(Function(x) x.ItemLocalGSTAmount)
                iAcCusCreditNoteM.DocumentLocalItemGrossTotal = iAcCusCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotal)
                iAcCusCreditNoteM.DocumentLocalItemGrossTotalWithGST = iAcCusCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                iAcCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST = iAcCusCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                iAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST = iAcCusCreditNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                iAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST = iAcCusCreditNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)
                iAcCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0  'leave blank
                iAcCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0  'leave blank
                iAcCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty  'leave blank
                iAcCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax = 0  'leave blank
                ' The e-invoice discount total is the sum of the line discounts without tax, in
                ' local amounts.
                iAcCusCreditNoteM.EInvoiceTotalDiscountValue = iAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST
                iAcCusCreditNoteM.EInvoiceTotalFeeChargeAmount = 0  'no use
                iAcCusCreditNoteM.EInvoiceRoundingAmount = 0  'leave blank
                ' The e-invoice tax total is the same sum of sheet tax amounts, so it always
                ' equals DocumentItemGSTAmount.
                iAcCusCreditNoteM.EInvoiceTotalTaxAmount = iAcCusCreditNoteM.DocumentItemGSTAmount
                ' The e-invoice net amount is the total before tax, 140.00 in the example, the
                ' same value as EInvoiceTotalExcludingTax below.
                iAcCusCreditNoteM.EInvoiceTotalNetAmount = iAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST
                ' DocumentDiscountAmount is 0, so the total excluding tax equals the lines' total
                ' before tax. In the example that is 140.00, and 145.40 including tax.
                iAcCusCreditNoteM.EInvoiceTotalExcludingTax = iAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST - iAcCusCreditNoteM.DocumentDiscountAmount
                ' Including-tax total = total before tax + header tax, 140.00 + 5.40 = 145.40 in
                ' the example. This matches DocumentNetAmount whenever the line totals with tax
                ' add up the same way.
                iAcCusCreditNoteM.EInvoiceTotalIncludingTax = iAcCusCreditNoteM.EInvoiceTotalExcludingTax + iAcCusCreditNoteM.DocumentItemGSTAmount
                ' Payable equals the final amount, which equals the net amount with tax, because
                ' no cent rounding or document discount is applied.
                iAcCusCreditNoteM.EInvoiceTotalPayableAmount = iAcCusCreditNoteM.DocumentFinalAmount

                ' Reached only when every line has passed its checks. The outputs are assigned
                ' here and nowhere else.
                paramAcCusCreditNoteM = iAcCusCreditNoteM

                paramAcCusCreditNoteD = iAcCusCreditNoteD

            Next

            ' With no header rows the loop body never runs, and the function still returns True,
            ' leaving the outputs as the caller created them.
            isCompleteSuccess = True

        Catch ex As Exception
            ' A date or amount that does not convert fails the document like a failed data check,
            ' so the caller sends the file to Error. Any other exception stops the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                isHasError = True
                ErrorMsg = ex.Message
            End If
            ' paramError receives the message in every exception case, also for the conversion
            ' errors. DoSyncData reads it only when isHasError is False.
            paramError = ex.Message
            isCompleteSuccess = False
        End Try

        Return isCompleteSuccess

    End Function
    ''' <summary>
    ''' Inserts the header row and its lines through data adapters on a connection of its own. Buyer
    ''' e-invoice fields come from the first row of paramAcCusCreditNoteMFromExcel, not from the
    ''' model. On any exception it returns False with the message in paramError. Rows already
    ''' inserted by then stay.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramMyAcCusCreditNoteD As List(Of AcCusCreditNoteD), ByRef paramError As String, ByRef paramAcCusCreditNoteMFromExcel As DataTable) As Boolean

        ' Stays False unless the transaction commits.
        Dim isSuccess As Boolean = False

        Try

            ' WHERE 1 = 2 returns no rows but the full column schema. Fill uses it to shape the
            ' tables, and SqlCommandBuilder uses it to build the INSERT commands.
            Dim M_strSQL As String = "SELECT * FROM AcCusCreditNoteM WHERE 1 = 2"
            Dim D_strSQL As String = "SELECT * FROM AcCusCreditNoteD WHERE 1 = 2"

            ' The Using block closes the connection even when building a row or an insert throws.
            Using DBCon As New SqlConnection(myDBConnection.DBConnectionString)

                'Insert Header
                Dim M_Adapter As SqlDataAdapter = New SqlDataAdapter(M_strSQL, DBCon)
                ' Every row added below is new, so only the INSERT that the builder derives from
                ' the SELECT's schema is needed.
                Dim M_Builder As SqlCommandBuilder = New SqlCommandBuilder(M_Adapter)

                ' The detail adapter uses the same connection as the header adapter, so both
                ' inserts can run under the one transaction opened later.
                Dim D_Adapter As SqlDataAdapter = New SqlDataAdapter(D_strSQL, DBCon)
                Dim D_Builder As SqlCommandBuilder = New SqlCommandBuilder(D_Adapter)

                Dim M_dt As DataTable = New DataTable("AcCusCreditNoteM")
                ' Fill opens and closes the still-closed connection for each call. The explicit
                ' Open comes later, when the transaction needs the connection to stay open across
                ' both updates.
                M_Adapter.Fill(M_dt)

                Dim D_dt As DataTable = New DataTable("AcCusCreditNoteD")
                D_Adapter.Fill(D_dt)

                ' Columns not assigned below go in as DBNull.
                Dim M_dr As DataRow = M_dt.NewRow
                M_dr.Item("AcCusCreditNoteMID") = paramMyAcCusCreditNoteM.AcCusCreditNoteMID
                M_dr("AcCustomerID") = paramMyAcCusCreditNoteM.AcCustomerID
                M_dr("AcLocationID") = paramMyAcCusCreditNoteM.AcLocationID
                ' The date parsed from the sheet, with no time of day, because ParseExact with a
                ' date-only pattern yields midnight.
                M_dr("DocumentDate") = paramMyAcCusCreditNoteM.DocumentDate
                ' Falls back to CASH and NA if empty. DoCalculate already sets both.
                M_dr("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusCreditNoteM.AcTermID), "CASH", paramMyAcCusCreditNoteM.AcTermID)
                M_dr("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusCreditNoteM.AcSalesmanID), "NA", paramMyAcCusCreditNoteM.AcSalesmanID)
                M_dr("DocumentItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentItemGrossTotal
                M_dr("DocumentItemDiscountTotal") = paramMyAcCusCreditNoteM.DocumentItemDiscountTotal
                M_dr("DocumentItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentItemTotalPrice
                M_dr("DocumentDiscountType") = paramMyAcCusCreditNoteM.DocumentDiscountType
                M_dr("DocumentDiscountAmount") = paramMyAcCusCreditNoteM.DocumentDiscountAmount
                M_dr("DocumentNetAmount") = paramMyAcCusCreditNoteM.DocumentNetAmount
                M_dr("DocumentCentBalance") = paramMyAcCusCreditNoteM.DocumentCentBalance
                M_dr("DocumentFinalAmount") = paramMyAcCusCreditNoteM.DocumentFinalAmount
                M_dr("AcCurrencyID") = paramMyAcCusCreditNoteM.AcCurrencyID
                M_dr("CurrencyRate") = paramMyAcCusCreditNoteM.CurrencyRate
                M_dr("DocumentLocalItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentLocalItemTotalPrice
                M_dr("DocumentLocalDiscountAmount") = paramMyAcCusCreditNoteM.DocumentLocalDiscountAmount
                M_dr("DocumentLocalNetAmount") = paramMyAcCusCreditNoteM.DocumentLocalNetAmount
                M_dr("DocumentLocalCentBalance") = paramMyAcCusCreditNoteM.DocumentLocalCentBalance
                M_dr("DocumentLocalFinalAmount") = paramMyAcCusCreditNoteM.DocumentLocalFinalAmount
                M_dr("RefDocumentNo") = paramMyAcCusCreditNoteM.RefDocumentNo
                M_dr("DocumentRemark") = paramMyAcCusCreditNoteM.DocumentRemark
                M_dr("ExtraRemark1") = paramMyAcCusCreditNoteM.ExtraRemark1
                M_dr("ExtraRemark2") = paramMyAcCusCreditNoteM.ExtraRemark2
                M_dr("ExtraRemark3") = paramMyAcCusCreditNoteM.ExtraRemark3
                M_dr("ExtraRemark4") = paramMyAcCusCreditNoteM.ExtraRemark4
                M_dr("DocumentNote") = paramMyAcCusCreditNoteM.DocumentNote
                M_dr("IsCancel") = paramMyAcCusCreditNoteM.IsCancel
                M_dr("DocumentYourReference") = paramMyAcCusCreditNoteM.DocumentYourReference
                M_dr("ShipToRemark") = paramMyAcCusCreditNoteM.ShipToRemark
                M_dr("ShipToShipVia") = paramMyAcCusCreditNoteM.ShipToShipVia
                M_dr("ShipToAddress1") = paramMyAcCusCreditNoteM.ShipToAddress1
                M_dr("ShipToAddress2") = paramMyAcCusCreditNoteM.ShipToAddress2
                M_dr("ShipToAddress3") = paramMyAcCusCreditNoteM.ShipToAddress3
                M_dr("ShipToAddress4") = paramMyAcCusCreditNoteM.ShipToAddress4
                M_dr("ShipToPhone1") = paramMyAcCusCreditNoteM.ShipToPhone1
                M_dr("ShipToPhone2") = paramMyAcCusCreditNoteM.ShipToPhone2
                M_dr("ShipToFax") = paramMyAcCusCreditNoteM.ShipToFax
                M_dr("ShipToContact1") = paramMyAcCusCreditNoteM.ShipToContact1
                M_dr("ShipToContact2") = paramMyAcCusCreditNoteM.ShipToContact2
                M_dr("ShipToAttention") = paramMyAcCusCreditNoteM.ShipToAttention
                ' Audit values from DoCalculate: "SMART" for both users and one timestamp for both
                ' create and edit.
                M_dr("CreateBy") = paramMyAcCusCreditNoteM.CreateBy
                M_dr("CreateDate") = paramMyAcCusCreditNoteM.CreateDate
                M_dr("EditBy") = paramMyAcCusCreditNoteM.EditBy
                M_dr("EditDate") = paramMyAcCusCreditNoteM.EditDate
                M_dr("Stamp") = paramMyAcCusCreditNoteM.Stamp
                M_dr("AcCountryID") = paramMyAcCusCreditNoteM.AcCountryID
                M_dr("AcCompanyID") = paramMyAcCusCreditNoteM.AcCompanyID
                M_dr("IsEnableGST") = paramMyAcCusCreditNoteM.IsEnableGST
                M_dr("DocumentItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithGST
                M_dr("DocumentItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithoutGST
                M_dr("DocumentItemDiscountAmountWithGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithGST
                M_dr("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST
                M_dr("DocumentItemTotalPriceWithGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithGST
                M_dr("DocumentItemTotalPriceWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST
                M_dr("DocumentItemGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemGSTAmount
                M_dr("DocumentItemLocalGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemLocalGSTAmount
                M_dr("DocumentLocalItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotal
                M_dr("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithGST
                M_dr("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST
                M_dr("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST
                M_dr("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST
                M_dr("AccountNoTrade") = paramMyAcCusCreditNoteM.AccountNoTrade
                M_dr("AcAccountDepartmentID") = paramMyAcCusCreditNoteM.AcAccountDepartmentID
                M_dr("AcAccountJobID") = paramMyAcCusCreditNoteM.AcAccountJobID
                M_dr("AccountNoDiscount") = paramMyAcCusCreditNoteM.AccountNoDiscount
                M_dr("AccountNoTax") = paramMyAcCusCreditNoteM.AccountNoTax
                M_dr("IsRoundCent") = paramMyAcCusCreditNoteM.IsRoundCent
                M_dr("ExportDeclarationNumber") = paramMyAcCusCreditNoteM.ExportDeclarationNumber
                M_dr("IsEnableSVT") = paramMyAcCusCreditNoteM.IsEnableSVT
                M_dr("IsEnableSLT") = paramMyAcCusCreditNoteM.IsEnableSLT
                M_dr("SSTExemptionCertNumber") = paramMyAcCusCreditNoteM.SSTExemptionCertNumber
                M_dr("AcShippingMethodID") = paramMyAcCusCreditNoteM.AcShippingMethodID
                M_dr("IsEnableEInvoiceMYS") = paramMyAcCusCreditNoteM.IsEnableEInvoiceMYS
                M_dr("AcEInvoiceDocumentFlowID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentFlowID
                M_dr("AcEInvoiceDocumentStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentStatusID
                M_dr("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentOverallStatusID
                ' Unset dates are written as DBNull, so the column stores NULL.
                If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then M_dr("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value Else M_dr("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then M_dr("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value Else M_dr("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then M_dr("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value Else M_dr("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                If paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then M_dr("EInvoiceEligibleSubmitDateFrom") = DBNull.Value Else M_dr("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom
                If paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then M_dr("EInvoiceEligibleSubmitDateTo") = DBNull.Value Else M_dr("EInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo
                If paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then M_dr("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value Else M_dr("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate
                If paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then M_dr("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value Else M_dr("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom
                If paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then M_dr("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value Else M_dr("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo
                If paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then M_dr("EInvoiceEligibleCancelDateFrom") = DBNull.Value Else M_dr("EInvoiceEligibleCancelDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom
                If paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then M_dr("EInvoiceEligibleCancelDateTo") = DBNull.Value Else M_dr("EInvoiceEligibleCancelDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo
                M_dr("IsConsolidatedEInvoice") = paramMyAcCusCreditNoteM.IsConsolidatedEInvoice
                M_dr("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber_Consolidated
                M_dr("EInvoiceRegName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegName_Supplier
                ' Buyer name, TIN, reg number, reg type, SST number, email, address lines and
                ' contact number are read from the sheet's first row for this document. They
                ' replace what DoCalculate copied from the CASH customer record. The buyer
                ' IsMalaysian flag and the NRIC, passport, BRN and army numbers still come from
                ' that record. The "NA" fallback DoCalculate applies to the buyer SST number is
                ' not applied to the sheet value.
                M_dr("EInvoiceRegName_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceRegName_Buyer")
                M_dr("EInvoiceRegTIN_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTIN_Supplier
                M_dr("EInvoiceRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegNumber_Supplier
                M_dr("EInvoiceSupplierIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceSupplierIsMalaysian
                M_dr("EInvoiceSupplierRegType") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegType
                M_dr("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_NRIC
                M_dr("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT
                M_dr("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_BRN
                M_dr("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_ARMY
                M_dr("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Supplier
                M_dr("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                M_dr("EInvoiceRegEmail_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegEmail_Supplier
                M_dr("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceSupplierMSICID_Supplier
                M_dr("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                ' From the sheet's first row, which is the first sheet line of this document,
                ' because the grouping kept only that line.
                M_dr("EInvoiceRegTIN_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceRegTIN_Buyer")
                M_dr("EInvoiceRegNumber_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceRegNumber_Buyer")
                M_dr("EInvoiceBuyerIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceBuyerIsMalaysian
                M_dr("EInvoiceBuyerRegType") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceBuyerRegType")
                M_dr("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_NRIC
                M_dr("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT
                M_dr("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_BRN
                M_dr("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_ARMY
                M_dr("EInvoiceRegSSTNumber_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceRegSSTNumber_Buyer")
                M_dr("EInvoiceRegEmail_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceRegEmail_Buyer")
                M_dr("EInvoiceAddressLine0_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine0_Supplier
                M_dr("EInvoiceAddressLine1_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine1_Supplier
                M_dr("EInvoiceAddressLine2_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine2_Supplier
                M_dr("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressPostalZone_Supplier
                M_dr("EInvoiceAddressCityName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressCityName_Supplier
                M_dr("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_Supplier
                M_dr("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_Supplier
                M_dr("EInvoiceAddressLine0_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceAddressLine0_Buyer")
                M_dr("EInvoiceAddressLine1_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceAddressLine1_Buyer")
                M_dr("EInvoiceAddressLine2_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceAddressLine2_Buyer")
                M_dr("EInvoiceAddressPostalZone_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceAddressPostalZone_Buyer")
                M_dr("EInvoiceAddressCityName_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceAddressCityName_Buyer")
                M_dr("AcEInvoiceAddressStateID_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("AcEInvoiceAddressStateID_Buyer")
                M_dr("AcEInvoiceAddressCountryID_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("AcEInvoiceAddressCountryID_Buyer")
                M_dr("EInvoiceRegContactNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegContactNumber_Supplier
                M_dr("EInvoiceRegContactNumber_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceRegContactNumber_Buyer")
                M_dr("EInvoiceVersion") = paramMyAcCusCreditNoteM.EInvoiceVersion
                M_dr("AcEInvoiceDocumentTypeID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentTypeID
                M_dr("EInvoiceDocumentNumber") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber
                M_dr("EInvoiceValidationUUID_Original") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID_Original
                M_dr("EInvoiceCancelReason") = paramMyAcCusCreditNoteM.EInvoiceCancelReason
                M_dr("EInvoiceDate") = paramMyAcCusCreditNoteM.EInvoiceDate
                M_dr("EInvoiceDateTime") = paramMyAcCusCreditNoteM.EInvoiceDateTime
                M_dr("EInvoiceIssuerDigitalSignature") = paramMyAcCusCreditNoteM.EInvoiceIssuerDigitalSignature
                M_dr("AcEInvoiceCurrencyID") = paramMyAcCusCreditNoteM.AcEInvoiceCurrencyID
                M_dr("EInvoiceCurrencyRate") = paramMyAcCusCreditNoteM.EInvoiceCurrencyRate
                M_dr("AcEInvoiceBillingFrequencyID") = paramMyAcCusCreditNoteM.AcEInvoiceBillingFrequencyID
                If paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then M_dr("EInvoiceBillingPeriodStartDate") = DBNull.Value Else M_dr("EInvoiceBillingPeriodStartDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate
                If paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then M_dr("EInvoiceBillingPeriodEndDate") = DBNull.Value Else M_dr("EInvoiceBillingPeriodEndDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate
                ' The document-level tax type that DoCalculate fixes for every header, whatever
                ' the line tax types are.
                M_dr("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusCreditNoteM.AcEInvoiceItemTaxTypeID_Document
                M_dr("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType
                M_dr("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                M_dr("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails
                M_dr("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax
                ' The e-invoice totals are written as DoCalculate summed them. Nothing here
                ' recomputes them from the rows being inserted.
                M_dr("EInvoiceTotalExcludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalExcludingTax
                M_dr("EInvoiceTotalIncludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalIncludingTax
                M_dr("EInvoiceTotalNetAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalNetAmount
                M_dr("EInvoiceTotalDiscountValue") = paramMyAcCusCreditNoteM.EInvoiceTotalDiscountValue
                M_dr("EInvoiceTotalFeeChargeAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalFeeChargeAmount
                M_dr("EInvoiceTotalTaxAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalTaxAmount
                M_dr("EInvoiceTotalPayableAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalPayableAmount
                M_dr("EInvoiceRoundingAmount") = paramMyAcCusCreditNoteM.EInvoiceRoundingAmount
                M_dr("AcEInvoicePaymentModeID") = paramMyAcCusCreditNoteM.AcEInvoicePaymentModeID
                M_dr("EInvoiceSupplierBankAccountNumber") = paramMyAcCusCreditNoteM.EInvoiceSupplierBankAccountNumber
                M_dr("EInvoicePaymentTerms") = paramMyAcCusCreditNoteM.EInvoicePaymentTerms
                M_dr("EInvoicePrePaymentAmount") = paramMyAcCusCreditNoteM.EInvoicePrePaymentAmount
                If paramMyAcCusCreditNoteM.EInvoicePrePaymentDate Is Nothing Then M_dr("EInvoicePrePaymentDate") = DBNull.Value Else M_dr("EInvoicePrePaymentDate") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDate
                If paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime Is Nothing Then M_dr("EInvoicePrePaymentDateTime") = DBNull.Value Else M_dr("EInvoicePrePaymentDateTime") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime
                M_dr("EInvoicePrePaymentReferenceNumber") = paramMyAcCusCreditNoteM.EInvoicePrePaymentReferenceNumber
                M_dr("EInvoiceBillReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceBillReferenceNumber
                M_dr("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusCreditNoteM.EInvoiceIsShippingRecipientApplicable
                M_dr("EInvoiceIsBillingSameAsShipping") = paramMyAcCusCreditNoteM.EInvoiceIsBillingSameAsShipping
                M_dr("EInvoiceShippingRecipientName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientName
                M_dr("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine0
                M_dr("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine1
                M_dr("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine2
                M_dr("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressPostalZone
                M_dr("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressCityName
                M_dr("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                M_dr("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                M_dr("EInvoiceShippingRecipientTIN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientTIN
                M_dr("EInvoiceShippingRecipientRegNumber") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber
                M_dr("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientIsMalaysian
                M_dr("EInvoiceShippingRecipientRegType") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegType
                M_dr("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                M_dr("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                M_dr("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN
                M_dr("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                M_dr("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormReferenceNumber
                M_dr("EInvoiceIncoterms") = paramMyAcCusCreditNoteM.EInvoiceIncoterms
                M_dr("EInvoiceFreeTradeAgreement") = paramMyAcCusCreditNoteM.EInvoiceFreeTradeAgreement
                M_dr("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                M_dr("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                M_dr("EInvoiceAdditionalDiscountAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalDiscountAmount
                M_dr("EInvoiceAdditionalFeeAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalFeeAmount
                M_dr("EInvoiceOtherChargesIsEnabled") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesIsEnabled
                M_dr("EInvoiceOtherChargesAmount") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesAmount
                M_dr("EInvoiceOtherChargesReason") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesReason
                M_dr("EInvoiceSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionUUID
                M_dr("EInvoiceValidationUUID") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID
                If paramMyAcCusCreditNoteM.EInvoiceValidationDateTime Is Nothing Then M_dr("EInvoiceValidationDateTime") = DBNull.Value Else M_dr("EInvoiceValidationDateTime") = paramMyAcCusCreditNoteM.EInvoiceValidationDateTime
                If paramMyAcCusCreditNoteM.EInvoiceValidationDate Is Nothing Then M_dr("EInvoiceValidationDate") = DBNull.Value Else M_dr("EInvoiceValidationDate") = paramMyAcCusCreditNoteM.EInvoiceValidationDate
                M_dr("EInvoiceValidationLink") = paramMyAcCusCreditNoteM.EInvoiceValidationLink
                M_dr("EInvoiceSubmissionDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentUUID
                M_dr("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                M_dr("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentIsRejected
                M_dr("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                M_dr("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                M_dr("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                M_dr("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate Is Nothing Then M_dr("EInvoiceSubmissionRequestDate") = DBNull.Value Else M_dr("EInvoiceSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate
                M_dr("EInvoiceSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBy
                M_dr("EInvoiceSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBody
                If paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate Is Nothing Then M_dr("EInvoiceSubmissionResponseDate") = DBNull.Value Else M_dr("EInvoiceSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate
                M_dr("EInvoiceSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBy
                M_dr("EInvoiceSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBody
                M_dr("EInvoiceSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseIsError
                M_dr("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                M_dr("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorCode
                M_dr("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorMessage
                M_dr("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorTarget
                M_dr("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then M_dr("EInvoiceGetSubmissionRequestDate") = DBNull.Value Else M_dr("EInvoiceGetSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate
                M_dr("EInvoiceGetSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBy
                M_dr("EInvoiceGetSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then M_dr("EInvoiceGetSubmissionResponseDate") = DBNull.Value Else M_dr("EInvoiceGetSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate
                M_dr("EInvoiceGetSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBy
                M_dr("EInvoiceGetSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBody
                M_dr("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseIsError
                M_dr("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                M_dr("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorCode
                M_dr("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage
                M_dr("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget
                M_dr("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails
                M_dr("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                M_dr("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then M_dr("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value Else M_dr("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                M_dr("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus
                M_dr("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                M_dr("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                M_dr("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                M_dr("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                M_dr("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                M_dr("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                M_dr("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                M_dr("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                M_dr("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                M_dr("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then M_dr("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value Else M_dr("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then M_dr("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value Else M_dr("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then M_dr("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value Else M_dr("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                M_dr("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                M_dr("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                M_dr("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                M_dr("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                M_dr("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then M_dr("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value Else M_dr("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then M_dr("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value Else M_dr("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                M_dr("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                M_dr("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate Is Nothing Then M_dr("EInvoiceCancelRequestDate") = DBNull.Value Else M_dr("EInvoiceCancelRequestDate") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate
                M_dr("EInvoiceCancelRequestBy") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBy
                M_dr("EInvoiceCancelRequestBody") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBody
                If paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate Is Nothing Then M_dr("EInvoiceCancelResponseDate") = DBNull.Value Else M_dr("EInvoiceCancelResponseDate") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate
                M_dr("EInvoiceCancelResponseBy") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBy
                M_dr("EInvoiceCancelResponseBody") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBody
                M_dr("EInvoiceCancelResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseIsError
                M_dr("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                M_dr("EInvoiceCancelResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorCode
                M_dr("EInvoiceCancelResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorMessage
                M_dr("EInvoiceCancelResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorTarget
                M_dr("EInvoiceCancelResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorDetails
                M_dr("EInvoiceProcessStamp") = paramMyAcCusCreditNoteM.EInvoiceProcessStamp
                M_dr("EInvoiceProcessName") = paramMyAcCusCreditNoteM.EInvoiceProcessName
                M_dr("EInvoiceProcessBy") = paramMyAcCusCreditNoteM.EInvoiceProcessBy
                If paramMyAcCusCreditNoteM.EInvoiceProcessStartDate Is Nothing Then M_dr("EInvoiceProcessStartDate") = DBNull.Value Else M_dr("EInvoiceProcessStartDate") = paramMyAcCusCreditNoteM.EInvoiceProcessStartDate
                If paramMyAcCusCreditNoteM.EInvoiceProcessEndDate Is Nothing Then M_dr("EInvoiceProcessEndDate") = DBNull.Value Else M_dr("EInvoiceProcessEndDate") = paramMyAcCusCreditNoteM.EInvoiceProcessEndDate
                M_dr("EInvoiceProcessLog") = paramMyAcCusCreditNoteM.EInvoiceProcessLog
                M_dr("EInvoiceSEPSelfServiceUrl") = paramMyAcCusCreditNoteM.EInvoiceSEPSelfServiceUrl
                M_dr("EInvoiceMatchType") = paramMyAcCusCreditNoteM.EInvoiceMatchType
                M_dr("EInvoiceMatchDocumentNo") = paramMyAcCusCreditNoteM.EInvoiceMatchDocumentNo
                M_dr("EInvoiceMatchReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceMatchReferenceNumber

                ' Adding the row marks it as Added, which is what makes Update issue an INSERT for
                ' it.
                M_dt.Rows.Add(M_dr)

                ' One row per built line, all carrying the header's AcCusCreditNoteMID.
                For Each dtlRow As AcCusCreditNoteD In paramMyAcCusCreditNoteD
                    ' Each new row gets only the columns assigned below. Any other column of
                    ' AcCusCreditNoteD goes in as DBNull.
                    Dim d_dr As DataRow = D_dt.NewRow
                    ' The GUID key from DoCalculate, so lines of different documents never collide
                    ' on AcCusCreditNoteDID.
                    d_dr("AcCusCreditNoteDID") = dtlRow.AcCusCreditNoteDID
                    d_dr("AcCusCreditNoteMID") = dtlRow.AcCusCreditNoteMID
                    d_dr("ItemNo") = dtlRow.ItemNo
                    d_dr("ItemDisplaySeq") = dtlRow.ItemDisplaySeq
                    d_dr("AcCompanyID") = dtlRow.AcCompanyID
                    d_dr("AcStockID") = dtlRow.AcStockID
                    d_dr("AcStockUOMID") = dtlRow.AcStockUOMID
                    d_dr("ItemUnitPrice") = dtlRow.ItemUnitPrice
                    d_dr("ItemQuantity") = dtlRow.ItemQuantity
                    d_dr("ItemGrossTotal") = dtlRow.ItemGrossTotal
                    ' Nothing becomes DBNull, so the column stores NULL. An empty string is stored
                    ' as empty.
                    d_dr("ItemDiscountType") = If(dtlRow.ItemDiscountType Is Nothing, DBNull.Value, dtlRow.ItemDiscountType)
                    d_dr("ItemDiscountAmount") = dtlRow.ItemDiscountAmount
                    d_dr("ItemTotalPrice") = dtlRow.ItemTotalPrice
                    d_dr("ItemCurrencyRate") = dtlRow.ItemCurrencyRate
                    d_dr("ItemLocalGrossTotal") = dtlRow.ItemLocalGrossTotal
                    d_dr("ItemLocalDiscountAmount") = dtlRow.ItemLocalDiscountAmount
                    d_dr("ItemLocalTotalPrice") = dtlRow.ItemLocalTotalPrice
                    d_dr("ItemRemark1") = If(dtlRow.ItemRemark1 Is Nothing, DBNull.Value, dtlRow.ItemRemark1)
                    d_dr("ItemRemark2") = If(dtlRow.ItemRemark2 Is Nothing, DBNull.Value, dtlRow.ItemRemark2)
                    d_dr("MatchIsActive") = dtlRow.MatchIsActive
                    d_dr("MatchType") = If(dtlRow.MatchType Is Nothing, DBNull.Value, dtlRow.MatchType)
                    d_dr("MatchDocumentNo") = If(dtlRow.MatchDocumentNo Is Nothing, DBNull.Value, dtlRow.MatchDocumentNo)
                    d_dr("MatchItemNo") = dtlRow.MatchItemNo
                    d_dr("CreateBy") = If(dtlRow.CreateBy Is Nothing, DBNull.Value, dtlRow.CreateBy)
                    d_dr("CreateDate") = If(dtlRow.CreateDate Is Nothing, DBNull.Value, dtlRow.CreateDate)
                    d_dr("EditBy") = If(dtlRow.EditBy Is Nothing, DBNull.Value, dtlRow.EditBy)
                    d_dr("EditDate") = If(dtlRow.EditDate Is Nothing, DBNull.Value, dtlRow.EditDate)
                    d_dr("Stamp") = dtlRow.Stamp
                    d_dr("AcTaxID") = If(dtlRow.AcTaxID Is Nothing, DBNull.Value, dtlRow.AcTaxID)
                    d_dr("ItemIsGSTInclusive") = dtlRow.ItemIsGSTInclusive
                    d_dr("ItemIsCapitalGoods") = dtlRow.ItemIsCapitalGoods
                    ' The rate is stored as a whole percentage, for example 6, the same value
                    ' copied into EInvoiceItemTaxRate below.
                    d_dr("ItemGSTPercent") = dtlRow.ItemGSTPercent
                    d_dr("ItemUnitPriceInput") = dtlRow.ItemUnitPriceInput
                    d_dr("ItemUnitPriceWithGST") = dtlRow.ItemUnitPriceWithGST
                    d_dr("ItemUnitPriceWithoutGST") = dtlRow.ItemUnitPriceWithoutGST
                    d_dr("ItemGrossTotalWithGST") = dtlRow.ItemGrossTotalWithGST
                    d_dr("ItemGrossTotalWithoutGST") = dtlRow.ItemGrossTotalWithoutGST
                    d_dr("ItemDiscountAmountWithGST") = dtlRow.ItemDiscountAmountWithGST
                    d_dr("ItemDiscountAmountWithoutGST") = dtlRow.ItemDiscountAmountWithoutGST
                    d_dr("ItemTotalPriceWithGST") = dtlRow.ItemTotalPriceWithGST
                    d_dr("ItemTotalPriceWithoutGST") = dtlRow.ItemTotalPriceWithoutGST
                    d_dr("ItemGSTAmount") = dtlRow.ItemGSTAmount
                    d_dr("ItemLocalGSTAmount") = dtlRow.ItemLocalGSTAmount
                    d_dr("ItemLocalGrossTotalWithGST") = dtlRow.ItemLocalGrossTotalWithGST
                    d_dr("ItemLocalGrossTotalWithoutGST") = dtlRow.ItemLocalGrossTotalWithoutGST
                    d_dr("ItemLocalDiscountAmountWithGST") = dtlRow.ItemLocalDiscountAmountWithGST
                    d_dr("ItemLocalDiscountAmountWithoutGST") = dtlRow.ItemLocalDiscountAmountWithoutGST
                    d_dr("ItemLocalTotalPriceWithGST") = dtlRow.ItemLocalTotalPriceWithGST
                    d_dr("ItemLocalTotalPriceWithoutGST") = dtlRow.ItemLocalTotalPriceWithoutGST
                    d_dr("AccountNoItem") = dtlRow.AccountNoItem
                    d_dr("AccountNoGST") = dtlRow.AccountNoGST
                    d_dr("AcAccountDepartmentID") = dtlRow.AcAccountDepartmentID
                    d_dr("AcAccountJobID") = dtlRow.AcAccountJobID
                    d_dr("AcTariffID") = If(dtlRow.AcTariffID Is Nothing, DBNull.Value, dtlRow.AcTariffID)
                    d_dr("StockBarcode") = If(dtlRow.StockBarcode Is Nothing, DBNull.Value, dtlRow.StockBarcode)
                    d_dr("ItemRemark3") = If(dtlRow.ItemRemark3 Is Nothing, DBNull.Value, dtlRow.ItemRemark3)
                    d_dr("AcEInvoiceItemClassificationID") = If(dtlRow.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, dtlRow.AcEInvoiceItemClassificationID)
                    ' Assigned without the Nothing check. DoCalculate fills it in both branches
                    ' from ItemRemark1, which comes from a cell's ToString.
                    d_dr("EInvoiceItemDescription") = dtlRow.EInvoiceItemDescription
                    d_dr("EInvoiceItemUnitPrice") = dtlRow.EInvoiceItemUnitPrice
                    d_dr("AcEInvoiceItemTaxTypeID") = dtlRow.AcEInvoiceItemTaxTypeID
                    d_dr("EInvoiceItemTaxRate") = dtlRow.EInvoiceItemTaxRate
                    d_dr("EInvoiceItemTaxAmount") = dtlRow.EInvoiceItemTaxAmount
                    d_dr("EInvoiceItemTaxExemptionDetails") = If(dtlRow.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, dtlRow.EInvoiceItemTaxExemptionDetails)
                    d_dr("EInvoiceItemAmountExemptedFromTax") = dtlRow.EInvoiceItemAmountExemptedFromTax
                    d_dr("EInvoiceItemSubTotal") = dtlRow.EInvoiceItemSubTotal
                    d_dr("EInvoiceItemTotalExcludingTax") = dtlRow.EInvoiceItemTotalExcludingTax
                    d_dr("EInvoiceItemQuantity") = dtlRow.EInvoiceItemQuantity
                    d_dr("EInvoiceItemMeasurement") = If(dtlRow.EInvoiceItemMeasurement Is Nothing, DBNull.Value, dtlRow.EInvoiceItemMeasurement)
                    d_dr("EInvoiceItemDiscountRate") = dtlRow.EInvoiceItemDiscountRate
                    d_dr("EInvoiceItemDiscountAmount") = dtlRow.EInvoiceItemDiscountAmount
                    d_dr("EInvoiceItemFeeChargeRate") = dtlRow.EInvoiceItemFeeChargeRate
                    d_dr("EInvoiceItemFeeChargeAmount") = dtlRow.EInvoiceItemFeeChargeAmount
                    d_dr("EInvoiceItemProductTariffCode") = If(dtlRow.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, dtlRow.EInvoiceItemProductTariffCode)
                    d_dr("AcEInvoiceItemOriginCountryID") = If(dtlRow.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, dtlRow.AcEInvoiceItemOriginCountryID)

                    D_dt.Rows.Add(d_dr)

                Next

                ' The header is inserted before its lines, in one transaction, so if the lines
                ' fail the header insert is rolled back.
                DBCon.Open()
                Using DBTrans As SqlTransaction = DBCon.BeginTransaction()
                    M_Adapter.SelectCommand.Transaction = DBTrans
                    D_Adapter.SelectCommand.Transaction = DBTrans
                    ' Header first, then lines, so the header row exists when the line inserts
                    ' run.
                    M_Adapter.Update(M_dt)
                    D_Adapter.Update(D_dt)
                    ' If either Update throws, Commit is never reached. Disposing the transaction
                    ' at End Using then rolls back whatever it inserted.
                    DBTrans.Commit()
                End Using

            End Using

            ' True only after Commit has returned.
            isSuccess = True

        Catch ex As Exception
            ' The message goes back to DoSyncData, which throws it and so ends the run with this
            ' credit note not saved.
            paramError = ex.Message
            isSuccess = False
        End Try

        Return isSuccess

    End Function
    ''' <summary>
    ''' Runs the posting stored procedure for one saved credit note on a connection of its own, and
    ''' reports success or the exception message. DoSyncData calls it only after DoSaveToDatabase
    ''' committed, and nothing it does is part of that save's transaction.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramError As String) As Boolean

        Dim isSuccess As Boolean = False

        Try

            ' A separate connection from the one used for saving. The save has already committed
            ' and closed by the time this opens.
            Using DBCon As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                ' ExecuteNonQuery needs an open connection, unlike Fill.
                DBCon.Open()

                ' Posting is done by the stored procedure pfPostCusCreditNoteEInvoice for the
                ' credit note just saved.
                Dim command As New SqlClient.SqlCommand("EXEC pfPostCusCreditNoteEInvoice @AcCusCreditNoteMID", DBCon)
                ' A Text command holding an EXEC statement, so the parameter is matched by the
                ' name written in the statement.
                command.CommandType = CommandType.Text
                ' 600 seconds, ten minutes, replaces the 30-second default.
                command.CommandTimeout = 600
                ' AddWithValue takes the SQL type from the .NET string value.
                command.Parameters.AddWithValue("AcCusCreditNoteMID", paramMyAcCusCreditNoteM.AcCusCreditNoteMID)
                ' Errors raised inside the procedure come back as exceptions and land in the
                ' Catch, so their message reaches DoSyncData through paramError.
                command.ExecuteNonQuery()

                ' If an exception skips this Close, the Using block still disposes the connection.
                DBCon.Close()
            End Using

            isSuccess = True

        Catch ex As Exception
            paramError = ex.Message
            isSuccess = False
        End Try

        Return isSuccess

    End Function
    ''' <summary>
    ''' Names every column the sheet must contain. Each name must be a column of the first table
    ''' read from the file, or the file goes to Error. Extra columns are ignored.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()

        With FExpectedColumnList
            ' Clearing first makes the list hold exactly the thirty names below on every run,
            ' whatever it held before.
            .Clear()
            ' The order of these names is the order in which missing ones are listed in both logs.
            .Add("AcCusCreditNoteMID")
            .Add("DocumentDate")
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
            .Add("DocumentRemark")
            .Add("RefDocumentNo")
            .Add("ItemRemark3")
        End With

    End Sub
    ''' <summary>
    ''' Returns True only when every expected name is a column of the first table, and adds each
    ''' missing name to paramColumnsNotFound. If the data set has no table, Tables(0) throws and the
    ''' result is False.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean

        ' False by default, so the Catch only has to confirm it.
        Dim isCompleteSuccess As Boolean = False

        Try

            ' Counts the names missing from the first table. Any count above zero fails the file.
            Dim ColumnCounter As Integer = 0

            For Each itmStr As String In FExpectedColumnList
                ' A sheet header written as accuscreditnotemid passes this test for
                ' AcCusCreditNoteMID. The later lookups by the expected spelling then find the
                ' same column.
                If dsExcelImported.Tables(0).Columns.IndexOf(itmStr) < 0 Then
                    ColumnCounter = ColumnCounter + 1
                    paramColumnsNotFound.Add(itmStr)
                End If
            Next

            ' Example: a file lacking only ItemRemark3 adds that one name and returns False. A
            ' file with all thirty names plus extra columns returns True.
            If ColumnCounter = 0 Then
                isCompleteSuccess = True
            Else
                isCompleteSuccess = False
            End If

        Catch ex As Exception
            ' Here the exception comes from Tables(0) on the first name, before any name is added.
            ' The caller's log then shows the heading with no column names under it.
            isCompleteSuccess = False
        End Try

        Return isCompleteSuccess

    End Function

End Class
