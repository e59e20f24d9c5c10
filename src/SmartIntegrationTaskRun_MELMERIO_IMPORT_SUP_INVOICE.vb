Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Http
Imports Newtonsoft.Json
Imports FlexCel.XlsAdapter
Imports System.Text
Imports System.Globalization

Imports ValbeRo.EldeNix

''' <summary>
''' Import task for supplier invoices. Each run reads every matching spreadsheet in ImportPath and
''' checks its columns, locations and suppliers. For each new document number it builds an
''' AcSupInvoiceM header with its AcSupInvoiceD lines, inserts them and posts them through
''' pfPostSupInvoiceEInvoice. Files end in the Processed or Error subfolder, or stay in place when a
''' check fails.
''' </summary>
Public Class SmartIntegrationTaskRun_MELMERIO_IMPORT_SUP_INVOICE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Replaced in every DoSyncData run. SmartCompanySystemSetting and each AcSupplier lookup in
    ''' DoCalculate read through it.
    ''' </summary>
    Private myConnection As New SqlConnection

    ''' <summary>
    ''' Filled by DoInit_ExpectedColumnList at the start of each DoSyncData and read only by
    ''' IsValidExcelColumns. It is an instance field and survives between runs, so the init routine
    ''' clears it before adding names. Without the Clear, each run would append another copy of
    ''' every name, and a missing column would be reported once per earlier run.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' isHasError and ErrorMsg carry a zero currency rate from DoCalculate back to DoSyncData,
    ''' which logs the message and clears both. isMoveToError then sends the file to Error.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' Set only to the zero currency rate message in DoCalculate. DoSyncData logs it between two
    ''' rule lines and then resets it to an empty string, so a message never carries over to the
    ''' next document.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Decides where a file goes after its documents are processed: True sends it to the Error
    ''' folder instead of Processed. It is set after a zero rate is logged and stays True for the
    ''' rest of that file's document loop. It is cleared after the move and again at the start of
    ''' DoSyncData.
    ''' </summary>
    Private isMoveToError As Boolean = False

    ''' <summary>
    ''' Adds nothing of its own. The trigger method is passed straight to the base implementation,
    ''' and the import work lives in the DoSyncData override.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' The constructor only tags the instance with its task identifier. The folder and file pattern
    ''' come from ImportPath and FileFormatFileName, which DoSyncData reads but this class never
    ''' sets.
    ''' </summary>
    Public Sub New()
        Me.AcIntegrationTaskMID = IntegrationTaskEnum.MELMERIO_IMPORT_SUP_INVOICE
    End Sub

    ''' <summary>
    ''' Processes all matching files in one pass. The flags are cleared first because the instance
    ''' keeps them between runs.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        Dim FFileProcessTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim cntFileProcessed As Integer = 0

        Dim FDestinationDatabaseName As String = String.Empty

        ' Must run before the file loop. With an empty list, IsValidExcelColumns would return True
        ' for any file, even one that could not be read, and the Else branch would then fail on
        ' ExcelData.Tables(0) and end the run through the outer Catch.
        DoInit_ExpectedColumnList()

        ' A new connection object for each run, shared with the company settings and the supplier
        ' lookups.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        ' One settings object serves every document in the run. DoCalculate reads account numbers,
        ' tax IDs, the company location and the e-invoice registration details from it. It also
        ' asks it, per document date, whether the e-invoice flag is set.
        Dim myCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)

        ' Built from myDBConnection rather than myConnection. DoCalculate reads only
        ' EInvoiceVersion from it and stamps that same version on every header it builds.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' Everything from the folder scan to the final status sits in this Try. An exception
        ' anywhere in the file loop skips the remaining files and the status block after the loop.
        ' The Catch at the end then sets Failed instead.
        Try
            ' Run-wide flag read after the file loop to choose the final status. It turns True
            ' when a file lacks columns, when a document is duplicated within its file, when a
            ' file is sent to Error, and when any file ends with SyncStatus Failed. It is never
            ' reset inside the loop, so one bad file marks the whole run.
            Dim isMoveFileToProcessed As Boolean = False

            Dim myDB As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            ' FileCount1 is the 1-based position of the current file and cntFilesToProcess the
            ' total. Both are shown only in the progress text.
            Dim FileCount1 As Integer = 0
            Dim cntFilesToProcess As Integer = 0

            ' The import folder must already exist. Directory.GetFiles throws
            ' DirectoryNotFoundException otherwise, and the outer Catch turns that into a failed
            ' run with nothing processed.
            Dim FFilePath As String = ImportPath
            Dim FFileName As String = FileFormatFileName
            ' The Error and Processed folders sit inside the import folder and are created when
            ' first needed.
            Dim FFilePathError As String = Path.Combine(FFilePath, "Error")
            Dim FFilePathProcessed As String = Path.Combine(FFilePath, "Processed")

            ' Only the top folder is searched, so files already moved to the Error and Processed
            ' subfolders are not picked up again. FFileName is used as a search pattern, and
            ' wildcards in it match several files.
            Dim FilesToDo As String() = Directory.GetFiles(FFilePath, FFileName, SearchOption.TopDirectoryOnly)
            ' Files are handled in sorted full-path order. Array.Sort on strings uses the current
            ' culture's comparison.
            Array.Sort(FilesToDo)

            ' With no matching files, the bar gets a maximum of 0, the loop below never runs, and
            ' the run ends as Success.
            cntFilesToProcess = FilesToDo.Length
            pbarMaster.Properties.Maximum = cntFilesToProcess
            pbarMaster.Position = 0

            ' Each iteration handles one file from start to end: read, trim, check columns, check
            ' locations, check suppliers, create documents, then move the file. A later file
            ' starts only after the earlier one is finished or has been left in place.
            For Each singleFileToImport As String In FilesToDo
                ' Reset for each file, so a failed location or supplier check in one file does not
                ' stop the next one.
                SyncStatus = SyncStatusEnum.Success
                ' Per-file flag set only by a duplicate document. When True, the file is still
                ' copied to Processed but the source is not deleted, so the next run meets it
                ' again. Documents already created from it are then skipped by the existence
                ' check.
                Dim isMoveFileToProcessedInFile As Boolean = False
                FileCount1 += 1
                cntFileProcessed += 1

                ' Example: the second of five files shows Processing file: <full path> [2/5
                ' files]. The n0 format adds group separators, so a count of 1200 shows as 1,200
                ' in a culture that uses commas.
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", singleFileToImport, FileCount1.ToString("n0"), cntFilesToProcess.ToString("n0"))
                DoAddLog(lblProgress.Text)

                ' The bar advances when a file starts, not when it finishes, so it already shows
                ' full while the last file is still being worked on.
                pbarMaster.Position += 1
                ' DoEvents lets the form repaint the label and bar and handle pending input during
                ' this long loop. The same call recurs after most log writes below for the same
                ' reason.
                Application.DoEvents()

                ' Collects the missing-column report for this file only. It is written to the
                ' screen log as one block.
                Dim ErrList As New StringBuilder
                ' The whole sheet is loaded here before any check. Every later check works on the
                ' in-memory DatasetForProcessing, not on the file.
                Dim mySmartExcel As New SmartExcelLib : mySmartExcel.DoImportFile(singleFileToImport, True)

                Dim ExcelData As DataSet = mySmartExcel.DatasetForProcessing

                ' Guards only the trimming step. A Nothing dataset, or one with no tables, skips
                ' it and falls through to the column check, which then rejects the file.
                If ExcelData IsNot Nothing AndAlso ExcelData.Tables.Count > 0 Then
                    ' Only the first table of the dataset is read anywhere in this method. Any
                    ' further tables are ignored.
                    Dim Datatable As DataTable = ExcelData.Tables(0)

                    'Format data type
                    Dim TextColumns() As String = {"Document Number", "Supplier ID", "Supplier Name", "Document Reference", "Document Remark", "Stock ID", "Item Remark 1", "UOM ID", "Location ID", "Classification"}
                    ' Trims the listed text columns so that the supplier lookups, the Document
                    ' Number filter and the grouping compare values without leading or trailing
                    ' spaces. Names not present in the sheet are skipped, and DBNull cells are
                    ' left as they are.
                    For Each row As DataRow In Datatable.Rows
                        For Each col As String In TextColumns
                            If Datatable.Columns.Contains(col) Then
                                If Not IsDBNull(row(col)) Then
                                    ' Each trimmed string is written back into the same DataTable,
                                    ' so every later view, filter and DoCalculate read sees the
                                    ' trimmed value. Example: a Supplier ID cell of ' S001 '
                                    ' becomes 'S001' before the supplier lookup.
                                    row(col) = row(col).ToString().Trim()
                                End If
                            End If

                        Next
                    Next

                End If

                'Check Required Columns
                Dim ErrorColumnNotFoundList As New List(Of String)
                ' Runs even when the sheet could not be read. A Nothing dataset, or one without
                ' tables, makes IsValidExcelColumns return False. The file then goes to Error with
                ' an empty list of missing columns.
                If IsValidExcelColumns(ExcelData, ErrorColumnNotFoundList) = False Then
                    ' The report starts with a blank line, then the file path, a line break and
                    ' the heading. Each missing column name follows on its own line.
                    ErrList.AppendLine()
                    ErrList.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", singleFileToImport, vbNewLine))

                    ' The same report goes into SyncErrorLog line by line, so the run's error log
                    ' names the file and each missing column.
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", singleFileToImport, vbNewLine))
                    For Each ColNoFound As String In ErrorColumnNotFoundList
                        ErrList.AppendLine(String.Format("{0}", ColNoFound))
                        SyncErrorLog.AppendLine(String.Format("{0}", ColNoFound))
                    Next
                    DoAddLog(ErrList.ToString)

                    ' The folder is created on first use. This call is outside the inner Try, so a
                    ' failure to create the folder ends the whole run through the outer Catch.
                    If Not Directory.Exists(FFilePathError) Then
                        Directory.CreateDirectory(FFilePathError)
                    End If
                    Try
                        ' A move is a copy with overwrite followed by a delete, so a file of the
                        ' same name already in Error is replaced. If the copy fails, the original
                        ' stays in place. If only the delete fails, the file exists in both
                        ' folders and is read again next run.
                        IO.File.Copy(singleFileToImport, Path.Combine(FFilePathError, Path.GetFileName(singleFileToImport)), True)
                        IO.File.Delete(singleFileToImport)
                    Catch ex As Exception
                        ' A failed move leaves the source file in the import folder, so it is read
                        ' and rejected again on the next run. The run itself goes on with the next
                        ' file.
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", FFilePathError, ex.Message))
                    End Try
                    ' No document is created from this file. The flag only makes the run end as
                    ' Failed.
                    isMoveFileToProcessed = True

                Else
                    ' Reaching this branch means Tables(0) exists and has every expected column.
                    Dim dt As New DataView(ExcelData.Tables(0))
                    ' Only the Location ID column is projected, so the distinct set counts each
                    ' location value once, whatever the other columns hold.
                    Dim col() As String = {"Location ID"}
                    ' ToTable with distinct True gives each Location ID once, so each location is
                    ' looked up once per file however many rows use it.
                    Dim PROCESSED_dt As DataTable = dt.ToTable(True, col)
                    Dim sb As New StringBuilder

                    For Each dr As DataRow In PROCESSED_dt.Rows
                        ' A blank Location ID cell gives an empty string here, and that empty ID
                        ' is looked up like any other value.
                        Dim LocationID As String = dr("Location ID").ToString()

                        ' Every distinct location is checked even after one has failed, so the log
                        ' lists all unknown locations of the file at once.
                        If SmartIntegrationLib.IsLocationExists(LocationID, myDBConnection) = False Then
                            DoAddLog(String.Format("Location ID: {0} not found.", LocationID))
                            sb.AppendLine(String.Format("Location ID: {0} not found.", LocationID))
                            SyncErrorLog.AppendLine(String.Format("Location ID: {0} not found.", LocationID))
                            ' A file with an unknown location is neither processed nor moved. It
                            ' stays in the import folder and is read again on the next run.
                            ' SyncStatus is reset at the start of each file.
                            SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next

                    ' Suppliers are checked only when every location was found. A file with both
                    ' kinds of error reports its locations on this run and its suppliers only
                    ' after the locations are fixed.
                    If SyncStatus <> SyncStatusEnum.Failed Then

                        ' A fresh view on the same first table. The location table above cannot be
                        ' reused, because it holds only the one column it was projected on.
                        Dim dts As New DataView(ExcelData.Tables(0))
                        Dim cols() As String = {"Supplier ID"}
                        ' Each Supplier ID is looked up once per file, however many rows use it.
                        Dim PROCESSED_dts As DataTable = dts.ToTable(True, cols)
                        Dim sbs As New StringBuilder

                        For Each drs As DataRow In PROCESSED_dts.Rows
                            ' As with locations, an empty cell becomes an empty Supplier ID and is
                            ' looked up as such.
                            Dim SupplierID As String = drs("Supplier ID").ToString()

                            ' All distinct suppliers are checked before the decision below, so
                            ' every unknown supplier is reported in one pass. A file that fails
                            ' here is neither processed nor moved and stays in the import folder
                            ' for the next run.
                            If SmartIntegrationLib.IsSupplierExists(SupplierID, myDBConnection) = False Then
                                DoAddLog(String.Format("Supplier ID: {0} not found.", SupplierID))
                                sbs.AppendLine(String.Format("Supplier ID: {0} not found.", SupplierID))
                                SyncErrorLog.AppendLine(String.Format("Supplier ID: {0} not found.", SupplierID))
                                ' A failed supplier, like a failed location, leaves the file in
                                ' place. It later marks the run through the check at the end of
                                ' the file's iteration.
                                SyncStatus = SyncStatusEnum.Failed
                            End If
                        Next

                        ' Reached only when every location and every supplier of the file exists.
                        ' From here, documents are created, and the file is then copied to
                        ' Processed or Error, unless an exception ends the run first.
                        If SyncStatus <> SyncStatusEnum.Failed Then

                            ' Field(Of String) needs the Document Number column to hold strings.
                            ' If the spreadsheet reader typed the column as a number, this throws
                            ' InvalidCastException and ends the run through the outer Catch.
                            ' Distinct keeps the order in which numbers first appear.
                            Dim myINvoiceDocNumber As List(Of String) = ExcelData.Tables(0).Rows.Cast(Of DataRow)().Select(Function(row) row.Field(Of String)("Document Number")).Distinct().ToList()
                            ' i counts documents for the progress text, including those skipped as
                            ' existing or as duplicates.
                            Dim i As Integer = 0
                            Dim total As Integer = myINvoiceDocNumber.Count

                            ' Each document number is checked, built, saved and posted before the
                            ' next one starts. A failure in a later document does not undo an
                            ' earlier one.
                            For Each DocNo As String In myINvoiceDocNumber
                                i += 1
                                ' Example: the third of ten document numbers shows Processing
                                ' document: <number> [3/10 documents].
                                lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", DocNo, i.ToString("n0"), total.ToString("n0"))
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                ' Skipping documents already in the database makes a rerun of the
                                ' same file leave earlier documents alone. Only new document
                                ' numbers are created.
                                If SmartIntegrationLib.IsExists_AcSupInvoiceMID(DocNo, myDBConnection) = False Then
                                    ' From here the document passes through filter, header
                                    ' grouping, duplicate check, DoCalculate, save and post, in
                                    ' that order.
                                    DoAddLog(String.Format("Creating New Document: {0}", DocNo))
                                    Application.DoEvents()
                                    '// Generate Details List
                                    Dim dtDocDetails As New DataView(ExcelData.Tables(0))
                                    ' The same SQLCmd filter selects the detail rows again inside
                                    ' the loop below, so both views hold the rows of this document
                                    ' number only.
                                    Dim SQLCmd As New SymeTra("[Document Number] = @DocumentNumber#s")
                                    SQLCmd.SetParameter("DocumentNumber", DocNo, True)
                                    ' RowFilter takes the expression text built from the template
                                    ' and DocNo. This view therefore shows only the rows whose
                                    ' Document Number equals the current number.
                                    dtDocDetails.RowFilter = SQLCmd.GenerateScript(False)

                                    '// Generate Master
                                    Dim col1() As String = {"Document Number", "Document Date", "Supplier ID", "Supplier Name", "Document Reference", "Document Remark", "Location ID", "Currency Rate"}
                                    ' False keeps every matching row rather than distinct values:
                                    ' one row per detail line, each carrying only the header
                                    ' columns. The grouping that follows reduces them to one row
                                    ' per pair of Document Number and Document Date.
                                    Dim MASTER_dt As DataTable = dtDocDetails.ToTable(False, col1)

                                    'Remove duplicate Document Number
                                    Dim GroupMaster = MASTER_dt.AsEnumerable().GroupBy(Function(row) New With {Key .AcSupInvoiceMID = row("Document Number"), Key .DocumentDate = row("Document Date")}).Select(Function(grp) grp.First())

                                    ' CopyToDataTable throws InvalidOperationException on an empty
                                    ' sequence, so this relies on the filter matching at least one
                                    ' row.
                                    MASTER_dt = GroupMaster.CopyToDataTable()

                                    '// Check Duplicate AcSupInvoiceMID within the Excel
                                    If MASTER_dt.Rows.Count > 1 Then
                                        ' Duplicate found
                                        DoAddLog("----------------------------------------------------------------------------------------------------")
                                        ' More than one row here means the rows of this number
                                        ' carry different Document Date values. Rows that differ
                                        ' only in supplier, location, reference, remark or rate
                                        ' were already collapsed to the first such row, so those
                                        ' differences do not stop the import.
                                        DoAddLog(String.Format("Record skipped due to Duplicate AcSupInvoiceMID within the Excel: {0}", DocNo))
                                        DoAddLog("----------------------------------------------------------------------------------------------------" + vbNewLine)
                                        Application.DoEvents()
                                        ' The file is copied to Processed but left in the import
                                        ' folder, and the run ends as Failed.
                                        isMoveFileToProcessed = True
                                        ' DoCalculate is not called for this document, so nothing
                                        ' is saved or posted for it. The remaining document
                                        ' numbers of the file are still processed.
                                        isMoveFileToProcessedInFile = True
                                    Else
                                        '// No Duplicate Found. Proceed to the Document Creation
                                        For Each dr As DataRow In MASTER_dt.Rows
                                            ' These values are only logged. DoCalculate reads the
                                            ' header fields from MASTER_dt itself.
                                            Dim DocDate As String = dr("Document Date").ToString()
                                            ' AcTermID is fixed to CASH here and in DoCalculate.
                                            ' The file has no term column.
                                            Dim AcSupplierID As String = dr("Supplier ID").ToString()
                                            Dim AcTermID As String = "CASH"
                                            Dim DocRefNo As String = dr("Document Reference").ToString()
                                            Dim DocRemark As String = dr("Document Remark").ToString()

                                            ' The logged values come from the single grouped row,
                                            ' which is the first row of the document. Where rows
                                            ' of one document differ in supplier, reference or
                                            ' remark, only the first row's values are logged and
                                            ' later used.
                                            DoAddLog(String.Format("Document Date: {0}", DocDate))
                                            DoAddLog(String.Format("Supplier ID : {0}", AcSupplierID))
                                            DoAddLog(String.Format("AcTerm ID : {0}", AcTermID))
                                            DoAddLog(String.Format("Document Reference : {0}", DocRefNo))
                                            DoAddLog(String.Format("Document Remark : {0}", DocRemark))
                                            Application.DoEvents()


                                            '// Generate Details
                                            Dim dt1 As New DataView(ExcelData.Tables(0))
                                            ' Filtered a second time, from a new view over the
                                            ' full table. The result holds the same rows as
                                            ' dtDocDetails, because the filter text is the same.
                                            dt1.RowFilter = SQLCmd.GenerateScript(False)
                                            Dim col2() As String = {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "TaxAmt", "Amount", "Classification"}
                                            ' False keeps every row, so two identical detail lines
                                            ' stay as two invoice lines.
                                            Dim Details_dt As DataTable = dt1.ToTable(False, col2)

                                            ' This loop only writes the lines to the log. The
                                            ' invoice lines are built from Details_dt again in
                                            ' DoCalculate. Stock ID and UOM ID are never read
                                            ' here, so they always appear blank in the log. The
                                            ' file's Amount column is logged but not used for any
                                            ' total.
                                            Dim ItemNo As Integer = 0
                                            ' One log block per detail row, numbered from 1.
                                            ' DoCalculate walks the same Details_dt and numbers
                                            ' lines the same way, so ItemNo in the log matches
                                            ' ItemNo in the saved lines.
                                            For Each dr2 As DataRow In Details_dt.Rows
                                                ItemNo += 1
                                                Dim AcStockID As String = String.Empty
                                                Dim AcUOMID As String = String.Empty

                                                Dim DocRemark1 As String = dr2("Item Remark 1").ToString()
                                                Dim Quantity As Decimal = 0
                                                Dim UnitPrice As Decimal = 0
                                                Dim DiscAmt As Decimal = 0
                                                Dim isTaxable As Boolean = False
                                                Dim TaxAmt As Decimal = 0
                                                Dim Amount As Decimal = 0
                                                ' Classification is read as text and logged as is.
                                                ' DoCalculate stores the same text as the e-invoice
                                                ' item classification of the line.
                                                Dim EInvClassification As String = dr2("Classification").ToString()

                                                ' DBNull.ToString() is an empty string, so blank
                                                ' cells keep the value 0. Non-numeric text makes
                                                ' Convert.ToDecimal throw, which stops the run
                                                ' through the outer Catch. Numbers stored as text
                                                ' are parsed with the current culture.
                                                If Not String.IsNullOrEmpty(dr2("TaxAmt").ToString()) Then
                                                    ' Because this parsing runs before DoCalculate, a
                                                    ' bad numeric cell stops the run here, before
                                                    ' anything for this document is saved. DoCalculate
                                                    ' repeats the same conversions on the same cells.
                                                    TaxAmt = Convert.ToDecimal(dr2("TaxAmt"))
                                                End If

                                                If Not String.IsNullOrEmpty(dr2("Quantity").ToString()) Then
                                                    Quantity = Convert.ToDecimal(dr2("Quantity"))
                                                End If
                                                If Not String.IsNullOrEmpty(dr2("Unit Price").ToString()) Then
                                                    UnitPrice = Convert.ToDecimal(dr2("Unit Price"))
                                                End If
                                                If Not String.IsNullOrEmpty(dr2("Discount").ToString()) Then
                                                    DiscAmt = Convert.ToDecimal(dr2("Discount"))
                                                End If
                                                If Not String.IsNullOrEmpty(dr2("Amount").ToString()) Then
                                                    Amount = Convert.ToDecimal(dr2("Amount"))
                                                End If

                                                DoAddLog(String.Format("   Item No: {0}", ItemNo.ToString()))
                                                DoAddLog(String.Format("   Stock ID: {0}", AcStockID))
                                                DoAddLog(String.Format("   UOM ID: {0}", AcUOMID))
                                                DoAddLog(String.Format("   Item Remark 1 : {0}", DocRemark1))
                                                ' N0 shows whole numbers only, so a fractional
                                                ' quantity looks rounded in the log while
                                                ' DoCalculate uses the full value.
                                                DoAddLog(String.Format("   Quantity : {0}", Quantity.ToString("N0")))
                                                ' N2 rounds to two decimal places for display only.
                                                ' Unit Price and Discount keep their full precision
                                                ' in the values DoCalculate reads.
                                                DoAddLog(String.Format("   Unit Price : {0}", UnitPrice.ToString("N2")))
                                                DoAddLog(String.Format("   Discount : {0}", DiscAmt.ToString("N2")))
                                                DoAddLog(String.Format("   Amount : {0}", Amount.ToString("N2")))
                                                DoAddLog(String.Format("   Classification : {0}", EInvClassification))
                                                Application.DoEvents()

                                            Next


                                            '*** BEGIN SECTION: Calculate Amount

                                            Dim myAcSupInvoiceM As New SmartAcc.DynaMod.Models.AcSupInvoiceM
                                            ' Empty objects passed by reference. DoCalculate
                                            ' replaces both with the header and lines it builds,
                                            ' and after a zero rate they come back still empty.
                                            Dim myAcSupInvoiceD As New List(Of SmartAcc.DynaMod.Models.AcSupInvoiceD)

                                            ' myError receives the exception message when
                                            ' DoCalculate fails for any reason other than a zero
                                            ' rate.
                                            Dim IsExecuteDoCalculate As Boolean = False
                                            Dim myError As String = String.Empty

                                            ' MASTER_dt has exactly one row here, because more
                                            ' than one row takes the duplicate branch. DoCalculate
                                            ' therefore builds one header with all lines of
                                            ' Details_dt.
                                            IsExecuteDoCalculate = DoCalculate(MASTER_dt, Details_dt, myAcSupInvoiceM, myAcSupInvoiceD, myCompanySetting, myEInvoiceApiClient, myError)

                                            '*** END SECTION: Calculate Amount

                                            If isHasError = True Then
                                                ' This test must run before the IsExecuteDoCalculate
                                                ' check. A zero rate also makes DoCalculate return
                                                ' False, and without the Exit For below the Throw
                                                ' would end the whole run instead of sending the
                                                ' file to Error.
                                                DoAddLog("----------------------------------------------------------------------------------------------------")
                                                DoAddLog(ErrorMsg)
                                                DoAddLog("----------------------------------------------------------------------------------------------------" + vbNewLine)
                                                ' Cleared right after logging, so the next
                                                ' document's DoCalculate starts with both fields
                                                ' empty.
                                                isHasError = False
                                                ErrorMsg = ""

                                                isMoveToError = True
                                                ' Exit For leaves only the loop over MASTER_dt rows,
                                                ' not the loop over document numbers. The remaining
                                                ' documents of this file are still saved and posted,
                                                ' and the whole file then goes to the Error folder,
                                                ' because isMoveToError stays True until the move
                                                ' after the document loop.
                                                Exit For

                                            End If

                                            ' Reached after a successful DoCalculate or after an
                                            ' exception inside it. The zero-rate case never gets
                                            ' here, because of the Exit For above.
                                            If IsExecuteDoCalculate = False Then
                                                ' Throwing here goes to the Catch at the end of
                                                ' DoSyncData, so the run stops. Later documents and
                                                ' files are not processed and the current file is
                                                ' not moved. Documents already saved and posted in
                                                ' this run stay in the database.
                                                Throw New Exception(myError)
                                            End If

                                            ' Example: Saving document: <number>..., then Posting
                                            ' document: <number>... once the save has committed.
                                            lblProgress.Text = String.Format("Saving document: {0}...", DocNo)
                                            DoAddLog(lblProgress.Text)
                                            Application.DoEvents()
                                            ' myErr collects the exception message from
                                            ' DoSaveToDatabase. A failure ends the run with that
                                            ' message in SyncErrorLog.
                                            Dim myErr As String = String.Empty
                                            ' The header and its lines are saved before posting.
                                            ' If DoPostingTransaction then fails, the saved
                                            ' document stays unposted and the run stops. On a
                                            ' later run, IsExists_AcSupInvoiceMID decides whether
                                            ' it is skipped or created again.
                                            If DoSaveToDatabase(myAcSupInvoiceM, myAcSupInvoiceD, myErr, MASTER_dt) = False Then
                                                ' The header and its lines are written in one
                                                ' transaction, so a failure here leaves neither in
                                                ' the database. The file stays in place, and the
                                                ' document is created afresh on a later run.
                                                Throw New Exception(myErr)

                                            End If

                                            ' Posting runs only after the save has committed. It
                                            ' works on the saved row, found by its document
                                            ' number.
                                            lblProgress.Text = String.Format("Posting document: {0}...", DocNo)
                                            DoAddLog(lblProgress.Text)
                                            Application.DoEvents()
                                            Dim mySPErr As String = String.Empty
                                            If DoPostingTransaction(myAcSupInvoiceM, mySPErr) = False Then
                                                Throw New Exception(mySPErr)
                                            End If

                                        Next
                                    End If


                                Else
                                    ' Documents already in the database are neither updated nor
                                    ' posted again. The file can still move to Processed
                                    ' afterwards.
                                    DoAddLog(String.Format("Record skipped due to Document already exists: {0}", DocNo))
                                    Application.DoEvents()
                                End If
                            Next

                            ' isMoveToError is set only after a zero currency rate in DoCalculate.
                            ' It is cleared after the move so that the next file starts without
                            ' it.
                            If isMoveToError = True Then
                                ' The file counts as an error file for the run status, even though
                                ' its other documents may have been saved and posted.
                                isMoveFileToProcessed = True
                                '// Move to Error
                                If Not Directory.Exists(FFilePathError) Then
                                    Directory.CreateDirectory(FFilePathError)
                                End If
                                Try
                                    IO.File.Copy(singleFileToImport, Path.Combine(FFilePathError, Path.GetFileName(singleFileToImport)), True)
                                    ' Runs only after the copy succeeds. A copy failure jumps to
                                    ' the Catch and leaves the source in place.
                                    IO.File.Delete(singleFileToImport)
                                Catch ex As Exception
                                    SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", FFilePathError, ex.Message))
                                End Try
                                isMoveToError = False

                            Else

                                '// Move to Processed - Business as usual
                                If Not Directory.Exists(FFilePathProcessed) Then
                                    Directory.CreateDirectory(FFilePathProcessed)
                                End If
                                Try
                                    ' True overwrites an earlier copy of the same name in
                                    ' Processed, so reprocessing a file replaces its archived
                                    ' copy.
                                    IO.File.Copy(singleFileToImport, Path.Combine(FFilePathProcessed, Path.GetFileName(singleFileToImport)), True)
                                    ' The source file is deleted only when no duplicate document
                                    ' has been met in this file. Otherwise the copy in
                                    ' Processed and the original both remain, and the original is
                                    ' read again on the next run.
                                    If isMoveFileToProcessedInFile = False Then IO.File.Delete(singleFileToImport)

                                Catch ex As Exception
                                    ' A failed move to Processed is written to SyncErrorLog as
                                    ' well, and fails the file.
                                    DoAddLog(ex.Message)
                                    SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", FFilePathProcessed, ex.Message))
                                    ' Setting Failed here feeds the check at the end of this
                                    ' file's iteration, which marks the whole run as failed.
                                    SyncStatus = SyncStatusEnum.Failed
                                    Application.DoEvents()
                                End Try
                            End If


                        End If


                    End If

                End If

                ' Any file whose SyncStatus ended Failed marks the run, whether from a lookup
                ' check or from a failed move to Processed.
                If SyncStatus = SyncStatusEnum.Failed Then isMoveFileToProcessed = True
            Next

            ' Reached only when no exception escaped the file loop. The status chosen here
            ' replaces whatever value SyncStatus took inside the loop; isMoveFileToProcessed is
            ' set by a duplicate document and by any file that fails its checks or goes to Error.
            If isMoveFileToProcessed = False Then
                ' No file had a problem, so the run reports Success.
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                SyncStatus = SyncStatusEnum.Success
            Else
                ' At least one file was rejected, left in place, only copied, or sent to Error.
                ' The documents that did succeed stay saved and posted.
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' An exception ends processing where it was thrown. Files not yet reached stay in the
            ' import folder, the current file is not moved, and the message goes to SyncErrorLog.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            ' Only ex.Message is kept. The exception type and stack are not logged.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()

        End Try
    End Sub

    ''' <summary>
    ''' Builds one AcSupInvoiceM and its AcSupInvoiceD list from the header rows and all detail
    ''' rows. On an exception it returns False with paramError set. A zero currency rate also
    ''' returns False, but leaves paramError unchanged and sets isHasError instead. Every header row
    ''' is given all the detail rows. With several header rows, the outputs hold the last one.
    ''' </summary>
    Private Function DoCalculate(paramCusInvoiceM As DataTable, paramCusInvoiceD As DataTable, ByRef paramAcSupInvoiceM As SmartAcc.DynaMod.Models.AcSupInvoiceM, ByRef paramAcSupInvoiceD As List(Of SmartAcc.DynaMod.Models.AcSupInvoiceD), paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' Stays False unless the loop over header rows ends without an exception.
        Dim FResult As Boolean = False
        '=================================
        ' Quantity x 
        ' UnitPrice = Amount
        ' Discount Type 
        ' Discount Amount
        ' Net Amount 
        ' CurrencyRate 
        ' Local Amount
        '=================================

        Dim myCompanySetting As SmartCompanySystemSetting = paramCompanySetting

        ' Everything that can throw is inside this Try: date and rate parsing, supplier loading
        ' and line arithmetic. The caller therefore sees a Boolean and a message rather than an
        ' exception.
        Try

            ' Every header and line built in this call carries the same fixed user name in
            ' CreateBy and EditBy.
            Dim Username As String = "SMART"
            ' One timestamp is taken per call, so CreateDate and EditDate match across the header
            ' and all its lines.
            Dim ServerDateTime As DateTime = Now

            ' Each iteration starts from fresh header and line objects, so nothing from an earlier
            ' header row carries into the next.
            For Each drMaster As DataRow In paramCusInvoiceM.Rows

                ' The company comes from the task, not from the file, and is stamped on the header
                ' and every line.
                Dim FComityID As String = AcCompanyID
                ' The Document Number becomes the header key, the supplier invoice number and the
                ' e-invoice document number.
                Dim FAcSupInvoiceMID As String = drMaster("Document Number").ToString()
                ' The cell text must be exactly yyyy-MM-dd. If the reader returns the cell as a
                ' DateTime, ToString uses the current culture's format and ParseExact throws
                ' FormatException. DoCalculate then returns False and the caller stops the run.
                Dim DocDate As Date = Date.ParseExact(drMaster("Document Date").ToString(), "yyyy-MM-dd", CultureInfo.InvariantCulture)
                ' The file's Location ID goes to the header only. Lines take the company's
                ' location from the settings.
                Dim FAcLocationID As String = drMaster("Location ID").ToString()
                Dim FAcSupplierID As String = drMaster("Supplier ID").ToString()
                Dim FAcTermID As String = "CASH"
                Dim FRefDocumentNo As String = drMaster("Document Reference").ToString
                Dim FDocumentRemark As String = drMaster("Document Remark").ToString

                ' CDec parses the text with the current culture. An empty or non-numeric cell
                ' throws, and DoCalculate returns False.
                Dim FCurrencyRate As Decimal = CDec(drMaster("Currency Rate").ToString)

                ' Leaving here skips the assignment of the outputs, so the caller's header and
                ' lines stay empty. DoSyncData checks isHasError before anything is saved.
                If FCurrencyRate = 0 Then
                    ' Exit Function returns the function's own implicit value, which is never
                    ' assigned and so is False. FResult plays no part in this exit.
                    isHasError = True
                    ErrorMsg = "Currency Rate cannot be 0. Import failed."
                    Exit Function
                End If

                Dim myPurchaseGroupID As String = String.Empty

#Region "Instantiate object"
                Dim myAcSupInvoiceM As New SmartAcc.DynaMod.Models.AcSupInvoiceM
                Dim myAcSupInvoiceD As New List(Of SmartAcc.DynaMod.Models.AcSupInvoiceD)

                Dim myEInvoiceAPI As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                ' The supplier record is loaded on the shared myConnection. It supplies the
                ' currency, the self-billed flag and the supplier-side e-invoice details used
                ' below.
                Dim myAcSupplier As New AcSupplier(FAcSupplierID, myConnection)

#End Region

#Region "AcSupInvoiceM"

                myAcSupInvoiceM.AcSupInvoiceMID = FAcSupInvoiceMID
                myAcSupInvoiceM.AcSupplierID = FAcSupplierID
                myAcSupInvoiceM.AcLocationID = FAcLocationID
                myAcSupInvoiceM.DocumentDate = DocDate
                myAcSupInvoiceM.AcTermID = FAcTermID
                ' No delivery order number comes from the file, so it is stored empty.
                myAcSupInvoiceM.SupplierDONumber = String.Empty
                myAcSupInvoiceM.SupplierInvoiceNumber = FAcSupInvoiceMID
                ' These totals start at zero and are overwritten from the line sums in the update
                ' region near the end of the loop.
                myAcSupInvoiceM.DocumentItemGrossTotal = 0
                myAcSupInvoiceM.DocumentItemDiscountTotal = 0
                myAcSupInvoiceM.DocumentItemTaxTotal = 0
                myAcSupInvoiceM.DocumentItemTotalPrice = 0
                myAcSupInvoiceM.DocumentDiscountType = String.Empty
                myAcSupInvoiceM.DocumentDiscountAmount = 0
                myAcSupInvoiceM.DocumentNetAmount = 0
                myAcSupInvoiceM.DocumentCentBalance = 0
                myAcSupInvoiceM.DocumentFinalAmount = 0
                ' The currency comes from the supplier master, not from the file. The file
                ' supplies only the rate.
                myAcSupInvoiceM.AcCurrencyID = myAcSupplier.AcCurrencyID
                ' The file's rate is used as given, with no lookup. Every line copies it and
                ' multiplies by it for the local amounts.
                myAcSupInvoiceM.CurrencyRate = FCurrencyRate
                myAcSupInvoiceM.DocumentLocalItemTaxTotal = 0
                myAcSupInvoiceM.DocumentLocalItemTotalPrice = 0
                myAcSupInvoiceM.DocumentLocalDiscountAmount = 0
                myAcSupInvoiceM.DocumentLocalNetAmount = 0
                myAcSupInvoiceM.DocumentLocalCentBalance = 0
                myAcSupInvoiceM.DocumentLocalFinalAmount = 0
                myAcSupInvoiceM.RefDocumentNo = FRefDocumentNo
                myAcSupInvoiceM.DocumentRemark = FDocumentRemark
                myAcSupInvoiceM.ExtraRemark1 = String.Empty
                myAcSupInvoiceM.ExtraRemark2 = String.Empty
                myAcSupInvoiceM.ExtraRemark3 = String.Empty
                myAcSupInvoiceM.ExtraRemark4 = String.Empty
                myAcSupInvoiceM.DocumentNote = String.Empty
                ' New invoices are stored as not cancelled.
                myAcSupInvoiceM.IsCancel = "N"

                myAcSupInvoiceM.CreateBy = Username
                myAcSupInvoiceM.CreateDate = ServerDateTime
                myAcSupInvoiceM.EditBy = Username
                myAcSupInvoiceM.EditDate = ServerDateTime
                ' Stamp starts at 0 on the header and on every line.
                myAcSupInvoiceM.Stamp = 0
                myAcSupInvoiceM.DocumentIsGSTSelfBilled = "N"
                myAcSupInvoiceM.DocumentGSTSelfBilledApprovalNumber = String.Empty
                myAcSupInvoiceM.ImportDeclarationNumber = String.Empty
                myAcSupInvoiceM.AcCompanyID = FComityID
                ' GST is switched off on the header. The GST-named fields below still receive
                ' amounts, because they are filled from the line sums.
                myAcSupInvoiceM.IsEnableGST = "N"
                myAcSupInvoiceM.DocumentItemGrossTotalWithGST = 0
                myAcSupInvoiceM.DocumentItemGrossTotalWithoutGST = 0
                myAcSupInvoiceM.DocumentItemDiscountAmountWithGST = 0
                myAcSupInvoiceM.DocumentItemDiscountAmountWithoutGST = 0
                myAcSupInvoiceM.DocumentItemTotalPriceWithGST = 0
                myAcSupInvoiceM.DocumentItemTotalPriceWithoutGST = 0
                myAcSupInvoiceM.DocumentItemGSTAmount = 0
                myAcSupInvoiceM.DocumentItemLocalGSTAmount = 0
                myAcSupInvoiceM.DocumentLocalItemGrossTotal = 0
                myAcSupInvoiceM.DocumentLocalItemGrossTotalWithGST = 0
                myAcSupInvoiceM.DocumentLocalItemGrossTotalWithoutGST = 0
                myAcSupInvoiceM.DocumentLocalItemDiscountTotalWithGST = 0
                myAcSupInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = 0
                ' Account numbers, department and job come from the company settings. The file
                ' carries none of them.
                myAcSupInvoiceM.AccountNoTrade = myCompanySetting.AccountNoTradeCreditorControl
                myAcSupInvoiceM.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                myAcSupInvoiceM.AcAccountJobID = myCompanySetting.AcAccountJobID
                myAcSupInvoiceM.AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
                myAcSupInvoiceM.AccountNoTax = myCompanySetting.AccountNoSalesTax
                myAcSupInvoiceM.DocumentItemGSTAdjustmentAmount = 0
                myAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount = 0
                myAcSupInvoiceM.DocumentItemGSTSystemAmount = 0
                myAcSupInvoiceM.DocumentItemLocalGSTSystemAmount = 0
                ' The document-discount tax ID is taken from the settings, though the document
                ' discount itself is always 0 in this import.
                myAcSupInvoiceM.AcTaxIDDocumentDiscount = myCompanySetting.AcTaxIDPurchaseStandardRate
                myAcSupInvoiceM.DocumentDiscountIsGSTInclusive = "Y"
                myAcSupInvoiceM.DocumentDiscountGSTPercent = 0
                myAcSupInvoiceM.DocumentDiscountGSTAmount = 0
                myAcSupInvoiceM.DocumentLocalDiscountGSTAmount = 0
                myAcSupInvoiceM.DocumentDiscountAmountWithGST = 0
                myAcSupInvoiceM.DocumentDiscountAmountWithoutGST = 0
                myAcSupInvoiceM.DocumentLocalDiscountAmountWithGST = 0
                myAcSupInvoiceM.DocumentLocalDiscountAmountWithoutGST = 0
                myAcSupInvoiceM.DocumentTotalGSTAmount = 0
                myAcSupInvoiceM.DocumentTotalLocalGSTAmount = 0
                myAcSupInvoiceM.AccountNoGSTForDiscount = myCompanySetting.AccountNoGSTInputControl
                myAcSupInvoiceM.IsDeferredGST = "N"
                ' The GST document date equals the document date from the file.
                myAcSupInvoiceM.GSTDocumentDate = DocDate
                ' Every imported header is put in the purchase group SYSTEM.
                myAcSupInvoiceM.AcPurchaseGroupMID = "SYSTEM"
                myAcSupInvoiceM.DocumentItemGSTAdjustmentAmount_SRCA_C = 0
                myAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount_SRCA_C = 0
                myAcSupInvoiceM.SSTExemptionCertNumber = String.Empty
                myAcSupInvoiceM.IsEnableSVT = "N"
                myAcSupInvoiceM.IsEnableSLT = "N"
                ' The e-invoice flag depends on each document's date, so documents in one file can
                ' differ.
                If myCompanySetting.IsEInvoiceMYSEffective(DocDate) = True Then
                    ' Y when the settings treat e-invoicing as effective on the document's date, N
                    ' otherwise.
                    myAcSupInvoiceM.IsEnableEInvoiceMYS = "Y"
                Else
                    myAcSupInvoiceM.IsEnableEInvoiceMYS = "N"
                End If
                ' Imported invoices start in the Ready to Submit flow with empty status fields.
                ' Nothing in this class submits them.
                myAcSupInvoiceM.AcEInvoiceDocumentFlowID = "Ready to Submit"
                myAcSupInvoiceM.AcEInvoiceDocumentStatusID = String.Empty
                myAcSupInvoiceM.AcEInvoiceDocumentOverallStatusID = String.Empty
                ' The consolidated and eligibility dates start as Nothing, and DoSaveToDatabase
                ' writes them as NULL.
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
                ' Imported invoices are never marked as consolidated.
                myAcSupInvoiceM.IsConsolidatedEInvoice = "N"
                myAcSupInvoiceM.EInvoiceDocumentNumber_Consolidated = Nothing
                ' Only the exact value N counts as not self-billed. In that case the supplier-side
                ' e-invoice party details are the company's own registration. Any other value,
                ' including an empty one, uses the supplier's own details. The same test chooses
                ' the document type further down.
                If myAcSupplier.EInvoiceIsSelfBilledSupplier = "N" Then
                    ' In this branch, the company's own registration name, TIN and numbers fill
                    ' the supplier-side fields.
                    myAcSupInvoiceM.EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName
                    myAcSupInvoiceM.EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN
                    myAcSupInvoiceM.EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber
                    myAcSupInvoiceM.EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY
                    myAcSupInvoiceM.EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail
                    myAcSupInvoiceM.AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID
                    myAcSupInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription
                    ' An empty SST or tourism tax number is stored as NA in this branch and on the
                    ' buyer side. The supplier branch copies the supplier's values as they are.
                    If String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) = False Then
                        myAcSupInvoiceM.EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
                    Else
                        myAcSupInvoiceM.EInvoiceRegSSTNumber_Supplier = "NA"
                    End If
                    If String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) = False Then
                        myAcSupInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
                    Else
                        myAcSupInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                    End If
                    ' The address lines, state, country and contact number follow the same choice
                    ' as the names above.
                    myAcSupInvoiceM.EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0
                    myAcSupInvoiceM.EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1
                    myAcSupInvoiceM.EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2
                    myAcSupInvoiceM.EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone
                    myAcSupInvoiceM.EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName
                    myAcSupInvoiceM.AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID
                    myAcSupInvoiceM.AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID
                    myAcSupInvoiceM.EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber
                Else
                    myAcSupInvoiceM.EInvoiceRegName_Supplier = myAcSupplier.EInvoiceRegName
                    myAcSupInvoiceM.EInvoiceRegTIN_Supplier = myAcSupplier.EInvoiceRegTIN
                    myAcSupInvoiceM.EInvoiceRegNumber_Supplier = myAcSupplier.EInvoiceRegNumber
                    myAcSupInvoiceM.EInvoiceSupplierRegType = myAcSupplier.EInvoiceRegType
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_NRIC = myAcSupplier.EInvoiceRegNumber_NRIC
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_PASSPORT = myAcSupplier.EInvoiceRegNumber_PASSPORT
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_BRN = myAcSupplier.EInvoiceRegNumber_BRN
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_ARMY = myAcSupplier.EInvoiceRegNumber_ARMY
                    myAcSupInvoiceM.EInvoiceRegEmail_Supplier = myAcSupplier.EInvoiceRegEmail
                    myAcSupInvoiceM.AcEInvoiceSupplierMSICID_Supplier = myAcSupplier.AcEInvoiceSupplierMSICID
                    myAcSupInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier = myAcSupplier.EInvoiceRegBusinessActivityDescription
                    myAcSupInvoiceM.EInvoiceRegSSTNumber_Supplier = myAcSupplier.EInvoiceRegSSTNumber
                    myAcSupInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = myAcSupplier.EInvoiceRegTourismTaxRegNumber
                    myAcSupInvoiceM.EInvoiceAddressLine0_Supplier = myAcSupplier.EInvoiceAddressLine0
                    myAcSupInvoiceM.EInvoiceAddressLine1_Supplier = myAcSupplier.EInvoiceAddressLine1
                    myAcSupInvoiceM.EInvoiceAddressLine2_Supplier = myAcSupplier.EInvoiceAddressLine2
                    myAcSupInvoiceM.EInvoiceAddressPostalZone_Supplier = myAcSupplier.EInvoiceAddressPostalZone
                    myAcSupInvoiceM.EInvoiceAddressCityName_Supplier = myAcSupplier.EInvoiceAddressCityName
                    myAcSupInvoiceM.AcEInvoiceAddressStateID_Supplier = myAcSupplier.AcEInvoiceAddressStateID
                    myAcSupInvoiceM.AcEInvoiceAddressCountryID_Supplier = myAcSupplier.AcEInvoiceAddressCountryID
                    myAcSupInvoiceM.EInvoiceRegContactNumber_Supplier = myAcSupplier.EInvoiceRegContactNumber
                End If
                ' The buyer side is always the company's own registration, whichever branch ran
                ' above.
                myAcSupInvoiceM.EInvoiceRegName_Buyer = myCompanySetting.EInvoiceRegName
                ' Same test as the branch above: N takes the company's flag, and any other value
                ' takes the supplier's.
                myAcSupInvoiceM.EInvoiceSupplierIsMalaysian = If(myAcSupplier.EInvoiceIsSelfBilledSupplier = "N", myCompanySetting.EInvoiceIsMalaysian, myAcSupplier.EInvoiceIsMalaysian)
                myAcSupInvoiceM.EInvoiceRegTIN_Buyer = myCompanySetting.EInvoiceRegTIN
                myAcSupInvoiceM.EInvoiceRegNumber_Buyer = myCompanySetting.EInvoiceRegNumber
                myAcSupInvoiceM.EInvoiceBuyerIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                myAcSupInvoiceM.EInvoiceBuyerRegType = myCompanySetting.EInvoiceRegType
                myAcSupInvoiceM.EInvoiceBuyerRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                myAcSupInvoiceM.EInvoiceBuyerRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                myAcSupInvoiceM.EInvoiceBuyerRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                myAcSupInvoiceM.EInvoiceBuyerRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY
                ' Same NA rule as the company branch above. There is no buyer tourism tax field
                ' here.
                If String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) = False Then
                    myAcSupInvoiceM.EInvoiceRegSSTNumber_Buyer = myCompanySetting.EInvoiceRegSSTNumber
                Else
                    myAcSupInvoiceM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If
                myAcSupInvoiceM.EInvoiceRegEmail_Buyer = myCompanySetting.EInvoiceRegEmail
                myAcSupInvoiceM.EInvoiceAddressLine0_Buyer = myCompanySetting.EInvoiceAddressLine0
                myAcSupInvoiceM.EInvoiceAddressLine1_Buyer = myCompanySetting.EInvoiceAddressLine1
                myAcSupInvoiceM.EInvoiceAddressLine2_Buyer = myCompanySetting.EInvoiceAddressLine2
                myAcSupInvoiceM.EInvoiceAddressPostalZone_Buyer = myCompanySetting.EInvoiceAddressPostalZone
                myAcSupInvoiceM.EInvoiceAddressCityName_Buyer = myCompanySetting.EInvoiceAddressCityName
                myAcSupInvoiceM.AcEInvoiceAddressStateID_Buyer = myCompanySetting.AcEInvoiceAddressStateID
                myAcSupInvoiceM.AcEInvoiceAddressCountryID_Buyer = myCompanySetting.AcEInvoiceAddressCountryID
                myAcSupInvoiceM.EInvoiceRegContactNumber_Buyer = myCompanySetting.EInvoiceRegContactNumber
                ' The only value this method reads from the e-invoice client.
                myAcSupInvoiceM.EInvoiceVersion = myEInvoiceAPI.EInvoiceVersion
                ' Uses the same test that chose the supplier party details above. Only suppliers
                ' whose flag is not N get a document type other than NA.
                If myAcSupplier.EInvoiceIsSelfBilledSupplier = "N" Then
                    myAcSupInvoiceM.AcEInvoiceDocumentTypeID = "NA"
                Else
                    myAcSupInvoiceM.AcEInvoiceDocumentTypeID = "11"  'Self-Billed Invoice
                End If
                ' The e-invoice document number and the supplier invoice number both equal the
                ' file's Document Number.
                myAcSupInvoiceM.EInvoiceDocumentNumber = myAcSupInvoiceM.AcSupInvoiceMID
                ' No original validation UUID and no cancel reason, because an import always
                ' creates a new document.
                myAcSupInvoiceM.EInvoiceValidationUUID_Original = String.Empty
                myAcSupInvoiceM.EInvoiceCancelReason = String.Empty
                ' The e-invoice date is the document date with no time part, since ParseExact on
                ' yyyy-MM-dd gives midnight.
                myAcSupInvoiceM.EInvoiceDate = DocDate
                ' Combines the document date with the clock time of the run. Example: a document
                ' dated D1 and imported at 14:05:09 gets D1 14:05:09.
                myAcSupInvoiceM.EInvoiceDateTime = New DateTime(DocDate.Year, DocDate.Month, DocDate.Day, Now.Hour, Now.Minute, Now.Second)
                myAcSupInvoiceM.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency also comes from the supplier, and the e-invoice rate
                ' equals the file's rate.
                myAcSupInvoiceM.AcEInvoiceCurrencyID = myAcSupplier.AcCurrencyID
                myAcSupInvoiceM.EInvoiceCurrencyRate = FCurrencyRate
                ' No billing frequency or period is set. The period dates are written as NULL.
                myAcSupInvoiceM.AcEInvoiceBillingFrequencyID = String.Empty
                myAcSupInvoiceM.EInvoiceBillingPeriodStartDate = Nothing
                myAcSupInvoiceM.EInvoiceBillingPeriodEndDate = Nothing
                ' The document-level tax type uses the same fixed code as FTaxToProcess on every
                ' line.
                myAcSupInvoiceM.AcEInvoiceItemTaxTypeID_Document = "06"
                ' Per-tax-type and exemption amounts start at 0. The update region later sets the
                ' exemption details to an empty string.
                myAcSupInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcSupInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myAcSupInvoiceM.EInvoiceDocumentTaxExemptionDetails = Nothing
                myAcSupInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' The e-invoice totals start at 0 and are recomputed from the line sums in the
                ' update region.
                myAcSupInvoiceM.EInvoiceTotalExcludingTax = 0
                myAcSupInvoiceM.EInvoiceTotalIncludingTax = 0
                myAcSupInvoiceM.EInvoiceTotalNetAmount = 0
                myAcSupInvoiceM.EInvoiceTotalDiscountValue = 0
                myAcSupInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                myAcSupInvoiceM.EInvoiceTotalTaxAmount = 0
                myAcSupInvoiceM.EInvoiceTotalPayableAmount = 0
                myAcSupInvoiceM.EInvoiceRoundingAmount = 0
                ' Payment mode, bank account and payment terms are left empty. Prepayment is 0 and
                ' its dates are Nothing.
                myAcSupInvoiceM.AcEInvoicePaymentModeID = String.Empty
                myAcSupInvoiceM.EInvoiceSupplierBankAccountNumber = String.Empty
                myAcSupInvoiceM.EInvoicePaymentTerms = String.Empty
                myAcSupInvoiceM.EInvoicePrePaymentAmount = 0
                myAcSupInvoiceM.EInvoicePrePaymentDate = Nothing
                myAcSupInvoiceM.EInvoicePrePaymentDateTime = Nothing
                myAcSupInvoiceM.EInvoicePrePaymentReferenceNumber = Nothing
                myAcSupInvoiceM.EInvoiceBillReferenceNumber = Nothing
                ' The shipping recipient is marked not applicable, with billing the same as
                ' shipping, and the recipient fields below are blank.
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
                ' The recipient is still stored as Malaysian with registration type BRN, with
                ' blank numbers.
                myAcSupInvoiceM.EInvoiceShippingRecipientIsMalaysian = "Y"
                myAcSupInvoiceM.EInvoiceShippingRecipientRegType = "BRN"
                myAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                ' Customs, incoterms and trade agreement fields are blank. Additional discount,
                ' fee and other charges are 0.
                myAcSupInvoiceM.EInvoiceCustomsFormReferenceNumber = String.Empty
                myAcSupInvoiceM.EInvoiceIncoterms = String.Empty
                myAcSupInvoiceM.EInvoiceFreeTradeAgreement = String.Empty
                myAcSupInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myAcSupInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                myAcSupInvoiceM.EInvoiceAdditionalDiscountAmount = 0
                myAcSupInvoiceM.EInvoiceAdditionalFeeAmount = 0
                myAcSupInvoiceM.EInvoiceOtherChargesIsEnabled = "N"
                myAcSupInvoiceM.EInvoiceOtherChargesAmount = 0
                myAcSupInvoiceM.EInvoiceOtherChargesReason = String.Empty
                ' Submission, validation, get-submission, cancel and process fields describe later
                ' e-invoice activity. They start empty, 0, N or Nothing, and the Nothing dates are
                ' written as NULL.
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
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal = 0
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
                ' Advance cost totals start at 0 and are later summed from lines whose advance
                ' cost is always 0.
                myAcSupInvoiceM.DocumentItemAdvanceCostAmount = 0
                myAcSupInvoiceM.DocumentItemLocalAdvanceCostAmount = 0
                myAcSupInvoiceM.AdvanceCostCalculationMethod = String.Empty

#End Region

#Region "AcSupInvoiceD"

                ' Line counter, so the first line gets 1.
                Dim Count1 As Integer = 0
                ' Every detail row becomes one invoice line. With no detail rows, the list would
                ' stay empty and every header total would become 0.
                For Each drDetail As DataRow In paramCusInvoiceD.Rows

                    Count1 += 1


                    ' Stock ID and UOM ID are copied as text. No code in this class checks them
                    ' against any master table.
                    Dim FAcStockID As String = drDetail("Stock ID").ToString()
                    Dim FAcUOMID As String = drDetail("UOM ID").ToString()
                    ' Item Remark 1 becomes ItemRemark1 in full and, cut to 300 characters, the
                    ' e-invoice description.
                    Dim FItemDescription As String = drDetail("Item Remark 1").ToString()
                    Dim FQuantity As Decimal = 0
                    Dim FUnitPrice As Decimal = 0
                    Dim FGrossTotal As Decimal
                    ' The discount starts at 0 and is read from the cell below only when the cell
                    ' is not blank.
                    Dim FDiscountAmount As Decimal = 0
                    Dim FIsTaxable As String = "N"
                    ' Holds the Classification cell. It ends up in AcEInvoiceItemClassificationID,
                    ' while AcTaxID stays empty.
                    Dim FTaxCode As String = drDetail("Classification").ToString()
                    Dim FTaxAmount As Decimal = 0
                    Dim FNetAmount As Decimal
                    ' Fixed e-invoice tax type for every line. The header carries the same code.
                    Dim FTaxToProcess As String = "06"
                    Dim TaxDistributionRate As Integer = 0
                    Dim FGSTAmount As Decimal = 0

                    If Not String.IsNullOrEmpty(drDetail("Quantity").ToString()) Then
                        FQuantity = Convert.ToDecimal(drDetail("Quantity"))
                    End If
                    If Not String.IsNullOrEmpty(drDetail("Unit Price").ToString()) Then
                        FUnitPrice = Convert.ToDecimal(drDetail("Unit Price"))
                    End If

                    If Not String.IsNullOrEmpty(drDetail("Discount").ToString()) Then
                        FDiscountAmount = Convert.ToDecimal(drDetail("Discount"))
                    End If

                    ' TaxDistributionRate is 0 and nothing changes it, so FIsTaxable is always N,
                    ' and every line is saved with ItemIsGSTInclusive N.
                    If TaxDistributionRate = 0 Then
                        FIsTaxable = "N"
                    Else
                        FIsTaxable = "Y"
                    End If

                    ' TaxAmt from the file is taken as the line's tax as given. No rate is
                    ' applied, since ItemGSTPercent is 0.
                    If Not String.IsNullOrEmpty(drDetail("TaxAmt").ToString()) Then
                        FTaxAmount = Convert.ToDecimal(drDetail("TaxAmt"))
                    End If

                    Dim AddNew As New SmartAcc.DynaMod.Models.AcSupInvoiceD

                    ' A new GUID for every line, so line keys never come from the file and differ
                    ' on each import.
                    AddNew.AcSupInvoiceDID = Guid.NewGuid.ToString

                    ' Links the line to its header by the document number.
                    AddNew.AcSupInvoiceMID = myAcSupInvoiceM.AcSupInvoiceMID

                    ' Item numbers follow the row order of Details_dt, starting at 1.
                    AddNew.ItemNo = Count1
                    AddNew.ItemDisplaySeq = Count1

                    AddNew.AcCompanyID = FComityID

                    ' Stored as given. An empty Stock ID or UOM ID becomes an empty string, not
                    ' NULL.
                    AddNew.AcStockID = FAcStockID
                    AddNew.AcStockUOMID = FAcUOMID

                    ' Quantity and Unit Price default to 0 when blank, so a blank cell gives a
                    ' zero gross total.
                    AddNew.ItemUnitPrice = FUnitPrice
                    AddNew.ItemQuantity = FQuantity

                    ' Example: Quantity 3 and Unit Price 12.50 give ItemGrossTotal 37.50.
                    AddNew.ItemGrossTotal = FUnitPrice * FQuantity

                    ' The discount amount is also stored as text in ItemDiscountType. Example: a
                    ' Discount of 2.5 is stored as the text 2.5 in a culture that uses a point,
                    ' and a blank Discount as 0.
                    AddNew.ItemDiscountType = CStr(FDiscountAmount).ToString
                    AddNew.ItemDiscountAmount = FDiscountAmount


                    '### CURRENCY RATE/MYR AMOUNT ###

                    AddNew.ItemTaxInput = String.Empty
                    ' Tax from the file, unchanged. ItemTaxAmount, ItemGSTAmount and the e-invoice
                    ' tax amount all carry this same value.
                    AddNew.ItemTaxAmount = FTaxAmount

                    ' Discount is an amount, not a percentage, and is subtracted as it stands.
                    ' Example: 37.50 less a Discount of 2.50 gives ItemTotalPrice 35.00.
                    AddNew.ItemTotalPrice = AddNew.ItemGrossTotal - AddNew.ItemDiscountAmount

                    ' Every line gets the header's rate.
                    AddNew.ItemCurrencyRate = FCurrencyRate

                    ' Local amounts are foreign amounts times the rate. Example: rate 4.2 and
                    ' ItemTotalPrice 35.00 give ItemLocalTotalPrice 147.00. The rate is never 0
                    ' here, because a zero rate returns earlier.
                    AddNew.ItemLocalGrossTotal = AddNew.ItemGrossTotal * AddNew.ItemCurrencyRate
                    ' Example with rate 4.2: a Discount of 2.50 gives ItemLocalDiscountAmount
                    ' 10.50, and TaxAmt 2.10 gives ItemLocalTaxAmount 8.82.
                    AddNew.ItemLocalDiscountAmount = AddNew.ItemDiscountAmount * AddNew.ItemCurrencyRate
                    AddNew.ItemLocalTaxAmount = AddNew.ItemTaxAmount * AddNew.ItemCurrencyRate
                    AddNew.ItemLocalTotalPrice = AddNew.ItemTotalPrice * AddNew.ItemCurrencyRate


                    '### REMARK ###
                    AddNew.ItemRemark1 = FItemDescription
                    ' Remark 2 is empty, and matching against other documents is off, with no
                    ' match type, document or item.
                    AddNew.ItemRemark2 = String.Empty
                    AddNew.MatchIsActive = "N"
                    AddNew.MatchType = String.Empty
                    AddNew.MatchDocumentNo = String.Empty
                    AddNew.MatchItemNo = 0
                    AddNew.SupplierSKU = String.Empty

                    '### AUDIT TRAIL ###
                    AddNew.CreateBy = Username
                    AddNew.CreateDate = ServerDateTime
                    AddNew.EditBy = Username
                    AddNew.EditDate = ServerDateTime
                    AddNew.Stamp = 0

                    '### GST ###
                    AddNew.AcLocationID = myCompanySetting.AcLocationID
                    ' The line's location above comes from the company settings, while the header
                    ' uses the file's Location ID. AcTaxID stays empty on every line.
                    AddNew.AcTaxID = String.Empty
                    AddNew.ItemIsGSTInclusive = FIsTaxable
                    AddNew.ItemIsCapitalGoods = "N"
                    ' GST percent is 0, so the with-GST and without-GST unit prices are both the
                    ' plain unit price.
                    AddNew.ItemGSTPercent = 0
                    ' With the tax percent at 0, the price, gross and discount fields with and
                    ' without GST hold the same amounts. Only the total price with GST adds the
                    ' file's tax amount.
                    AddNew.ItemUnitPriceInput = AddNew.ItemUnitPrice
                    AddNew.ItemUnitPriceWithGST = AddNew.ItemUnitPrice
                    AddNew.ItemUnitPriceWithoutGST = AddNew.ItemUnitPrice
                    AddNew.ItemGrossTotalWithGST = AddNew.ItemGrossTotal
                    AddNew.ItemGrossTotalWithoutGST = AddNew.ItemGrossTotal
                    AddNew.ItemDiscountAmountWithGST = AddNew.ItemDiscountAmount
                    AddNew.ItemDiscountAmountWithoutGST = AddNew.ItemDiscountAmount
                    ' Example: ItemTotalPrice 35.00 plus TaxAmt 2.10 gives ItemTotalPriceWithGST
                    ' 37.10.
                    AddNew.ItemTotalPriceWithGST = AddNew.ItemTotalPrice + FTaxAmount
                    ' The total without GST is the plain total after discount. Tax is added only
                    ' to the total with GST.
                    AddNew.ItemTotalPriceWithoutGST = AddNew.ItemTotalPrice
                    AddNew.ItemGSTAmount = FTaxAmount
                    ' Example: TaxAmt 2.10 at rate 4.2 gives ItemLocalGSTAmount 8.82, the same as
                    ' ItemLocalTaxAmount.
                    AddNew.ItemLocalGSTAmount = FTaxAmount * AddNew.ItemCurrencyRate
                    AddNew.ItemLocalGrossTotalWithGST = AddNew.ItemGrossTotalWithGST * AddNew.ItemCurrencyRate
                    AddNew.ItemLocalGrossTotalWithoutGST = AddNew.ItemGrossTotalWithoutGST * AddNew.ItemCurrencyRate
                    AddNew.ItemLocalDiscountAmountWithGST = AddNew.ItemDiscountAmountWithGST * AddNew.ItemCurrencyRate
                    AddNew.ItemLocalDiscountAmountWithoutGST = AddNew.ItemDiscountAmountWithoutGST * AddNew.ItemCurrencyRate
                    ' Example: ItemTotalPriceWithGST 37.10 at rate 4.2 gives 155.82 locally.
                    AddNew.ItemLocalTotalPriceWithGST = AddNew.ItemTotalPriceWithGST * AddNew.ItemCurrencyRate
                    AddNew.ItemLocalTotalPriceWithoutGST = AddNew.ItemTotalPriceWithoutGST * AddNew.ItemCurrencyRate
                    ' Item and GST account numbers come from the settings' sales and
                    ' output-control accounts and are the same on every line.
                    AddNew.AccountNoItem = myCompanySetting.AccountNoSales
                    AddNew.AccountNoGST = myCompanySetting.AccountNoGSTOutputControl
                    AddNew.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                    AddNew.AcAccountJobID = myCompanySetting.AcAccountJobID
                    AddNew.ItemGSTAdjustmentAmount = 0
                    AddNew.ItemGSTSystemAmount = 0
                    AddNew.ItemLocalGSTAdjustmentAmount = 0
                    AddNew.ItemLocalGSTSystemAmount = 0
                    AddNew.AccountNoDeferredGST = myCompanySetting.AccountNoDeferredGSTInput
                    AddNew.AcTaxID_SRCA_C = String.Empty
                    AddNew.AccountNoGST_SRCA_C = myCompanySetting.AccountNoGSTOutputControl
                    AddNew.ItemGSTAdjustmentAmount_SRCA_C = 0
                    AddNew.ItemLocalGSTAdjustmentAmount_SRCA_C = 0
                    ' Tariff, barcode and Remark 3 are empty strings, so the Nothing checks in
                    ' DoSaveToDatabase pass them through as empty text.
                    AddNew.AcTariffID = String.Empty
                    AddNew.StockBarcode = String.Empty
                    AddNew.ItemRemark3 = String.Empty
                    AddNew.AcEInvoiceItemClassificationID = FTaxCode
                    ' The e-invoice description keeps at most 300 characters of Item Remark 1.
                    ' ItemRemark1 itself is saved in full.
                    If AddNew.ItemRemark1.Length <= 300 Then
                        ' ItemRemark1 comes from ToString on the cell, so it is never Nothing and
                        ' Length is safe to read. A blank cell gives an empty description.
                        AddNew.EInvoiceItemDescription = AddNew.ItemRemark1
                    Else
                        AddNew.EInvoiceItemDescription = AddNew.ItemRemark1.Substring(0, 300)
                    End If
                    ' The e-invoice unit price, subtotal and total excluding tax use the
                    ' without-GST values: 12.50, 37.50 and 35.00 in the running example.
                    AddNew.EInvoiceItemUnitPrice = AddNew.ItemUnitPriceWithoutGST
                    AddNew.AcEInvoiceItemTaxTypeID = FTaxToProcess
                    AddNew.EInvoiceItemTaxRate = AddNew.ItemGSTPercent
                    AddNew.EInvoiceItemTaxAmount = AddNew.ItemGSTAmount
                    AddNew.EInvoiceItemTaxExemptionDetails = String.Empty
                    AddNew.EInvoiceItemAmountExemptedFromTax = 0
                    AddNew.EInvoiceItemSubTotal = AddNew.ItemGrossTotalWithoutGST
                    AddNew.EInvoiceItemTotalExcludingTax = AddNew.ItemTotalPriceWithoutGST
                    AddNew.EInvoiceItemQuantity = AddNew.ItemQuantity
                    ' The e-invoice measurement keeps at most 5 characters of the UOM ID. Example:
                    ' CARTON becomes CARTO.
                    If AddNew.AcStockUOMID.Length <= 5 Then
                        ' The UOM value comes from ToString and is never Nothing. An empty UOM
                        ' gives an empty measurement.
                        AddNew.EInvoiceItemMeasurement = AddNew.AcStockUOMID
                    Else
                        AddNew.EInvoiceItemMeasurement = AddNew.AcStockUOMID.Substring(0, 5)
                    End If
                    ' The discount goes to the e-invoice as an amount with rate 0. Fee rate and
                    ' fee amount are 0.
                    AddNew.EInvoiceItemDiscountRate = 0
                    AddNew.EInvoiceItemDiscountAmount = AddNew.ItemDiscountAmount
                    AddNew.EInvoiceItemFeeChargeRate = 0
                    AddNew.EInvoiceItemFeeChargeAmount = 0
                    AddNew.EInvoiceItemProductTariffCode = String.Empty
                    AddNew.AcEInvoiceItemOriginCountryID = String.Empty
                    AddNew.ItemAdvanceCostAmount = 0
                    AddNew.ItemLocalAdvanceCostAmount = 0
                    ' The line is added only after all its fields are set. The list order is the
                    ' ItemNo order.
                    myAcSupInvoiceD.Add(AddNew)
                Next
#End Region

#Region "Update AcSupInvoiceM with total amount of item"
                ' Header totals are sums over the lines built above, so an invoice with no lines
                ' gets zeros.
                myAcSupInvoiceM.DocumentItemGrossTotal = myAcSupInvoiceD.Sum(Function(x) x.ItemGrossTotal)
                ' Example with two lines of 37.50 and 20.00 gross: DocumentItemGrossTotal is
                ' 57.50.
                myAcSupInvoiceM.DocumentItemDiscountTotal = myAcSupInvoiceD.Sum(Function(x) x.ItemDiscountAmount)
                myAcSupInvoiceM.DocumentItemTaxTotal = myAcSupInvoiceD.Sum(Function(x) x.ItemTaxAmount)
                ' Sum of ItemTotalPrice, which is after discount and before tax.
                myAcSupInvoiceM.DocumentItemTotalPrice = myAcSupInvoiceD.Sum(Function(x) x.ItemTotalPrice)
                myAcSupInvoiceM.DocumentDiscountType = String.Empty
                myAcSupInvoiceM.DocumentDiscountAmount = 0
                ' DocumentNetAmount includes the tax, because it sums ItemTotalPriceWithGST. For
                ' the single line in the examples above it is 37.10, and DocumentFinalAmount takes
                ' the same value.
                myAcSupInvoiceM.DocumentNetAmount = myAcSupInvoiceD.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcSupInvoiceM.DocumentCentBalance = 0

                myAcSupInvoiceM.DocumentFinalAmount = myAcSupInvoiceM.DocumentNetAmount

                ' Local totals are sums of the lines' local amounts. Every line was multiplied by
                ' the same rate, so these equal the foreign totals times that rate.
                myAcSupInvoiceM.DocumentLocalItemTaxTotal = myAcSupInvoiceD.Sum(Function(x) x.ItemLocalTaxAmount)
                myAcSupInvoiceM.DocumentLocalItemTotalPrice = myAcSupInvoiceD.Sum(Function(x) x.ItemLocalTotalPrice)
                myAcSupInvoiceM.DocumentLocalDiscountAmount = 0
                ' The local net and final amounts include tax, mirroring DocumentNetAmount.
                myAcSupInvoiceM.DocumentLocalNetAmount = myAcSupInvoiceD.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                myAcSupInvoiceM.DocumentLocalCentBalance = 0
                myAcSupInvoiceM.DocumentLocalFinalAmount = myAcSupInvoiceM.DocumentLocalNetAmount

                myAcSupInvoiceM.DocumentItemGrossTotalWithGST = myAcSupInvoiceD.Sum(Function(x) x.ItemGrossTotalWithGST)
                myAcSupInvoiceM.DocumentItemGrossTotalWithoutGST = myAcSupInvoiceD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                myAcSupInvoiceM.DocumentItemDiscountAmountWithGST = myAcSupInvoiceD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                myAcSupInvoiceM.DocumentItemDiscountAmountWithoutGST = myAcSupInvoiceD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                myAcSupInvoiceM.DocumentItemTotalPriceWithGST = myAcSupInvoiceD.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcSupInvoiceM.DocumentItemTotalPriceWithoutGST = myAcSupInvoiceD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                ' With GST percent 0, the GST amount sums are simply the file's tax amounts.
                myAcSupInvoiceM.DocumentItemGSTAmount = myAcSupInvoiceD.Sum(Function(x) x.ItemGSTAmount)
                myAcSupInvoiceM.DocumentItemLocalGSTAmount = myAcSupInvoiceD.Sum(Function(x) x.ItemLocalGSTAmount)
                myAcSupInvoiceM.DocumentLocalItemGrossTotal = myAcSupInvoiceD.Sum(Function(x) x.ItemLocalGrossTotal)
                myAcSupInvoiceM.DocumentLocalItemGrossTotalWithGST = myAcSupInvoiceD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                myAcSupInvoiceM.DocumentLocalItemGrossTotalWithoutGST = myAcSupInvoiceD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                myAcSupInvoiceM.DocumentLocalItemDiscountTotalWithGST = myAcSupInvoiceD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                myAcSupInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = myAcSupInvoiceD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)
                ' Adjustment and system GST amounts sum lines that are all 0, so these are always
                ' 0.
                myAcSupInvoiceM.DocumentItemGSTAdjustmentAmount = myAcSupInvoiceD.Sum(Function(x) x.ItemGSTAdjustmentAmount)
                myAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount = myAcSupInvoiceD.Sum(Function(x) x.ItemLocalGSTAdjustmentAmount)
                myAcSupInvoiceM.DocumentItemGSTSystemAmount = myAcSupInvoiceD.Sum(Function(x) x.ItemGSTSystemAmount)
                myAcSupInvoiceM.DocumentItemLocalGSTSystemAmount = myAcSupInvoiceD.Sum(Function(x) x.ItemLocalGSTSystemAmount)
                ' Document-level discount fields stay 0. All discount is carried on the lines.
                myAcSupInvoiceM.DocumentDiscountGSTPercent = 0
                myAcSupInvoiceM.DocumentDiscountGSTAmount = 0
                myAcSupInvoiceM.DocumentLocalDiscountGSTAmount = 0
                myAcSupInvoiceM.DocumentDiscountAmountWithGST = 0
                myAcSupInvoiceM.DocumentDiscountAmountWithoutGST = 0
                myAcSupInvoiceM.DocumentLocalDiscountAmountWithGST = 0
                myAcSupInvoiceM.DocumentLocalDiscountAmountWithoutGST = 0
                myAcSupInvoiceM.DocumentTotalGSTAmount = 0
                myAcSupInvoiceM.DocumentTotalLocalGSTAmount = 0

                myAcSupInvoiceM.DocumentItemGSTAdjustmentAmount_SRCA_C = 0
                myAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount_SRCA_C = 0

                myAcSupInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcSupInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                ' Replaces the Nothing set earlier with an empty string, so the header column
                ' receives empty text.
                myAcSupInvoiceM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myAcSupInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' Sum of the line discounts: 2.50 for the example line.
                myAcSupInvoiceM.EInvoiceTotalDiscountValue = myAcSupInvoiceM.DocumentItemDiscountAmountWithoutGST
                myAcSupInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                myAcSupInvoiceM.EInvoiceRoundingAmount = 0
                ' The tax total is 2.10 and the net amount 35.00 for the example line.
                myAcSupInvoiceM.EInvoiceTotalTaxAmount = myAcSupInvoiceM.DocumentItemGSTAmount
                myAcSupInvoiceM.EInvoiceTotalNetAmount = myAcSupInvoiceM.DocumentItemTotalPriceWithoutGST
                ' DocumentDiscountAmount was set to 0 above, so this equals the total without GST.
                ' EInvoiceTotalIncludingTax then adds the GST total. Example: 35.00 plus 2.10
                ' gives 37.10.
                myAcSupInvoiceM.EInvoiceTotalExcludingTax = myAcSupInvoiceM.DocumentItemTotalPriceWithoutGST - myAcSupInvoiceM.DocumentDiscountAmount
                myAcSupInvoiceM.EInvoiceTotalIncludingTax = myAcSupInvoiceM.EInvoiceTotalExcludingTax + myAcSupInvoiceM.DocumentItemGSTAmount
                ' Payable equals DocumentFinalAmount, which equals DocumentNetAmount, the sum of
                ' totals with GST. In the example that is 37.10, the same as
                ' EInvoiceTotalIncludingTax.
                myAcSupInvoiceM.EInvoiceTotalPayableAmount = myAcSupInvoiceM.DocumentFinalAmount


                myAcSupInvoiceM.DocumentItemAdvanceCostAmount = myAcSupInvoiceD.Sum(Function(x) x.ItemAdvanceCostAmount)
                myAcSupInvoiceM.DocumentItemLocalAdvanceCostAmount = myAcSupInvoiceD.Sum(Function(x) x.ItemLocalAdvanceCostAmount)
#End Region

                ' Assigned inside the loop, so with several header rows the caller receives only
                ' the last one.
                paramAcSupInvoiceM = myAcSupInvoiceM
                paramAcSupInvoiceD = myAcSupInvoiceD
            Next
            ' Reached only when every header row was built. With no header rows, this returns True
            ' and leaves the caller's objects as they were.
            FResult = True

        Catch ex As Exception
            ' Only the message is returned. The partly built objects of this iteration are not
            ' assigned to the outputs.
            paramError = ex.Message
            FResult = False
        End Try
        Return FResult
    End Function

    ''' <summary>
    ''' Inserts one header row into AcSupInvoiceM and its lines into AcSupInvoiceD. Returns False
    ''' with paramError set on any exception, and the caller then stops the run.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcSupInvoiceM As SmartAcc.DynaMod.Models.AcSupInvoiceM, ByRef paramMyAcSupInvoiceD As List(Of SmartAcc.DynaMod.Models.AcSupInvoiceD), ByRef paramError As String, ByRef paramAcSupInvoiceMFromExcel As DataTable) As Boolean
        ' False until both inserts have committed.
        Dim FResult As Boolean = False
        ' WHERE 1 = 2 returns no rows, so Fill loads only the table schema. SqlCommandBuilder
        ' derives the INSERT commands from these SELECT statements. Every column is part of the
        ' insert, so columns not set below are written as NULL and must allow it.
        Dim AcSupInvoiceMTableName As String = "SELECT * FROM AcSupInvoiceM WHERE 1 = 2"
        ' The same schema-only query, used for the line table.
        Dim AcSupInvoiceDTableName As String = "SELECT * FROM AcSupInvoiceD WHERE 1 = 2"

        '### BEGIN SECTION: Insert data to database ###
        Try
            ' The adapters open and close this connection themselves during Fill. It is opened
            ' before the two Update calls so that both run in one transaction.
            Using myAcSupInvoiceMConn As New SqlConnection(myDBConnection.DBConnectionString)
                ' Both adapters share the one connection. Each SqlCommandBuilder is tied to its
                ' adapter and supplies the INSERT that Update runs.
                Dim myAcSupInvoiceMAdapter As New SqlDataAdapter(AcSupInvoiceMTableName, myAcSupInvoiceMConn) : Dim MyAcSupInvoiceMCmd As New SqlCommandBuilder(myAcSupInvoiceMAdapter)
                Dim myAcSupInvoiceDAdapter As New SqlDataAdapter(AcSupInvoiceDTableName, myAcSupInvoiceMConn) : Dim MyAcSupInvoiceDCmd As New SqlCommandBuilder(myAcSupInvoiceDAdapter)
                Dim myAcSupInvoiceMDt As New DataTable("AcSupInvoiceM")
                ' Each column name assigned below must exist in the loaded schema. An unknown name
                ' throws, so the save fails before any insert runs.
                myAcSupInvoiceMAdapter.Fill(myAcSupInvoiceMDt)
                Dim myAcSupInvoiceDDt As New DataTable("AcSupInvoiceD")
                myAcSupInvoiceDAdapter.Fill(myAcSupInvoiceDDt)

                Dim AcSupInvoiceMDr As DataRow
                ' NewRow gives a row with the table's columns that is not yet part of the table.
                ' The values set below are sent only after Rows.Add.
                AcSupInvoiceMDr = myAcSupInvoiceMDt.NewRow
                ' The header key is the file's Document Number, the value DoSyncData checked with
                ' IsExists_AcSupInvoiceMID before building this document.
                AcSupInvoiceMDr("AcSupInvoiceMID") = paramMyAcSupInvoiceM.AcSupInvoiceMID
                AcSupInvoiceMDr("AcSupplierID") = paramMyAcSupInvoiceM.AcSupplierID
                AcSupInvoiceMDr("AcLocationID") = paramMyAcSupInvoiceM.AcLocationID
                AcSupInvoiceMDr("DocumentDate") = paramMyAcSupInvoiceM.DocumentDate
                ' An empty term falls back to CASH, the same term DoCalculate always sets.
                AcSupInvoiceMDr("AcTermID") = If(String.IsNullOrEmpty(paramMyAcSupInvoiceM.AcTermID), "CASH", paramMyAcSupInvoiceM.AcTermID)
                AcSupInvoiceMDr("SupplierDONumber") = paramMyAcSupInvoiceM.SupplierDONumber
                AcSupInvoiceMDr("SupplierInvoiceNumber") = paramMyAcSupInvoiceM.SupplierInvoiceNumber
                ' The totals computed in DoCalculate are copied as they are. Nothing is
                ' recalculated here.
                AcSupInvoiceMDr("DocumentItemGrossTotal") = paramMyAcSupInvoiceM.DocumentItemGrossTotal
                AcSupInvoiceMDr("DocumentItemDiscountTotal") = paramMyAcSupInvoiceM.DocumentItemDiscountTotal
                AcSupInvoiceMDr("DocumentItemTaxTotal") = paramMyAcSupInvoiceM.DocumentItemTaxTotal
                AcSupInvoiceMDr("DocumentItemTotalPrice") = paramMyAcSupInvoiceM.DocumentItemTotalPrice
                AcSupInvoiceMDr("DocumentDiscountType") = paramMyAcSupInvoiceM.DocumentDiscountType
                AcSupInvoiceMDr("DocumentDiscountAmount") = paramMyAcSupInvoiceM.DocumentDiscountAmount
                AcSupInvoiceMDr("DocumentNetAmount") = paramMyAcSupInvoiceM.DocumentNetAmount
                AcSupInvoiceMDr("DocumentCentBalance") = paramMyAcSupInvoiceM.DocumentCentBalance
                AcSupInvoiceMDr("DocumentFinalAmount") = paramMyAcSupInvoiceM.DocumentFinalAmount
                AcSupInvoiceMDr("AcCurrencyID") = paramMyAcSupInvoiceM.AcCurrencyID
                AcSupInvoiceMDr("CurrencyRate") = paramMyAcSupInvoiceM.CurrencyRate
                AcSupInvoiceMDr("DocumentLocalItemTaxTotal") = paramMyAcSupInvoiceM.DocumentLocalItemTaxTotal
                AcSupInvoiceMDr("DocumentLocalItemTotalPrice") = paramMyAcSupInvoiceM.DocumentLocalItemTotalPrice
                AcSupInvoiceMDr("DocumentLocalDiscountAmount") = paramMyAcSupInvoiceM.DocumentLocalDiscountAmount
                AcSupInvoiceMDr("DocumentLocalNetAmount") = paramMyAcSupInvoiceM.DocumentLocalNetAmount
                AcSupInvoiceMDr("DocumentLocalCentBalance") = paramMyAcSupInvoiceM.DocumentLocalCentBalance
                AcSupInvoiceMDr("DocumentLocalFinalAmount") = paramMyAcSupInvoiceM.DocumentLocalFinalAmount
                AcSupInvoiceMDr("RefDocumentNo") = paramMyAcSupInvoiceM.RefDocumentNo
                AcSupInvoiceMDr("DocumentRemark") = paramMyAcSupInvoiceM.DocumentRemark
                AcSupInvoiceMDr("ExtraRemark1") = paramMyAcSupInvoiceM.ExtraRemark1
                AcSupInvoiceMDr("ExtraRemark2") = paramMyAcSupInvoiceM.ExtraRemark2
                AcSupInvoiceMDr("ExtraRemark3") = paramMyAcSupInvoiceM.ExtraRemark3
                AcSupInvoiceMDr("ExtraRemark4") = paramMyAcSupInvoiceM.ExtraRemark4
                AcSupInvoiceMDr("DocumentNote") = paramMyAcSupInvoiceM.DocumentNote
                AcSupInvoiceMDr("IsCancel") = paramMyAcSupInvoiceM.IsCancel
                AcSupInvoiceMDr("CreateBy") = paramMyAcSupInvoiceM.CreateBy
                AcSupInvoiceMDr("CreateDate") = paramMyAcSupInvoiceM.CreateDate
                AcSupInvoiceMDr("EditBy") = paramMyAcSupInvoiceM.EditBy
                AcSupInvoiceMDr("EditDate") = paramMyAcSupInvoiceM.EditDate
                AcSupInvoiceMDr("Stamp") = paramMyAcSupInvoiceM.Stamp

                '=== GST ===
                AcSupInvoiceMDr("DocumentIsGSTSelfBilled") = paramMyAcSupInvoiceM.DocumentIsGSTSelfBilled
                AcSupInvoiceMDr("DocumentGSTSelfBilledApprovalNumber") = paramMyAcSupInvoiceM.DocumentGSTSelfBilledApprovalNumber
                AcSupInvoiceMDr("ImportDeclarationNumber") = paramMyAcSupInvoiceM.ImportDeclarationNumber
                AcSupInvoiceMDr("AcCompanyID") = paramMyAcSupInvoiceM.AcCompanyID
                AcSupInvoiceMDr("IsEnableGST") = paramMyAcSupInvoiceM.IsEnableGST
                AcSupInvoiceMDr("DocumentItemGrossTotalWithGST") = paramMyAcSupInvoiceM.DocumentItemGrossTotalWithGST
                AcSupInvoiceMDr("DocumentItemGrossTotalWithoutGST") = paramMyAcSupInvoiceM.DocumentItemGrossTotalWithoutGST
                AcSupInvoiceMDr("DocumentItemDiscountAmountWithGST") = paramMyAcSupInvoiceM.DocumentItemDiscountAmountWithGST
                AcSupInvoiceMDr("DocumentItemDiscountAmountWithoutGST") = paramMyAcSupInvoiceM.DocumentItemDiscountAmountWithoutGST
                AcSupInvoiceMDr("DocumentItemTotalPriceWithGST") = paramMyAcSupInvoiceM.DocumentItemTotalPriceWithGST
                AcSupInvoiceMDr("DocumentItemTotalPriceWithoutGST") = paramMyAcSupInvoiceM.DocumentItemTotalPriceWithoutGST
                AcSupInvoiceMDr("DocumentItemGSTAmount") = paramMyAcSupInvoiceM.DocumentItemGSTAmount
                AcSupInvoiceMDr("DocumentItemLocalGSTAmount") = paramMyAcSupInvoiceM.DocumentItemLocalGSTAmount
                AcSupInvoiceMDr("DocumentLocalItemGrossTotal") = paramMyAcSupInvoiceM.DocumentLocalItemGrossTotal
                AcSupInvoiceMDr("DocumentLocalItemGrossTotalWithGST") = paramMyAcSupInvoiceM.DocumentLocalItemGrossTotalWithGST
                AcSupInvoiceMDr("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcSupInvoiceM.DocumentLocalItemGrossTotalWithoutGST
                AcSupInvoiceMDr("DocumentLocalItemDiscountTotalWithGST") = paramMyAcSupInvoiceM.DocumentLocalItemDiscountTotalWithGST
                AcSupInvoiceMDr("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcSupInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                ' The account fields take the values DoCalculate copied from the company settings.
                AcSupInvoiceMDr("AccountNoTrade") = paramMyAcSupInvoiceM.AccountNoTrade
                AcSupInvoiceMDr("AcAccountDepartmentID") = paramMyAcSupInvoiceM.AcAccountDepartmentID
                AcSupInvoiceMDr("AcAccountJobID") = paramMyAcSupInvoiceM.AcAccountJobID
                AcSupInvoiceMDr("AccountNoDiscount") = paramMyAcSupInvoiceM.AccountNoDiscount
                AcSupInvoiceMDr("AccountNoTax") = paramMyAcSupInvoiceM.AccountNoTax
                AcSupInvoiceMDr("DocumentItemGSTAdjustmentAmount") = paramMyAcSupInvoiceM.DocumentItemGSTAdjustmentAmount
                AcSupInvoiceMDr("DocumentItemLocalGSTAdjustmentAmount") = paramMyAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount
                AcSupInvoiceMDr("DocumentItemGSTSystemAmount") = paramMyAcSupInvoiceM.DocumentItemGSTSystemAmount
                AcSupInvoiceMDr("DocumentItemLocalGSTSystemAmount") = paramMyAcSupInvoiceM.DocumentItemLocalGSTSystemAmount
                AcSupInvoiceMDr("AcTaxIDDocumentDiscount") = paramMyAcSupInvoiceM.AcTaxIDDocumentDiscount
                AcSupInvoiceMDr("DocumentDiscountIsGSTInclusive") = paramMyAcSupInvoiceM.DocumentDiscountIsGSTInclusive
                AcSupInvoiceMDr("DocumentDiscountGSTPercent") = paramMyAcSupInvoiceM.DocumentDiscountGSTPercent
                AcSupInvoiceMDr("DocumentDiscountGSTAmount") = paramMyAcSupInvoiceM.DocumentDiscountGSTAmount
                AcSupInvoiceMDr("DocumentLocalDiscountGSTAmount") = paramMyAcSupInvoiceM.DocumentLocalDiscountGSTAmount
                AcSupInvoiceMDr("DocumentDiscountAmountWithGST") = paramMyAcSupInvoiceM.DocumentDiscountAmountWithGST
                AcSupInvoiceMDr("DocumentDiscountAmountWithoutGST") = paramMyAcSupInvoiceM.DocumentDiscountAmountWithoutGST
                AcSupInvoiceMDr("DocumentLocalDiscountAmountWithGST") = paramMyAcSupInvoiceM.DocumentLocalDiscountAmountWithGST
                AcSupInvoiceMDr("DocumentLocalDiscountAmountWithoutGST") = paramMyAcSupInvoiceM.DocumentLocalDiscountAmountWithoutGST
                AcSupInvoiceMDr("DocumentTotalGSTAmount") = paramMyAcSupInvoiceM.DocumentTotalGSTAmount
                AcSupInvoiceMDr("DocumentTotalLocalGSTAmount") = paramMyAcSupInvoiceM.DocumentTotalLocalGSTAmount
                AcSupInvoiceMDr("AccountNoGSTForDiscount") = paramMyAcSupInvoiceM.AccountNoGSTForDiscount
                AcSupInvoiceMDr("IsDeferredGST") = paramMyAcSupInvoiceM.IsDeferredGST
                AcSupInvoiceMDr("GSTDocumentDate") = paramMyAcSupInvoiceM.GSTDocumentDate
                AcSupInvoiceMDr("AcPurchaseGroupMID") = paramMyAcSupInvoiceM.AcPurchaseGroupMID
                AcSupInvoiceMDr("DocumentItemGSTAdjustmentAmount_SRCA_C") = paramMyAcSupInvoiceM.DocumentItemGSTAdjustmentAmount_SRCA_C
                AcSupInvoiceMDr("DocumentItemLocalGSTAdjustmentAmount_SRCA_C") = paramMyAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount_SRCA_C
                AcSupInvoiceMDr("SSTExemptionCertNumber") = paramMyAcSupInvoiceM.SSTExemptionCertNumber
                AcSupInvoiceMDr("IsEnableSVT") = paramMyAcSupInvoiceM.IsEnableSVT
                AcSupInvoiceMDr("IsEnableSLT") = paramMyAcSupInvoiceM.IsEnableSLT
                AcSupInvoiceMDr("IsEnableEInvoiceMYS") = paramMyAcSupInvoiceM.IsEnableEInvoiceMYS
                AcSupInvoiceMDr("AcEInvoiceDocumentFlowID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentFlowID
                AcSupInvoiceMDr("AcEInvoiceDocumentStatusID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentStatusID
                AcSupInvoiceMDr("AcEInvoiceDocumentOverallStatusID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentOverallStatusID
                ' Date fields left as Nothing are written as DBNull.Value so that the column is
                ' stored as NULL.
                If paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    AcSupInvoiceMDr("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    AcSupInvoiceMDr("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    AcSupInvoiceMDr("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    AcSupInvoiceMDr("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcSupInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    AcSupInvoiceMDr("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    AcSupInvoiceMDr("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcSupInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceEligibleSubmitDateFrom") = paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceEligibleSubmitDateTo") = paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceEligibleScheduledSubmitDate") = paramMyAcSupInvoiceM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceEligibleRequestRejectDateTo") = paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceEligibleCancelDateFrom") = paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceEligibleCancelDateTo") = paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateTo
                End If
                AcSupInvoiceMDr("IsConsolidatedEInvoice") = paramMyAcSupInvoiceM.IsConsolidatedEInvoice
                AcSupInvoiceMDr("EInvoiceDocumentNumber_Consolidated") = paramMyAcSupInvoiceM.EInvoiceDocumentNumber_Consolidated
                AcSupInvoiceMDr("EInvoiceRegName_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegName_Supplier
                AcSupInvoiceMDr("EInvoiceRegName_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegName_Buyer
                AcSupInvoiceMDr("EInvoiceRegTIN_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegTIN_Supplier
                AcSupInvoiceMDr("EInvoiceRegNumber_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegNumber_Supplier
                AcSupInvoiceMDr("EInvoiceSupplierIsMalaysian") = paramMyAcSupInvoiceM.EInvoiceSupplierIsMalaysian
                AcSupInvoiceMDr("EInvoiceSupplierRegType") = paramMyAcSupInvoiceM.EInvoiceSupplierRegType
                AcSupInvoiceMDr("EInvoiceSupplierRegNumber_NRIC") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_NRIC
                AcSupInvoiceMDr("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_PASSPORT
                AcSupInvoiceMDr("EInvoiceSupplierRegNumber_BRN") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_BRN
                AcSupInvoiceMDr("EInvoiceSupplierRegNumber_ARMY") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_ARMY
                AcSupInvoiceMDr("EInvoiceRegSSTNumber_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegSSTNumber_Supplier
                AcSupInvoiceMDr("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier
                AcSupInvoiceMDr("EInvoiceRegEmail_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegEmail_Supplier
                AcSupInvoiceMDr("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcSupInvoiceM.AcEInvoiceSupplierMSICID_Supplier
                AcSupInvoiceMDr("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier
                AcSupInvoiceMDr("EInvoiceRegTIN_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegTIN_Buyer
                AcSupInvoiceMDr("EInvoiceRegNumber_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegNumber_Buyer
                AcSupInvoiceMDr("EInvoiceBuyerIsMalaysian") = paramMyAcSupInvoiceM.EInvoiceBuyerIsMalaysian
                AcSupInvoiceMDr("EInvoiceBuyerRegType") = paramMyAcSupInvoiceM.EInvoiceBuyerRegType
                AcSupInvoiceMDr("EInvoiceBuyerRegNumber_NRIC") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_NRIC
                AcSupInvoiceMDr("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_PASSPORT
                AcSupInvoiceMDr("EInvoiceBuyerRegNumber_BRN") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_BRN
                AcSupInvoiceMDr("EInvoiceBuyerRegNumber_ARMY") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_ARMY
                AcSupInvoiceMDr("EInvoiceRegSSTNumber_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegSSTNumber_Buyer
                AcSupInvoiceMDr("EInvoiceRegEmail_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegEmail_Buyer
                AcSupInvoiceMDr("EInvoiceAddressLine0_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressLine0_Supplier
                AcSupInvoiceMDr("EInvoiceAddressLine1_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressLine1_Supplier
                AcSupInvoiceMDr("EInvoiceAddressLine2_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressLine2_Supplier
                AcSupInvoiceMDr("EInvoiceAddressPostalZone_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressPostalZone_Supplier
                AcSupInvoiceMDr("EInvoiceAddressCityName_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressCityName_Supplier
                AcSupInvoiceMDr("AcEInvoiceAddressStateID_Supplier") = paramMyAcSupInvoiceM.AcEInvoiceAddressStateID_Supplier
                AcSupInvoiceMDr("AcEInvoiceAddressCountryID_Supplier") = paramMyAcSupInvoiceM.AcEInvoiceAddressCountryID_Supplier
                AcSupInvoiceMDr("EInvoiceAddressLine0_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressLine0_Buyer
                AcSupInvoiceMDr("EInvoiceAddressLine1_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressLine1_Buyer
                AcSupInvoiceMDr("EInvoiceAddressLine2_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressLine2_Buyer
                AcSupInvoiceMDr("EInvoiceAddressPostalZone_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressPostalZone_Buyer
                AcSupInvoiceMDr("EInvoiceAddressCityName_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressCityName_Buyer
                AcSupInvoiceMDr("AcEInvoiceAddressStateID_Buyer") = paramMyAcSupInvoiceM.AcEInvoiceAddressStateID_Buyer
                AcSupInvoiceMDr("AcEInvoiceAddressCountryID_Buyer") = paramMyAcSupInvoiceM.AcEInvoiceAddressCountryID_Buyer
                AcSupInvoiceMDr("EInvoiceRegContactNumber_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegContactNumber_Supplier
                AcSupInvoiceMDr("EInvoiceRegContactNumber_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegContactNumber_Buyer
                AcSupInvoiceMDr("EInvoiceVersion") = paramMyAcSupInvoiceM.EInvoiceVersion
                AcSupInvoiceMDr("AcEInvoiceDocumentTypeID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentTypeID
                AcSupInvoiceMDr("EInvoiceDocumentNumber") = paramMyAcSupInvoiceM.EInvoiceDocumentNumber
                AcSupInvoiceMDr("EInvoiceValidationUUID_Original") = paramMyAcSupInvoiceM.EInvoiceValidationUUID_Original
                AcSupInvoiceMDr("EInvoiceCancelReason") = paramMyAcSupInvoiceM.EInvoiceCancelReason
                ' EInvoiceDate carries the document date at midnight, and EInvoiceDateTime carries
                ' the document date with the run's time of day.
                AcSupInvoiceMDr("EInvoiceDate") = paramMyAcSupInvoiceM.EInvoiceDate
                AcSupInvoiceMDr("EInvoiceDateTime") = paramMyAcSupInvoiceM.EInvoiceDateTime
                AcSupInvoiceMDr("EInvoiceIssuerDigitalSignature") = paramMyAcSupInvoiceM.EInvoiceIssuerDigitalSignature
                AcSupInvoiceMDr("AcEInvoiceCurrencyID") = paramMyAcSupInvoiceM.AcEInvoiceCurrencyID
                AcSupInvoiceMDr("EInvoiceCurrencyRate") = paramMyAcSupInvoiceM.EInvoiceCurrencyRate
                AcSupInvoiceMDr("AcEInvoiceBillingFrequencyID") = paramMyAcSupInvoiceM.AcEInvoiceBillingFrequencyID
                If paramMyAcSupInvoiceM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceBillingPeriodStartDate") = paramMyAcSupInvoiceM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcSupInvoiceM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceBillingPeriodEndDate") = paramMyAcSupInvoiceM.EInvoiceBillingPeriodEndDate
                End If
                AcSupInvoiceMDr("AcEInvoiceItemTaxTypeID_Document") = paramMyAcSupInvoiceM.AcEInvoiceItemTaxTypeID_Document
                AcSupInvoiceMDr("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcSupInvoiceM.EInvoiceDocumentTaxAmountPerTaxType
                AcSupInvoiceMDr("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcSupInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                ' Holds an empty string, because the update region of DoCalculate replaced the
                ' earlier Nothing.
                AcSupInvoiceMDr("EInvoiceDocumentTaxExemptionDetails") = paramMyAcSupInvoiceM.EInvoiceDocumentTaxExemptionDetails
                AcSupInvoiceMDr("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcSupInvoiceM.EInvoiceDocumentAmountExemptedFromTax
                ' The e-invoice totals written here are the ones DoCalculate derived from the line
                ' sums.
                AcSupInvoiceMDr("EInvoiceTotalExcludingTax") = paramMyAcSupInvoiceM.EInvoiceTotalExcludingTax
                AcSupInvoiceMDr("EInvoiceTotalIncludingTax") = paramMyAcSupInvoiceM.EInvoiceTotalIncludingTax
                AcSupInvoiceMDr("EInvoiceTotalNetAmount") = paramMyAcSupInvoiceM.EInvoiceTotalNetAmount
                AcSupInvoiceMDr("EInvoiceTotalDiscountValue") = paramMyAcSupInvoiceM.EInvoiceTotalDiscountValue
                AcSupInvoiceMDr("EInvoiceTotalFeeChargeAmount") = paramMyAcSupInvoiceM.EInvoiceTotalFeeChargeAmount
                AcSupInvoiceMDr("EInvoiceTotalTaxAmount") = paramMyAcSupInvoiceM.EInvoiceTotalTaxAmount
                AcSupInvoiceMDr("EInvoiceTotalPayableAmount") = paramMyAcSupInvoiceM.EInvoiceTotalPayableAmount
                AcSupInvoiceMDr("EInvoiceRoundingAmount") = paramMyAcSupInvoiceM.EInvoiceRoundingAmount
                AcSupInvoiceMDr("AcEInvoicePaymentModeID") = paramMyAcSupInvoiceM.AcEInvoicePaymentModeID
                AcSupInvoiceMDr("EInvoiceSupplierBankAccountNumber") = paramMyAcSupInvoiceM.EInvoiceSupplierBankAccountNumber
                AcSupInvoiceMDr("EInvoicePaymentTerms") = paramMyAcSupInvoiceM.EInvoicePaymentTerms
                AcSupInvoiceMDr("EInvoicePrePaymentAmount") = paramMyAcSupInvoiceM.EInvoicePrePaymentAmount
                If paramMyAcSupInvoiceM.EInvoicePrePaymentDate Is Nothing Then
                    AcSupInvoiceMDr("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoicePrePaymentDate") = paramMyAcSupInvoiceM.EInvoicePrePaymentDate
                End If
                If paramMyAcSupInvoiceM.EInvoicePrePaymentDateTime Is Nothing Then
                    AcSupInvoiceMDr("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoicePrePaymentDateTime") = paramMyAcSupInvoiceM.EInvoicePrePaymentDateTime
                End If
                AcSupInvoiceMDr("EInvoicePrePaymentReferenceNumber") = paramMyAcSupInvoiceM.EInvoicePrePaymentReferenceNumber
                AcSupInvoiceMDr("EInvoiceBillReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceBillReferenceNumber
                AcSupInvoiceMDr("EInvoiceIsShippingRecipientApplicable") = paramMyAcSupInvoiceM.EInvoiceIsShippingRecipientApplicable
                AcSupInvoiceMDr("EInvoiceIsBillingSameAsShipping") = paramMyAcSupInvoiceM.EInvoiceIsBillingSameAsShipping
                AcSupInvoiceMDr("EInvoiceShippingRecipientName") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientName
                AcSupInvoiceMDr("EInvoiceShippingRecipientAddressLine0") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressLine0
                AcSupInvoiceMDr("EInvoiceShippingRecipientAddressLine1") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressLine1
                AcSupInvoiceMDr("EInvoiceShippingRecipientAddressLine2") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressLine2
                AcSupInvoiceMDr("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressPostalZone
                AcSupInvoiceMDr("EInvoiceShippingRecipientAddressCityName") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressCityName
                AcSupInvoiceMDr("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcSupInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient
                AcSupInvoiceMDr("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcSupInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient
                AcSupInvoiceMDr("EInvoiceShippingRecipientTIN") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientTIN
                AcSupInvoiceMDr("EInvoiceShippingRecipientRegNumber") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber
                AcSupInvoiceMDr("EInvoiceShippingRecipientIsMalaysian") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientIsMalaysian
                AcSupInvoiceMDr("EInvoiceShippingRecipientRegType") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegType
                AcSupInvoiceMDr("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC
                AcSupInvoiceMDr("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT
                AcSupInvoiceMDr("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_BRN
                AcSupInvoiceMDr("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY
                AcSupInvoiceMDr("EInvoiceCustomsFormReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceCustomsFormReferenceNumber
                AcSupInvoiceMDr("EInvoiceIncoterms") = paramMyAcSupInvoiceM.EInvoiceIncoterms
                AcSupInvoiceMDr("EInvoiceFreeTradeAgreement") = paramMyAcSupInvoiceM.EInvoiceFreeTradeAgreement
                AcSupInvoiceMDr("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcSupInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter
                AcSupInvoiceMDr("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber
                AcSupInvoiceMDr("EInvoiceAdditionalDiscountAmount") = paramMyAcSupInvoiceM.EInvoiceAdditionalDiscountAmount
                AcSupInvoiceMDr("EInvoiceAdditionalFeeAmount") = paramMyAcSupInvoiceM.EInvoiceAdditionalFeeAmount
                AcSupInvoiceMDr("EInvoiceOtherChargesIsEnabled") = paramMyAcSupInvoiceM.EInvoiceOtherChargesIsEnabled
                AcSupInvoiceMDr("EInvoiceOtherChargesAmount") = paramMyAcSupInvoiceM.EInvoiceOtherChargesAmount
                AcSupInvoiceMDr("EInvoiceOtherChargesReason") = paramMyAcSupInvoiceM.EInvoiceOtherChargesReason
                AcSupInvoiceMDr("EInvoiceSubmissionUUID") = paramMyAcSupInvoiceM.EInvoiceSubmissionUUID
                AcSupInvoiceMDr("EInvoiceValidationUUID") = paramMyAcSupInvoiceM.EInvoiceValidationUUID
                If paramMyAcSupInvoiceM.EInvoiceValidationDateTime Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceValidationDateTime") = paramMyAcSupInvoiceM.EInvoiceValidationDateTime
                End If
                If paramMyAcSupInvoiceM.EInvoiceValidationDate Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceValidationDate") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceValidationDate") = paramMyAcSupInvoiceM.EInvoiceValidationDate
                End If
                AcSupInvoiceMDr("EInvoiceValidationLink") = paramMyAcSupInvoiceM.EInvoiceValidationLink
                AcSupInvoiceMDr("EInvoiceSubmissionDocumentUUID") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentUUID
                AcSupInvoiceMDr("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                AcSupInvoiceMDr("EInvoiceSubmissionDocumentIsRejected") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentIsRejected
                AcSupInvoiceMDr("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode
                AcSupInvoiceMDr("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage
                AcSupInvoiceMDr("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget
                AcSupInvoiceMDr("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcSupInvoiceM.EInvoiceSubmissionRequestDate Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceSubmissionRequestDate") = paramMyAcSupInvoiceM.EInvoiceSubmissionRequestDate
                End If
                AcSupInvoiceMDr("EInvoiceSubmissionRequestBy") = paramMyAcSupInvoiceM.EInvoiceSubmissionRequestBy
                AcSupInvoiceMDr("EInvoiceSubmissionRequestBody") = paramMyAcSupInvoiceM.EInvoiceSubmissionRequestBody
                If paramMyAcSupInvoiceM.EInvoiceSubmissionResponseDate Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceSubmissionResponseDate") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseDate
                End If
                AcSupInvoiceMDr("EInvoiceSubmissionResponseBy") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseBy
                AcSupInvoiceMDr("EInvoiceSubmissionResponseBody") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseBody
                AcSupInvoiceMDr("EInvoiceSubmissionResponseIsError") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseIsError
                AcSupInvoiceMDr("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode
                AcSupInvoiceMDr("EInvoiceSubmissionResponseErrorCode") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorCode
                AcSupInvoiceMDr("EInvoiceSubmissionResponseErrorMessage") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorMessage
                AcSupInvoiceMDr("EInvoiceSubmissionResponseErrorTarget") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorTarget
                AcSupInvoiceMDr("EInvoiceSubmissionResponseErrorDetails") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceGetSubmissionRequestDate") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestDate
                End If
                AcSupInvoiceMDr("EInvoiceGetSubmissionRequestBy") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestBy
                AcSupInvoiceMDr("EInvoiceGetSubmissionRequestBody") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestBody
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceGetSubmissionResponseDate") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseDate
                End If
                AcSupInvoiceMDr("EInvoiceGetSubmissionResponseBy") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseBy
                AcSupInvoiceMDr("EInvoiceGetSubmissionResponseBody") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseBody
                AcSupInvoiceMDr("EInvoiceGetSubmissionResponseIsError") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseIsError
                AcSupInvoiceMDr("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                AcSupInvoiceMDr("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorCode
                AcSupInvoiceMDr("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorMessage
                AcSupInvoiceMDr("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorTarget
                AcSupInvoiceMDr("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorDetails
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputOverallStatus
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason
                AcSupInvoiceMDr("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcSupInvoiceM.EInvoiceCancelRequestDate Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceCancelRequestDate") = paramMyAcSupInvoiceM.EInvoiceCancelRequestDate
                End If
                AcSupInvoiceMDr("EInvoiceCancelRequestBy") = paramMyAcSupInvoiceM.EInvoiceCancelRequestBy
                AcSupInvoiceMDr("EInvoiceCancelRequestBody") = paramMyAcSupInvoiceM.EInvoiceCancelRequestBody
                If paramMyAcSupInvoiceM.EInvoiceCancelResponseDate Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceCancelResponseDate") = paramMyAcSupInvoiceM.EInvoiceCancelResponseDate
                End If
                AcSupInvoiceMDr("EInvoiceCancelResponseBy") = paramMyAcSupInvoiceM.EInvoiceCancelResponseBy
                AcSupInvoiceMDr("EInvoiceCancelResponseBody") = paramMyAcSupInvoiceM.EInvoiceCancelResponseBody
                AcSupInvoiceMDr("EInvoiceCancelResponseIsError") = paramMyAcSupInvoiceM.EInvoiceCancelResponseIsError
                AcSupInvoiceMDr("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode
                AcSupInvoiceMDr("EInvoiceCancelResponseErrorCode") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorCode
                AcSupInvoiceMDr("EInvoiceCancelResponseErrorMessage") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorMessage
                AcSupInvoiceMDr("EInvoiceCancelResponseErrorTarget") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorTarget
                AcSupInvoiceMDr("EInvoiceCancelResponseErrorDetails") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorDetails
                AcSupInvoiceMDr("EInvoiceProcessStamp") = paramMyAcSupInvoiceM.EInvoiceProcessStamp
                AcSupInvoiceMDr("EInvoiceProcessName") = paramMyAcSupInvoiceM.EInvoiceProcessName
                AcSupInvoiceMDr("EInvoiceProcessBy") = paramMyAcSupInvoiceM.EInvoiceProcessBy
                If paramMyAcSupInvoiceM.EInvoiceProcessStartDate Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceProcessStartDate") = paramMyAcSupInvoiceM.EInvoiceProcessStartDate
                End If
                If paramMyAcSupInvoiceM.EInvoiceProcessEndDate Is Nothing Then
                    AcSupInvoiceMDr("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    AcSupInvoiceMDr("EInvoiceProcessEndDate") = paramMyAcSupInvoiceM.EInvoiceProcessEndDate
                End If
                AcSupInvoiceMDr("EInvoiceProcessLog") = paramMyAcSupInvoiceM.EInvoiceProcessLog
                AcSupInvoiceMDr("EInvoiceSEPSelfServiceUrl") = paramMyAcSupInvoiceM.EInvoiceSEPSelfServiceUrl
                AcSupInvoiceMDr("EInvoiceMatchType") = paramMyAcSupInvoiceM.EInvoiceMatchType
                AcSupInvoiceMDr("EInvoiceMatchDocumentNo") = paramMyAcSupInvoiceM.EInvoiceMatchDocumentNo
                AcSupInvoiceMDr("EInvoiceMatchReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceMatchReferenceNumber

                AcSupInvoiceMDr("DocumentItemAdvanceCostAmount") = paramMyAcSupInvoiceM.DocumentItemAdvanceCostAmount
                AcSupInvoiceMDr("DocumentItemLocalAdvanceCostAmount") = paramMyAcSupInvoiceM.DocumentItemLocalAdvanceCostAmount
                AcSupInvoiceMDr("AdvanceCostCalculationMethod") = paramMyAcSupInvoiceM.AdvanceCostCalculationMethod

                ' Adding the row marks it as Added, which is what makes Update send it as an
                ' INSERT.
                myAcSupInvoiceMDt.Rows.Add(AcSupInvoiceMDr)

                ' One new row per line object, in list order, all sent by the same Update call.
                For Each InvoiceD As SmartAcc.DynaMod.Models.AcSupInvoiceD In paramMyAcSupInvoiceD
                    Dim AcSupInvoiceDDr As DataRow
                    AcSupInvoiceDDr = myAcSupInvoiceDDt.NewRow()

                    ' The GUID created in DoCalculate becomes the line key. AcSupInvoiceMID ties
                    ' the row to the header inserted in the same transaction.
                    AcSupInvoiceDDr("AcSupInvoiceDID") = InvoiceD.AcSupInvoiceDID
                    AcSupInvoiceDDr("AcSupInvoiceMID") = InvoiceD.AcSupInvoiceMID
                    ' ItemNo and ItemDisplaySeq both carry the 1-based line position.
                    AcSupInvoiceDDr("ItemNo") = InvoiceD.ItemNo
                    AcSupInvoiceDDr("ItemDisplaySeq") = InvoiceD.ItemDisplaySeq
                    AcSupInvoiceDDr("AcCompanyID") = InvoiceD.AcCompanyID
                    AcSupInvoiceDDr("AcStockID") = InvoiceD.AcStockID
                    AcSupInvoiceDDr("AcStockUOMID") = InvoiceD.AcStockUOMID
                    AcSupInvoiceDDr("ItemUnitPrice") = InvoiceD.ItemUnitPrice
                    AcSupInvoiceDDr("ItemQuantity") = InvoiceD.ItemQuantity
                    AcSupInvoiceDDr("ItemGrossTotal") = InvoiceD.ItemGrossTotal
                    ' Reference fields that are Nothing are turned into DBNull.Value before they
                    ' go into the row.
                    AcSupInvoiceDDr("ItemDiscountType") = If(InvoiceD.ItemDiscountType Is Nothing, DBNull.Value, InvoiceD.ItemDiscountType)
                    AcSupInvoiceDDr("ItemDiscountAmount") = InvoiceD.ItemDiscountAmount
                    ' ItemTaxInput is written as empty text, not NULL.
                    AcSupInvoiceDDr("ItemTaxInput") = InvoiceD.ItemTaxInput
                    AcSupInvoiceDDr("ItemTaxAmount") = InvoiceD.ItemTaxAmount
                    AcSupInvoiceDDr("ItemTotalPrice") = InvoiceD.ItemTotalPrice
                    AcSupInvoiceDDr("ItemCurrencyRate") = InvoiceD.ItemCurrencyRate
                    AcSupInvoiceDDr("ItemLocalGrossTotal") = InvoiceD.ItemLocalGrossTotal
                    AcSupInvoiceDDr("ItemLocalDiscountAmount") = InvoiceD.ItemLocalDiscountAmount
                    AcSupInvoiceDDr("ItemLocalTaxAmount") = InvoiceD.ItemLocalTaxAmount
                    AcSupInvoiceDDr("ItemLocalTotalPrice") = InvoiceD.ItemLocalTotalPrice
                    AcSupInvoiceDDr("ItemRemark1") = If(InvoiceD.ItemRemark1 Is Nothing, DBNull.Value, InvoiceD.ItemRemark1)
                    AcSupInvoiceDDr("ItemRemark2") = If(InvoiceD.ItemRemark2 Is Nothing, DBNull.Value, InvoiceD.ItemRemark2)
                    AcSupInvoiceDDr("MatchIsActive") = InvoiceD.MatchIsActive
                    AcSupInvoiceDDr("MatchType") = If(InvoiceD.MatchType Is Nothing, DBNull.Value, InvoiceD.MatchType)
                    AcSupInvoiceDDr("MatchDocumentNo") = If(InvoiceD.MatchDocumentNo Is Nothing, DBNull.Value, InvoiceD.MatchDocumentNo)
                    AcSupInvoiceDDr("MatchItemNo") = InvoiceD.MatchItemNo
                    AcSupInvoiceDDr("SupplierSKU") = InvoiceD.SupplierSKU
                    AcSupInvoiceDDr("CreateBy") = If(InvoiceD.CreateBy Is Nothing, DBNull.Value, InvoiceD.CreateBy)
                    ' Value is read only after the Nothing test, so an empty CreateDate never
                    ' reaches it.
                    AcSupInvoiceDDr("CreateDate") = If(InvoiceD.CreateDate Is Nothing, DBNull.Value, InvoiceD.CreateDate.Value)
                    AcSupInvoiceDDr("EditBy") = If(InvoiceD.EditBy Is Nothing, DBNull.Value, InvoiceD.EditBy)
                    AcSupInvoiceDDr("EditDate") = If(InvoiceD.EditDate Is Nothing, DBNull.Value, InvoiceD.EditDate.Value)
                    AcSupInvoiceDDr("Stamp") = InvoiceD.Stamp

                    '=== GST ===
                    AcSupInvoiceDDr("AcLocationID") = InvoiceD.AcLocationID
                    AcSupInvoiceDDr("AcTaxID") = If(InvoiceD.AcTaxID Is Nothing, DBNull.Value, InvoiceD.AcTaxID)
                    AcSupInvoiceDDr("ItemIsGSTInclusive") = InvoiceD.ItemIsGSTInclusive
                    AcSupInvoiceDDr("ItemIsCapitalGoods") = InvoiceD.ItemIsCapitalGoods
                    AcSupInvoiceDDr("ItemGSTPercent") = InvoiceD.ItemGSTPercent
                    AcSupInvoiceDDr("ItemUnitPriceInput") = InvoiceD.ItemUnitPriceInput
                    AcSupInvoiceDDr("ItemUnitPriceWithGST") = InvoiceD.ItemUnitPriceWithGST
                    AcSupInvoiceDDr("ItemUnitPriceWithoutGST") = InvoiceD.ItemUnitPriceWithoutGST
                    AcSupInvoiceDDr("ItemGrossTotalWithGST") = InvoiceD.ItemGrossTotalWithGST
                    AcSupInvoiceDDr("ItemGrossTotalWithoutGST") = InvoiceD.ItemGrossTotalWithoutGST
                    AcSupInvoiceDDr("ItemDiscountAmountWithGST") = InvoiceD.ItemDiscountAmountWithGST
                    AcSupInvoiceDDr("ItemDiscountAmountWithoutGST") = InvoiceD.ItemDiscountAmountWithoutGST
                    AcSupInvoiceDDr("ItemTotalPriceWithGST") = InvoiceD.ItemTotalPriceWithGST
                    AcSupInvoiceDDr("ItemTotalPriceWithoutGST") = InvoiceD.ItemTotalPriceWithoutGST
                    AcSupInvoiceDDr("ItemGSTAmount") = InvoiceD.ItemGSTAmount
                    AcSupInvoiceDDr("ItemLocalGSTAmount") = InvoiceD.ItemLocalGSTAmount
                    AcSupInvoiceDDr("ItemLocalGrossTotalWithGST") = InvoiceD.ItemLocalGrossTotalWithGST
                    AcSupInvoiceDDr("ItemLocalGrossTotalWithoutGST") = InvoiceD.ItemLocalGrossTotalWithoutGST
                    AcSupInvoiceDDr("ItemLocalDiscountAmountWithGST") = InvoiceD.ItemLocalDiscountAmountWithGST
                    AcSupInvoiceDDr("ItemLocalDiscountAmountWithoutGST") = InvoiceD.ItemLocalDiscountAmountWithoutGST
                    AcSupInvoiceDDr("ItemLocalTotalPriceWithGST") = InvoiceD.ItemLocalTotalPriceWithGST
                    AcSupInvoiceDDr("ItemLocalTotalPriceWithoutGST") = InvoiceD.ItemLocalTotalPriceWithoutGST
                    AcSupInvoiceDDr("AccountNoItem") = InvoiceD.AccountNoItem
                    AcSupInvoiceDDr("AccountNoGST") = InvoiceD.AccountNoGST
                    AcSupInvoiceDDr("AcAccountDepartmentID") = InvoiceD.AcAccountDepartmentID
                    AcSupInvoiceDDr("AcAccountJobID") = InvoiceD.AcAccountJobID
                    AcSupInvoiceDDr("ItemGSTAdjustmentAmount") = InvoiceD.ItemGSTAdjustmentAmount
                    AcSupInvoiceDDr("ItemGSTSystemAmount") = InvoiceD.ItemGSTSystemAmount
                    AcSupInvoiceDDr("ItemLocalGSTAdjustmentAmount") = InvoiceD.ItemLocalGSTAdjustmentAmount
                    AcSupInvoiceDDr("ItemLocalGSTSystemAmount") = InvoiceD.ItemLocalGSTSystemAmount
                    AcSupInvoiceDDr("AccountNoDeferredGST") = InvoiceD.AccountNoDeferredGST
                    AcSupInvoiceDDr("AcTaxID_SRCA_C") = InvoiceD.AcTaxID_SRCA_C
                    AcSupInvoiceDDr("AccountNoGST_SRCA_C") = InvoiceD.AccountNoGST_SRCA_C
                    AcSupInvoiceDDr("ItemGSTAdjustmentAmount_SRCA_C") = InvoiceD.ItemGSTAdjustmentAmount_SRCA_C
                    AcSupInvoiceDDr("ItemLocalGSTAdjustmentAmount_SRCA_C") = InvoiceD.ItemLocalGSTAdjustmentAmount_SRCA_C
                    AcSupInvoiceDDr("AcTariffID") = If(InvoiceD.AcTariffID Is Nothing, DBNull.Value, InvoiceD.AcTariffID)
                    AcSupInvoiceDDr("StockBarcode") = If(InvoiceD.StockBarcode Is Nothing, DBNull.Value, InvoiceD.StockBarcode)
                    AcSupInvoiceDDr("ItemRemark3") = If(InvoiceD.ItemRemark3 Is Nothing, DBNull.Value, InvoiceD.ItemRemark3)

                    '=== eInvoice for Malaysia Ministry of Finance (MOF) ===
                    AcSupInvoiceDDr("AcEInvoiceItemClassificationID") = If(InvoiceD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, InvoiceD.AcEInvoiceItemClassificationID)
                    AcSupInvoiceDDr("EInvoiceItemDescription") = InvoiceD.EInvoiceItemDescription
                    AcSupInvoiceDDr("EInvoiceItemUnitPrice") = InvoiceD.EInvoiceItemUnitPrice
                    AcSupInvoiceDDr("AcEInvoiceItemTaxTypeID") = InvoiceD.AcEInvoiceItemTaxTypeID
                    AcSupInvoiceDDr("EInvoiceItemTaxRate") = InvoiceD.EInvoiceItemTaxRate
                    AcSupInvoiceDDr("EInvoiceItemTaxAmount") = InvoiceD.EInvoiceItemTaxAmount
                    AcSupInvoiceDDr("EInvoiceItemTaxExemptionDetails") = If(InvoiceD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, InvoiceD.EInvoiceItemTaxExemptionDetails)
                    AcSupInvoiceDDr("EInvoiceItemAmountExemptedFromTax") = InvoiceD.EInvoiceItemAmountExemptedFromTax
                    AcSupInvoiceDDr("EInvoiceItemSubTotal") = InvoiceD.EInvoiceItemSubTotal
                    AcSupInvoiceDDr("EInvoiceItemTotalExcludingTax") = InvoiceD.EInvoiceItemTotalExcludingTax
                    AcSupInvoiceDDr("EInvoiceItemQuantity") = InvoiceD.EInvoiceItemQuantity
                    AcSupInvoiceDDr("EInvoiceItemMeasurement") = If(InvoiceD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, InvoiceD.EInvoiceItemMeasurement)
                    AcSupInvoiceDDr("EInvoiceItemDiscountRate") = InvoiceD.EInvoiceItemDiscountRate
                    AcSupInvoiceDDr("EInvoiceItemDiscountAmount") = InvoiceD.EInvoiceItemDiscountAmount
                    AcSupInvoiceDDr("EInvoiceItemFeeChargeRate") = InvoiceD.EInvoiceItemFeeChargeRate
                    AcSupInvoiceDDr("EInvoiceItemFeeChargeAmount") = InvoiceD.EInvoiceItemFeeChargeAmount
                    AcSupInvoiceDDr("EInvoiceItemProductTariffCode") = If(InvoiceD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, InvoiceD.EInvoiceItemProductTariffCode)
                    AcSupInvoiceDDr("AcEInvoiceItemOriginCountryID") = If(InvoiceD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, InvoiceD.AcEInvoiceItemOriginCountryID)

                    AcSupInvoiceDDr("ItemAdvanceCostAmount") = InvoiceD.ItemAdvanceCostAmount
                    AcSupInvoiceDDr("ItemLocalAdvanceCostAmount") = InvoiceD.ItemLocalAdvanceCostAmount

                    myAcSupInvoiceDDt.Rows.Add(AcSupInvoiceDDr)
                Next
                '*** END SECTION: Insert data to database ***

                '*** BEGIN SECTION: Update data to database ***
                myAcSupInvoiceMConn.Open()
                ' Both Update calls below run inside this transaction. The Using block disposes it
                ' whether or not Commit was reached.
                Using myAcSupInvoiceTrans As SqlTransaction = myAcSupInvoiceMConn.BeginTransaction()
                    ' The insert commands generated by SqlCommandBuilder take their transaction
                    ' from the adapter's SelectCommand. Setting it here puts both inserts in the
                    ' one transaction.
                    myAcSupInvoiceMAdapter.SelectCommand.Transaction = myAcSupInvoiceTrans : myAcSupInvoiceDAdapter.SelectCommand.Transaction = myAcSupInvoiceTrans
                    ' The header is inserted before its lines. If either Update throws, Commit is
                    ' skipped and disposing the transaction rolls it back, so no header or line
                    ' from this call is kept.
                    myAcSupInvoiceMAdapter.Update(myAcSupInvoiceMDt) : myAcSupInvoiceDAdapter.Update(myAcSupInvoiceDDt)
                    ' Committing makes the header and its lines visible together. Only then is the
                    ' result set to True.
                    myAcSupInvoiceTrans.Commit()
                End Using

            End Using

            FResult = True
        Catch ex As Exception
            ' On failure only the message is passed back, and the caller throws it as a new
            ' exception.
            paramError = ex.Message
            FResult = False
        End Try

        Return FResult
    End Function

    ''' <summary>
    ''' Posts a saved invoice by running pfPostSupInvoiceEInvoice with its document number on a
    ''' separate connection. Returns False with paramError set on any exception.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcSupInvoiceM As SmartAcc.DynaMod.Models.AcSupInvoiceM, ByRef paramError As String) As Boolean
        Dim FResult As Boolean = False

        Try
            ' A new connection opened for the procedure alone, after the save's connection has
            ' been disposed. The posting therefore runs outside the save transaction.
            Using ConnV3 As New SqlConnection(myDBConnection.DBConnectionString)
                ConnV3.Open()
                ' The procedure gets the document number as its only argument, passed by position
                ' in the command text.
                Dim SqlCmd2 As New SqlCommand("EXEC pfPostSupInvoiceEInvoice @AcSupInvoiceMID", ConnV3)
                SqlCmd2.CommandType = CommandType.Text
                ' 600 seconds, or ten minutes, allowed for the posting procedure.
                SqlCmd2.CommandTimeout = 600
                ' AddWithValue infers the parameter type from the string value.
                SqlCmd2.Parameters.AddWithValue("AcSupInvoiceMID", paramMyAcSupInvoiceM.AcSupInvoiceMID)
                ' Any rows-affected count is ignored. Success means only that the call raised no
                ' exception.
                SqlCmd2.ExecuteNonQuery()
                ConnV3.Close()

            End Using
            FResult = True
        Catch ex As Exception
            paramError = ex.Message
            FResult = False
        End Try
        Return FResult
    End Function

    ''' <summary>
    ''' Names the columns a file must have to pass IsValidExcelColumns, including every column the
    ''' run reads later. The list is cleared first, so each run starts from the same names.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            .Clear()
            ' The column letters in the trailing notes do not matter to the check. Columns are
            ' found by header name, in any position.
            .Add("Document Date") 'Col A
            .Add("Document Number") 'Col B
            .Add("Supplier ID") 'Col C
            .Add("Currency Rate") 'Col E
            ' SEQ must be present, although no code in this class reads it.
            .Add("SEQ") 'Col F
            .Add("Stock ID") 'Col G
            .Add("Item Remark 1") 'Col H
            .Add("Quantity") 'Col I
            .Add("UOM ID") 'Col J
            .Add("Unit Price") 'Col K
            .Add("Discount") 'Col L
            ' Amount must be present. It is only logged, because the totals are computed from
            ' quantity, price, discount and tax.
            .Add("Amount") 'Col M
            ' Location ID, Classification and the header text columns are required too. Each one
            ' appears in a projection, filter or lookup later, which would throw without it.
            .Add("Location ID")
            .Add("Classification")
            .Add("Supplier Name")
            .Add("Document Reference")
            .Add("Document Remark")
            ' TaxAmt is read by name both in the logging loop and in DoCalculate.
            .Add("TaxAmt")
        End With
    End Sub

    ''' <summary>
    ''' Returns True only when every expected column exists in the first table, and adds each
    ''' missing name to paramColumnsNotFound. Any exception, such as a Nothing dataset or one
    ''' without tables, gives False. DataColumnCollection name lookup ignores case, so a header
    ''' written in another case still passes.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim FResult As Boolean = False
        Try
            ' Counts the missing names, so the result depends on all of them and not just the
            ' first.
            Dim countError As Integer = 0
            ' Every expected name is checked even after one is missing, so the caller can report
            ' the full list.
            For Each Col As String In FExpectedColumnList
                ' IndexOf returns -1 for a missing name. With the list filled, Tables(0) throws on
                ' a Nothing dataset or an empty table collection, and the Catch turns that into
                ' False before any name is recorded.
                If dsExcelImported.Tables(0).Columns.IndexOf(Col) < 0 Then
                    countError += 1
                    ' Appends to the caller's list. DoSyncData passes a new list for each file, so
                    ' names from an earlier file never appear.
                    paramColumnsNotFound.Add(Col)
                End If
            Next

            ' True exactly when no name was added to paramColumnsNotFound during this call.
            If countError = 0 Then
                FResult = True
            Else
                FResult = False
            End If
        Catch ex As Exception
            ' The exception itself is dropped. The caller sees only False and whatever names were
            ' added before it.
            FResult = False
        End Try

        Return FResult
    End Function
End Class
