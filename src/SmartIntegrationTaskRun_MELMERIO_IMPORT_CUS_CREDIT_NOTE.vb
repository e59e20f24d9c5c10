Imports System.IO
Imports Atp.FileSystem
Imports CsvHelper
Imports CsvHelper.Configuration
Imports DevExpress.Utils.CommonDialogs
Imports DevExpress.XtraBars.Mvvm
Imports DevExpress.XtraRichEdit.Commands
Imports DevExpress.XtraSpreadsheet.Model
Imports ValbeRo.EldeNix.DynaMod.Models
Imports FlexCel.Report
Imports System.Globalization
Imports System.Data.SqlClient
Imports ValbeRo.EldeNix.Metadata

''' <summary>
''' Import task for customer credit notes that arrive as spreadsheet files. One document is built
''' per distinct Document Number.
''' </summary>
Public Class SmartIntegrationTaskRun_MELMERIO_IMPORT_CUS_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Shared by DoCalculate for the customer record and the per-line tax queries, and handed to
    ''' the company settings object; it is replaced with a fresh connection on the run's connection
    ''' string at the start of each DoSyncData. The shown code never opens it itself, so each
    ''' SqlDataAdapter.Fill on it opens and closes it around its own query.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Holds the column names every imported sheet must carry. DoInit_ExpectedColumnList refills it
    ''' at the start of each run and IsValidExcelColumns reads it for each file, so the fill must
    ''' come first; with an empty list every file would pass the check.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' Set by DoCalculate when a line's tax code has no AcTax row, then read and cleared by
    ''' DoSyncData right after each DoCalculate call. It carries that case out of DoCalculate, whose
    ''' paramError stays empty on that path.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' The message that goes with isHasError; DoSyncData writes it to the run log between separator
    ''' lines and then resets it to an empty string before the next document.
    ''' </summary>
    Private ErrorMsg As String = ""
    Private isMoveToError As Boolean = False

    ''' <summary>
    ''' Only forwards the trigger method to the base class; the import work of this task is in the
    ''' DoSyncData override below.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New
        ' This ID identifies the import task to the base class.
        AcIntegrationTaskMID = IntegrationTaskEnum.MELMERIO_IMPORT_CUS_CREDIT_NOTE
    End Sub

    ''' <summary>
    ''' Processes every matching file in the import folder. A file with missing columns goes to
    ''' Error. A file with unknown locations or customers is left where it is. Otherwise each new
    ''' document number is built, saved and posted, and the file is archived.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base step runs first, before the per-run flags are reset and before any file in the
        ' import folder is listed.
        MyBase.DoSyncData()

        ' These fields live on the instance, so they are cleared at the start of each run.
        isHasError = False
        ErrorMsg = ""

        isMoveToError = False

        Dim currDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim iSyncCount As Integer = 0
        Dim myMessage As String = String.Empty

        ' Rebuilding the list here keeps it current for every run; IsValidExcelColumns inside the
        ' file loop depends on it being filled before the first file is checked.
        Me.DoInit_ExpectedColumnList()

        ' This connection is used by DoCalculate for the customer and tax lookups. Saving and
        ' posting open their own connections.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        ' Built once per run on myConnection and handed to DoCalculate for every document, which
        ' takes the posting accounts, department, job, SVT and SLT flags, supplier e-invoice data
        ' and the IsEInvoiceMYSEffective check from it.
        Dim myCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)

        ' Also built once per run; in the shown code DoCalculate reads only its EInvoiceVersion,
        ' which is stamped on each master.
        Dim myISysEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' Everything from listing the folder to the last file runs inside this single Try, so an
        ' exception from any file, including the ones thrown on purpose after a failed
        ' calculation, save or post, stops the whole loop and lands in the Catch at the end.
        Try
            ' Run-level failure flag. Nothing clears it inside the loop, so one failed file or
            ' skipped document makes the final status Failed even when every later file succeeds.
            Dim isError As Boolean = False
            Dim myRowCount As Integer
            Dim myman As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            ' iCurrRow counts files for the progress text and iRowCount holds the file total;
            ' neither of them counts documents.
            Dim iCurrRow As Integer = 0
            Dim iRowCount As Integer = 0

            ' Every path below is built from this folder, so the Error and Processed subfolders
            ' always sit under the folder being scanned.
            Dim myFolderPath As String = ImportPath
            ' Used as the search pattern of Directory.GetFiles, so it may hold wildcards and is
            ' matched against file names only, not against subfolder paths.
            Dim mySearchPattern = FileFormatFileName

            ' Both folders sit inside the import folder and are created only when first needed.
            Dim myErrorPath As String = Path.Combine(myFolderPath, "Error")
            Dim myArchivePath As String = Path.Combine(myFolderPath, "Processed")

            ' TopDirectoryOnly keeps files already moved into the Error and Processed subfolders
            ' from being picked up again. Sorting makes files run in a repeatable name order.
            Dim di As String() = Directory.GetFiles(myFolderPath, mySearchPattern, SearchOption.TopDirectoryOnly)
            ' All entries share the same folder prefix, so sorting the full paths orders the files
            ' by their names.
            Array.Sort(di)

            ' With no matching files the loop below never runs, isError stays False and the run
            ' ends as Success with "Process completed.".
            iRowCount = di.Length

            ' The bar counts files, not documents, and moves forward before each file is
            ' processed.
            pbarMaster.Properties.Maximum = iRowCount
            ' Position starts at 0 and is raised before each file, so with three files the bar
            ' shows 1, 2 and 3 of 3 while each file is being read.
            pbarMaster.Position = 0

            For Each currentFile In di

                ' The status is reset to Success for each file, so a failed check on one file does
                ' not stop the next.
                SyncStatus = SyncStatusEnum.Success
                ' Set only when a document number in this file carries more than one date; after
                ' the archive copy it decides whether the file is deleted from the import folder.
                Dim isErrorInFile As Boolean = False

                ' Counts this file for the "[n/total files]" text; the second of three files shows
                ' "[2/3 files]", and the "n0" format adds the culture's group separator to large
                ' counts.
                iCurrRow = iCurrRow + 1
                iSyncCount = iSyncCount + 1

                ' Collects the missing-column message for this file only; it is created fresh per
                ' file so messages from earlier files are not repeated in the log.
                Dim mySB As New Text.StringBuilder

                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", currentFile, iCurrRow.ToString("n0"), iRowCount.ToString("n0"))
                ' The text shown on the label is also written to the run log, so the log holds the
                ' full path of every file the run picked up, in processing order.
                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1
                ' DoEvents lets the form repaint the progress label and bar while this loop runs
                ' on the UI thread.
                Application.DoEvents()

                ' A new importer is created for each file, so the dataset read below belongs only
                ' to the current file. An exception while reading the file is not caught here and
                ' ends the run through the outer handler, leaving the file where it is.
                Dim mySmartExcelLib As New SmartExcelLib
                mySmartExcelLib.DoImportFile(currentFile, True)

                Dim myStatus As String = String.Empty
                ' May be Nothing or hold no tables; the trim step below is guarded against both,
                ' and the column check then reports the file as invalid.
                Dim myGetData As DataSet = mySmartExcelLib.DatasetForProcessing

                ' When the import gives no dataset or no tables, trimming is skipped and the
                ' column check below rejects the file.
                If Not myGetData Is Nothing AndAlso myGetData.Tables.Count > 0 Then

                    ' Only the first table is used here and by every later step, so any further
                    ' tables in the dataset are ignored.
                    Dim dtLine As DataTable = myGetData.Tables(0)
                    ' Only these text columns are trimmed. Document Date, Tax and the numeric
                    ' columns are not, so a Tax code with a trailing space reaches the tax mapping
                    ' and AcTax lookup as written, and a date with a stray space fails the exact
                    ' date parse in DoCalculate.
                    Dim headerColumns() As String = {"Document Number", "Customer ID", "CompanyName", "Salesman ID", "TERMS",
                        "Document Reference", "Document Remark", "Location ID",
                        "Document Number Orig", "Stock ID", "Item Remark 1", "UOM ID", "Classification"}

                    ' Loop through each row and trim all column values
                    For Each row As DataRow In dtLine.Rows
                        ' Trimming matters because the location, customer and document-number
                        ' checks below compare exact strings, and "A01 " would not match "A01".
                        ' Names missing from the table are skipped, so this list may name columns
                        ' a file does not carry.
                        For Each colName In headerColumns
                            If Not dtLine.Columns.Contains(colName) Then
                                Continue For
                            End If

                            ' DBNull cells are left as DBNull rather than being turned into empty
                            ' strings.
                            If IsDBNull(row(colName)) Then
                                Continue For
                            End If

                            ' The trimmed value is written back into the first table itself, so
                            ' the location, customer and document-number checks, the DataView
                            ' filters and DoCalculate all see the trimmed text.
                            row(colName) = row(colName).ToString().Trim()
                        Next
                    Next

                End If

                Dim myErrorColumns As New List(Of String)
                ' Called for every file, including one that yielded no dataset; the names it puts
                ' into myErrorColumns are exactly what the message below lists.
                If Not Me.IsValidExcelColumns(myGetData, myErrorColumns) Then

                    mySB.AppendLine()
                    ' The message is the file path, a line break, "Columns must exists for:" and
                    ' then one missing column name per line, written both to the run log and to
                    ' SyncErrorLog.
                    mySB.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", currentFile, vbCrLf))

                    ' SyncErrorLog collects messages for the whole run; nothing in this method
                    ' clears it, so errors from every file accumulate in it.
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", currentFile, vbCrLf))

                    For Each currString As String In myErrorColumns
                        mySB.AppendLine(String.Format("{0}", currString))

                        SyncErrorLog.AppendLine(String.Format("{0}", currString))
                    Next

                    DoAddLog(mySB.ToString)

                    If Not Directory.Exists(myErrorPath) Then
                        Directory.CreateDirectory(myErrorPath)
                    End If

                    ' The move is done as a copy that overwrites, followed by a delete, so a file
                    ' with the same name replaces an earlier copy in Error. If the delete fails,
                    ' the file stays in both places and the failure is only written to
                    ' SyncErrorLog.
                    Try
                        ' Only the file name is kept, so the file lands directly in Error whatever
                        ' folder it came from; if the copy itself throws, the delete is not
                        ' reached and the original stays.
                        File.Copy(currentFile, Path.Combine(myErrorPath, Path.GetFileName(currentFile)), True)
                        File.Delete(currentFile)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myErrorPath, ex.Message))
                    End Try

                    ' A file with missing columns gets no location, customer or document
                    ' processing, and the run ends as Failed.
                    isError = True
                    ' Continue For also skips the SyncStatus check at the end of the loop body,
                    ' which is why isError is set directly just above.
                    Continue For
                End If

                ' Each distinct location is checked only once per file. An empty cell is checked
                ' as an empty ID.
                Dim ViewTableToCheck As New DataView(myGetData.Tables(0))

                Dim colArrayToCheck() As String = {"Location ID"}
                ' ToTable with True keeps only distinct values of the listed column, so rows with
                ' A01, A01 and B02 give two rows and therefore two lookups.
                Dim distinctTableToCheck As DataTable = ViewTableToCheck.ToTable(True, colArrayToCheck)

                Dim mySB2 As New Text.StringBuilder

                ' The loop does not stop at the first unknown location, so every missing location
                ' of the file is logged and recorded in SyncErrorLog in the same run.
                For Each rowToCheck As DataRow In distinctTableToCheck.Rows
                    Dim myID As String = rowToCheck("Location ID").ToString

                    ' The lookup goes through myDBConnection, not through the class-level
                    ' SqlConnection that DoCalculate uses.
                    If Not SmartIntegrationLib.IsLocationExists(myID, myDBConnection) Then
                        DoAddLog(String.Format("Location ID: {0} not found.", myID))
                        mySB2.AppendLine(String.Format("Location ID: {0} not found.", myID))
                        SyncErrorLog.AppendLine(String.Format("Location ID: {0} not found.", myID))
                        ' Failed is kept for the rest of this file, and the customer check and
                        ' document processing are skipped.
                        SyncStatus = SyncStatusEnum.Failed
                    End If
                Next

                ' Customers are checked only when every location exists. A file with a bad
                ' location therefore logs only location errors. The file is then left in the
                ' import folder untouched, neither archived nor moved to Error.
                If SyncStatus <> SyncStatusEnum.Failed Then

                    Dim ViewTableToCheck2 As New DataView(myGetData.Tables(0))

                    Dim colArrayToCheck2() As String = {"Customer ID"}
                    ' Same distinct pattern as the location check: a file whose lines name C1, C2
                    ' and C1 makes two customer lookups.
                    Dim distinctTableToCheck2 As DataTable = ViewTableToCheck2.ToTable(True, colArrayToCheck2)

                    Dim mySB3 As New Text.StringBuilder

                    ' Each distinct customer ID is checked only once per file.
                    For Each rowToCheck2 As DataRow In distinctTableToCheck2.Rows
                        Dim myID2 As String = rowToCheck2("Customer ID").ToString

                        ' Like the location loop, this one checks every distinct customer before
                        ' deciding, so all unknown customers appear in SyncErrorLog together.
                        If Not SmartIntegrationLib.IsExists_AcCustomerID(myID2, myDBConnection) Then
                            DoAddLog(String.Format("Customer ID: {0} not found.", myID2))
                            mySB3.AppendLine(String.Format("Customer ID: {0} not found.", myID2))
                            SyncErrorLog.AppendLine(String.Format("Customer ID: {0} not found.", myID2))
                            ' Failed here also makes the status check at the end of the loop body
                            ' set isError, and skips the document processing and the archive step,
                            ' so the file stays in the import folder.
                            SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next

                    ' Documents are built only when every location and every customer in the file
                    ' exists; one unknown ID holds back the whole file, including documents whose
                    ' own IDs are all known.
                    If SyncStatus <> SyncStatusEnum.Failed Then

                        '-- START Manage Data
                        SmartIntegrationLib.DoAddSalesmans(myGetData.Tables(0).Rows.Cast(Of DataRow)().[Select](Function(row) row.Field(Of String)("Salesman ID")).Distinct().ToList(), myDBConnection)
                        ' Called once per file with each distinct value, before any document is
                        ' built. "Salesman ID" and "TERMS" are in the required column list, so a
                        ' file without either has gone to Error before this point.
                        SmartIntegrationLib.DoAddTerms(myGetData.Tables(0).Rows.Cast(Of DataRow)().[Select](Function(row) row.Field(Of String)("TERMS")).Distinct().ToList(), myDBConnection)
                        '-- END Manage Data

                        Dim myList_MELMERIO_IMPORT_CUS_CREDIT_NOTE As List(Of String) = myGetData.Tables(0).Rows.Cast(Of DataRow)().[Select](Function(row) row.Field(Of String)("Document Number")).Distinct().ToList()

                        Dim iCount As Integer = 0
                        ' iMax is the number of distinct document numbers in this file and is used
                        ' only for the progress text.
                        Dim iMax As Integer = myList_MELMERIO_IMPORT_CUS_CREDIT_NOTE.Count

                        ' Documents are handled one by one. A skipped document does not stop the
                        ' others in the same file.
                        For Each r_MELMERIO_IMPORT_CUS_CREDIT_NOTE As String In myList_MELMERIO_IMPORT_CUS_CREDIT_NOTE
                            iCount = iCount + 1

                            Dim doID As String = r_MELMERIO_IMPORT_CUS_CREDIT_NOTE

                            ' For example, the second of five documents shows "Processing
                            ' document: CN2 [2/5 documents]" on the label and in the log.
                            lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", doID, iCount.ToString("n0"), iMax.ToString("n0"))
                            DoAddLog(lblProgress.Text)
                            ' DoEvents after each progress update lets the label repaint between
                            ' documents while the loop keeps the UI thread busy.
                            Application.DoEvents()

                            ' A document number already in the database is skipped, not updated.
                            ' This is what lets a file left in the import folder be run again
                            ' without saving its documents twice.
                            Dim isExists As Boolean = SmartIntegrationLib.IsExists_AcCusCreditNoteMID(doID, myDBConnection)
                            If isExists = False Then
                                DoAddLog(String.Format("Creating New Document: {0}", doID))
                                Application.DoEvents()

                                ' A fresh view over the whole first table is made for each
                                ' document, so the filter set on it never affects the views of
                                ' other documents.
                                Dim ViewTable As New DataView(myGetData.Tables(0))

                                ' The same filter is reused for the line rows below, so master and
                                ' lines always come from the same document number.
                                Dim myCommand As New SymeTra("[Document Number] = @DocumentNumber#s")
                                ' The document number is passed as a parameter to the template and
                                ' only GenerateScript turns it into filter text, so doID is not
                                ' concatenated into the expression by hand.
                                myCommand.SetParameter("DocumentNumber", doID, True)
                                ' The generated script is used here as a DataView RowFilter
                                ' expression, not sent to the database.
                                ViewTable.RowFilter = myCommand.GenerateScript(False)

                                ' Document Date is among these header columns, which is what lets
                                ' the grouping below tell one date from two. grp.First keeps the
                                ' header values of the first line in each group, so when lines
                                ' share a number and a date but name different customers,
                                ' locations or terms, only the first line's values reach the
                                ' master and nothing is reported.
                                Dim colArray() As String = {"Document Date", "Document Number",
                                    "Customer ID", "CompanyName", "Salesman ID", "Terms",
                                    "Document Reference", "Document Remark", "Location ID", "Document Number Orig"}
                                ' ToTable(False) keeps one row per line of the document. The
                                ' grouping below then reduces them to one row per Document Date
                                ' and Document Number pair. Three lines on the same date give one
                                ' row. Lines that share the number but carry two different dates
                                ' give two rows, which is treated as a duplicate.
                                Dim distinctTable As DataTable = ViewTable.ToTable(False, colArray)


                                ' Get duplicates based on "Document Date" and "Document Number"
                                distinctTable = distinctTable.AsEnumerable().GroupBy(Function(row) New With {
                                                 Key .DocumentDate = row("Document Date"),
                                                 Key .DocumentNumber = row("Document Number")
                                                 }).Select(Function(grp) grp.First()).CopyToDataTable()

                                ' Check for duplicates within the Excel data
                                If distinctTable.Rows.Count > 1 Then
                                    ' Multiple rows with same Document Number but different Document Date - error
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    ' Only the run log records this skip; nothing is written to
                                    ' SyncErrorLog for it, so the reason shows up only in the log
                                    ' text.
                                    DoAddLog(String.Format("Record skipped due to Duplicate Document Number within the Excel: {0}", doID))
                                    DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                    Application.DoEvents()

                                    ' The document is skipped but the run goes on. The file is
                                    ' copied to Processed yet stays in the import folder, so the
                                    ' same file is read again on the next run.
                                    isError = True
                                    ' This keeps the file in the import folder after the archive
                                    ' copy below; the other documents of the same file are still
                                    ' built, saved and posted.
                                    isErrorInFile = True
                                Else


                                    ' This loop runs once, because a document with more than one
                                    ' distinct row was skipped above.
                                    For Each row As DataRow In distinctTable.Rows
                                        ' These values are used only for the log. DoCalculate
                                        ' reads the same row again to build the document.
                                        Dim doDate As String = row("Document Date").ToString
                                        ' These are the cell texts after trimming; an empty cell
                                        ' logs as an empty value, and defaults such as CASH for a
                                        ' missing term are applied only when the document is
                                        ' saved.
                                        Dim csCus As String = row("Customer ID").ToString
                                        Dim csSales As String = row("Salesman ID").ToString
                                        Dim cdTerm As String = row("Terms").ToString
                                        Dim cdRef As String = row("Document Reference").ToString
                                        Dim cdRef2 As String = row("Document Remark").ToString
                                        Dim cdRef3 As String = row("Document Number Orig").ToString

                                        ' The log shows the header exactly as read, before any
                                        ' parsing, so an unusable date is visible here just before
                                        ' DoCalculate rejects it.
                                        DoAddLog(String.Format("Document Date: {0}", doDate))
                                        DoAddLog(String.Format("Customer ID : {0}", csCus))
                                        DoAddLog(String.Format("Salesman ID : {0}", csSales))
                                        DoAddLog(String.Format("AcTerm ID : {0}", cdTerm))
                                        DoAddLog(String.Format("Document Reference : {0}", cdRef))
                                        DoAddLog(String.Format("Document Remark : {0}", cdRef2))
                                        DoAddLog(String.Format("Document Number Original : {0}", cdRef3))
                                        Application.DoEvents()

                                        ' Every row of the document becomes a line of the credit
                                        ' note, in the order it appears in the file.
                                        Dim ViewTableDT As New DataView(myGetData.Tables(0))
                                        ViewTableDT.RowFilter = myCommand.GenerateScript(False)

                                        ' ToTable with False keeps every matching row, duplicates
                                        ' included, in the table's row order; two identical lines
                                        ' in the file become two lines of the credit note. Amount
                                        ' is read here only for the log, since DoCalculate works
                                        ' out line totals from quantity, price and discount.
                                        Dim colArrayDT() As String = {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "Tax", "TaxInclusive", "TaxAmt", "Amount", "Classification"}
                                        Dim distinctTableDT As DataTable = ViewTableDT.ToTable(False, colArrayDT)

                                        ' i runs through the rows in the same order as the line
                                        ' numbers DoCalculate assigns, so "Item No: 3" in the log
                                        ' matches ItemNo 3 on the saved line.
                                        Dim i As Integer = 0
                                        For Each dr As DataRow In distinctTableDT.Rows
                                            i = i + 1

                                            Dim cdStock As String = dr("Stock ID").ToString
                                            Dim cdUOM As String = dr("UOM ID").ToString
                                            Dim cdItemDesc As String = dr("Item Remark 1").ToString
                                            ' Each amount starts at 0, so an empty cell is logged
                                            ' as 0 or 0.00 rather than left blank.
                                            Dim qty As Decimal = 0D
                                            Dim unitPrice As Decimal = 0D
                                            Dim discount As Decimal = 0D
                                            Dim taxID As String = dr("Tax").ToString
                                            Dim cbTax As Decimal = 0D
                                            Dim totalAmount As Decimal = 0D
                                            Dim itemClassification As String = dr("Classification").ToString

                                            If Not String.IsNullOrEmpty(dr("TaxInclusive").ToString) Then
                                                Dim taxOption As Decimal = Convert.ToDecimal(dr("TaxInclusive"))

                                            End If

                                            ' An empty cell counts as 0. Non-numeric text makes
                                            ' Convert.ToDecimal throw, which ends the run through
                                            ' the outer handler. Parsing follows the current
                                            ' culture.
                                            If Not String.IsNullOrEmpty(dr("TaxAmt").ToString) Then
                                                cbTax = Convert.ToDecimal(dr("TaxAmt"))

                                            End If

                                            If Not String.IsNullOrEmpty(dr("Quantity").ToString) Then
                                                qty = Convert.ToDecimal(dr("Quantity"))
                                            End If

                                            If Not String.IsNullOrEmpty(dr("Unit Price").ToString) Then
                                                ' Unit Price and Discount log with two decimals
                                                ' only; a price of 5.126 shows as 5.13 here while
                                                ' DoCalculate works with 5.126.
                                                unitPrice = Convert.ToDecimal(dr("Unit Price"))
                                            End If
                                            If Not String.IsNullOrEmpty(dr("Discount").ToString) Then
                                                discount = Convert.ToDecimal(dr("Discount"))
                                            End If
                                            If Not String.IsNullOrEmpty(dr("Amount").ToString) Then
                                                ' Amount is parsed only to log it, yet a non-numeric
                                                ' Amount cell still throws here and ends the run
                                                ' through the outer handler.
                                                totalAmount = Convert.ToDecimal(dr("Amount"))
                                            End If

                                            DoAddLog(String.Format("   Item No: {0}", i.ToString))
                                            DoAddLog(String.Format("   Stock ID: {0}", cdStock))
                                            DoAddLog(String.Format("   UOM ID: {0}", cdUOM))
                                            DoAddLog(String.Format("   Item Remark 1 : {0}", cdItemDesc))
                                            ' The log rounds quantity to a whole number. The
                                            ' stored value keeps any fractional part.
                                            DoAddLog(String.Format("   Quantity : {0}", qty.ToString("N0")))
                                            DoAddLog(String.Format("   Unit Price : {0}", unitPrice.ToString("N2")))
                                            DoAddLog(String.Format("   Discount : {0}", discount.ToString("N2")))
                                            DoAddLog(String.Format("   Tax : {0}", taxID))
                                            DoAddLog(String.Format("   TaxAmt : {0}", cbTax.ToString("N2")))
                                            DoAddLog(String.Format("   Amount : {0}", totalAmount.ToString("N2")))
                                            DoAddLog(String.Format("   Classification : {0}", itemClassification))
                                            Application.DoEvents()
                                        Next

                                        ' Both start as empty objects and are replaced through the
                                        ' ByRef parameters only when DoCalculate finishes building
                                        ' its master row.
                                        Dim myInvoiceData As AcCusCreditNoteM
                                        Dim jsonDetails As List(Of AcCusCreditNoteD)

                                        myInvoiceData = New AcCusCreditNoteM
                                        jsonDetails = New List(Of AcCusCreditNoteD)

                                        Dim isCalculated As Boolean = False
                                        Dim calculateErrMsg As String = String.Empty

                                        ' DoCalculate receives the single header row and all line
                                        ' rows of this document, plus the settings and e-invoice
                                        ' client built once for the run.
                                        isCalculated = DoCalculate(distinctTable, distinctTableDT, myInvoiceData, jsonDetails, myCompanySetting, myISysEInvoiceApiClient, calculateErrMsg)

                                        ' isHasError is checked before isCalculated because a
                                        ' missing tax code makes DoCalculate return False with an
                                        ' empty calculateErrMsg. If the order were swapped, that
                                        ' case would throw an exception with no message and end
                                        ' the whole run instead of skipping only this document.
                                        If isHasError Then
                                            DoAddLog("----------------------------------------------------------------------------------------------------")
                                            ' The message is always the fixed tax text set in
                                            ' DoCalculate and names neither the code nor the
                                            ' document; the document number and the Tax value
                                            ' appear in the log lines just above it, and nothing
                                            ' goes to SyncErrorLog.
                                            DoAddLog(ErrorMsg)
                                            DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)

                                            isHasError = False
                                            ErrorMsg = ""

                                            isMoveToError = True
                                            ' isError makes the final status Failed, but
                                            ' isErrorInFile is not set, so a file whose only
                                            ' problem is a missing tax code is still deleted from
                                            ' the import folder after its copy to Processed.
                                            isError = True

                                            ' Leaving the loop skips save and post for this
                                            ' document only. Both flags are cleared first, so the
                                            ' next document starts clean.
                                            Exit For
                                        Else
                                            If isCalculated = False Then
                                                ' An exception here is caught by the outer handler
                                                ' of DoSyncData. That ends processing of every
                                                ' remaining document and file in this run, and the
                                                ' current file is neither archived nor moved to
                                                ' Error.
                                                Throw New Exception(calculateErrMsg)
                                            End If
                                        End If

                                        ' The label and log show which document is being saved, so
                                        ' a failed save can be traced to its document number in
                                        ' the log.
                                        lblProgress.Text = String.Format("Saving document: {0}...", doID)
                                        DoAddLog(lblProgress.Text)
                                        Application.DoEvents()

                                        Dim isSaveToDBSuccess As Boolean = False
                                        Dim errMsgSaveToDB As String = String.Empty
                                        ' Saving comes before posting because the posting
                                        ' procedure is given only the document number and works on
                                        ' the saved rows.
                                        isSaveToDBSuccess = DoSaveToDatabase(myInvoiceData, jsonDetails, errMsgSaveToDB, distinctTable)

                                        ' Both inserts run in one transaction, so a failed save
                                        ' leaves neither the master nor any line behind; the throw
                                        ' then ends the run with the file still in place, and the
                                        ' document is tried again on the next run.
                                        If isSaveToDBSuccess = False Then
                                            Throw New Exception(errMsgSaveToDB)
                                        End If

                                        lblProgress.Text = String.Format("Posting document: {0}...", doID)
                                        DoAddLog(lblProgress.Text)
                                        Application.DoEvents()

                                        Dim isPostingSuccess As Boolean = False
                                        Dim errMsgPosting As String = String.Empty
                                        ' A posting failure throws after the document is already
                                        ' saved. On the next run the exists check will then skip
                                        ' that document.
                                        isPostingSuccess = DoPostingTransaction(myInvoiceData, errMsgPosting)

                                        ' The throw leaves this file in the import folder, so on
                                        ' the next run its other documents are processed again
                                        ' while this saved one is skipped as existing.
                                        If isPostingSuccess = False Then
                                            Throw New Exception(errMsgPosting)
                                        End If
                                    Next
                                End If

                            Else
                                ' A document skipped as existing does not set isError, so a file
                                ' made only of known numbers still ends as Success and is archived
                                ' and deleted.
                                DoAddLog(String.Format("Record skipped due to Document already exists: {0}", doID))
                                Application.DoEvents()
                            End If

                        Next



                        ' The file is copied into Processed with overwrite, even when some of its
                        ' documents were skipped as duplicates or for a missing tax code.
                        If Not Directory.Exists(myArchivePath) Then
                            Directory.CreateDirectory(myArchivePath)
                        End If

                        Try
                            ' If this copy throws, the delete below is not reached, so the file
                            ' stays in the import folder and is read again on the next run.
                            File.Copy(currentFile, Path.Combine(myArchivePath, Path.GetFileName(currentFile)), True)
                            ' A file with a duplicate document number is copied to Processed but
                            ' left in the import folder. Documents already saved from a file left
                            ' in place are skipped on the next run by the exists check.
                            If Not isErrorInFile Then
                                File.Delete(currentFile)
                            End If

                        Catch ex As Exception
                            ' A failure to archive or delete is logged to SyncErrorLog and fails
                            ' the file.
                            DoAddLog(ex.Message)
                            ' The message names the target folder but not the file; the file name
                            ' appears in the run log from the earlier "Processing file" line.
                            SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myArchivePath, ex.Message))
                            SyncStatus = SyncStatusEnum.Failed
                            Application.DoEvents()
                        End Try

                    End If

                End If
                ' This catches failures from the location and customer checks and from archiving;
                ' files sent to Error have already set isError before their Continue For.
                If SyncStatus = SyncStatusEnum.Failed Then isError = True
            Next


            ' The final status is set from isError alone, once all files are done. isError is set
            ' by a duplicate document, a missing tax code and any file that fails its checks.
            If Not isError Then
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                ' With no files in the folder, SyncStatus was never set inside the loop, so this
                ' line is what gives it the Success value.
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                ' Failed is set here even when the last file went through cleanly, because the
                ' loop resets SyncStatus to Success for each file.
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If


        Catch ex As Exception
            ' Reached on any exception thrown while processing. Documents saved before the failure
            ' stay saved, and later files wait for the next run.
            lblProgress.Text = "Process completed with errors."

            SyncStatus = SyncStatusEnum.Failed

            ' Only the exception message is recorded here; the file and document being processed
            ' can be found from the progress lines already written to the run log.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try


    End Sub

    ''' <summary>
    ''' Builds one credit note master and its lines from the document's row and line rows, adding
    ''' e-invoice data from the company settings and the customer record. Returns True on success.
    ''' Returns False with paramError on any exception. Returns False with isHasError set when a tax
    ''' code is not in AcTax.
    ''' </summary>
    Private Function DoCalculate(paramCusCreditNoteM As DataTable,
                           paramCusCreditNoteD As DataTable,
                           ByRef paramAcCusCreditNoteM As AcCusCreditNoteM,
                           ByRef paramAcCusCreditNoteD As List(Of AcCusCreditNoteD),
                           paramCompanySetting As SmartCompanySystemSetting,
                           paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                           ByRef paramError As String) As Boolean

        ' Set to True only after every master row is built; both the Catch and the jump to
        ' ExitProcess leave it unset.
        Dim myResult As Boolean = False
        Try
            ' "SMART" is recorded as the creating and editing user on the master and every line.
            Dim currUserID As String = "SMART"
            ' One timestamp is taken for the whole document, so the master and every line carry
            ' identical CreateDate and EditDate values.
            Dim currDate As Date = Now

            ' The caller passes exactly one master row, because documents whose number spans more
            ' than one date are skipped before this point.
            For Each rowMaster As DataRow In paramCusCreditNoteM.Rows
                ' The company ID comes from the task, not from the file, so the master and every
                ' line are stamped with the company this task runs for.
                Dim csCompany As String = AcCompanyID
                ' This is the trimmed document number, the same value the caller used as doID.
                Dim csID As String = rowMaster("Document Number").ToString
                ' The date must be text exactly in yyyy-MM-dd form. Any other form throws, the
                ' exception is caught below and False is returned with its message, and the caller
                ' then ends the run.
                Dim cdDate As Date = Date.ParseExact(rowMaster("Document Date").ToString, "yyyy-MM-dd", CultureInfo.InvariantCulture)
                Dim csLoc As String = rowMaster("Location ID").ToString
                Dim csCus As String = rowMaster("Customer ID").ToString
                Dim csSales As String = rowMaster("Salesman ID").ToString
                ' The distinct table holds a column named "Terms". DataTable column lookup ignores
                ' case when only one column matches, so "TERMS" reaches the same value.
                Dim cdTerm As String = rowMaster("TERMS").ToString
                Dim cdRef As String = rowMaster("Document Reference").ToString
                Dim cdRef2 As String = rowMaster("Document Remark").ToString
                Dim cdRef3 As String = rowMaster("Document Number Orig").ToString

                ' Both objects are built locally and handed back only at the end of the With
                ' block, so a failure part-way leaves the caller's objects untouched.
                Dim myJsonMaster As New AcCusCreditNoteM
                Dim myJsonDetails As New List(Of AcCusCreditNoteD)

                Dim mySysSetting As SmartCompanySystemSetting = paramCompanySetting
                Dim myISysEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                ' The customer is loaded through the class-level myConnection created in
                ' DoSyncData. The existence check in DoSyncData ran before this.
                Dim myAcCustomer As New AcCustomer(csCus, myConnection)

                With myJsonMaster

                    ' The file's document number becomes the master ID; it is what
                    ' IsExists_AcCusCreditNoteMID tests on later runs, what every line points back
                    ' to, and what the posting procedure receives.
                    .AcCusCreditNoteMID = csID
                    .AcCustomerID = csCus
                    .AcLocationID = csLoc
                    .DocumentDate = cdDate
                    ' An empty term stays empty here; DoSaveToDatabase puts CASH into the row when
                    ' it writes the master.
                    .AcTermID = cdTerm
                    ' An empty salesman stays empty here; DoSaveToDatabase puts NA into the row
                    ' when it writes the master.
                    .AcSalesmanID = csSales

                    .DocumentItemGrossTotal = 0
                    .DocumentItemDiscountTotal = 0
                    .DocumentItemTotalPrice = 0
                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0
                    .DocumentNetAmount = 0
                    .DocumentCentBalance = 0
                    .DocumentFinalAmount = 0

                    ' The document currency is fixed to MYR at rate 1. The e-invoice currency
                    ' below comes from the company setting instead.
                    .AcCurrencyID = "MYR"
                    .CurrencyRate = 1D

                    .DocumentLocalItemTotalPrice = 0
                    .DocumentLocalDiscountAmount = 0
                    .DocumentLocalNetAmount = 0
                    .DocumentLocalCentBalance = 0
                    .DocumentLocalFinalAmount = 0

                    ' RefDocumentNo takes Document Reference and DocumentRemark takes Document
                    ' Remark; the four extra remarks, the note and the your-reference field stay
                    ' empty.
                    .RefDocumentNo = cdRef
                    .DocumentRemark = cdRef2
                    .ExtraRemark1 = String.Empty
                    .ExtraRemark2 = String.Empty
                    .ExtraRemark3 = String.Empty
                    .ExtraRemark4 = String.Empty
                    .DocumentNote = String.Empty
                    .IsCancel = "N"
                    .DocumentYourReference = String.Empty

                    .ShipToRemark = String.Empty
                    .ShipToShipVia = String.Empty
                    ' The ship-to fields are copied from the customer record at import time, so
                    ' editing the customer afterwards does not change a saved note.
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

                    .CreateBy = currUserID
                    .CreateDate = currDate
                    .EditBy = currUserID
                    .EditDate = currDate
                    ' Stamp starts at 0 on the master, as it does on every line.
                    .Stamp = 0
                    .AcCountryID = String.Empty
                    .AcCompanyID = csCompany

                    ' GST is switched off on the master, while the WithGST figures here and on
                    ' each line are still filled from the AcTax percentage and the TaxAmt cells.
                    .IsEnableGST = "N"
                    ' These GST-split and local totals start at 0 and, like the totals above, are
                    ' each replaced by a line sum after the line loop.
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

                    ' The posting accounts, department and job all come from the company settings,
                    ' not from the file.
                    .AccountNoTrade = mySysSetting.AccountNoTradeDebtorControl
                    .AcAccountDepartmentID = mySysSetting.AcAccountDepartmentID
                    .AcAccountJobID = mySysSetting.AcAccountJobID
                    .AccountNoDiscount = mySysSetting.AccountNoSalesDiscount
                    .AccountNoTax = mySysSetting.AccountNoSalesTax

                    ' Cent rounding is off, which is why the cent balance is 0 and the final
                    ' amount equals the net amount after the line loop.
                    .IsRoundCent = "N"
                    .ExportDeclarationNumber = String.Empty

                    ' These flags are copied from the company setting; the line tax mapping below
                    ' treats SV and SL codes the same whatever they hold.
                    .IsEnableSVT = mySysSetting.IsEnableSVT
                    .IsEnableSLT = mySysSetting.IsEnableSLT
                    .SSTExemptionCertNumber = String.Empty

                    .AcShippingMethodID = String.Empty

                    ' The e-invoice flag follows the document date, not the run date, so
                    ' back-dated notes may be marked "N".
                    If mySysSetting.IsEInvoiceMYSEffective(cdDate) = True Then
                        .IsEnableEInvoiceMYS = "Y"
                    Else
                        .IsEnableEInvoiceMYS = "N"
                    End If

                    ' Every imported note starts at "Ready to Submit" with empty status fields and
                    ' no submission data.
                    .AcEInvoiceDocumentFlowID = "Ready to Submit"

                    .AcEInvoiceDocumentStatusID = String.Empty
                    .AcEInvoiceDocumentOverallStatusID = String.Empty
                    ' The consolidated and eligibility date windows start as Nothing, and
                    ' DoSaveToDatabase writes each of them as DBNull.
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
                    ' IsConsolidatedEInvoice is "N", and the consolidated document number is left
                    ' as Nothing to match.
                    .IsConsolidatedEInvoice = "N"
                    .EInvoiceDocumentNumber_Consolidated = Nothing
                    ' The supplier name comes from the company setting and the buyer name from the
                    ' customer record; the CompanyName column of the file is used for neither.
                    .EInvoiceRegName_Supplier = mySysSetting.EInvoiceRegName
                    .EInvoiceRegName_Buyer = myAcCustomer.EInvoiceRegName

                    ' Every supplier registration value is copied from the company setting as it
                    ' stands; only the SST and tourism numbers below get an NA fallback.
                    .EInvoiceRegTIN_Supplier = mySysSetting.EInvoiceRegTIN
                    .EInvoiceRegNumber_Supplier = mySysSetting.EInvoiceRegNumber
                    .EInvoiceSupplierIsMalaysian = mySysSetting.EInvoiceIsMalaysian
                    .EInvoiceSupplierRegType = mySysSetting.EInvoiceRegType
                    .EInvoiceSupplierRegNumber_NRIC = mySysSetting.EInvoiceRegNumber_NRIC
                    .EInvoiceSupplierRegNumber_PASSPORT = mySysSetting.EInvoiceRegNumber_PASSPORT
                    .EInvoiceSupplierRegNumber_BRN = mySysSetting.EInvoiceRegNumber_BRN
                    .EInvoiceSupplierRegNumber_ARMY = mySysSetting.EInvoiceRegNumber_ARMY

                    ' A blank supplier SST number is stored as "NA", not as an empty value.
                    If (Not String.IsNullOrEmpty(mySysSetting.EInvoiceRegSSTNumber)) Then
                        .EInvoiceRegSSTNumber_Supplier = mySysSetting.EInvoiceRegSSTNumber
                    Else
                        .EInvoiceRegSSTNumber_Supplier = "NA"
                    End If

                    ' A blank tourism tax number is stored as "NA".
                    If Not String.IsNullOrEmpty(mySysSetting.EInvoiceRegTourismTaxRegNumber) Then
                        .EInvoiceRegTourismTaxRegNumber_Supplier = mySysSetting.EInvoiceRegTourismTaxRegNumber
                    Else
                        .EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                    End If

                    .EInvoiceRegEmail_Supplier = mySysSetting.EInvoiceRegEmail
                    .AcEInvoiceSupplierMSICID_Supplier = mySysSetting.AcEInvoiceSupplierMSICID
                    .EInvoiceRegBusinessActivityDescription_Supplier = mySysSetting.EInvoiceRegBusinessActivityDescription

                    ' Buyer registration values come from the customer record loaded above; only
                    ' the buyer SST number below gets an NA fallback.
                    .EInvoiceRegTIN_Buyer = myAcCustomer.EInvoiceRegTIN
                    .EInvoiceRegNumber_Buyer = myAcCustomer.EInvoiceRegNumber
                    .EInvoiceBuyerIsMalaysian = myAcCustomer.EInvoiceIsMalaysian
                    .EInvoiceBuyerRegType = myAcCustomer.EInvoiceRegType
                    .EInvoiceBuyerRegNumber_NRIC = myAcCustomer.EInvoiceRegNumber_NRIC
                    .EInvoiceBuyerRegNumber_PASSPORT = myAcCustomer.EInvoiceRegNumber_PASSPORT
                    .EInvoiceBuyerRegNumber_BRN = myAcCustomer.EInvoiceRegNumber_BRN
                    .EInvoiceBuyerRegNumber_ARMY = myAcCustomer.EInvoiceRegNumber_ARMY

                    ' A blank buyer SST number is stored as "NA".
                    If (Not String.IsNullOrEmpty(myAcCustomer.EInvoiceRegSSTNumber)) Then
                        .EInvoiceRegSSTNumber_Buyer = myAcCustomer.EInvoiceRegSSTNumber
                    Else
                        .EInvoiceRegSSTNumber_Buyer = "NA"
                    End If

                    .EInvoiceRegEmail_Buyer = myAcCustomer.EInvoiceRegEmail
                    ' Supplier address lines come from the company setting and buyer address lines
                    ' from the customer record; no address field is read from the file.
                    .EInvoiceAddressLine0_Supplier = mySysSetting.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Supplier = mySysSetting.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Supplier = mySysSetting.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Supplier = mySysSetting.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Supplier = mySysSetting.EInvoiceAddressCityName
                    .AcEInvoiceAddressStateID_Supplier = mySysSetting.AcEInvoiceAddressStateID
                    .AcEInvoiceAddressCountryID_Supplier = mySysSetting.AcEInvoiceAddressCountryID

                    .EInvoiceAddressLine0_Buyer = myAcCustomer.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Buyer = myAcCustomer.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Buyer = myAcCustomer.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Buyer = myAcCustomer.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Buyer = myAcCustomer.EInvoiceAddressCityName
                    .AcEInvoiceAddressStateID_Buyer = myAcCustomer.AcEInvoiceAddressStateID
                    .AcEInvoiceAddressCountryID_Buyer = myAcCustomer.AcEInvoiceAddressCountryID

                    .EInvoiceRegContactNumber_Supplier = mySysSetting.EInvoiceRegContactNumber
                    .EInvoiceRegContactNumber_Buyer = myAcCustomer.EInvoiceRegContactNumber

                    ' This is the only value DoCalculate takes from the e-invoice client.
                    .EInvoiceVersion = myISysEInvoiceApiClient.EInvoiceVersion
                    ' The e-invoice document type is the fixed code "02" for every note this task
                    ' imports, regardless of anything in the file.
                    .AcEInvoiceDocumentTypeID = "02"
                    ' The e-invoice number is the same as the document number.
                    .EInvoiceDocumentNumber = .AcCusCreditNoteMID
                    .EInvoiceValidationUUID_Original = String.Empty
                    .EInvoiceCancelReason = String.Empty

                    ' ParseExact with a date-only pattern yields midnight, so EInvoiceDate carries
                    ' the document date with a zero time.
                    .EInvoiceDate = cdDate
                    ' The e-invoice date-time combines the document date with the current time of
                    ' day. Running at 14:05:09 gives the document date at 14:05:09.
                    .EInvoiceDateTime = New Date(cdDate.Year, cdDate.Month, cdDate.Day, Now().Hour, Now().Minute, Now().Second)
                    .EInvoiceIssuerDigitalSignature = String.Empty

                    ' The e-invoice currency comes from the company setting while AcCurrencyID
                    ' above is fixed; both rates are 1, so no conversion happens anywhere.
                    .AcEInvoiceCurrencyID = mySysSetting.AcCurrencyID
                    .EInvoiceCurrencyRate = 1D

                    .AcEInvoiceBillingFrequencyID = String.Empty
                    .EInvoiceBillingPeriodStartDate = Nothing
                    .EInvoiceBillingPeriodEndDate = Nothing

                    ' The document-level tax type is fixed at "06", whatever the line tax types
                    ' are, and its per-type amounts stay at 0.
                    .AcEInvoiceItemTaxTypeID_Document = "06"
                    .EInvoiceDocumentTaxAmountPerTaxType = 0D
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0D

                    ' Set to Nothing here and to an empty string after the line loop, so the saved
                    ' value is the empty string.
                    .EInvoiceDocumentTaxExemptionDetails = Nothing
                    .EInvoiceDocumentAmountExemptedFromTax = 0D
                    ' These e-invoice totals are placeholders; each one is recomputed from the
                    ' line sums at the end of the block.
                    .EInvoiceTotalExcludingTax = 0D
                    .EInvoiceTotalIncludingTax = 0D
                    .EInvoiceTotalNetAmount = 0D
                    .EInvoiceTotalDiscountValue = 0D
                    .EInvoiceTotalFeeChargeAmount = 0D
                    .EInvoiceTotalTaxAmount = 0D
                    .EInvoiceTotalPayableAmount = 0D
                    .EInvoiceRoundingAmount = 0D
                    ' Payment mode, bank account and payment terms stay empty; the file's TERMS
                    ' value goes only to AcTermID.
                    .AcEInvoicePaymentModeID = String.Empty
                    .EInvoiceSupplierBankAccountNumber = String.Empty
                    .EInvoicePaymentTerms = String.Empty
                    .EInvoicePrePaymentAmount = 0D
                    .EInvoicePrePaymentDate = Nothing
                    .EInvoicePrePaymentDateTime = Nothing
                    .EInvoicePrePaymentReferenceNumber = Nothing
                    .EInvoiceBillReferenceNumber = Nothing
                    ' The shipping recipient is marked not applicable, with billing the same as
                    ' shipping, so all recipient name, address and ID fields below stay empty.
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
                    ' Even with no recipient, the recipient is flagged Malaysian with registration
                    ' type "BRN" and empty numbers.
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
                    .EInvoiceAdditionalDiscountAmount = 0D
                    .EInvoiceAdditionalFeeAmount = 0D
                    .EInvoiceOtherChargesIsEnabled = "N"
                    .EInvoiceOtherChargesAmount = 0D
                    .EInvoiceOtherChargesReason = String.Empty
                    .EInvoiceSubmissionUUID = String.Empty
                    .EInvoiceValidationUUID = String.Empty
                    .EInvoiceValidationDateTime = Nothing
                    .EInvoiceValidationDate = Nothing
                    .EInvoiceValidationLink = String.Empty
                    .EInvoiceSubmissionDocumentUUID = String.Empty
                    .EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                    .EInvoiceSubmissionDocumentIsRejected = "N"  '"Y"/"N"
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
                    .EInvoiceSubmissionResponseIsError = "N"  '"Y"/"N"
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
                    .EInvoiceGetSubmissionResponseIsError = "N"   '"Y"/"N"
                    .EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                    .EInvoiceGetSubmissionResponseErrorCode = String.Empty
                    .EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                    .EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                    .EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                    .EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                    ' The output document count starts at 0, and the output dates around it are
                    ' Nothing, which DoSaveToDatabase writes as DBNull.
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
                    .EInvoiceGetSubmissionOutputDocumentTotalSales = 0D
                    .EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0D
                    .EInvoiceGetSubmissionOutputDocumentNetAmount = 0D
                    .EInvoiceGetSubmissionOutputDocumentTotal = 0D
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
                    .EInvoiceCancelResponseIsError = "N"  '"Y"/"N"
                    .EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                    .EInvoiceCancelResponseErrorCode = String.Empty
                    .EInvoiceCancelResponseErrorMessage = String.Empty
                    .EInvoiceCancelResponseErrorTarget = String.Empty
                    .EInvoiceCancelResponseErrorDetails = String.Empty
                    ' The process stamp starts at 0 and the process name, user and log are empty;
                    ' the start and end dates are saved as DBNull.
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

                    ' Line numbers start at 1 and follow the row order of the file. They are used
                    ' for both ItemNo and ItemDisplaySeq.
                    Dim Row As Integer = 0

                    ' One pass per line row, in the order the caller's DataView returned them,
                    ' which is the file's row order for this document.
                    For Each rowDT As DataRow In paramCusCreditNoteD.Rows
                        Row = Row + 1

                        Dim csStockID As String = rowDT("Stock ID").ToString
                        Dim csUOM As String = rowDT("UOM ID").ToString
                        ' Item Remark 1 feeds both ItemRemark1 and, cut to 300 characters, the
                        ' e-invoice description.
                        Dim csDesc As String = rowDT("Item Remark 1").ToString

                        Dim cdQty As Decimal = 0
                        Dim cdUnitPrice As Decimal = 0
                        Dim cdDiscount As Decimal = 0

                        Dim iDiscount As String = rowDT("Discount").ToString
                        Dim dcAmount As Decimal = 0

                        ' The classification text is copied as it stands to
                        ' AcEInvoiceItemClassificationID; no lookup here validates it.
                        Dim itemClassification As String = rowDT("Classification").ToString

                        ' Tax is not among the trimmed columns, so this text reaches the mapping
                        ' below and the AcTax lookup exactly as read from the file.
                        Dim tax As String = rowDT("Tax").ToString
                        ' Starts at "06", the same value every unlisted code ends up with in the
                        ' Case Else.
                        Dim iTaxType As String = "06"

                        ' Tax codes SV6, SV8, SL5 and SL10 get e-invoice tax type "02". SV0, SL0
                        ' and every other code get "06". Whatever the mapping, the code must still
                        ' exist in AcTax below.
                        Select Case tax
                            Case "SV0", "SL0"
                                iTaxType = "06"
                            Case "SV6", "SV8"
                                iTaxType = "02"
                            Case "SL5", "SL10"
                                iTaxType = "02"
                            Case Else
                                iTaxType = "06"
                        End Select


                        ' cbTax will hold the TaxAmt cell and taxRate the AcTax percentage; the
                        ' two are never compared with each other.
                        Dim cbTax As Decimal = 0
                        Dim taxRate As Decimal = 0
                        Dim dtTax As New DataTable

                        ' One lookup runs per line through the shared myConnection, so a document
                        ' with many lines makes as many queries.
                        Dim mySQLTax As New SymeTra("SELECT TaxPercent FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                        ' The code is passed as a string parameter to the template, and the
                        ' generated script is then run through the adapter on myConnection.
                        mySQLTax.SetParameter("AcTaxID", tax, True)
                        Dim myScriptTax As String = mySQLTax.GenerateScript(False)

                        Using myAdapterTax As New SqlDataAdapter(myScriptTax, myConnection)
                            ' Fill opens myConnection if it is closed and closes it again
                            ' afterwards, so no connection stays open between lines. With more
                            ' than one matching row only the first is read below, and a NULL
                            ' TaxPercent makes that conversion throw, which the Catch returns as
                            ' False with the message.
                            myAdapterTax.Fill(dtTax)
                            Application.DoEvents()
                        End Using

                        ' A tax code with no AcTax row stops the build of the whole document, not
                        ' just this line. isHasError and ErrorMsg are set and control jumps to
                        ' ExitProcess. The function then returns False without assigning the ByRef
                        ' outputs, so the caller still holds the empty objects it created.
                        If dtTax.Rows.Count = 0 Then
                            isHasError = True
                            ErrorMsg = "Tax Type not found in DB, Import failed."
                            GoTo ExitProcess
                        Else
                            ' TaxPercent is a whole percentage, so 8 means 8 percent. It is used
                            ' as taxRate / 100 in the formulas below.
                            taxRate = dtTax.Rows(0).Item("TaxPercent")
                        End If

                        ' Empty cells count as 0, so a line with no quantity or price is saved
                        ' with zero totals rather than rejected.
                        If Not String.IsNullOrEmpty(rowDT("Quantity").ToString) Then
                            cdQty = Convert.ToDecimal(rowDT("Quantity"))
                        End If

                        If Not String.IsNullOrEmpty(rowDT("Unit Price").ToString) Then
                            cdUnitPrice = Convert.ToDecimal(rowDT("Unit Price"))
                        End If

                        If Not String.IsNullOrEmpty(rowDT("Discount").ToString) Then
                            cdDiscount = Convert.ToDecimal(rowDT("Discount"))
                        End If

                        If Not String.IsNullOrEmpty(rowDT("TaxInclusive").ToString) Then
                            Dim taxOption As Decimal = Convert.ToDecimal(rowDT("TaxInclusive"))

                        End If

                        If Not String.IsNullOrEmpty(rowDT("TaxAmt").ToString) Then
                            ' An empty TaxAmt gives 0, so that line's with-tax total equals its
                            ' net total whatever the AcTax percentage is.
                            cbTax = Convert.ToDecimal(rowDT("TaxAmt"))
                        End If

                        Dim myJsonDetail As New AcCusCreditNoteD
                        With myJsonDetail
                            ' A new GUID is created for each line ID, so line IDs differ between
                            ' runs even for identical files.
                            .AcCusCreditNoteDID = Guid.NewGuid.ToString
                            ' Each line carries the master ID so the detail rows can be tied back
                            ' to their note in AcCusCreditNoteD.
                            .AcCusCreditNoteMID = myJsonMaster.AcCusCreditNoteMID
                            .ItemNo = Row
                            .ItemDisplaySeq = Row
                            .AcCompanyID = csCompany
                            .AcStockID = csStockID
                            .AcStockUOMID = csUOM
                            .ItemUnitPrice = cdUnitPrice
                            .ItemQuantity = cdQty
                            ' Worked example: quantity 10 at 5.00 gives a gross of 50.00. A
                            ' Discount cell of 5 gives a total price of 45.00. Discount is an
                            ' amount, not a rate.
                            .ItemGrossTotal = cdUnitPrice * cdQty
                            ' The discount type column receives the discount amount as text, so a
                            ' discount of 5 is stored as "5".
                            .ItemDiscountType = cdDiscount.ToString
                            .ItemDiscountAmount = cdDiscount

                            ' A discount larger than the gross gives a negative line total:
                            ' quantity 1 at 3.00 with a Discount of 5 gives -2.00.
                            .ItemTotalPrice = .ItemGrossTotal - .ItemDiscountAmount
                            .ItemCurrencyRate = 1D

                            ' The currency rate is fixed at 1, so every local amount equals its
                            ' document amount.
                            .ItemLocalGrossTotal = .ItemGrossTotal * .ItemCurrencyRate
                            .ItemLocalDiscountAmount = .ItemDiscountAmount * .ItemCurrencyRate
                            .ItemLocalTotalPrice = .ItemTotalPrice * .ItemCurrencyRate

                            .ItemRemark1 = csDesc
                            .ItemRemark2 = String.Empty


                            ' Matching is inactive, with no match type, document or item, so the
                            ' line is not linked to any other document.
                            .MatchIsActive = "N"
                            .MatchType = String.Empty
                            .MatchDocumentNo = String.Empty
                            .MatchItemNo = 0

                            .CreateBy = currUserID
                            .CreateDate = currDate
                            .EditBy = currUserID
                            .EditDate = currDate
                            .Stamp = 0

                            ' The stored tax ID is the raw cell text, the same text that was just
                            ' found in AcTax.
                            .AcTaxID = tax
                            ' Prices are always treated as excluding tax, whatever the
                            ' TaxInclusive cell holds.
                            .ItemIsGSTInclusive = "N"
                            .ItemIsCapitalGoods = "N"
                            ' The AcTax percentage is kept as the line rate and reused below as
                            ' the e-invoice tax rate.
                            .ItemGSTPercent = taxRate
                            .ItemUnitPriceInput = .ItemUnitPrice
                            ' At 8 percent, a unit price of 5.00 gives 5.40 with GST and a gross
                            ' of 50.00 gives 54.00.
                            .ItemUnitPriceWithGST = .ItemUnitPrice + ((.ItemUnitPrice * taxRate) / 100)
                            .ItemUnitPriceWithoutGST = .ItemUnitPrice
                            .ItemGrossTotalWithGST = .ItemGrossTotal + ((.ItemGrossTotal * taxRate) / 100)
                            .ItemGrossTotalWithoutGST = .ItemGrossTotal

                            ' The discount with GST applies the same rate: a discount of 5.00 at 8
                            ' percent gives 5.40.
                            .ItemDiscountAmountWithGST = .ItemDiscountAmount + ((.ItemDiscountAmount * taxRate) / 100)
                            .ItemDiscountAmountWithoutGST = .ItemDiscountAmount
                            ' The with-tax line total uses the TaxAmt cell from the file, not
                            ' taxRate. At a net of 45.00 and 8 percent the rate gives 3.60, but a
                            ' TaxAmt of 3.50 makes this 48.50. The with-GST unit price and gross
                            ' total above are rate-based, so they can disagree with this figure.
                            .ItemTotalPriceWithGST = .ItemTotalPrice + cbTax
                            .ItemTotalPriceWithoutGST = .ItemTotalPrice

                            ' This file-driven amount flows on into EInvoiceItemTaxAmount on the
                            ' line and, summed, into DocumentItemGSTAmount and
                            ' EInvoiceTotalTaxAmount on the master.
                            .ItemGSTAmount = cbTax
                            .ItemLocalGSTAmount = cbTax * .ItemCurrencyRate

                            .ItemLocalGrossTotalWithGST = .ItemGrossTotalWithGST * .ItemCurrencyRate
                            .ItemLocalGrossTotalWithoutGST = .ItemGrossTotalWithoutGST * .ItemCurrencyRate
                            .ItemLocalDiscountAmountWithGST = .ItemDiscountAmountWithGST * .ItemCurrencyRate
                            .ItemLocalDiscountAmountWithoutGST = .ItemDiscountAmountWithoutGST * .ItemCurrencyRate
                            .ItemLocalTotalPriceWithGST = .ItemTotalPriceWithGST * .ItemCurrencyRate
                            .ItemLocalTotalPriceWithoutGST = .ItemTotalPriceWithoutGST * .ItemCurrencyRate

                            ' Sales and GST output accounts, department and job come from the
                            ' company settings, so every line of every imported note carries the
                            ' same accounts.
                            .AccountNoItem = mySysSetting.AccountNoSales
                            .AccountNoGST = mySysSetting.AccountNoGSTOutputControl
                            .AcAccountDepartmentID = mySysSetting.AcAccountDepartmentID
                            .AcAccountJobID = mySysSetting.AcAccountJobID
                            .AcTariffID = String.Empty
                            .StockBarcode = String.Empty
                            .ItemRemark3 = String.Empty

                            .AcEInvoiceItemClassificationID = itemClassification

                            ' The e-invoice description keeps at most the first 300 characters of
                            ' Item Remark 1. A 320-character remark loses its last 20.
                            If .ItemRemark1.Length <= 300 Then
                                .EInvoiceItemDescription = .ItemRemark1
                            Else
                                .EInvoiceItemDescription = .ItemRemark1.Substring(0, 300)
                            End If

                            .EInvoiceItemUnitPrice = .ItemUnitPriceWithoutGST
                            .AcEInvoiceItemTaxTypeID = iTaxType
                            ' Rate and amount come from different sources, the rate from AcTax and
                            ' the amount from TaxAmt, so a rate of 8 can be stored beside an
                            ' amount of 3.50 on a 45.00 line.
                            .EInvoiceItemTaxRate = .ItemGSTPercent
                            .EInvoiceItemTaxAmount = .ItemGSTAmount

                            .EInvoiceItemTaxExemptionDetails = String.Empty
                            .EInvoiceItemAmountExemptedFromTax = 0D
                            ' SubTotal is the gross before discount while TotalExcludingTax is
                            ' after it: quantity 10 at 5.00 with Discount 5 gives 50.00 and 45.00.
                            .EInvoiceItemSubTotal = .ItemGrossTotalWithoutGST
                            .EInvoiceItemTotalExcludingTax = .ItemTotalPriceWithoutGST
                            .EInvoiceItemQuantity = .ItemQuantity

                            ' The e-invoice measurement keeps at most the first 5 characters of
                            ' the UOM ID. "CARTON" becomes "CARTO".
                            If .AcStockUOMID.Length <= 5 Then
                                .EInvoiceItemMeasurement = .AcStockUOMID
                            Else
                                .EInvoiceItemMeasurement = .AcStockUOMID.Substring(0, 5)
                            End If

                            ' The discount is sent as an amount with a 0 rate, matching the
                            ' amount-only Discount column.
                            .EInvoiceItemDiscountRate = 0D
                            .EInvoiceItemDiscountAmount = .ItemDiscountAmount
                            .EInvoiceItemFeeChargeRate = 0D
                            .EInvoiceItemFeeChargeAmount = 0D
                            .EInvoiceItemProductTariffCode = String.Empty
                            .AcEInvoiceItemOriginCountryID = String.Empty
                        End With

                        ' Lines are added in row order, which keeps the list order, ItemNo and
                        ' ItemDisplaySeq aligned.
                        myJsonDetails.Add(myJsonDetail)

                    Next

                    ' The master totals were set to zero above and are filled here from the
                    ' finished lines. A document with no lines keeps zero totals.
                    .DocumentItemGrossTotal = myJsonDetails.Sum(Function(x) x.ItemGrossTotal)
                    ' With lines of gross 50.00 with Discount 5 and gross 20.00 with none, the
                    ' gross total is 70.00, the discount total 5.00 and the total price 65.00.
                    .DocumentItemDiscountTotal = myJsonDetails.Sum(Function(x) x.ItemDiscountAmount)
                    .DocumentItemTotalPrice = myJsonDetails.Sum(Function(x) x.ItemTotalPrice)

                    ' The document-level discount stays empty and 0, so every discount sits on the
                    ' lines.
                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0D
                    ' The document net and final amounts add up the file-driven with-tax line
                    ' totals. Example: lines of 45.00 + 3.60 and 20.00 + 1.60 give
                    ' DocumentNetAmount 70.20.
                    .DocumentNetAmount = myJsonDetails.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentCentBalance = 0D
                    ' With no cent rounding, the final amount is the net amount, 70.20 in the
                    ' example above.
                    .DocumentFinalAmount = .DocumentNetAmount

                    ' The local item total is summed from the lines, 65.00 in the example, while
                    ' the local net and final amounts copy the document net amount of 70.20.
                    .DocumentLocalItemTotalPrice = myJsonDetails.Sum(Function(x) x.ItemLocalTotalPrice)
                    .DocumentLocalDiscountAmount = 0D
                    .DocumentLocalNetAmount = .DocumentNetAmount
                    .DocumentLocalCentBalance = 0D
                    .DocumentLocalFinalAmount = .DocumentNetAmount


                    ' Two lines of gross 50.00 and 20.00 at 8 percent give 54.00 + 21.60 = 75.60
                    ' here, worked from the rate rather than from TaxAmt.
                    .DocumentItemGrossTotalWithGST = myJsonDetails.Sum(Function(x) x.ItemGrossTotalWithGST)
                    .DocumentItemGrossTotalWithoutGST = myJsonDetails.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                    .DocumentItemDiscountAmountWithGST = myJsonDetails.Sum(Function(x) x.ItemDiscountAmountWithGST)
                    .DocumentItemDiscountAmountWithoutGST = myJsonDetails.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                    ' This sum uses the TaxAmt-based line totals, so it matches DocumentNetAmount:
                    ' 70.20 in the example.
                    .DocumentItemTotalPriceWithGST = myJsonDetails.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentItemTotalPriceWithoutGST = myJsonDetails.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                    ' The GST total is the sum of the TaxAmt cells, 3.60 + 1.60 = 5.20 in the
                    ' example, whatever the rate-based figures above come to.
                    .DocumentItemGSTAmount = myJsonDetails.Sum(Function(x) x.ItemGSTAmount)
                    .DocumentItemLocalGSTAmount = myJsonDetails.Sum(Function(x) x.ItemLocalGSTAmount)

                    .DocumentLocalItemGrossTotal = myJsonDetails.Sum(Function(x) x.ItemLocalGrossTotal)
                    .DocumentLocalItemGrossTotalWithGST = myJsonDetails.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                    .DocumentLocalItemGrossTotalWithoutGST = myJsonDetails.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)

                    .DocumentLocalItemDiscountTotalWithGST = myJsonDetails.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                    .DocumentLocalItemDiscountTotalWithoutGST = myJsonDetails.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                    ' Per-tax-type amounts are left at 0 even when the lines carry tax, and the
                    ' exemption details change from Nothing to an empty string.
                    .EInvoiceDocumentTaxAmountPerTaxType = 0D
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0D
                    .EInvoiceDocumentTaxExemptionDetails = String.Empty
                    .EInvoiceDocumentAmountExemptedFromTax = 0D

                    ' This is the total discount without GST. With a currency rate of 1 it equals
                    ' the document discount total.
                    .EInvoiceTotalDiscountValue = .DocumentLocalItemDiscountTotalWithoutGST
                    .EInvoiceTotalFeeChargeAmount = 0D
                    .EInvoiceRoundingAmount = 0D
                    ' The e-invoice tax total is the TaxAmt sum, 5.20 in the example.
                    .EInvoiceTotalTaxAmount = .DocumentItemGSTAmount
                    ' The e-invoice net amount is the sum of line totals before tax, 65.00 in the
                    ' example.
                    .EInvoiceTotalNetAmount = .DocumentItemTotalPriceWithoutGST

                    ' DocumentDiscountAmount is always 0 here, so the total excluding tax equals
                    ' the sum of line totals without GST. The total including tax adds the summed
                    ' TaxAmt values.
                    .EInvoiceTotalExcludingTax = .DocumentItemTotalPriceWithoutGST - .DocumentDiscountAmount
                    ' Including tax adds the TaxAmt sum: 65.00 + 5.20 = 70.20, the same figure as
                    ' the payable amount below.
                    .EInvoiceTotalIncludingTax = .EInvoiceTotalExcludingTax + .DocumentItemGSTAmount
                    ' The payable amount is the same file-driven net amount, so the tax inside it
                    ' comes from TaxAmt, not from the rates.
                    .EInvoiceTotalPayableAmount = .DocumentFinalAmount

                    ' The ByRef outputs are replaced on every master row, so with more than one
                    ' row the last row wins. The caller passes only one row.
                    paramAcCusCreditNoteM = myJsonMaster
                    paramAcCusCreditNoteD = myJsonDetails
                End With

            Next

            ' Reached only after every master row and its lines are built. If the master table had
            ' no rows, the loop would not run, True would be returned and the caller's empty
            ' objects would stay as they were.
            myResult = True


        Catch ex As Exception
            ' Any exception inside the build, such as a bad date, a non-numeric amount or a failed
            ' lookup, ends here; the ByRef outputs still hold the caller's empty objects because
            ' they are assigned only at the end of the row.
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult

' Reached only by the GoTo on a missing tax code. Execution falls off the end here, so the
' function returns the default False rather than myResult.
ExitProcess:

    End Function

    ''' <summary>
    ''' Inserts the master row and its lines into AcCusCreditNoteM and AcCusCreditNoteD. Returns
    ''' False with the exception message when any step fails.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusCreditNoteM As ValbeRo.EldeNix.DynaMod.Models.AcCusCreditNoteM,
                    ByRef paramMyAcCusCreditNoteD As List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusCreditNoteD),
                    ByRef paramError As String,
                    ByRef paramAcCusCreditNoteMFromExcel As DataTable) As Boolean

        ' Stays False unless both inserts have been committed.
        Dim blnResult As Boolean = False
        Dim masterSQL As String
        Dim detailSQL As String

        Try

            ' "1 = 2" returns no rows, only the table schema. That schema lets SqlCommandBuilder
            ' generate the INSERT commands used by Update.
            masterSQL = "SELECT * FROM AcCusCreditNoteM WHERE 1 = 2"
            detailSQL = "SELECT * FROM AcCusCreditNoteD WHERE 1 = 2"

            ' The save opens its own connection. The adapters open and close it around Fill; it is
            ' opened before the two Update calls so that both run in one transaction.
            Using saveConnection As New SqlConnection(myDBConnection.DBConnectionString)
                ' Each command builder attaches to its adapter and supplies the INSERT used by
                ' Update; only Added rows exist in these tables, so only inserts are issued.
                Dim da As New SqlDataAdapter(masterSQL, saveConnection)
                Dim sqlBU1 As New SqlCommandBuilder(da)

                Dim daDetail As New SqlDataAdapter(detailSQL, saveConnection)
                Dim sqlBU2 As New SqlCommandBuilder(daDetail)

                ' Fill with the "1 = 2" query returns no rows but creates the table's columns,
                ' which gives NewRow the full column set of AcCusCreditNoteM.
                Dim dt As New DataTable("AcCusCreditNoteM")
                da.Fill(dt)

                Dim dtDetail As New DataTable("AcCusCreditNoteD")
                ' Same for the detail table: an empty DataTable with the AcCusCreditNoteD columns,
                ' ready for one new row per line.
                daDetail.Fill(dtDetail)

                ' One row variable is reused, first for the master row and then for each line in
                ' turn.
                Dim itemRow As DataRow

                'MASTER DATA
                itemRow = dt.NewRow
                ' The master key is the file's document number, the value the existence check in
                ' DoSyncData tests on later runs.
                itemRow("AcCusCreditNoteMID") = paramMyAcCusCreditNoteM.AcCusCreditNoteMID
                itemRow("AcCustomerID") = paramMyAcCusCreditNoteM.AcCustomerID
                itemRow("AcLocationID") = paramMyAcCusCreditNoteM.AcLocationID
                ' DocumentDate is the parsed document date at midnight.
                itemRow("DocumentDate") = paramMyAcCusCreditNoteM.DocumentDate
                ' An empty term is saved as "CASH".
                itemRow("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusCreditNoteM.AcTermID), "CASH", paramMyAcCusCreditNoteM.AcTermID)
                ' An empty salesman is saved as "NA".
                itemRow("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusCreditNoteM.AcSalesmanID), "NA", paramMyAcCusCreditNoteM.AcSalesmanID)
                ' From here the master values are copied one for one from DoCalculate's object;
                ' only the term, the salesman and the nullable dates are changed on the way.
                itemRow("DocumentItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentItemGrossTotal
                itemRow("DocumentItemDiscountTotal") = paramMyAcCusCreditNoteM.DocumentItemDiscountTotal
                itemRow("DocumentItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentItemTotalPrice
                itemRow("DocumentDiscountType") = paramMyAcCusCreditNoteM.DocumentDiscountType
                itemRow("DocumentDiscountAmount") = paramMyAcCusCreditNoteM.DocumentDiscountAmount
                itemRow("DocumentNetAmount") = paramMyAcCusCreditNoteM.DocumentNetAmount
                itemRow("DocumentCentBalance") = paramMyAcCusCreditNoteM.DocumentCentBalance
                itemRow("DocumentFinalAmount") = paramMyAcCusCreditNoteM.DocumentFinalAmount
                itemRow("AcCurrencyID") = paramMyAcCusCreditNoteM.AcCurrencyID
                itemRow("CurrencyRate") = paramMyAcCusCreditNoteM.CurrencyRate
                itemRow("DocumentLocalItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentLocalItemTotalPrice
                itemRow("DocumentLocalDiscountAmount") = paramMyAcCusCreditNoteM.DocumentLocalDiscountAmount
                itemRow("DocumentLocalNetAmount") = paramMyAcCusCreditNoteM.DocumentLocalNetAmount
                itemRow("DocumentLocalCentBalance") = paramMyAcCusCreditNoteM.DocumentLocalCentBalance
                itemRow("DocumentLocalFinalAmount") = paramMyAcCusCreditNoteM.DocumentLocalFinalAmount
                itemRow("RefDocumentNo") = paramMyAcCusCreditNoteM.RefDocumentNo
                itemRow("DocumentRemark") = paramMyAcCusCreditNoteM.DocumentRemark
                itemRow("ExtraRemark1") = paramMyAcCusCreditNoteM.ExtraRemark1
                itemRow("ExtraRemark2") = paramMyAcCusCreditNoteM.ExtraRemark2
                itemRow("ExtraRemark3") = paramMyAcCusCreditNoteM.ExtraRemark3
                itemRow("ExtraRemark4") = paramMyAcCusCreditNoteM.ExtraRemark4
                itemRow("DocumentNote") = paramMyAcCusCreditNoteM.DocumentNote
                itemRow("IsCancel") = paramMyAcCusCreditNoteM.IsCancel
                itemRow("DocumentYourReference") = paramMyAcCusCreditNoteM.DocumentYourReference
                itemRow("ShipToRemark") = paramMyAcCusCreditNoteM.ShipToRemark
                itemRow("ShipToShipVia") = paramMyAcCusCreditNoteM.ShipToShipVia
                itemRow("ShipToAddress1") = paramMyAcCusCreditNoteM.ShipToAddress1
                itemRow("ShipToAddress2") = paramMyAcCusCreditNoteM.ShipToAddress2
                itemRow("ShipToAddress3") = paramMyAcCusCreditNoteM.ShipToAddress3
                itemRow("ShipToAddress4") = paramMyAcCusCreditNoteM.ShipToAddress4
                itemRow("ShipToPhone1") = paramMyAcCusCreditNoteM.ShipToPhone1
                itemRow("ShipToPhone2") = paramMyAcCusCreditNoteM.ShipToPhone2
                itemRow("ShipToFax") = paramMyAcCusCreditNoteM.ShipToFax
                itemRow("ShipToContact1") = paramMyAcCusCreditNoteM.ShipToContact1
                itemRow("ShipToContact2") = paramMyAcCusCreditNoteM.ShipToContact2
                itemRow("ShipToAttention") = paramMyAcCusCreditNoteM.ShipToAttention
                itemRow("CreateBy") = paramMyAcCusCreditNoteM.CreateBy
                itemRow("CreateDate") = paramMyAcCusCreditNoteM.CreateDate
                itemRow("EditBy") = paramMyAcCusCreditNoteM.EditBy
                itemRow("EditDate") = paramMyAcCusCreditNoteM.EditDate
                itemRow("Stamp") = paramMyAcCusCreditNoteM.Stamp
                itemRow("AcCountryID") = paramMyAcCusCreditNoteM.AcCountryID
                itemRow("AcCompanyID") = paramMyAcCusCreditNoteM.AcCompanyID
                itemRow("IsEnableGST") = paramMyAcCusCreditNoteM.IsEnableGST
                itemRow("DocumentItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithGST
                itemRow("DocumentItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithoutGST
                itemRow("DocumentItemDiscountAmountWithGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithGST
                itemRow("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST
                itemRow("DocumentItemTotalPriceWithGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithGST
                itemRow("DocumentItemTotalPriceWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST
                itemRow("DocumentItemGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemGSTAmount
                itemRow("DocumentItemLocalGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemLocalGSTAmount
                itemRow("DocumentLocalItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotal
                itemRow("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithGST
                itemRow("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST
                itemRow("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST
                itemRow("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST
                itemRow("AccountNoTrade") = paramMyAcCusCreditNoteM.AccountNoTrade
                itemRow("AcAccountDepartmentID") = paramMyAcCusCreditNoteM.AcAccountDepartmentID
                itemRow("AcAccountJobID") = paramMyAcCusCreditNoteM.AcAccountJobID
                itemRow("AccountNoDiscount") = paramMyAcCusCreditNoteM.AccountNoDiscount
                itemRow("AccountNoTax") = paramMyAcCusCreditNoteM.AccountNoTax
                itemRow("IsRoundCent") = paramMyAcCusCreditNoteM.IsRoundCent
                itemRow("ExportDeclarationNumber") = paramMyAcCusCreditNoteM.ExportDeclarationNumber
                itemRow("IsEnableSVT") = paramMyAcCusCreditNoteM.IsEnableSVT
                itemRow("IsEnableSLT") = paramMyAcCusCreditNoteM.IsEnableSLT
                itemRow("SSTExemptionCertNumber") = paramMyAcCusCreditNoteM.SSTExemptionCertNumber
                itemRow("AcShippingMethodID") = paramMyAcCusCreditNoteM.AcShippingMethodID
                itemRow("IsEnableEInvoiceMYS") = paramMyAcCusCreditNoteM.IsEnableEInvoiceMYS

                itemRow("AcEInvoiceDocumentFlowID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentFlowID

                itemRow("AcEInvoiceDocumentStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentStatusID
                itemRow("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentOverallStatusID
                ' Nullable dates with no value are written as DBNull, because the DataRow cannot
                ' take Nothing for a date column.
                If Not paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom.HasValue Then
                    itemRow("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    itemRow("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If Not paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo.HasValue Then
                    itemRow("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    itemRow("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If Not paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate.HasValue Then
                    itemRow("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    itemRow("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom.HasValue Then
                    itemRow("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    itemRow("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo.HasValue Then
                    itemRow("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    itemRow("EInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate.HasValue Then
                    itemRow("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    itemRow("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom.HasValue Then
                    itemRow("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    itemRow("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo.HasValue Then
                    itemRow("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    itemRow("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom.HasValue Then
                    itemRow("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    itemRow("EInvoiceEligibleCancelDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo.HasValue Then
                    itemRow("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    itemRow("EInvoiceEligibleCancelDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo
                End If
                itemRow("IsConsolidatedEInvoice") = paramMyAcCusCreditNoteM.IsConsolidatedEInvoice
                itemRow("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber_Consolidated
                itemRow("EInvoiceRegName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegName_Supplier
                itemRow("EInvoiceRegName_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegName_Buyer
                itemRow("EInvoiceRegTIN_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTIN_Supplier
                itemRow("EInvoiceRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegNumber_Supplier
                itemRow("EInvoiceSupplierIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceSupplierIsMalaysian
                itemRow("EInvoiceSupplierRegType") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegType
                itemRow("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_NRIC
                itemRow("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT
                itemRow("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_BRN
                itemRow("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_ARMY
                itemRow("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Supplier
                itemRow("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                itemRow("EInvoiceRegEmail_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegEmail_Supplier
                itemRow("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceSupplierMSICID_Supplier
                itemRow("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                itemRow("EInvoiceRegTIN_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegTIN_Buyer
                itemRow("EInvoiceRegNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegNumber_Buyer
                itemRow("EInvoiceBuyerIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceBuyerIsMalaysian
                itemRow("EInvoiceBuyerRegType") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegType
                itemRow("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_NRIC
                itemRow("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT
                itemRow("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_BRN
                itemRow("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_ARMY
                itemRow("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Buyer
                itemRow("EInvoiceRegEmail_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegEmail_Buyer
                itemRow("EInvoiceAddressLine0_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine0_Supplier
                itemRow("EInvoiceAddressLine1_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine1_Supplier
                itemRow("EInvoiceAddressLine2_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine2_Supplier
                itemRow("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressPostalZone_Supplier
                itemRow("EInvoiceAddressCityName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressCityName_Supplier
                itemRow("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_Supplier
                itemRow("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_Supplier
                itemRow("EInvoiceAddressLine0_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine0_Buyer
                itemRow("EInvoiceAddressLine1_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine1_Buyer
                itemRow("EInvoiceAddressLine2_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine2_Buyer
                itemRow("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressPostalZone_Buyer
                itemRow("EInvoiceAddressCityName_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressCityName_Buyer
                itemRow("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_Buyer
                itemRow("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_Buyer
                itemRow("EInvoiceRegContactNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegContactNumber_Supplier
                itemRow("EInvoiceRegContactNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegContactNumber_Buyer
                itemRow("EInvoiceVersion") = paramMyAcCusCreditNoteM.EInvoiceVersion
                itemRow("AcEInvoiceDocumentTypeID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentTypeID
                itemRow("EInvoiceDocumentNumber") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber
                itemRow("EInvoiceValidationUUID_Original") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID_Original
                itemRow("EInvoiceCancelReason") = paramMyAcCusCreditNoteM.EInvoiceCancelReason
                ' EInvoiceDate and EInvoiceDateTime are plain dates here and always written, the
                ' second carrying the run's time of day.
                itemRow("EInvoiceDate") = paramMyAcCusCreditNoteM.EInvoiceDate

                itemRow("EInvoiceDateTime") = paramMyAcCusCreditNoteM.EInvoiceDateTime
                itemRow("EInvoiceIssuerDigitalSignature") = paramMyAcCusCreditNoteM.EInvoiceIssuerDigitalSignature
                itemRow("AcEInvoiceCurrencyID") = paramMyAcCusCreditNoteM.AcEInvoiceCurrencyID
                itemRow("EInvoiceCurrencyRate") = paramMyAcCusCreditNoteM.EInvoiceCurrencyRate
                itemRow("AcEInvoiceBillingFrequencyID") = paramMyAcCusCreditNoteM.AcEInvoiceBillingFrequencyID
                ' DoCalculate leaves the billing period as Nothing, so both ends are saved as
                ' DBNull.
                If Not paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate.HasValue Then
                    itemRow("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    itemRow("EInvoiceBillingPeriodStartDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate.HasValue Then
                    itemRow("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    itemRow("EInvoiceBillingPeriodEndDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate
                End If

                ' The fixed document tax type "06" and the zero per-type amounts are saved exactly
                ' as built.
                itemRow("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusCreditNoteM.AcEInvoiceItemTaxTypeID_Document
                itemRow("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType
                itemRow("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                itemRow("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails
                itemRow("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax
                ' These e-invoice totals are the line-derived values worked out at the end of
                ' DoCalculate.
                itemRow("EInvoiceTotalExcludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalExcludingTax
                itemRow("EInvoiceTotalIncludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalIncludingTax
                itemRow("EInvoiceTotalNetAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalNetAmount
                itemRow("EInvoiceTotalDiscountValue") = paramMyAcCusCreditNoteM.EInvoiceTotalDiscountValue
                itemRow("EInvoiceTotalFeeChargeAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalFeeChargeAmount
                itemRow("EInvoiceTotalTaxAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalTaxAmount
                itemRow("EInvoiceTotalPayableAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalPayableAmount
                itemRow("EInvoiceRoundingAmount") = paramMyAcCusCreditNoteM.EInvoiceRoundingAmount
                itemRow("AcEInvoicePaymentModeID") = paramMyAcCusCreditNoteM.AcEInvoicePaymentModeID
                itemRow("EInvoiceSupplierBankAccountNumber") = paramMyAcCusCreditNoteM.EInvoiceSupplierBankAccountNumber
                itemRow("EInvoicePaymentTerms") = paramMyAcCusCreditNoteM.EInvoicePaymentTerms
                itemRow("EInvoicePrePaymentAmount") = paramMyAcCusCreditNoteM.EInvoicePrePaymentAmount
                If Not paramMyAcCusCreditNoteM.EInvoicePrePaymentDate.HasValue Then
                    itemRow("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    itemRow("EInvoicePrePaymentDate") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDate
                End If
                If Not paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime.HasValue Then
                    itemRow("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    itemRow("EInvoicePrePaymentDateTime") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime
                End If
                itemRow("EInvoicePrePaymentReferenceNumber") = paramMyAcCusCreditNoteM.EInvoicePrePaymentReferenceNumber
                itemRow("EInvoiceBillReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceBillReferenceNumber
                itemRow("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusCreditNoteM.EInvoiceIsShippingRecipientApplicable
                itemRow("EInvoiceIsBillingSameAsShipping") = paramMyAcCusCreditNoteM.EInvoiceIsBillingSameAsShipping
                itemRow("EInvoiceShippingRecipientName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientName
                itemRow("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine0

                itemRow("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine1
                itemRow("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine2
                itemRow("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressPostalZone
                itemRow("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressCityName
                itemRow("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                itemRow("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                itemRow("EInvoiceShippingRecipientTIN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientTIN
                itemRow("EInvoiceShippingRecipientRegNumber") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber
                itemRow("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientIsMalaysian
                itemRow("EInvoiceShippingRecipientRegType") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegType
                itemRow("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                itemRow("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                itemRow("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN
                itemRow("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                itemRow("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormReferenceNumber
                itemRow("EInvoiceIncoterms") = paramMyAcCusCreditNoteM.EInvoiceIncoterms
                itemRow("EInvoiceFreeTradeAgreement") = paramMyAcCusCreditNoteM.EInvoiceFreeTradeAgreement
                itemRow("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                itemRow("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                itemRow("EInvoiceAdditionalDiscountAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalDiscountAmount
                itemRow("EInvoiceAdditionalFeeAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalFeeAmount
                itemRow("EInvoiceOtherChargesIsEnabled") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesIsEnabled
                itemRow("EInvoiceOtherChargesAmount") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesAmount
                itemRow("EInvoiceOtherChargesReason") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesReason
                itemRow("EInvoiceSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionUUID
                itemRow("EInvoiceValidationUUID") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID

                ' Validation dates are Nothing on new notes and are therefore saved as DBNull.
                If Not paramMyAcCusCreditNoteM.EInvoiceValidationDateTime.HasValue Then
                    itemRow("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    itemRow("EInvoiceValidationDateTime") = paramMyAcCusCreditNoteM.EInvoiceValidationDateTime
                End If

                If Not paramMyAcCusCreditNoteM.EInvoiceValidationDate.HasValue Then
                    itemRow("EInvoiceValidationDate") = DBNull.Value
                Else
                    itemRow("EInvoiceValidationDate") = paramMyAcCusCreditNoteM.EInvoiceValidationDate
                End If

                itemRow("EInvoiceValidationLink") = paramMyAcCusCreditNoteM.EInvoiceValidationLink
                itemRow("EInvoiceSubmissionDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentUUID
                itemRow("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                itemRow("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentIsRejected   '"Y"/"N"
                itemRow("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                itemRow("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                itemRow("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                itemRow("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails

                ' Submission, get-submission and cancel request and response dates are likewise
                ' Nothing at import and saved as DBNull.
                If Not paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate.HasValue Then
                    itemRow("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    itemRow("EInvoiceSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate
                End If

                itemRow("EInvoiceSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBy
                itemRow("EInvoiceSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBody

                If Not paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate.HasValue Then
                    itemRow("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    itemRow("EInvoiceSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate
                End If

                itemRow("EInvoiceSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBy
                itemRow("EInvoiceSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBody
                itemRow("EInvoiceSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseIsError
                itemRow("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                itemRow("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorCode
                itemRow("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorMessage
                itemRow("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorTarget
                itemRow("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorDetails

                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate.HasValue Then
                    itemRow("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    itemRow("EInvoiceGetSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate
                End If
                itemRow("EInvoiceGetSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBy
                itemRow("EInvoiceGetSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBody

                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate.HasValue Then
                    itemRow("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    itemRow("EInvoiceGetSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate
                End If

                itemRow("EInvoiceGetSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBy
                itemRow("EInvoiceGetSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBody
                itemRow("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseIsError

                itemRow("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                itemRow("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorCode
                itemRow("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage
                itemRow("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget
                itemRow("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails

                itemRow("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                ' The output document count is saved as 0 from DoCalculate's default.
                itemRow("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount

                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived.HasValue Then
                    itemRow("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    itemRow("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If

                itemRow("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus
                itemRow("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                itemRow("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                itemRow("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                itemRow("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                itemRow("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                itemRow("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                itemRow("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                itemRow("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                itemRow("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID

                itemRow("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued.HasValue Then
                    itemRow("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    itemRow("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived.HasValue Then
                    itemRow("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    itemRow("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated.HasValue Then
                    itemRow("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    itemRow("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                itemRow("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                itemRow("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                itemRow("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                itemRow("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                itemRow("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime.HasValue Then
                    itemRow("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    itemRow("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime.HasValue Then
                    itemRow("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    itemRow("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                itemRow("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                itemRow("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If Not paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate.HasValue Then
                    itemRow("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    itemRow("EInvoiceCancelRequestDate") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate
                End If
                itemRow("EInvoiceCancelRequestBy") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBy
                itemRow("EInvoiceCancelRequestBody") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBody

                If Not paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate.HasValue Then
                    itemRow("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    itemRow("EInvoiceCancelResponseDate") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate
                End If
                itemRow("EInvoiceCancelResponseBy") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBy
                itemRow("EInvoiceCancelResponseBody") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBody
                itemRow("EInvoiceCancelResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseIsError
                itemRow("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                itemRow("EInvoiceCancelResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorCode
                itemRow("EInvoiceCancelResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorMessage
                itemRow("EInvoiceCancelResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorTarget
                itemRow("EInvoiceCancelResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorDetails
                itemRow("EInvoiceProcessStamp") = paramMyAcCusCreditNoteM.EInvoiceProcessStamp
                itemRow("EInvoiceProcessName") = paramMyAcCusCreditNoteM.EInvoiceProcessName
                itemRow("EInvoiceProcessBy") = paramMyAcCusCreditNoteM.EInvoiceProcessBy
                If Not paramMyAcCusCreditNoteM.EInvoiceProcessStartDate.HasValue Then
                    itemRow("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    itemRow("EInvoiceProcessStartDate") = paramMyAcCusCreditNoteM.EInvoiceProcessStartDate
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceProcessEndDate.HasValue Then
                    itemRow("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    itemRow("EInvoiceProcessEndDate") = paramMyAcCusCreditNoteM.EInvoiceProcessEndDate
                End If
                itemRow("EInvoiceProcessLog") = paramMyAcCusCreditNoteM.EInvoiceProcessLog
                itemRow("EInvoiceSEPSelfServiceUrl") = paramMyAcCusCreditNoteM.EInvoiceSEPSelfServiceUrl
                itemRow("EInvoiceMatchType") = paramMyAcCusCreditNoteM.EInvoiceMatchType
                itemRow("EInvoiceMatchDocumentNo") = paramMyAcCusCreditNoteM.EInvoiceMatchDocumentNo
                itemRow("EInvoiceMatchReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceMatchReferenceNumber

                ' Adding the row marks it Added, which is the state Update turns into an INSERT.
                dt.Rows.Add(itemRow)


                'DETAIL
                For Each myRow In paramMyAcCusCreditNoteD
                    itemRow = dtDetail.NewRow
                    ' The GUID line ID is the detail key, and the master ID on the next line links
                    ' the line to its note.
                    itemRow("AcCusCreditNoteDID") = myRow.AcCusCreditNoteDID
                    itemRow("AcCusCreditNoteMID") = myRow.AcCusCreditNoteMID
                    itemRow("ItemNo") = myRow.ItemNo
                    itemRow("ItemDisplaySeq") = myRow.ItemDisplaySeq
                    itemRow("AcCompanyID") = myRow.AcCompanyID
                    itemRow("AcStockID") = myRow.AcStockID
                    itemRow("AcStockUOMID") = myRow.AcStockUOMID
                    itemRow("ItemUnitPrice") = myRow.ItemUnitPrice
                    itemRow("ItemQuantity") = myRow.ItemQuantity
                    itemRow("ItemGrossTotal") = myRow.ItemGrossTotal
                    ' Strings that are Nothing are written as DBNull. Empty strings are kept as
                    ' empty strings.
                    itemRow("ItemDiscountType") = If(myRow.ItemDiscountType Is Nothing, DBNull.Value, myRow.ItemDiscountType)
                    itemRow("ItemDiscountAmount") = myRow.ItemDiscountAmount
                    itemRow("ItemTotalPrice") = myRow.ItemTotalPrice
                    itemRow("ItemCurrencyRate") = myRow.ItemCurrencyRate
                    itemRow("ItemLocalGrossTotal") = myRow.ItemLocalGrossTotal
                    itemRow("ItemLocalDiscountAmount") = myRow.ItemLocalDiscountAmount
                    itemRow("ItemLocalTotalPrice") = myRow.ItemLocalTotalPrice
                    itemRow("ItemRemark1") = If(myRow.ItemRemark1 Is Nothing, DBNull.Value, myRow.ItemRemark1)
                    itemRow("ItemRemark2") = If(myRow.ItemRemark2 Is Nothing, DBNull.Value, myRow.ItemRemark2)
                    itemRow("MatchIsActive") = myRow.MatchIsActive
                    itemRow("MatchType") = If(myRow.MatchType Is Nothing, DBNull.Value, myRow.MatchType)
                    itemRow("MatchDocumentNo") = If(myRow.MatchDocumentNo Is Nothing, DBNull.Value, myRow.MatchDocumentNo)
                    itemRow("MatchItemNo") = myRow.MatchItemNo
                    itemRow("CreateBy") = If(myRow.CreateBy Is Nothing, DBNull.Value, myRow.CreateBy)
                    itemRow("CreateDate") = If(myRow.CreateDate Is Nothing, DBNull.Value, myRow.CreateDate)
                    itemRow("EditBy") = If(myRow.EditBy Is Nothing, DBNull.Value, myRow.EditBy)
                    itemRow("EditDate") = If(myRow.EditDate Is Nothing, DBNull.Value, myRow.EditDate)
                    itemRow("Stamp") = myRow.Stamp
                    itemRow("AcTaxID") = If(myRow.AcTaxID Is Nothing, DBNull.Value, myRow.AcTaxID)
                    itemRow("ItemIsGSTInclusive") = myRow.ItemIsGSTInclusive
                    itemRow("ItemIsCapitalGoods") = myRow.ItemIsCapitalGoods
                    itemRow("ItemGSTPercent") = myRow.ItemGSTPercent
                    itemRow("ItemUnitPriceInput") = myRow.ItemUnitPriceInput
                    itemRow("ItemUnitPriceWithGST") = myRow.ItemUnitPriceWithGST
                    itemRow("ItemUnitPriceWithoutGST") = myRow.ItemUnitPriceWithoutGST
                    itemRow("ItemGrossTotalWithGST") = myRow.ItemGrossTotalWithGST
                    itemRow("ItemGrossTotalWithoutGST") = myRow.ItemGrossTotalWithoutGST
                    itemRow("ItemDiscountAmountWithGST") = myRow.ItemDiscountAmountWithGST
                    itemRow("ItemDiscountAmountWithoutGST") = myRow.ItemDiscountAmountWithoutGST
                    itemRow("ItemTotalPriceWithGST") = myRow.ItemTotalPriceWithGST
                    itemRow("ItemTotalPriceWithoutGST") = myRow.ItemTotalPriceWithoutGST
                    itemRow("ItemGSTAmount") = myRow.ItemGSTAmount
                    itemRow("ItemLocalGSTAmount") = myRow.ItemLocalGSTAmount
                    itemRow("ItemLocalGrossTotalWithGST") = myRow.ItemLocalGrossTotalWithGST
                    itemRow("ItemLocalGrossTotalWithoutGST") = myRow.ItemLocalGrossTotalWithoutGST
                    itemRow("ItemLocalDiscountAmountWithGST") = myRow.ItemLocalDiscountAmountWithGST
                    itemRow("ItemLocalDiscountAmountWithoutGST") = myRow.ItemLocalDiscountAmountWithoutGST
                    itemRow("ItemLocalTotalPriceWithGST") = myRow.ItemLocalTotalPriceWithGST
                    itemRow("ItemLocalTotalPriceWithoutGST") = myRow.ItemLocalTotalPriceWithoutGST
                    itemRow("AccountNoItem") = myRow.AccountNoItem
                    itemRow("AccountNoGST") = myRow.AccountNoGST
                    itemRow("AcAccountDepartmentID") = myRow.AcAccountDepartmentID
                    itemRow("AcAccountJobID") = myRow.AcAccountJobID
                    itemRow("AcTariffID") = If(myRow.AcTariffID Is Nothing, DBNull.Value, myRow.AcTariffID)
                    itemRow("StockBarcode") = If(myRow.StockBarcode Is Nothing, DBNull.Value, myRow.StockBarcode)
                    itemRow("ItemRemark3") = If(myRow.ItemRemark3 Is Nothing, DBNull.Value, myRow.ItemRemark3)
                    itemRow("AcEInvoiceItemClassificationID") = If(myRow.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, myRow.AcEInvoiceItemClassificationID)
                    ' The description is assigned as it stands, already cut to 300 characters in
                    ' DoCalculate.
                    itemRow("EInvoiceItemDescription") = myRow.EInvoiceItemDescription
                    itemRow("EInvoiceItemUnitPrice") = myRow.EInvoiceItemUnitPrice
                    itemRow("AcEInvoiceItemTaxTypeID") = myRow.AcEInvoiceItemTaxTypeID
                    itemRow("EInvoiceItemTaxRate") = myRow.EInvoiceItemTaxRate
                    itemRow("EInvoiceItemTaxAmount") = myRow.EInvoiceItemTaxAmount
                    itemRow("EInvoiceItemTaxExemptionDetails") = If(myRow.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, myRow.EInvoiceItemTaxExemptionDetails)
                    itemRow("EInvoiceItemAmountExemptedFromTax") = myRow.EInvoiceItemAmountExemptedFromTax
                    itemRow("EInvoiceItemSubTotal") = myRow.EInvoiceItemSubTotal
                    itemRow("EInvoiceItemTotalExcludingTax") = myRow.EInvoiceItemTotalExcludingTax
                    itemRow("EInvoiceItemQuantity") = myRow.EInvoiceItemQuantity
                    itemRow("EInvoiceItemMeasurement") = If(myRow.EInvoiceItemMeasurement Is Nothing, DBNull.Value, myRow.EInvoiceItemMeasurement)
                    itemRow("EInvoiceItemDiscountRate") = myRow.EInvoiceItemDiscountRate
                    itemRow("EInvoiceItemDiscountAmount") = myRow.EInvoiceItemDiscountAmount
                    itemRow("EInvoiceItemFeeChargeRate") = myRow.EInvoiceItemFeeChargeRate
                    itemRow("EInvoiceItemFeeChargeAmount") = myRow.EInvoiceItemFeeChargeAmount
                    itemRow("EInvoiceItemProductTariffCode") = If(myRow.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, myRow.EInvoiceItemProductTariffCode)
                    itemRow("AcEInvoiceItemOriginCountryID") = If(myRow.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, myRow.AcEInvoiceItemOriginCountryID)
                    ' Each detail row is also Added and becomes one INSERT when daDetail.Update
                    ' runs.
                    dtDetail.Rows.Add(itemRow)
                Next

                ' The master row is written before its lines, so the master exists when the detail
                ' rows that carry its AcCusCreditNoteMID are inserted.
                saveConnection.Open()
                ' If either Update throws, Commit is never reached and disposing the transaction
                ' rolls it back, so no partial note is left in the database.
                Using saveTransaction As SqlTransaction = saveConnection.BeginTransaction()
                    ' The command builders take the connection and transaction from each adapter's
                    ' SelectCommand when they prepare the INSERT, so setting them here puts both
                    ' updates inside saveTransaction.
                    da.SelectCommand.Transaction = saveTransaction
                    daDetail.SelectCommand.Transaction = saveTransaction
                    da.Update(dt)
                    daDetail.Update(dtDetail)
                    ' Commit makes the master and its lines permanent together; only after it does
                    ' the function report success.
                    saveTransaction.Commit()
                End Using

            End Using

            blnResult = True

        Catch ex As Exception
            ' The message goes back to DoSyncData, which throws it and ends the run.
            paramError = ex.Message
            blnResult = False
        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Posts one saved credit note. Returns False with the exception message when the procedure
    ''' fails.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcCusCreditNoteM As ValbeRo.EldeNix.DynaMod.Models.AcCusCreditNoteM,
                                   ByRef paramError As String) As Boolean
        Dim blnResult As Boolean = False
        Dim sSQL As String

        Try
            ' This local connection hides the class-level myConnection inside this block.
            Using myConnection As New SqlConnection(myDBConnection.DBConnectionString)
                ' ExecuteNonQuery needs an open connection, unlike Fill, so the connection is
                ' opened explicitly here.
                myConnection.Open()

                ' The stored procedure pfPostCusCreditNoteEInvoice does the posting for one saved
                ' credit note, identified by its ID.
                sSQL = "EXEC pfPostCusCreditNoteEInvoice @AcCusCreditNoteMID"

                Dim mySqlCommand As New SqlCommand(sSQL, myConnection)
                ' The procedure is invoked through an EXEC text statement, so the parameter is
                ' bound by name inside that text.
                mySqlCommand.CommandType = CommandType.Text
                ' 600 seconds is 10 minutes. A longer post fails with a timeout, and that failure
                ' ends the run through the caller's throw.
                mySqlCommand.CommandTimeout = 600   'in second
                ' AddWithValue infers the SQL type from the string value, which is the same ID
                ' that was just saved.
                mySqlCommand.Parameters.AddWithValue("AcCusCreditNoteMID", paramMyAcCusCreditNoteM.AcCusCreditNoteMID)
                ' Runs the posting procedure once for this note; an error raised by it surfaces as
                ' an exception and is caught below.
                mySqlCommand.ExecuteNonQuery()


                myConnection.Close()
            End Using

            blnResult = True
        Catch ex As Exception
            ' The message returns to DoSyncData, which throws it; the saved note stays in the
            ' database.
            paramError = ex.Message
            blnResult = False
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' These are the columns checked up front: every column the import reads, so a file lacking
    ''' one goes to Error instead of throwing and ending the run.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            ' Clearing first matters because this runs at the start of every DoSyncData; without
            ' it the names would pile up across runs and a missing column would be reported once
            ' for every earlier run.
            .Clear()
            ' Twenty-two names in all. Only their presence is checked; column order, extra columns
            ' and cell contents are not.
            .Add("Document Date")
            .Add("Document Number")
            .Add("Customer ID")
            .Add("CompanyName")
            .Add("SEQ")
            .Add("Stock ID")
            .Add("Item Remark 1")
            .Add("Quantity")
            .Add("UOM ID")
            .Add("Unit Price")
            .Add("Discount")
            .Add("Amount")
            .Add("Location ID")
            .Add("Classification")
            .Add("Salesman ID")
            ' The required header is spelled "TERMS", the same spelling the trim list and the
            ' DoAddTerms call use.
            .Add("TERMS")
            .Add("Document Reference")
            .Add("Document Remark")
            .Add("Document Number Orig")
            .Add("Tax")
            .Add("TaxInclusive")
            .Add("TaxAmt")
        End With
    End Sub

    ''' <summary>
    ''' Returns True only when every expected column exists in the first table, and adds each
    ''' missing name to paramColumnsNotFound.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim blnResult As Boolean = False

        Try
            ' Counts missing names only to decide the result; the names themselves go into the
            ' caller's list.
            Dim iColumnNotFound As Integer = 0
            Dim sColumnName As String

            ' Every name is checked even after one is missing, so the caller can report all
            ' missing columns at once.
            For Each sColumnName In FExpectedColumnList
                ' Only the first table is checked. A sheet lacking both Tax and TaxAmt adds both
                ' names and makes the function return False.
                If dsExcelImported.Tables(0).Columns.IndexOf(sColumnName) < 0 Then
                    iColumnNotFound += 1
                    ' Names are added in list order, so the error message lists missing columns in
                    ' the order of FExpectedColumnList.
                    paramColumnsNotFound.Add(sColumnName)
                End If
            Next

            If iColumnNotFound = 0 Then
                blnResult = True
            Else
                blnResult = False
            End If
        Catch ex As Exception
            ' Any exception counts as invalid, including a Nothing dataset or one with no tables.
            ' In that case the file goes to Error with no column listed.
            blnResult = False
        End Try

        Return blnResult
    End Function

End Class
