Imports System.Data.SqlClient

''' <summary>
''' Imports customer invoices from spreadsheet files in ImportPath. For each file it checks columns,
''' then locations, then customers, then builds, saves and posts one invoice per Document Number.
''' Files that fail the column check move to Error. Files that get through the document loop are
''' copied to Processed.
''' </summary>
Public Class SmartIntegrationTaskRun_DORVITIA_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Adds nothing of its own around the base call: the trigger method is passed through
    ''' unchanged, and all work particular to this task lives in the DoSyncData override below,
    ''' together with the helper functions it calls to build, save and post each invoice.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Replaced with a new connection at the start of DoSyncData. Customer lookups in DoCalculate
    ''' use this field.
    ''' </summary>
    Private myConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Filled by DoInit_ExpectedColumnList at the start of DoSyncData and read only by
    ''' IsValidExcelColumns, which needs it filled first; with an empty list every sheet would pass
    ''' the column check.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' Set by DoCalculate when a date or amount of the invoice does not convert.
    ''' </summary>
    Private isHasError As Boolean = False

    ''' <summary>
    ''' The constructor sets only the task identifier. ImportPath, FileFormatFileName, AcCompanyID
    ''' and myDBConnection are not assigned here; DoSyncData reads them as inherited members, so
    ''' they must hold their values before a run starts, or the folder listing and the connection
    ''' setup there will fail.
    ''' </summary>
    Sub New()
        MyBase.New()

        ' Identifies this task to the base class.
        Me.AcIntegrationTaskMID = IntegrationTaskEnum.DORVITIA_IMPORT_CUS_INVOICE
    End Sub

    ''' <summary>
    ''' Drives the import. Each file is read, its identifier text trimmed and its header checked,
    ''' then every location and every customer it names is checked before any write. Salesmen and
    ''' terms are then passed on, and each distinct Document Number not yet stored is built by
    ''' DoCalculate, inserted by DoSaveToDatabase and posted by DoPostingTransaction, in that order.
    ''' The run-wide vErrorExist decides the final SyncStatus, while the per-file vSkipFile decides
    ''' whether the source file is deleted after its copy to Processed.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim vCurrDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim vRowCount As Integer = 0
        Dim vFolderPath As String = ""

        ' Must run before the first file is checked, because IsValidExcelColumns compares each
        ' sheet's header against FExpectedColumnList; with an empty list a sheet missing a column
        ' would pass, and the gap would only surface later as an exception from a DataView that
        ' ends the whole run.
        DoInit_ExpectedColumnList()

        ' Built from the same connection string that DoSaveToDatabase and DoPostingTransaction use
        ' for their own connections. This instance is handed to the company settings object just
        ' below, so the settings and each AcCustomer lookup share it, while the inserts and the
        ' posting never use it.
        myConnection = New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)

        ' One settings instance serves every document in the run and supplies the account numbers
        ' and supplier e-invoice details.
        Dim myCompanySystemSetting As New SmartCompanySystemSetting(Me.AcCompanyID, myConnection)

        ' Created once per run from the company and the connection object. DoCalculate reads only
        ' its EInvoiceVersion, so every invoice built in one run carries the same version value.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, myDBConnection)


        ' Everything from listing the folder to moving the last file sits inside this Try. An
        ' exception anywhere, such as a missing import folder, a Document Number cell the reader
        ' typed as a number, or a failed save or post, abandons the remaining files and lands in
        ' the Catch at the end with SyncStatus Failed.
        Try
            ' Run-wide flag, set by any column, location, customer, duplicate, conversion or
            ' file-move problem and never cleared inside the loop. One bad file therefore makes
            ' the whole run end as Failed, even when every later file imports without trouble.
            Dim vErrorExist As Boolean = False

            Dim vSmartIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)
            ' vFilePathCount is the one-based position shown in the progress text, and
            ' vTotalFileCount the number of matching files; with three files the messages read
            ' [1/3], [2/3] and [3/3], formatted with n0 so large counts get group separators.
            Dim vFilePathCount As Integer = 0
            Dim vTotalFileCount As Integer = 0

            ' Error and Processed are subfolders of the import folder. TopDirectoryOnly keeps
            ' files already moved there from being read again.
            Dim vFolder As String = Me.ImportPath
            ' FileFormatFileName is used as the GetFiles search pattern, so it can contain the
            ' usual * and ? wildcards; a plain name without wildcards matches at most that one
            ' file in the import folder.
            Dim vFilter As String = Me.FileFormatFileName
            Dim vErrorFolder As String = IO.Path.Combine(vFolder, "Error")
            Dim vProcessedFolder As String = IO.Path.Combine(vFolder, "Processed")
            ' GetFiles throws when the import folder does not exist or cannot be read. The
            ' exception goes to the outer Catch, so the run ends Failed before any file is opened
            ' and without creating the Error or Processed folders.
            Dim vFileArr As String() = IO.Directory.GetFiles(vFolder, vFilter, IO.SearchOption.TopDirectoryOnly)

            ' Files are handled in sorted path order using the default culture comparison. Names
            ' that sort by sequence are imported in that order.
            Array.Sort(vFileArr)

            ' The count is taken once, before any file is moved, so it stays fixed for the run; it
            ' feeds both the progress bar maximum and the total in each [n/total] message.
            vTotalFileCount = vFileArr.Length
            ' With no matching files the loop does not run, and the run ends with Success.
            pbarMaster.Properties.Maximum = vTotalFileCount

            ' Reset so a repeated run starts from an empty bar. The bar advances once per file
            ' before the file is read, so a file that later fails or is skipped still moves it
            ' forward, and the bar reaches its maximum after the last file.
            pbarMaster.Position = 0
            For Each vFilePath In vFileArr
                ' Status is reset per file, so a location or customer failure in one file does not
                ' skip the next.
                SyncStatus = SyncStatusEnum.Success
                ' Per-file flag that keeps the source file in the import folder after its copy to
                ' Processed. Only a duplicate Document Number within the sheet or a date or amount
                ' that does not convert sets it; it starts False for every file.
                Dim vSkipFile As Boolean = False
                vFilePathCount += 1
                vRowCount += 1

                ' The same text is shown in the label and sent to DoAddLog, so the log records
                ' exactly what the operator saw for each file, including its full path.
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", vFilePath, vFilePathCount.ToString("n0"), vTotalFileCount.ToString("n0"))
                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1
                ' The loop runs on the UI thread; DoEvents lets the label and progress bar repaint
                ' between files and documents.
                Application.DoEvents()

                ' Buffer for this file's column-failure message only. It is passed to DoAddLog
                ' once complete, while SyncErrorLog receives the same lines one by one, so both
                ' logs carry the full list of missing columns.
                Dim vErrorLog As New Text.StringBuilder

                ' A new reader for every file, so no rows or tables from the previous sheet can
                ' carry over into this one.
                Dim objExcel As New SmartExcelLib

                ' The file is read into memory before any check runs. Every step below uses only
                ' the first table of DatasetForProcessing; any further tables the reader returns
                ' are never looked at.
                objExcel.DoImportFile(vFilePath, True)

                Dim vDataSet As DataSet = objExcel.DatasetForProcessing


                ' Skipping the trim when no table came back is enough here, because such a dataset
                ' is turned away by the column check that follows and never reaches the steps that
                ' read rows.
                If vDataSet IsNot Nothing AndAlso vDataSet.Tables.Count > 0 Then
                    ' These names must match the sheet's headers for trimming to apply. The
                    ' Contains test inside the loop is needed because this runs before the column
                    ' check, so a sheet lacking one of them must not throw here but be reported
                    ' there instead.
                    Dim identifierColumns As String() = {"Document Number", "Customer ID", "CompanyName", "Salesman ID", "TERMS", "Document Reference", "Document Remark", "Location ID", "Stock ID", "Item Remark 1", "UOM ID", "Classification"}
                    ' Trim the excel values
                    With vDataSet.Tables(0)
                        ' Only the text identifier columns are trimmed, so the distinct lists and
                        ' the row filter treat "A1 " and "A1" as one value. Document Date and the
                        ' numeric columns are left as read. This runs only when the reader
                        ' returned at least one table.
                        For Each vRow As DataRow In .Rows
                            For Each vColumnName As String In identifierColumns
                                ' IsDBNull leaves empty cells as DBNull instead of turning them
                                ' into empty strings. Later ToString calls still give an empty
                                ' string for them, and the Field(Of String) queries used for
                                ' salesmen, terms and document numbers still return Nothing.
                                If .Columns.Contains(vColumnName) AndAlso Not IsDBNull(vRow(vColumnName)) Then
                                    ' Writing back changes the shared table in place, so the
                                    ' header view, the line view and DoCalculate all read the same
                                    ' trimmed text, and the trimmed Customer ID is what AcCustomer
                                    ' is later loaded with.
                                    vRow(vColumnName) = vRow(vColumnName).ToString.Trim
                                End If
                            Next
                        Next
                    End With

                End If

                ' Collects each missing header name in the order of FExpectedColumnList; it is
                ' filled only by IsValidExcelColumns and read only for the error message below.
                Dim vInvalidColumns As New List(Of String)
                ' When the file could not be read, vDataSet is Nothing and IsValidExcelColumns
                ' returns False through its Catch. The file then moves to Error with the header
                ' message but possibly no column names listed.
                If Not IsValidExcelColumns(vDataSet, vInvalidColumns) Then
                    vErrorLog.AppendLine()
                    ' The header line names the file and the missing columns follow one per line
                    ' in FExpectedColumnList order, for example SEQ and then Tax for a sheet
                    ' lacking both. The blank line before each block separates files in both logs.
                    vErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", vFilePath, vbCrLf))
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", vFilePath, vbCrLf))

                    For Each vColumn As String In vInvalidColumns
                        vErrorLog.AppendLine(String.Format("{0}", vColumn))
                        SyncErrorLog.AppendLine(String.Format("{0}", vColumn))
                    Next

                    DoAddLog(vErrorLog.ToString)

                    ' The Error folder is created only when first needed, so a run without bad
                    ' sheets leaves none behind; CreateDirectory also makes any missing parent
                    ' folders.
                    If Not IO.Directory.Exists(vErrorFolder) Then IO.Directory.CreateDirectory(vErrorFolder)
                    Try
                        ' Copy with overwrite then Delete. A file of the same name already in
                        ' Error is replaced. If Delete fails, the file exists in both folders and
                        ' the message goes to SyncErrorLog.
                        IO.File.Copy(vFilePath, IO.Path.Combine(vErrorFolder, IO.Path.GetFileName(vFilePath)), True)
                        IO.File.Delete(vFilePath)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", vErrorFolder, ex.Message))
                    End Try

                    ' Column failures set the run flag but leave SyncStatus at Success for this
                    ' file; Continue For goes straight to the next file, so nothing is checked,
                    ' saved or copied to Processed for this one.
                    vErrorExist = True
                    Continue For
                End If


                '<--- Check if Location ID is exists.
                Dim vLocationID As String = ""
                ' Get distinct values for Location ID
                Dim vDistinctLocationID As DataTable = New DataView(vDataSet.Tables(0)).ToTable(True, "Location ID")

                ' Holds one line per unknown Location ID for SyncErrorLog, which receives the
                ' block only after the loop and only when at least one location is missing;
                ' DoAddLog gets each line as soon as it is found.
                Dim vLocationSB As New Text.StringBuilder

                ' To store unique errors
                For Each vportRow As DataRow In vDistinctLocationID.Rows
                    ' ToTable(True, ...) returned one row per distinct value, so each location is
                    ' looked up once however many rows use it; for example 50 rows over two
                    ' locations give two lookups. An empty cell becomes an empty string and is
                    ' looked up as such.
                    vLocationID = vportRow("Location ID").ToString()

                    ' Check if the Location ID exists
                    Dim vIsLocationIDExists As Boolean = SmartIntegrationLib.IsLocationExists(vLocationID, Me.myDBConnection)
                    ' Every unknown Location ID in the file is logged before the file is skipped,
                    ' not just the first. A file skipped here is not moved and is read again on
                    ' the next run.
                    If Not vIsLocationIDExists Then
                        DoAddLog(String.Format("Location ID: {0} not found.", vLocationID))
                        vLocationSB.AppendLine(String.Format("Location ID: {0} not found.", vLocationID))
                        ' The check after the loop reads SyncStatus rather than a local flag; that
                        ' works only because SyncStatus was reset to Success at the top of this
                        ' file's iteration, so an earlier file's failure cannot carry into this
                        ' one.
                        SyncStatus = SyncStatusEnum.Failed

                    End If
                Next

                ' Check if there are any errors and skip this file
                If SyncStatus = SyncStatusEnum.Failed Then
                    ' The file is neither moved nor deleted, so once the missing location has been
                    ' added, the same file is picked up again on the next run without anyone
                    ' moving it back.
                    vErrorExist = True
                    SyncErrorLog.Append(vLocationSB.ToString)
                    Continue For
                End If


                '<--- Check if Customer ID is exists.
                Dim vCustomerID As String = ""
                ' Get distinct values for Customer ID
                Dim vDistinctCustomerID As DataTable = New DataView(vDataSet.Tables(0)).ToTable(True, "Customer ID")
                ' Same scheme as for locations: one line per unknown customer, logged at once and
                ' appended to SyncErrorLog only when at least one is missing.
                Dim vCustomerSB As New Text.StringBuilder

                ' To store unique errors
                For Each vCustomerRow As DataRow In vDistinctCustomerID.Rows
                    ' Customers are checked only after every location passed, so a file with both
                    ' an unknown location and an unknown customer reports only the location on
                    ' this run and the customer on the next.
                    vCustomerID = vCustomerRow("Customer ID").ToString()

                    ' Check if the Customer ID exists
                    Dim vIsCustomerIDExists As Boolean = SmartIntegrationLib.IsExists_AcCustomerID(vCustomerID, Me.myDBConnection)
                    ' As with locations, every unknown Customer ID is logged first. A file skipped
                    ' here stays in the import folder.
                    If Not vIsCustomerIDExists Then
                        DoAddLog(String.Format("Customer ID: {0} not found.", vCustomerID))
                        vCustomerSB.AppendLine(String.Format("Customer ID: {0} not found.", vCustomerID))
                        SyncStatus = SyncStatusEnum.Failed

                    End If
                Next

                ' Check if there are any errors and skip this file
                If SyncStatus = SyncStatusEnum.Failed Then
                    ' The location and customer checks both finish before any database call for
                    ' the file, so a file turned away here has passed no salesman or term codes on
                    ' and created no invoice.
                    vErrorExist = True
                    SyncErrorLog.Append(vCustomerSB.ToString)
                    Continue For
                End If



                ' Field(Of String) requires Salesman ID, TERMS and Document Number to hold text. A
                ' column the reader typed as a number throws InvalidCastException and ends the
                ' run. Salesman and term codes are passed once per file, before any document of
                ' the file is built.
                SmartIntegrationLib.DoAddSalesmans((From row As DataRow In vDataSet.Tables(0).Rows
                                                    Select row.Field(Of String)("Salesman ID")).Distinct.ToList, Me.myDBConnection)

                ' The list holds every distinct TERMS of the file, including those of documents
                ' later skipped as already existing or duplicated; an empty cell contributes
                ' Nothing to the list rather than an empty string.
                SmartIntegrationLib.DoAddTerms((From row As DataRow In vDataSet.Tables(0).Rows
                                                Select row.Field(Of String)("TERMS")).Distinct.ToList, Me.myDBConnection)

                ' Each distinct Document Number becomes one invoice. All rows sharing it are its
                ' lines.
                Dim vDocumentNumberArr As List(Of String) = (From row As DataRow In vDataSet.Tables(0).Rows
                                                             Select row.Field(Of String)("Document Number")).Distinct.ToList()

                ' Declared outside the loop because the For Each below uses it as its loop
                ' variable.
                Dim vDocumentNumber As String = ""


                Dim vProcessIndexProduct As Integer = 0
                ' Counts distinct document numbers, not rows: a file of 10 rows over 3 numbers
                ' shows [1/3] to [3/3] in the progress text.
                Dim vTotalProduct As Integer = vDocumentNumberArr.Count

                ' Each document is saved and posted on its own, so if one throws part way through
                ' the file, the documents before it stay stored and posted while the rest wait,
                ' with the file, for the next run.
                For Each vDocumentNumber In vDocumentNumberArr
                    vProcessIndexProduct += 1

                    lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", vDocumentNumber, vProcessIndexProduct.ToString("n0"), vTotalProduct.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    Application.DoEvents()

                    ' Existence is checked by Document Number only, before any row of the document
                    ' is read. A number already in AcCusInvoiceM is skipped whole, including a
                    ' document saved in an earlier run whose posting did not complete.
                    If Not SmartIntegrationLib.IsExists_AcCusInvoiceMID(vDocumentNumber, Me.myDBConnection) Then
                        DoAddLog(String.Format("Creating New Document: {0}", vDocumentNumber))
                        Application.DoEvents()

                        ' The view is filtered to this document's rows only. The generated filter
                        ' string is kept in vSqlCommand for the line view below.
                        Dim vProductDetailDataRows As DataView = New DataView(vDataSet.Tables(0))
                        ' Create SQLCommand for the filter string purpose only.
                        Dim vSqlCommand As SymeTra = New SymeTra("[Document Number] = @DocumentNumber#s")
                        vSqlCommand.SetParameter("DocumentNumber", vDocumentNumber, True)
                        ' The filter keeps only rows whose trimmed Document Number equals this one
                        ' exactly; rows of other documents in the same sheet are not visible
                        ' through this view.
                        vProductDetailDataRows.RowFilter = vSqlCommand.GenerateScript(False)

                        ' Only header columns are projected here; the item columns come later from
                        ' a second view over the same filter, so this table decides the header and
                        ' nothing about the lines.
                        Dim vProductDetailColumn As String() = {"Document Date", "Document Number", "Customer ID", "CompanyName", "Salesman ID", "TERMS", "Document Reference", "Document Remark", "Location ID"}
                        ' ToTable(False, ...) keeps every matching row, one per sheet line of the
                        ' document, so a three-line invoice gives three rows here before the
                        ' grouping reduces them.
                        Dim vProductDetailTable As DataTable = vProductDetailDataRows.ToTable(False, vProductDetailColumn)


                        ' Rows are grouped on Document Date plus Document Number, keeping the
                        ' first row of each group. Two rows of INV1 with different dates give two
                        ' groups and the document is skipped below. Two rows with the same date
                        ' give one group, so that row's customer, salesman, terms and location are
                        ' used for the whole document.
                        Dim vDocumentNumberGroupArr As IEnumerable(Of DataRow) =
                            vProductDetailTable.AsEnumerable().GroupBy(Function(row) New With {Key .DocumentDate = row.Item("Document Date"), Key .DocumentNumber = row.Item("Document Number")}).Select(Function(grp) grp.First)

                        ' CopyToDataTable throws InvalidOperationException when the filter matched
                        ' no row. This ends the run through the outer Catch.
                        vProductDetailTable = vDocumentNumberGroupArr.CopyToDataTable

                        ' A skipped duplicate sets vErrorExist and vSkipFile, so the run ends as
                        ' Failed and this file is copied to Processed but also left in the import
                        ' folder. On the next run, documents already saved are skipped by the
                        ' existence check and only the rest are retried.
                        If vProductDetailTable.Rows.Count > 1 Then
                            DoAddLog("----------------------------------------------------------------------------------------------------")
                            ' The message reaches the job log only, not SyncErrorLog, so the error
                            ' summary of the Failed run does not name the duplicated number; the
                            ' job log is where to find it.
                            DoAddLog(String.Format("Record skipped due to Duplicate Document Number within the Excel: {0}", vDocumentNumber))
                            DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)

                            Application.DoEvents()

                            vErrorExist = True
                            vSkipFile = True
                            Continue For
                        End If

                        ' After the row-count check this loop always runs exactly once, for the
                        ' single remaining header row.
                        For Each vDebitNoteHeaderRow As DataRow In vProductDetailTable.Rows

                            ' The date is read here as plain text only for the log line;
                            ' DoCalculate parses the same cell against a strict format and fails
                            ' the invoice if it does not match.
                            Dim vCusInvoiceMDate As String = vDebitNoteHeaderRow("Document Date").ToString
                            Dim vCusInvoiceMCusCode As String = vDebitNoteHeaderRow("Customer ID").ToString
                            Dim vCusInvoiceMSalesManCode As String = vDebitNoteHeaderRow("Salesman ID").ToString
                            Dim vCusInvoiceMTerm As String = vDebitNoteHeaderRow("TERMS").ToString
                            Dim vDocumentReference As String = vDebitNoteHeaderRow("Document Reference").ToString
                            Dim vDocumentRemark As String = vDebitNoteHeaderRow("Document Remark").ToString


                            DoAddLog(String.Format("Document Date: {0}", vCusInvoiceMDate))
                            DoAddLog(String.Format("Customer ID : {0}", vCusInvoiceMCusCode))
                            DoAddLog(String.Format("Salesman ID : {0}", vCusInvoiceMSalesManCode))
                            DoAddLog(String.Format("AcTerm ID : {0}", vCusInvoiceMTerm))
                            DoAddLog(String.Format("Document Reference : {0}", vDocumentReference))
                            DoAddLog(String.Format("Document Remark : {0}", vDocumentRemark))
                            Application.DoEvents()


                            Dim vCusInvoiceDDataRows As DataView = New DataView(vDataSet.Tables(0))
                            ' The same generated filter as the header view is reused, so the lines
                            ' are exactly the rows that produced the header.
                            vCusInvoiceDDataRows.RowFilter = vSqlCommand.GenerateScript(False)


                            ' DoCalculate reads these columns by name, so their order here does
                            ' not matter; each must still exist in the sheet, which the column
                            ' check guaranteed before any document was read.
                            Dim vCusInvoiceDColumn As String() = {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "Tax", "TaxInclusive", "TaxAmt", "Amount", "Classification"}

                            ' Unlike the header table this one is not grouped, so every sheet row
                            ' of the document becomes one invoice line, repeated rows included;
                            ' two identical rows give two identical lines.
                            Dim vCusInvoiceDTable As DataTable = vCusInvoiceDDataRows.ToTable(False, vCusInvoiceDColumn)

                            ' Numbers the log entries from 1. DoCalculate keeps its own counter
                            ' over the same rows in the same order, so the saved ItemNo matches
                            ' the Item No in the log.
                            Dim vItemCounter As Integer = 0
                            For Each vDebitNoteDetailRow As DataRow In vCusInvoiceDTable.Rows
                                vItemCounter += 1
                                Dim vActCode As String = vDebitNoteDetailRow("Stock ID").ToString
                                Dim vStockUOMID As String = vDebitNoteDetailRow("UOM ID").ToString
                                Dim vItemRemark1 As String = vDebitNoteDetailRow("Item Remark 1").ToString
                                Dim vQuantity As Decimal = 0
                                Dim vUnitPrice As Decimal = 0
                                Dim vDiscount As Decimal = 0
                                ' Tax is logged as the sheet holds it; DoCalculate reads it too,
                                ' but the saved line does not use it.
                                Dim vTax As String = vDebitNoteDetailRow("Tax").ToString
                                Dim vTaxInclusive As Integer = 0
                                Dim vTaxAmount As Decimal = 0
                                Dim vNetAmount As Decimal = 0
                                Dim vClassification As String = vDebitNoteDetailRow("Classification").ToString


                                ' These conversions exist only for the log lines below, but they
                                ' run before DoCalculate. A cell that cannot convert logs its
                                ' message here, and DoCalculate fails the invoice on it.
                                Try
                                ' The first cell that fails ends this Try, so the remaining values
                                ' of the same row stay 0 in the log even when valid; a bad
                                ' TaxInclusive, for example, leaves TaxAmt, Quantity, Unit Price,
                                ' Discount and Amount logged as 0.
                                If Not String.IsNullOrEmpty(vDebitNoteDetailRow("TaxInclusive").ToString) Then vTaxInclusive = Convert.ToInt32(vDebitNoteDetailRow("TaxInclusive"))
                                If Not String.IsNullOrEmpty(vDebitNoteDetailRow("TaxAmt").ToString) Then vTaxAmount = Convert.ToDecimal(vDebitNoteDetailRow("TaxAmt"))

                                If Not String.IsNullOrEmpty(vDebitNoteDetailRow("Quantity").ToString) Then vQuantity = Convert.ToDecimal(vDebitNoteDetailRow("Quantity"))
                                If Not String.IsNullOrEmpty(vDebitNoteDetailRow("Unit Price").ToString) Then vUnitPrice = Convert.ToDecimal(vDebitNoteDetailRow("Unit Price"))
                                If Not String.IsNullOrEmpty(vDebitNoteDetailRow("Discount").ToString) Then vDiscount = Convert.ToDecimal(vDebitNoteDetailRow("Discount"))
                                ' Amount is read only for this log. DoCalculate works out line
                                ' totals from quantity, unit price, discount and TaxAmt and never
                                ' reads the Amount column, so an Amount that disagrees with them
                                ' does not change the invoice.
                                If Not String.IsNullOrEmpty(vDebitNoteDetailRow("Amount").ToString) Then vNetAmount = Convert.ToDecimal(vDebitNoteDetailRow("Amount"))
                                Catch exLog As Exception
                                    ' Only the exception text is logged and no flag is set here. A
                                    ' bad Amount goes no further than this log line, since
                                    ' DoCalculate never reads that column.
                                    DoAddLog(exLog.Message)
                                End Try

                                DoAddLog(String.Format("   Item No: {0}", vItemCounter.ToString))
                                DoAddLog(String.Format("   Stock ID: {0}", vActCode))
                                DoAddLog(String.Format("   UOM ID: {0}", vStockUOMID))
                                DoAddLog(String.Format("   Item Remark 1 : {0}", vItemRemark1))
                                ' N0 shows the quantity rounded to a whole number in the log only;
                                ' 2.5 is logged as 3 while the invoice keeps 2.5.
                                DoAddLog(String.Format("   Quantity : {0}", vQuantity.ToString("N0")))
                                ' N2 shows two decimals with group separators in the current
                                ' culture, e.g. 1234.5 is logged as 1,234.50 under an English
                                ' culture.
                                DoAddLog(String.Format("   Unit Price : {0}", vUnitPrice.ToString("N2")))
                                DoAddLog(String.Format("   Discount : {0}", vDiscount.ToString("N2")))
                                DoAddLog(String.Format("   Tax : {0}", vTax))
                                DoAddLog(String.Format("   TaxAmt : {0}", vTaxAmount.ToString("N2")))
                                DoAddLog(String.Format("   Amount : {0}", vNetAmount.ToString("N2")))
                                DoAddLog(String.Format("   Classification : {0}", vClassification))

                                Application.DoEvents()

                            Next


                            ' Create new Cus Invoice object

                            Dim vAcCusInvoiceM As New SmartAcc.DynaMod.Models.AcCusInvoiceM
                            ' Placeholders only; DoCalculate replaces both through its ByRef
                            ' parameters once its single header row is processed.
                            Dim vAcCusInvoiceD As New List(Of SmartAcc.DynaMod.Models.AcCusInvoiceD)

                            ' Calculate the total
                            Dim vCalculationErrorMessage As String = String.Empty
                            ' If DoCalculate, DoSaveToDatabase or DoPostingTransaction fails, the
                            ' Throw jumps to the outer Catch and ends the whole run. Documents
                            ' saved before it stay saved. The current file is neither copied nor
                            ' deleted, and later files are not read in this run. A date or
                            ' amount that does not convert skips only this invoice, as a
                            ' duplicate document number does, and goes to the error log.
                            If Not DoCalculate(vProductDetailTable, vCusInvoiceDTable, vAcCusInvoiceM, vAcCusInvoiceD, myCompanySystemSetting, myEInvoiceApiClient, vCalculationErrorMessage) Then
                                If Not isHasError Then Throw New Exception(vCalculationErrorMessage)
                                ' The shared flag is cleared at once so the next document's
                                ' DoCalculate starts from False; left set, a later unrelated
                                ' exception would also be treated as a skippable conversion
                                ' failure instead of ending the run.
                                isHasError = False
                                DoAddLog(vCalculationErrorMessage)
                                ' SyncErrorLog gets the document number before the message, for
                                ' example "INV1: " followed by the exception text, so the summary
                                ' shows which invoice failed; the job log gets the bare message.
                                SyncErrorLog.AppendLine(String.Format("{0}: {1}", vDocumentNumber, vCalculationErrorMessage))
                                vErrorExist = True
                                vSkipFile = True
                                ' Continue For here continues the innermost loop, the one over the
                                ' single header row, which then ends; control returns to the next
                                ' Document Number, not to the next file.
                                Continue For
                            End If

                            lblProgress.Text = String.Format("Saving document: {0}...", vDocumentNumber)
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            ' Save the invoice to the database

                            Dim vSaveError As String = String.Empty

                            If Not DoSaveToDatabase(vAcCusInvoiceM, vAcCusInvoiceD, vSaveError, vProductDetailTable) Then
                                ' A failed save throws before posting, so posting is never run for
                                ' an invoice whose insert did not commit.
                                Throw New Exception(vSaveError)
                            End If

                            lblProgress.Text = String.Format("Posting document: {0}...", vDocumentNumber)
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            'Call posting here

                            Dim vPostingError As String = String.Empty
                            ' Save and post run on separate connections, so a posting failure does
                            ' not undo the insert that already committed.
                            If Not DoPostingTransaction(vAcCusInvoiceM, vPostingError) Then
                                Throw New Exception(vPostingError)
                            End If

                        Next


                    Else
                        ' Logged only: an existing document neither fails the run nor keeps the
                        ' file, so a file whose documents all exist is still copied to Processed
                        ' and deleted.
                        DoAddLog(String.Format("Record skipped due to Document already exists: {0}", vDocumentNumber))
                        Application.DoEvents()
                    End If

                Next

                ' Reached only when all documents of the file were built, saved and posted or
                ' skipped. A failure thrown earlier leaves the file where it is.
                If Not IO.Directory.Exists(vProcessedFolder) Then IO.Directory.CreateDirectory(vProcessedFolder)
                Try
                    ' Overwrite must be True because a file kept by vSkipFile is copied again on a
                    ' later run; without it that second copy would throw, and the Catch below
                    ' would mark the run Failed.
                    IO.File.Copy(vFilePath, IO.Path.Combine(vProcessedFolder, IO.Path.GetFileName(vFilePath)), True)
                    ' The source file is deleted only when vSkipFile is False. Otherwise it
                    ' stays in the import folder and is read again next run, while its copy in
                    ' Processed is overwritten.
                    If Not vSkipFile Then
                        IO.File.Delete(vFilePath)
                    End If
                Catch ex As Exception
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", vProcessedFolder, ex.Message))
                    ' SyncStatus set here is overwritten after the file loop, where vErrorExist
                    ' alone decides the final status; vErrorExist is what carries this failure
                    ' forward.
                    SyncStatus = SyncStatusEnum.Failed
                    vErrorExist = True
                    Application.DoEvents()
                End Try

            Next

            ' Needed because SyncStatus inside the loop reflects only the last file processed: a
            ' location failure in an early file followed by a clean last file would otherwise
            ' finish as Success.
            If Not vErrorExist Then
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If


        Catch ex As Exception
            ' Reached with the current file left where it is and later files unread. SyncErrorLog
            ' receives only the exception text, without the file path or document number; the job
            ' log holds the progress lines that show where the run stopped.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()

        End Try
    End Sub

    ''' <summary>
    ''' Builds one AcCusInvoiceM and its AcCusInvoiceD lines from the header table and the line
    ''' table. The caller passes exactly one header row. With more rows, each iteration replaces the
    ''' ByRef outputs and only the last one survives. On an exception the outputs keep what the
    ''' caller passed, paramError gets the message, and the result is False.
    ''' </summary>
    Private Function DoCalculate(ByVal paramCusInvoiceM As DataTable, ByVal paramCusInvoiceD As DataTable, ByRef paramAcCusInvoiceM As SmartAcc.DynaMod.Models.AcCusInvoiceM, ByRef paramAcCusInvoiceD As List(Of SmartAcc.DynaMod.Models.AcCusInvoiceD), ByVal paramCompanySetting As SmartCompanySystemSetting, ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' Stays False unless the loop completes. With an empty header table the loop does not run,
        ' the result is True and the ByRef outputs are returned as the caller passed them.
        Dim vResult As Boolean = False

        Try
            ' Every header and line built in one call share this user name and one timestamp, so
            ' CreateDate and EditDate are equal on the header and on all of its lines.
            Dim vUserID As String = "SMART"
            Dim vToday As Date = Now


            For Each vDebitNoteHeaderRow As DataRow In paramCusInvoiceM.Rows

                Dim vAcCompanyID As String = Me.AcCompanyID
                ' Used as the invoice key, the e-invoice document number and each line's parent
                ' key, with no prefix or formatting added, so its length and characters must suit
                ' the AcCusInvoiceMID column.
                Dim vCusInvoiceMDocNo As String = vDebitNoteHeaderRow("Document Number").ToString
                ' Document Date must be text in exactly the form yyyy-MM-dd HH:mm:ss.fff. Any
                ' other text throws FormatException, which is returned as paramError, and the
                ' caller skips the invoice.
                Dim vCusInvoiceMDate As Date = Date.ParseExact(vDebitNoteHeaderRow("Document Date").ToString, "yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture)
                Dim vAcLocationID As String = vDebitNoteHeaderRow("Location ID").ToString
                Dim vCusInvoiceMCusCode As String = vDebitNoteHeaderRow("Customer ID").ToString
                Dim vCusInvoiceMSalesManCode As String = vDebitNoteHeaderRow("Salesman ID").ToString
                Dim vCusInvoiceMTerm As String = vDebitNoteHeaderRow("TERMS").ToString
                Dim vDocumentReference As String = vDebitNoteHeaderRow("Document Reference").ToString
                Dim vDocumentRemark As String = vDebitNoteHeaderRow("Document Remark").ToString

                Dim vAcCusInvoiceM As New SmartAcc.DynaMod.Models.AcCusInvoiceM
                Dim vAcCusInvoiceD As New List(Of SmartAcc.DynaMod.Models.AcCusInvoiceD)

                ' Local names for the parameters; the same settings and API client objects,
                ' created once in DoSyncData, serve every document of the run.
                Dim myCompanySystemSetting As SmartCompanySystemSetting = paramCompanySetting

                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                ' Ship-to and buyer e-invoice details are taken from the customer record, not from
                ' the sheet. The CompanyName column is trimmed and required but never read.
                Dim vCustomer As New SmartAcc.DynaMod.Models.AcCustomer(vCusInvoiceMCusCode, myConnection)

                vAcCusInvoiceM.AcCusInvoiceMID = vCusInvoiceMDocNo
                vAcCusInvoiceM.AcCustomerID = vCusInvoiceMCusCode
                vAcCusInvoiceM.AcLocationID = vAcLocationID
                ' Time of day is dropped; only the date is kept on the document.
                vAcCusInvoiceM.DocumentDate = vCusInvoiceMDate.Date
                vAcCusInvoiceM.AcTermID = vCusInvoiceMTerm
                vAcCusInvoiceM.AcSalesmanID = (vCusInvoiceMSalesManCode)
                ' These header totals are placeholders. All of them are recomputed from the lines
                ' after the line loop.
                vAcCusInvoiceM.DocumentItemGrossTotal = 0
                vAcCusInvoiceM.DocumentItemDiscountTotal = 0
                vAcCusInvoiceM.DocumentItemTotalPrice = 0
                vAcCusInvoiceM.DocumentDiscountType = String.Empty
                vAcCusInvoiceM.DocumentDiscountAmount = 0
                vAcCusInvoiceM.DocumentNetAmount = 0
                vAcCusInvoiceM.DocumentCentBalance = 0
                vAcCusInvoiceM.DocumentFinalAmount = 0
                ' The currency rate is fixed at 1, so every Local amount on header and lines
                ' equals its non-local amount.
                vAcCusInvoiceM.AcCurrencyID = "MYR"
                vAcCusInvoiceM.CurrencyRate = 1
                vAcCusInvoiceM.DocumentLocalItemTotalPrice = 0
                vAcCusInvoiceM.DocumentLocalDiscountAmount = 0
                vAcCusInvoiceM.DocumentLocalNetAmount = 0
                vAcCusInvoiceM.DocumentLocalCentBalance = 0
                vAcCusInvoiceM.DocumentLocalFinalAmount = 0
                ' Document Reference and Document Remark are the only free-text header fields
                ' taken from the sheet; the four extra remarks, the note and your-reference stay
                ' empty.
                vAcCusInvoiceM.RefDocumentNo = vDocumentReference
                vAcCusInvoiceM.DocumentRemark = vDocumentRemark
                vAcCusInvoiceM.ExtraRemark1 = String.Empty
                vAcCusInvoiceM.ExtraRemark2 = String.Empty
                vAcCusInvoiceM.ExtraRemark3 = String.Empty
                vAcCusInvoiceM.ExtraRemark4 = String.Empty
                vAcCusInvoiceM.DocumentNote = String.Empty
                vAcCusInvoiceM.IsCancel = "N"
                vAcCusInvoiceM.DocumentYourReference = String.Empty
                vAcCusInvoiceM.ShipToRemark = String.Empty
                vAcCusInvoiceM.ShipToShipVia = String.Empty
                ' Ship-to fields are copied from the AcCustomer loaded on myConnection, so they
                ' reflect the customer record at build time; a later change to the customer does
                ' not reach invoices already imported.
                vAcCusInvoiceM.ShipToAddress1 = vCustomer.ShipToAddress1
                vAcCusInvoiceM.ShipToAddress2 = vCustomer.ShipToAddress2
                vAcCusInvoiceM.ShipToAddress3 = vCustomer.ShipToAddress3
                vAcCusInvoiceM.ShipToAddress4 = vCustomer.ShipToAddress4
                vAcCusInvoiceM.ShipToPhone1 = vCustomer.ShipToPhone1
                vAcCusInvoiceM.ShipToPhone2 = vCustomer.ShipToPhone2
                vAcCusInvoiceM.ShipToFax = vCustomer.ShipToFax
                vAcCusInvoiceM.ShipToContact1 = vCustomer.ShipToContact1
                vAcCusInvoiceM.ShipToContact2 = vCustomer.ShipToContact2
                vAcCusInvoiceM.ShipToAttention = vCustomer.ShipToAttention
                vAcCusInvoiceM.CreateBy = vUserID
                vAcCusInvoiceM.CreateDate = vToday
                vAcCusInvoiceM.EditBy = vUserID
                vAcCusInvoiceM.EditDate = vToday
                vAcCusInvoiceM.Stamp = 0
                vAcCusInvoiceM.AcCountryID = String.Empty
                vAcCusInvoiceM.AcCompanyID = vAcCompanyID
                vAcCusInvoiceM.IsEnableGST = "N"
                vAcCusInvoiceM.DocumentItemGrossTotalWithGST = 0
                vAcCusInvoiceM.DocumentItemGrossTotalWithoutGST = 0
                vAcCusInvoiceM.DocumentItemDiscountAmountWithGST = 0
                vAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST = 0
                vAcCusInvoiceM.DocumentItemTotalPriceWithGST = 0
                vAcCusInvoiceM.DocumentItemTotalPriceWithoutGST = 0
                vAcCusInvoiceM.DocumentItemGSTAmount = 0
                vAcCusInvoiceM.DocumentItemLocalGSTAmount = 0
                vAcCusInvoiceM.DocumentLocalItemGrossTotal = 0
                vAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST = 0
                vAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST = 0
                vAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST = 0
                vAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = 0
                ' Header account numbers come from the company settings, not the sheet, so every
                ' invoice of the run carries the same trade, discount, tax, department and job
                ' values.
                vAcCusInvoiceM.AccountNoTrade = myCompanySystemSetting.AccountNoTradeDebtorControl
                vAcCusInvoiceM.AcAccountDepartmentID = myCompanySystemSetting.AcAccountDepartmentID
                vAcCusInvoiceM.AcAccountJobID = myCompanySystemSetting.AcAccountJobID
                vAcCusInvoiceM.AccountNoDiscount = myCompanySystemSetting.AccountNoSalesDiscount
                vAcCusInvoiceM.AccountNoTax = myCompanySystemSetting.AccountNoSalesTax
                vAcCusInvoiceM.IsDepositTransaction = "N"
                vAcCusInvoiceM.AcCusSalesOrderMID = String.Empty
                vAcCusInvoiceM.IsRoundCent = "N"
                vAcCusInvoiceM.ExportDeclarationNumber = String.Empty
                vAcCusInvoiceM.SubCompanyIsImport = "N"
                vAcCusInvoiceM.SubCompanyActionBy = String.Empty
                vAcCusInvoiceM.SubCompanyActionDate = Nothing
                vAcCusInvoiceM.IsEnableSVT = "N"
                vAcCusInvoiceM.IsEnableSLT = "N"
                vAcCusInvoiceM.SSTExemptionCertNumber = String.Empty
                vAcCusInvoiceM.AcShippingMethodID = String.Empty


                ' E-invoicing is switched on by the document date, not the run date. A back-dated
                ' document before the effective date is saved with "N".
                If myCompanySystemSetting.IsEInvoiceMYSEffective(vCusInvoiceMDate.Date) Then
                    vAcCusInvoiceM.IsEnableEInvoiceMYS = "Y"
                Else
                    vAcCusInvoiceM.IsEnableEInvoiceMYS = "N"
                End If

                ' Every imported invoice starts in this flow state with empty status fields.
                vAcCusInvoiceM.AcEInvoiceDocumentFlowID = "Ready to Submit" '<--- Fix value
                ' Status fields start empty alongside the fixed flow state; nothing in this class
                ' sets them later.
                vAcCusInvoiceM.AcEInvoiceDocumentStatusID = String.Empty
                vAcCusInvoiceM.AcEInvoiceDocumentOverallStatusID = String.Empty

                vAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                vAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                vAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing

                vAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom = Nothing
                vAcCusInvoiceM.EInvoiceEligibleSubmitDateTo = Nothing
                vAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate = Nothing

                vAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                vAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo = Nothing
                vAcCusInvoiceM.EInvoiceEligibleCancelDateFrom = Nothing
                vAcCusInvoiceM.EInvoiceEligibleCancelDateTo = Nothing

                ' Each imported invoice is marked as not consolidated and carries no consolidated
                ' document number.
                vAcCusInvoiceM.IsConsolidatedEInvoice = "N"
                vAcCusInvoiceM.EInvoiceDocumentNumber_Consolidated = Nothing

                ' Supplier e-invoice identity always comes from the company settings and buyer
                ' identity from the customer record, so correcting either on an invoice means
                ' changing those records, not the sheet.
                vAcCusInvoiceM.EInvoiceRegName_Supplier = myCompanySystemSetting.EInvoiceRegName
                vAcCusInvoiceM.EInvoiceRegName_Buyer = vCustomer.EInvoiceRegName

                vAcCusInvoiceM.EInvoiceRegTIN_Supplier = myCompanySystemSetting.EInvoiceRegTIN
                vAcCusInvoiceM.EInvoiceRegNumber_Supplier = myCompanySystemSetting.EInvoiceRegNumber

                vAcCusInvoiceM.EInvoiceSupplierIsMalaysian = myCompanySystemSetting.EInvoiceIsMalaysian
                vAcCusInvoiceM.EInvoiceSupplierRegType = myCompanySystemSetting.EInvoiceRegType

                vAcCusInvoiceM.EInvoiceSupplierRegNumber_NRIC = myCompanySystemSetting.EInvoiceRegNumber_NRIC
                vAcCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT = myCompanySystemSetting.EInvoiceRegNumber_PASSPORT
                vAcCusInvoiceM.EInvoiceSupplierRegNumber_BRN = myCompanySystemSetting.EInvoiceRegNumber_BRN
                vAcCusInvoiceM.EInvoiceSupplierRegNumber_ARMY = myCompanySystemSetting.EInvoiceRegNumber_ARMY

                ' An empty supplier SST number is written as "NA" rather than left empty. The same
                ' applies to the tourism tax number below and the buyer SST number.
                If Not String.IsNullOrEmpty(myCompanySystemSetting.EInvoiceRegSSTNumber) Then
                    vAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier = myCompanySystemSetting.EInvoiceRegSSTNumber
                Else
                    vAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If

                If Not String.IsNullOrEmpty(myCompanySystemSetting.EInvoiceRegTourismTaxRegNumber) Then
                    vAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySystemSetting.EInvoiceRegTourismTaxRegNumber
                Else
                    vAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If

                vAcCusInvoiceM.EInvoiceRegEmail_Supplier = myCompanySystemSetting.EInvoiceRegEmail

                vAcCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier = myCompanySystemSetting.AcEInvoiceSupplierMSICID
                vAcCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier = myCompanySystemSetting.EInvoiceRegBusinessActivityDescription

                vAcCusInvoiceM.EInvoiceRegTIN_Buyer = vCustomer.EInvoiceRegTIN
                vAcCusInvoiceM.EInvoiceRegNumber_Buyer = vCustomer.EInvoiceRegNumber

                vAcCusInvoiceM.EInvoiceBuyerIsMalaysian = vCustomer.EInvoiceIsMalaysian
                vAcCusInvoiceM.EInvoiceBuyerRegType = vCustomer.EInvoiceRegType

                vAcCusInvoiceM.EInvoiceBuyerRegNumber_NRIC = vCustomer.EInvoiceRegNumber_NRIC
                vAcCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT = vCustomer.EInvoiceRegNumber_PASSPORT
                vAcCusInvoiceM.EInvoiceBuyerRegNumber_BRN = vCustomer.EInvoiceRegNumber_BRN
                vAcCusInvoiceM.EInvoiceBuyerRegNumber_ARMY = vCustomer.EInvoiceRegNumber_ARMY

                If Not String.IsNullOrEmpty(vCustomer.EInvoiceRegSSTNumber) Then
                    vAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer = vCustomer.EInvoiceRegSSTNumber
                Else
                    vAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If

                vAcCusInvoiceM.EInvoiceRegEmail_Buyer = vCustomer.EInvoiceRegEmail

                vAcCusInvoiceM.EInvoiceAddressLine0_Supplier = myCompanySystemSetting.EInvoiceAddressLine0
                vAcCusInvoiceM.EInvoiceAddressLine1_Supplier = myCompanySystemSetting.EInvoiceAddressLine1
                vAcCusInvoiceM.EInvoiceAddressLine2_Supplier = myCompanySystemSetting.EInvoiceAddressLine2
                vAcCusInvoiceM.EInvoiceAddressPostalZone_Supplier = myCompanySystemSetting.EInvoiceAddressPostalZone
                vAcCusInvoiceM.EInvoiceAddressCityName_Supplier = myCompanySystemSetting.EInvoiceAddressCityName
                vAcCusInvoiceM.AcEInvoiceAddressStateID_Supplier = myCompanySystemSetting.AcEInvoiceAddressStateID
                vAcCusInvoiceM.AcEInvoiceAddressCountryID_Supplier = myCompanySystemSetting.AcEInvoiceAddressCountryID

                vAcCusInvoiceM.EInvoiceAddressLine0_Buyer = vCustomer.EInvoiceAddressLine0
                vAcCusInvoiceM.EInvoiceAddressLine1_Buyer = vCustomer.EInvoiceAddressLine1
                vAcCusInvoiceM.EInvoiceAddressLine2_Buyer = vCustomer.EInvoiceAddressLine2
                vAcCusInvoiceM.EInvoiceAddressPostalZone_Buyer = vCustomer.EInvoiceAddressPostalZone
                vAcCusInvoiceM.EInvoiceAddressCityName_Buyer = vCustomer.EInvoiceAddressCityName
                vAcCusInvoiceM.AcEInvoiceAddressStateID_Buyer = vCustomer.AcEInvoiceAddressStateID
                vAcCusInvoiceM.AcEInvoiceAddressCountryID_Buyer = vCustomer.AcEInvoiceAddressCountryID

                vAcCusInvoiceM.EInvoiceRegContactNumber_Supplier = myCompanySystemSetting.EInvoiceRegContactNumber

                vAcCusInvoiceM.EInvoiceRegContactNumber_Buyer = vCustomer.EInvoiceRegContactNumber

                ' The version comes from the API client created once per run, so every invoice
                ' built in that run carries the same version value.
                vAcCusInvoiceM.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion

                ' Each header gets this type, whatever the sheet holds.
                vAcCusInvoiceM.AcEInvoiceDocumentTypeID = "01" ' Only can submit as Invoice
                ' The e-invoice document number is the sheet's Document Number unchanged.
                vAcCusInvoiceM.EInvoiceDocumentNumber = vAcCusInvoiceM.AcCusInvoiceMID
                vAcCusInvoiceM.EInvoiceValidationUUID_Original = String.Empty
                vAcCusInvoiceM.EInvoiceCancelReason = String.Empty

                ' EInvoiceDate keeps only the calendar date of Document Date, the same value as
                ' DocumentDate.
                vAcCusInvoiceM.EInvoiceDate = vCusInvoiceMDate.Date
                ' The date comes from the document and the time of day from the clock at build
                ' time. For example, a document dated day D, built at 14:05:09, gives D 14:05:09
                ' whatever time the sheet held.
                vAcCusInvoiceM.EInvoiceDateTime = New Date(vCusInvoiceMDate.Year, vCusInvoiceMDate.Month, vCusInvoiceMDate.Day, Now.Hour, Now.Minute, Now.Second)
                vAcCusInvoiceM.EInvoiceIssuerDigitalSignature = String.Empty

                ' The e-invoice currency comes from the company setting, while AcCurrencyID above
                ' is fixed to "MYR".
                vAcCusInvoiceM.AcEInvoiceCurrencyID = myCompanySystemSetting.AcCurrencyID
                ' The rate stays 1 whatever currency the setting names, so the e-invoice amounts
                ' equal the document amounts.
                vAcCusInvoiceM.EInvoiceCurrencyRate = 1

                vAcCusInvoiceM.AcEInvoiceBillingFrequencyID = String.Empty
                vAcCusInvoiceM.EInvoiceBillingPeriodStartDate = Nothing
                vAcCusInvoiceM.EInvoiceBillingPeriodEndDate = Nothing

                ' EInvoiceItemTaxTypeID_Document
                vAcCusInvoiceM.AcEInvoiceItemTaxTypeID_Document = "06"

                ' Zeroed now; after the line loop the discount, tax, net, excluding, including and
                ' payable totals are recomputed from the lines, while the per-tax-type, exemption,
                ' fee, rounding and prepayment values stay 0.
                vAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0
                vAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                ' Set to Nothing here and replaced by an empty string after the line loop, which
                ' is the value saved.
                vAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails = Nothing
                vAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0
                vAcCusInvoiceM.EInvoiceTotalExcludingTax = 0
                vAcCusInvoiceM.EInvoiceTotalIncludingTax = 0
                vAcCusInvoiceM.EInvoiceTotalNetAmount = 0
                vAcCusInvoiceM.EInvoiceTotalDiscountValue = 0
                vAcCusInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                vAcCusInvoiceM.EInvoiceTotalTaxAmount = 0
                vAcCusInvoiceM.EInvoiceTotalPayableAmount = 0
                vAcCusInvoiceM.EInvoiceRoundingAmount = 0
                vAcCusInvoiceM.AcEInvoicePaymentModeID = String.Empty
                vAcCusInvoiceM.EInvoiceSupplierBankAccountNumber = String.Empty
                vAcCusInvoiceM.EInvoicePaymentTerms = String.Empty
                vAcCusInvoiceM.EInvoicePrePaymentAmount = 0
                vAcCusInvoiceM.EInvoicePrePaymentDate = Nothing
                vAcCusInvoiceM.EInvoicePrePaymentDateTime = Nothing
                vAcCusInvoiceM.EInvoicePrePaymentReferenceNumber = Nothing
                vAcCusInvoiceM.EInvoiceBillReferenceNumber = Nothing

                ' No separate shipping recipient: billing is flagged the same as shipping, so the
                ' recipient fields are empty apart from the fixed Y and BRN values.
                vAcCusInvoiceM.EInvoiceIsShippingRecipientApplicable = "N"
                vAcCusInvoiceM.EInvoiceIsBillingSameAsShipping = "Y"
                vAcCusInvoiceM.EInvoiceShippingRecipientName = String.Empty
                vAcCusInvoiceM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                vAcCusInvoiceM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                vAcCusInvoiceM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                vAcCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                vAcCusInvoiceM.EInvoiceShippingRecipientAddressCityName = String.Empty
                vAcCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                vAcCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                vAcCusInvoiceM.EInvoiceShippingRecipientTIN = String.Empty
                vAcCusInvoiceM.EInvoiceShippingRecipientRegNumber = String.Empty
                vAcCusInvoiceM.EInvoiceShippingRecipientIsMalaysian = "Y" ' String? (Y / N)
                vAcCusInvoiceM.EInvoiceShippingRecipientRegType = "BRN"
                vAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                vAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                vAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                vAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                vAcCusInvoiceM.EInvoiceCustomsFormReferenceNumber = String.Empty
                vAcCusInvoiceM.EInvoiceIncoterms = String.Empty
                vAcCusInvoiceM.EInvoiceFreeTradeAgreement = String.Empty
                vAcCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                vAcCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty

                ' EInvocie SST
                vAcCusInvoiceM.EInvoiceAdditionalDiscountAmount = 0
                vAcCusInvoiceM.EInvoiceAdditionalFeeAmount = 0
                vAcCusInvoiceM.EInvoiceOtherChargesIsEnabled = "N"
                vAcCusInvoiceM.EInvoiceOtherChargesAmount = 0
                vAcCusInvoiceM.EInvoiceOtherChargesReason = String.Empty


                ' EInvoice E-Submit Request / Response
                vAcCusInvoiceM.EInvoiceSubmissionUUID = String.Empty
                ' Every request, response and validation field of a newly built invoice starts
                ' empty, Nothing, 0 or N; this import fills none of them.
                vAcCusInvoiceM.EInvoiceValidationUUID = String.Empty
                vAcCusInvoiceM.EInvoiceValidationDateTime = Nothing
                vAcCusInvoiceM.EInvoiceValidationDate = Nothing
                vAcCusInvoiceM.EInvoiceValidationLink = String.Empty

                vAcCusInvoiceM.EInvoiceSubmissionDocumentUUID = String.Empty
                vAcCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                vAcCusInvoiceM.EInvoiceSubmissionDocumentIsRejected = "N"
                vAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                vAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                vAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                vAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty

                vAcCusInvoiceM.EInvoiceSubmissionRequestDate = Nothing
                vAcCusInvoiceM.EInvoiceSubmissionRequestBy = String.Empty
                vAcCusInvoiceM.EInvoiceSubmissionRequestBody = String.Empty
                vAcCusInvoiceM.EInvoiceSubmissionResponseDate = Nothing
                vAcCusInvoiceM.EInvoiceSubmissionResponseBy = String.Empty
                vAcCusInvoiceM.EInvoiceSubmissionResponseBody = String.Empty
                vAcCusInvoiceM.EInvoiceSubmissionResponseIsError = "N"
                vAcCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                vAcCusInvoiceM.EInvoiceSubmissionResponseErrorCode = String.Empty
                vAcCusInvoiceM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                vAcCusInvoiceM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                vAcCusInvoiceM.EInvoiceSubmissionResponseErrorDetails = String.Empty


                vAcCusInvoiceM.EInvoiceGetSubmissionRequestDate = Nothing
                vAcCusInvoiceM.EInvoiceGetSubmissionRequestBy = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionRequestBody = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionResponseDate = Nothing
                vAcCusInvoiceM.EInvoiceGetSubmissionResponseBy = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionResponseBody = Nothing
                vAcCusInvoiceM.EInvoiceGetSubmissionResponseIsError = "N"
                vAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty

                vAcCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount = 0
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty

                vAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing

                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                vAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty

                vAcCusInvoiceM.EInvoiceCancelRequestDate = Nothing
                vAcCusInvoiceM.EInvoiceCancelRequestBy = String.Empty
                vAcCusInvoiceM.EInvoiceCancelRequestBody = String.Empty
                vAcCusInvoiceM.EInvoiceCancelResponseDate = Nothing
                vAcCusInvoiceM.EInvoiceCancelResponseBy = String.Empty
                vAcCusInvoiceM.EInvoiceCancelResponseBody = String.Empty
                vAcCusInvoiceM.EInvoiceCancelResponseIsError = "N"
                vAcCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                vAcCusInvoiceM.EInvoiceCancelResponseErrorCode = String.Empty
                vAcCusInvoiceM.EInvoiceCancelResponseErrorMessage = String.Empty
                vAcCusInvoiceM.EInvoiceCancelResponseErrorTarget = String.Empty
                vAcCusInvoiceM.EInvoiceCancelResponseErrorDetails = String.Empty


                vAcCusInvoiceM.EInvoiceProcessStamp = 0
                vAcCusInvoiceM.EInvoiceProcessName = String.Empty
                vAcCusInvoiceM.EInvoiceProcessBy = String.Empty
                vAcCusInvoiceM.EInvoiceProcessStartDate = Nothing
                vAcCusInvoiceM.EInvoiceProcessEndDate = Nothing
                vAcCusInvoiceM.EInvoiceProcessLog = String.Empty

                vAcCusInvoiceM.EInvoiceSEPSelfServiceUrl = String.Empty

                vAcCusInvoiceM.EInvoiceMatchType = String.Empty
                vAcCusInvoiceM.EInvoiceMatchDocumentNo = String.Empty
                vAcCusInvoiceM.EInvoiceMatchReferenceNumber = String.Empty

                ' Line counter for ItemNo and ItemDisplaySeq.
                Dim i As Integer = 0


                ' Lines are numbered 1, 2, 3 in the order the filtered view returns them. ItemNo
                ' and ItemDisplaySeq always match.
                For Each vDebitNoteDetailRow As DataRow In paramCusInvoiceD.Rows
                    i += 1
                    Dim vActCode As String = vDebitNoteDetailRow("Stock ID").ToString
                    Dim vStockUOMID As String = vDebitNoteDetailRow("UOM ID").ToString
                    Dim vItemRemark1 As String = vDebitNoteDetailRow("Item Remark 1").ToString
                    Dim vQuantity As Decimal = 0
                    Dim vUnitPrice As Decimal = 0
                    ' Discount is used as an amount, not a rate. ItemDiscountType below receives
                    ' the same number as text.
                    Dim vDiscountType As String = vDebitNoteDetailRow("Discount").ToString
                    Dim vDiscount As Decimal = 0
                    ' Default used when TaxInclusive is empty; the integer test below replaces it
                    ' in every case.
                    Dim vTaxInclusive As String = "N"
                    Dim vClassification As String = vDebitNoteDetailRow("Classification").ToString
                    Dim vAccountNoSales As String = myCompanySystemSetting.AccountNoSales
                    Dim vTax As String = vDebitNoteDetailRow("Tax").ToString
                    Dim vTaxInclusive2 As Integer = 0
                    Dim vTaxAmount As Decimal = 0

                    ' For a text cell, Convert uses the current culture's decimal separator. An
                    ' empty cell leaves the value at 0; a value that does not convert throws, and
                    ' the Catch turns FormatException, InvalidCastException or OverflowException
                    ' into a skipped invoice.
                    If Not String.IsNullOrEmpty(vDebitNoteDetailRow("Quantity").ToString) Then vQuantity = Convert.ToDecimal(vDebitNoteDetailRow("Quantity"))
                    If Not String.IsNullOrEmpty(vDebitNoteDetailRow("Unit Price").ToString) Then vUnitPrice = Convert.ToDecimal(vDebitNoteDetailRow("Unit Price"))
                    If Not String.IsNullOrEmpty(vDebitNoteDetailRow("Discount").ToString) Then vDiscount = Convert.ToDecimal(vDebitNoteDetailRow("Discount"))

                    ' TaxInclusive is an integer flag: empty or 0 gives "N", any other number
                    ' gives "Y". Text that is not a number throws. The flag is stored only; no
                    ' amount on the line is changed by it.
                    If Not String.IsNullOrEmpty(vDebitNoteDetailRow("TaxInclusive").ToString) Then vTaxInclusive2 = Convert.ToInt32(vDebitNoteDetailRow("TaxInclusive"))
                    If vTaxInclusive2 = 0 Then
                        vTaxInclusive = "N"
                    Else
                        vTaxInclusive = "Y"
                    End If

                    ' TaxAmt is taken as given and not recomputed. The Tax column is read but not
                    ' used on the saved line: AcTaxID is empty and the rate is 0.
                    If Not String.IsNullOrEmpty(vDebitNoteDetailRow("TaxAmt").ToString) Then vTaxAmount = Convert.ToDecimal(vDebitNoteDetailRow("TaxAmt"))


                    ' An empty Classification falls back to "022".
                    If Not String.IsNullOrEmpty(vDebitNoteDetailRow("Classification").ToString) Then vClassification = vDebitNoteDetailRow("Classification").ToString Else vClassification = "022"
                    ' vAccountNoSales already holds the setting; this only swaps an empty setting
                    ' for "50030".
                    If Not String.IsNullOrEmpty(myCompanySystemSetting.AccountNoSales) Then vAccountNoSales = myCompanySystemSetting.AccountNoSales Else vAccountNoSales = "50030"

                    Dim vAcCusInvoiceDItem As New SmartAcc.DynaMod.Models.AcCusInvoiceD

                    ' Each line gets a new GUID, so a line has no stable ID across imports.
                    vAcCusInvoiceDItem.AcCusInvoiceDID = Guid.NewGuid.ToString
                    ' The parent key is copied from the header built in this same iteration, so
                    ' lines always point at their own invoice.
                    vAcCusInvoiceDItem.AcCusInvoiceMID = vAcCusInvoiceM.AcCusInvoiceMID
                    vAcCusInvoiceDItem.ItemNo = i
                    vAcCusInvoiceDItem.ItemDisplaySeq = i
                    vAcCusInvoiceDItem.AcCompanyID = vAcCompanyID
                    ' Stock ID and UOM ID go into the line as text with no lookup; unlike
                    ' locations and customers, they are not checked against any table before the
                    ' insert.
                    vAcCusInvoiceDItem.AcStockID = vActCode
                    vAcCusInvoiceDItem.AcStockUOMID = vStockUOMID
                    vAcCusInvoiceDItem.ItemUnitPrice = vUnitPrice
                    vAcCusInvoiceDItem.ItemQuantity = vQuantity
                    ' For example, 3 at 12.50 gives gross 37.50. With Discount 2.50 the total
                    ' price is 35.00. A discount larger than the gross gives a negative total.
                    vAcCusInvoiceDItem.ItemGrossTotal = vUnitPrice * vQuantity
                    vAcCusInvoiceDItem.ItemDiscountType = vDiscount.ToString
                    vAcCusInvoiceDItem.ItemDiscountAmount = vDiscount
                    vAcCusInvoiceDItem.ItemTotalPrice = vAcCusInvoiceDItem.ItemGrossTotal - vAcCusInvoiceDItem.ItemDiscountAmount
                    vAcCusInvoiceDItem.ItemCurrencyRate = 1
                    vAcCusInvoiceDItem.ItemLocalGrossTotal = vAcCusInvoiceDItem.ItemGrossTotal * vAcCusInvoiceDItem.ItemCurrencyRate
                    vAcCusInvoiceDItem.ItemLocalDiscountAmount = vAcCusInvoiceDItem.ItemDiscountAmount * vAcCusInvoiceDItem.ItemCurrencyRate
                    vAcCusInvoiceDItem.ItemLocalTotalPrice = vAcCusInvoiceDItem.ItemTotalPrice * vAcCusInvoiceDItem.ItemCurrencyRate
                    vAcCusInvoiceDItem.ItemRemark1 = vItemRemark1
                    vAcCusInvoiceDItem.ItemRemark2 = String.Empty
                    vAcCusInvoiceDItem.MatchIsActive = "N"
                    vAcCusInvoiceDItem.MatchType = String.Empty
                    vAcCusInvoiceDItem.MatchDocumentNo = String.Empty
                    vAcCusInvoiceDItem.MatchItemNo = 0
                    vAcCusInvoiceDItem.CreateBy = vUserID
                    vAcCusInvoiceDItem.CreateDate = vToday
                    vAcCusInvoiceDItem.EditBy = vUserID
                    vAcCusInvoiceDItem.EditDate = vToday
                    vAcCusInvoiceDItem.Stamp = 0

                    vAcCusInvoiceDItem.AcTaxID = String.Empty

                    vAcCusInvoiceDItem.ItemIsGSTInclusive = vTaxInclusive
                    vAcCusInvoiceDItem.ItemIsCapitalGoods = "N"
                    ' The percent stays 0 even when TaxAmt is not 0, so the e-invoice tax rate
                    ' copied from it below is 0 as well.
                    vAcCusInvoiceDItem.ItemGSTPercent = 0

                    ' Without tax splitting, every WithGST and WithoutGST price, gross, discount
                    ' and total equals the plain value, except the total with GST, which adds the
                    ' sheet's TaxAmt, as ItemGSTAmount carries it.
                    vAcCusInvoiceDItem.ItemUnitPriceInput = vAcCusInvoiceDItem.ItemUnitPrice
                    vAcCusInvoiceDItem.ItemUnitPriceWithGST = vAcCusInvoiceDItem.ItemUnitPrice
                    vAcCusInvoiceDItem.ItemUnitPriceWithoutGST = vAcCusInvoiceDItem.ItemUnitPrice
                    vAcCusInvoiceDItem.ItemGrossTotalWithGST = vAcCusInvoiceDItem.ItemGrossTotal
                    vAcCusInvoiceDItem.ItemGrossTotalWithoutGST = vAcCusInvoiceDItem.ItemGrossTotal

                    vAcCusInvoiceDItem.ItemDiscountAmountWithGST = vAcCusInvoiceDItem.ItemDiscountAmount
                    vAcCusInvoiceDItem.ItemDiscountAmountWithoutGST = vAcCusInvoiceDItem.ItemDiscountAmount
                    vAcCusInvoiceDItem.ItemTotalPriceWithGST = vAcCusInvoiceDItem.ItemTotalPrice + vTaxAmount
                    vAcCusInvoiceDItem.ItemTotalPriceWithoutGST = vAcCusInvoiceDItem.ItemTotalPrice
                    vAcCusInvoiceDItem.ItemGSTAmount = vTaxAmount
                    vAcCusInvoiceDItem.ItemLocalGSTAmount = vTaxAmount * vAcCusInvoiceDItem.ItemCurrencyRate
                    vAcCusInvoiceDItem.ItemLocalGrossTotalWithGST = vAcCusInvoiceDItem.ItemGrossTotalWithGST * vAcCusInvoiceDItem.ItemCurrencyRate
                    vAcCusInvoiceDItem.ItemLocalGrossTotalWithoutGST = vAcCusInvoiceDItem.ItemGrossTotalWithoutGST * vAcCusInvoiceDItem.ItemCurrencyRate
                    vAcCusInvoiceDItem.ItemLocalDiscountAmountWithGST = vAcCusInvoiceDItem.ItemDiscountAmountWithGST * vAcCusInvoiceDItem.ItemCurrencyRate
                    vAcCusInvoiceDItem.ItemLocalDiscountAmountWithoutGST = vAcCusInvoiceDItem.ItemDiscountAmountWithoutGST * vAcCusInvoiceDItem.ItemCurrencyRate
                    vAcCusInvoiceDItem.ItemLocalTotalPriceWithGST = vAcCusInvoiceDItem.ItemTotalPriceWithGST * vAcCusInvoiceDItem.ItemCurrencyRate
                    vAcCusInvoiceDItem.ItemLocalTotalPriceWithoutGST = vAcCusInvoiceDItem.ItemTotalPriceWithoutGST * vAcCusInvoiceDItem.ItemCurrencyRate

                    ' Every line gets the same sales account, from the setting or the fallback;
                    ' the sheet has no column that can choose it.
                    vAcCusInvoiceDItem.AccountNoItem = vAccountNoSales
                    ' The tax account comes straight from the setting, with no fallback of the
                    ' kind the sales account has.
                    vAcCusInvoiceDItem.AccountNoGST = myCompanySystemSetting.AccountNoGSTOutputControl

                    vAcCusInvoiceDItem.AcAccountDepartmentID = myCompanySystemSetting.AcAccountDepartmentID
                    vAcCusInvoiceDItem.AcAccountJobID = myCompanySystemSetting.AcAccountJobID

                    ' Channel and marketplace references are not set by this import;
                    ' DoSaveToDatabase stores each Nothing here as NULL.
                    vAcCusInvoiceDItem.AcDocumentChannelID = Nothing
                    vAcCusInvoiceDItem.AcDocumentChannelStoreID = Nothing
                    vAcCusInvoiceDItem.AcDocumentChannelOrderID = Nothing
                    vAcCusInvoiceDItem.AcDocumentChannelOrderItemID = Nothing

                    ' Line salesman is left empty. DoSaveToDatabase then fills it from the header
                    ' salesman, or "NA".
                    vAcCusInvoiceDItem.AcSalesmanID = String.Empty
                    vAcCusInvoiceDItem.AcSalesmanID02 = String.Empty
                    vAcCusInvoiceDItem.SalesmanCommissionAmount = 0
                    vAcCusInvoiceDItem.SalesmanCommissionAmount02 = 0

                    vAcCusInvoiceDItem.AcTariffID = String.Empty
                    vAcCusInvoiceDItem.AcDocumentMarketplaceOrderID = String.Empty
                    vAcCusInvoiceDItem.AcDocumentMarketplaceChannelName = String.Empty

                    ' For example, Stock ID A100 with UOM PCS gives StockBarcode A100_PCS.
                    vAcCusInvoiceDItem.StockBarcode = vActCode & "_" & vStockUOMID
                    vAcCusInvoiceDItem.ItemRemark3 = String.Empty
                    ' The fallback above guarantees a value here, so the classification saved on
                    ' the line is never empty.
                    vAcCusInvoiceDItem.AcEInvoiceItemClassificationID = vClassification

                    ' The e-invoice description keeps at most the first 300 characters of Item
                    ' Remark 1. The full remark is still saved in ItemRemark1.
                    If vAcCusInvoiceDItem.ItemRemark1.Length <= 300 Then
                        ' ItemRemark1 comes from ToString on the cell and is never Nothing, so the
                        ' Length test cannot fail on an empty remark; an empty remark gives an
                        ' empty description.
                        vAcCusInvoiceDItem.EInvoiceItemDescription = vAcCusInvoiceDItem.ItemRemark1
                    Else
                        vAcCusInvoiceDItem.EInvoiceItemDescription = vAcCusInvoiceDItem.ItemRemark1.Substring(0, 300)
                    End If

                    ' The e-invoice price and subtotals use the non-GST values, which equal the
                    ' plain ones here: for 3 at 12.50 with Discount 2.50 the subtotal is 37.50
                    ' before discount and the total excluding tax 35.00 after it.
                    vAcCusInvoiceDItem.EInvoiceItemUnitPrice = vAcCusInvoiceDItem.ItemUnitPriceWithoutGST
                    ' The line tax type is the same fixed value as the header's document-level tax
                    ' type, whatever the sheet's Tax column holds.
                    vAcCusInvoiceDItem.AcEInvoiceItemTaxTypeID = "06"
                    vAcCusInvoiceDItem.EInvoiceItemTaxRate = vAcCusInvoiceDItem.ItemGSTPercent
                    vAcCusInvoiceDItem.EInvoiceItemTaxAmount = vAcCusInvoiceDItem.ItemGSTAmount
                    vAcCusInvoiceDItem.EInvoiceItemTaxExemptionDetails = String.Empty
                    vAcCusInvoiceDItem.EInvoiceItemAmountExemptedFromTax = 0
                    vAcCusInvoiceDItem.EInvoiceItemSubTotal = vAcCusInvoiceDItem.ItemGrossTotalWithoutGST
                    vAcCusInvoiceDItem.EInvoiceItemTotalExcludingTax = vAcCusInvoiceDItem.ItemTotalPriceWithoutGST
                    vAcCusInvoiceDItem.EInvoiceItemQuantity = vAcCusInvoiceDItem.ItemQuantity

                    ' Maximum Length for tp_msr limit to 5 characters
                    If vAcCusInvoiceDItem.AcStockUOMID.Length <= 5 Then
                        ' For example, UOM CARTON is sent as CARTO in the e-invoice measurement,
                        ' while AcStockUOMID keeps CARTON.
                        vAcCusInvoiceDItem.EInvoiceItemMeasurement = vAcCusInvoiceDItem.AcStockUOMID
                    Else
                        vAcCusInvoiceDItem.EInvoiceItemMeasurement = vAcCusInvoiceDItem.AcStockUOMID.Substring(0, 5)
                    End If

                    vAcCusInvoiceDItem.EInvoiceItemDiscountRate = 0
                    ' Discount rate stays 0 and the amount is passed through, matching how the
                    ' sheet's Discount is used as an amount.
                    vAcCusInvoiceDItem.EInvoiceItemDiscountAmount = vAcCusInvoiceDItem.ItemDiscountAmount
                    vAcCusInvoiceDItem.EInvoiceItemFeeChargeRate = 0
                    vAcCusInvoiceDItem.EInvoiceItemFeeChargeAmount = 0
                    vAcCusInvoiceDItem.EInvoiceItemProductTariffCode = String.Empty
                    vAcCusInvoiceDItem.AcEInvoiceItemOriginCountryID = String.Empty
                    vAcCusInvoiceDItem.AcINCardPointExemptID = String.Empty

                    vAcCusInvoiceD.Add(vAcCusInvoiceDItem)

                Next

                ' Calculate the Total
                vAcCusInvoiceM.DocumentItemGrossTotal = vAcCusInvoiceD.Sum(Function(x) x.ItemGrossTotal)

                ' With two lines, 37.50 gross less 2.50 discount and 10.00 gross with none, the
                ' header gets gross 47.50, discount 2.50 and total price 45.00.
                vAcCusInvoiceM.DocumentItemDiscountTotal = vAcCusInvoiceD.Sum(Function(x) x.ItemDiscountAmount)

                vAcCusInvoiceM.DocumentItemTotalPrice = vAcCusInvoiceD.Sum(Function(x) x.ItemTotalPrice)

                ' Document-level discount stays empty and 0, so every discount on the invoice
                ' comes from its lines.
                vAcCusInvoiceM.DocumentDiscountType = String.Empty
                vAcCusInvoiceM.DocumentDiscountAmount = 0

                ' ItemTotalPriceWithGST is ItemTotalPrice plus TaxAmt on every line here. So the
                ' net and final amounts are the sum of gross minus discount plus tax, e.g. 35.00
                ' + 3.00 = 38.00 for the line above with TaxAmt 3.00.
                vAcCusInvoiceM.DocumentNetAmount = vAcCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithGST)
                vAcCusInvoiceM.DocumentCentBalance = 0
                vAcCusInvoiceM.DocumentFinalAmount = vAcCusInvoiceM.DocumentNetAmount

                ' The local item total sums ItemLocalTotalPrice, which excludes tax, while the
                ' local net and final amounts below copy DocumentNetAmount, which includes it;
                ' with the 35.00 line and TaxAmt 3.00 they are 35.00 and 38.00.
                vAcCusInvoiceM.DocumentLocalItemTotalPrice = vAcCusInvoiceD.Sum(Function(x) x.ItemLocalTotalPrice)

                ' Kept at 0 like DocumentDiscountAmount; the line discounts are carried in the
                ' local item discount totals instead.
                vAcCusInvoiceM.DocumentLocalDiscountAmount = 0
                vAcCusInvoiceM.DocumentLocalNetAmount = vAcCusInvoiceM.DocumentNetAmount
                vAcCusInvoiceM.DocumentLocalCentBalance = 0
                vAcCusInvoiceM.DocumentLocalFinalAmount = vAcCusInvoiceM.DocumentNetAmount

                ' Summary all the GST
                vAcCusInvoiceM.DocumentItemGrossTotalWithGST = vAcCusInvoiceD.Sum(Function(x) x.ItemGrossTotalWithGST)
                vAcCusInvoiceM.DocumentItemGrossTotalWithoutGST = vAcCusInvoiceD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                vAcCusInvoiceM.DocumentItemDiscountAmountWithGST = vAcCusInvoiceD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                vAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST = vAcCusInvoiceD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                ' Sums line totals plus TaxAmt, so it equals DocumentNetAmount set above.
                vAcCusInvoiceM.DocumentItemTotalPriceWithGST = vAcCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithGST)
                vAcCusInvoiceM.DocumentItemTotalPriceWithoutGST = vAcCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                ' The sum of the sheet's TaxAmt cells; it feeds EInvoiceTotalTaxAmount and
                ' EInvoiceTotalIncludingTax below.
                vAcCusInvoiceM.DocumentItemGSTAmount = vAcCusInvoiceD.Sum(Function(x) x.ItemGSTAmount)
                vAcCusInvoiceM.DocumentItemLocalGSTAmount = vAcCusInvoiceD.Sum(Function(x) x.ItemLocalGSTAmount)
                vAcCusInvoiceM.DocumentLocalItemGrossTotal = vAcCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotal)
                vAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST = vAcCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                vAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST = vAcCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                vAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST = vAcCusInvoiceD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                vAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = vAcCusInvoiceD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                ' Summary all the Tax
                vAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0
                vAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                ' Replaces the Nothing set earlier in the header, so the value saved is an empty
                ' string.
                vAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                vAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0

                ' Summary all the Total discount
                vAcCusInvoiceM.EInvoiceTotalDiscountValue = vAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                vAcCusInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                vAcCusInvoiceM.EInvoiceRoundingAmount = 0
                vAcCusInvoiceM.EInvoiceTotalTaxAmount = vAcCusInvoiceM.DocumentItemGSTAmount
                ' Net amount is after line discounts and before tax: 35.00 for the example line,
                ' matching the total excluding tax below.
                vAcCusInvoiceM.EInvoiceTotalNetAmount = vAcCusInvoiceM.DocumentItemTotalPriceWithoutGST
                ' DocumentDiscountAmount is always 0 here, so this equals the sum of line totals.
                ' Including tax then adds the summed TaxAmt, e.g. 35.00 + 3.00 = 38.00.
                vAcCusInvoiceM.EInvoiceTotalExcludingTax = vAcCusInvoiceM.DocumentItemTotalPriceWithoutGST - vAcCusInvoiceM.DocumentDiscountAmount
                vAcCusInvoiceM.EInvoiceTotalIncludingTax = vAcCusInvoiceM.EInvoiceTotalExcludingTax + vAcCusInvoiceM.DocumentItemGSTAmount
                ' Payable follows DocumentFinalAmount, which is the summed line totals with tax
                ' set above.
                vAcCusInvoiceM.EInvoiceTotalPayableAmount = vAcCusInvoiceM.DocumentFinalAmount

                paramAcCusInvoiceM = vAcCusInvoiceM
                paramAcCusInvoiceD = vAcCusInvoiceD

            Next

            ' Reached only when every header and line was built without an exception.
            vResult = True

        Catch ex As Exception
            ' A date or amount that does not convert fails only this invoice; any other exception
            ' stops the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                ' The flag is a field, not a return value; DoSyncData reads it straight after this
                ' call and clears it, so it describes only the most recent call.
                isHasError = True
            End If
            ' paramError carries only the exception text, without the column or row; DoSyncData
            ' adds the document number when it writes the error log.
            paramError = ex.Message
            vResult = False
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Inserts one header row and its lines through SqlCommandBuilder-generated INSERTs on a new
    ''' connection, in one transaction. Any exception is returned in paramError with False.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusInvoiceM As SmartAcc.DynaMod.Models.AcCusInvoiceM, ByRef paramMyAcCusInvoiceD As List(Of SmartAcc.DynaMod.Models.AcCusInvoiceD), ByRef paramError As String, ByRef paramAcCusInvoiceMFromExcel As DataTable) As Boolean
        Dim vResult As Boolean = False

        Try

            ' The 1 = 2 condition returns no rows, only the table schema. Fill then creates every
            ' column, and the command builder can generate the INSERT from it.
            Dim vSQLStringM As String = "SELECT * FROM AcCusInvoiceM WHERE 1 = 2"
            Dim vSQLStringD As String = "SELECT * FROM AcCusInvoiceD WHERE 1 = 2"

            ' A connection separate from myConnection, closed by Using whether the insert commits
            ' or throws.
            Using vSQLConnection As New SqlConnection(Me.myDBConnection.DBConnectionString)
                Dim vSQLAdapterM As New SqlDataAdapter(vSQLStringM, vSQLConnection)
                ' The builder attaches to its adapter and supplies the INSERT that Update runs for
                ' each row added to the table; no command text is written by hand.
                Dim cbM As SqlCommandBuilder = New SqlCommandBuilder(vSQLAdapterM)

                Dim vSQLAdapterD As New SqlDataAdapter(vSQLStringD, vSQLConnection)
                Dim cbD As SqlCommandBuilder = New SqlCommandBuilder(vSQLAdapterD)

                ' Column names and types come from the database table, so assigning a name the
                ' table lacks throws ArgumentException, and the save returns False with that
                ' message.
                Dim vDataTableM As New DataTable("AcCusInvoiceM")
                ' Fill opens the closed connection itself and closes it again afterwards. It is
                ' opened before the two updates so that both run in one transaction.
                vSQLAdapterM.Fill(vDataTableM)

                Dim vDataTableD As New DataTable("AcCusInvoiceD")
                vSQLAdapterD.Fill(vDataTableD)

                ' Header section
                Dim vNewDataRowM As DataRow = vDataTableM.NewRow
                ' Values come from the model built by DoCalculate; none are recalculated here.
                vNewDataRowM("AcCusInvoiceMID") = paramMyAcCusInvoiceM.AcCusInvoiceMID
                vNewDataRowM("AcCustomerID") = paramMyAcCusInvoiceM.AcCustomerID
                vNewDataRowM("AcLocationID") = paramMyAcCusInvoiceM.AcLocationID
                vNewDataRowM("DocumentDate") = paramMyAcCusInvoiceM.DocumentDate
                ' An empty term is saved as "CASH" and an empty salesman as "NA". The model keeps
                ' the empty values.
                vNewDataRowM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcTermID), "CASH", paramMyAcCusInvoiceM.AcTermID)
                vNewDataRowM("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcSalesmanID), "NA", paramMyAcCusInvoiceM.AcSalesmanID)
                vNewDataRowM("DocumentItemGrossTotal") = paramMyAcCusInvoiceM.DocumentItemGrossTotal
                vNewDataRowM("DocumentItemDiscountTotal") = paramMyAcCusInvoiceM.DocumentItemDiscountTotal
                vNewDataRowM("DocumentItemTotalPrice") = paramMyAcCusInvoiceM.DocumentItemTotalPrice
                vNewDataRowM("DocumentDiscountType") = paramMyAcCusInvoiceM.DocumentDiscountType
                vNewDataRowM("DocumentDiscountAmount") = paramMyAcCusInvoiceM.DocumentDiscountAmount
                vNewDataRowM("DocumentNetAmount") = paramMyAcCusInvoiceM.DocumentNetAmount
                vNewDataRowM("DocumentCentBalance") = paramMyAcCusInvoiceM.DocumentCentBalance
                vNewDataRowM("DocumentFinalAmount") = paramMyAcCusInvoiceM.DocumentFinalAmount
                vNewDataRowM("AcCurrencyID") = paramMyAcCusInvoiceM.AcCurrencyID
                vNewDataRowM("CurrencyRate") = paramMyAcCusInvoiceM.CurrencyRate
                vNewDataRowM("DocumentLocalItemTotalPrice") = paramMyAcCusInvoiceM.DocumentLocalItemTotalPrice
                vNewDataRowM("DocumentLocalDiscountAmount") = paramMyAcCusInvoiceM.DocumentLocalDiscountAmount
                vNewDataRowM("DocumentLocalNetAmount") = paramMyAcCusInvoiceM.DocumentLocalNetAmount
                vNewDataRowM("DocumentLocalCentBalance") = paramMyAcCusInvoiceM.DocumentLocalCentBalance
                vNewDataRowM("DocumentLocalFinalAmount") = paramMyAcCusInvoiceM.DocumentLocalFinalAmount
                vNewDataRowM("RefDocumentNo") = paramMyAcCusInvoiceM.RefDocumentNo
                vNewDataRowM("DocumentRemark") = paramMyAcCusInvoiceM.DocumentRemark
                vNewDataRowM("ExtraRemark1") = paramMyAcCusInvoiceM.ExtraRemark1
                vNewDataRowM("ExtraRemark2") = paramMyAcCusInvoiceM.ExtraRemark2
                vNewDataRowM("ExtraRemark3") = paramMyAcCusInvoiceM.ExtraRemark3
                vNewDataRowM("ExtraRemark4") = paramMyAcCusInvoiceM.ExtraRemark4
                vNewDataRowM("DocumentNote") = paramMyAcCusInvoiceM.DocumentNote
                vNewDataRowM("IsCancel") = paramMyAcCusInvoiceM.IsCancel
                vNewDataRowM("DocumentYourReference") = paramMyAcCusInvoiceM.DocumentYourReference
                vNewDataRowM("ShipToRemark") = paramMyAcCusInvoiceM.ShipToRemark
                vNewDataRowM("ShipToShipVia") = paramMyAcCusInvoiceM.ShipToShipVia
                vNewDataRowM("ShipToAddress1") = paramMyAcCusInvoiceM.ShipToAddress1
                vNewDataRowM("ShipToAddress2") = paramMyAcCusInvoiceM.ShipToAddress2
                vNewDataRowM("ShipToAddress3") = paramMyAcCusInvoiceM.ShipToAddress3
                vNewDataRowM("ShipToAddress4") = paramMyAcCusInvoiceM.ShipToAddress4
                vNewDataRowM("ShipToPhone1") = paramMyAcCusInvoiceM.ShipToPhone1
                vNewDataRowM("ShipToPhone2") = paramMyAcCusInvoiceM.ShipToPhone2
                vNewDataRowM("ShipToFax") = paramMyAcCusInvoiceM.ShipToFax
                vNewDataRowM("ShipToContact1") = paramMyAcCusInvoiceM.ShipToContact1
                vNewDataRowM("ShipToContact2") = paramMyAcCusInvoiceM.ShipToContact2
                vNewDataRowM("ShipToAttention") = paramMyAcCusInvoiceM.ShipToAttention
                vNewDataRowM("CreateBy") = paramMyAcCusInvoiceM.CreateBy
                vNewDataRowM("CreateDate") = paramMyAcCusInvoiceM.CreateDate
                vNewDataRowM("EditBy") = paramMyAcCusInvoiceM.EditBy
                vNewDataRowM("EditDate") = paramMyAcCusInvoiceM.EditDate
                vNewDataRowM("Stamp") = paramMyAcCusInvoiceM.Stamp
                vNewDataRowM("AcCountryID") = paramMyAcCusInvoiceM.AcCountryID
                vNewDataRowM("AcCompanyID") = paramMyAcCusInvoiceM.AcCompanyID
                vNewDataRowM("IsEnableGST") = paramMyAcCusInvoiceM.IsEnableGST
                vNewDataRowM("DocumentItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithGST
                vNewDataRowM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithoutGST
                vNewDataRowM("DocumentItemDiscountAmountWithGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithGST
                vNewDataRowM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST
                vNewDataRowM("DocumentItemTotalPriceWithGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithGST
                vNewDataRowM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithoutGST
                vNewDataRowM("DocumentItemGSTAmount") = paramMyAcCusInvoiceM.DocumentItemGSTAmount
                vNewDataRowM("DocumentItemLocalGSTAmount") = paramMyAcCusInvoiceM.DocumentItemLocalGSTAmount
                vNewDataRowM("DocumentLocalItemGrossTotal") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotal
                vNewDataRowM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST
                vNewDataRowM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST
                vNewDataRowM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST
                vNewDataRowM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                vNewDataRowM("AccountNoTrade") = paramMyAcCusInvoiceM.AccountNoTrade
                vNewDataRowM("AcAccountDepartmentID") = paramMyAcCusInvoiceM.AcAccountDepartmentID
                vNewDataRowM("AcAccountJobID") = paramMyAcCusInvoiceM.AcAccountJobID
                vNewDataRowM("AccountNoDiscount") = paramMyAcCusInvoiceM.AccountNoDiscount
                vNewDataRowM("AccountNoTax") = paramMyAcCusInvoiceM.AccountNoTax
                vNewDataRowM("IsDepositTransaction") = paramMyAcCusInvoiceM.IsDepositTransaction
                vNewDataRowM("AcCusSalesOrderMID") = paramMyAcCusInvoiceM.AcCusSalesOrderMID
                vNewDataRowM("IsRoundCent") = paramMyAcCusInvoiceM.IsRoundCent
                vNewDataRowM("ExportDeclarationNumber") = paramMyAcCusInvoiceM.ExportDeclarationNumber
                vNewDataRowM("SubCompanyIsImport") = paramMyAcCusInvoiceM.SubCompanyIsImport
                vNewDataRowM("SubCompanyActionBy") = paramMyAcCusInvoiceM.SubCompanyActionBy
                ' Nothing dates are written as DBNull.Value so the column stores NULL. The same
                ' pattern repeats for every optional date below.
                If paramMyAcCusInvoiceM.SubCompanyActionDate Is Nothing Then
                    vNewDataRowM("SubCompanyActionDate") = DBNull.Value
                Else
                    vNewDataRowM("SubCompanyActionDate") = paramMyAcCusInvoiceM.SubCompanyActionDate
                End If
                vNewDataRowM("IsEnableSVT") = paramMyAcCusInvoiceM.IsEnableSVT
                vNewDataRowM("IsEnableSLT") = paramMyAcCusInvoiceM.IsEnableSLT
                vNewDataRowM("SSTExemptionCertNumber") = paramMyAcCusInvoiceM.SSTExemptionCertNumber
                vNewDataRowM("AcShippingMethodID") = paramMyAcCusInvoiceM.AcShippingMethodID
                vNewDataRowM("IsEnableEInvoiceMYS") = paramMyAcCusInvoiceM.IsEnableEInvoiceMYS
                vNewDataRowM("AcEInvoiceDocumentFlowID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentFlowID
                vNewDataRowM("AcEInvoiceDocumentStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentStatusID
                vNewDataRowM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentOverallStatusID
                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    vNewDataRowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    vNewDataRowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    vNewDataRowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    vNewDataRowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    vNewDataRowM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    vNewDataRowM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    vNewDataRowM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    vNewDataRowM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    vNewDataRowM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    vNewDataRowM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    vNewDataRowM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    vNewDataRowM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    vNewDataRowM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceEligibleCancelDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo
                End If
                vNewDataRowM("IsConsolidatedEInvoice") = paramMyAcCusInvoiceM.IsConsolidatedEInvoice
                vNewDataRowM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber_Consolidated
                vNewDataRowM("EInvoiceRegName_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegName_Supplier
                vNewDataRowM("EInvoiceRegName_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegName_Buyer
                vNewDataRowM("EInvoiceRegTIN_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Supplier
                vNewDataRowM("EInvoiceRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Supplier
                vNewDataRowM("EInvoiceSupplierIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceSupplierIsMalaysian
                vNewDataRowM("EInvoiceSupplierRegType") = paramMyAcCusInvoiceM.EInvoiceSupplierRegType
                vNewDataRowM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_NRIC
                vNewDataRowM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT
                vNewDataRowM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_BRN
                vNewDataRowM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_ARMY
                vNewDataRowM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier
                vNewDataRowM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier
                vNewDataRowM("EInvoiceRegEmail_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Supplier
                vNewDataRowM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier
                vNewDataRowM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier
                vNewDataRowM("EInvoiceRegTIN_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Buyer
                vNewDataRowM("EInvoiceRegNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Buyer
                vNewDataRowM("EInvoiceBuyerIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceBuyerIsMalaysian
                vNewDataRowM("EInvoiceBuyerRegType") = paramMyAcCusInvoiceM.EInvoiceBuyerRegType
                vNewDataRowM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_NRIC
                vNewDataRowM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT
                vNewDataRowM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_BRN
                vNewDataRowM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_ARMY
                vNewDataRowM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer
                vNewDataRowM("EInvoiceRegEmail_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Buyer
                vNewDataRowM("EInvoiceAddressLine0_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Supplier
                vNewDataRowM("EInvoiceAddressLine1_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Supplier
                vNewDataRowM("EInvoiceAddressLine2_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Supplier
                vNewDataRowM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Supplier
                vNewDataRowM("EInvoiceAddressCityName_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Supplier
                vNewDataRowM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Supplier
                vNewDataRowM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Supplier
                vNewDataRowM("EInvoiceAddressLine0_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Buyer
                vNewDataRowM("EInvoiceAddressLine1_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Buyer
                vNewDataRowM("EInvoiceAddressLine2_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Buyer
                vNewDataRowM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Buyer
                vNewDataRowM("EInvoiceAddressCityName_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Buyer
                vNewDataRowM("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Buyer
                vNewDataRowM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Buyer
                vNewDataRowM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Supplier
                vNewDataRowM("EInvoiceRegContactNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Buyer
                vNewDataRowM("EInvoiceVersion") = paramMyAcCusInvoiceM.EInvoiceVersion
                vNewDataRowM("AcEInvoiceDocumentTypeID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentTypeID
                vNewDataRowM("EInvoiceDocumentNumber") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber
                vNewDataRowM("EInvoiceValidationUUID_Original") = paramMyAcCusInvoiceM.EInvoiceValidationUUID_Original
                vNewDataRowM("EInvoiceCancelReason") = paramMyAcCusInvoiceM.EInvoiceCancelReason
                vNewDataRowM("EInvoiceDate") = paramMyAcCusInvoiceM.EInvoiceDate
                ' EInvoiceDateTime carries the document date with the clock time taken when
                ' DoCalculate built the header.
                vNewDataRowM("EInvoiceDateTime") = paramMyAcCusInvoiceM.EInvoiceDateTime
                vNewDataRowM("EInvoiceIssuerDigitalSignature") = paramMyAcCusInvoiceM.EInvoiceIssuerDigitalSignature
                vNewDataRowM("AcEInvoiceCurrencyID") = paramMyAcCusInvoiceM.AcEInvoiceCurrencyID
                vNewDataRowM("EInvoiceCurrencyRate") = paramMyAcCusInvoiceM.EInvoiceCurrencyRate
                vNewDataRowM("AcEInvoiceBillingFrequencyID") = paramMyAcCusInvoiceM.AcEInvoiceBillingFrequencyID
                If paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    vNewDataRowM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceBillingPeriodStartDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    vNewDataRowM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceBillingPeriodEndDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate
                End If
                vNewDataRowM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusInvoiceM.AcEInvoiceItemTaxTypeID_Document
                vNewDataRowM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType
                vNewDataRowM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                vNewDataRowM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails
                vNewDataRowM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax
                vNewDataRowM("EInvoiceTotalExcludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalExcludingTax
                vNewDataRowM("EInvoiceTotalIncludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalIncludingTax
                vNewDataRowM("EInvoiceTotalNetAmount") = paramMyAcCusInvoiceM.EInvoiceTotalNetAmount
                vNewDataRowM("EInvoiceTotalDiscountValue") = paramMyAcCusInvoiceM.EInvoiceTotalDiscountValue
                vNewDataRowM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusInvoiceM.EInvoiceTotalFeeChargeAmount
                vNewDataRowM("EInvoiceTotalTaxAmount") = paramMyAcCusInvoiceM.EInvoiceTotalTaxAmount
                vNewDataRowM("EInvoiceTotalPayableAmount") = paramMyAcCusInvoiceM.EInvoiceTotalPayableAmount
                vNewDataRowM("EInvoiceRoundingAmount") = paramMyAcCusInvoiceM.EInvoiceRoundingAmount
                vNewDataRowM("AcEInvoicePaymentModeID") = paramMyAcCusInvoiceM.AcEInvoicePaymentModeID
                vNewDataRowM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusInvoiceM.EInvoiceSupplierBankAccountNumber
                vNewDataRowM("EInvoicePaymentTerms") = paramMyAcCusInvoiceM.EInvoicePaymentTerms
                vNewDataRowM("EInvoicePrePaymentAmount") = paramMyAcCusInvoiceM.EInvoicePrePaymentAmount
                If paramMyAcCusInvoiceM.EInvoicePrePaymentDate Is Nothing Then
                    vNewDataRowM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    vNewDataRowM("EInvoicePrePaymentDate") = paramMyAcCusInvoiceM.EInvoicePrePaymentDate
                End If
                If paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime Is Nothing Then
                    vNewDataRowM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    vNewDataRowM("EInvoicePrePaymentDateTime") = paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime
                End If
                vNewDataRowM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusInvoiceM.EInvoicePrePaymentReferenceNumber
                vNewDataRowM("EInvoiceBillReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceBillReferenceNumber
                vNewDataRowM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusInvoiceM.EInvoiceIsShippingRecipientApplicable
                vNewDataRowM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusInvoiceM.EInvoiceIsBillingSameAsShipping
                vNewDataRowM("EInvoiceShippingRecipientName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientName
                vNewDataRowM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine0
                vNewDataRowM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine1
                vNewDataRowM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine2
                vNewDataRowM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone
                vNewDataRowM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressCityName
                vNewDataRowM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient
                vNewDataRowM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient
                vNewDataRowM("EInvoiceShippingRecipientTIN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientTIN
                vNewDataRowM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber
                vNewDataRowM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientIsMalaysian
                vNewDataRowM("EInvoiceShippingRecipientRegType") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegType
                vNewDataRowM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC
                vNewDataRowM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT
                vNewDataRowM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN
                vNewDataRowM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY
                vNewDataRowM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormReferenceNumber
                vNewDataRowM("EInvoiceIncoterms") = paramMyAcCusInvoiceM.EInvoiceIncoterms
                vNewDataRowM("EInvoiceFreeTradeAgreement") = paramMyAcCusInvoiceM.EInvoiceFreeTradeAgreement
                vNewDataRowM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter
                vNewDataRowM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber
                vNewDataRowM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalDiscountAmount
                vNewDataRowM("EInvoiceAdditionalFeeAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalFeeAmount
                vNewDataRowM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusInvoiceM.EInvoiceOtherChargesIsEnabled
                vNewDataRowM("EInvoiceOtherChargesAmount") = paramMyAcCusInvoiceM.EInvoiceOtherChargesAmount
                vNewDataRowM("EInvoiceOtherChargesReason") = paramMyAcCusInvoiceM.EInvoiceOtherChargesReason
                vNewDataRowM("EInvoiceSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionUUID
                vNewDataRowM("EInvoiceValidationUUID") = paramMyAcCusInvoiceM.EInvoiceValidationUUID
                If paramMyAcCusInvoiceM.EInvoiceValidationDateTime Is Nothing Then
                    vNewDataRowM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceValidationDateTime") = paramMyAcCusInvoiceM.EInvoiceValidationDateTime
                End If
                If paramMyAcCusInvoiceM.EInvoiceValidationDate Is Nothing Then
                    vNewDataRowM("EInvoiceValidationDate") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceValidationDate") = paramMyAcCusInvoiceM.EInvoiceValidationDate
                End If
                vNewDataRowM("EInvoiceValidationLink") = paramMyAcCusInvoiceM.EInvoiceValidationLink
                vNewDataRowM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentUUID
                vNewDataRowM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                vNewDataRowM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentIsRejected
                vNewDataRowM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode
                vNewDataRowM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage
                vNewDataRowM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget
                vNewDataRowM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate Is Nothing Then
                    vNewDataRowM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate
                End If
                vNewDataRowM("EInvoiceSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBy
                vNewDataRowM("EInvoiceSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBody
                If paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate Is Nothing Then
                    vNewDataRowM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate
                End If
                vNewDataRowM("EInvoiceSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBy
                vNewDataRowM("EInvoiceSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBody
                vNewDataRowM("EInvoiceSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseIsError
                vNewDataRowM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode
                vNewDataRowM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorCode
                vNewDataRowM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorMessage
                vNewDataRowM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorTarget
                vNewDataRowM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    vNewDataRowM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate
                End If
                vNewDataRowM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBy
                vNewDataRowM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    vNewDataRowM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate
                End If
                vNewDataRowM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBy
                vNewDataRowM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBody
                vNewDataRowM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseIsError
                vNewDataRowM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                vNewDataRowM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode
                vNewDataRowM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage
                vNewDataRowM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget
                vNewDataRowM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails
                vNewDataRowM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID
                vNewDataRowM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    vNewDataRowM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                vNewDataRowM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus
                vNewDataRowM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID
                vNewDataRowM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                vNewDataRowM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID
                vNewDataRowM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID
                vNewDataRowM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName
                vNewDataRowM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                vNewDataRowM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                vNewDataRowM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName
                vNewDataRowM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID
                vNewDataRowM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    vNewDataRowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    vNewDataRowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    vNewDataRowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                vNewDataRowM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales
                vNewDataRowM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                vNewDataRowM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount
                vNewDataRowM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal
                vNewDataRowM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    vNewDataRowM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    vNewDataRowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                vNewDataRowM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason
                vNewDataRowM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcCusInvoiceM.EInvoiceCancelRequestDate Is Nothing Then
                    vNewDataRowM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceCancelRequestDate") = paramMyAcCusInvoiceM.EInvoiceCancelRequestDate
                End If
                vNewDataRowM("EInvoiceCancelRequestBy") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBy
                vNewDataRowM("EInvoiceCancelRequestBody") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBody
                If paramMyAcCusInvoiceM.EInvoiceCancelResponseDate Is Nothing Then
                    vNewDataRowM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceCancelResponseDate") = paramMyAcCusInvoiceM.EInvoiceCancelResponseDate
                End If
                vNewDataRowM("EInvoiceCancelResponseBy") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBy
                vNewDataRowM("EInvoiceCancelResponseBody") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBody
                vNewDataRowM("EInvoiceCancelResponseIsError") = paramMyAcCusInvoiceM.EInvoiceCancelResponseIsError
                vNewDataRowM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode
                vNewDataRowM("EInvoiceCancelResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorCode
                vNewDataRowM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorMessage
                vNewDataRowM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorTarget
                vNewDataRowM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorDetails
                vNewDataRowM("EInvoiceProcessStamp") = paramMyAcCusInvoiceM.EInvoiceProcessStamp
                vNewDataRowM("EInvoiceProcessName") = paramMyAcCusInvoiceM.EInvoiceProcessName
                vNewDataRowM("EInvoiceProcessBy") = paramMyAcCusInvoiceM.EInvoiceProcessBy
                If paramMyAcCusInvoiceM.EInvoiceProcessStartDate Is Nothing Then
                    vNewDataRowM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceProcessStartDate") = paramMyAcCusInvoiceM.EInvoiceProcessStartDate
                End If
                If paramMyAcCusInvoiceM.EInvoiceProcessEndDate Is Nothing Then
                    vNewDataRowM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    vNewDataRowM("EInvoiceProcessEndDate") = paramMyAcCusInvoiceM.EInvoiceProcessEndDate
                End If
                vNewDataRowM("EInvoiceProcessLog") = paramMyAcCusInvoiceM.EInvoiceProcessLog
                vNewDataRowM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusInvoiceM.EInvoiceSEPSelfServiceUrl
                vNewDataRowM("EInvoiceMatchType") = paramMyAcCusInvoiceM.EInvoiceMatchType
                vNewDataRowM("EInvoiceMatchDocumentNo") = paramMyAcCusInvoiceM.EInvoiceMatchDocumentNo
                vNewDataRowM("EInvoiceMatchReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceMatchReferenceNumber

                ' The header row must exist in vDataTableM before Update, or no header INSERT is
                ' generated.
                vDataTableM.Rows.Add(vNewDataRowM)

                ' One line row per model line, in list order; ItemNo and ItemDisplaySeq were
                ' numbered in DoCalculate and are copied as they are.
                For Each vRow As SmartAcc.DynaMod.Models.AcCusInvoiceD In paramMyAcCusInvoiceD

                    Dim vNewDataRowD As DataRow = vDataTableD.NewRow
                    vNewDataRowD("AcCusInvoiceDID") = vRow.AcCusInvoiceDID
                    vNewDataRowD("AcCusInvoiceMID") = vRow.AcCusInvoiceMID
                    vNewDataRowD("ItemNo") = vRow.ItemNo
                    vNewDataRowD("ItemDisplaySeq") = vRow.ItemDisplaySeq
                    vNewDataRowD("AcCompanyID") = vRow.AcCompanyID
                    vNewDataRowD("AcStockID") = vRow.AcStockID
                    vNewDataRowD("AcStockUOMID") = vRow.AcStockUOMID
                    vNewDataRowD("ItemUnitPrice") = vRow.ItemUnitPrice
                    vNewDataRowD("ItemQuantity") = vRow.ItemQuantity
                    vNewDataRowD("ItemGrossTotal") = vRow.ItemGrossTotal
                    ' The If(... Is Nothing, DBNull.Value, ...) form turns a Nothing string into
                    ' NULL. DoCalculate sets most of these to String.Empty rather than Nothing,
                    ' and an empty string is saved as empty text, not NULL.
                    vNewDataRowD("ItemDiscountType") = If(vRow.ItemDiscountType Is Nothing, DBNull.Value, vRow.ItemDiscountType)
                    vNewDataRowD("ItemDiscountAmount") = vRow.ItemDiscountAmount
                    vNewDataRowD("ItemTotalPrice") = vRow.ItemTotalPrice
                    vNewDataRowD("ItemCurrencyRate") = vRow.ItemCurrencyRate
                    vNewDataRowD("ItemLocalGrossTotal") = vRow.ItemLocalGrossTotal
                    vNewDataRowD("ItemLocalDiscountAmount") = vRow.ItemLocalDiscountAmount
                    vNewDataRowD("ItemLocalTotalPrice") = vRow.ItemLocalTotalPrice
                    vNewDataRowD("ItemRemark1") = If(vRow.ItemRemark1 Is Nothing, DBNull.Value, vRow.ItemRemark1)
                    vNewDataRowD("ItemRemark2") = If(vRow.ItemRemark2 Is Nothing, DBNull.Value, vRow.ItemRemark2)
                    vNewDataRowD("MatchIsActive") = vRow.MatchIsActive
                    vNewDataRowD("MatchType") = If(vRow.MatchType Is Nothing, DBNull.Value, vRow.MatchType)
                    vNewDataRowD("MatchDocumentNo") = If(vRow.MatchDocumentNo Is Nothing, DBNull.Value, vRow.MatchDocumentNo)
                    vNewDataRowD("MatchItemNo") = vRow.MatchItemNo
                    vNewDataRowD("CreateBy") = If(vRow.CreateBy Is Nothing, DBNull.Value, vRow.CreateBy)
                    ' CreateDate and EditDate get the same Nothing test, but DoCalculate always
                    ' sets both, so the build timestamp is what is stored.
                    vNewDataRowD("CreateDate") = If(vRow.CreateDate Is Nothing, DBNull.Value, vRow.CreateDate)
                    vNewDataRowD("EditBy") = If(vRow.EditBy Is Nothing, DBNull.Value, vRow.EditBy)
                    vNewDataRowD("EditDate") = If(vRow.EditDate Is Nothing, DBNull.Value, vRow.EditDate)
                    vNewDataRowD("Stamp") = vRow.Stamp
                    vNewDataRowD("AcTaxID") = If(vRow.AcTaxID Is Nothing, DBNull.Value, vRow.AcTaxID)
                    vNewDataRowD("ItemIsGSTInclusive") = vRow.ItemIsGSTInclusive
                    vNewDataRowD("ItemIsCapitalGoods") = vRow.ItemIsCapitalGoods
                    vNewDataRowD("ItemGSTPercent") = vRow.ItemGSTPercent
                    vNewDataRowD("ItemUnitPriceInput") = vRow.ItemUnitPriceInput
                    vNewDataRowD("ItemUnitPriceWithGST") = vRow.ItemUnitPriceWithGST
                    vNewDataRowD("ItemUnitPriceWithoutGST") = vRow.ItemUnitPriceWithoutGST
                    vNewDataRowD("ItemGrossTotalWithGST") = vRow.ItemGrossTotalWithGST
                    vNewDataRowD("ItemGrossTotalWithoutGST") = vRow.ItemGrossTotalWithoutGST
                    vNewDataRowD("ItemDiscountAmountWithGST") = vRow.ItemDiscountAmountWithGST
                    vNewDataRowD("ItemDiscountAmountWithoutGST") = vRow.ItemDiscountAmountWithoutGST
                    vNewDataRowD("ItemTotalPriceWithGST") = vRow.ItemTotalPriceWithGST
                    vNewDataRowD("ItemTotalPriceWithoutGST") = vRow.ItemTotalPriceWithoutGST
                    vNewDataRowD("ItemGSTAmount") = vRow.ItemGSTAmount
                    vNewDataRowD("ItemLocalGSTAmount") = vRow.ItemLocalGSTAmount
                    vNewDataRowD("ItemLocalGrossTotalWithGST") = vRow.ItemLocalGrossTotalWithGST
                    vNewDataRowD("ItemLocalGrossTotalWithoutGST") = vRow.ItemLocalGrossTotalWithoutGST
                    vNewDataRowD("ItemLocalDiscountAmountWithGST") = vRow.ItemLocalDiscountAmountWithGST
                    vNewDataRowD("ItemLocalDiscountAmountWithoutGST") = vRow.ItemLocalDiscountAmountWithoutGST
                    vNewDataRowD("ItemLocalTotalPriceWithGST") = vRow.ItemLocalTotalPriceWithGST
                    vNewDataRowD("ItemLocalTotalPriceWithoutGST") = vRow.ItemLocalTotalPriceWithoutGST
                    vNewDataRowD("AccountNoItem") = vRow.AccountNoItem
                    vNewDataRowD("AccountNoGST") = vRow.AccountNoGST
                    vNewDataRowD("AcAccountDepartmentID") = vRow.AcAccountDepartmentID
                    vNewDataRowD("AcAccountJobID") = vRow.AcAccountJobID
                    vNewDataRowD("AcDocumentChannelID") = If(vRow.AcDocumentChannelID Is Nothing, DBNull.Value, vRow.AcDocumentChannelID)
                    vNewDataRowD("AcDocumentChannelStoreID") = If(vRow.AcDocumentChannelStoreID Is Nothing, DBNull.Value, vRow.AcDocumentChannelStoreID)
                    vNewDataRowD("AcDocumentChannelOrderID") = If(vRow.AcDocumentChannelOrderID Is Nothing, DBNull.Value, vRow.AcDocumentChannelOrderID)
                    vNewDataRowD("AcDocumentChannelOrderItemID") = If(vRow.AcDocumentChannelOrderItemID Is Nothing, DBNull.Value, vRow.AcDocumentChannelOrderItemID)
                    ' Lines built in DoCalculate have an empty salesman, so each line takes the
                    ' header salesman, or "NA" when that is empty too.
                    vNewDataRowD("AcSalesmanID") = If(Not String.IsNullOrEmpty(vRow.AcSalesmanID), vRow.AcSalesmanID, If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcSalesmanID), "NA", paramMyAcCusInvoiceM.AcSalesmanID))
                    vNewDataRowD("AcSalesmanID02") = If(vRow.AcSalesmanID02 Is Nothing, DBNull.Value, vRow.AcSalesmanID02)
                    vNewDataRowD("SalesmanCommissionAmount") = vRow.SalesmanCommissionAmount
                    vNewDataRowD("SalesmanCommissionAmount02") = vRow.SalesmanCommissionAmount02
                    vNewDataRowD("AcTariffID") = If(vRow.AcTariffID Is Nothing, DBNull.Value, vRow.AcTariffID)
                    vNewDataRowD("AcDocumentMarketplaceOrderID") = If(vRow.AcDocumentMarketplaceOrderID Is Nothing, DBNull.Value, vRow.AcDocumentMarketplaceOrderID)
                    vNewDataRowD("AcDocumentMarketplaceChannelName") = If(vRow.AcDocumentMarketplaceChannelName Is Nothing, DBNull.Value, vRow.AcDocumentMarketplaceChannelName)
                    vNewDataRowD("StockBarcode") = If(vRow.StockBarcode Is Nothing, DBNull.Value, vRow.StockBarcode)
                    vNewDataRowD("ItemRemark3") = If(vRow.ItemRemark3 Is Nothing, DBNull.Value, vRow.ItemRemark3)
                    vNewDataRowD("AcEInvoiceItemClassificationID") = If(vRow.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, vRow.AcEInvoiceItemClassificationID)
                    ' Written without a Nothing test; DoCalculate always derives it from
                    ' ItemRemark1 text, so it is at least an empty string.
                    vNewDataRowD("EInvoiceItemDescription") = vRow.EInvoiceItemDescription
                    vNewDataRowD("EInvoiceItemUnitPrice") = vRow.EInvoiceItemUnitPrice
                    vNewDataRowD("AcEInvoiceItemTaxTypeID") = vRow.AcEInvoiceItemTaxTypeID
                    vNewDataRowD("EInvoiceItemTaxRate") = vRow.EInvoiceItemTaxRate
                    vNewDataRowD("EInvoiceItemTaxAmount") = vRow.EInvoiceItemTaxAmount
                    vNewDataRowD("EInvoiceItemTaxExemptionDetails") = If(vRow.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, vRow.EInvoiceItemTaxExemptionDetails)
                    vNewDataRowD("EInvoiceItemAmountExemptedFromTax") = vRow.EInvoiceItemAmountExemptedFromTax
                    vNewDataRowD("EInvoiceItemSubTotal") = vRow.EInvoiceItemSubTotal
                    vNewDataRowD("EInvoiceItemTotalExcludingTax") = vRow.EInvoiceItemTotalExcludingTax
                    vNewDataRowD("EInvoiceItemQuantity") = vRow.EInvoiceItemQuantity
                    vNewDataRowD("EInvoiceItemMeasurement") = If(vRow.EInvoiceItemMeasurement Is Nothing, DBNull.Value, vRow.EInvoiceItemMeasurement)
                    vNewDataRowD("EInvoiceItemDiscountRate") = vRow.EInvoiceItemDiscountRate
                    vNewDataRowD("EInvoiceItemDiscountAmount") = vRow.EInvoiceItemDiscountAmount
                    vNewDataRowD("EInvoiceItemFeeChargeRate") = vRow.EInvoiceItemFeeChargeRate
                    vNewDataRowD("EInvoiceItemFeeChargeAmount") = vRow.EInvoiceItemFeeChargeAmount
                    vNewDataRowD("EInvoiceItemProductTariffCode") = If(vRow.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, vRow.EInvoiceItemProductTariffCode)
                    vNewDataRowD("AcEInvoiceItemOriginCountryID") = If(vRow.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, vRow.AcEInvoiceItemOriginCountryID)
                    vNewDataRowD("AcINCardPointExemptID") = If(vRow.AcINCardPointExemptID Is Nothing, DBNull.Value, vRow.AcINCardPointExemptID)

                    vDataTableD.Rows.Add(vNewDataRowD)

                Next

                ' The header is written before the lines, so the lines are inserted after their
                ' AcCusInvoiceMID row exists. If the line insert fails, the header insert is
                ' rolled back.
                vSQLConnection.Open()
                ' Disposing the transaction at the end of Using rolls it back when Commit was not
                ' reached, which is how a failed line insert also removes the header insert.
                Using vSQLTransaction As SqlTransaction = vSQLConnection.BeginTransaction()
                    vSQLAdapterM.SelectCommand.Transaction = vSQLTransaction
                    vSQLAdapterD.SelectCommand.Transaction = vSQLTransaction
                    vSQLAdapterM.Update(vDataTableM)
                    vSQLAdapterD.Update(vDataTableD)
                    ' Reached only when both updates succeeded; any exception from them skips
                    ' Commit and goes to the Catch below.
                    vSQLTransaction.Commit()
                End Using

            End Using

            vResult = True

        Catch ex As Exception
            ' The message is returned rather than logged; DoSyncData throws it as a new exception,
            ' which ends the run.
            paramError = ex.Message
            vResult = False
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Runs the posting procedure for one saved invoice. It is called only after DoSaveToDatabase
    ''' returned True. Any exception is returned in paramError with False.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusInvoiceM As SmartAcc.DynaMod.Models.AcCusInvoiceM, ByRef paramError As String) As Boolean
        Dim vResult As Boolean = False

        Try

            ' A connection of its own, opened after the save's connection was closed, so the
            ' procedure runs against the committed header and lines.
            Using vConnection As SqlConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)

                vConnection.Open()

                ' The timeout is 600 seconds, i.e. 10 minutes, for a single posting.
                Dim vCmd As SqlCommand = New SqlCommand("EXEC pfPostCusInvoiceEInvoice @AcCusInvoiceMID", vConnection) With {
                                                         .CommandType = CommandType.Text,
                                                         .CommandTimeout = 600}

                ' The document number is passed as a parameter, not joined into the EXEC text.
                vCmd.Parameters.AddWithValue("AcCusInvoiceMID", paramMyAcCusInvoiceM.AcCusInvoiceMID)
                ' The affected-row count is ignored; only an exception, such as an error raised by
                ' the procedure or the 600-second timeout, makes the result False.
                vCmd.ExecuteNonQuery()

                vConnection.Close()

            End Using

            vResult = True

        Catch ex As Exception
            ' As with the save, DoSyncData rethrows this message and the run stops, leaving this
            ' invoice saved but not posted.
            paramError = ex.Message
            vResult = False
        End Try

        Return vResult
    End Function


    ''' <summary>
    ''' These header names must match the sheet exactly and must cover every column read in
    ''' DoSyncData and DoCalculate. SEQ is required, but no step reads it.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        ' The order here is the order in which missing columns are listed in the error message.
        With FExpectedColumnList
            .Add("Document Date")
            .Add("Document Number")
            .Add("Customer ID")
            .Add("CompanyName")
            .Add("Salesman ID")
            .Add("TERMS")
            .Add("Document Reference")
            .Add("Document Remark")
            .Add("SEQ")
            .Add("Stock ID")
            .Add("Item Remark 1")
            .Add("Quantity")
            .Add("UOM ID")
            .Add("Unit Price")
            .Add("Discount")
            .Add("Tax")
            .Add("TaxInclusive")
            .Add("TaxAmt")
            .Add("Amount")
            .Add("Location ID")
            .Add("Classification")
        End With

    End Sub

    ''' <summary>
    ''' Returns True only when every expected column exists in the first table. Each missing name is
    ''' added to paramColumnsNotFound. Any exception, such as a Nothing dataset or no tables,
    ''' returns False with the list possibly incomplete.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim vResult As Boolean = False
        Try

            Dim vNotFoundColumnCount As Integer = 0

            ' Every expected name is tested even after the first miss, so one failed run lists all
            ' missing headers together instead of one per run.
            For Each vColumn As String In FExpectedColumnList
                ' DataColumnCollection.IndexOf falls back to a case-insensitive match when no
                ' exact name exists, so a header of "terms" satisfies TERMS, whereas extra spaces
                ' in a header name do not.
                If dsExcelImported.Tables.Item(0).Columns.IndexOf(vColumn) < 0 Then
                    vNotFoundColumnCount += 1
                    paramColumnsNotFound.Add(vColumn)
                End If
            Next

            If vNotFoundColumnCount = 0 Then
                vResult = True
            Else
                vResult = False
            End If

        Catch ex As Exception
            vResult = False
        End Try

        Return vResult
    End Function

End Class
