Imports FlexCel.Report
Imports System.Data.SqlClient
Imports FlexCel.Core
Imports ValbeRo.EldeNix.DynaMod

''' <summary>
''' Imports spreadsheet files of customer invoices from ImportPath, one file at a time. Nothing
''' reaches the database for a file until its locations and customers all exist. Each new Document
''' Number then becomes one invoice, which is saved and then posted.
''' </summary>
Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' The connection built at the start of each run replaces this initial one. It is passed to the
    ''' settings cache, to SmartCompanySystemSetting and to Models.AcCustomer inside DoCalculate,
    ''' and this class never opens it itself. DoSaveToDatabase declares a local of the same name and
    ''' does not use this field.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' DoInit_ExpectedColumnList fills this list and only IsValidExcelColumns reads it. Each entry
    ''' is a header name the workbook's first sheet must carry. Headers are compared after their
    ''' non-breaking spaces are replaced and their ends are trimmed.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' Only DoCalculate sets this to True, when a document's Currency Rate compares equal to zero.
    ''' DoSyncData reads it straight after each DoCalculate call and must test it before the Boolean
    ''' result, because that path also returns False.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' Goes with isHasError. DoSyncData writes it to the task log between two separator lines and
    ''' then resets it to the empty string so the next document starts without a message.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Set to True together with the run and file flags whenever a document is skipped for a zero
    ''' currency rate, and reset to False at the start of each run.
    ''' </summary>
    Private isMoveToError As Boolean = False


    ''' <summary>
    ''' Passes the trigger method straight to the base implementation and does nothing before or
    ''' after it, so the file import itself runs through DoSyncData.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
        Exit Sub
    End Sub

    ''' <summary>
    ''' The task identifier from IntegrationTaskEnum is the only state set when the task is created.
    ''' Every field keeps its declared initial value until DoSyncData resets it for a run.
    ''' </summary>
    Public Sub New()
        AcIntegrationTaskMID = IntegrationTaskEnum.SYLANOR_IMPORT_CUS_INVOICE
    End Sub

    ''' <summary>
    ''' Reads each matching file, checks its columns, locations and customers, adds salesmen and
    ''' terms, then builds, saves and posts one invoice per new Document Number. The run's end
    ''' status is decided after the last file.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' Called before this run's fields are reset and before any file is listed, so values such
        ' as ImportPath, FileFormatFileName and myDBConnection are read only after the base work
        ' returns.
        MyBase.DoSyncData()
        ' These fields carry the zero-currency-rate failure out of DoCalculate. They are cleared
        ' at the start of each run and again after each reported error.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        ' Records the run start as year-month-day with a 24-hour time and milliseconds. The fixed
        ' format letters give the same layout on any machine, although Now is local time.
        Dim tmpStartDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        ' Incremented once for each file as soon as the file is reached, before any check. A file
        ' that later goes to Error or fails a location check is therefore counted as well.
        Dim tmpSuccessCount As Integer = 0
        Dim tmpError As String = String.Empty

        ' Must run before the first file is checked, because IsValidExcelColumns compares each
        ' workbook against the list this call fills.
        DoInit_ExpectedColumnList()

        ' DoCalculate uses this field connection for the customer lookup. DoSaveToDatabase and
        ' DoPostingTransaction open their own connections from the same connection string.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        ' The settings cache is refreshed before the settings object is built. Both happen once
        ' per run, so every file in the run uses the same settings.
        SmartCompanySystemSettingCache.Instance(AcCompanyID, myConnection).DoRefreshData(AcCompanyID, myConnection)
        ' Built after the cache refresh above so it reads current values. It supplies the account
        ' numbers, the cent rounding option, the supplier e-invoice registration details and the
        ' e-invoice effective-date test that DoCalculate copies into every invoice of the run.
        Dim mySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' One e-invoice client serves every document in the run; only its EInvoiceVersion is read
        ' here.
        Dim tmpEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try
            ' A run-wide flag that only ever changes from False to True. Any of these sets it: a
            ' column failure, a document with two dates, a zero currency rate, a failed location
            ' or customer check, or a failed copy to Processed. After the last file it alone
            ' decides between Success and Failed.
            Dim hasMovedToError As Boolean = False
            Dim tmpMgr As New SmartIntegrationManager(myDBConnection.DBConnectionString)
            Dim tmpFileCounter As Integer = 0
            Dim tmpTotalFile As Integer = 0

            ' The import folder. Error and Processed are built under it below, so a filed copy
            ' never leaves this folder tree.
            Dim tmpPath As String = ImportPath
            ' Passed to Directory.GetFiles as the search pattern, so it may contain the * and ?
            ' wildcards. If no file matches, the array is empty, the loop body never runs and the
            ' run ends as Success.
            Dim tmpFileName As String = FileFormatFileName
            ' Both subfolders sit inside the import folder and are created on first use.
            Dim tmpErrorPath As String = IO.Path.Combine(tmpPath, "Error")
            Dim tmpProcessedPath As String = IO.Path.Combine(tmpPath, "Processed")

            ' TopDirectoryOnly keeps the Error and Processed subfolders, which live inside the
            ' import folder, out of the scan, so filed copies are not picked up again.
            Dim tmpSourceFiles As String() = IO.Directory.GetFiles(tmpPath, tmpFileName, IO.SearchOption.TopDirectoryOnly)
            ' Files are processed in ascending name order. Array.Sort on strings uses the current
            ' culture's comparison.
            Array.Sort(tmpSourceFiles)
            ' Also used as the denominator in the per-file progress text, for example "[3/7
            ' files]".
            tmpTotalFile = tmpSourceFiles.Length
            pbarMaster.Properties.Maximum = tmpTotalFile
            ' Reset to 0 before the loop. Each file moves it forward by one before that file's
            ' work starts, so the bar reaches its maximum when the last file begins, not when it
            ' finishes.
            pbarMaster.Position = 0

            For Each tmpFile As String In tmpSourceFiles
                ' Reset per file, so a failed location or customer check in one file does not
                ' block the files after it.
                SyncStatus = SyncStatusEnum.Success
                Dim hasMovedToErrorInFile As Boolean = False

                tmpFileCounter += 1
                ' Moves together with tmpFileCounter. No step below ever decrements it, so after
                ' the loop it equals the number of files reached.
                tmpSuccessCount += 1

                lblProgress.Text = $"Processing file: {tmpFile} [{tmpFileCounter.ToString("n0")}/{tmpTotalFile.ToString("n0")} files]"
                DoAddLog(lblProgress.Text)

                ' Advanced before the workbook is read, so a file that throws and ends the run
                ' still shows as reached on the bar.
                pbarMaster.Position += 1
                ' The task runs on the UI thread. DoEvents lets the label and progress bar
                ' repaint, and any pending UI event may also run at this point.
                System.Windows.Forms.Application.DoEvents()

                ' Holds only this file's missing-column report. A new builder is made for each
                ' file, so one file's report never appears in the next file's log entry.
                Dim tmpError_FileAndSP As New Text.StringBuilder

                ' A new reader for each file, so nothing read from one workbook carries into the
                ' next.
                Dim tmpExcel As New SmartExcelLib
                tmpExcel.DoImportFile(tmpFile, True)
                ' May be Nothing or hold no tables. In either case the header clean-up below is
                ' skipped, and IsValidExcelColumns returns False, which sends the file to Error.
                Dim ds As DataSet = tmpExcel.DatasetForProcessing

                ' The later steps index ds.Tables(0) without this guard. They are reached only
                ' after IsValidExcelColumns has confirmed that the first table exists and has
                ' every expected column.
                If ds IsNot Nothing Then
                    ' Only the first table of the imported workbook is read; any other sheet is
                    ' ignored.
                    If ds.Tables.Count > 0 Then
                        ' The clean-up changes the DataSet's own table in place. The checks,
                        ' expression columns and views built later in this iteration all read this
                        ' same table.
                        Dim tmpDT As DataTable = ds.Tables(0)

                        ' Runs before IsValidExcelColumns, so a header written with stray end
                        ' spaces, such as " Quantity ", or with a non-breaking space between its
                        ' words still counts as present.
                        For Each col As DataColumn In tmpDT.Columns
                            ' Replacing ChrW(160) with a normal space lets a header whose words
                            ' are joined by a non-breaking space match the plain names looked up
                            ' below, such as "Document Number". Trim alone only strips the ends.
                            col.ColumnName = col.ColumnName.Replace(ChrW(160), " ").Trim
                        Next

                        ' These key columns are trimmed in place so the existence checks, the
                        ' grouping by Document Number and the distinct salesman and term lists do
                        ' not treat "C001 " and "C001" as different values.
                        Dim columnsToTrim = {"Document Number", "Customer ID", "CompanyName", "Salesman ID", "TERMS", "Document Reference", "Document Remark",
                                                                    "Stock ID", "Item Remark 1", "UOM ID", "Tax", "Location ID", "Classification"}

                        ' Walks every row and, inside it, every listed column. Numeric columns
                        ' such as Quantity, Unit Price and Amount are not in the list and keep
                        ' their original cell values.
                        For Each row As DataRow In tmpDT.Rows
                            For Each columnName In columnsToTrim
                                ' DBNull cells are left as DBNull rather than turned into empty
                                ' strings. Columns.Contains lets a file lacking one of these
                                ' columns through this step; required columns are checked by
                                ' IsValidExcelColumns below.
                                If tmpDT.Columns.Contains(columnName) AndAlso Not IsDBNull(row(columnName)) Then
                                    ' The trimmed text replaces the cell value, so "C001 " is
                                    ' stored as "C001" for every later reader of this row,
                                    ' including the header grouping and the item lines.
                                    row(columnName) = row(columnName).ToString().Trim()
                                End If
                            Next
                        Next

                    End If
                End If

                ' Passed ByRef and filled by IsValidExcelColumns with each expected name the sheet
                ' lacks, in the order of FExpectedColumnList.
                Dim MissingColumnNames As New List(Of String)
                ' Each missing column name is written on its own line, both to the task log and to
                ' SyncErrorLog.
                If IsValidExcelColumns(ds, MissingColumnNames) = False Then
                    ' The same text goes to two places. tmpError_FileAndSP feeds the task log
                    ' through DoAddLog, while SyncErrorLog collects the text for the whole run
                    ' across files.
                    tmpError_FileAndSP.AppendLine()
                    tmpError_FileAndSP.AppendLine($"Invalid File Format: {tmpFile}{vbCrLf}Columns must exists for:")
                    Me.SyncErrorLog.AppendLine()
                    Me.SyncErrorLog.AppendLine($"Invalid File Format: {tmpFile}{vbCrLf}Columns must exists for:")

                    For Each tmpColumnName As String In MissingColumnNames
                        tmpError_FileAndSP.AppendLine($"{tmpColumnName}")
                        Me.SyncErrorLog.AppendLine($"{tmpColumnName}")
                    Next

                    ' Logged once, after every missing name has been appended, so the whole report
                    ' is one log entry.
                    DoAddLog(tmpError_FileAndSP.ToString)

                    '20250416 - move to error
                    If Not IO.Directory.Exists(tmpErrorPath) Then
                        ' CreateDirectory also creates any missing parent folders. The Exists test
                        ' only avoids the call when the folder is already there.
                        IO.Directory.CreateDirectory(tmpErrorPath)
                    End If

                    Try
                        ' Copy with overwrite, then delete, replaces an older file of the same
                        ' name in Error. If the copy fails the delete is not reached and the
                        ' original stays. If only the delete fails, the file exists in both places
                        ' and the message goes to SyncErrorLog.
                        IO.File.Copy(tmpFile, IO.Path.Combine(tmpErrorPath, IO.Path.GetFileName(tmpFile)), True)
                        IO.File.Delete(tmpFile)
                    Catch ex As Exception
                        ' The failure is recorded, but the file is still counted as handled. The
                        ' run flag below is set and the loop continues with the next file.
                        Me.SyncErrorLog.AppendLine($"Failed to move file to {tmpErrorPath}. {ex.Message}")
                    End Try
                    ' Makes the run end as Failed even if every later file imports normally.
                    hasMovedToError = True
                    ' Skips the location, customer and import steps. SyncStatus stays at the
                    ' Success set for this file, so the per-file Failed test at the end of the
                    ' loop has no effect here.
                    Continue For
                    '--------------------------------
                End If

                '-------------- check location --------------------------
                ds.Tables(0).Columns.Add("LocationTrim", GetType(String), "TRIM([Location ID])")
                ' The TRIM expression column lets the filter drop blank and whitespace-only
                ' Location IDs, so empty cells are not looked up in the database. Rows with no
                ' location therefore pass this check.
                Dim filteredDTLocation As New DataView(ds.Tables(0))
                ' The filter keeps rows with a real Location ID. The view still exposes every
                ' column, so the ToTable call below has to select which column to keep.
                filteredDTLocation.RowFilter = "LocationTrim IS NOT NULL AND LocationTrim <> ''"

                ' Only the Location ID column is kept, and it was already trimmed. Rows with the
                ' same location collapse to one entry, so each location is looked up in the
                ' database only once per file.
                Dim columns() As String = {"Location ID"}
                'Create a New DataTable by selecting unique rows based on the specified columns
                Dim dtUniqueRows As DataTable = filteredDTLocation.ToTable(True, columns)

                '#Region "Validation - Check if Location ID is exists"
                Dim strBuilder_CheckLocationIsExists As New System.Text.StringBuilder

                ' One database lookup per distinct location. The loop does not stop at the first
                ' missing one, so every missing location in the file is reported in one run.
                For Each row As DataRow In dtUniqueRows.Rows

                    Dim tmpLocationID As String = row("Location ID").ToString

                    ' Uses myDBConnection rather than the field connection used for settings and
                    ' customer details.
                    If SmartIntegrationLib.IsLocationExists(tmpLocationID, myDBConnection) = False Then
                        DoAddLog(String.Format("Location ID: {0} not found.", tmpLocationID))
                        strBuilder_CheckLocationIsExists.AppendLine(String.Format("Location ID: {0} not found.", tmpLocationID))
                        ' Each missing location is written three times: to the task log, to a
                        ' local builder and to the run's SyncErrorLog.
                        Me.SyncErrorLog.AppendLine(String.Format("Location ID: {0} not found.", tmpLocationID))

                        ' Failed stops the customer check and the import for this file only. The
                        ' file is neither copied to Processed nor moved to Error and stays in the
                        ' import folder for the next run.
                        SyncStatus = SyncStatusEnum.Failed
                    End If
                Next
                '#End Region

                If SyncStatus <> SyncStatusEnum.Failed Then

                    '-------------- check customer --------------------------
                    ds.Tables(0).Columns.Add("CustomerTrim", GetType(String), "TRIM([Customer ID])")
                    ' A second expression column on the same table. The LocationTrim column added
                    ' above stays in place, but later views pick columns by name, so neither extra
                    ' column reaches an invoice.
                    Dim filteredDTCustomer As New DataView(ds.Tables(0))
                    ' Same blank filter as for locations: rows without a Customer ID are not
                    ' looked up.
                    filteredDTCustomer.RowFilter = "CustomerTrim IS NOT NULL AND CustomerTrim <> ''"

                    ' The Customer ID values were trimmed earlier, so rows that differed only in
                    ' surrounding spaces share one entry here.
                    Dim columns2() As String = {"Customer ID"}
                    'Create a New DataTable by selecting unique rows based on the specified columns
                    Dim dtUniqueRows2 As DataTable = filteredDTCustomer.ToTable(True, columns2)

                    '#Region "Validation - Check if Customer ID is exists"
                    Dim strBuilder_CheckCustIsExists As New System.Text.StringBuilder

                    ' Reached only when every location passed. A file with both a bad location and
                    ' a bad customer therefore reports only its locations in this run, and its
                    ' customers on a later run once the locations exist.
                    For Each row As DataRow In dtUniqueRows2.Rows

                        ' The view has already dropped blank and DBNull values, so ToString
                        ' returns the trimmed ID text.
                        Dim tmpCustID As String = row("Customer ID").ToString

                        ' Every missing customer is logged before the file is stopped, so one run
                        ' reports all of them rather than only the first.
                        If SmartIntegrationLib.IsExists_AcCustomerID(tmpCustID, myDBConnection) = False Then
                            DoAddLog(String.Format("Customer ID: {0} not found.", tmpCustID))
                            strBuilder_CheckCustIsExists.AppendLine(String.Format("Customer ID: {0} not found.", tmpCustID))
                            Me.SyncErrorLog.AppendLine(String.Format("Customer ID: {0} not found.", tmpCustID))

                            ' Set inside the loop without leaving it, so the loop runs to the end
                            ' and lists every missing customer.
                            SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next
                    '#End Region

                End If

                ' Nothing is written to the database for a file that failed a location or customer
                ' check. Salesman and term creation, saving, posting and the move to Processed all
                ' sit inside this block.
                If SyncStatus <> SyncStatusEnum.Failed Then

                    ' Field(Of String) gives Nothing for a blank cell, so these distinct lists can
                    ' include Nothing. Salesmen and terms are added before any invoice is saved so
                    ' the codes the invoices carry already exist.
                    SmartIntegrationLib.DoAddSalesmans((From row As DataRow In ds.Tables(0).Rows
                                                        Select salesmanid = row.Field(Of String)("Salesman ID")).Distinct.ToList, myDBConnection)
                    ' LINQ Distinct compares strings by exact ordinal equality, so "T1" and "t1"
                    ' are passed on as two entries. The rows of every document in the file
                    ' contribute, including documents that already exist and will be skipped
                    ' below.
                    SmartIntegrationLib.DoAddTerms((From row As DataRow In ds.Tables(0).Rows
                                                    Select terms = row.Field(Of String)("TERMS")).Distinct.ToList, myDBConnection)

                    '------------------------------------------
                    '------ GROUP BY Document Number then to validate insert or update
                    '-----------------------------------------

                    Dim filteredDTInvoiceMID As List(Of String) = (From row As DataRow In ds.Tables(0).Rows
                                                                   Select DocumentNumber = row.Field(Of String)("Document Number")).Distinct.ToList
                    ' Counts only documents that reach the progress message, that is, those with a
                    ' non-blank number.
                    Dim iROW As Integer = 0
                    ' Includes a blank or Nothing entry when some rows lack a Document Number. For
                    ' example, 10 distinct numbers plus some blank rows give a total of 11, and
                    ' the progress text stops at 10/11.
                    Dim iTotalROW As Integer = filteredDTInvoiceMID.Count

                    ' Each distinct number is handled once, so all rows that share a number become
                    ' one invoice, wherever they sit in the file.
                    For Each rowInvoiceMID In filteredDTInvoiceMID
                        ' The number as it appears after the trim step, used for the existence
                        ' check, the row filter and the invoice key.
                        Dim DocumentNumber As String = rowInvoiceMID

                        ' Rows without a Document Number, blank or Nothing, are skipped and not
                        ' counted in iROW. VB's string equality treats Nothing as equal to
                        ' String.Empty.
                        If DocumentNumber = String.Empty Or DocumentNumber Is Nothing Then
                            ' Rows without a number were still part of the location and customer
                            ' checks and of the salesman and term lists above. They never become
                            ' invoice lines.
                            Continue For
                        End If

                        iROW += 1
                        ' Shows the position among distinct numbers, so an existing document that
                        ' is skipped still advances the count.
                        lblProgress.Text = $"Processing document: {DocumentNumber} [{iROW.ToString("n0")}/{iTotalROW.ToString("n0")} documents]"
                        DoAddLog(lblProgress.Text)
                        System.Windows.Forms.Application.DoEvents()

                        ' Only Document Numbers not yet in the database are imported. An existing
                        ' document is never updated, even when the file's values differ.
                        If SmartIntegrationLib.IsExists_AcCusInvoiceMID(DocumentNumber, myDBConnection) = False Then

                            ' Written only for numbers not yet in the database. Existing numbers
                            ' get the skip message in the Else branch instead.
                            DoAddLog(String.Format("Creating New Document: {0}", DocumentNumber))
                            System.Windows.Forms.Application.DoEvents()

                            ' A fresh view over the full table, so filters from earlier documents
                            ' or from the location and customer checks do not carry over.
                            Dim tmpView As DataView = New DataView(ds.Tables(0))
                            ' The document number goes in as a SymeTra parameter rather than
                            ' being joined into the filter text. The same filter selects the
                            ' detail lines further down.
                            Dim filterScript As New SymeTra("[Document Number] = @DocumentNumber#s")
                            ' The value is the trimmed document number from the file. The
                            ' parameter is bound by name to the @DocumentNumber placeholder in the
                            ' template above.
                            filterScript.SetParameter("DocumentNumber", DocumentNumber, True)
                            ' Setting RowFilter narrows the view to this document's rows before
                            ' ToTable copies them out.
                            tmpView.RowFilter = filterScript.GenerateScript(False)

                            ' Only header-level columns are copied here. The SEQ, item and tax
                            ' columns stay out of this table.
                            Dim columnsToInclude As String() = {"Document Date", "Document Number", "Customer ID", "CompanyName", "Salesman ID", "TERMS", "Document Reference", "Document Remark", "Location ID", "Currency Rate"}
                            ' The filter always matches at least one row, because the number came
                            ' from this same table, so CopyToDataTable below never receives an
                            ' empty source.
                            Dim tmpDT As DataTable = tmpView.ToTable(False, columnsToInclude)

                            ' Collapses the document's header rows to one row per distinct pair of
                            ' Document Date and Document Number, keeping the first row of each
                            ' pair. Lines of one document normally share a date, so one row is
                            ' left. Customer, salesman, terms and the other header cells are taken
                            ' from that first row, and differing values on later lines are not
                            ' looked at.
                            tmpDT = (From row In tmpDT
                                     Group row By GroupKey = New With {Key .DocumentDate = row.Item("Document Date"),
                                                                       Key .DocumentNumber = row.Item("Document Number")} Into Group _
                                                                                        Select Group.First).CopyToDataTable()

                            ' More than one row here means the same Document Number carries two or
                            ' more different dates in this file. The whole document is skipped
                            ' with nothing saved for it, and the flag below keeps the file in the
                            ' import folder.
                            If tmpDT.Rows.Count > 1 Then
                                ' Separator lines around the message make a skipped document easy
                                ' to find in a long log.
                                DoAddLog("----------------------------------------------------------------------------------------------------")
                                ' Logged when the grouping above left more than one date for the
                                ' number. Rows that share one date, however many there are, never
                                ' reach this message.
                                DoAddLog(String.Format("Record skipped due to Duplicate Document Number within the Excel: {0}", DocumentNumber))
                                DoAddLog("----------------------------------------------------------------------------------------------------" + vbCrLf)
                                System.Windows.Forms.Application.DoEvents()

                                ' The run flag makes the run end as Failed; the file flag keeps
                                ' this file after its copy to Processed.
                                hasMovedToError = True
                                ' With this flag the source file stays in the import folder after
                                ' its copy to Processed, so the next run reads it again.
                                hasMovedToErrorInFile = True
                                ' Moves on to the next Document Number. Documents from this file
                                ' that were already saved stay saved, and the next run skips them
                                ' as existing.
                                Continue For
                            End If

                            ' Runs once: the duplicate check above leaves exactly one header row.
                            For Each r As DataRow In tmpDT.Rows

                                ' ToString turns a DBNull cell into an empty string, so a missing
                                ' header value is logged as blank instead of throwing.
                                Dim DocumentDate As String = r("Document Date").ToString
                                Dim CustomerID As String = r("Customer ID").ToString
                                Dim SalesmanID As String = r("Salesman ID").ToString
                                Dim TermID As String = r("TERMS").ToString
                                Dim DocReference As String = r("Document Reference").ToString
                                Dim DocRemark As String = r("Document Remark").ToString

                                ' These values are only logged. DoCalculate reads the same header
                                ' row again by itself and does not use these locals.
                                DoAddLog(String.Format("Document Date: {0}", DocumentDate))
                                DoAddLog(String.Format("Customer ID : {0}", CustomerID))
                                DoAddLog(String.Format("Salesman ID : {0}", SalesmanID))
                                DoAddLog(String.Format("AcTerm ID : {0}", TermID))
                                DoAddLog(String.Format("Document Reference : {0}", DocReference))
                                DoAddLog(String.Format("Document Remark : {0}", DocRemark))
                                System.Windows.Forms.Application.DoEvents()

                                ' Every row of the document, in file order, becomes one item line.
                                Dim tmpView_CusInvoiceD As DataView = New DataView(ds.Tables(0))
                                ' A second view over the whole table, separate from tmpView, so
                                ' the header grouping above has no effect on which rows become
                                ' lines.
                                tmpView_CusInvoiceD.RowFilter = filterScript.GenerateScript(False)

                                ' ToTable(False) keeps every matching row, duplicates included, so
                                ' two identical item rows give two invoice lines.
                                Dim tmpDT_CusInvoiceD As DataTable = tmpView_CusInvoiceD.ToTable(False, New String() {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price",
                                                                                                  "Discount", "Tax", "TaxInclusive", "TaxAmt", "Amount", "Classification"})

                                '---- preview item list from excel-------------
                                Dim tmpItemNo As Integer = 0
                                ' This loop only logs. The same cells are parsed again in
                                ' DoCalculate, but a cell that fails to convert here already
                                ' throws to the outer Catch and ends the run.
                                For Each rowCusInvoiceD As DataRow In tmpDT_CusInvoiceD.Rows
                                    ' Numbers the logged items from 1 in the same row order that
                                    ' DoCalculate later uses for ItemNo, so the log entries and
                                    ' the saved lines line up.
                                    tmpItemNo += 1

                                    ' A Stock ID of "00" is kept as an empty stock ID. DoCalculate
                                    ' applies the same rule.
                                    Dim tmpStockID As String = If(rowCusInvoiceD("Stock ID").ToString() = "00", String.Empty, rowCusInvoiceD("Stock ID").ToString())
                                    ' The UOM text is logged in full here. DoCalculate shortens it
                                    ' only for the e-invoice measurement.
                                    Dim tmpUOMID As String = rowCusInvoiceD("UOM ID").ToString
                                    Dim tmpItemRemark1 As String = rowCusInvoiceD("Item Remark 1").ToString
                                    ' These zero defaults stand for blank cells, so an item with
                                    ' no Quantity is logged as 0.
                                    Dim tmpQtyInDec As Decimal = 0
                                    Dim tmpUnitPriceInDec As Decimal = 0

                                    Dim tmpDiscountInDec As Decimal = 0

                                    Dim tmpTaxID As String = rowCusInvoiceD("Tax").ToString
                                    Dim tmpTaxAmtInDec As Decimal = 0

                                    Dim tmpAmountInDec As Decimal = 0

                                    Dim tmpClass As String = rowCusInvoiceD("Classification").ToString

                                    ' Declared without an initial value, so a blank TaxInclusive
                                    ' cell leaves it at the Integer default of 0.
                                    Dim tmpTaxInclGST As Integer
                                    If Not String.IsNullOrEmpty(rowCusInvoiceD("TaxInclusive").ToString) Then
                                        ' Convert.ToInt32 on a Double rounds halves to the even
                                        ' integer, so 0.5 becomes 0 and 1.5 becomes 2. Text that
                                        ' is not a whole number throws and ends the run through
                                        ' the outer Catch.
                                        tmpTaxInclGST = Convert.ToInt32(rowCusInvoiceD("TaxInclusive"))
                                    End If

                                    If Not String.IsNullOrEmpty(rowCusInvoiceD("TaxAmt").ToString) Then
                                        ' Convert.ToDecimal on a text cell uses the current
                                        ' culture's separators, so "6.00" parses as six only where
                                        ' the period is the decimal separator.
                                        tmpTaxAmtInDec = Convert.ToDecimal(rowCusInvoiceD("TaxAmt"))
                                    End If

                                    ' The blank test uses the text form, so a DBNull cell, whose
                                    ' ToString is empty, is skipped instead of being passed to
                                    ' Convert.
                                    If Not String.IsNullOrEmpty(rowCusInvoiceD("Quantity").ToString) Then
                                        tmpQtyInDec = Convert.ToDecimal(rowCusInvoiceD("Quantity"))
                                    End If

                                    If Not String.IsNullOrEmpty(rowCusInvoiceD("Unit Price").ToString) Then
                                        tmpUnitPriceInDec = Convert.ToDecimal(rowCusInvoiceD("Unit Price"))
                                    End If

                                    If Not String.IsNullOrEmpty(rowCusInvoiceD("Discount").ToString) Then
                                        tmpDiscountInDec = Convert.ToDecimal(rowCusInvoiceD("Discount"))
                                    End If

                                    If Not String.IsNullOrEmpty(rowCusInvoiceD("Amount").ToString) Then
                                        tmpAmountInDec = Convert.ToDecimal(rowCusInvoiceD("Amount"))
                                    End If

                                    DoAddLog(String.Format("   Item No: {0}", tmpItemNo.ToString()))
                                    DoAddLog(String.Format("   Stock ID: {0}", tmpStockID))
                                    DoAddLog(String.Format("   UOM ID: {0}", tmpUOMID))
                                    DoAddLog(String.Format("   Item Remark 1 : {0}", tmpItemRemark1))
                                    ' N0 shows no decimals, so a quantity of 2.4 is logged as 2.
                                    ' The value later saved is not affected.
                                    DoAddLog(String.Format("   Quantity : {0}", tmpQtyInDec.ToString("N0")))
                                    ' N2 always shows two decimals and group separators, so 1234.5
                                    ' is logged as 1,234.50 under an English culture.
                                    DoAddLog(String.Format("   Unit Price : {0}", tmpUnitPriceInDec.ToString("N2")))
                                    DoAddLog(String.Format("   Discount : {0}", tmpDiscountInDec.ToString("N2")))
                                    DoAddLog(String.Format("   Tax : {0}", tmpTaxID))
                                    DoAddLog(String.Format("   TaxAmt : {0}", tmpTaxAmtInDec.ToString("N2")))
                                    DoAddLog(String.Format("   Amount : {0}", tmpAmountInDec.ToString("N2")))
                                    DoAddLog(String.Format("   Classification : {0}", tmpClass))
                                    System.Windows.Forms.Application.DoEvents()
                                Next

                                '-------generate data for posting--------------------
                                Dim tmpCusInvoiceM As New Models.AcCusInvoiceM
                                ' DoCalculate fills these through ByRef. If it leaves early, they
                                ' keep the empty objects created here, and the isHasError test
                                ' below stops them from reaching the save.
                                Dim tmpCusInvoiceDL As New List(Of Models.AcCusInvoiceD)
                                Dim tmpCalculateSuccess As Boolean = False
                                Dim tmpCalculateErrMsg As String = String.Empty

                                ' mySetting and tmpEInvoiceApiClient are the run-wide objects
                                ' built before the file loop. tmpDT holds the one header row and
                                ' tmpDT_CusInvoiceD holds every detail row of this document.
                                tmpCalculateSuccess = DoCalculate(tmpDT, tmpDT_CusInvoiceD, tmpCusInvoiceM, tmpCusInvoiceDL, mySetting, tmpEInvoiceApiClient, tmpCalculateErrMsg)

                                ' isHasError is tested before the return value because DoCalculate
                                ' leaves by Exit Function on a zero currency rate, which also
                                ' makes it return False. Testing the flag first turns that case
                                ' into a logged skip of this document instead of the exception
                                ' below. Both flags are cleared so the next document starts clean.
                                If isHasError = True Then
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    DoAddLog(ErrorMsg)
                                    DoAddLog("----------------------------------------------------------------------------------------------------" + vbCrLf)

                                    isHasError = False
                                    ErrorMsg = ""
                                    ' All three flags are set, so the run ends as Failed and this
                                    ' source file is kept in the import folder after its copy to
                                    ' Processed.
                                    isMoveToError = True
                                    hasMovedToError = True
                                    hasMovedToErrorInFile = True
                                    ' Leaves the single-row header loop, so nothing is saved or
                                    ' posted for this document; the outer loop goes on with the
                                    ' next Document Number.
                                    Exit For

                                ElseIf tmpCalculateSuccess = False Then
                                    ' An exception thrown here, at the save or at the post leaves
                                    ' the file loop for the outer Catch. The run stops, later
                                    ' files are not read, and the current file stays in the import
                                    ' folder.
                                    Throw New Exception(tmpCalculateErrMsg)
                                End If

                                ' Replaces the per-document count in the label until the next
                                ' document starts.
                                lblProgress.Text = $"Saving document: {DocumentNumber}..."
                                DoAddLog(lblProgress.Text)
                                System.Windows.Forms.Application.DoEvents()

                                Dim tmpSaveSuccess As Boolean = False
                                Dim tmpSaveErrMsg As String = String.Empty

                                ' The save commits before posting starts; they use separate
                                ' connections and share no transaction. If posting fails, the
                                ' saved invoice stays, and a later run finds it through
                                ' IsExists_AcCusInvoiceMID and treats it as existing.
                                tmpSaveSuccess = DoSaveToDatabase(tmpCusInvoiceM, tmpCusInvoiceDL, tmpSaveErrMsg, tmpDT)

                                ' Documents of this file that were saved and posted earlier in the
                                ' loop stay in the database. A later run skips them as existing
                                ' and imports only the numbers still missing.
                                If tmpSaveSuccess = False Then
                                    Throw New Exception(tmpSaveErrMsg)
                                End If

                                lblProgress.Text = $"Posting document: {DocumentNumber}..."
                                DoAddLog(lblProgress.Text)
                                System.Windows.Forms.Application.DoEvents()

                                Dim tmpPostSuccess As Boolean = False
                                Dim tmpPostErrMsg As String = String.Empty

                                ' Only the document number from the built header is passed on. The
                                ' lines reach the posting step through the rows just saved, not
                                ' through this call.
                                tmpPostSuccess = DoPostingTransaction(tmpCusInvoiceM, tmpPostErrMsg)

                                If tmpPostSuccess = False Then
                                    Throw New Exception(tmpPostErrMsg)
                                End If

                            Next

                        Else
                            ' Logged for every number already present, so running the same file a
                            ' second time reports each of its documents here.
                            DoAddLog(String.Format("Record skipped due to Document already exists: {0}", DocumentNumber))
                            System.Windows.Forms.Application.DoEvents()
                        End If

                    Next

                    ' Reached for every file that passed its location and customer checks, whether
                    ' or not any of its documents were new.
                    If Not IO.Directory.Exists(tmpProcessedPath) Then
                        IO.Directory.CreateDirectory(tmpProcessedPath)
                    End If

                    Try
                        ' Copy with overwrite, then delete, replaces a file of the same name
                        ' already in Processed; File.Move in .NET Framework has no overwrite
                        ' option. The copy is made even when the original is kept, so a kept file
                        ' then sits in both folders.
                        IO.File.Copy(tmpFile, IO.Path.Combine(tmpProcessedPath, IO.Path.GetFileName(tmpFile)), True)
                        '20250624 - dont delete if has error
                        If hasMovedToErrorInFile = False Then
                            ' The delete happens only when every document was imported or already
                            ' existed. A skipped document keeps the file here, so the next run
                            ' reads it again and imports only what is still missing.
                            IO.File.Delete(tmpFile)
                        End If
                        '--------------------------------------
                    Catch ex As Exception
                        DoAddLog(ex.Message)
                        Me.SyncErrorLog.AppendLine($"Failed to move file to {tmpProcessedPath}. {ex.Message}")
                        ' A failed copy or delete marks this file as Failed, and the test below
                        ' turns that into a Failed run.
                        SyncStatus = SyncStatusEnum.Failed
                        System.Windows.Forms.Application.DoEvents()
                    End Try

                End If

                ' Covers the failures that set only SyncStatus and not the run flag: a missing
                ' location, a missing customer and a failed copy to Processed.
                If SyncStatus = SyncStatusEnum.Failed Then hasMovedToError = True
            Next

            ' The end status depends on whether a duplicate Document Number or a zero currency rate
            ' was seen anywhere in the run, or a file failed its column, location or customer check.
            If hasMovedToError = False Then
                lblProgress.Text = $"Process completed."
                System.Windows.Forms.Application.DoEvents()

                ' Overwrites the last file's status. With no files at all, this line still runs
                ' and the run reports Success.
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = $"Process completed with errors."
                ' Set even when the last file succeeded, because the run flag keeps failures from
                ' any earlier file.
                SyncStatus = SyncStatusEnum.Failed

                System.Windows.Forms.Application.DoEvents()
            End If

        Catch ex As Exception
            ' An exception from any file stops the whole run: remaining files are not read and the
            ' message goes to SyncErrorLog.
            lblProgress.Text = $"Process completed with errors."
            ' Documents saved and posted before the exception stay in the database. Each document
            ' has its own save transaction, so none spans more than one document.
            SyncStatus = SyncStatusEnum.Failed

            ' Only the exception message is kept here. The file being processed at the time
            ' appears in the task log through its earlier "Processing file" entry.
            Me.SyncErrorLog.AppendLine(ex.Message)
            System.Windows.Forms.Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Builds one AcCusInvoiceM and its AcCusInvoiceD lines from the header row and detail rows of
    ''' one document. An exception makes it return False with the message in paramError. A zero
    ''' currency rate sets isHasError and ErrorMsg and exits with the ByRef outputs left as passed
    ''' in. The outputs are assigned only after the whole document is built.
    ''' </summary>
    Private Function DoCalculate(ByVal paramCusInvoiceM As DataTable,
                                ByVal paramCusInvoiceD As DataTable,
                                ByRef paramAcCusInvoiceM As Models.AcCusInvoiceM,
                                ByRef paramAcCusInvoiceD As List(Of Models.AcCusInvoiceD),
                                ByVal paramCompanySetting As SmartCompanySystemSetting,
                               ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                                ByRef paramError As String
                                ) As Boolean
        ' Stays False unless the loop over the header rows finishes without an exception.
        Dim tmpSuccess As Boolean = False

        Try
            ' Every create and edit stamp uses this name and one time taken once, so the header
            ' and all lines share the same CreateDate.
            Dim tmpProcName As String = "SMART"
            ' Now is read once here. The e-invoice time further down reads the clock again, so it
            ' can be slightly later than CreateDate.
            Dim tmpDate As Date = Now

            ' Day first, one or two digits for day and month, four-digit year. "5/3/2025" parses
            ' as 5 March 2025. A two-digit year or a time part fails the parse, and DoCalculate
            ' returns False.
            Dim dateFormats() As String = {"d/M/yyyy", "d/MM/yyyy", "dd/M/yyyy", "dd/MM/yyyy"}

            ' The caller passes the single row left by its grouping. An empty table would skip the
            ' loop and still return True, with the ByRef outputs unchanged.
            For Each rowInvoiceM As DataRow In paramCusInvoiceM.Rows

                '----------------------------------------PHASE 1: GET THE DATA READY---------------------------------------------------------------
                Dim strCompanyID As String = AcCompanyID
                ' This one value becomes the header key, the e-invoice document number and every
                ' line's parent key.
                Dim strDocumentNumber As String = rowInvoiceM("Document Number").ToString
                ' The invariant culture fixes the date separator as "/" whatever the machine's
                ' regional settings.
                Dim dtDocDate As Date = DateTime.ParseExact(rowInvoiceM("Document Date").ToString().Trim(), dateFormats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AllowWhiteSpaces)
                ' Taken from the first row of the document. DoSyncData has already confirmed that
                ' every non-blank Location ID in the file exists.
                Dim strLocationID As String = rowInvoiceM("Location ID").ToString
                ' The customer check in DoSyncData has already confirmed this ID before any
                ' document of the file is built. It is also the key used to load the customer
                ' record below.
                Dim strCustomerID As String = rowInvoiceM("Customer ID").ToString
                Dim strSalesmanID As String = rowInvoiceM("Salesman ID").ToString
                ' DataRow column lookup ignores case when names are unique, so "Terms" finds the
                ' "TERMS" column.
                Dim strTermID As String = rowInvoiceM("Terms").ToString
                Dim strRefDocumentNo As String = rowInvoiceM("Document Reference").ToString
                Dim strDocumentRemark As String = rowInvoiceM("Document Remark").ToString
                ' Kept as text here so it can be compared with zero before it is converted.
                Dim strCurrencyRate As String = rowInvoiceM("Currency Rate").ToString

                ' The text is compared as a number, so "0" and "0.00" are both rejected. This is
                ' the soft failure path: the caller logs ErrorMsg and skips the document instead
                ' of stopping the run.
                If strCurrencyRate = 0 Then
                    isHasError = True
                    ErrorMsg = "Currency Rate cannot be 0. Import failed."
                    Exit Function
                End If

                ' Convert.ToDecimal on a string uses the current culture's decimal separator.
                Dim dblCurrencyRate As Decimal = Convert.ToDecimal(strCurrencyRate)

                '-------------------------------------------------------Main------------------------------------------------------------------------
                Dim tmpCusInvoiceM As New Models.AcCusInvoiceM
                ' Built in full before it is handed back, so a failure partway through leaves the
                ' caller's list as it was passed in.
                Dim tmpCusInvoiceDL As New List(Of Models.AcCusInvoiceD)
                ' A local copy of the same reference. The assignments below read
                ' paramCompanySetting directly.
                Dim tmpCompanySetting As SmartCompanySystemSetting = paramCompanySetting
                Dim tmpEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                'get customer detail from psiDebtor table in SQL
                Dim tmpPSIDebtorInfo As New Models.AcCustomer(strCustomerID, myConnection)

                ' The document number becomes the header key unchanged, so it must fit the
                ' AcCusInvoiceMID column when DoSaveToDatabase inserts it.
                tmpCusInvoiceM.AcCusInvoiceMID = strDocumentNumber
                tmpCusInvoiceM.AcCustomerID = strCustomerID
                tmpCusInvoiceM.AcLocationID = strLocationID
                ' Only a date comes from the file. The formats contain no time part, so the time
                ' is midnight.
                tmpCusInvoiceM.DocumentDate = dtDocDate
                ' A blank TERMS cell gives an empty string here, which DoSaveToDatabase saves as
                ' "CASH".
                tmpCusInvoiceM.AcTermID = strTermID
                ' A blank Salesman ID gives an empty string here, which DoSaveToDatabase saves as
                ' "NA" on the header and on every line.
                tmpCusInvoiceM.AcSalesmanID = strSalesmanID
                ' These totals start at zero and are filled from the lines after the item loop.
                tmpCusInvoiceM.DocumentItemGrossTotal = 0
                tmpCusInvoiceM.DocumentItemDiscountTotal = 0
                tmpCusInvoiceM.DocumentItemTotalPrice = 0
                tmpCusInvoiceM.DocumentDiscountType = String.Empty
                tmpCusInvoiceM.DocumentDiscountAmount = 0
                tmpCusInvoiceM.DocumentNetAmount = 0
                tmpCusInvoiceM.DocumentCentBalance = 0
                tmpCusInvoiceM.DocumentFinalAmount = 0
                ' The currency comes from the customer's record, not from the file. Only the rate
                ' comes from the file.
                tmpCusInvoiceM.AcCurrencyID = tmpPSIDebtorInfo.AcCurrencyID
                tmpCusInvoiceM.CurrencyRate = dblCurrencyRate
                tmpCusInvoiceM.DocumentLocalItemTotalPrice = 0
                tmpCusInvoiceM.DocumentLocalDiscountAmount = 0
                tmpCusInvoiceM.DocumentLocalNetAmount = 0
                tmpCusInvoiceM.DocumentLocalCentBalance = 0
                tmpCusInvoiceM.DocumentLocalFinalAmount = 0
                tmpCusInvoiceM.RefDocumentNo = strRefDocumentNo
                tmpCusInvoiceM.DocumentRemark = strDocumentRemark
                tmpCusInvoiceM.ExtraRemark1 = String.Empty
                tmpCusInvoiceM.ExtraRemark2 = String.Empty
                tmpCusInvoiceM.ExtraRemark3 = String.Empty
                tmpCusInvoiceM.ExtraRemark4 = String.Empty
                tmpCusInvoiceM.DocumentNote = String.Empty
                ' Every imported document is saved as not cancelled.
                tmpCusInvoiceM.IsCancel = "N"
                tmpCusInvoiceM.DocumentYourReference = String.Empty
                tmpCusInvoiceM.ShipToRemark = String.Empty
                tmpCusInvoiceM.ShipToShipVia = String.Empty
                ' The ship-to address, phones, fax, contacts and attention are copied from the
                ' customer record. The file has no columns for them.
                tmpCusInvoiceM.ShipToAddress1 = tmpPSIDebtorInfo.ShipToAddress1
                tmpCusInvoiceM.ShipToAddress2 = tmpPSIDebtorInfo.ShipToAddress2
                tmpCusInvoiceM.ShipToAddress3 = tmpPSIDebtorInfo.ShipToAddress3
                tmpCusInvoiceM.ShipToAddress4 = tmpPSIDebtorInfo.ShipToAddress4
                tmpCusInvoiceM.ShipToPhone1 = tmpPSIDebtorInfo.ShipToPhone1
                tmpCusInvoiceM.ShipToPhone2 = tmpPSIDebtorInfo.ShipToPhone2
                tmpCusInvoiceM.ShipToFax = tmpPSIDebtorInfo.ShipToFax
                tmpCusInvoiceM.ShipToContact1 = tmpPSIDebtorInfo.ShipToContact1
                tmpCusInvoiceM.ShipToContact2 = tmpPSIDebtorInfo.ShipToContact2
                tmpCusInvoiceM.ShipToAttention = tmpPSIDebtorInfo.ShipToAttention
                ' "SMART" is recorded as both creator and last editor, and the header and its
                ' lines share the same time.
                tmpCusInvoiceM.CreateBy = tmpProcName
                tmpCusInvoiceM.CreateDate = tmpDate
                tmpCusInvoiceM.EditBy = tmpProcName
                tmpCusInvoiceM.EditDate = tmpDate
                ' A new header starts with Stamp 0, and each line below does too.
                tmpCusInvoiceM.Stamp = 0
                tmpCusInvoiceM.AcCountryID = String.Empty
                ' The task's company ID is used for the header and, through strCompanyID, for
                ' every line.
                tmpCusInvoiceM.AcCompanyID = strCompanyID
                ' GST is switched off on the header, while the line tax amounts still come from
                ' the file's TaxAmt column.
                tmpCusInvoiceM.IsEnableGST = "N"
                tmpCusInvoiceM.DocumentItemGrossTotalWithGST = 0
                tmpCusInvoiceM.DocumentItemGrossTotalWithoutGST = 0
                tmpCusInvoiceM.DocumentItemDiscountAmountWithGST = 0
                tmpCusInvoiceM.DocumentItemDiscountAmountWithoutGST = 0
                tmpCusInvoiceM.DocumentItemTotalPriceWithGST = 0
                tmpCusInvoiceM.DocumentItemTotalPriceWithoutGST = 0
                tmpCusInvoiceM.DocumentItemGSTAmount = 0
                tmpCusInvoiceM.DocumentItemLocalGSTAmount = 0
                tmpCusInvoiceM.DocumentLocalItemGrossTotal = 0
                tmpCusInvoiceM.DocumentLocalItemGrossTotalWithGST = 0
                tmpCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST = 0
                tmpCusInvoiceM.DocumentLocalItemDiscountTotalWithGST = 0
                tmpCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = 0
                ' The ledger accounts, department and job all come from the company settings, so
                ' every invoice in a run carries the same accounts.
                tmpCusInvoiceM.AccountNoTrade = paramCompanySetting.AccountNoTradeDebtorControl
                tmpCusInvoiceM.AcAccountDepartmentID = paramCompanySetting.AcAccountDepartmentID
                tmpCusInvoiceM.AcAccountJobID = paramCompanySetting.AcAccountJobID
                tmpCusInvoiceM.AccountNoDiscount = paramCompanySetting.AccountNoSalesDiscount
                tmpCusInvoiceM.AccountNoTax = paramCompanySetting.AccountNoSalesTax
                ' Each imported document is marked as not a deposit and carries no sales order
                ' link.
                tmpCusInvoiceM.IsDepositTransaction = "N"
                tmpCusInvoiceM.AcCusSalesOrderMID = String.Empty
                ' Enabled and Enforced mark the document for cent rounding. Disabled, Enabled_N
                ' and any other value do not. No rounding amount is worked out here:
                ' DocumentCentBalance stays 0 either way.
                Select Case paramCompanySetting.CentRoundOptionCusInvoice
                    Case SmartCompanySystemSetting.SystemCentRoundingOptions.Disabled
                        tmpCusInvoiceM.IsRoundCent = "N"
                    Case SmartCompanySystemSetting.SystemCentRoundingOptions.Enabled
                        tmpCusInvoiceM.IsRoundCent = "Y"
                    Case SmartCompanySystemSetting.SystemCentRoundingOptions.Enabled_N
                        tmpCusInvoiceM.IsRoundCent = "N"
                    Case SmartCompanySystemSetting.SystemCentRoundingOptions.Enforced
                        tmpCusInvoiceM.IsRoundCent = "Y"
                    Case Else
                        tmpCusInvoiceM.IsRoundCent = "N"
                End Select
                tmpCusInvoiceM.ExportDeclarationNumber = String.Empty
                tmpCusInvoiceM.SubCompanyIsImport = "N"
                tmpCusInvoiceM.SubCompanyActionBy = String.Empty
                ' Nothing on this nullable date is saved as DBNull, because DoSaveToDatabase tests
                ' HasValue before it writes the column.
                tmpCusInvoiceM.SubCompanyActionDate = Nothing
                tmpCusInvoiceM.IsEnableSVT = "N"
                tmpCusInvoiceM.IsEnableSLT = "N"
                tmpCusInvoiceM.SSTExemptionCertNumber = String.Empty
                tmpCusInvoiceM.AcShippingMethodID = String.Empty
                ' The e-invoice flag depends on the document date from the file, not on the import
                ' date.
                If paramCompanySetting.IsEInvoiceMYSEffective(dtDocDate) = True Then
                    tmpCusInvoiceM.IsEnableEInvoiceMYS = "Y"
                Else
                    tmpCusInvoiceM.IsEnableEInvoiceMYS = "N"
                End If
                ' Documents are saved ready for submission. The submission, validation and cancel
                ' fields below all start empty or unset.
                tmpCusInvoiceM.AcEInvoiceDocumentFlowID = "Ready to Submit"
                ' Only the flow ID is set. The status and overall status start empty.
                tmpCusInvoiceM.AcEInvoiceDocumentStatusID = String.Empty
                tmpCusInvoiceM.AcEInvoiceDocumentOverallStatusID = String.Empty
                tmpCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                tmpCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                tmpCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                tmpCusInvoiceM.EInvoiceEligibleSubmitDateFrom = Nothing
                tmpCusInvoiceM.EInvoiceEligibleSubmitDateTo = Nothing
                tmpCusInvoiceM.EInvoiceEligibleScheduledSubmitDate = Nothing
                tmpCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                tmpCusInvoiceM.EInvoiceEligibleRequestRejectDateTo = Nothing
                tmpCusInvoiceM.EInvoiceEligibleCancelDateFrom = Nothing
                tmpCusInvoiceM.EInvoiceEligibleCancelDateTo = Nothing
                ' Marked as not consolidated, so the consolidated document number stays Nothing.
                tmpCusInvoiceM.IsConsolidatedEInvoice = "N"
                tmpCusInvoiceM.EInvoiceDocumentNumber_Consolidated = Nothing
                ' Supplier fields come from the company settings. The matching buyer fields come
                ' from the customer record loaded above.
                tmpCusInvoiceM.EInvoiceRegName_Supplier = paramCompanySetting.EInvoiceRegName
                tmpCusInvoiceM.EInvoiceRegName_Buyer = tmpPSIDebtorInfo.EInvoiceRegName
                tmpCusInvoiceM.EInvoiceRegTIN_Supplier = paramCompanySetting.EInvoiceRegTIN
                tmpCusInvoiceM.EInvoiceRegNumber_Supplier = paramCompanySetting.EInvoiceRegNumber
                tmpCusInvoiceM.EInvoiceSupplierIsMalaysian = paramCompanySetting.EInvoiceIsMalaysian
                tmpCusInvoiceM.EInvoiceSupplierRegType = paramCompanySetting.EInvoiceRegType
                tmpCusInvoiceM.EInvoiceSupplierRegNumber_NRIC = paramCompanySetting.EInvoiceRegNumber_NRIC
                tmpCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT = paramCompanySetting.EInvoiceRegNumber_PASSPORT
                tmpCusInvoiceM.EInvoiceSupplierRegNumber_BRN = paramCompanySetting.EInvoiceRegNumber_BRN
                tmpCusInvoiceM.EInvoiceSupplierRegNumber_ARMY = paramCompanySetting.EInvoiceRegNumber_ARMY
                ' An empty SST number is stored as "NA". The supplier tourism tax number and the
                ' buyer SST number below follow the same rule.
                If Not String.IsNullOrEmpty(paramCompanySetting.EInvoiceRegSSTNumber) Then
                    tmpCusInvoiceM.EInvoiceRegSSTNumber_Supplier = paramCompanySetting.EInvoiceRegSSTNumber
                Else
                    tmpCusInvoiceM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If
                If Not String.IsNullOrEmpty(paramCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                    tmpCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = paramCompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    tmpCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If
                tmpCusInvoiceM.EInvoiceRegEmail_Supplier = paramCompanySetting.EInvoiceRegEmail
                tmpCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier = paramCompanySetting.AcEInvoiceSupplierMSICID
                tmpCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier = paramCompanySetting.EInvoiceRegBusinessActivityDescription
                ' The buyer's tax ID, registration numbers, nationality flag and email come from
                ' the customer record, not from the file.
                tmpCusInvoiceM.EInvoiceRegTIN_Buyer = tmpPSIDebtorInfo.EInvoiceRegTIN
                tmpCusInvoiceM.EInvoiceRegNumber_Buyer = tmpPSIDebtorInfo.EInvoiceRegNumber
                tmpCusInvoiceM.EInvoiceBuyerIsMalaysian = tmpPSIDebtorInfo.EInvoiceIsMalaysian
                tmpCusInvoiceM.EInvoiceBuyerRegType = tmpPSIDebtorInfo.EInvoiceRegType
                tmpCusInvoiceM.EInvoiceBuyerRegNumber_NRIC = tmpPSIDebtorInfo.EInvoiceRegNumber_NRIC
                tmpCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT = tmpPSIDebtorInfo.EInvoiceRegNumber_PASSPORT
                tmpCusInvoiceM.EInvoiceBuyerRegNumber_BRN = tmpPSIDebtorInfo.EInvoiceRegNumber_BRN
                tmpCusInvoiceM.EInvoiceBuyerRegNumber_ARMY = tmpPSIDebtorInfo.EInvoiceRegNumber_ARMY
                If Not String.IsNullOrEmpty(tmpPSIDebtorInfo.EInvoiceRegSSTNumber) Then
                    tmpCusInvoiceM.EInvoiceRegSSTNumber_Buyer = tmpPSIDebtorInfo.EInvoiceRegSSTNumber
                Else
                    tmpCusInvoiceM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If
                tmpCusInvoiceM.EInvoiceRegEmail_Buyer = tmpPSIDebtorInfo.EInvoiceRegEmail
                ' The supplier address lines, postal zone, city, state and country come from the
                ' company settings. The buyer's come from the customer record.
                tmpCusInvoiceM.EInvoiceAddressLine0_Supplier = paramCompanySetting.EInvoiceAddressLine0
                tmpCusInvoiceM.EInvoiceAddressLine1_Supplier = paramCompanySetting.EInvoiceAddressLine1
                tmpCusInvoiceM.EInvoiceAddressLine2_Supplier = paramCompanySetting.EInvoiceAddressLine2
                tmpCusInvoiceM.EInvoiceAddressPostalZone_Supplier = paramCompanySetting.EInvoiceAddressPostalZone
                tmpCusInvoiceM.EInvoiceAddressCityName_Supplier = paramCompanySetting.EInvoiceAddressCityName
                tmpCusInvoiceM.AcEInvoiceAddressStateID_Supplier = paramCompanySetting.AcEInvoiceAddressStateID
                tmpCusInvoiceM.AcEInvoiceAddressCountryID_Supplier = paramCompanySetting.AcEInvoiceAddressCountryID
                tmpCusInvoiceM.EInvoiceAddressLine0_Buyer = tmpPSIDebtorInfo.EInvoiceAddressLine0
                tmpCusInvoiceM.EInvoiceAddressLine1_Buyer = tmpPSIDebtorInfo.EInvoiceAddressLine1
                tmpCusInvoiceM.EInvoiceAddressLine2_Buyer = tmpPSIDebtorInfo.EInvoiceAddressLine2
                tmpCusInvoiceM.EInvoiceAddressPostalZone_Buyer = tmpPSIDebtorInfo.EInvoiceAddressPostalZone
                tmpCusInvoiceM.EInvoiceAddressCityName_Buyer = tmpPSIDebtorInfo.EInvoiceAddressCityName
                tmpCusInvoiceM.AcEInvoiceAddressStateID_Buyer = tmpPSIDebtorInfo.AcEInvoiceAddressStateID
                tmpCusInvoiceM.AcEInvoiceAddressCountryID_Buyer = tmpPSIDebtorInfo.AcEInvoiceAddressCountryID
                tmpCusInvoiceM.EInvoiceRegContactNumber_Supplier = paramCompanySetting.EInvoiceRegContactNumber
                tmpCusInvoiceM.EInvoiceRegContactNumber_Buyer = tmpPSIDebtorInfo.EInvoiceRegContactNumber
                ' Read from the run-wide e-invoice client, so every document in a run carries the
                ' same version.
                tmpCusInvoiceM.EInvoiceVersion = paramEInvoiceApiClient.EInvoiceVersion
                ' A fixed document type code. No other value is set anywhere in this class.
                tmpCusInvoiceM.AcEInvoiceDocumentTypeID = "01"
                ' The e-invoice number is the same as the document number.
                tmpCusInvoiceM.EInvoiceDocumentNumber = tmpCusInvoiceM.AcCusInvoiceMID
                tmpCusInvoiceM.EInvoiceValidationUUID_Original = String.Empty
                tmpCusInvoiceM.EInvoiceCancelReason = String.Empty
                ' The e-invoice issue date is the import day with the time taken from the clock,
                ' not the Document Date from the file.
                tmpCusInvoiceM.EInvoiceDate = Date.Now.Date
                ' Combines today's date with the current hour, minute and second and leaves the
                ' milliseconds at zero. A clock reading of 14:05:09.870 is stored as 14:05:09.
                tmpCusInvoiceM.EInvoiceDateTime = New Date(tmpCusInvoiceM.EInvoiceDate.Value.Year, tmpCusInvoiceM.EInvoiceDate.Value.Month, tmpCusInvoiceM.EInvoiceDate.Value.Day, Now.Hour, Now.Minute, Now.Second)
                tmpCusInvoiceM.EInvoiceIssuerDigitalSignature = String.Empty
                tmpCusInvoiceM.AcEInvoiceCurrencyID = tmpPSIDebtorInfo.AcCurrencyID
                ' The e-invoice rate equals the document rate from the file, as does every line's
                ' ItemCurrencyRate below.
                tmpCusInvoiceM.EInvoiceCurrencyRate = dblCurrencyRate
                tmpCusInvoiceM.AcEInvoiceBillingFrequencyID = String.Empty
                tmpCusInvoiceM.EInvoiceBillingPeriodStartDate = Nothing
                tmpCusInvoiceM.EInvoiceBillingPeriodEndDate = Nothing
                ' The same fixed tax type code that every line is given. The per-type tax amounts
                ' stay 0.
                tmpCusInvoiceM.AcEInvoiceItemTaxTypeID_Document = "06"
                tmpCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0
                tmpCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                tmpCusInvoiceM.EInvoiceDocumentTaxExemptionDetails = Nothing
                tmpCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' These e-invoice totals start at zero and are recalculated from the lines after
                ' the item loop.
                tmpCusInvoiceM.EInvoiceTotalExcludingTax = 0
                tmpCusInvoiceM.EInvoiceTotalIncludingTax = 0
                tmpCusInvoiceM.EInvoiceTotalNetAmount = 0
                tmpCusInvoiceM.EInvoiceTotalDiscountValue = 0
                tmpCusInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                tmpCusInvoiceM.EInvoiceTotalTaxAmount = 0
                tmpCusInvoiceM.EInvoiceTotalPayableAmount = 0
                tmpCusInvoiceM.EInvoiceRoundingAmount = 0
                tmpCusInvoiceM.AcEInvoicePaymentModeID = String.Empty
                tmpCusInvoiceM.EInvoiceSupplierBankAccountNumber = String.Empty
                tmpCusInvoiceM.EInvoicePaymentTerms = String.Empty
                tmpCusInvoiceM.EInvoicePrePaymentAmount = 0
                tmpCusInvoiceM.EInvoicePrePaymentDate = Nothing
                tmpCusInvoiceM.EInvoicePrePaymentDateTime = Nothing
                tmpCusInvoiceM.EInvoicePrePaymentReferenceNumber = Nothing
                tmpCusInvoiceM.EInvoiceBillReferenceNumber = Nothing
                ' No shipping recipient applies and billing is marked as the same as shipping, so
                ' the recipient name and address fields below stay empty.
                tmpCusInvoiceM.EInvoiceIsShippingRecipientApplicable = "N"
                tmpCusInvoiceM.EInvoiceIsBillingSameAsShipping = "Y"
                tmpCusInvoiceM.EInvoiceShippingRecipientName = String.Empty
                tmpCusInvoiceM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                tmpCusInvoiceM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                tmpCusInvoiceM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                tmpCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                tmpCusInvoiceM.EInvoiceShippingRecipientAddressCityName = String.Empty
                tmpCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                tmpCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                tmpCusInvoiceM.EInvoiceShippingRecipientTIN = String.Empty
                tmpCusInvoiceM.EInvoiceShippingRecipientRegNumber = String.Empty
                ' Even with no recipient, the recipient is marked as Malaysian with registration
                ' type "BRN".
                tmpCusInvoiceM.EInvoiceShippingRecipientIsMalaysian = "Y"
                tmpCusInvoiceM.EInvoiceShippingRecipientRegType = "BRN"
                tmpCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                tmpCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                tmpCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                tmpCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                tmpCusInvoiceM.EInvoiceCustomsFormReferenceNumber = String.Empty
                tmpCusInvoiceM.EInvoiceIncoterms = String.Empty
                tmpCusInvoiceM.EInvoiceFreeTradeAgreement = String.Empty
                tmpCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                tmpCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                tmpCusInvoiceM.EInvoiceAdditionalDiscountAmount = 0
                tmpCusInvoiceM.EInvoiceAdditionalFeeAmount = 0
                tmpCusInvoiceM.EInvoiceOtherChargesIsEnabled = "N"
                tmpCusInvoiceM.EInvoiceOtherChargesAmount = 0
                tmpCusInvoiceM.EInvoiceOtherChargesReason = String.Empty
                ' The submission, validation, retrieval and cancel fields below all start blank,
                ' unset or "N" on every imported document.
                tmpCusInvoiceM.EInvoiceSubmissionUUID = String.Empty
                tmpCusInvoiceM.EInvoiceValidationUUID = String.Empty
                tmpCusInvoiceM.EInvoiceValidationDateTime = Nothing
                tmpCusInvoiceM.EInvoiceValidationDate = Nothing
                tmpCusInvoiceM.EInvoiceValidationLink = String.Empty
                tmpCusInvoiceM.EInvoiceSubmissionDocumentUUID = String.Empty
                tmpCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                ' The rejected and error flags use "N" instead of an empty string.
                tmpCusInvoiceM.EInvoiceSubmissionDocumentIsRejected = "N"
                tmpCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                tmpCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                tmpCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                tmpCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                tmpCusInvoiceM.EInvoiceSubmissionRequestDate = Nothing
                tmpCusInvoiceM.EInvoiceSubmissionRequestBy = String.Empty
                tmpCusInvoiceM.EInvoiceSubmissionRequestBody = String.Empty
                tmpCusInvoiceM.EInvoiceSubmissionResponseDate = Nothing
                tmpCusInvoiceM.EInvoiceSubmissionResponseBy = String.Empty
                tmpCusInvoiceM.EInvoiceSubmissionResponseBody = String.Empty
                tmpCusInvoiceM.EInvoiceSubmissionResponseIsError = "N"
                tmpCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                tmpCusInvoiceM.EInvoiceSubmissionResponseErrorCode = String.Empty
                tmpCusInvoiceM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                tmpCusInvoiceM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                tmpCusInvoiceM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionRequestDate = Nothing
                tmpCusInvoiceM.EInvoiceGetSubmissionRequestBy = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionRequestBody = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionResponseDate = Nothing
                tmpCusInvoiceM.EInvoiceGetSubmissionResponseBy = String.Empty
                ' This response body is Nothing, while the other body fields use String.Empty.
                tmpCusInvoiceM.EInvoiceGetSubmissionResponseBody = Nothing
                tmpCusInvoiceM.EInvoiceGetSubmissionResponseIsError = "N"
                tmpCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount = 0
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                tmpCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                tmpCusInvoiceM.EInvoiceCancelRequestDate = Nothing
                tmpCusInvoiceM.EInvoiceCancelRequestBy = String.Empty
                tmpCusInvoiceM.EInvoiceCancelRequestBody = String.Empty
                tmpCusInvoiceM.EInvoiceCancelResponseDate = Nothing
                tmpCusInvoiceM.EInvoiceCancelResponseBy = String.Empty
                tmpCusInvoiceM.EInvoiceCancelResponseBody = String.Empty
                tmpCusInvoiceM.EInvoiceCancelResponseIsError = "N"
                tmpCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                tmpCusInvoiceM.EInvoiceCancelResponseErrorCode = String.Empty
                tmpCusInvoiceM.EInvoiceCancelResponseErrorMessage = String.Empty
                tmpCusInvoiceM.EInvoiceCancelResponseErrorTarget = String.Empty
                tmpCusInvoiceM.EInvoiceCancelResponseErrorDetails = String.Empty
                ' The e-invoice process stamp starts at 0, and its name, user and dates start
                ' empty or unset.
                tmpCusInvoiceM.EInvoiceProcessStamp = 0
                tmpCusInvoiceM.EInvoiceProcessName = String.Empty
                tmpCusInvoiceM.EInvoiceProcessBy = String.Empty
                tmpCusInvoiceM.EInvoiceProcessStartDate = Nothing
                tmpCusInvoiceM.EInvoiceProcessEndDate = Nothing
                tmpCusInvoiceM.EInvoiceProcessLog = String.Empty
                tmpCusInvoiceM.EInvoiceSEPSelfServiceUrl = String.Empty
                tmpCusInvoiceM.EInvoiceMatchType = String.Empty
                tmpCusInvoiceM.EInvoiceMatchDocumentNo = String.Empty
                tmpCusInvoiceM.EInvoiceMatchReferenceNumber = String.Empty

                ' Numbering starts at 1 for the first detail row and goes up by one for each row.
                Dim tmpItemNo As Integer = 0
                ' Rows arrive in the detail view's order, which follows the row order of the
                ' imported table.
                For Each rowCusInvoiceD As DataRow In paramCusInvoiceD.Rows
                    tmpItemNo += 1

                    ' A Stock ID of "00" becomes empty, matching the preview in DoSyncData.
                    Dim tmpStockID As String = If(rowCusInvoiceD("Stock ID").ToString() = "00", String.Empty, rowCusInvoiceD("Stock ID").ToString())
                    ' The UOM text is kept in full on AcStockUOMID. Only the e-invoice measurement
                    ' is shortened.
                    Dim tmpUOMID As String = rowCusInvoiceD("UOM ID").ToString
                    Dim tmpItemRemark1 As String = rowCusInvoiceD("Item Remark 1").ToString
                    Dim tmpQtyInDec As Decimal = 0
                    Dim tmpUnitPriceInDec As Decimal = 0

                    Dim tmpDiscountInTxt As String = rowCusInvoiceD("Discount").ToString
                    Dim tmpDiscountInDec As Decimal = 0

                    Dim tmpTaxID As String = rowCusInvoiceD("Tax").ToString
                    Dim tmpTaxAmtInDec As Decimal = 0
                    Dim tmpGSTPercent As Decimal = 0

                    Dim tmpAmountInTxt As String = rowCusInvoiceD("Amount").ToString
                    Dim tmpAmountInDec As Decimal = 0

                    Dim tmpClass As String = rowCusInvoiceD("Classification").ToString

                    ' Starts at 0 and "N", so a blank TaxInclusive cell leaves the line marked as
                    ' not tax inclusive.
                    Dim tmpTaxInclGST As Integer = 0
                    Dim tmpTaxInclGST_IsEnable As String = "N"

                    ' Blank numeric cells count as 0. Text that does not convert throws, and
                    ' DoCalculate returns False.
                    If Not String.IsNullOrEmpty(rowCusInvoiceD("Quantity").ToString) Then
                        ' A blank Quantity stays 0. A text that is not a number throws, and the
                        ' Catch below returns False with the message.
                        tmpQtyInDec = Convert.ToDecimal(rowCusInvoiceD("Quantity"))
                    End If

                    If Not String.IsNullOrEmpty(rowCusInvoiceD("Unit Price").ToString) Then
                        ' The unit price is stored as given. It is not checked against Amount
                        ' divided by Quantity, so 3 items at 10.00 with an Amount of 25.00 are
                        ' saved exactly as they stand.
                        tmpUnitPriceInDec = Convert.ToDecimal(rowCusInvoiceD("Unit Price"))
                    End If

                    If Not String.IsNullOrEmpty(rowCusInvoiceD("Discount").ToString) Then
                        ' The discount is stored on the line but is not subtracted from Amount or
                        ' from any total.
                        tmpDiscountInDec = Convert.ToDecimal(rowCusInvoiceD("Discount"))
                    End If

                    ' Any non-zero TaxInclusive marks the line as tax inclusive ("Y"). The flag is
                    ' stored only; the amounts below are not changed by it.
                    If Not String.IsNullOrEmpty(rowCusInvoiceD("TaxInclusive").ToString) Then
                        ' If the cell holds a Double such as 0.5, Convert.ToInt32 rounds it to the
                        ' even integer 0, and the line is marked "N".
                        tmpTaxInclGST = Convert.ToInt32(rowCusInvoiceD("TaxInclusive"))
                    End If

                    ' Negative values such as -1 are non-zero and so are also marked "Y".
                    If tmpTaxInclGST = 0 Then
                        tmpTaxInclGST_IsEnable = "N"
                    Else
                        tmpTaxInclGST_IsEnable = "Y"
                    End If

                    If Not String.IsNullOrEmpty(rowCusInvoiceD("TaxAmt").ToString) Then
                        ' The tax amount is taken as given. With the GST percent fixed at 0, no
                        ' tax is ever derived from the price.
                        tmpTaxAmtInDec = Convert.ToDecimal(rowCusInvoiceD("TaxAmt"))
                    End If

                    If Not String.IsNullOrEmpty(rowCusInvoiceD("Amount").ToString) Then
                        ' Amount is the single source of the line's gross total and total price.
                        tmpAmountInDec = Convert.ToDecimal(rowCusInvoiceD("Amount"))
                    End If

                    Dim tmpCusInvoiceD As New Models.AcCusInvoiceD
                    ' Line keys are new GUIDs; the header key is the Document Number.
                    tmpCusInvoiceD.AcCusInvoiceDID = System.Guid.NewGuid().ToString()
                    ' Links the line to its header through the document number, which the line
                    ' insert relies on after the header insert.
                    tmpCusInvoiceD.AcCusInvoiceMID = tmpCusInvoiceM.AcCusInvoiceMID
                    ' Item numbers and display order follow the row order in the file, starting at
                    ' 1.
                    tmpCusInvoiceD.ItemNo = tmpItemNo
                    tmpCusInvoiceD.ItemDisplaySeq = tmpItemNo
                    tmpCusInvoiceD.AcCompanyID = strCompanyID
                    ' Empty when the file held "00"; otherwise the trimmed Stock ID text.
                    tmpCusInvoiceD.AcStockID = tmpStockID
                    tmpCusInvoiceD.AcStockUOMID = tmpUOMID
                    tmpCusInvoiceD.ItemUnitPrice = tmpUnitPriceInDec
                    ' The quantity is stored unrounded, so 2.345 stays 2.345.
                    tmpCusInvoiceD.ItemQuantity = tmpQtyInDec
                    ' Gross total and total price both come from the Amount column, rounded to 2
                    ' places away from zero: 10.005 becomes 10.01, where banker's rounding would
                    ' give 10.00. Unit Price times Quantity and Discount are not used to derive
                    ' them.
                    tmpCusInvoiceD.ItemGrossTotal = Math.Round(tmpAmountInDec, 2, MidpointRounding.AwayFromZero)
                    ' The discount type holds the discount amount as text; a discount of 5 is
                    ' stored as "5".
                    tmpCusInvoiceD.ItemDiscountType = tmpDiscountInDec.ToString()
                    ' The discount amount is not rounded, unlike the Amount-based totals.
                    tmpCusInvoiceD.ItemDiscountAmount = tmpDiscountInDec
                    tmpCusInvoiceD.ItemTotalPrice = Math.Round(tmpAmountInDec, 2, MidpointRounding.AwayFromZero)
                    ' Every line carries the header's rate, so the local values on all lines use
                    ' one rate.
                    tmpCusInvoiceD.ItemCurrencyRate = dblCurrencyRate
                    ' Local values are the foreign value times the currency rate, rounded to 2
                    ' places: 33.33 at a rate of 4.4567 gives 148.541811, stored as 148.54.
                    tmpCusInvoiceD.ItemLocalGrossTotal = Math.Round(tmpCusInvoiceD.ItemGrossTotal * tmpCusInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    ' The local discount is the one local amount that is not rounded.
                    tmpCusInvoiceD.ItemLocalDiscountAmount = tmpCusInvoiceD.ItemDiscountAmount * tmpCusInvoiceD.ItemCurrencyRate
                    ' An Amount of 100.00 at a rate of 4.4567 gives 445.67.
                    tmpCusInvoiceD.ItemLocalTotalPrice = Math.Round(tmpCusInvoiceD.ItemTotalPrice * tmpCusInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    tmpCusInvoiceD.ItemRemark1 = tmpItemRemark1
                    tmpCusInvoiceD.ItemRemark2 = String.Empty
                    ' The line is not matched to any other document, so the match fields stay
                    ' empty and MatchItemNo is 0.
                    tmpCusInvoiceD.MatchIsActive = "N"
                    tmpCusInvoiceD.MatchType = String.Empty
                    tmpCusInvoiceD.MatchDocumentNo = String.Empty
                    tmpCusInvoiceD.MatchItemNo = 0
                    ' The same name and time as the header, taken once at the top of the method.
                    tmpCusInvoiceD.CreateBy = tmpProcName
                    tmpCusInvoiceD.CreateDate = tmpDate
                    tmpCusInvoiceD.EditBy = tmpProcName
                    tmpCusInvoiceD.EditDate = tmpDate
                    tmpCusInvoiceD.Stamp = 0
                    ' The Tax text from the file, already trimmed, is stored as the tax ID as it
                    ' stands.
                    tmpCusInvoiceD.AcTaxID = tmpTaxID
                    ' "Y" or "N" according to the TaxInclusive rule above.
                    tmpCusInvoiceD.ItemIsGSTInclusive = tmpTaxInclGST_IsEnable
                    tmpCusInvoiceD.ItemIsCapitalGoods = "N"
                    ' tmpGSTPercent is never set from the file and stays 0. The WithGST unit
                    ' price, gross total and discount therefore equal their without-tax values,
                    ' and tax enters only through TaxAmt.
                    tmpCusInvoiceD.ItemGSTPercent = 0
                    tmpCusInvoiceD.ItemUnitPriceInput = tmpCusInvoiceD.ItemUnitPrice
                    ' With the percent at 0, this works out to the unit price itself: 12.50 +
                    ' 12.50 × 0 / 100 = 12.50.
                    tmpCusInvoiceD.ItemUnitPriceWithGST = tmpCusInvoiceD.ItemUnitPrice + ((tmpCusInvoiceD.ItemUnitPrice * tmpGSTPercent) / 100)
                    tmpCusInvoiceD.ItemUnitPriceWithoutGST = tmpCusInvoiceD.ItemUnitPrice
                    tmpCusInvoiceD.ItemGrossTotalWithGST = Math.Round(tmpCusInvoiceD.ItemGrossTotal + ((tmpCusInvoiceD.ItemGrossTotal * tmpGSTPercent) / 100), 2, MidpointRounding.AwayFromZero)
                    tmpCusInvoiceD.ItemGrossTotalWithoutGST = tmpCusInvoiceD.ItemGrossTotal
                    tmpCusInvoiceD.ItemDiscountAmountWithGST = Math.Round(tmpCusInvoiceD.ItemDiscountAmount + ((tmpCusInvoiceD.ItemDiscountAmount * tmpGSTPercent) / 100), 2, MidpointRounding.AwayFromZero)
                    tmpCusInvoiceD.ItemDiscountAmountWithoutGST = tmpCusInvoiceD.ItemDiscountAmount
                    ' Total with tax is the rounded Amount plus the file's TaxAmt: 100.00 plus
                    ' 6.00 gives 106.00.
                    tmpCusInvoiceD.ItemTotalPriceWithGST = Math.Round(tmpCusInvoiceD.ItemTotalPrice + tmpTaxAmtInDec, 2, MidpointRounding.AwayFromZero)
                    ' The without-tax total is the rounded Amount, and
                    ' EInvoiceItemTotalExcludingTax below is given the same value.
                    tmpCusInvoiceD.ItemTotalPriceWithoutGST = tmpCusInvoiceD.ItemTotalPrice
                    tmpCusInvoiceD.ItemGSTAmount = tmpTaxAmtInDec
                    ' A TaxAmt of 6.00 at a rate of 4.4567 gives 26.7402, stored as 26.74.
                    tmpCusInvoiceD.ItemLocalGSTAmount = Math.Round(tmpTaxAmtInDec * tmpCusInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    ' The with-GST gross equals the plain gross, so this matches
                    ' ItemLocalGrossTotal.
                    tmpCusInvoiceD.ItemLocalGrossTotalWithGST = Math.Round(tmpCusInvoiceD.ItemGrossTotalWithGST * tmpCusInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    tmpCusInvoiceD.ItemLocalGrossTotalWithoutGST = Math.Round(tmpCusInvoiceD.ItemGrossTotalWithoutGST * tmpCusInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    ' Unlike ItemLocalDiscountAmount, these two local discounts are rounded. A
                    ' discount of 1.50 at 4.4567 is 6.68505 there and 6.69 here.
                    tmpCusInvoiceD.ItemLocalDiscountAmountWithGST = Math.Round(tmpCusInvoiceD.ItemDiscountAmountWithGST * tmpCusInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    tmpCusInvoiceD.ItemLocalDiscountAmountWithoutGST = Math.Round(tmpCusInvoiceD.ItemDiscountAmountWithoutGST * tmpCusInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    ' Rounded on its own, so it can differ by a cent from the rounded local price
                    ' plus the rounded local tax. With Amount 0.01, TaxAmt 0.01 and a rate of 0.5,
                    ' this is 0.01, but 0.01 + 0.01 is 0.02.
                    tmpCusInvoiceD.ItemLocalTotalPriceWithGST = Math.Round(tmpCusInvoiceD.ItemTotalPriceWithGST * tmpCusInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    tmpCusInvoiceD.ItemLocalTotalPriceWithoutGST = Math.Round(tmpCusInvoiceD.ItemTotalPriceWithoutGST * tmpCusInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    ' The sales account and the GST output account come from the company settings,
                    ' so every line in a run uses the same accounts.
                    tmpCusInvoiceD.AccountNoItem = paramCompanySetting.AccountNoSales
                    tmpCusInvoiceD.AccountNoGST = paramCompanySetting.AccountNoGSTOutputControl
                    tmpCusInvoiceD.AcAccountDepartmentID = paramCompanySetting.AcAccountDepartmentID
                    tmpCusInvoiceD.AcAccountJobID = paramCompanySetting.AcAccountJobID
                    ' The four channel IDs are Nothing and are saved as DBNull.
                    tmpCusInvoiceD.AcDocumentChannelID = Nothing
                    tmpCusInvoiceD.AcDocumentChannelStoreID = Nothing
                    tmpCusInvoiceD.AcDocumentChannelOrderID = Nothing
                    tmpCusInvoiceD.AcDocumentChannelOrderItemID = Nothing
                    ' The line salesman is left empty here; DoSaveToDatabase fills it from the
                    ' header salesman, or "NA".
                    tmpCusInvoiceD.AcSalesmanID = String.Empty
                    ' No second salesman and no commission amounts are set.
                    tmpCusInvoiceD.AcSalesmanID02 = String.Empty
                    tmpCusInvoiceD.SalesmanCommissionAmount = 0
                    tmpCusInvoiceD.SalesmanCommissionAmount02 = 0
                    tmpCusInvoiceD.AcTariffID = String.Empty
                    tmpCusInvoiceD.AcDocumentMarketplaceOrderID = String.Empty
                    tmpCusInvoiceD.AcDocumentMarketplaceChannelName = String.Empty
                    tmpCusInvoiceD.StockBarcode = String.Empty
                    tmpCusInvoiceD.ItemRemark3 = String.Empty
                    ' The Classification text from the file is stored as the e-invoice
                    ' classification ID as it stands.
                    tmpCusInvoiceD.AcEInvoiceItemClassificationID = tmpClass
                    ' Descriptions longer than 300 characters are cut to the first 300;
                    ' ItemRemark1 keeps the full text.
                    If tmpCusInvoiceD.ItemRemark1.Length <= 300 Then
                        tmpCusInvoiceD.EInvoiceItemDescription = tmpCusInvoiceD.ItemRemark1
                    Else
                        tmpCusInvoiceD.EInvoiceItemDescription = tmpCusInvoiceD.ItemRemark1.Substring(0, 300)
                    End If
                    tmpCusInvoiceD.EInvoiceItemUnitPrice = tmpCusInvoiceD.ItemUnitPriceWithoutGST
                    tmpCusInvoiceD.AcEInvoiceItemTaxTypeID = "06"
                    ' Always 0 here, because ItemGSTPercent is set to 0 above.
                    tmpCusInvoiceD.EInvoiceItemTaxRate = tmpCusInvoiceD.ItemGSTPercent
                    ' The e-invoice tax amount is the file's TaxAmt, not a value derived from the
                    ' rate.
                    tmpCusInvoiceD.EInvoiceItemTaxAmount = tmpCusInvoiceD.ItemGSTAmount
                    tmpCusInvoiceD.EInvoiceItemTaxExemptionDetails = String.Empty
                    tmpCusInvoiceD.EInvoiceItemAmountExemptedFromTax = 0
                    ' The e-invoice subtotal is the rounded Amount.
                    tmpCusInvoiceD.EInvoiceItemSubTotal = tmpCusInvoiceD.ItemGrossTotalWithoutGST
                    tmpCusInvoiceD.EInvoiceItemTotalExcludingTax = tmpCusInvoiceD.ItemTotalPriceWithoutGST
                    tmpCusInvoiceD.EInvoiceItemQuantity = tmpCusInvoiceD.ItemQuantity
                    ' The measurement is cut to 5 characters, so "CARTON" becomes "CARTO";
                    ' AcStockUOMID keeps the full value.
                    If tmpCusInvoiceD.AcStockUOMID.Length <= 5 Then
                        tmpCusInvoiceD.EInvoiceItemMeasurement = tmpCusInvoiceD.AcStockUOMID
                    Else
                        tmpCusInvoiceD.EInvoiceItemMeasurement = tmpCusInvoiceD.AcStockUOMID.Substring(0, 5)
                    End If
                    tmpCusInvoiceD.EInvoiceItemDiscountRate = 0
                    ' The discount amount passes through to the e-invoice line, but the discount
                    ' rate stays 0 even when an amount is set.
                    tmpCusInvoiceD.EInvoiceItemDiscountAmount = tmpCusInvoiceD.ItemDiscountAmount
                    tmpCusInvoiceD.EInvoiceItemFeeChargeRate = 0
                    tmpCusInvoiceD.EInvoiceItemFeeChargeAmount = 0
                    tmpCusInvoiceD.EInvoiceItemProductTariffCode = String.Empty
                    tmpCusInvoiceD.AcEInvoiceItemOriginCountryID = String.Empty
                    tmpCusInvoiceD.AcINCardPointExemptID = String.Empty

                    ' Lines are added in loop order, and the header totals below are sums over
                    ' this list.
                    tmpCusInvoiceDL.Add(tmpCusInvoiceD)

                Next

                ' Header totals are sums over the lines built above.
                tmpCusInvoiceM.DocumentItemGrossTotal = tmpCusInvoiceDL.Sum(Function(x) x.ItemGrossTotal)
                ' A sum of unrounded line discounts, so discounts of 1.125 and 2.5 total 3.625.
                tmpCusInvoiceM.DocumentItemDiscountTotal = tmpCusInvoiceDL.Sum(Function(x) x.ItemDiscountAmount)
                ' Lines of 100.00 and 50.00 give 150.00.
                tmpCusInvoiceM.DocumentItemTotalPrice = tmpCusInvoiceDL.Sum(Function(x) x.ItemTotalPrice)
                tmpCusInvoiceM.DocumentDiscountType = String.Empty
                tmpCusInvoiceM.DocumentDiscountAmount = 0
                ' Net and final amounts include tax. Lines of 100.00 plus 6.00 and 50.00 plus 3.00
                ' give 159.00.
                tmpCusInvoiceM.DocumentNetAmount = tmpCusInvoiceDL.Sum(Function(x) x.ItemTotalPriceWithGST)
                tmpCusInvoiceM.DocumentCentBalance = 0
                ' The final amount equals the net amount because the cent balance stays 0, even
                ' when IsRoundCent is "Y".
                tmpCusInvoiceM.DocumentFinalAmount = tmpCusInvoiceM.DocumentNetAmount
                ' Sums the line local totals, each already rounded. Two lines of 0.01 at a rate of
                ' 0.5 give 0.01 + 0.01 = 0.02, not 0.01.
                tmpCusInvoiceM.DocumentLocalItemTotalPrice = tmpCusInvoiceDL.Sum(Function(x) x.ItemLocalTotalPrice)
                tmpCusInvoiceM.DocumentLocalDiscountAmount = 0
                ' The local net amount is the sum of the line local totals with tax, and the local
                ' final amount below takes the same value.
                tmpCusInvoiceM.DocumentLocalNetAmount = tmpCusInvoiceDL.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                tmpCusInvoiceM.DocumentLocalCentBalance = 0
                tmpCusInvoiceM.DocumentLocalFinalAmount = tmpCusInvoiceM.DocumentLocalNetAmount
                tmpCusInvoiceM.DocumentItemGrossTotalWithGST = tmpCusInvoiceDL.Sum(Function(x) x.ItemGrossTotalWithGST)
                tmpCusInvoiceM.DocumentItemGrossTotalWithoutGST = tmpCusInvoiceDL.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                tmpCusInvoiceM.DocumentItemDiscountAmountWithGST = tmpCusInvoiceDL.Sum(Function(x) x.ItemDiscountAmountWithGST)
                tmpCusInvoiceM.DocumentItemDiscountAmountWithoutGST = tmpCusInvoiceDL.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                tmpCusInvoiceM.DocumentItemTotalPriceWithGST = tmpCusInvoiceDL.Sum(Function(x) x.ItemTotalPriceWithGST)
                tmpCusInvoiceM.DocumentItemTotalPriceWithoutGST = tmpCusInvoiceDL.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                ' The sum of the TaxAmt values from the file, since no line computes its own tax.
                tmpCusInvoiceM.DocumentItemGSTAmount = tmpCusInvoiceDL.Sum(Function(x) x.ItemGSTAmount)
                tmpCusInvoiceM.DocumentItemLocalGSTAmount = tmpCusInvoiceDL.Sum(Function(x) x.ItemLocalGSTAmount)
                tmpCusInvoiceM.DocumentLocalItemGrossTotal = tmpCusInvoiceDL.Sum(Function(x) x.ItemLocalGrossTotal)
                tmpCusInvoiceM.DocumentLocalItemGrossTotalWithGST = tmpCusInvoiceDL.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                tmpCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST = tmpCusInvoiceDL.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                tmpCusInvoiceM.DocumentLocalItemDiscountTotalWithGST = tmpCusInvoiceDL.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                tmpCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = tmpCusInvoiceDL.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                tmpCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0
                tmpCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                ' Set to an empty string here, replacing the Nothing assigned before the item
                ' loop.
                tmpCusInvoiceM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                tmpCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' The sum of the line discounts, which are not subtracted from any total, so the
                ' e-invoice shows a discount that the payable amount does not reflect.
                tmpCusInvoiceM.EInvoiceTotalDiscountValue = tmpCusInvoiceM.DocumentItemDiscountAmountWithoutGST
                tmpCusInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                tmpCusInvoiceM.EInvoiceRoundingAmount = 0

                ' With the same two lines: EInvoiceTotalTaxAmount is 9.00 and
                ' EInvoiceTotalNetAmount is 150.00. EInvoiceTotalIncludingTax and
                ' EInvoiceTotalPayableAmount are both 159.00.
                tmpCusInvoiceM.EInvoiceTotalTaxAmount = tmpCusInvoiceM.DocumentItemGSTAmount
                tmpCusInvoiceM.EInvoiceTotalNetAmount = tmpCusInvoiceM.DocumentItemTotalPriceWithoutGST
                ' DocumentDiscountAmount is set to 0 above, so this equals the line total without
                ' tax, 150.00 in the example.
                tmpCusInvoiceM.EInvoiceTotalExcludingTax =
                    tmpCusInvoiceM.DocumentItemTotalPriceWithoutGST - tmpCusInvoiceM.DocumentDiscountAmount
                tmpCusInvoiceM.EInvoiceTotalIncludingTax = tmpCusInvoiceM.EInvoiceTotalExcludingTax + tmpCusInvoiceM.DocumentItemGSTAmount
                ' Payable equals the final amount, which includes tax and no cent rounding: 159.00
                ' in the two-line example.
                tmpCusInvoiceM.EInvoiceTotalPayableAmount = tmpCusInvoiceM.DocumentFinalAmount

                ' Assigned once per header row. The caller passes a single row, so these always
                ' hold the one document built above.
                paramAcCusInvoiceM = tmpCusInvoiceM
                ' The caller receives these references only after all lines and totals are in
                ' place.
                paramAcCusInvoiceD = tmpCusInvoiceDL

            Next
            ' Reached only when every header row has been built without an exception.
            tmpSuccess = True

        Catch ex As Exception
            ' Only the message is kept. DoSyncData raises a new exception with this text, which
            ' ends the run.
            paramError = ex.Message
            tmpSuccess = False
        End Try

        ' The Exit Function on the zero-rate path skips this line, so the function returns False
        ' there as well.
        DoCalculate = tmpSuccess

    End Function

    ''' <summary>
    ''' Inserts one header row and its lines through SqlDataAdapter and SqlCommandBuilder. Any
    ''' exception makes it return False with the message in paramError.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusInvoiceM As Models.AcCusInvoiceM,
                                    ByRef paramMyAcCusInvoiceD As List(Of Models.AcCusInvoiceD),
                                    ByRef paramError As String,
                                    ByRef paramAcCusInvoiceMFromExcel As DataTable) As Boolean
        Dim tmpSuccess As Boolean = False

        Try

            ' "WHERE 1 = 2" returns no rows but loads the table schema, so NewRow has every column
            ' and SqlCommandBuilder can generate the INSERT commands.
            Dim strSQL_AcCusInvoiceM As String = "SELECT * FROM AcCusInvoiceM WHERE 1 = 2"
            ' The line table is loaded the same way, so its NewRow rows also start with every
            ' column and its inserts are generated from its own SELECT.
            Dim strSQL_AcCusInvoiceD As String = "SELECT * FROM AcCusInvoiceD WHERE 1 = 2"

            ' This local connection hides the class field. The adapters open and close it
            ' themselves for Fill; it is opened before the two Update calls so that both run in
            ' one transaction.
            Using myConnection As New SqlConnection(myDBConnection.DBConnectionString)
                ' The builder attached to this adapter creates the INSERT command from the SELECT
                ' when Update runs.
                Dim da_CusInvoiceM As New SqlDataAdapter(strSQL_AcCusInvoiceM, myConnection)
                Dim cb_CusInvoiceM As New SqlCommandBuilder(da_CusInvoiceM)

                ' A separate adapter and builder on the same connection, so the header and line
                ' tables each get their own INSERT.
                Dim da_CusInvoiceD As New SqlDataAdapter(strSQL_AcCusInvoiceD, myConnection)
                Dim cb_CusInvoiceD As New SqlCommandBuilder(da_CusInvoiceD)

                ' The name given here names only the DataTable. The insert target comes from the
                ' SELECT the builder reads.
                Dim dt_CusInvoiceM As New DataTable("AcCusInvoiceM")
                da_CusInvoiceM.Fill(dt_CusInvoiceM)

                Dim dt_CusInvoiceD As New DataTable("AcCusInvoiceD")
                da_CusInvoiceD.Fill(dt_CusInvoiceD)

                ' NewRow gives a row with the table's column defaults. It is not part of the table
                ' until Rows.Add below.
                Dim drM As DataRow = dt_CusInvoiceM.NewRow

                ' The document number is the header key, and the lines below carry the same value
                ' in their AcCusInvoiceMID column.
                drM("AcCusInvoiceMID") = paramMyAcCusInvoiceM.AcCusInvoiceMID
                drM("AcCustomerID") = paramMyAcCusInvoiceM.AcCustomerID
                drM("AcLocationID") = paramMyAcCusInvoiceM.AcLocationID
                drM("DocumentDate") = paramMyAcCusInvoiceM.DocumentDate
                ' A blank term is saved as "CASH" and a blank salesman as "NA".
                drM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcTermID), "CASH", paramMyAcCusInvoiceM.AcTermID)
                drM("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcSalesmanID), "NA", paramMyAcCusInvoiceM.AcSalesmanID)
                ' The header totals are written exactly as DoCalculate summed them, with no
                ' further rounding here.
                drM("DocumentItemGrossTotal") = paramMyAcCusInvoiceM.DocumentItemGrossTotal
                drM("DocumentItemDiscountTotal") = paramMyAcCusInvoiceM.DocumentItemDiscountTotal
                drM("DocumentItemTotalPrice") = paramMyAcCusInvoiceM.DocumentItemTotalPrice
                drM("DocumentDiscountType") = paramMyAcCusInvoiceM.DocumentDiscountType
                drM("DocumentDiscountAmount") = paramMyAcCusInvoiceM.DocumentDiscountAmount
                drM("DocumentNetAmount") = paramMyAcCusInvoiceM.DocumentNetAmount
                drM("DocumentCentBalance") = paramMyAcCusInvoiceM.DocumentCentBalance
                drM("DocumentFinalAmount") = paramMyAcCusInvoiceM.DocumentFinalAmount
                drM("AcCurrencyID") = paramMyAcCusInvoiceM.AcCurrencyID
                drM("CurrencyRate") = paramMyAcCusInvoiceM.CurrencyRate
                drM("DocumentLocalItemTotalPrice") = paramMyAcCusInvoiceM.DocumentLocalItemTotalPrice
                drM("DocumentLocalDiscountAmount") = paramMyAcCusInvoiceM.DocumentLocalDiscountAmount
                drM("DocumentLocalNetAmount") = paramMyAcCusInvoiceM.DocumentLocalNetAmount
                drM("DocumentLocalCentBalance") = paramMyAcCusInvoiceM.DocumentLocalCentBalance
                drM("DocumentLocalFinalAmount") = paramMyAcCusInvoiceM.DocumentLocalFinalAmount
                drM("RefDocumentNo") = paramMyAcCusInvoiceM.RefDocumentNo
                drM("DocumentRemark") = paramMyAcCusInvoiceM.DocumentRemark
                drM("ExtraRemark1") = paramMyAcCusInvoiceM.ExtraRemark1
                drM("ExtraRemark2") = paramMyAcCusInvoiceM.ExtraRemark2
                drM("ExtraRemark3") = paramMyAcCusInvoiceM.ExtraRemark3
                drM("ExtraRemark4") = paramMyAcCusInvoiceM.ExtraRemark4
                drM("DocumentNote") = paramMyAcCusInvoiceM.DocumentNote
                drM("IsCancel") = paramMyAcCusInvoiceM.IsCancel
                drM("DocumentYourReference") = paramMyAcCusInvoiceM.DocumentYourReference
                drM("ShipToRemark") = paramMyAcCusInvoiceM.ShipToRemark
                drM("ShipToShipVia") = paramMyAcCusInvoiceM.ShipToShipVia
                drM("ShipToAddress1") = paramMyAcCusInvoiceM.ShipToAddress1
                drM("ShipToAddress2") = paramMyAcCusInvoiceM.ShipToAddress2
                drM("ShipToAddress3") = paramMyAcCusInvoiceM.ShipToAddress3
                drM("ShipToAddress4") = paramMyAcCusInvoiceM.ShipToAddress4
                drM("ShipToPhone1") = paramMyAcCusInvoiceM.ShipToPhone1
                drM("ShipToPhone2") = paramMyAcCusInvoiceM.ShipToPhone2
                drM("ShipToFax") = paramMyAcCusInvoiceM.ShipToFax
                drM("ShipToContact1") = paramMyAcCusInvoiceM.ShipToContact1
                drM("ShipToContact2") = paramMyAcCusInvoiceM.ShipToContact2
                drM("ShipToAttention") = paramMyAcCusInvoiceM.ShipToAttention
                drM("CreateBy") = paramMyAcCusInvoiceM.CreateBy
                ' The same CreateDate as every line, because DoCalculate read the clock once for
                ' all of them.
                drM("CreateDate") = paramMyAcCusInvoiceM.CreateDate
                drM("EditBy") = paramMyAcCusInvoiceM.EditBy
                drM("EditDate") = paramMyAcCusInvoiceM.EditDate
                drM("Stamp") = paramMyAcCusInvoiceM.Stamp
                drM("AcCountryID") = paramMyAcCusInvoiceM.AcCountryID
                drM("AcCompanyID") = paramMyAcCusInvoiceM.AcCompanyID
                drM("IsEnableGST") = paramMyAcCusInvoiceM.IsEnableGST
                drM("DocumentItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithGST
                drM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithoutGST
                drM("DocumentItemDiscountAmountWithGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithGST
                drM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST
                drM("DocumentItemTotalPriceWithGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithGST
                drM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithoutGST
                drM("DocumentItemGSTAmount") = paramMyAcCusInvoiceM.DocumentItemGSTAmount
                drM("DocumentItemLocalGSTAmount") = paramMyAcCusInvoiceM.DocumentItemLocalGSTAmount
                drM("DocumentLocalItemGrossTotal") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotal
                drM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST
                drM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST

                drM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST
                drM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                ' These account numbers come from the company settings through DoCalculate.
                drM("AccountNoTrade") = paramMyAcCusInvoiceM.AccountNoTrade
                drM("AcAccountDepartmentID") = paramMyAcCusInvoiceM.AcAccountDepartmentID
                drM("AcAccountJobID") = paramMyAcCusInvoiceM.AcAccountJobID
                drM("AccountNoDiscount") = paramMyAcCusInvoiceM.AccountNoDiscount
                drM("AccountNoTax") = paramMyAcCusInvoiceM.AccountNoTax
                drM("IsDepositTransaction") = paramMyAcCusInvoiceM.IsDepositTransaction
                drM("AcCusSalesOrderMID") = paramMyAcCusInvoiceM.AcCusSalesOrderMID
                drM("IsRoundCent") = paramMyAcCusInvoiceM.IsRoundCent
                drM("ExportDeclarationNumber") = paramMyAcCusInvoiceM.ExportDeclarationNumber
                drM("SubCompanyIsImport") = paramMyAcCusInvoiceM.SubCompanyIsImport
                drM("SubCompanyActionBy") = paramMyAcCusInvoiceM.SubCompanyActionBy
                ' A Nullable(Of Date) with no value is written as DBNull.Value, because a DataRow
                ' does not accept Nothing for a date column.
                If Not paramMyAcCusInvoiceM.SubCompanyActionDate.HasValue Then
                    drM("SubCompanyActionDate") = DBNull.Value
                Else
                    drM("SubCompanyActionDate") = paramMyAcCusInvoiceM.SubCompanyActionDate
                End If
                drM("IsEnableSVT") = paramMyAcCusInvoiceM.IsEnableSVT
                drM("IsEnableSLT") = paramMyAcCusInvoiceM.IsEnableSLT
                drM("SSTExemptionCertNumber") = paramMyAcCusInvoiceM.SSTExemptionCertNumber
                drM("AcShippingMethodID") = paramMyAcCusInvoiceM.AcShippingMethodID
                drM("IsEnableEInvoiceMYS") = paramMyAcCusInvoiceM.IsEnableEInvoiceMYS
                drM("AcEInvoiceDocumentFlowID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentFlowID
                drM("AcEInvoiceDocumentStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentStatusID
                drM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentOverallStatusID
                If Not paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom.HasValue Then
                    drM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If Not paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo.HasValue Then
                    drM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If Not paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate.HasValue Then
                    drM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    drM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom.HasValue Then
                    drM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo.HasValue Then
                    drM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate.HasValue Then
                    drM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    drM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom.HasValue Then
                    drM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    drM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo.HasValue Then
                    drM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    drM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom.HasValue Then
                    drM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    drM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo.HasValue Then
                    drM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    drM("EInvoiceEligibleCancelDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo
                End If
                drM("IsConsolidatedEInvoice") = paramMyAcCusInvoiceM.IsConsolidatedEInvoice
                drM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber_Consolidated
                drM("EInvoiceRegName_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegName_Supplier
                drM("EInvoiceRegName_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegName_Buyer
                drM("EInvoiceRegTIN_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Supplier
                drM("EInvoiceRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Supplier
                drM("EInvoiceSupplierIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceSupplierIsMalaysian
                drM("EInvoiceSupplierRegType") = paramMyAcCusInvoiceM.EInvoiceSupplierRegType
                drM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_NRIC
                drM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT
                drM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_BRN
                drM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_ARMY
                ' "NA" when the company settings had no SST number.
                drM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier
                drM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier
                drM("EInvoiceRegEmail_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Supplier
                drM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier
                drM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier

                drM("EInvoiceRegTIN_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Buyer
                drM("EInvoiceRegNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Buyer
                drM("EInvoiceBuyerIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceBuyerIsMalaysian
                drM("EInvoiceBuyerRegType") = paramMyAcCusInvoiceM.EInvoiceBuyerRegType
                drM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_NRIC
                drM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT
                drM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_BRN
                drM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_ARMY
                drM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer
                drM("EInvoiceRegEmail_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Buyer

                drM("EInvoiceAddressLine0_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Supplier
                drM("EInvoiceAddressLine1_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Supplier
                drM("EInvoiceAddressLine2_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Supplier
                drM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Supplier
                drM("EInvoiceAddressCityName_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Supplier
                drM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Supplier
                drM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Supplier

                drM("EInvoiceAddressLine0_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Buyer
                drM("EInvoiceAddressLine1_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Buyer
                drM("EInvoiceAddressLine2_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Buyer
                drM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Buyer
                drM("EInvoiceAddressCityName_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Buyer
                drM("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Buyer
                drM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Buyer
                drM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Supplier
                drM("EInvoiceRegContactNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Buyer
                drM("EInvoiceVersion") = paramMyAcCusInvoiceM.EInvoiceVersion
                drM("AcEInvoiceDocumentTypeID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentTypeID
                drM("EInvoiceDocumentNumber") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber
                drM("EInvoiceValidationUUID_Original") = paramMyAcCusInvoiceM.EInvoiceValidationUUID_Original
                drM("EInvoiceCancelReason") = paramMyAcCusInvoiceM.EInvoiceCancelReason
                ' DoCalculate always gives EInvoiceDate a value, so it is written here without the
                ' HasValue test used for the other nullable dates.
                drM("EInvoiceDate") = paramMyAcCusInvoiceM.EInvoiceDate
                drM("EInvoiceDateTime") = paramMyAcCusInvoiceM.EInvoiceDateTime
                drM("EInvoiceIssuerDigitalSignature") = paramMyAcCusInvoiceM.EInvoiceIssuerDigitalSignature
                drM("AcEInvoiceCurrencyID") = paramMyAcCusInvoiceM.AcEInvoiceCurrencyID
                drM("EInvoiceCurrencyRate") = paramMyAcCusInvoiceM.EInvoiceCurrencyRate
                drM("AcEInvoiceBillingFrequencyID") = paramMyAcCusInvoiceM.AcEInvoiceBillingFrequencyID
                If Not paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate.HasValue Then
                    drM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    drM("EInvoiceBillingPeriodStartDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate.HasValue Then
                    drM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    drM("EInvoiceBillingPeriodEndDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate
                End If
                drM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusInvoiceM.AcEInvoiceItemTaxTypeID_Document
                drM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType
                drM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                drM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails
                drM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax
                drM("EInvoiceTotalExcludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalExcludingTax
                drM("EInvoiceTotalIncludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalIncludingTax
                drM("EInvoiceTotalNetAmount") = paramMyAcCusInvoiceM.EInvoiceTotalNetAmount
                drM("EInvoiceTotalDiscountValue") = paramMyAcCusInvoiceM.EInvoiceTotalDiscountValue
                drM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusInvoiceM.EInvoiceTotalFeeChargeAmount
                drM("EInvoiceTotalTaxAmount") = paramMyAcCusInvoiceM.EInvoiceTotalTaxAmount
                drM("EInvoiceTotalPayableAmount") = paramMyAcCusInvoiceM.EInvoiceTotalPayableAmount
                drM("EInvoiceRoundingAmount") = paramMyAcCusInvoiceM.EInvoiceRoundingAmount
                drM("AcEInvoicePaymentModeID") = paramMyAcCusInvoiceM.AcEInvoicePaymentModeID
                drM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusInvoiceM.EInvoiceSupplierBankAccountNumber
                drM("EInvoicePaymentTerms") = paramMyAcCusInvoiceM.EInvoicePaymentTerms
                drM("EInvoicePrePaymentAmount") = paramMyAcCusInvoiceM.EInvoicePrePaymentAmount
                If Not paramMyAcCusInvoiceM.EInvoicePrePaymentDate.HasValue Then
                    drM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    drM("EInvoicePrePaymentDate") = paramMyAcCusInvoiceM.EInvoicePrePaymentDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime.HasValue Then
                    drM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    drM("EInvoicePrePaymentDateTime") = paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime
                End If
                drM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusInvoiceM.EInvoicePrePaymentReferenceNumber
                drM("EInvoiceBillReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceBillReferenceNumber
                drM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusInvoiceM.EInvoiceIsShippingRecipientApplicable
                drM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusInvoiceM.EInvoiceIsBillingSameAsShipping
                drM("EInvoiceShippingRecipientName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientName
                drM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine0
                drM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine1
                drM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine2
                drM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone
                drM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressCityName
                drM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient
                drM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient
                drM("EInvoiceShippingRecipientTIN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientTIN
                drM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber
                drM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientIsMalaysian
                drM("EInvoiceShippingRecipientRegType") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegType
                drM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC
                drM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT
                drM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN
                drM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY
                drM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormReferenceNumber
                drM("EInvoiceIncoterms") = paramMyAcCusInvoiceM.EInvoiceIncoterms
                drM("EInvoiceFreeTradeAgreement") = paramMyAcCusInvoiceM.EInvoiceFreeTradeAgreement
                drM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter
                drM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber
                drM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalDiscountAmount
                drM("EInvoiceAdditionalFeeAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalFeeAmount
                drM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusInvoiceM.EInvoiceOtherChargesIsEnabled
                drM("EInvoiceOtherChargesAmount") = paramMyAcCusInvoiceM.EInvoiceOtherChargesAmount
                drM("EInvoiceOtherChargesReason") = paramMyAcCusInvoiceM.EInvoiceOtherChargesReason
                drM("EInvoiceSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionUUID
                drM("EInvoiceValidationUUID") = paramMyAcCusInvoiceM.EInvoiceValidationUUID
                If Not paramMyAcCusInvoiceM.EInvoiceValidationDateTime.HasValue Then
                    drM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    drM("EInvoiceValidationDateTime") = paramMyAcCusInvoiceM.EInvoiceValidationDateTime
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceValidationDate.HasValue Then
                    drM("EInvoiceValidationDate") = DBNull.Value
                Else
                    drM("EInvoiceValidationDate") = paramMyAcCusInvoiceM.EInvoiceValidationDate
                End If
                drM("EInvoiceValidationLink") = paramMyAcCusInvoiceM.EInvoiceValidationLink
                drM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentUUID
                drM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                drM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentIsRejected
                drM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode
                drM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage
                drM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget
                drM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If Not paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate.HasValue Then
                    drM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    drM("EInvoiceSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate
                End If
                drM("EInvoiceSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBy
                drM("EInvoiceSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBody
                If Not paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate.HasValue Then
                    drM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    drM("EInvoiceSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate
                End If
                drM("EInvoiceSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBy
                drM("EInvoiceSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBody
                drM("EInvoiceSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseIsError
                drM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode
                drM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorCode
                drM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorMessage
                drM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorTarget
                drM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorDetails
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate.HasValue Then
                    drM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate
                End If
                drM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBy
                drM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBody
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate.HasValue Then
                    drM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate
                End If
                drM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBy
                drM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBody
                drM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseIsError
                drM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                drM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode
                drM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage
                drM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget
                drM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails
                drM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID
                drM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived.HasValue Then
                    drM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                drM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus
                drM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID
                drM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                drM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID
                drM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID
                drM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName
                drM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                drM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                drM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName
                drM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID
                drM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued.HasValue Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived.HasValue Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated.HasValue Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                drM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales
                drM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                drM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount
                drM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal
                drM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime.HasValue Then
                    drM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime.HasValue Then
                    drM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                drM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason
                drM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If Not paramMyAcCusInvoiceM.EInvoiceCancelRequestDate.HasValue Then
                    drM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    drM("EInvoiceCancelRequestDate") = paramMyAcCusInvoiceM.EInvoiceCancelRequestDate
                End If
                drM("EInvoiceCancelRequestBy") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBy
                drM("EInvoiceCancelRequestBody") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBody
                If Not paramMyAcCusInvoiceM.EInvoiceCancelResponseDate.HasValue Then
                    drM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    drM("EInvoiceCancelResponseDate") = paramMyAcCusInvoiceM.EInvoiceCancelResponseDate
                End If
                drM("EInvoiceCancelResponseBy") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBy
                drM("EInvoiceCancelResponseBody") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBody
                drM("EInvoiceCancelResponseIsError") = paramMyAcCusInvoiceM.EInvoiceCancelResponseIsError
                drM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode
                drM("EInvoiceCancelResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorCode
                drM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorMessage
                drM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorTarget
                drM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorDetails
                drM("EInvoiceProcessStamp") = paramMyAcCusInvoiceM.EInvoiceProcessStamp
                drM("EInvoiceProcessName") = paramMyAcCusInvoiceM.EInvoiceProcessName
                drM("EInvoiceProcessBy") = paramMyAcCusInvoiceM.EInvoiceProcessBy
                If Not paramMyAcCusInvoiceM.EInvoiceProcessStartDate.HasValue Then
                    drM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    drM("EInvoiceProcessStartDate") = paramMyAcCusInvoiceM.EInvoiceProcessStartDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceProcessEndDate.HasValue Then
                    drM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    drM("EInvoiceProcessEndDate") = paramMyAcCusInvoiceM.EInvoiceProcessEndDate
                End If
                drM("EInvoiceProcessLog") = paramMyAcCusInvoiceM.EInvoiceProcessLog
                drM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusInvoiceM.EInvoiceSEPSelfServiceUrl
                drM("EInvoiceMatchType") = paramMyAcCusInvoiceM.EInvoiceMatchType
                drM("EInvoiceMatchDocumentNo") = paramMyAcCusInvoiceM.EInvoiceMatchDocumentNo
                drM("EInvoiceMatchReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceMatchReferenceNumber

                ' Rows.Add marks the row as Added, so Update below issues an INSERT for it and for
                ' nothing else.
                dt_CusInvoiceM.Rows.Add(drM)

                ' One line row is built for each item in DoCalculate's list, in the same order.
                For Each tmpSalesOrderD As Models.AcCusInvoiceD In paramMyAcCusInvoiceD
                    Dim drD As DataRow = dt_CusInvoiceD.NewRow

                    ' The new GUID text from DoCalculate is the line key, so two identical item
                    ' rows still get different keys.
                    drD("AcCusInvoiceDID") = tmpSalesOrderD.AcCusInvoiceDID
                    drD("AcCusInvoiceMID") = tmpSalesOrderD.AcCusInvoiceMID
                    drD("ItemNo") = tmpSalesOrderD.ItemNo
                    drD("ItemDisplaySeq") = tmpSalesOrderD.ItemDisplaySeq
                    drD("AcCompanyID") = tmpSalesOrderD.AcCompanyID
                    drD("AcStockID") = tmpSalesOrderD.AcStockID
                    drD("AcStockUOMID") = tmpSalesOrderD.AcStockUOMID
                    drD("ItemUnitPrice") = tmpSalesOrderD.ItemUnitPrice
                    drD("ItemQuantity") = tmpSalesOrderD.ItemQuantity
                    drD("ItemGrossTotal") = tmpSalesOrderD.ItemGrossTotal
                    ' Nothing strings are written as DBNull.Value in the same way. Empty strings
                    ' are saved as empty strings, not NULL.
                    drD("ItemDiscountType") = If(tmpSalesOrderD.ItemDiscountType Is Nothing, DBNull.Value, tmpSalesOrderD.ItemDiscountType)
                    drD("ItemDiscountAmount") = tmpSalesOrderD.ItemDiscountAmount
                    drD("ItemTotalPrice") = tmpSalesOrderD.ItemTotalPrice
                    drD("ItemCurrencyRate") = tmpSalesOrderD.ItemCurrencyRate
                    drD("ItemLocalGrossTotal") = tmpSalesOrderD.ItemLocalGrossTotal
                    ' The unrounded local discount is saved, unlike the other local amounts.
                    drD("ItemLocalDiscountAmount") = tmpSalesOrderD.ItemLocalDiscountAmount
                    drD("ItemLocalTotalPrice") = tmpSalesOrderD.ItemLocalTotalPrice
                    drD("ItemRemark1") = If(tmpSalesOrderD.ItemRemark1 Is Nothing, DBNull.Value, tmpSalesOrderD.ItemRemark1)
                    drD("ItemRemark2") = If(tmpSalesOrderD.ItemRemark2 Is Nothing, DBNull.Value, tmpSalesOrderD.ItemRemark2)
                    drD("MatchIsActive") = tmpSalesOrderD.MatchIsActive
                    drD("MatchType") = If(tmpSalesOrderD.MatchType Is Nothing, DBNull.Value, tmpSalesOrderD.MatchType)
                    drD("MatchDocumentNo") = If(tmpSalesOrderD.MatchDocumentNo Is Nothing, DBNull.Value, tmpSalesOrderD.MatchDocumentNo)
                    drD("MatchItemNo") = tmpSalesOrderD.MatchItemNo
                    drD("CreateBy") = If(tmpSalesOrderD.CreateBy Is Nothing, DBNull.Value, tmpSalesOrderD.CreateBy)
                    drD("CreateDate") = If(tmpSalesOrderD.CreateDate Is Nothing, DBNull.Value, tmpSalesOrderD.CreateDate)
                    drD("EditBy") = If(tmpSalesOrderD.EditBy Is Nothing, DBNull.Value, tmpSalesOrderD.EditBy)
                    drD("EditDate") = If(tmpSalesOrderD.EditDate Is Nothing, DBNull.Value, tmpSalesOrderD.EditDate)
                    drD("Stamp") = tmpSalesOrderD.Stamp
                    drD("AcTaxID") = If(tmpSalesOrderD.AcTaxID Is Nothing, DBNull.Value, tmpSalesOrderD.AcTaxID)
                    ' Holds "Y" or "N" from the TaxInclusive rule in DoCalculate.
                    drD("ItemIsGSTInclusive") = tmpSalesOrderD.ItemIsGSTInclusive
                    drD("ItemIsCapitalGoods") = tmpSalesOrderD.ItemIsCapitalGoods
                    drD("ItemGSTPercent") = tmpSalesOrderD.ItemGSTPercent
                    drD("ItemUnitPriceInput") = tmpSalesOrderD.ItemUnitPriceInput
                    drD("ItemUnitPriceWithGST") = tmpSalesOrderD.ItemUnitPriceWithGST
                    drD("ItemUnitPriceWithoutGST") = tmpSalesOrderD.ItemUnitPriceWithoutGST
                    drD("ItemGrossTotalWithGST") = tmpSalesOrderD.ItemGrossTotalWithGST
                    drD("ItemGrossTotalWithoutGST") = tmpSalesOrderD.ItemGrossTotalWithoutGST
                    drD("ItemDiscountAmountWithGST") = tmpSalesOrderD.ItemDiscountAmountWithGST
                    drD("ItemDiscountAmountWithoutGST") = tmpSalesOrderD.ItemDiscountAmountWithoutGST
                    drD("ItemTotalPriceWithGST") = tmpSalesOrderD.ItemTotalPriceWithGST
                    drD("ItemTotalPriceWithoutGST") = tmpSalesOrderD.ItemTotalPriceWithoutGST
                    drD("ItemGSTAmount") = tmpSalesOrderD.ItemGSTAmount
                    drD("ItemLocalGSTAmount") = tmpSalesOrderD.ItemLocalGSTAmount
                    drD("ItemLocalGrossTotalWithGST") = tmpSalesOrderD.ItemLocalGrossTotalWithGST
                    drD("ItemLocalGrossTotalWithoutGST") = tmpSalesOrderD.ItemLocalGrossTotalWithoutGST
                    drD("ItemLocalDiscountAmountWithGST") = tmpSalesOrderD.ItemLocalDiscountAmountWithGST
                    drD("ItemLocalDiscountAmountWithoutGST") = tmpSalesOrderD.ItemLocalDiscountAmountWithoutGST
                    drD("ItemLocalTotalPriceWithGST") = tmpSalesOrderD.ItemLocalTotalPriceWithGST
                    drD("ItemLocalTotalPriceWithoutGST") = tmpSalesOrderD.ItemLocalTotalPriceWithoutGST
                    drD("AccountNoItem") = tmpSalesOrderD.AccountNoItem
                    drD("AccountNoGST") = tmpSalesOrderD.AccountNoGST
                    drD("AcAccountDepartmentID") = tmpSalesOrderD.AcAccountDepartmentID
                    drD("AcAccountJobID") = tmpSalesOrderD.AcAccountJobID
                    drD("AcDocumentChannelID") = If(tmpSalesOrderD.AcDocumentChannelID Is Nothing, DBNull.Value, tmpSalesOrderD.AcDocumentChannelID)
                    drD("AcDocumentChannelStoreID") = If(tmpSalesOrderD.AcDocumentChannelStoreID Is Nothing, DBNull.Value, tmpSalesOrderD.AcDocumentChannelStoreID)
                    drD("AcDocumentChannelOrderID") = If(tmpSalesOrderD.AcDocumentChannelOrderID Is Nothing, DBNull.Value, tmpSalesOrderD.AcDocumentChannelOrderID)
                    drD("AcDocumentChannelOrderItemID") = If(tmpSalesOrderD.AcDocumentChannelOrderItemID Is Nothing, DBNull.Value, tmpSalesOrderD.AcDocumentChannelOrderItemID)
                    ' Line salesman order: the line's own value, else the header salesman, else
                    ' "NA". Lines from DoCalculate always arrive with an empty salesman, so they
                    ' take the header's.
                    drD("AcSalesmanID") = If(Not String.IsNullOrEmpty(tmpSalesOrderD.AcSalesmanID), tmpSalesOrderD.AcSalesmanID, If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcSalesmanID), "NA", paramMyAcCusInvoiceM.AcSalesmanID))
                    ' An empty second salesman is saved as an empty string. Only Nothing would
                    ' become DBNull.
                    drD("AcSalesmanID02") = If(tmpSalesOrderD.AcSalesmanID02 Is Nothing, DBNull.Value, tmpSalesOrderD.AcSalesmanID02)
                    drD("SalesmanCommissionAmount") = tmpSalesOrderD.SalesmanCommissionAmount
                    drD("SalesmanCommissionAmount02") = tmpSalesOrderD.SalesmanCommissionAmount02
                    drD("AcTariffID") = If(tmpSalesOrderD.AcTariffID Is Nothing, DBNull.Value, tmpSalesOrderD.AcTariffID)
                    drD("AcDocumentMarketplaceOrderID") = If(tmpSalesOrderD.AcDocumentMarketplaceOrderID Is Nothing, DBNull.Value, tmpSalesOrderD.AcDocumentMarketplaceOrderID)
                    drD("AcDocumentMarketplaceChannelName") = If(tmpSalesOrderD.AcDocumentMarketplaceChannelName Is Nothing, DBNull.Value, tmpSalesOrderD.AcDocumentMarketplaceChannelName)
                    drD("StockBarcode") = If(tmpSalesOrderD.StockBarcode Is Nothing, DBNull.Value, tmpSalesOrderD.StockBarcode)
                    drD("ItemRemark3") = If(tmpSalesOrderD.ItemRemark3 Is Nothing, DBNull.Value, tmpSalesOrderD.ItemRemark3)
                    drD("AcEInvoiceItemClassificationID") = If(tmpSalesOrderD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, tmpSalesOrderD.AcEInvoiceItemClassificationID)
                    ' Written without a Nothing test. DoCalculate derives it from ItemRemark1,
                    ' which comes from ToString and so is never Nothing.
                    drD("EInvoiceItemDescription") = tmpSalesOrderD.EInvoiceItemDescription
                    drD("EInvoiceItemUnitPrice") = tmpSalesOrderD.EInvoiceItemUnitPrice
                    drD("AcEInvoiceItemTaxTypeID") = tmpSalesOrderD.AcEInvoiceItemTaxTypeID
                    drD("EInvoiceItemTaxRate") = tmpSalesOrderD.EInvoiceItemTaxRate
                    drD("EInvoiceItemTaxAmount") = tmpSalesOrderD.EInvoiceItemTaxAmount
                    drD("EInvoiceItemTaxExemptionDetails") = If(tmpSalesOrderD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, tmpSalesOrderD.EInvoiceItemTaxExemptionDetails)
                    drD("EInvoiceItemAmountExemptedFromTax") = tmpSalesOrderD.EInvoiceItemAmountExemptedFromTax
                    drD("EInvoiceItemSubTotal") = tmpSalesOrderD.EInvoiceItemSubTotal
                    drD("EInvoiceItemTotalExcludingTax") = tmpSalesOrderD.EInvoiceItemTotalExcludingTax
                    drD("EInvoiceItemQuantity") = tmpSalesOrderD.EInvoiceItemQuantity
                    drD("EInvoiceItemMeasurement") = If(tmpSalesOrderD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, tmpSalesOrderD.EInvoiceItemMeasurement)
                    drD("EInvoiceItemDiscountRate") = tmpSalesOrderD.EInvoiceItemDiscountRate
                    drD("EInvoiceItemDiscountAmount") = tmpSalesOrderD.EInvoiceItemDiscountAmount
                    drD("EInvoiceItemFeeChargeRate") = tmpSalesOrderD.EInvoiceItemFeeChargeRate
                    drD("EInvoiceItemFeeChargeAmount") = tmpSalesOrderD.EInvoiceItemFeeChargeAmount
                    drD("EInvoiceItemProductTariffCode") = If(tmpSalesOrderD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, tmpSalesOrderD.EInvoiceItemProductTariffCode)
                    drD("AcEInvoiceItemOriginCountryID") = If(tmpSalesOrderD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, tmpSalesOrderD.AcEInvoiceItemOriginCountryID)
                    drD("AcINCardPointExemptID") = If(tmpSalesOrderD.AcINCardPointExemptID Is Nothing, DBNull.Value, tmpSalesOrderD.AcINCardPointExemptID)

                    ' Each line row is marked Added, so Update issues one INSERT per line.
                    dt_CusInvoiceD.Rows.Add(drD)
                Next

                ' The header is inserted before its lines. The two updates share one transaction,
                ' so a failure on the lines leaves no header saved.
                myConnection.Open()
                Using myTransaction As SqlTransaction = myConnection.BeginTransaction()
                    ' The builder-generated INSERT commands take their connection and transaction
                    ' from the SelectCommand when Update runs, so both updates join myTransaction.
                    da_CusInvoiceM.SelectCommand.Transaction = myTransaction
                    da_CusInvoiceD.SelectCommand.Transaction = myTransaction
                    ' The header insert runs first, so the lines inserted next find their header
                    ' row inside the same transaction.
                    da_CusInvoiceM.Update(dt_CusInvoiceM)
                    da_CusInvoiceD.Update(dt_CusInvoiceD)
                    ' If either Update throws, Commit is never reached, and disposing the
                    ' transaction at End Using rolls back both inserts.
                    myTransaction.Commit()
                End Using

            End Using

            ' Reached only after the commit, so True means the header and all its lines are saved.
            tmpSuccess = True

        Catch ex As Exception
            ' Only the message is kept. DoSyncData raises it as a new exception, which ends the
            ' run.
            paramError = ex.Message
            tmpSuccess = False
        End Try

        Return tmpSuccess
    End Function

    ''' <summary>
    ''' Calls pfPostCusInvoiceEInvoice for one saved document number on its own connection. Any
    ''' exception, whether from opening the connection or from the procedure, makes it return False
    ''' with the message in paramError.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusInvoiceM As Models.AcCusInvoiceM,
                                ByRef paramError As String) As Boolean
        Dim tmpSuccess As Boolean = False

        Try

            ' Runs on its own connection after the save has committed.
            Using mycon As New SqlConnection(myDBConnection.DBConnectionString)
                ' Opened explicitly because ExecuteNonQuery needs an open connection.
                mycon.Open()
                ' The document number is passed as a SQL parameter, not as text inside the
                ' command.
                Dim tmpCommand As New SqlCommand($"EXEC pfPostCusInvoiceEInvoice @AcCusInvoiceMID", mycon)
                ' A text command running EXEC with one argument, so the value reaches the
                ' procedure's first parameter by position.
                tmpCommand.CommandType = CommandType.Text
                ' 600 seconds, ten minutes, against SqlCommand's default of 30.
                tmpCommand.CommandTimeout = 600

                ' The name is given without "@", which SqlClient accepts. The value's type is
                ' inferred from the String, so it is sent as NVarChar.
                tmpCommand.Parameters.AddWithValue("AcCusInvoiceMID", paramMyAcCusInvoiceM.AcCusInvoiceMID)

                ' The rows-affected count is ignored. Success means only that the procedure raised
                ' no error.
                tmpCommand.ExecuteNonQuery()

                ' On success the connection is closed here. If ExecuteNonQuery throws, End Using
                ' still disposes the connection.
                mycon.Close()
            End Using

            ' Reached only when the procedure ran without raising an error.
            tmpSuccess = True
        Catch ex As Exception
            paramError = ex.Message
            tmpSuccess = False
        End Try

        Return tmpSuccess

    End Function

    ''' <summary>
    ''' Lists the columns a file must have before any row is read, including every column read
    ''' later, so a file without one goes to Error.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        ' The order of these names sets the order in which missing columns are reported.
        With FExpectedColumnList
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
            ' A file without this column goes to Error before any document is built. A zero value
            ' in it is handled later in DoCalculate.
            .Add("Currency Rate")
            .Add("Salesman ID")
            .Add("TERMS")
            .Add("Document Reference")
            .Add("Document Remark")
            .Add("Tax")
            ' TaxInclusive and TaxAmt are read for every line, so a file needs these columns even
            ' when none of its items are taxed.
            .Add("TaxInclusive")
            .Add("TaxAmt")
        End With
    End Sub

    ''' <summary>
    ''' Collects the name of every expected column missing from the first table and returns True
    ''' only when none is missing. Names match without regard to case.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim tmpSuccess As Boolean = False

        Try
            ' Counts the missing names and always matches the number of entries this call adds to
            ' paramColumnsNotFound.
            Dim tmpNotFoundCounter As Integer = 0

            For Each columnA As String In FExpectedColumnList
                ' IndexOf returns -1 when the collection has no column of that name.
                If dsExcelImported.Tables(0).Columns.IndexOf(columnA) < 0 Then
                    tmpNotFoundCounter += 1
                    ' Added to the caller's list, so the caller sees the missing names even though
                    ' the function returns False.
                    paramColumnsNotFound.Add(columnA)
                End If
            Next

            ' The file passes only when every expected name was found.
            If tmpNotFoundCounter = 0 Then
                tmpSuccess = True
            Else
                tmpSuccess = False
            End If

        Catch ex As Exception
            ' Any exception, such as a null DataSet or one with no tables, returns False, and the
            ' missing-column list may then be empty.
            tmpSuccess = False
        End Try

        ' False either when columns are missing or when an exception was caught, and the caller
        ' treats both the same way.
        Return tmpSuccess

    End Function

End Class
