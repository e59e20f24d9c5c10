Imports Atp.FileSystem
Imports CsvHelper
Imports DevExpress.XtraRichEdit.Layout
Imports ValbeRo.EldeNix.DynaMod.Models
Imports ValbeRo.SmartUtilityLib.Common
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient

''' <summary>
''' Import task for customer sales invoice spreadsheets. Each file in the import folder is checked
''' for required columns, locations and customers. Each new document number becomes one invoice
''' header with its lines, which is saved and then posted, and the file is moved to Processed or
''' Error.
''' </summary>
Public Class SmartIntegrationTaskRun_SYLANOR_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Replaced at the start of every run. DoCalculate reads customers and tax rates through it, so
    ''' it must be set before DoCalculate runs.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Column names a sheet must contain. DoInit_ExpectedColumnList fills it and
    ''' IsValidExcelColumns checks against it.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' DoCalculate sets this when a document fails a data rule. DoSyncData then logs ErrorMsg,
    ''' clears both and skips that document.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' Text of the most recent data-rule rejection from DoCalculate: either the zero currency rate
    ''' message or the unknown tax code message. It only has meaning while isHasError is True.
    ''' DoSyncData then writes it to the window log and, with the document number in front, to
    ''' SyncErrorLog.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Chooses where a file's copy goes once its document loop ends: True sends it to Error, False
    ''' to Processed. It is cleared at the start of each run and again at the start of each file.
    ''' Only DoSyncData sets it, when it handles a DoCalculate rejection, so one rejected document
    ''' sends the whole file to Error.
    ''' </summary>
    Private isMoveToError As Boolean = False

    ''' <summary>
    ''' Adds nothing of its own; the trigger method goes straight to the base implementation.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' The task identifier is fixed at construction, so it is already set whenever the base
        ' class or a caller reads it, before any run begins.
        AcIntegrationTaskMID = IntegrationTaskEnum.SYLANOR_IMPORT_CUS_INVOICE
    End Sub

    ''' <summary>
    ''' One run handles every matching file in ImportPath in name order, then every distinct
    ''' document number in each file.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base step runs first. The per-run fields below are reset only after it returns.
        MyBase.DoSyncData()
        ' Clear the per-document error state so nothing from a previous run carries over.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        Dim mySyncTriggerDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myGUID As String = String.Empty

        Dim TotalProcessedRecord As Integer = 0


        ' The list is rebuilt on every run and must be filled before the first IsValidExcelColumns
        ' call in the file loop. With an empty list the check loop would not run, so every sheet
        ' would pass.
        DoInit_ExpectedColumnList()
        ' A fresh connection is made for each run and left closed; data adapters open and close it
        ' as they fill.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        ' Company settings are loaded once per run and shared by every document.
        Dim mySmartCompanySystemSettingManager As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' CompanySetting is the same object under a second name. It is handed to DoCalculate for
        ' every document, so all invoices of the run share one set of account numbers and supplier
        ' e-invoice details.
        Dim CompanySetting As SmartCompanySystemSetting = mySmartCompanySystemSettingManager
        ' Only EInvoiceVersion is read from this client, in DoCalculate.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' Any exception inside this block reaches the Catch at the end, including the throws for a
        ' failed calculation, save or post. That stops all remaining documents and files of the
        ' run at once.
        Try
            ' Set when a file fails its column check, a document number repeats with different
            ' dates or DoCalculate rejects a document. It ends the run as Failed.
            Dim myHasError As Boolean = False
            Dim mySmartIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            Dim NoOfFileProcessed As Integer = 0
            Dim NoOfTotalFile As Integer = 0

            ' Both values are copied once per run, so the folder and the search pattern stay fixed
            ' while the files are processed.
            Dim myImportPath As String = ImportPath
            ' Used below as the GetFiles search pattern, so it can carry the * and ? wildcards.
            ' For example, a pattern of *.xlsx picks up every file with that extension directly in
            ' the folder.
            Dim myFileFormatFileName As String = FileFormatFileName
            ' These subfolders sit under the import folder and are created on first use.
            Dim myImportPathError As String = IO.Path.Combine(myImportPath, "Error") 'For Error File
            Dim myImportPathProcessed As String = IO.Path.Combine(myImportPath, "Processed") 'For Processed File

            ' TopDirectoryOnly keeps files already moved into the Error and Processed subfolders
            ' out of the scan.
            Dim ImportFiles As String() = IO.Directory.GetFiles(myImportPath, myFileFormatFileName, IO.SearchOption.TopDirectoryOnly)
            ' Files are handled in sorted name order.
            Array.Sort(ImportFiles)

            NoOfTotalFile = ImportFiles.Length
            ' With no matching files, the loop does not run and the run ends as Success.
            pbarMaster.Properties.Maximum = NoOfTotalFile
            ' Position advances once per file as each file starts, so the bar is full when the
            ' last file begins, not when it finishes.
            pbarMaster.Position = 0

            ' Each file is checked and imported on its own. Files share only the run-level flags,
            ' the company settings and SyncErrorLog.
            For Each ImportFile As String In ImportFiles
                ' SyncStatus still holds the previous file's result here, because the statements
                ' below reset it. Copying a failure into myHasError keeps a failed location or
                ' customer check from being lost. For the first file it holds whatever the status
                ' was when the loop began. The last file's status is checked after the loop.
                If SyncStatus = SyncStatusEnum.Failed Then myHasError = True
                ' Set only when a document number repeats with different dates. It keeps this file
                ' in the import folder after its copy is made. It does not change which folder
                ' receives the copy.
                Dim myFileHasError As Boolean = False
                ' SyncStatus is reset for each file, so a failed location or customer check blocks
                ' only the file it came from.
                SyncStatus = SyncStatusEnum.Success
                ' Without this reset, one rejected document would send every later file of the run
                ' to the Error folder.
                isMoveToError = False
                ' The counter is raised before the label is built, so the first file shows as 1 of
                ' N.
                NoOfFileProcessed += 1
                ' This counts files, not sheet rows.
                TotalProcessedRecord = TotalProcessedRecord + 1
                ' The label text is also the log entry on the next line, so the window log shows
                ' each file in the same form, such as Processing file: <path> [2/5 files].
                lblProgress.Text = $"Processing file: {ImportFile} [{NoOfFileProcessed.ToString("n0")}/{NoOfTotalFile.ToString("n0")} files]"
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' DoEvents processes pending window messages, so the label, log and progress bar
                ' repaint while this loop holds the thread.
                Application.DoEvents()

                ' Only the column-check failure below writes to this builder. It gathers the
                ' header line and the missing names so they reach the window log as one entry.
                Dim myCombinedSyncErrorLog As New Text.StringBuilder

                ' A new Excel helper is created for each file, so nothing loaded from an earlier
                ' file can carry over into this one.
                Dim myImportExcelManager As New SmartExcelLib
                ' If this import throws, the exception reaches the outer Catch and the run stops.
                ' This file then stays in the import folder.
                myImportExcelManager.DoImportFile(ImportFile, True)
                ' Everything below reads only the first table of this dataset. Any further tables
                ' the helper loads are ignored.
                Dim dsExcel As DataSet = myImportExcelManager.DatasetForProcessing
                ' Trimming needs a loaded sheet. When the import gives no dataset or no table,
                ' IsValidExcelColumns below catches the failure and returns False with an empty
                ' missing list. The file then goes to the Error folder with no column names
                ' listed.
                If dsExcel IsNot Nothing AndAlso dsExcel.Tables.Count > 0 Then

                    ' mydt is the same table object as dsExcel.Tables(0), not a copy. The trimming
                    ' below therefore changes the data that every later view, filter and lookup
                    ' sees.
                    Dim mydt As DataTable = dsExcel.Tables(0)
                    ' Trim key and lookup text so that stray spaces do not split one document
                    ' number into two in Distinct or make it miss in RowFilter. Names not present
                    ' in the sheet are skipped by the Contains check. Column lookup ignores case,
                    ' so TERMS also matches a Terms column.
                    Dim remCols() As String = {"Document Number", "Customer ID", "CompanyName", "Salesman ID",
                                               "TERMS", "Document Reference", "Document Remark",
                                               "Location ID", "Stock ID", "Item Remark 1", "UOM ID", "Classification"}
                    For Each myRow As DataRow In mydt.Rows
                        ' Only these twelve text columns are trimmed. Tax, Document Date, Currency
                        ' Rate and the numeric columns keep their raw values.
                        For Each col As String In remCols
                            ' DBNull cells are left as they are, so blank cells still read as
                            ' Nothing through Field(Of String) later instead of becoming empty
                            ' strings.
                            If mydt.Columns.Contains(col) AndAlso Not IsDBNull(myRow(col)) Then
                                myRow(col) = myRow(col).ToString.Trim()
                            End If
                        Next
                    Next

                End If

                'Check if file format is valid or useable for import
                Dim missingColumns As New List(Of String)
                ' Any missing expected column sends the whole file to the Error folder before any
                ' database work.
                If IsValidExcelColumns(dsExcel, missingColumns) = False Then
                    ' The blank line separates this entry from earlier text. Example: a sheet
                    ' without Tax and TaxAmt logs the header sentence, then Tax and TaxAmt, each
                    ' on its own line.
                    myCombinedSyncErrorLog.AppendLine()
                    myCombinedSyncErrorLog.AppendLine($"Invalid File Format: {ImportFile}{vbCrLf}Columns must exists for:")
                    ' The same text goes to this file's log builder and to SyncErrorLog, which
                    ' collects errors for the whole run.
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine($"Invalid File Format: {ImportFile}{vbCrLf}Columns must exists for:")
                    ' Each missing name goes on its own line in both logs, in the order of
                    ' FExpectedColumnList.
                    For Each c As String In missingColumns
                        myCombinedSyncErrorLog.AppendLine($"{c}")
                        SyncErrorLog.AppendLine($"{c}")
                    Next
                    DoAddLog(myCombinedSyncErrorLog.ToString)
                    ' The Error folder is created only when the first bad file needs it.
                    If Not IO.Directory.Exists(myImportPathError) Then
                        IO.Directory.CreateDirectory(myImportPathError)
                    End If
                    Try
                        ' Copy with overwrite, then delete, so an older file of the same name in
                        ' the Error folder is replaced. If the delete fails, the file exists in
                        ' both places and is read again on the next run.
                        IO.File.Copy(ImportFile, IO.Path.Combine(myImportPathError, IO.Path.GetFileName(ImportFile)), True)
                        IO.File.Delete(ImportFile)
                    Catch ex As Exception
                        ' A failed move is written only to SyncErrorLog, not to the window log.
                        ' The file then stays in the import folder and is checked again on the
                        ' next run.
                        SyncErrorLog.AppendLine($"Failed to move file to {myImportPathError}. {ex.Message}")
                    End Try
                    ' The run ends as Failed even if later files import without trouble.
                    myHasError = True
                    ' Skips the location and customer checks and all database work for this file.
                    Continue For
                End If

                ' The view is unfiltered, so the locations of every document in the file are
                ' checked together. One unknown location holds back every document of the file,
                ' including documents whose own locations exist.
                Dim viewLocation As New DataView(dsExcel.Tables(0))
                Dim mySelectColumnName_Location() As String = {"Location ID"}
                ' ToTable(True, ...) gives distinct values, so each location is looked up once. A
                ' blank cell is looked up as an empty string.
                Dim mydtLocation As DataTable = viewLocation.ToTable(True, mySelectColumnName_Location)
                Dim myLocationEmptyError As New Text.StringBuilder
                For Each myRow As DataRow In mydtLocation.Rows
                    Dim AcLocationID As String = myRow("Location ID").ToString()
                    ' All locations are checked before the file is failed, so one run reports
                    ' every unknown location in it.
                    If Not SmartIntegrationLib.IsLocationExists(AcLocationID, myDBConnection) Then
                        ' The message goes to three places: the window log, a per-file builder,
                        ' and SyncErrorLog with the file path in front, so the run log shows which
                        ' file it came from.
                        DoAddLog($"Location ID: {AcLocationID} not found.")
                        myLocationEmptyError.AppendLine($"Location ID: {AcLocationID} not found.")
                        SyncErrorLog.AppendLine($"{ImportFile}: Location ID: {AcLocationID} not found.")
                        ' Setting Failed does not stop this loop, and nothing resets the status
                        ' before the customer block, so that block is skipped for this file.
                        SyncStatus = SyncStatusEnum.Failed
                    End If
                Next

                ' The customer check and all imports run only when every location passed. A file
                ' that fails the location or customer check is neither imported nor moved, so it
                ' stays in the import folder and is read again on the next run.
                If SyncStatus <> SyncStatusEnum.Failed Then
                    ' Built like the location view: unfiltered and reduced to distinct values, so
                    ' each customer ID in the file is checked once.
                    Dim viewCustomerID As New DataView(dsExcel.Tables(0))
                    Dim mySelectColumnName() As String = {"Customer ID"}
                    Dim mydtCustomerID As DataTable = viewCustomerID.ToTable(True, mySelectColumnName)

                    Dim myCustomerIDEmptyError As New Text.StringBuilder
                    For Each myRow As DataRow In mydtCustomerID.Rows
                        Dim AcCustomerID As String = myRow("Customer ID").ToString()
                        ' As with locations, every unknown customer in the file is reported before
                        ' the file is held back. A blank cell is looked up as an empty string.
                        If Not SmartIntegrationLib.IsExists_AcCustomerID(AcCustomerID, myDBConnection) Then
                            DoAddLog($"Customer ID: {AcCustomerID} not found.")
                            myCustomerIDEmptyError.AppendLine($"Customer ID: {AcCustomerID} not found.")
                            SyncErrorLog.AppendLine($"{ImportFile}: Customer ID: {AcCustomerID} not found.")
                            ' This status reaches the run result in one of two ways: through the
                            ' check at the top of the next file, or, for the last file, through
                            ' the final check after the loop.
                            SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next

                    ' Reached only when every location and every customer in the file exists.
                    If SyncStatus <> SyncStatusEnum.Failed Then
                        ' Salesman and term codes are sent once each, before any document is
                        ' saved. Field(Of String) needs these columns to hold text or DBNull (a
                        ' sheet without them has already gone to Error). A numeric Salesman ID or
                        ' TERMS column throws and ends the run through the outer Catch.
                        SmartIntegrationLib.DoAddSalesmans(
    dsExcel.Tables(0).Rows.Cast(Of DataRow)() _
    .Select(Function(row) row.Field(Of String)("Salesman ID")) _
    .Distinct() _
    .ToList(),
    myDBConnection
)
                        ' Blank TERMS cells come back as Nothing, and Distinct keeps one Nothing
                        ' entry, so the list can hold a single Nothing among the codes. The
                        ' salesman list above works the same way.
                        SmartIntegrationLib.DoAddTerms(
    dsExcel.Tables(0).Rows.Cast(Of DataRow)() _
    .Select(Function(row) row.Field(Of String)("TERMS")) _
    .Distinct() _
    .ToList(),
    myDBConnection
)
                        ' Each document number appears once. The RowFilter below gathers all lines
                        ' of a document wherever they sit in the sheet.
                        Dim myDocumentList As List(Of String) = dsExcel.Tables(0).Rows.Cast(Of DataRow)() _
.Select(Function(row) row.Field(Of String)("Document Number")) _
.Distinct() _
.ToList()

                        ' These counters feed only the progress label. They do not affect which
                        ' documents are processed.
                        Dim currentDocument As Integer = 0
                        Dim totalDocument As Integer = myDocumentList.Count
                        ' Each pass handles one invoice: header, lines, save and post, or a logged
                        ' skip.
                        For Each DocumentNumber As String In myDocumentList
                            currentDocument += 1

                            ' The label shows the document's position in first-appearance order,
                            ' such as Processing document: INV-7 [3/12 documents].
                            lblProgress.Text = $"Processing document: {DocumentNumber} [{currentDocument.ToString("n0")}/{totalDocument.ToString("n0")} documents]"
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            ' Invoice numbers already in the database are skipped, not updated.
                            ' Rerunning a file is therefore possible for documents saved before an
                            ' earlier run stopped. A document that was saved but never posted is
                            ' also skipped here, so this job does not post it.
                            If SmartIntegrationLib.IsExists_AcCusInvoiceMID(DocumentNumber, myDBConnection) = False Then

                                ' Only documents that passed the existence check get here. Each
                                ' one then either saves and posts, is skipped as a duplicate, is
                                ' rejected by DoCalculate, or ends the run.
                                DoAddLog($"Creating New Document: {DocumentNumber}")
                                Application.DoEvents()

                                ' The view wraps the whole sheet. The filter set below narrows it
                                ' to this document's rows, in sheet order.
                                Dim view_DocInvoice As New DataView(dsExcel.Tables(0))
                                ' The same filter text is reused for the detail lines, so the
                                ' header and the lines select exactly the same sheet rows.
                                Dim mycmduser As New SymeTra("[Document Number] = @DocumentNumber#s")
                                ' The generated text is used here as a DataView filter expression.
                                ' The same helper produces SQL text for the tax lookup in
                                ' DoCalculate.
                                mycmduser.SetParameter("DocumentNumber", DocumentNumber, True)
                                view_DocInvoice.RowFilter = mycmduser.GenerateScript(False)
                                ' Terms here and TERMS in the trim list name the same column,
                                ' because column lookup ignores case.
                                Dim mySelectColumnName_Invoice() As String = {"Document Date", "Document Number", "Customer ID", "CompanyName",
                                                                  "Salesman ID", "Terms", "Document Reference", "Document Remark",
                                                                  "Location ID", "Currency Rate"}
                                ' ToTable(False, ...) keeps one row per sheet line, duplicates
                                ' included; the grouping below reduces them.
                                Dim mydt As DataTable = view_DocInvoice.ToTable(False, mySelectColumnName_Invoice)
                                ' Collapse the document's lines into one header row for each
                                ' distinct pair of Document Date and Document Number. Lines that
                                ' repeat the same date give one row. If three lines carry date A
                                ' and one carries date B, two rows remain and the document is
                                ' skipped as a duplicate below. Other header columns are not
                                ' compared, so when they differ between lines, the first line's
                                ' values are used.
                                mydt = mydt.AsEnumerable() _
                                        .GroupBy(Function(row) New With {
                                            Key .DocumentDate = row("Document Date"),
                                            Key .DocumentNumber = row("Document Number")
                                        }) _
                                        .Select(Function(grp) grp.First()) _
                                        .CopyToDataTable()

                                ' More than one row here means the same Document Number appears in
                                ' this sheet with different Document Dates.
                                If mydt.Rows.Count > 1 Then
                                    ' The separator lines make this skip easy to spot in the
                                    ' window log. The skip is not written to SyncErrorLog.
                                    DoAddLog($"----------------------------------------------------------------------------------------------------")
                                    DoAddLog($"Record skipped due to Duplicate Document Number within the Excel: {DocumentNumber}")
                                    DoAddLog($"----------------------------------------------------------------------------------------------------{vbCrLf}")
                                    Application.DoEvents()
                                    ' myFileHasError leaves this file in the import folder after
                                    ' its copy to Processed; myHasError ends the run as Failed.
                                    myHasError = True
                                    ' isMoveToError is not changed here. Unless DoCalculate
                                    ' rejects another document of this file, the copy goes to
                                    ' Processed while the original stays in the import folder.
                                    myFileHasError = True
                                Else
                                    ' At most one row is left here, so this loop runs once per
                                    ' document.
                                    For Each row As DataRow In mydt.Rows

                                        ' The values read here and in the line loop below only
                                        ' feed the log, and DoCalculate reads the same cells
                                        ' again. A blank cell stays 0. A cell that does not
                                        ' convert to a number throws here already and ends the run
                                        ' through the outer Catch.
                                        Dim mDocDate As String = row("Document Date").ToString()
                                        ' Salesman and term are logged exactly as they appear in
                                        ' the sheet. The CASH and NA fallbacks for blank values
                                        ' are applied only when saving.
                                        Dim mCusID As String = row("Customer ID").ToString()
                                        Dim mSalesmanID As String = row("Salesman ID").ToString()
                                        Dim mAcTermID As String = row("Terms").ToString()
                                        Dim mDocReference As String = row("Document Reference").ToString()
                                        Dim mDocRemark As String = row("Document Remark").ToString()
                                        DoAddLog($"Document Date: {mDocDate}")
                                        DoAddLog($"Customer ID : {mCusID}")
                                        DoAddLog($"Salesman ID : {mSalesmanID}")
                                        DoAddLog($"AcTerm ID : {mAcTermID}")
                                        DoAddLog($"Document Reference : {mDocReference}")
                                        DoAddLog($"Document Remark : {mDocRemark}")
                                        Application.DoEvents()

                                        ' A fresh view gets the same filter text, so the lines and
                                        ' the header come from the same sheet rows.
                                        Dim view_DocInvoiceD As New DataView(dsExcel.Tables(0))
                                        view_DocInvoiceD.RowFilter = mycmduser.GenerateScript(False)
                                        ' Every one of these columns is in FExpectedColumnList, so
                                        ' a sheet without one has already gone to Error.
                                        Dim mySelectColumnName_Detail() As String = {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount",
                                                                          "Tax", "TaxInclusive", "TaxAmt", "Amount", "Classification"}
                                        ' One row per sheet line, in sheet order, with no
                                        ' grouping. This order becomes ItemNo and ItemDisplaySeq
                                        ' in DoCalculate.
                                        Dim mydt_Detail As DataTable = view_DocInvoiceD.ToTable(False, mySelectColumnName_Detail)

                                        ' Numbers the lines for the log only, starting at 1.
                                        ' DoCalculate numbers them again the same way.
                                        Dim i As Integer = 0
                                        For Each row_Detail As DataRow In mydt_Detail.Rows
                                            i += 1
                                            Dim mStockID As String = row_Detail("Stock ID").ToString()
                                            Dim mUom As String = row_Detail("UOM ID").ToString()
                                            Dim mItemRemark1 As String = row_Detail("Item Remark 1").ToString()
                                            Dim mQty As Decimal = 0
                                            Dim mUnitPrice As Decimal = 0
                                            Dim mDiscount As Decimal = 0

                                            Dim myTax As String = row_Detail("Tax").ToString()
                                            Dim myTaxInclusive As Integer = 0
                                            Dim myTaxAmt As Decimal = 0

                                            Dim myTotalAmt As Decimal = 0

                                            Dim mClassification As String = row_Detail("Classification").ToString()

                                            ' ToString of a DBNull cell is empty, so a blank cell
                                            ' keeps the default 0. If the cell arrives as a
                                            ' Double, Convert.ToInt32 rounds halves to the even
                                            ' number: 0.5 gives 0, and DoCalculate then stores N
                                            ' for that line.
                                            If Not String.IsNullOrEmpty(row_Detail("TaxInclusive").ToString) Then
                                                myTaxInclusive = Convert.ToInt32(row_Detail("TaxInclusive"))
                                            End If
                                            ' TaxAmt, Quantity, Unit Price, Discount and Amount
                                            ' below follow the same rule: blank means zero. Only a
                                            ' value that does not convert throws.
                                            If Not String.IsNullOrEmpty(row_Detail("TaxAmt").ToString) Then
                                                myTaxAmt = Convert.ToDecimal(row_Detail("TaxAmt"))
                                            End If

                                            If Not String.IsNullOrEmpty(row_Detail("Quantity").ToString) Then
                                                mQty = Convert.ToDecimal(row_Detail("Quantity"))
                                            End If

                                            If Not String.IsNullOrEmpty(row_Detail("Unit Price").ToString) Then
                                                mUnitPrice = Convert.ToDecimal(row_Detail("Unit Price"))
                                            End If

                                            If Not String.IsNullOrEmpty(row_Detail("Discount").ToString) Then
                                                mDiscount = Convert.ToDecimal(row_Detail("Discount"))
                                            End If

                                            ' Amount is read only for this log. DoCalculate builds
                                            ' every total from price, quantity, discount and
                                            ' TaxAmt, and never reads this column.
                                            If Not String.IsNullOrEmpty(row_Detail("Amount").ToString) Then
                                                myTotalAmt = Convert.ToDecimal(row_Detail("Amount"))
                                            End If

                                            DoAddLog($"   Item No: {i.ToString()}")
                                            DoAddLog($"   Stock ID: {mStockID}")
                                            DoAddLog($"   UOM ID: {mUom}")
                                            DoAddLog($"   Item Remark 1 : {mItemRemark1}")
                                            ' Quantity is logged with N0, so a fractional quantity
                                            ' shows rounded in the log (2.5 appears as 3). The
                                            ' stored value keeps its decimals.
                                            DoAddLog($"   Quantity : {mQty.ToString("N0")}")
                                            ' N2 formats with two decimals and the current
                                            ' culture's group separator, so 1234.5 logs as
                                            ' 1,234.50 under an English culture.
                                            DoAddLog($"   Unit Price : {mUnitPrice.ToString("N2")}")
                                            DoAddLog($"   Discount : {mDiscount.ToString("N2")}")
                                            DoAddLog($"   Tax : {myTax}")
                                            DoAddLog($"   TaxAmt : {myTaxAmt.ToString("N2")}")
                                            DoAddLog($"   Amount : {myTotalAmt.ToString("N2")}")
                                            DoAddLog($"   Classification : {mClassification}")

                                            Application.DoEvents()
                                        Next

                                        ' Fresh objects for each document. DoCalculate replaces
                                        ' them through ByRef only when it succeeds, so after a
                                        ' failure they stay empty.
                                        Dim myAcCusInvoiceM As New AcCusInvoiceM
                                        Dim myAcCusInvoiceD As New List(Of AcCusInvoiceD)

                                        Dim isCalculated As Boolean = False
                                        Dim calculateError As String = String.Empty
                                        ' mydt holds the single header row left after grouping,
                                        ' and mydt_Detail holds every line of the document. The
                                        ' ByRef outputs receive the finished header and lines.
                                        isCalculated = DoCalculate(mydt, mydt_Detail, myAcCusInvoiceM, myAcCusInvoiceD, CompanySetting, myEInvoiceApiClient, calculateError)

                                        ' Check this flag before isCalculated. When DoCalculate
                                        ' rejects a document for a zero currency rate or an
                                        ' unknown tax code, it leaves through Exit Try, so it also
                                        ' returns False and calculateError stays empty. Handled
                                        ' here, the message is logged, both flags are cleared and
                                        ' only this document is skipped. If isCalculated were
                                        ' tested first, the same case would throw an exception
                                        ' with an empty message and end the whole run.
                                        If isHasError = True Then
                                            ' Framed with the same separators as the duplicate
                                            ' skip, so every skipped document stands out in the
                                            ' window log.
                                            DoAddLog($"----------------------------------------------------------------------------------------------------")
                                            DoAddLog($"{ErrorMsg}")
                                            ' Unlike the duplicate skip, this rejection also goes
                                            ' to SyncErrorLog, with the document number in front.
                                            SyncErrorLog.AppendLine($"{DocumentNumber}: {ErrorMsg}")
                                            myHasError = True
                                            DoAddLog($"----------------------------------------------------------------------------------------------------{vbCrLf}")
                                            ' Both fields must be cleared before the next
                                            ' document. If isHasError stayed True, the next
                                            ' document would be treated as rejected even when
                                            ' DoCalculate succeeded for it.
                                            isHasError = False
                                            ErrorMsg = ""
                                            isMoveToError = True
                                            ' Exit For leaves the single-pass header loop, so
                                            ' processing goes on with the next document number.
                                            ' The run ends as Failed, and the file goes to the
                                            ' Error folder instead of Processed.
                                            Exit For
                                        End If

                                        If isCalculated = False Then
                                            ' A throw here leaves every loop and lands in the
                                            ' outer Catch, which ends the run. Later documents and
                                            ' later files are not processed, and this file is not
                                            ' moved. Documents already saved from it stay saved,
                                            ' and the next run skips them at the existence check.
                                            Throw New Exception($"{calculateError}")
                                        End If

                                        ' From here on any failure throws. A document therefore
                                        ' either finishes saving and posting, or stops the whole
                                        ' run.
                                        lblProgress.Text = $"Saving document: {DocumentNumber}..."
                                        DoAddLog(lblProgress.Text)
                                        Application.DoEvents()
                                        Dim mySaveToDatabaseError As String = String.Empty
                                        ' DoSaveToDatabase commits the header and its lines in one
                                        ' transaction, so a failed save leaves nothing of this
                                        ' document behind. The next run treats it as new.
                                        If Not DoSaveToDatabase(myAcCusInvoiceM, myAcCusInvoiceD, mySaveToDatabaseError, mydt) Then
                                            Throw New Exception($"{mySaveToDatabaseError}")
                                        End If

                                        lblProgress.Text = $"Posting document: {DocumentNumber}..."
                                        DoAddLog(lblProgress.Text)
                                        Application.DoEvents()
                                        Dim myPostingError As String = String.Empty
                                        ' Saving and posting use separate connections with no
                                        ' shared transaction. If posting fails, the saved invoice
                                        ' stays in the database and the throw below ends the run.
                                        ' Later runs skip this document at the existence check.
                                        If Not DoPostingTransaction(myAcCusInvoiceM, myPostingError) Then
                                            Throw New Exception($"{myPostingError}")
                                        End If

                                    Next
                                End If
                            Else
                                ' Existing numbers are only logged. They do not count as an error
                                ' and do not affect the file's destination folder.
                                DoAddLog($"Record skipped due to Document already exists: {DocumentNumber}")
                                Application.DoEvents()
                            End If
                        Next

                        ' Reached even when some documents were skipped as existing or rejected by
                        ' DoCalculate. A file with a document rejected by DoCalculate goes to the
                        ' Error folder instead of Processed.
                        Dim myTargetPath As String = If(isMoveToError, myImportPathError, myImportPathProcessed)
                        ' The target folder is created only when first needed, as with the Error
                        ' folder above.
                        If Not IO.Directory.Exists(myTargetPath) Then
                            IO.Directory.CreateDirectory(myTargetPath)
                        End If
                        Try
                            ' Overwrite is on, so a file of the same name already in the target
                            ' folder is replaced.
                            IO.File.Copy(ImportFile, IO.Path.Combine(myTargetPath, IO.Path.GetFileName(ImportFile)), True)
                            ' The copy always happens. The delete happens only when no duplicate
                            ' number has been found in this file. A file left behind is
                            ' imported again on the next run, where documents already saved are
                            ' skipped as existing.
                            If myFileHasError = False Then
                                IO.File.Delete(ImportFile)
                            End If
                        Catch ex As Exception
                            ' A failed copy or delete goes only to the window log. It neither
                            ' fails the run nor reaches SyncErrorLog, and the file stays in the
                            ' import folder for the next run.
                            DoAddLog(ex.Message)
                            Application.DoEvents()
                        End Try

                    End If

                End If

            Next

            ' The run fails when a file had missing columns, a duplicate number or a document
            ' rejected by DoCalculate, or failed its location or customer check.
            If myHasError = False AndAlso SyncStatus <> SyncStatusEnum.Failed Then
                ' Reached only when no file set myHasError and the last file's status is not
                ' Failed.
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                ' Success is set explicitly, replacing the per-file value left behind by the loop.
                SyncStatus = SyncStatusEnum.Success
            Else
                ' The same text appears for every kind of failure. Most details are in
                ' SyncErrorLog, but duplicate-number skips appear only in the window log.
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If


        Catch ex As Exception
            ' An exception that escapes the file loop ends the run here. Files not yet reached
            ' stay untouched in the import folder for the next run.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            ' Only the message is kept, not the stack trace. After a throw from the calculate,
            ' save or post step, this is the error text that method returned.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the invoice header and its lines from the one header row and the document's sheet
    ''' lines. It returns True with both ByRef outputs set. It returns False with isHasError and
    ''' ErrorMsg set when a data rule fails, or with paramError set when an exception occurs.
    ''' Outputs are assigned only at the end, so on any failure the caller's objects stay as passed
    ''' in.
    ''' </summary>
    Private Function DoCalculate(paramCusInvoiceM As DataTable, paramCusInvoiceD As DataTable, ByRef paramAcCusInvoiceM As AcCusInvoiceM, ByRef paramAcCusInvoiceD As List(Of AcCusInvoiceD), paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        DoCalculate = False

        ' myResult starts False and turns True only after the loop, so every Exit Try path returns
        ' False.
        Dim myResult As Boolean = False
        Try

            ' A fixed user ID and a single timestamp are used for the header and all its lines.
            Dim mySyncLoginID As String = "SMART"
            ' Now is read once, so CreateDate and EditDate on the header and on every line hold
            ' the same moment.
            Dim mySyncTriggerDateTime As DateTime = Now

            ' The caller passes exactly one header row. With more rows, the outputs would hold the
            ' last one.
            For Each row As DataRow In paramCusInvoiceM.Rows
                With row
                    ' The company ID is copied into a local, so the header and every line receive
                    ' the same value.
                    Dim AcCompanyID As String = Me.AcCompanyID
                    Dim DocumentNumber As String = row("Document Number").ToString()
                    ' Document Date must be text in exactly yyyy-MM-dd form. Any other form makes
                    ' ParseExact throw, and the document fails through the Catch. This includes a
                    ' cell that comes back as a date value whose text is formatted differently.
                    Dim DocumentDate As Date = Date.ParseExact(row("Document Date").ToString, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                    ' Location, customer, salesman, term, reference and remark arrive already
                    ' trimmed, because DoSyncData trimmed those cells in place. Blank cells give
                    ' empty strings.
                    Dim AcLocationID As String = row("Location ID").ToString()
                    Dim AcCustomerID As String = row("Customer ID").ToString
                    Dim AcSalesmanID As String = row("Salesman ID").ToString
                    Dim AcTermID As String = row("Terms").ToString
                    Dim RefDocumentNo As String = row("Document Reference").ToString
                    Dim DocumentRemark As String = row("Document Remark").ToString
                    ' The text is converted to Decimal by Visual Basic's implicit conversion,
                    ' which uses the current culture. A blank or non-numeric cell throws here, and
                    ' the document fails through the Catch.
                    Dim myCurrencyRate As Decimal = row("Currency Rate").ToString

                    ' Every local amount is the foreign amount times this rate, so 0 would zero
                    ' them all. The document is rejected instead.
                    If myCurrencyRate = 0 Then
                        ' isHasError is set together with ErrorMsg so the caller can tell a
                        ' data-rule rejection from an exception.
                        isHasError = True
                        ErrorMsg = "Currency Rate cannot be 0. Import failed."
                        ' Exit Try skips setting myResult, so the function returns False. The
                        ' caller checks isHasError first and skips only this document.
                        Exit Try
                    End If

                    ' The header and lines are built in these locals and copied to the ByRef
                    ' parameters only at the end.
                    Dim myAcCusInvoiceM As New AcCusInvoiceM
                    Dim myAcCusInvoiceD As New List(Of AcCusInvoiceD)
                    Dim myCompanySetting As SmartCompanySystemSetting = paramCompanySetting
                    Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                    ' Currency, ship-to details and buyer e-invoice details come from the customer
                    ' record, not the sheet. The sheet supplies only the rate.
                    Dim myAcCustomer As New AcCustomer(AcCustomerID, myConnection)

                    ' The document number becomes the invoice key. It is the same value DoSyncData
                    ' checked with IsExists_AcCusInvoiceMID.
                    myAcCusInvoiceM.AcCusInvoiceMID = DocumentNumber
                    myAcCusInvoiceM.AcCustomerID = AcCustomerID
                    myAcCusInvoiceM.AcLocationID = AcLocationID
                    myAcCusInvoiceM.DocumentDate = DocumentDate
                    ' A blank term or salesman stays empty here. The CASH and NA fallbacks are
                    ' applied in DoSaveToDatabase.
                    myAcCusInvoiceM.AcTermID = AcTermID
                    myAcCusInvoiceM.AcSalesmanID = AcSalesmanID
                    ' These zero totals are placeholders. They are replaced by line sums once all
                    ' lines are built.
                    myAcCusInvoiceM.DocumentItemGrossTotal = 0 'total price before any discount and SST
                    myAcCusInvoiceM.DocumentItemDiscountTotal = 0 'total discount of item price
                    myAcCusInvoiceM.DocumentItemTotalPrice = 0 'total price after discount before SST
                    myAcCusInvoiceM.DocumentDiscountType = String.Empty
                    myAcCusInvoiceM.DocumentDiscountAmount = 0 'discount % or amount for total document
                    myAcCusInvoiceM.DocumentNetAmount = 0 'total price after deduct discount and SST
                    myAcCusInvoiceM.DocumentCentBalance = 0
                    myAcCusInvoiceM.DocumentFinalAmount = 0
                    ' Both the invoice currency and the e-invoice currency follow the customer;
                    ' the rate follows the sheet.
                    myAcCusInvoiceM.AcCurrencyID = myAcCustomer.AcCurrencyID
                    ' The sheet's rate is stored unchanged. The zero check above ensures it is not
                    ' 0 at this point.
                    myAcCusInvoiceM.CurrencyRate = myCurrencyRate

                    ' The local header totals are placeholders, like the foreign ones. All except
                    ' the discount and the cent balance are replaced after the line loop.
                    myAcCusInvoiceM.DocumentLocalItemTotalPrice = 0
                    myAcCusInvoiceM.DocumentLocalDiscountAmount = 0
                    myAcCusInvoiceM.DocumentLocalNetAmount = 0
                    myAcCusInvoiceM.DocumentLocalCentBalance = 0
                    myAcCusInvoiceM.DocumentLocalFinalAmount = 0
                    myAcCusInvoiceM.RefDocumentNo = RefDocumentNo
                    myAcCusInvoiceM.DocumentRemark = DocumentRemark
                    myAcCusInvoiceM.ExtraRemark1 = String.Empty
                    myAcCusInvoiceM.ExtraRemark2 = String.Empty
                    myAcCusInvoiceM.ExtraRemark3 = String.Empty
                    myAcCusInvoiceM.ExtraRemark4 = String.Empty
                    myAcCusInvoiceM.DocumentNote = String.Empty
                    ' Imported invoices are written as not cancelled, with empty extra remarks and
                    ' an empty note.
                    myAcCusInvoiceM.IsCancel = "N"
                    myAcCusInvoiceM.DocumentYourReference = String.Empty
                    myAcCusInvoiceM.ShipToRemark = String.Empty
                    myAcCusInvoiceM.ShipToShipVia = String.Empty
                    myAcCusInvoiceM.ShipToAddress1 = myAcCustomer.ShipToAddress1
                    myAcCusInvoiceM.ShipToAddress2 = myAcCustomer.ShipToAddress2
                    myAcCusInvoiceM.ShipToAddress3 = myAcCustomer.ShipToAddress3
                    myAcCusInvoiceM.ShipToAddress4 = myAcCustomer.ShipToAddress4
                    myAcCusInvoiceM.ShipToPhone1 = myAcCustomer.ShipToPhone1
                    myAcCusInvoiceM.ShipToPhone2 = myAcCustomer.ShipToPhone2
                    myAcCusInvoiceM.ShipToFax = myAcCustomer.ShipToFax
                    myAcCusInvoiceM.ShipToContact1 = myAcCustomer.ShipToContact1
                    myAcCusInvoiceM.ShipToContact2 = myAcCustomer.ShipToContact2
                    myAcCusInvoiceM.ShipToAttention = myAcCustomer.ShipToAttention
                    ' Creator and editor are both the fixed ID with the same timestamp, so an
                    ' imported invoice shows no later edit.
                    myAcCusInvoiceM.CreateBy = mySyncLoginID
                    myAcCusInvoiceM.CreateDate = mySyncTriggerDateTime
                    myAcCusInvoiceM.EditBy = mySyncLoginID
                    myAcCusInvoiceM.EditDate = mySyncTriggerDateTime
                    ' Stamp starts at 0 for a new header, and every line also gets 0.
                    myAcCusInvoiceM.Stamp = 0
                    myAcCusInvoiceM.AcCountryID = String.Empty
                    myAcCusInvoiceM.AcCompanyID = AcCompanyID
                    ' IsEnableGST is N, although the WithGST amounts below are still filled from
                    ' TaxPercent and the sheet's TaxAmt.
                    myAcCusInvoiceM.IsEnableGST = "N"
                    myAcCusInvoiceM.DocumentItemGrossTotalWithGST = 0
                    myAcCusInvoiceM.DocumentItemGrossTotalWithoutGST = 0
                    myAcCusInvoiceM.DocumentItemDiscountAmountWithGST = 0
                    myAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST = 0
                    myAcCusInvoiceM.DocumentItemTotalPriceWithGST = 0
                    myAcCusInvoiceM.DocumentItemTotalPriceWithoutGST = 0
                    myAcCusInvoiceM.DocumentItemGSTAmount = 0
                    myAcCusInvoiceM.DocumentItemLocalGSTAmount = 0
                    myAcCusInvoiceM.DocumentLocalItemGrossTotal = 0
                    myAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST = 0
                    myAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST = 0
                    myAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST = 0
                    myAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = 0
                    ' Posting accounts, department and job come from the company settings. Every
                    ' imported invoice therefore uses the same accounts, whatever its customer.
                    myAcCusInvoiceM.AccountNoTrade = myCompanySetting.AccountNoTradeDebtorControl
                    myAcCusInvoiceM.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                    myAcCusInvoiceM.AcAccountJobID = myCompanySetting.AcAccountJobID
                    myAcCusInvoiceM.AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
                    myAcCusInvoiceM.AccountNoTax = myCompanySetting.AccountNoSalesTax
                    myAcCusInvoiceM.IsDepositTransaction = "N"
                    myAcCusInvoiceM.AcCusSalesOrderMID = String.Empty
                    myAcCusInvoiceM.IsRoundCent = "N"
                    myAcCusInvoiceM.ExportDeclarationNumber = String.Empty
                    myAcCusInvoiceM.SubCompanyIsImport = "N"
                    myAcCusInvoiceM.SubCompanyActionBy = String.Empty
                    ' Nothing leaves this nullable date without a value, and DoSaveToDatabase
                    ' writes that as DBNull.
                    myAcCusInvoiceM.SubCompanyActionDate = Nothing
                    myAcCusInvoiceM.IsEnableSVT = "N"
                    myAcCusInvoiceM.IsEnableSLT = "N"
                    myAcCusInvoiceM.SSTExemptionCertNumber = String.Empty
                    myAcCusInvoiceM.AcShippingMethodID = String.Empty
                    ' The e-invoice flag depends on the document date, not the run date.
                    If myCompanySetting.IsEInvoiceMYSEffective(DocumentDate) Then
                        myAcCusInvoiceM.IsEnableEInvoiceMYS = "Y"
                    Else
                        myAcCusInvoiceM.IsEnableEInvoiceMYS = "N"
                    End If
                    ' Every imported invoice starts in this flow state, with empty status IDs.
                    myAcCusInvoiceM.AcEInvoiceDocumentFlowID = "Ready to Submit"
                    myAcCusInvoiceM.AcEInvoiceDocumentStatusID = String.Empty
                    myAcCusInvoiceM.AcEInvoiceDocumentOverallStatusID = String.Empty
                    myAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                    myAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                    myAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                    myAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom = Nothing
                    myAcCusInvoiceM.EInvoiceEligibleSubmitDateTo = Nothing
                    myAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate = Nothing
                    myAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                    myAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo = Nothing
                    myAcCusInvoiceM.EInvoiceEligibleCancelDateFrom = Nothing
                    myAcCusInvoiceM.EInvoiceEligibleCancelDateTo = Nothing
                    ' Each imported invoice is marked as a single e-invoice, not a consolidated
                    ' one.
                    myAcCusInvoiceM.IsConsolidatedEInvoice = "N"
                    myAcCusInvoiceM.EInvoiceDocumentNumber_Consolidated = Nothing
                    ' Supplier fields come from the company settings and buyer fields from the
                    ' customer, so two invoices for the same customer carry the same buyer
                    ' details.
                    myAcCusInvoiceM.EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName
                    myAcCusInvoiceM.EInvoiceRegName_Buyer = myAcCustomer.EInvoiceRegName
                    myAcCusInvoiceM.EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN
                    myAcCusInvoiceM.EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber
                    myAcCusInvoiceM.EInvoiceSupplierIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                    myAcCusInvoiceM.EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType
                    myAcCusInvoiceM.EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                    myAcCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                    myAcCusInvoiceM.EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                    myAcCusInvoiceM.EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY
                    ' An empty supplier SST or tourism tax number is stored as "NA" instead of
                    ' blank. The buyer SST number follows the same rule.
                    If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                        myAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
                    Else
                        myAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier = "NA"
                    End If
                    If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                        myAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
                    Else
                        myAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                    End If
                    myAcCusInvoiceM.EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail
                    myAcCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID
                    myAcCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription
                    myAcCusInvoiceM.EInvoiceRegTIN_Buyer = myAcCustomer.EInvoiceRegTIN
                    myAcCusInvoiceM.EInvoiceRegNumber_Buyer = myAcCustomer.EInvoiceRegNumber
                    myAcCusInvoiceM.EInvoiceBuyerIsMalaysian = myAcCustomer.EInvoiceIsMalaysian
                    myAcCusInvoiceM.EInvoiceBuyerRegType = myAcCustomer.EInvoiceRegType
                    myAcCusInvoiceM.EInvoiceBuyerRegNumber_NRIC = myAcCustomer.EInvoiceRegNumber_NRIC
                    myAcCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT = myAcCustomer.EInvoiceRegNumber_PASSPORT
                    myAcCusInvoiceM.EInvoiceBuyerRegNumber_BRN = myAcCustomer.EInvoiceRegNumber_BRN
                    myAcCusInvoiceM.EInvoiceBuyerRegNumber_ARMY = myAcCustomer.EInvoiceRegNumber_ARMY
                    If Not String.IsNullOrEmpty(myAcCustomer.EInvoiceRegSSTNumber) Then
                        myAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer = myAcCustomer.EInvoiceRegSSTNumber
                    Else
                        myAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer = "NA"
                    End If
                    myAcCusInvoiceM.EInvoiceRegEmail_Buyer = myAcCustomer.EInvoiceRegEmail
                    myAcCusInvoiceM.EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0
                    myAcCusInvoiceM.EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1
                    myAcCusInvoiceM.EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2
                    myAcCusInvoiceM.EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone
                    myAcCusInvoiceM.EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName
                    myAcCusInvoiceM.AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID
                    myAcCusInvoiceM.AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID
                    myAcCusInvoiceM.EInvoiceAddressLine0_Buyer = myAcCustomer.EInvoiceAddressLine0
                    myAcCusInvoiceM.EInvoiceAddressLine1_Buyer = myAcCustomer.EInvoiceAddressLine1
                    myAcCusInvoiceM.EInvoiceAddressLine2_Buyer = myAcCustomer.EInvoiceAddressLine2
                    myAcCusInvoiceM.EInvoiceAddressPostalZone_Buyer = myAcCustomer.EInvoiceAddressPostalZone
                    myAcCusInvoiceM.EInvoiceAddressCityName_Buyer = myAcCustomer.EInvoiceAddressCityName
                    myAcCusInvoiceM.AcEInvoiceAddressStateID_Buyer = myAcCustomer.AcEInvoiceAddressStateID
                    myAcCusInvoiceM.AcEInvoiceAddressCountryID_Buyer = myAcCustomer.AcEInvoiceAddressCountryID
                    myAcCusInvoiceM.EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber
                    myAcCusInvoiceM.EInvoiceRegContactNumber_Buyer = myAcCustomer.EInvoiceRegContactNumber
                    ' The version is the only value read from the e-invoice client during the
                    ' import.
                    myAcCusInvoiceM.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion
                    ' The same fixed document type code is written for every imported invoice.
                    myAcCusInvoiceM.AcEInvoiceDocumentTypeID = "01"
                    ' The e-invoice document number is the invoice number itself.
                    myAcCusInvoiceM.EInvoiceDocumentNumber = myAcCusInvoiceM.AcCusInvoiceMID
                    myAcCusInvoiceM.EInvoiceValidationUUID_Original = String.Empty
                    myAcCusInvoiceM.EInvoiceCancelReason = String.Empty
                    ' EInvoiceDate holds the document date. The date-and-time value is set next.
                    myAcCusInvoiceM.EInvoiceDate = DocumentDate

                    ' The date part comes from the document and the time of day from the clock
                    ' when the document is calculated.
                    myAcCusInvoiceM.EInvoiceDateTime = New DateTime(DocumentDate.Year, DocumentDate.Month, DocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                    myAcCusInvoiceM.EInvoiceIssuerDigitalSignature = String.Empty
                    myAcCusInvoiceM.AcEInvoiceCurrencyID = myAcCustomer.AcCurrencyID
                    ' The e-invoice rate is the sheet rate, the same value as CurrencyRate.
                    myAcCusInvoiceM.EInvoiceCurrencyRate = myCurrencyRate
                    myAcCusInvoiceM.AcEInvoiceBillingFrequencyID = String.Empty
                    myAcCusInvoiceM.EInvoiceBillingPeriodStartDate = Nothing
                    myAcCusInvoiceM.EInvoiceBillingPeriodEndDate = Nothing
                    ' This header tax type code matches the one given to every line.
                    myAcCusInvoiceM.AcEInvoiceItemTaxTypeID_Document = "06"
                    ' These per-tax-type fields and the e-invoice totals below are zero for now.
                    ' After the line loop the totals are filled from line sums, and the
                    ' per-tax-type values are set to zero again.
                    myAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0
                    myAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    myAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails = Nothing
                    myAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0
                    myAcCusInvoiceM.EInvoiceTotalExcludingTax = 0
                    myAcCusInvoiceM.EInvoiceTotalIncludingTax = 0
                    myAcCusInvoiceM.EInvoiceTotalNetAmount = 0
                    myAcCusInvoiceM.EInvoiceTotalDiscountValue = 0
                    myAcCusInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                    myAcCusInvoiceM.EInvoiceTotalTaxAmount = 0
                    myAcCusInvoiceM.EInvoiceTotalPayableAmount = 0
                    myAcCusInvoiceM.EInvoiceRoundingAmount = 0
                    myAcCusInvoiceM.AcEInvoicePaymentModeID = String.Empty
                    myAcCusInvoiceM.EInvoiceSupplierBankAccountNumber = String.Empty
                    myAcCusInvoiceM.EInvoicePaymentTerms = String.Empty
                    myAcCusInvoiceM.EInvoicePrePaymentAmount = 0
                    myAcCusInvoiceM.EInvoicePrePaymentDate = Nothing
                    myAcCusInvoiceM.EInvoicePrePaymentDateTime = Nothing
                    myAcCusInvoiceM.EInvoicePrePaymentReferenceNumber = Nothing
                    myAcCusInvoiceM.EInvoiceBillReferenceNumber = Nothing
                    ' No separate shipping recipient applies: billing is marked as the same as
                    ' shipping. The recipient fields below stay empty apart from the IsMalaysian
                    ' and RegType defaults.
                    myAcCusInvoiceM.EInvoiceIsShippingRecipientApplicable = "N"
                    myAcCusInvoiceM.EInvoiceIsBillingSameAsShipping = "Y"
                    myAcCusInvoiceM.EInvoiceShippingRecipientName = String.Empty
                    myAcCusInvoiceM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                    myAcCusInvoiceM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                    myAcCusInvoiceM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                    myAcCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                    myAcCusInvoiceM.EInvoiceShippingRecipientAddressCityName = String.Empty
                    myAcCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                    myAcCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                    myAcCusInvoiceM.EInvoiceShippingRecipientTIN = String.Empty
                    myAcCusInvoiceM.EInvoiceShippingRecipientRegNumber = String.Empty
                    ' These two defaults are written even though no shipping recipient applies.
                    myAcCusInvoiceM.EInvoiceShippingRecipientIsMalaysian = "Y"
                    myAcCusInvoiceM.EInvoiceShippingRecipientRegType = "BRN"
                    myAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                    myAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                    myAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                    myAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                    myAcCusInvoiceM.EInvoiceCustomsFormReferenceNumber = String.Empty
                    myAcCusInvoiceM.EInvoiceIncoterms = String.Empty
                    myAcCusInvoiceM.EInvoiceFreeTradeAgreement = String.Empty
                    myAcCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                    myAcCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                    myAcCusInvoiceM.EInvoiceAdditionalDiscountAmount = 0
                    myAcCusInvoiceM.EInvoiceAdditionalFeeAmount = 0
                    myAcCusInvoiceM.EInvoiceOtherChargesIsEnabled = "N"
                    myAcCusInvoiceM.EInvoiceOtherChargesAmount = 0
                    myAcCusInvoiceM.EInvoiceOtherChargesReason = String.Empty
                    ' From here on, the import sets every submission, validation, status query,
                    ' cancellation and process-tracking field to empty, N, zero or Nothing, and
                    ' fills none of them with data.
                    myAcCusInvoiceM.EInvoiceSubmissionUUID = String.Empty
                    myAcCusInvoiceM.EInvoiceValidationUUID = String.Empty
                    myAcCusInvoiceM.EInvoiceValidationDateTime = Nothing
                    myAcCusInvoiceM.EInvoiceValidationDate = Nothing
                    myAcCusInvoiceM.EInvoiceValidationLink = String.Empty
                    myAcCusInvoiceM.EInvoiceSubmissionDocumentUUID = String.Empty
                    myAcCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                    myAcCusInvoiceM.EInvoiceSubmissionDocumentIsRejected = "N"
                    myAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                    myAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                    myAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                    myAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                    myAcCusInvoiceM.EInvoiceSubmissionRequestDate = Nothing
                    myAcCusInvoiceM.EInvoiceSubmissionRequestBy = String.Empty
                    myAcCusInvoiceM.EInvoiceSubmissionRequestBody = String.Empty
                    myAcCusInvoiceM.EInvoiceSubmissionResponseDate = Nothing
                    myAcCusInvoiceM.EInvoiceSubmissionResponseBy = String.Empty
                    myAcCusInvoiceM.EInvoiceSubmissionResponseBody = String.Empty
                    myAcCusInvoiceM.EInvoiceSubmissionResponseIsError = "N"
                    myAcCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                    myAcCusInvoiceM.EInvoiceSubmissionResponseErrorCode = String.Empty
                    myAcCusInvoiceM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                    myAcCusInvoiceM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                    myAcCusInvoiceM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionRequestDate = Nothing
                    myAcCusInvoiceM.EInvoiceGetSubmissionRequestBy = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionRequestBody = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionResponseDate = Nothing
                    myAcCusInvoiceM.EInvoiceGetSubmissionResponseBy = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionResponseBody = Nothing
                    myAcCusInvoiceM.EInvoiceGetSubmissionResponseIsError = "N"
                    myAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount = 0
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                    myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                    myAcCusInvoiceM.EInvoiceCancelRequestDate = Nothing
                    myAcCusInvoiceM.EInvoiceCancelRequestBy = String.Empty
                    myAcCusInvoiceM.EInvoiceCancelRequestBody = String.Empty
                    myAcCusInvoiceM.EInvoiceCancelResponseDate = Nothing
                    myAcCusInvoiceM.EInvoiceCancelResponseBy = String.Empty
                    myAcCusInvoiceM.EInvoiceCancelResponseBody = String.Empty
                    myAcCusInvoiceM.EInvoiceCancelResponseIsError = "N"
                    myAcCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                    myAcCusInvoiceM.EInvoiceCancelResponseErrorCode = String.Empty
                    myAcCusInvoiceM.EInvoiceCancelResponseErrorMessage = String.Empty
                    myAcCusInvoiceM.EInvoiceCancelResponseErrorTarget = String.Empty
                    myAcCusInvoiceM.EInvoiceCancelResponseErrorDetails = String.Empty
                    myAcCusInvoiceM.EInvoiceProcessStamp = 0
                    myAcCusInvoiceM.EInvoiceProcessName = String.Empty
                    myAcCusInvoiceM.EInvoiceProcessBy = String.Empty
                    myAcCusInvoiceM.EInvoiceProcessStartDate = Nothing
                    myAcCusInvoiceM.EInvoiceProcessEndDate = Nothing
                    myAcCusInvoiceM.EInvoiceProcessLog = String.Empty
                    myAcCusInvoiceM.EInvoiceSEPSelfServiceUrl = String.Empty
                    myAcCusInvoiceM.EInvoiceMatchType = String.Empty
                    myAcCusInvoiceM.EInvoiceMatchDocumentNo = String.Empty
                    myAcCusInvoiceM.EInvoiceMatchReferenceNumber = String.Empty

                    ' Lines are numbered from 1 in sheet order, and ItemNo and ItemDisplaySeq
                    ' always match.
                    Dim Seq As Integer = 0

                    ' There is always at least one line here, because the header row was grouped
                    ' from rows chosen by the same filter.
                    For Each dRow As DataRow In paramCusInvoiceD.Rows
                        With dRow
                            Seq += 1
                            Dim mobjStockID As String = dRow("Stock ID").ToString()
                            Dim mobjUOM As String = dRow("UOM ID").ToString()
                            Dim mobjItemRemark As String = dRow("Item Remark 1").ToString()
                            Dim mobjDesc As String = ""
                            Dim mobjQty As Decimal = 0
                            Dim mobjUnitPrice As Decimal = 0
                            Dim mobjDECLDiscAmount As String = dRow("Discount").ToString()
                            Dim mobjDiscount As Decimal = 0
                            ' N is the default. It stays N when TaxInclusive is blank or converts
                            ' to 0.
                            Dim mobjInclusiveIsChecked As String = "N"
                            Dim mobjClass As String = dRow("Classification").ToString()
                            Dim mobjTaxCode As String = dRow("Tax").ToString()
                            Dim mobjTaxJENumberPrefix As String = ""
                            Dim mobjInclusive As Integer = 0
                            Dim mobjTotalTaxAmt As Decimal = 0
                            Dim mobjTaxPercentage As Decimal = 0

                            ' A new table for each line, so the Rows.Count check below sees only
                            ' this line's lookup.
                            Dim dtAcTax As New DataTable

                            ' One lookup runs per line, even when lines share a tax code. Fill
                            ' opens and closes the closed connection itself.
                            Dim mycmdUser As New SymeTra("SELECT TaxPercent FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                            ' The tax code is used exactly as read from the sheet. Unlike the
                            ' lookup columns, Tax is not in DoSyncData's trim list.
                            mycmdUser.SetParameter("AcTaxID", mobjTaxCode, True)
                            Dim myCommand As String = mycmdUser.GenerateScript(False)
                            ' The adapter is disposed after each Fill. The shared connection
                            ' stays, closed, for the next line's lookup.
                            Using Adapter As New SqlDataAdapter(myCommand, myConnection)
                                Adapter.Fill(dtAcTax)
                                Application.DoEvents()
                            End Using

                            ' An unknown tax code rejects the whole document. Lines built so far
                            ' are dropped, because the outputs are only assigned at the end.
                            If dtAcTax.Rows.Count = 0 Then
                                ' The document is rejected at the first line with an unknown tax
                                ' code. Later lines are not looked up.
                                isHasError = True
                                ErrorMsg = "Tax Type not found in DB, Import failed."

                                Exit Try
                            Else
                                ' TaxPercent feeds only the WithGST unit, gross and discount
                                ' figures. The tax amount and the total with tax come from the
                                ' sheet's TaxAmt. Example: unit price 10, quantity 3, 6 percent
                                ' gives gross 30 and gross with GST 31.8. With TaxAmt 1.8 and
                                ' discount 5, the total with GST is 25 + 1.8 = 26.8.
                                mobjTaxPercentage = dtAcTax.Rows(0)("TaxPercent")
                            End If

                            ' Blank cells keep the default 0. These conversions repeat the ones
                            ' DoSyncData made for the log, so a value that does not convert has
                            ' already ended the run there.
                            If Not String.IsNullOrEmpty(dRow("Quantity").ToString()) Then mobjQty = Convert.ToDecimal(dRow("Quantity"))
                            If Not String.IsNullOrEmpty(dRow("Unit Price").ToString()) Then mobjUnitPrice = Convert.ToDecimal(dRow("Unit Price"))
                            If Not String.IsNullOrEmpty(dRow("Discount").ToString()) Then mobjDiscount = Convert.ToDecimal(dRow("Discount"))
                            ' Any nonzero TaxInclusive value gives "Y". The flag is only stored;
                            ' no amount in this method is adjusted for it.
                            If Not String.IsNullOrEmpty(dRow("TaxInclusive").ToString()) Then mobjInclusive = Convert.ToInt32(dRow("TaxInclusive"))
                            ' Example: TaxInclusive 1 gives Y; 0 or a blank cell gives N.
                            If mobjInclusive = 0 Then
                                mobjInclusiveIsChecked = "N"
                            Else
                                mobjInclusiveIsChecked = "Y"
                            End If
                            ' TaxAmt is taken as given in the sheet, not computed from TaxPercent.
                            ' A blank cell means no tax on the line.
                            If Not String.IsNullOrEmpty(dRow("TaxAmt").ToString()) Then mobjTotalTaxAmt = Convert.ToDecimal(dRow("TaxAmt"))
                            Dim myAcCusInvoiceD_Objs As New AcCusInvoiceD

                            ' A new GUID is generated for each line on every run, so line keys do
                            ' not come from the sheet.
                            myAcCusInvoiceD_Objs.AcCusInvoiceDID = Guid.NewGuid().ToString()
                            ' Links the line to its header through the document number.
                            myAcCusInvoiceD_Objs.AcCusInvoiceMID = myAcCusInvoiceM.AcCusInvoiceMID
                            myAcCusInvoiceD_Objs.ItemNo = Seq
                            myAcCusInvoiceD_Objs.ItemDisplaySeq = Seq
                            myAcCusInvoiceD_Objs.AcCompanyID = AcCompanyID
                            myAcCusInvoiceD_Objs.AcStockID = mobjStockID
                            myAcCusInvoiceD_Objs.AcStockUOMID = mobjUOM
                            myAcCusInvoiceD_Objs.ItemUnitPrice = mobjUnitPrice
                            myAcCusInvoiceD_Objs.ItemQuantity = mobjQty
                            ' Discount is an amount, not a percentage. Example: 10 × 3 = 30 gross,
                            ' discount 5, total price 25.
                            myAcCusInvoiceD_Objs.ItemGrossTotal = mobjUnitPrice * mobjQty
                            ' The discount amount is also stored as text in the discount type
                            ' field, so a discount of 5 gives the text 5.
                            myAcCusInvoiceD_Objs.ItemDiscountType = mobjDiscount.ToString
                            myAcCusInvoiceD_Objs.ItemDiscountAmount = mobjDiscount
                            myAcCusInvoiceD_Objs.ItemTotalPrice = myAcCusInvoiceD_Objs.ItemGrossTotal - myAcCusInvoiceD_Objs.ItemDiscountAmount
                            ' Every line carries the header's rate, so local line amounts and
                            ' local header totals use the same multiplier.
                            myAcCusInvoiceD_Objs.ItemCurrencyRate = myCurrencyRate

                            ' Local amounts are foreign amounts times the sheet rate. With rate
                            ' 4.5, the total price 25 becomes 112.5.
                            myAcCusInvoiceD_Objs.ItemLocalGrossTotal = myAcCusInvoiceD_Objs.ItemGrossTotal * myAcCusInvoiceD_Objs.ItemCurrencyRate
                            ' At rate 4.5, the discount of 5 from the example becomes 22.5
                            ' locally.
                            myAcCusInvoiceD_Objs.ItemLocalDiscountAmount = myAcCusInvoiceD_Objs.ItemDiscountAmount * myAcCusInvoiceD_Objs.ItemCurrencyRate
                            myAcCusInvoiceD_Objs.ItemLocalTotalPrice = myAcCusInvoiceD_Objs.ItemTotalPrice * myAcCusInvoiceD_Objs.ItemCurrencyRate
                            myAcCusInvoiceD_Objs.ItemRemark1 = mobjItemRemark
                            myAcCusInvoiceD_Objs.ItemRemark2 = String.Empty
                            ' Lines are not matched to any other document.
                            myAcCusInvoiceD_Objs.MatchIsActive = "N"
                            myAcCusInvoiceD_Objs.MatchType = String.Empty
                            myAcCusInvoiceD_Objs.MatchDocumentNo = String.Empty
                            myAcCusInvoiceD_Objs.MatchItemNo = 0
                            myAcCusInvoiceD_Objs.CreateBy = mySyncLoginID
                            myAcCusInvoiceD_Objs.CreateDate = mySyncTriggerDateTime
                            myAcCusInvoiceD_Objs.EditBy = mySyncLoginID
                            myAcCusInvoiceD_Objs.EditDate = mySyncTriggerDateTime
                            myAcCusInvoiceD_Objs.Stamp = 0

                            ' The line stores the sheet's tax code, the same code the AcTax lookup
                            ' just found.
                            myAcCusInvoiceD_Objs.AcTaxID = mobjTaxCode
                            myAcCusInvoiceD_Objs.ItemIsGSTInclusive = mobjInclusiveIsChecked
                            myAcCusInvoiceD_Objs.ItemIsCapitalGoods = "N"
                            ' ItemGSTPercent stays 0; the looked-up TaxPercent is not stored on
                            ' the line. EInvoiceItemTaxRate below copies this 0.
                            myAcCusInvoiceD_Objs.ItemGSTPercent = 0
                            myAcCusInvoiceD_Objs.ItemUnitPriceInput = myAcCusInvoiceD_Objs.ItemUnitPrice
                            ' At 6 percent, a unit price of 10 gives 10.6 with GST. The WithoutGST
                            ' value is the plain price.
                            myAcCusInvoiceD_Objs.ItemUnitPriceWithGST = myAcCusInvoiceD_Objs.ItemUnitPrice + (myAcCusInvoiceD_Objs.ItemUnitPrice * mobjTaxPercentage / 100)
                            myAcCusInvoiceD_Objs.ItemUnitPriceWithoutGST = myAcCusInvoiceD_Objs.ItemUnitPrice
                            myAcCusInvoiceD_Objs.ItemGrossTotalWithGST = myAcCusInvoiceD_Objs.ItemGrossTotal + (myAcCusInvoiceD_Objs.ItemGrossTotal * mobjTaxPercentage / 100)
                            myAcCusInvoiceD_Objs.ItemGrossTotalWithoutGST = myAcCusInvoiceD_Objs.ItemGrossTotal
                            ' The discount gets the same uplift: a discount of 5 at 6 percent
                            ' gives 5.3.
                            myAcCusInvoiceD_Objs.ItemDiscountAmountWithGST = myAcCusInvoiceD_Objs.ItemDiscountAmount + (myAcCusInvoiceD_Objs.ItemDiscountAmount * mobjTaxPercentage / 100)
                            myAcCusInvoiceD_Objs.ItemDiscountAmountWithoutGST = myAcCusInvoiceD_Objs.ItemDiscountAmount
                            ' Total with GST adds the sheet's TaxAmt to the discounted total, so
                            ' this figure follows the sheet, not TaxPercent.
                            myAcCusInvoiceD_Objs.ItemTotalPriceWithGST = myAcCusInvoiceD_Objs.ItemTotalPrice + mobjTotalTaxAmt
                            myAcCusInvoiceD_Objs.ItemTotalPriceWithoutGST = myAcCusInvoiceD_Objs.ItemTotalPrice
                            ' The line's tax is the sheet's TaxAmt, so the invoice tax matches the
                            ' sheet even when it differs from TaxPercent applied to the price.
                            myAcCusInvoiceD_Objs.ItemGSTAmount = mobjTotalTaxAmt
                            ' With TaxAmt 1.8 and rate 4.5, the local tax is 8.1.
                            myAcCusInvoiceD_Objs.ItemLocalGSTAmount = mobjTotalTaxAmt * myAcCusInvoiceD_Objs.ItemCurrencyRate
                            myAcCusInvoiceD_Objs.ItemLocalGrossTotalWithGST = myAcCusInvoiceD_Objs.ItemGrossTotalWithGST * myAcCusInvoiceD_Objs.ItemCurrencyRate
                            myAcCusInvoiceD_Objs.ItemLocalGrossTotalWithoutGST = myAcCusInvoiceD_Objs.ItemGrossTotalWithoutGST * myAcCusInvoiceD_Objs.ItemCurrencyRate
                            myAcCusInvoiceD_Objs.ItemLocalDiscountAmountWithGST = myAcCusInvoiceD_Objs.ItemDiscountAmountWithGST * myAcCusInvoiceD_Objs.ItemCurrencyRate
                            myAcCusInvoiceD_Objs.ItemLocalDiscountAmountWithoutGST = myAcCusInvoiceD_Objs.ItemDiscountAmountWithoutGST * myAcCusInvoiceD_Objs.ItemCurrencyRate
                            ' Continuing the example: 26.8 with GST at rate 4.5 gives 120.6
                            ' locally.
                            myAcCusInvoiceD_Objs.ItemLocalTotalPriceWithGST = myAcCusInvoiceD_Objs.ItemTotalPriceWithGST * myAcCusInvoiceD_Objs.ItemCurrencyRate
                            myAcCusInvoiceD_Objs.ItemLocalTotalPriceWithoutGST = myAcCusInvoiceD_Objs.ItemTotalPriceWithoutGST * myAcCusInvoiceD_Objs.ItemCurrencyRate

                            ' Line accounts, department and job come from the company settings,
                            ' like the header's.
                            myAcCusInvoiceD_Objs.AccountNoItem = myCompanySetting.AccountNoSales
                            myAcCusInvoiceD_Objs.AccountNoGST = myCompanySetting.AccountNoGSTOutputControl
                            myAcCusInvoiceD_Objs.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                            myAcCusInvoiceD_Objs.AcAccountJobID = myCompanySetting.AcAccountJobID
                            ' The channel fields are Nothing, and DoSaveToDatabase writes each as
                            ' DBNull.
                            myAcCusInvoiceD_Objs.AcDocumentChannelID = Nothing
                            myAcCusInvoiceD_Objs.AcDocumentChannelStoreID = Nothing
                            myAcCusInvoiceD_Objs.AcDocumentChannelOrderID = Nothing
                            myAcCusInvoiceD_Objs.AcDocumentChannelOrderItemID = Nothing
                            myAcCusInvoiceD_Objs.AcSalesmanID = String.Empty
                            myAcCusInvoiceD_Objs.AcSalesmanID02 = String.Empty
                            myAcCusInvoiceD_Objs.SalesmanCommissionAmount = 0
                            myAcCusInvoiceD_Objs.SalesmanCommissionAmount02 = 0
                            myAcCusInvoiceD_Objs.AcTariffID = String.Empty
                            myAcCusInvoiceD_Objs.AcDocumentMarketplaceOrderID = String.Empty
                            myAcCusInvoiceD_Objs.AcDocumentMarketplaceChannelName = String.Empty
                            myAcCusInvoiceD_Objs.StockBarcode = String.Empty
                            myAcCusInvoiceD_Objs.ItemRemark3 = String.Empty

                            ' The classification comes straight from the sheet, trimmed by
                            ' DoSyncData.
                            myAcCusInvoiceD_Objs.AcEInvoiceItemClassificationID = mobjClass
                            ' The e-invoice description is cut to 300 characters, while
                            ' ItemRemark1 keeps the full text. A blank remark gives an empty
                            ' description.
                            If myAcCusInvoiceD_Objs.ItemRemark1.Length <= 300 Then
                                myAcCusInvoiceD_Objs.EInvoiceItemDescription = myAcCusInvoiceD_Objs.ItemRemark1
                            Else
                                myAcCusInvoiceD_Objs.EInvoiceItemDescription = myAcCusInvoiceD_Objs.ItemRemark1.Substring(0, 300)
                            End If
                            ' The e-invoice unit price is the price without GST, which is the
                            ' sheet's unit price.
                            myAcCusInvoiceD_Objs.EInvoiceItemUnitPrice = myAcCusInvoiceD_Objs.ItemUnitPriceWithoutGST
                            myAcCusInvoiceD_Objs.AcEInvoiceItemTaxTypeID = "06"
                            myAcCusInvoiceD_Objs.EInvoiceItemTaxRate = myAcCusInvoiceD_Objs.ItemGSTPercent
                            myAcCusInvoiceD_Objs.EInvoiceItemTaxAmount = myAcCusInvoiceD_Objs.ItemGSTAmount
                            myAcCusInvoiceD_Objs.EInvoiceItemTaxExemptionDetails = String.Empty
                            myAcCusInvoiceD_Objs.EInvoiceItemAmountExemptedFromTax = 0
                            ' The subtotal is the gross before discount, and the total excluding
                            ' tax is after discount. With the earlier example these are 30 and 25.
                            myAcCusInvoiceD_Objs.EInvoiceItemSubTotal = myAcCusInvoiceD_Objs.ItemGrossTotalWithoutGST
                            myAcCusInvoiceD_Objs.EInvoiceItemTotalExcludingTax = myAcCusInvoiceD_Objs.ItemTotalPriceWithoutGST
                            myAcCusInvoiceD_Objs.EInvoiceItemQuantity = myAcCusInvoiceD_Objs.ItemQuantity
                            ' The e-invoice measurement takes the first 5 characters of the UOM,
                            ' while AcStockUOMID keeps it whole.
                            If myAcCusInvoiceD_Objs.AcStockUOMID.Length <= 5 Then
                                myAcCusInvoiceD_Objs.EInvoiceItemMeasurement = myAcCusInvoiceD_Objs.AcStockUOMID
                            Else
                                ' Example: a UOM of CARTONS is stored whole on the line and sent
                                ' as CARTO in the e-invoice measurement.
                                myAcCusInvoiceD_Objs.EInvoiceItemMeasurement = myAcCusInvoiceD_Objs.AcStockUOMID.Substring(0, 5)
                            End If
                            ' Discounts are sent as amounts only, so the rate stays 0.
                            myAcCusInvoiceD_Objs.EInvoiceItemDiscountRate = 0
                            ' The e-invoice discount equals the line discount amount: 5 in the
                            ' earlier example.
                            myAcCusInvoiceD_Objs.EInvoiceItemDiscountAmount = myAcCusInvoiceD_Objs.ItemDiscountAmount
                            myAcCusInvoiceD_Objs.EInvoiceItemFeeChargeRate = 0
                            myAcCusInvoiceD_Objs.EInvoiceItemFeeChargeAmount = 0
                            myAcCusInvoiceD_Objs.EInvoiceItemProductTariffCode = String.Empty
                            myAcCusInvoiceD_Objs.AcEInvoiceItemOriginCountryID = String.Empty
                            myAcCusInvoiceD_Objs.AcINCardPointExemptID = String.Empty

                            ' A line is added only after all its fields are set. A rejection on a
                            ' later line discards this list along with the other locals.
                            myAcCusInvoiceD.Add(myAcCusInvoiceD_Objs)

                        End With
                    Next

                    ' Header totals are sums over the lines. There is no document-level discount
                    ' or cent rounding, so the final amount equals the net amount. Example: lines
                    ' of 25 + 1.8 and 40 + 2.4 tax give a net and final amount of 69.2.
                    myAcCusInvoiceM.DocumentItemGrossTotal = myAcCusInvoiceD.Sum(Function(x) x.ItemGrossTotal)
                    myAcCusInvoiceM.DocumentItemDiscountTotal = myAcCusInvoiceD.Sum(Function(x) x.ItemDiscountAmount)
                    myAcCusInvoiceM.DocumentItemTotalPrice = myAcCusInvoiceD.Sum(Function(x) x.ItemTotalPrice)
                    myAcCusInvoiceM.DocumentDiscountType = String.Empty
                    myAcCusInvoiceM.DocumentDiscountAmount = 0
                    ' The net amount is the sum of the lines' totals with GST, which are after
                    ' discount and include the sheet's tax amounts.
                    myAcCusInvoiceM.DocumentNetAmount = myAcCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithGST)
                    myAcCusInvoiceM.DocumentCentBalance = 0
                    myAcCusInvoiceM.DocumentFinalAmount = myAcCusInvoiceM.DocumentNetAmount
                    ' For the single line of the earlier example at rate 4.5, this is 112.5.
                    myAcCusInvoiceM.DocumentLocalItemTotalPrice = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalTotalPrice)
                    ' The local document discount is 0 because there is no document-level
                    ' discount. Line discounts are already inside the line totals.
                    myAcCusInvoiceM.DocumentLocalDiscountAmount = 0
                    ' The local net is the foreign net times the header rate, not a sum of local
                    ' line figures. Example: 69.2 at rate 4.5 gives 311.4.
                    myAcCusInvoiceM.DocumentLocalNetAmount = myAcCusInvoiceM.DocumentNetAmount * myCurrencyRate
                    myAcCusInvoiceM.DocumentLocalCentBalance = 0
                    myAcCusInvoiceM.DocumentLocalFinalAmount = myAcCusInvoiceM.DocumentLocalNetAmount
                    myAcCusInvoiceM.DocumentItemGrossTotalWithGST = myAcCusInvoiceD.Sum(Function(x) x.ItemGrossTotalWithGST)
                    myAcCusInvoiceM.DocumentItemGrossTotalWithoutGST = myAcCusInvoiceD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                    myAcCusInvoiceM.DocumentItemDiscountAmountWithGST = myAcCusInvoiceD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                    myAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST = myAcCusInvoiceD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                    myAcCusInvoiceM.DocumentItemTotalPriceWithGST = myAcCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithGST)
                    myAcCusInvoiceM.DocumentItemTotalPriceWithoutGST = myAcCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                    myAcCusInvoiceM.DocumentItemGSTAmount = myAcCusInvoiceD.Sum(Function(x) x.ItemGSTAmount)
                    myAcCusInvoiceM.DocumentItemLocalGSTAmount = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalGSTAmount)
                    myAcCusInvoiceM.DocumentLocalItemGrossTotal = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotal)
                    myAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                    myAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                    myAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                    myAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                    ' The per-tax-type values are set to zero again, and the exemption details
                    ' change here from Nothing to an empty string.
                    myAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0
                    myAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    myAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                    myAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0
                    ' The e-invoice discount is the sum of line discounts before tax. Line
                    ' discounts of 5 and 0 give 5.
                    myAcCusInvoiceM.EInvoiceTotalDiscountValue = myAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST
                    myAcCusInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                    myAcCusInvoiceM.EInvoiceRoundingAmount = 0
                    ' E-invoice tax and net come straight from the line sums: tax 4.2 and net 65
                    ' in the example below.
                    myAcCusInvoiceM.EInvoiceTotalTaxAmount = myAcCusInvoiceM.DocumentItemGSTAmount
                    myAcCusInvoiceM.EInvoiceTotalNetAmount = myAcCusInvoiceM.DocumentItemTotalPriceWithoutGST
                    ' DocumentDiscountAmount is always 0 here, so the amount excluding tax equals
                    ' the line total without GST. Example: 65 excluding tax plus 4.2 tax gives
                    ' 69.2 including tax.
                    myAcCusInvoiceM.EInvoiceTotalExcludingTax = myAcCusInvoiceM.DocumentItemTotalPriceWithoutGST - myAcCusInvoiceM.DocumentDiscountAmount
                    myAcCusInvoiceM.EInvoiceTotalIncludingTax = myAcCusInvoiceM.EInvoiceTotalExcludingTax + myAcCusInvoiceM.DocumentItemGSTAmount
                    ' Payable equals the final amount, which equals the net amount including tax:
                    ' 69.2 in the example.
                    myAcCusInvoiceM.EInvoiceTotalPayableAmount = myAcCusInvoiceM.DocumentFinalAmount
                    ' Outputs are handed back only after every line has been built.
                    paramAcCusInvoiceM = myAcCusInvoiceM
                    paramAcCusInvoiceD = myAcCusInvoiceD
                End With
            Next
            ' With an empty header table the loop would be skipped, and True would be returned
            ' with the outputs untouched. DoSyncData always passes exactly one row.
            myResult = True
        Catch myException As Exception
            ' An exception sets only paramError and does not touch isHasError. DoSyncData
            ' therefore treats it as fatal and ends the run. Any half-built locals are discarded.
            paramError = myException.Message
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Inserts one header row and its lines through command builders. "WHERE 1 = 2" returns no rows
    ''' but gives each table its full column schema, so NewRow has every column. Returns False with
    ''' paramError set on any failure.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusInvoiceM As AcCusInvoiceM, ByRef paramMyAcCusInvoiceD As List(Of AcCusInvoiceD), ByRef paramError As String, ByRef paramAcCusInvoiceMFromExcel As DataTable) As Boolean
        DoSaveToDatabase = False

        ' isOK turns True only after the commit. Any failure before that returns False.
        Dim isOK As Boolean = False
        Try
            Dim SQL1 As String = "SELECT * FROM AcCusInvoiceM WHERE 1 = 2"
            Dim SQL2 As String = "SELECT * FROM AcCusInvoiceD WHERE 1 = 2"

            ' Uses its own connection, separate from myConnection. Each Fill opens and closes it;
            ' it is opened for the updates, which run in one transaction.
            Using myLocalConnection As New SqlConnection(myDBConnection.DBConnectionString)
                ' Both adapters share the local connection. Each command builder derives its
                ' INSERT from its adapter's SELECT, so the inserted columns follow the schema that
                ' SELECT returns.
                Dim Adapter1 As New SqlDataAdapter(SQL1, myLocalConnection)
                Dim CB1 As New SqlCommandBuilder(Adapter1)
                Dim Adapter2 As New SqlDataAdapter(SQL2, myLocalConnection)
                Dim CB2 As New SqlCommandBuilder(Adapter2)
                Dim myTable1 As New DataTable("AcCusInvoiceM")
                ' Fill opens the closed connection, reads the empty result and its schema, and
                ' closes the connection again.
                Adapter1.Fill(myTable1)
                Dim myTable2 As New DataTable("AcCusInvoiceD")
                Adapter2.Fill(myTable2)

                Dim objRow As DataRow
                ' NewRow starts every column at its default value. Any column not assigned below
                ' keeps that value.
                objRow = myTable1.NewRow()
                ' Each header column is copied from the object by name. A name that is not in the
                ' table makes the indexer throw, and the save fails before anything is written.
                objRow("AcCusInvoiceMID") = paramMyAcCusInvoiceM.AcCusInvoiceMID
                objRow("AcCustomerID") = paramMyAcCusInvoiceM.AcCustomerID
                objRow("AcLocationID") = paramMyAcCusInvoiceM.AcLocationID
                ' DocumentDate has no time part, because it was parsed from a date-only string.
                objRow("DocumentDate") = paramMyAcCusInvoiceM.DocumentDate
                ' A blank term is saved as CASH and a blank salesman as NA. Line salesmen fall
                ' back the same way.
                objRow("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcTermID), "CASH", paramMyAcCusInvoiceM.AcTermID)
                objRow("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcSalesmanID), "NA", paramMyAcCusInvoiceM.AcSalesmanID)
                objRow("DocumentItemGrossTotal") = paramMyAcCusInvoiceM.DocumentItemGrossTotal
                objRow("DocumentItemDiscountTotal") = paramMyAcCusInvoiceM.DocumentItemDiscountTotal
                objRow("DocumentItemTotalPrice") = paramMyAcCusInvoiceM.DocumentItemTotalPrice
                objRow("DocumentDiscountType") = paramMyAcCusInvoiceM.DocumentDiscountType
                objRow("DocumentDiscountAmount") = paramMyAcCusInvoiceM.DocumentDiscountAmount
                objRow("DocumentNetAmount") = paramMyAcCusInvoiceM.DocumentNetAmount
                objRow("DocumentCentBalance") = paramMyAcCusInvoiceM.DocumentCentBalance
                objRow("DocumentFinalAmount") = paramMyAcCusInvoiceM.DocumentFinalAmount
                ' The currency follows the customer and the rate follows the sheet, as set in
                ' DoCalculate.
                objRow("AcCurrencyID") = paramMyAcCusInvoiceM.AcCurrencyID
                objRow("CurrencyRate") = paramMyAcCusInvoiceM.CurrencyRate
                objRow("DocumentLocalItemTotalPrice") = paramMyAcCusInvoiceM.DocumentLocalItemTotalPrice
                objRow("DocumentLocalDiscountAmount") = paramMyAcCusInvoiceM.DocumentLocalDiscountAmount
                objRow("DocumentLocalNetAmount") = paramMyAcCusInvoiceM.DocumentLocalNetAmount
                objRow("DocumentLocalCentBalance") = paramMyAcCusInvoiceM.DocumentLocalCentBalance
                objRow("DocumentLocalFinalAmount") = paramMyAcCusInvoiceM.DocumentLocalFinalAmount
                objRow("RefDocumentNo") = paramMyAcCusInvoiceM.RefDocumentNo
                objRow("DocumentRemark") = paramMyAcCusInvoiceM.DocumentRemark
                objRow("ExtraRemark1") = paramMyAcCusInvoiceM.ExtraRemark1
                objRow("ExtraRemark2") = paramMyAcCusInvoiceM.ExtraRemark2
                objRow("ExtraRemark3") = paramMyAcCusInvoiceM.ExtraRemark3
                objRow("ExtraRemark4") = paramMyAcCusInvoiceM.ExtraRemark4
                objRow("DocumentNote") = paramMyAcCusInvoiceM.DocumentNote
                objRow("IsCancel") = paramMyAcCusInvoiceM.IsCancel
                objRow("DocumentYourReference") = paramMyAcCusInvoiceM.DocumentYourReference
                objRow("ShipToRemark") = paramMyAcCusInvoiceM.ShipToRemark
                objRow("ShipToShipVia") = paramMyAcCusInvoiceM.ShipToShipVia
                objRow("ShipToAddress1") = paramMyAcCusInvoiceM.ShipToAddress1
                objRow("ShipToAddress2") = paramMyAcCusInvoiceM.ShipToAddress2
                objRow("ShipToAddress3") = paramMyAcCusInvoiceM.ShipToAddress3
                objRow("ShipToAddress4") = paramMyAcCusInvoiceM.ShipToAddress4
                objRow("ShipToPhone1") = paramMyAcCusInvoiceM.ShipToPhone1
                objRow("ShipToPhone2") = paramMyAcCusInvoiceM.ShipToPhone2
                objRow("ShipToFax") = paramMyAcCusInvoiceM.ShipToFax
                objRow("ShipToContact1") = paramMyAcCusInvoiceM.ShipToContact1
                objRow("ShipToContact2") = paramMyAcCusInvoiceM.ShipToContact2
                objRow("ShipToAttention") = paramMyAcCusInvoiceM.ShipToAttention
                ' The fixed ID and the timestamp from DoCalculate are saved as both creator and
                ' editor.
                objRow("CreateBy") = paramMyAcCusInvoiceM.CreateBy
                objRow("CreateDate") = paramMyAcCusInvoiceM.CreateDate
                objRow("EditBy") = paramMyAcCusInvoiceM.EditBy
                objRow("EditDate") = paramMyAcCusInvoiceM.EditDate
                objRow("Stamp") = paramMyAcCusInvoiceM.Stamp
                objRow("AcCountryID") = paramMyAcCusInvoiceM.AcCountryID
                objRow("AcCompanyID") = paramMyAcCusInvoiceM.AcCompanyID
                objRow("IsEnableGST") = paramMyAcCusInvoiceM.IsEnableGST
                objRow("DocumentItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithGST
                objRow("DocumentItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithoutGST
                objRow("DocumentItemDiscountAmountWithGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithGST
                objRow("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST
                objRow("DocumentItemTotalPriceWithGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithGST
                objRow("DocumentItemTotalPriceWithoutGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithoutGST
                objRow("DocumentItemGSTAmount") = paramMyAcCusInvoiceM.DocumentItemGSTAmount
                objRow("DocumentItemLocalGSTAmount") = paramMyAcCusInvoiceM.DocumentItemLocalGSTAmount
                objRow("DocumentLocalItemGrossTotal") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotal
                objRow("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST
                objRow("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST
                objRow("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST
                objRow("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                objRow("AccountNoTrade") = paramMyAcCusInvoiceM.AccountNoTrade
                objRow("AcAccountDepartmentID") = paramMyAcCusInvoiceM.AcAccountDepartmentID
                objRow("AcAccountJobID") = paramMyAcCusInvoiceM.AcAccountJobID
                objRow("AccountNoDiscount") = paramMyAcCusInvoiceM.AccountNoDiscount
                objRow("AccountNoTax") = paramMyAcCusInvoiceM.AccountNoTax
                objRow("IsDepositTransaction") = paramMyAcCusInvoiceM.IsDepositTransaction
                objRow("AcCusSalesOrderMID") = paramMyAcCusInvoiceM.AcCusSalesOrderMID
                objRow("IsRoundCent") = paramMyAcCusInvoiceM.IsRoundCent
                objRow("ExportDeclarationNumber") = paramMyAcCusInvoiceM.ExportDeclarationNumber
                objRow("SubCompanyIsImport") = paramMyAcCusInvoiceM.SubCompanyIsImport
                objRow("SubCompanyActionBy") = paramMyAcCusInvoiceM.SubCompanyActionBy
                ' An unset nullable date is written as DBNull.Value so the column is stored as
                ' NULL.
                If Not paramMyAcCusInvoiceM.SubCompanyActionDate.HasValue Then
                    objRow("SubCompanyActionDate") = DBNull.Value
                Else
                    objRow("SubCompanyActionDate") = paramMyAcCusInvoiceM.SubCompanyActionDate
                End If
                objRow("IsEnableSVT") = paramMyAcCusInvoiceM.IsEnableSVT
                objRow("IsEnableSLT") = paramMyAcCusInvoiceM.IsEnableSLT
                objRow("SSTExemptionCertNumber") = paramMyAcCusInvoiceM.SSTExemptionCertNumber
                objRow("AcShippingMethodID") = paramMyAcCusInvoiceM.AcShippingMethodID
                objRow("IsEnableEInvoiceMYS") = paramMyAcCusInvoiceM.IsEnableEInvoiceMYS
                objRow("AcEInvoiceDocumentFlowID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentFlowID
                objRow("AcEInvoiceDocumentStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentStatusID
                objRow("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentOverallStatusID
                ' The same HasValue pattern repeats for every nullable date below. DoCalculate
                ' leaves all of them without a value, so each is stored as NULL.
                If Not paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom.HasValue Then
                    objRow("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    objRow("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If Not paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo.HasValue Then
                    objRow("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    objRow("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If Not paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate.HasValue Then
                    objRow("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    objRow("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom.HasValue Then
                    objRow("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    objRow("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo.HasValue Then
                    objRow("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    objRow("EInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate.HasValue Then
                    objRow("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    objRow("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom.HasValue Then
                    objRow("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    objRow("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo.HasValue Then
                    objRow("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    objRow("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom.HasValue Then
                    objRow("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    objRow("EInvoiceEligibleCancelDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo.HasValue Then
                    objRow("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    objRow("EInvoiceEligibleCancelDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo
                End If
                objRow("IsConsolidatedEInvoice") = paramMyAcCusInvoiceM.IsConsolidatedEInvoice
                objRow("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber_Consolidated
                objRow("EInvoiceRegName_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegName_Supplier
                objRow("EInvoiceRegName_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegName_Buyer
                objRow("EInvoiceRegTIN_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Supplier
                objRow("EInvoiceRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Supplier
                objRow("EInvoiceSupplierIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceSupplierIsMalaysian
                objRow("EInvoiceSupplierRegType") = paramMyAcCusInvoiceM.EInvoiceSupplierRegType
                objRow("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_NRIC
                objRow("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT
                objRow("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_BRN
                objRow("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_ARMY
                objRow("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier
                objRow("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier
                objRow("EInvoiceRegEmail_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Supplier
                objRow("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier
                objRow("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier
                objRow("EInvoiceRegTIN_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Buyer
                objRow("EInvoiceRegNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Buyer
                objRow("EInvoiceBuyerIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceBuyerIsMalaysian
                objRow("EInvoiceBuyerRegType") = paramMyAcCusInvoiceM.EInvoiceBuyerRegType
                objRow("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_NRIC
                objRow("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT
                objRow("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_BRN
                objRow("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_ARMY
                objRow("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer
                objRow("EInvoiceRegEmail_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Buyer
                objRow("EInvoiceAddressLine0_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Supplier
                objRow("EInvoiceAddressLine1_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Supplier
                objRow("EInvoiceAddressLine2_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Supplier
                objRow("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Supplier
                objRow("EInvoiceAddressCityName_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Supplier
                objRow("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Supplier
                objRow("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Supplier
                objRow("EInvoiceAddressLine0_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Buyer
                objRow("EInvoiceAddressLine1_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Buyer
                objRow("EInvoiceAddressLine2_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Buyer
                objRow("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Buyer
                objRow("EInvoiceAddressCityName_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Buyer
                objRow("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Buyer
                objRow("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Buyer
                objRow("EInvoiceRegContactNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Supplier
                objRow("EInvoiceRegContactNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Buyer
                objRow("EInvoiceVersion") = paramMyAcCusInvoiceM.EInvoiceVersion
                objRow("AcEInvoiceDocumentTypeID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentTypeID
                objRow("EInvoiceDocumentNumber") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber
                objRow("EInvoiceValidationUUID_Original") = paramMyAcCusInvoiceM.EInvoiceValidationUUID_Original
                objRow("EInvoiceCancelReason") = paramMyAcCusInvoiceM.EInvoiceCancelReason
                ' EInvoiceDate and EInvoiceDateTime are assigned directly. DoCalculate always sets
                ' both from the document date, the second with the clock time added.
                objRow("EInvoiceDate") = paramMyAcCusInvoiceM.EInvoiceDate
                objRow("EInvoiceDateTime") = paramMyAcCusInvoiceM.EInvoiceDateTime
                objRow("EInvoiceIssuerDigitalSignature") = paramMyAcCusInvoiceM.EInvoiceIssuerDigitalSignature
                objRow("AcEInvoiceCurrencyID") = paramMyAcCusInvoiceM.AcEInvoiceCurrencyID
                objRow("EInvoiceCurrencyRate") = paramMyAcCusInvoiceM.EInvoiceCurrencyRate
                objRow("AcEInvoiceBillingFrequencyID") = paramMyAcCusInvoiceM.AcEInvoiceBillingFrequencyID
                If Not paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate.HasValue Then
                    objRow("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    objRow("EInvoiceBillingPeriodStartDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate.HasValue Then
                    objRow("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    objRow("EInvoiceBillingPeriodEndDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate
                End If
                objRow("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusInvoiceM.AcEInvoiceItemTaxTypeID_Document
                objRow("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType
                objRow("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                objRow("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails
                objRow("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax
                objRow("EInvoiceTotalExcludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalExcludingTax
                objRow("EInvoiceTotalIncludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalIncludingTax
                objRow("EInvoiceTotalNetAmount") = paramMyAcCusInvoiceM.EInvoiceTotalNetAmount
                objRow("EInvoiceTotalDiscountValue") = paramMyAcCusInvoiceM.EInvoiceTotalDiscountValue
                objRow("EInvoiceTotalFeeChargeAmount") = paramMyAcCusInvoiceM.EInvoiceTotalFeeChargeAmount
                objRow("EInvoiceTotalTaxAmount") = paramMyAcCusInvoiceM.EInvoiceTotalTaxAmount
                objRow("EInvoiceTotalPayableAmount") = paramMyAcCusInvoiceM.EInvoiceTotalPayableAmount
                objRow("EInvoiceRoundingAmount") = paramMyAcCusInvoiceM.EInvoiceRoundingAmount
                objRow("AcEInvoicePaymentModeID") = paramMyAcCusInvoiceM.AcEInvoicePaymentModeID
                objRow("EInvoiceSupplierBankAccountNumber") = paramMyAcCusInvoiceM.EInvoiceSupplierBankAccountNumber
                objRow("EInvoicePaymentTerms") = paramMyAcCusInvoiceM.EInvoicePaymentTerms
                objRow("EInvoicePrePaymentAmount") = paramMyAcCusInvoiceM.EInvoicePrePaymentAmount
                If Not paramMyAcCusInvoiceM.EInvoicePrePaymentDate.HasValue Then
                    objRow("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    objRow("EInvoicePrePaymentDate") = paramMyAcCusInvoiceM.EInvoicePrePaymentDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime.HasValue Then
                    objRow("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    objRow("EInvoicePrePaymentDateTime") = paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime
                End If
                objRow("EInvoicePrePaymentReferenceNumber") = paramMyAcCusInvoiceM.EInvoicePrePaymentReferenceNumber
                objRow("EInvoiceBillReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceBillReferenceNumber
                objRow("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusInvoiceM.EInvoiceIsShippingRecipientApplicable
                objRow("EInvoiceIsBillingSameAsShipping") = paramMyAcCusInvoiceM.EInvoiceIsBillingSameAsShipping
                objRow("EInvoiceShippingRecipientName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientName
                objRow("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine0
                objRow("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine1
                objRow("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine2
                objRow("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone
                objRow("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressCityName
                objRow("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient
                objRow("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient
                objRow("EInvoiceShippingRecipientTIN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientTIN
                objRow("EInvoiceShippingRecipientRegNumber") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber
                objRow("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientIsMalaysian
                objRow("EInvoiceShippingRecipientRegType") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegType
                objRow("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC
                objRow("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT
                objRow("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN
                objRow("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY
                objRow("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormReferenceNumber
                objRow("EInvoiceIncoterms") = paramMyAcCusInvoiceM.EInvoiceIncoterms
                objRow("EInvoiceFreeTradeAgreement") = paramMyAcCusInvoiceM.EInvoiceFreeTradeAgreement
                objRow("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter
                objRow("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber
                objRow("EInvoiceAdditionalDiscountAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalDiscountAmount
                objRow("EInvoiceAdditionalFeeAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalFeeAmount
                objRow("EInvoiceOtherChargesIsEnabled") = paramMyAcCusInvoiceM.EInvoiceOtherChargesIsEnabled
                objRow("EInvoiceOtherChargesAmount") = paramMyAcCusInvoiceM.EInvoiceOtherChargesAmount
                objRow("EInvoiceOtherChargesReason") = paramMyAcCusInvoiceM.EInvoiceOtherChargesReason
                objRow("EInvoiceSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionUUID
                objRow("EInvoiceValidationUUID") = paramMyAcCusInvoiceM.EInvoiceValidationUUID
                If Not paramMyAcCusInvoiceM.EInvoiceValidationDateTime.HasValue Then
                    objRow("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    objRow("EInvoiceValidationDateTime") = paramMyAcCusInvoiceM.EInvoiceValidationDateTime
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceValidationDate.HasValue Then
                    objRow("EInvoiceValidationDate") = DBNull.Value
                Else
                    objRow("EInvoiceValidationDate") = paramMyAcCusInvoiceM.EInvoiceValidationDate
                End If
                objRow("EInvoiceValidationLink") = paramMyAcCusInvoiceM.EInvoiceValidationLink
                objRow("EInvoiceSubmissionDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentUUID
                objRow("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                objRow("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentIsRejected
                objRow("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode
                objRow("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage
                objRow("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget
                objRow("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If Not paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate.HasValue Then
                    objRow("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    objRow("EInvoiceSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate
                End If
                objRow("EInvoiceSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBy
                objRow("EInvoiceSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBody
                If Not paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate.HasValue Then
                    objRow("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    objRow("EInvoiceSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate
                End If
                objRow("EInvoiceSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBy
                objRow("EInvoiceSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBody
                objRow("EInvoiceSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseIsError
                objRow("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode
                objRow("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorCode
                objRow("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorMessage
                objRow("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorTarget
                objRow("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorDetails
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate.HasValue Then
                    objRow("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    objRow("EInvoiceGetSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate
                End If
                objRow("EInvoiceGetSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBy
                objRow("EInvoiceGetSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBody
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate.HasValue Then
                    objRow("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    objRow("EInvoiceGetSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate
                End If
                objRow("EInvoiceGetSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBy
                objRow("EInvoiceGetSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBody
                objRow("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseIsError
                objRow("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                objRow("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode
                objRow("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage
                objRow("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget
                objRow("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails
                objRow("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID
                objRow("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived.HasValue Then
                    objRow("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    objRow("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                objRow("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus
                objRow("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID
                objRow("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                objRow("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID
                objRow("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID
                objRow("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName
                objRow("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                objRow("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                objRow("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName
                objRow("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID
                objRow("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued.HasValue Then
                    objRow("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    objRow("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived.HasValue Then
                    objRow("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    objRow("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated.HasValue Then
                    objRow("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    objRow("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                objRow("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales
                objRow("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                objRow("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount
                objRow("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal
                objRow("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime.HasValue Then
                    objRow("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    objRow("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime.HasValue Then
                    objRow("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    objRow("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                objRow("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason
                objRow("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If Not paramMyAcCusInvoiceM.EInvoiceCancelRequestDate.HasValue Then
                    objRow("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    objRow("EInvoiceCancelRequestDate") = paramMyAcCusInvoiceM.EInvoiceCancelRequestDate
                End If
                objRow("EInvoiceCancelRequestBy") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBy
                objRow("EInvoiceCancelRequestBody") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBody
                If Not paramMyAcCusInvoiceM.EInvoiceCancelResponseDate.HasValue Then
                    objRow("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    objRow("EInvoiceCancelResponseDate") = paramMyAcCusInvoiceM.EInvoiceCancelResponseDate
                End If
                objRow("EInvoiceCancelResponseBy") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBy
                objRow("EInvoiceCancelResponseBody") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBody
                objRow("EInvoiceCancelResponseIsError") = paramMyAcCusInvoiceM.EInvoiceCancelResponseIsError
                objRow("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode
                objRow("EInvoiceCancelResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorCode
                objRow("EInvoiceCancelResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorMessage
                objRow("EInvoiceCancelResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorTarget
                objRow("EInvoiceCancelResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorDetails
                objRow("EInvoiceProcessStamp") = paramMyAcCusInvoiceM.EInvoiceProcessStamp
                objRow("EInvoiceProcessName") = paramMyAcCusInvoiceM.EInvoiceProcessName
                objRow("EInvoiceProcessBy") = paramMyAcCusInvoiceM.EInvoiceProcessBy
                If Not paramMyAcCusInvoiceM.EInvoiceProcessStartDate.HasValue Then
                    objRow("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    objRow("EInvoiceProcessStartDate") = paramMyAcCusInvoiceM.EInvoiceProcessStartDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceProcessEndDate.HasValue Then
                    objRow("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    objRow("EInvoiceProcessEndDate") = paramMyAcCusInvoiceM.EInvoiceProcessEndDate
                End If
                objRow("EInvoiceProcessLog") = paramMyAcCusInvoiceM.EInvoiceProcessLog
                objRow("EInvoiceSEPSelfServiceUrl") = paramMyAcCusInvoiceM.EInvoiceSEPSelfServiceUrl
                objRow("EInvoiceMatchType") = paramMyAcCusInvoiceM.EInvoiceMatchType
                objRow("EInvoiceMatchDocumentNo") = paramMyAcCusInvoiceM.EInvoiceMatchDocumentNo
                objRow("EInvoiceMatchReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceMatchReferenceNumber
                ' Nothing reaches the database until both tables are filled. Update then inserts
                ' the added rows.
                myTable1.Rows.Add(objRow)
                ' One detail row per line object, in the order DoCalculate built them, so the
                ' saved lines follow sheet order.
                For Each myAcCusInvoiceD As AcCusInvoiceD In paramMyAcCusInvoiceD
                    Dim objDetail As DataRow
                    objDetail = myTable2.NewRow()
                    ' The GUID from DoCalculate is the line's key. The header ID on the next line
                    ' links it back.
                    objDetail("AcCusInvoiceDID") = myAcCusInvoiceD.AcCusInvoiceDID
                    ' This is the header key inserted in the same transaction.
                    objDetail("AcCusInvoiceMID") = myAcCusInvoiceD.AcCusInvoiceMID
                    ' ItemNo and ItemDisplaySeq are the 1-based sheet positions set by
                    ' DoCalculate.
                    objDetail("ItemNo") = myAcCusInvoiceD.ItemNo
                    objDetail("ItemDisplaySeq") = myAcCusInvoiceD.ItemDisplaySeq
                    objDetail("AcCompanyID") = myAcCusInvoiceD.AcCompanyID
                    objDetail("AcStockID") = myAcCusInvoiceD.AcStockID
                    objDetail("AcStockUOMID") = myAcCusInvoiceD.AcStockUOMID
                    objDetail("ItemUnitPrice") = myAcCusInvoiceD.ItemUnitPrice
                    objDetail("ItemQuantity") = myAcCusInvoiceD.ItemQuantity
                    objDetail("ItemGrossTotal") = myAcCusInvoiceD.ItemGrossTotal
                    ' Line string values that are Nothing are stored as DBNull.
                    objDetail("ItemDiscountType") = If(myAcCusInvoiceD.ItemDiscountType Is Nothing, DBNull.Value, myAcCusInvoiceD.ItemDiscountType)
                    objDetail("ItemDiscountAmount") = myAcCusInvoiceD.ItemDiscountAmount
                    objDetail("ItemTotalPrice") = myAcCusInvoiceD.ItemTotalPrice
                    objDetail("ItemCurrencyRate") = myAcCusInvoiceD.ItemCurrencyRate
                    objDetail("ItemLocalGrossTotal") = myAcCusInvoiceD.ItemLocalGrossTotal
                    objDetail("ItemLocalDiscountAmount") = myAcCusInvoiceD.ItemLocalDiscountAmount
                    objDetail("ItemLocalTotalPrice") = myAcCusInvoiceD.ItemLocalTotalPrice
                    objDetail("ItemRemark1") = If(myAcCusInvoiceD.ItemRemark1 Is Nothing, DBNull.Value, myAcCusInvoiceD.ItemRemark1)
                    objDetail("ItemRemark2") = If(myAcCusInvoiceD.ItemRemark2 Is Nothing, DBNull.Value, myAcCusInvoiceD.ItemRemark2)
                    objDetail("MatchIsActive") = myAcCusInvoiceD.MatchIsActive
                    objDetail("MatchType") = If(myAcCusInvoiceD.MatchType Is Nothing, DBNull.Value, myAcCusInvoiceD.MatchType)
                    objDetail("MatchDocumentNo") = If(myAcCusInvoiceD.MatchDocumentNo Is Nothing, DBNull.Value, myAcCusInvoiceD.MatchDocumentNo)
                    objDetail("MatchItemNo") = myAcCusInvoiceD.MatchItemNo
                    objDetail("CreateBy") = If(myAcCusInvoiceD.CreateBy Is Nothing, DBNull.Value, myAcCusInvoiceD.CreateBy)
                    objDetail("CreateDate") = If(myAcCusInvoiceD.CreateDate Is Nothing, DBNull.Value, myAcCusInvoiceD.CreateDate)
                    objDetail("EditBy") = If(myAcCusInvoiceD.EditBy Is Nothing, DBNull.Value, myAcCusInvoiceD.EditBy)
                    objDetail("EditDate") = If(myAcCusInvoiceD.EditDate Is Nothing, DBNull.Value, myAcCusInvoiceD.EditDate)
                    objDetail("Stamp") = myAcCusInvoiceD.Stamp
                    objDetail("AcTaxID") = If(myAcCusInvoiceD.AcTaxID Is Nothing, DBNull.Value, myAcCusInvoiceD.AcTaxID)
                    objDetail("ItemIsGSTInclusive") = myAcCusInvoiceD.ItemIsGSTInclusive
                    objDetail("ItemIsCapitalGoods") = myAcCusInvoiceD.ItemIsCapitalGoods
                    objDetail("ItemGSTPercent") = myAcCusInvoiceD.ItemGSTPercent
                    objDetail("ItemUnitPriceInput") = myAcCusInvoiceD.ItemUnitPriceInput
                    objDetail("ItemUnitPriceWithGST") = myAcCusInvoiceD.ItemUnitPriceWithGST
                    objDetail("ItemUnitPriceWithoutGST") = myAcCusInvoiceD.ItemUnitPriceWithoutGST
                    objDetail("ItemGrossTotalWithGST") = myAcCusInvoiceD.ItemGrossTotalWithGST
                    objDetail("ItemGrossTotalWithoutGST") = myAcCusInvoiceD.ItemGrossTotalWithoutGST
                    objDetail("ItemDiscountAmountWithGST") = myAcCusInvoiceD.ItemDiscountAmountWithGST
                    objDetail("ItemDiscountAmountWithoutGST") = myAcCusInvoiceD.ItemDiscountAmountWithoutGST
                    objDetail("ItemTotalPriceWithGST") = myAcCusInvoiceD.ItemTotalPriceWithGST
                    objDetail("ItemTotalPriceWithoutGST") = myAcCusInvoiceD.ItemTotalPriceWithoutGST
                    objDetail("ItemGSTAmount") = myAcCusInvoiceD.ItemGSTAmount
                    objDetail("ItemLocalGSTAmount") = myAcCusInvoiceD.ItemLocalGSTAmount
                    objDetail("ItemLocalGrossTotalWithGST") = myAcCusInvoiceD.ItemLocalGrossTotalWithGST
                    objDetail("ItemLocalGrossTotalWithoutGST") = myAcCusInvoiceD.ItemLocalGrossTotalWithoutGST
                    objDetail("ItemLocalDiscountAmountWithGST") = myAcCusInvoiceD.ItemLocalDiscountAmountWithGST
                    objDetail("ItemLocalDiscountAmountWithoutGST") = myAcCusInvoiceD.ItemLocalDiscountAmountWithoutGST
                    objDetail("ItemLocalTotalPriceWithGST") = myAcCusInvoiceD.ItemLocalTotalPriceWithGST
                    objDetail("ItemLocalTotalPriceWithoutGST") = myAcCusInvoiceD.ItemLocalTotalPriceWithoutGST
                    objDetail("AccountNoItem") = myAcCusInvoiceD.AccountNoItem
                    objDetail("AccountNoGST") = myAcCusInvoiceD.AccountNoGST
                    objDetail("AcAccountDepartmentID") = myAcCusInvoiceD.AcAccountDepartmentID
                    objDetail("AcAccountJobID") = myAcCusInvoiceD.AcAccountJobID
                    objDetail("AcDocumentChannelID") = If(myAcCusInvoiceD.AcDocumentChannelID Is Nothing, DBNull.Value, myAcCusInvoiceD.AcDocumentChannelID)
                    objDetail("AcDocumentChannelStoreID") = If(myAcCusInvoiceD.AcDocumentChannelStoreID Is Nothing, DBNull.Value, myAcCusInvoiceD.AcDocumentChannelStoreID)
                    objDetail("AcDocumentChannelOrderID") = If(myAcCusInvoiceD.AcDocumentChannelOrderID Is Nothing, DBNull.Value, myAcCusInvoiceD.AcDocumentChannelOrderID)
                    objDetail("AcDocumentChannelOrderItemID") = If(myAcCusInvoiceD.AcDocumentChannelOrderItemID Is Nothing, DBNull.Value, myAcCusInvoiceD.AcDocumentChannelOrderItemID)
                    ' DoCalculate leaves line salesmen empty, so each line takes the header
                    ' salesman, or NA when that is blank too.
                    objDetail("AcSalesmanID") = If(Not String.IsNullOrEmpty(myAcCusInvoiceD.AcSalesmanID), myAcCusInvoiceD.AcSalesmanID, If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcSalesmanID), "NA", paramMyAcCusInvoiceM.AcSalesmanID))
                    objDetail("AcSalesmanID02") = If(myAcCusInvoiceD.AcSalesmanID02 Is Nothing, DBNull.Value, myAcCusInvoiceD.AcSalesmanID02)
                    objDetail("SalesmanCommissionAmount") = myAcCusInvoiceD.SalesmanCommissionAmount
                    objDetail("SalesmanCommissionAmount02") = myAcCusInvoiceD.SalesmanCommissionAmount02
                    objDetail("AcTariffID") = If(myAcCusInvoiceD.AcTariffID Is Nothing, DBNull.Value, myAcCusInvoiceD.AcTariffID)
                    objDetail("AcDocumentMarketplaceOrderID") = If(myAcCusInvoiceD.AcDocumentMarketplaceOrderID Is Nothing, DBNull.Value, myAcCusInvoiceD.AcDocumentMarketplaceOrderID)
                    objDetail("AcDocumentMarketplaceChannelName") = If(myAcCusInvoiceD.AcDocumentMarketplaceChannelName Is Nothing, DBNull.Value, myAcCusInvoiceD.AcDocumentMarketplaceChannelName)
                    objDetail("StockBarcode") = If(myAcCusInvoiceD.StockBarcode Is Nothing, DBNull.Value, myAcCusInvoiceD.StockBarcode)
                    objDetail("ItemRemark3") = If(myAcCusInvoiceD.ItemRemark3 Is Nothing, DBNull.Value, myAcCusInvoiceD.ItemRemark3)
                    objDetail("AcEInvoiceItemClassificationID") = If(myAcCusInvoiceD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, myAcCusInvoiceD.AcEInvoiceItemClassificationID)
                    ' The description is assigned without a Nothing check. DoCalculate sets it
                    ' from ItemRemark1, which comes from ToString and is therefore never Nothing.
                    objDetail("EInvoiceItemDescription") = myAcCusInvoiceD.EInvoiceItemDescription
                    objDetail("EInvoiceItemUnitPrice") = myAcCusInvoiceD.EInvoiceItemUnitPrice
                    objDetail("AcEInvoiceItemTaxTypeID") = myAcCusInvoiceD.AcEInvoiceItemTaxTypeID
                    objDetail("EInvoiceItemTaxRate") = myAcCusInvoiceD.EInvoiceItemTaxRate
                    objDetail("EInvoiceItemTaxAmount") = myAcCusInvoiceD.EInvoiceItemTaxAmount
                    objDetail("EInvoiceItemTaxExemptionDetails") = If(myAcCusInvoiceD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, myAcCusInvoiceD.EInvoiceItemTaxExemptionDetails)
                    objDetail("EInvoiceItemAmountExemptedFromTax") = myAcCusInvoiceD.EInvoiceItemAmountExemptedFromTax
                    objDetail("EInvoiceItemSubTotal") = myAcCusInvoiceD.EInvoiceItemSubTotal
                    objDetail("EInvoiceItemTotalExcludingTax") = myAcCusInvoiceD.EInvoiceItemTotalExcludingTax
                    objDetail("EInvoiceItemQuantity") = myAcCusInvoiceD.EInvoiceItemQuantity
                    ' The measurement is at most five characters, cut in DoCalculate.
                    objDetail("EInvoiceItemMeasurement") = If(myAcCusInvoiceD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, myAcCusInvoiceD.EInvoiceItemMeasurement)
                    objDetail("EInvoiceItemDiscountRate") = myAcCusInvoiceD.EInvoiceItemDiscountRate
                    objDetail("EInvoiceItemDiscountAmount") = myAcCusInvoiceD.EInvoiceItemDiscountAmount
                    objDetail("EInvoiceItemFeeChargeRate") = myAcCusInvoiceD.EInvoiceItemFeeChargeRate
                    objDetail("EInvoiceItemFeeChargeAmount") = myAcCusInvoiceD.EInvoiceItemFeeChargeAmount
                    objDetail("EInvoiceItemProductTariffCode") = If(myAcCusInvoiceD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, myAcCusInvoiceD.EInvoiceItemProductTariffCode)
                    objDetail("AcEInvoiceItemOriginCountryID") = If(myAcCusInvoiceD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, myAcCusInvoiceD.AcEInvoiceItemOriginCountryID)
                    objDetail("AcINCardPointExemptID") = If(myAcCusInvoiceD.AcINCardPointExemptID Is Nothing, DBNull.Value, myAcCusInvoiceD.AcINCardPointExemptID)
                    myTable2.Rows.Add(objDetail)
                Next
                ' The header is inserted before its lines. The two updates are in one
                ' transaction. If the lines fail, the header is not saved either.
                Adapter1.InsertCommand = CB1.GetInsertCommand()
                Adapter2.InsertCommand = CB2.GetInsertCommand()
                ' The connection is opened explicitly here, because a transaction can only begin
                ' on an open connection.
                myLocalConnection.Open()
                ' If an Update throws before Commit, disposing the uncommitted transaction rolls
                ' it back. No partial header or lines remain.
                Using myTrans As SqlTransaction = myLocalConnection.BeginTransaction()
                    ' Both insert commands must be enlisted. SqlClient refuses to run a command
                    ' without the transaction while the connection has a pending one.
                    Adapter1.InsertCommand.Transaction = myTrans
                    Adapter2.InsertCommand.Transaction = myTrans
                    ' Update inserts the single added header row. The lines follow in the next
                    ' call.
                    Adapter1.Update(myTable1)
                    Adapter2.Update(myTable2)
                    ' Only after Commit can other connections see the rows under the default
                    ' isolation level. That includes the posting call DoSyncData makes next.
                    myTrans.Commit()
                End Using

            End Using

            ' Reached only after the commit and the disposal of the local connection.
            isOK = True
        Catch myException As Exception
            ' Only the message is returned. DoSyncData turns it into an exception that ends the
            ' run.
            paramError = myException.Message
            isOK = False
        End Try

        Return isOK

    End Function

    ''' <summary>
    ''' Posts one saved invoice by calling pfPostCusInvoiceEInvoice with its ID. Returns False with
    ''' paramError set when the call fails.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusInvoiceM As AcCusInvoiceM, ByRef paramError As String) As Boolean
        DoPostingTransaction = False
        Dim isOK As Boolean = False

        Try
            Using myLocalConnection As New SqlConnection(myDBConnection.DBConnectionString)
                ' The connection is opened by hand because ExecuteNonQuery, unlike Fill, needs an
                ' open connection.
                myLocalConnection.Open()
                ' The ID goes in as a parameter, not spliced into the command text.
                Dim mysqlCmd As New SqlCommand("EXEC pfPostCusInvoiceEInvoice @AcCusInvoiceMID", myLocalConnection)
                ' The command text is an EXEC statement, so the command type stays Text even
                ' though it runs a stored procedure.
                mysqlCmd.CommandType = CommandType.Text
                ' The timeout is in seconds, so 600 gives the procedure up to 10 minutes.
                mysqlCmd.CommandTimeout = 600

                ' AddWithValue infers nvarchar from the String value. SqlClient accepts the name
                ' without the @ and matches it to @AcCusInvoiceMID.
                mysqlCmd.Parameters.AddWithValue("AcCusInvoiceMID", paramMyAcCusInvoiceM.AcCusInvoiceMID)
                ' The procedure's result is not read. Posting fails only when the procedure raises
                ' an error, which surfaces as an exception.
                mysqlCmd.ExecuteNonQuery()
                ' The Using block would also close the connection on exit.
                myLocalConnection.Close()
            End Using
            ' True only when the procedure finished without raising an error.
            isOK = True
        Catch myException As Exception
            ' Only the message is returned. DoSyncData throws it, which ends the run and leaves
            ' the saved invoice unposted.
            paramError = myException.Message
            isOK = False
        End Try

        Return isOK

    End Function

    ''' <summary>
    ''' These are the columns a sheet must have to be imported, including every column the run
    ''' reads later, so a sheet without one goes to Error instead of ending the run.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            ' Clear stops the list from growing on every run. Without it, each name would appear
            ' once per run and be reported that many times when missing.
            .Clear()
            ' These names are matched against the sheet's column headers. Case is ignored when no
            ' exact match exists.
            .Add("Document Date")
            .Add("Document Number")
            .Add("Customer ID")
            .Add("Currency Rate")
            .Add("CompanyName")
            .Add("SEQ")
            .Add("Stock ID")
            .Add("Item Remark 1")
            .Add("Quantity")
            .Add("UOM ID")
            .Add("Unit Price")
            ' Amount must be present, even though only the log in DoSyncData reads it.
            .Add("Amount")
            .Add("Location ID")
            .Add("Classification")
            .Add("Salesman ID")
            .Add("TERMS")
            .Add("Document Reference")
            .Add("Document Remark")
            .Add("Discount")
            .Add("Tax")
            .Add("TaxInclusive")
            .Add("TaxAmt")

        End With
    End Sub

    ''' <summary>
    ''' Returns True when every expected column exists in the first table. Each missing name is
    ''' appended to paramColumnsNotFound, which the caller passes in empty. A missing dataset or
    ''' table is caught and gives False with nothing added.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        ' isValid starts False, so any exception leaves the answer False.
        Dim isValid As Boolean = False

        Try
            Dim myTotalNotFound As Integer = 0
            For Each s As String In FExpectedColumnList
                ' IndexOf returns -1 for an absent column. It falls back to a match that ignores
                ' case when no exact match exists.
                If dsExcelImported.Tables(0).Columns.IndexOf(s) < 0 Then
                    myTotalNotFound += 1
                    ' Missing names are added in the order of FExpectedColumnList, so the error
                    ' logs list them in that order.
                    paramColumnsNotFound.Add(s)
                End If
            Next

            ' Example: a sheet with 20 of the 22 expected names leaves myTotalNotFound at 2, and
            ' the method returns False.
            If myTotalNotFound = 0 Then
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
