Imports FlexCel.Core
Imports System.IO
Imports System.Net.WebRequestMethods
Imports System.Text
Imports ValbeRo.EldeNix.DynaMod.Models
Imports File = System.IO.File
Imports DevExpress.Data.Helpers
Imports ValbeRo.EldeNix.DynaMod.Controllers

''' <summary>
''' Imports customer debit notes from spreadsheet files in the import folder. For each file it
''' checks columns, then locations, then customers. It then adds salesmen and terms, and builds,
''' saves and posts each new document number. Files with bad columns go to Error, and checked files
''' are copied to Processed.
''' </summary>
Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_CUS_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Starts as an unconfigured connection and is replaced with a new one, built from the task's
    ''' connection string, at the start of every DoSyncData run. The settings cache, the company
    ''' settings object and each AcCustomer load in DoCalculate all receive this same object. No
    ''' method in this class opens, closes or disposes it. DoSaveToDatabase and DoPostingTransaction
    ''' build their own connections instead of using this one.
    ''' </summary>
    Private myConnection As New SqlClient.SqlConnection

    Private colNameDocNumOri As String = "Document Number Original"
    ''' <summary>
    ''' Holds the header names every sheet must carry. DoInit_ExpectedColumnList refills it at the
    ''' start of each run, and IsValidExcelColumns reads it once per file. A column that the import
    ''' reads by name but that is not listed here is not checked up front. A sheet without it then
    ''' fails later with a thrown exception instead of going to the Error folder.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' Set by DoCalculate when a document must be skipped without ending the run. DoSyncData reads
    ''' and clears it after each call.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' Holds the text that DoSyncData logs when isHasError is True. Only the zero currency rate
    ''' path in DoCalculate puts text here. DoSyncData empties it right after logging, so a message
    ''' does not carry over to the next document or run.
    ''' </summary>
    Private ErrorMsg As String = ""
    Private isMoveToError As Boolean = False

    ''' <summary>
    ''' Adds nothing beyond passing the trigger method unchanged to the base class. This class's own
    ''' import work is in DoSyncData.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)

        Call MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' Sets the integration task value held by the base class, once, when the object is created and
    ''' before any run.
    ''' </summary>
    Public Sub New()
        AcIntegrationTaskMID = IntegrationTaskEnum.SYLANOR_IMPORT_CUS_DEBIT_NOTE

    End Sub

    ''' <summary>
    ''' Processes every matching file in the import folder in name order. A thrown exception
    ''' anywhere ends the whole run through the Catch at the end. Only a duplicate document number
    ''' or a zero currency rate skips a single document and lets the run continue.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base class work runs first, before the flags below are reset and before any file is
        ' read.
        MyBase.DoSyncData()

        ' These fields live on the instance and persist between runs, so they are reset at the
        ' start of each run.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        Dim sStartDatePrev As String = Now().ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim isFound As Boolean = False
        Dim recCountWooCommerce As Integer = 0
        Dim sMessage As String = String.Empty

        ' Rebuilt before the file loop, so every file in this run is checked against the same full
        ' list of required headers.
        Call DoInit_ExpectedColumnList()

        ' Kept in a field because DoCalculate loads each customer through it. It is recreated on
        ' every run.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        ' The settings cache is refreshed before the settings object below is created for the same
        ' company and connection.
        SmartCompanySystemSettingCache.Instance(AcCompanyID, myConnection).DoRefreshData(AcCompanyID, myConnection)
        ' Created once per run, after the cache refresh, and passed to DoCalculate for every
        ' document of every file. Account numbers, the cent rounding option, the e-invoice
        ' effective-date test, and the supplier registration and address fields on each note all
        ' come from this one object.
        Dim myCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' Used only for its EInvoiceVersion, which DoCalculate copies onto each header.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)


        ' Documents committed and files already moved before an exception stay as they are. The
        ' file being processed when the exception happens is neither moved nor deleted, so it is
        ' read again on the next run.
        Try

            ' Declared once for the whole run and set when a duplicate document number is found,
            ' a currency rate is zero, or a file fails its column, location or customer check. It
            ' decides the final status.
            Dim isErrorFound As Boolean = False
            Dim oSmartIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            Dim iFileCount As Integer = 0
            Dim iTotalFileToProcess As Integer = 0

            ' ImportPath comes from the base class. If the folder does not exist or cannot be
            ' read, GetFiles throws, and the outer Catch fails the run before any file is opened.
            Dim sExcelFolderToSearch = ImportPath

            ' Passed to GetFiles as its search pattern, so it may hold wildcards, and it decides
            ' which files in the folder count as imports.
            Dim sExcelFileFilter As String = FileFormatFileName

            ' Subfolders of the import folder, created only when a file is first moved into one of
            ' them.
            Dim sErrorFolderToMove As String = IO.Path.Combine(sExcelFolderToSearch, "Error")
            Dim sProcessedFolderToMove As String = IO.Path.Combine(sExcelFolderToSearch, "Processed")

            ' Only the top folder is searched, so files already moved into the Error and Processed
            ' subfolders are not picked up again. Sorting makes files run in name order.
            Dim sFiles() As String = System.IO.Directory.GetFiles(sExcelFolderToSearch, sExcelFileFilter, IO.SearchOption.TopDirectoryOnly)
            ' Array.Sort uses the default, culture-aware string comparison on the full paths, so
            ' files are ordered as text and not by number. A file whose name ends in 10 sorts
            ' before one ending in 2, because the character 1 comes before 2.
            Array.Sort(sFiles)

            iTotalFileToProcess = sFiles.Length

            ' The bar counts files started, not documents: Maximum is the file count, and Position
            ' rises by one as each file begins. With no matching files both stay 0, the loop body
            ' never runs, isErrorFound stays False, and the run ends with Success.
            pbarMaster.Properties.Maximum = iTotalFileToProcess
            pbarMaster.Position = 0

            For Each sFile In sFiles
                ' Reset for each file so a failed location or customer lookup in one file does not
                ' block the checks of the next.
                SyncStatus = SyncStatusEnum.Success
                ' Set only when this file has a document skipped for mixed dates or a zero
                ' currency rate. It decides whether the file is deleted after its copy to
                ' Processed. isErrorFound carries the same failure into the run's final status.
                Dim isErrorFoundInFile As Boolean = False

                ' Counts every file started, including files later rejected, so the first number
                ' in the label matches the progress bar position.
                iFileCount += 1

                recCountWooCommerce = recCountWooCommerce + 1

                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]",
                                             sFile,
                                             iFileCount.ToString("n0"),
                                             iTotalFileToProcess.ToString("n0"))
                ' The label text is reused as the log entry, so the log and the screen show the
                ' same full path and counts.
                Call DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' Lets the form repaint the progress label and bar during the long loop. The same
                ' call follows each later progress update.
                Application.DoEvents()

                ' Collects only this file's missing-column report. It is written to the task log
                ' once, inside the rejection branch. SyncErrorLog receives the same lines as they
                ' are built.
                Dim stbFileError As New StringBuilder

                Dim oExcelLib As New SmartExcelLib
                ' Reads the file through SmartExcelLib, passing True as the second argument; what
                ' that flag does is decided inside that class. A read that throws here ends the
                ' whole run through the outer Catch, and the file is left in the import folder.
                oExcelLib.DoImportFile(sFile, True)

                ' Only the first table of the returned dataset is used anywhere below, so data on
                ' any other table is ignored.
                Dim FExcelDataSet As DataSet = oExcelLib.DatasetForProcessing
                ' If the reader returns no table, this block is skipped and the column check below
                ' fails through its Catch, so the file goes to the Error folder.
                If FExcelDataSet IsNot Nothing AndAlso FExcelDataSet.Tables.Count > 0 Then
                    ' The renaming and trimming below change this table in place. Every later
                    ' view, lookup and grouping, and every read in DoCalculate, therefore sees the
                    ' cleaned headers and values.
                    Dim dtCusDebitNote = FExcelDataSet.Tables(0)

                    For Each col As DataColumn In dtCusDebitNote.Columns
                        ' ChrW(160) is the non-breaking space. Replacing it and trimming lets a
                        ' header that contains one match the expected column names exactly.
                        col.ColumnName = col.ColumnName.Replace(ChrW(160), " ").Trim()
                    Next

                    ' Only key and text columns are listed. Quantity, Unit Price, Discount,
                    ' Amount, TaxInclusive, TaxAmt, Currency Rate and Document Date are not
                    ' trimmed here. Document Date is trimmed when DoCalculate parses it, and the
                    ' numeric cells go straight to their conversions.
                    Dim columnsToTrim As String() = {
                        "Document Number", "Customer ID", "CompanyName", "Salesman ID",
                        "TERMS", "Document Reference", "Document Number Original",
                        "Document Remark", "Stock ID", "Item Remark 1", "UOM ID",
                        "Tax", "Location ID", "Classification"
                    }

                    ' Trimming must happen before the lookups and the grouping by document number.
                    ' Without it, " DN001" and "DN001" would be checked and grouped as two
                    ' different IDs. Cells holding DBNull are left as they are, and listed columns
                    ' missing from the sheet are skipped.
                    For Each row As DataRow In dtCusDebitNote.Rows
                        For Each colName As String In columnsToTrim
                            If dtCusDebitNote.Columns.Contains(colName) AndAlso Not IsDBNull(row(colName)) Then
                                ' Writing ToString().Trim() back stores the trimmed text form of
                                ' whatever the cell held. For example, a cell holding " C001 "
                                ' becomes "C001" before any lookup or grouping runs.
                                row(colName) = row(colName).ToString().Trim()
                            End If
                        Next
                    Next
                End If

                Dim isValidExcel As Boolean = False

                Dim strMissingColumnList As New List(Of String)

                ' Runs even when the reader returned no table. The check then throws internally,
                ' catches the exception and returns False without adding to the list. The report
                ' below therefore names the file but lists no columns under it.
                isValidExcel = IsValidExcelColumns(FExcelDataSet, strMissingColumnList)

                If isValidExcel = False Then

                    stbFileError.AppendLine()
                    ' The same header text is built twice: once for this file's log entry and once
                    ' in SyncErrorLog. SyncErrorLog is appended to across all files of the run and
                    ' is not cleared per file.
                    stbFileError.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", sFile, vbNewLine))

                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", sFile, vbNewLine))

                    ' Names appear one per line, in the order of the expected column list, under
                    ' the two header lines above.
                    For Each strMsg As String In strMissingColumnList

                        stbFileError.AppendLine(String.Format("{0}", strMsg))

                        SyncErrorLog.AppendLine(String.Format("{0}", strMsg))

                    Next

                End If

                '-----------------------------------------------------------
                ' If File Format is invalid return file
                '-----------------------------------------------------------
                If isValidExcel = False Then

                    ' The full list of missing columns goes to the task log as well as to
                    ' SyncErrorLog.
                    Call DoAddLog(stbFileError.ToString())

                    ' The Error folder is created on demand. Creating it sits outside the inner
                    ' Try, so if creation fails, the exception reaches the outer Catch and ends
                    ' the run while the file is still in the import folder.
                    If System.IO.Directory.Exists(sErrorFolderToMove) = False Then
                        System.IO.Directory.CreateDirectory(sErrorFolderToMove)
                    End If
                    Try
                        ' Copying with overwrite and then deleting acts as a move that replaces a
                        ' file of the same name already in Error. If the copy fails, the original
                        ' stays and the failure is only added to the error log.
                        System.IO.File.Copy(sFile, System.IO.Path.Combine(sErrorFolderToMove, System.IO.Path.GetFileName(sFile)), True)
                        System.IO.File.Delete(sFile)
                    Catch ex_CopyFileToError As Exception
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", sErrorFolderToMove, ex_CopyFileToError.Message))
                    End Try

                    ' isErrorFound is set even when the move failed, so the run ends Failed either
                    ' way. Continue For skips the location and customer checks and the status
                    ' check at the end of the loop; that check is not needed here because the flag
                    ' is already set.
                    isErrorFound = True
                    Continue For

                End If

                '-----------------------------------------------------------
                ' Check if all location(s) exists 
                '-----------------------------------------------------------
                FExcelDataSet.Tables(0).Columns.Add("LocationTrim", GetType(String),
                                       "TRIM([Location ID])")
                ' The distinct, non-blank location IDs, so each is looked up once however many
                ' rows use it.
                Dim viewLoc As New DataView(FExcelDataSet.Tables(0))

                ' TRIM in a DataColumn expression strips leading and trailing whitespace. The
                ' computed column is added to the sheet table itself and stays there for the rest
                ' of this file. Because Location ID was already trimmed, the filter mainly drops
                ' rows whose Location ID is empty or DBNull.
                viewLoc.RowFilter = "LocationTrim IS NOT NULL AND LocationTrim <> ''"
                Dim distinctLocationID() As String = {"Location ID"}
                ' ToTable with distinct set to True keeps one row per different Location ID. Rows
                ' holding L1, L1, L2 and a blank give a table of two rows, L1 and L2, so only two
                ' lookups run.
                Dim distinctLocationIDDt As DataTable = viewLoc.ToTable(True, distinctLocationID)

                Dim stbLocationError As New StringBuilder
                Dim strLocationID As String

                ' Every distinct location is checked before deciding, so the log lists all missing
                ' IDs at once. Any miss marks the file failed. No customers are then checked,
                ' nothing is added or saved, and the file stays in the import folder to be read
                ' again on the next run.
                For Each row As DataRow In distinctLocationIDDt.Rows
                    ' Each distinct ID is looked up through SmartIntegrationLib with the task's
                    ' database connection object. A lookup that throws is not caught per file, so
                    ' it ends the whole run.
                    strLocationID = row("Location ID").ToString()
                    If SmartIntegrationLib.IsLocationExists(strLocationID, myDBConnection) = False Then
                        Call DoAddLog(String.Format("Location ID: {0} not found.", strLocationID))
                        stbLocationError.AppendLine(String.Format("Location ID: {0} not found.", strLocationID))
                        SyncErrorLog.AppendLine(String.Format("Location ID: {0} not found.", strLocationID))
                        ' SyncStatus serves as the pass flag for this file's checks. It was reset
                        ' to Success when the file started, and the run's final status is decided
                        ' later from isErrorFound.
                        SyncStatus = SyncStatusEnum.Failed
                    End If
                Next


                '-----------------------------------------------------------
                ' Check if all customer(s) exists 
                '-----------------------------------------------------------
                If SyncStatus <> SyncStatusEnum.Failed Then

                    ' Customers are checked only when every location was found. As with locations,
                    ' blank or whitespace-only IDs are filtered out and not checked, and each
                    ' distinct ID is looked up once.
                    FExcelDataSet.Tables(0).Columns.Add("CustomerTrim", GetType(String),
                                       "TRIM([Customer ID])")
                    Dim viewCus As New DataView(FExcelDataSet.Tables(0))

                    ' As with locations, three rows holding C1 and one row with a blank Customer
                    ' ID give a single distinct row, C1, and a single lookup.
                    viewCus.RowFilter = "CustomerTrim IS NOT NULL AND CustomerTrim <> ''"
                    Dim distinctCustomerID() As String = {"Customer ID"}
                    Dim distinctCustomerIDDt As DataTable = viewCus.ToTable(True, distinctCustomerID)

                    Dim stbCustomerError As New StringBuilder
                    Dim strCustomerID As String

                    For Each row As DataRow In distinctCustomerIDDt.Rows
                        strCustomerID = row("Customer ID").ToString()
                        ' A row whose Customer ID is blank is filtered out above and never
                        ' checked. Such a row can still reach DoCalculate, where AcCustomer is
                        ' loaded with that empty text.
                        If SmartIntegrationLib.IsExists_AcCustomerID(strCustomerID, myDBConnection) = False Then
                            Call DoAddLog(String.Format("Customer ID: {0} not found.", strCustomerID))
                            stbCustomerError.AppendLine(String.Format("Customer ID: {0} not found.", strCustomerID))
                            SyncErrorLog.AppendLine(String.Format("Customer ID: {0} not found.", strCustomerID))
                            SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next

                    ' Salesmen and terms are added only after every location and customer passed,
                    ' so a rejected file adds nothing to them. Both calls run before any document
                    ' is built or saved.
                    If SyncStatus <> SyncStatusEnum.Failed Then

                        '-----------------------------------------------------------
                        ' Do SmartIntegrationLib.DoAddSalesmans
                        '-----------------------------------------------------------
                        SmartIntegrationLib.DoAddSalesmans((From row As DataRow In FExcelDataSet.Tables(0).Rows Select row.Field(Of String)("Salesman ID")).Distinct.ToList, myDBConnection)

                        '-----------------------------------------------------------
                        ' Do SmartIntegrationLib.DoAddTerms
                        '-----------------------------------------------------------
                        SmartIntegrationLib.DoAddTerms((From row As DataRow In FExcelDataSet.Tables(0).Rows Select row.Field(Of String)("TERMS")).Distinct.ToList, myDBConnection)

                        ' Distinct keeps first-appearance order, so documents are created in the
                        ' order their first row appears. Rows of one document need not be
                        ' adjacent, since each document's rows are gathered again by a filter.
                        Dim listDocumentNumber As List(Of String) = (From row As DataRow In FExcelDataSet.Tables(0).Rows Select row.Field(Of String)("Document Number")).Distinct.ToList()

                        ' Counts the document numbers actually handled, whether each is then
                        ' created, skipped as already existing, or skipped for mixed dates. Blank
                        ' numbers are not counted.
                        Dim iRowCount As Integer = 0
                        ' Can include blank entries. Field(Of String) returns Nothing for a DBNull
                        ' cell, and Distinct keeps one Nothing and one empty string if both
                        ' appear, so the total can be larger than the number of real documents.
                        Dim iTotalRows As Integer = listDocumentNumber.Count

                        ' Each document number is handled on its own. A GoTo skip, the Exit For on
                        ' a zero rate, and a successful post all move on to the next number. Any
                        ' Throw leaves this loop, the file and the run.
                        For Each sDocNum In listDocumentNumber


                            ' In VB a Nothing string compares equal to String.Empty, so this one
                            ' test skips both blank and missing document numbers. Skipped entries
                            ' are not counted in iRowCount, so the progress count can stop short
                            ' of iTotalRows.
                            If sDocNum = String.Empty Or sDocNum Is Nothing Then
                                ' The label sits just before Next, so this GoTo acts as a continue
                                ' for the document loop, and nothing else runs for a blank number.
                                GoTo Continue_INSERT_CUS_DEBIT_TABLE
                            End If

                            iRowCount += 1

                            ' Shows the document's position among all distinct numbers; the total
                            ' includes any blank entries.
                            lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]",
                                                sDocNum,
                                                iRowCount.ToString("n0"),
                                                iTotalRows.ToString("n0"))
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            ' Document numbers that already exist in the database are skipped.
                            ' Re-reading a file that was left in place therefore inserts only the
                            ' documents not yet saved.
                            If SmartIntegrationLib.IsExists_AcCusDebitNoteMID(sDocNum, myDBConnection) = False Then

                                ' Logged only for numbers not yet in the database, before any
                                ' table is built for them.
                                DoAddLog(String.Format("Creating New Document: {0}", sDocNum))
                                Application.DoEvents()

                                ' A new view over the whole sheet table for this document.
                                ' Creating and filtering a view does not change or reorder the
                                ' table.
                                Dim viewCusDebitNoteD As New DataView(FExcelDataSet.Tables(0))

                                ' The same filter text is reused at 316 to gather the document's
                                ' line rows, so header and lines come from exactly the same set of
                                ' sheet rows.
                                Dim scriptCusDebitNoteD As New SymeTra("[Document Number] = @DocumentNumber#s")
                                scriptCusDebitNoteD.SetParameter("DocumentNumber", sDocNum, True)
                                ' The text produced from the template and the document number set
                                ' above becomes the RowFilter, so the view holds only this
                                ' document's rows. Because of the earlier trim, a cell with stray
                                ' spaces around the number joins the same document.
                                viewCusDebitNoteD.RowFilter = scriptCusDebitNoteD.GenerateScript(False)

                                ' Currency Rate must stay in this list because DoCalculate reads
                                ' it from the header table, not from the line table. Removing any
                                ' name that DoCalculate reads by name would make that read throw
                                ' and end the run.
                                Dim columnsCusDebitNoteM As String() = {
                                    "Document Date",
                                    "Document Number",
                                    "Customer ID",
                                    "CompanyName",
                                    "Salesman ID",
                                    "TERMS",
                                    "Document Reference",
                                    "Document Number Original",
                                    "Document Remark",
                                    "Location ID",
                                    "Currency Rate"
                                }

                                ' ToTable with distinct set to False keeps one row per sheet row;
                                ' the grouping below collapses them.
                                Dim dtCusDebitNoteM As DataTable = viewCusDebitNoteD.ToTable(False, columnsCusDebitNoteM)
                                ' Rows of one document are collapsed on date and number only.
                                ' Every other header column, such as customer, terms, location and
                                ' currency rate, is taken from the first row of each group. If
                                ' rows with the same number carry two different dates, two groups
                                ' remain and the document is skipped below.
                                dtCusDebitNoteM = dtCusDebitNoteM.AsEnumerable().
                                    GroupBy(Function(row) New With {
                                        Key .DocumentDate = row("Document Date"),
                                        Key .DocumentNumber = row("Document Number")
                                    }).
                                    Select(Function(grp) grp.First()).
                                    CopyToDataTable()
                                ' More than one group means the same document number has rows with
                                ' different dates. The whole document is skipped, and isErrorFound
                                ' keeps the file in the import folder and makes the final status
                                ' failed.
                                If dtCusDebitNoteM.Rows.Count > 1 Then
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    DoAddLog(String.Format("Record skipped due to Duplicate Document Number within the Excel: {0}", sDocNum))
                                    DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                    Application.DoEvents()
                                    ' Documents already committed from this file and from earlier
                                    ' files stay saved even though the run ends Failed.
                                    isErrorFound = True
                                    isErrorFoundInFile = True
                                    GoTo Continue_INSERT_CUS_DEBIT_TABLE

                                End If

                                ' After the duplicate check above, this loop runs exactly once,
                                ' for the single header row.
                                For Each rowCusDebitNoteM As DataRow In dtCusDebitNoteM.Rows

                                    ' These values are read only for the log. DoCalculate reads
                                    ' the same header row again from dtCusDebitNoteM when it
                                    ' builds the note.
                                    Dim rowDocumentDate As String = rowCusDebitNoteM("Document Date").ToString
                                    Dim rowCustomerID As String = rowCusDebitNoteM("Customer ID").ToString
                                    Dim rowSalesmanID As String = rowCusDebitNoteM("Salesman ID").ToString
                                    Dim rowTERMS As String = rowCusDebitNoteM("TERMS").ToString
                                    Dim rowDocumentReference As String = rowCusDebitNoteM("Document Reference").ToString
                                    Dim rowDocumentRemark As String = rowCusDebitNoteM("Document Remark").ToString
                                    Dim rowDocumentNumberOriginal As String = rowCusDebitNoteM("Document Number Original").ToString

                                    ' The date is logged as the cell's text, before any parsing,
                                    ' so a date that later fails to parse still appears in the
                                    ' log.
                                    DoAddLog(String.Format("Document Date: {0}", rowDocumentDate))
                                    DoAddLog(String.Format("Customer ID : {0}", rowCustomerID))
                                    DoAddLog(String.Format("Salesman ID : {0}", rowSalesmanID))
                                    DoAddLog(String.Format("AcTerm ID : {0}", rowTERMS))
                                    DoAddLog(String.Format("Document Reference : {0}", rowDocumentReference))
                                    DoAddLog(String.Format("Document Remark : {0}", rowDocumentRemark))
                                    DoAddLog(String.Format("Document Number Original : {0}", rowDocumentNumberOriginal))
                                    Application.DoEvents()

                                    Dim viewCusDebitNoteDItem As DataView
                                    viewCusDebitNoteDItem = New DataView(FExcelDataSet.Tables(0))
                                    ' A fresh view keeps the sheet's row order, which becomes the
                                    ' ItemNo order.
                                    viewCusDebitNoteDItem.RowFilter = scriptCusDebitNoteD.GenerateScript(False)

                                    ' Only these columns are copied into the line table.
                                    ' DoCalculate reads each of them by name, so any line field
                                    ' read there must also be listed here.
                                    Dim columnsCusDebitNoteD As String() = {
                                                            "Stock ID",
                                                            "Item Remark 1",
                                                            "Quantity",
                                                            "UOM ID",
                                                            "Unit Price",
                                                            "Discount",
                                                            "Tax",
                                                            "TaxInclusive",
                                                            "TaxAmt",
                                                            "Amount",
                                                            "Classification"
                                                        }

                                    ' Distinct is False, so two identical sheet rows become two
                                    ' separate lines with their own item numbers.
                                    Dim dtCusDebitNoteD As DataTable = viewCusDebitNoteDItem.ToTable(False, columnsCusDebitNoteD)

                                    ' Numbers the logged lines from 1 in the same order that
                                    ' DoCalculate numbers them, so the log's Item No matches the
                                    ' saved ItemNo.
                                    Dim iItemNo As Integer = 0

                                    ' This pass only writes the lines to the log; DoCalculate
                                    ' reads the same table again to build them. A value that
                                    ' cannot be converted already throws here and ends the run
                                    ' through the outer Catch.
                                    For Each rowCusDebitNoteD As DataRow In dtCusDebitNoteD.Rows

                                        iItemNo += 1
                                        ' Same rule as in DoCalculate, so the logged Stock ID
                                        ' matches the one saved.
                                        Dim rowStockID As String = If(rowCusDebitNoteD("Stock ID").ToString = "00", String.Empty, rowCusDebitNoteD("Stock ID").ToString)
                                        Dim rowStockUOMID As String = rowCusDebitNoteD("UOM ID").ToString
                                        Dim rowItemRemark1 As String = rowCusDebitNoteD("Item Remark 1").ToString
                                        Dim rowQuantity As Decimal = 0.0
                                        Dim rowUnitPrice As Decimal = 0.0
                                        Dim rowItemDiscountAmount As Decimal = 0.0
                                        Dim rowTaxID As String = rowCusDebitNoteD("Tax").ToString
                                        Dim rowTaxInclusive As Integer = 0
                                        Dim rowTaxAmount As Decimal = 0.0
                                        Dim rowAmount As Decimal = 0.0
                                        Dim rowClassification As String = rowCusDebitNoteD("Classification").ToString

                                        ' An empty cell leaves the default of 0. This includes
                                        ' DBNull, whose text is empty.
                                        If Not String.IsNullOrEmpty(rowCusDebitNoteD("TaxInclusive").ToString()) Then
                                            ' Convert.ToInt32 on text accepts whole numbers only:
                                            ' "1" gives 1, while "1.5" cannot be converted. A
                                            ' numeric cell holding 1.5 is instead rounded to the
                                            ' nearest even number, 2.
                                            rowTaxInclusive = Convert.ToInt32(rowCusDebitNoteD("TaxInclusive"))
                                        End If

                                        If Not String.IsNullOrEmpty(rowCusDebitNoteD("TaxAmt").ToString()) Then
                                            ' Convert.ToDecimal on text uses the current culture,
                                            ' so "1,234.50" reads as 1234.50 only where the comma
                                            ' is the group separator. A numeric cell converts
                                            ' directly.
                                            rowTaxAmount = Convert.ToDecimal(rowCusDebitNoteD("TaxAmt"))
                                        End If

                                        If Not String.IsNullOrEmpty(rowCusDebitNoteD("Quantity").ToString) Then
                                            rowQuantity = Convert.ToDecimal(rowCusDebitNoteD("Quantity"))
                                        End If

                                        If Not String.IsNullOrEmpty(rowCusDebitNoteD("Unit Price").ToString) Then
                                            rowUnitPrice = Convert.ToDecimal(rowCusDebitNoteD("Unit Price"))
                                        End If

                                        If Not String.IsNullOrEmpty(rowCusDebitNoteD("Discount").ToString) Then
                                            rowItemDiscountAmount = Convert.ToDecimal(rowCusDebitNoteD("Discount"))
                                        End If

                                        If Not String.IsNullOrEmpty(rowCusDebitNoteD("Amount").ToString) Then
                                            rowAmount = Convert.ToDecimal(rowCusDebitNoteD("Amount"))
                                        End If

                                        DoAddLog(String.Format("   Item No: {0}", iItemNo.ToString))
                                        DoAddLog(String.Format("   Stock ID: {0}", rowStockID))
                                        DoAddLog(String.Format("   UOM ID: {0}", rowStockUOMID))
                                        DoAddLog(String.Format("   Item Remark 1 : {0}", rowItemRemark1))
                                        ' The log shows quantity with no decimals; the stored
                                        ' quantity keeps its fraction.
                                        DoAddLog(String.Format("   Quantity : {0}", rowQuantity.ToString("N0")))
                                        ' N2 logs two decimals with group separators, so 1234.5
                                        ' appears as 1,234.50 under a culture that uses comma
                                        ' grouping. The value itself is not changed.
                                        DoAddLog(String.Format("   Unit Price : {0}", rowUnitPrice.ToString("N2")))
                                        DoAddLog(String.Format("   Discount : {0}", rowItemDiscountAmount.ToString("N2")))
                                        DoAddLog(String.Format("   Tax : {0}", rowTaxID))
                                        DoAddLog(String.Format("   TaxAmt : {0}", rowTaxAmount.ToString("N2")))
                                        DoAddLog(String.Format("   Amount : {0}", rowAmount.ToString("N2")))
                                        DoAddLog(String.Format("   Classification : {0}", rowClassification))
                                        Application.DoEvents()

                                    Next

                                    ' New objects for each document. On success DoCalculate
                                    ' replaces both through its ByRef parameters, so these first
                                    ' instances are never saved.
                                    Dim myAcCusDebitNoteM As New AcCusDebitNoteM
                                    Dim myAcCusDebitNoteD As New List(Of AcCusDebitNoteD)

                                    Dim isCalSuccess As Boolean = False
                                    Dim paramError As String = String.Empty

                                    ' myCompanySetting and myEInvoiceApiClient are the objects
                                    ' created once for the run, so every document of every file is
                                    ' built from the same settings and e-invoice version.
                                    isCalSuccess = DoCalculate(dtCusDebitNoteM,
                                                               dtCusDebitNoteD,
                                                               myAcCusDebitNoteM,
                                                               myAcCusDebitNoteD,
                                                               myCompanySetting,
                                                               myEInvoiceApiClient,
                                                               paramError)

                                    ' DoCalculate returns False with an empty paramError when the
                                    ' currency rate is zero, so this flag must be checked before
                                    ' isCalSuccess. Checking isCalSuccess first would throw an
                                    ' exception with no message and end the whole run. The flags
                                    ' are cleared here so the next document starts clean. Exit For
                                    ' leaves only this document's header loop, so save and posting
                                    ' are skipped for it and the next document number is still
                                    ' processed.
                                    If isHasError = True Then

                                        DoAddLog("----------------------------------------------------------------------------------------------------")
                                        DoAddLog(ErrorMsg)
                                        DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)

                                        isHasError = False
                                        ErrorMsg = ""

                                        isMoveToError = True
                                        isErrorFound = True
                                        isErrorFoundInFile = True

                                        Exit For

                                    End If

                                    If isCalSuccess = False Then
                                        ' A throw here, or at the save and posting checks below,
                                        ' is not caught per document. It reaches the outer Catch,
                                        ' which marks the run failed, logs the message and stops
                                        ' every remaining document and file. The current file is
                                        ' then neither moved nor deleted.
                                        Throw New Exception(paramError)

                                    End If

                                    '-----------------------------------------------------------
                                    ' Do Save to Database
                                    '-----------------------------------------------------------
                                    lblProgress.Text = String.Format("Saving document: {0}...", sDocNum)
                                    ' The label and log name the save step before it starts, so an
                                    ' error recorded in SyncErrorLog follows the last document
                                    ' named here.
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    ' Stays empty unless DoSaveToDatabase catches an exception;
                                    ' then it holds only that exception's message.
                                    Dim paramSaveError As String = String.Empty

                                    ' Header and lines are written in one transaction, so a
                                    ' failure leaves nothing of this document saved. The Throw
                                    ' then ends the run with the file still in the import folder.
                                    If DoSaveToDatabase(myAcCusDebitNoteM, myAcCusDebitNoteD, paramSaveError, dtCusDebitNoteM) = False Then
                                        Throw New Exception(paramSaveError)

                                    End If

                                    '-----------------------------------------------------------
                                    ' Do Posting
                                    '-----------------------------------------------------------
                                    lblProgress.Text = String.Format("Posting document: {0}...", sDocNum)
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    ' Filled only when the posting call throws.
                                    Dim paramPostingError As String = String.Empty

                                    ' Posting runs only after the save has committed. If posting
                                    ' fails, the saved header and lines remain and the run stops.
                                    ' A later run then skips this number at the existence check,
                                    ' so this import does not call posting for it again.
                                    If DoPostingTransaction(myAcCusDebitNoteM, paramPostingError) = False Then
                                        Throw New Exception(paramPostingError)

                                    End If

                                Next

                            Else
                                ' An existing number sets no error flag. A file whose documents
                                ' were all saved earlier therefore counts as fully processed and
                                ' is deleted after its copy to Processed.
                                DoAddLog(String.Format("Record skipped due to Document already exists: {0}", sDocNum))
                                Application.DoEvents()


                            End If

' Target of the GoTo jumps above; nothing runs between this label and Next.
Continue_INSERT_CUS_DEBIT_TABLE:

                        Next

                        ' Reached only when every location and customer passed, even if some
                        ' documents were skipped, so such a file is copied to Processed.
                        If Not System.IO.Directory.Exists(sProcessedFolderToMove) Then
                            System.IO.Directory.CreateDirectory(sProcessedFolderToMove)
                        End If
                        ' If the copy throws, Delete is not reached, so the file stays in the
                        ' import folder and is read again on the next run.
                        Try
                            System.IO.File.Copy(sFile, System.IO.Path.Combine(sProcessedFolderToMove, System.IO.Path.GetFileName(sFile)), True)
                            ' After a duplicate or a zero currency rate, the file is copied to
                            ' Processed but kept in the import folder, so the next run reads it
                            ' again. Documents saved this time are then skipped by the existence
                            ' check. The copy overwrites a file of the same name already in
                            ' Processed. A failed copy or delete is logged and fails the file, but
                            ' does not stop the run.
                            If Not isErrorFoundInFile Then
                                System.IO.File.Delete(sFile)
                            End If
                        Catch ex_CopyFileToProcessed As Exception
                            ' The message goes to both the task log and SyncErrorLog. Setting
                            ' SyncStatus to Failed lets the line after this block carry the
                            ' failure into isErrorFound.
                            DoAddLog(ex_CopyFileToProcessed.Message)
                            SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", sProcessedFolderToMove, ex_CopyFileToProcessed.Message))
                            SyncStatus = SyncStatusEnum.Failed
                            Application.DoEvents()
                        End Try

                    End If

                End If
                ' Location, customer and Processed-move failures reach the run's result only
                ' through this line, because they set SyncStatus rather than isErrorFound. A file
                ' that fails a location or customer check is also left unmoved in the import
                ' folder.
                If SyncStatus = SyncStatusEnum.Failed Then isErrorFound = True
            Next

            ' SyncStatus is set here from isErrorFound, so a Success left by the last file cannot
            ' hide a failure in an earlier one.
            If Not isErrorFound Then
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception

            ' Only the exception message goes into SyncErrorLog; the stack trace and the file path
            ' are not recorded there. The last entries in the task log still name the file and
            ' document that were being processed.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()

        End Try

    End Sub

    ''' <summary>
    ''' Builds one header object and its lines from the single header row and the document's line
    ''' rows, and hands them back through the ByRef parameters. Returns True on success. Returns
    ''' False with isHasError and ErrorMsg set when the currency rate is zero. Returns False with
    ''' paramError set when any conversion or lookup throws. The output parameters are assigned only
    ''' after all lines of a header are built.
    ''' </summary>
    Private Function DoCalculate(paramCusDebitNoteM As DataTable,
                           paramCusDebitNoteD As DataTable,
                           ByRef paramAcCusDebitNoteM As AcCusDebitNoteM,
                           ByRef paramAcCusDebitNoteD As List(Of AcCusDebitNoteD),
                           paramCompanySetting As SmartCompanySystemSetting,
                           paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                           ByRef paramError As String) As Boolean

        ' Stays False unless every header row finishes. Both early ways out, the zero-rate Exit
        ' Function and the Catch, return it unchanged.
        Dim oResult As Boolean = False

        Try

            ' Written as CreateBy and EditBy on the header and every line.
            Dim sLoginID As String = "SMART"
            ' One timestamp for the header and all its lines, so their create and edit dates
            ' match.
            Dim dtNow As Date = Now()
            ' ParseExact tries each format in turn using the invariant culture. Text with a
            ' two-digit year, month names, dashes or a time part matches none of them and throws.
            Dim oDateFormats As String() = {"d/M/yyyy", "d/MM/yyyy", "dd/M/yyyy", "dd/MM/yyyy"}

            ' The caller passes a one-row table, so this loop runs once. With more rows, each pass
            ' would rebuild the objects and overwrite the ByRef results, leaving only the last
            ' row's document.
            For Each rowCusDebitNoteM As DataRow In paramCusDebitNoteM.Rows
                ' The task's company ID, written on the header and on every line.
                Dim sAcCompanyID As String = AcCompanyID
                ' The document number text, already trimmed in DoSyncData. It becomes the note's
                ' key and, further down, its e-invoice document number.
                Dim sDocumentNumber As String = rowCusDebitNoteM("Document Number").ToString
                ' Day comes before month, with a one- or two-digit day and month and a four-digit
                ' year. The cell text must carry no time part. A value that matches none of the
                ' formats throws, DoCalculate returns the message, and the caller's throw ends the
                ' run.
                Dim dDocumentDate As DateTime = DateTime.ParseExact(rowCusDebitNoteM("Document Date").ToString.Trim(), oDateFormats, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AllowWhiteSpaces)
                ' ToString turns a DBNull cell into an empty string, so an empty Location,
                ' Salesman or TERMS cell arrives here as empty text rather than Nothing.
                Dim sLocationID As String = rowCusDebitNoteM("Location ID").ToString
                Dim sCustomerID As String = rowCusDebitNoteM("Customer ID").ToString
                Dim sSalesmanID As String = rowCusDebitNoteM("Salesman ID").ToString
                Dim sTERMS As String = rowCusDebitNoteM("TERMS").ToString
                Dim DocumentReference As String = rowCusDebitNoteM("Document Reference").ToString
                Dim DocumentRemark As String = rowCusDebitNoteM("Document Remark").ToString
                Dim DocumentNumberOriginal As String = rowCusDebitNoteM("Document Number Original").ToString
                ' Read as text. An empty cell cannot be compared with the number 0 below, so that
                ' comparison throws. DoCalculate then returns the message through paramError, not
                ' through the zero-rate path.
                Dim currencyRate As String = rowCusDebitNoteM("Currency Rate").ToString
                ' The text is compared as a number, so "0" and "0.00" both count as zero. This
                ' leaves the function returning False with no paramError, and the caller
                ' recognises the case through isHasError and ErrorMsg.
                If currencyRate = 0 Then
                    ' The flag lives on the instance rather than in the return value, so
                    ' DoSyncData must read it right after this call and before the next
                    ' DoCalculate call.
                    isHasError = True
                    ErrorMsg = "Currency Rate cannot be 0. Import failed."
                    ' Exit Function returns the False set at the top. The ByRef outputs keep
                    ' whatever the caller passed in, because they are assigned only at the end of
                    ' the row.
                    Exit Function
                End If

                ' Converted with the current culture, after the zero check has passed.
                Dim dCurrencyRate As Decimal = Convert.ToDecimal(currencyRate)

                ' Built locally and handed back only at the end, so a throw partway through never
                ' leaves a half-filled note in the caller's variables.
                Dim myAcCusDebitNoteM As New AcCusDebitNoteM
                Dim myAcCusDebitNoteD As New List(Of AcCusDebitNoteD)
                ' Local names for the same objects that were passed in, not copies.
                Dim myCompanySetting As SmartCompanySystemSetting = paramCompanySetting
                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                ' Loaded through the class-level connection set up in DoSyncData. The document's
                ' currency and all buyer e-invoice fields come from this record.
                Dim myCustomer As New AcCustomer(sCustomerID, myConnection)

                ' The same trimmed text that the existence check in DoSyncData looked up, so a
                ' rerun finds this note by it.
                myAcCusDebitNoteM.AcCusDebitNoteMID = sDocumentNumber
                myAcCusDebitNoteM.AcCustomerID = sCustomerID
                myAcCusDebitNoteM.AcLocationID = sLocationID
                ' Only the parsed sheet date is stored here; the run time goes separately into the
                ' create and edit stamps.
                myAcCusDebitNoteM.DocumentDate = dDocumentDate
                ' Stored as read from the sheet, empty or not. The CASH and NA defaults are
                ' applied only at save time.
                myAcCusDebitNoteM.AcTermID = sTERMS
                myAcCusDebitNoteM.AcSalesmanID = sSalesmanID
                ' Placeholders only. The totals are replaced from the line sums after the lines
                ' are built.
                myAcCusDebitNoteM.DocumentItemGrossTotal = 0
                myAcCusDebitNoteM.DocumentItemDiscountTotal = 0
                myAcCusDebitNoteM.DocumentItemTotalPrice = 0
                myAcCusDebitNoteM.DocumentDiscountType = String.Empty
                myAcCusDebitNoteM.DocumentDiscountAmount = 0
                myAcCusDebitNoteM.DocumentNetAmount = 0
                myAcCusDebitNoteM.DocumentCentBalance = 0
                myAcCusDebitNoteM.DocumentFinalAmount = 0

                ' The currency comes from the customer record while the rate comes from the sheet,
                ' so the sheet's rate must be for the customer's currency.
                myAcCusDebitNoteM.AcCurrencyID = myCustomer.AcCurrencyID
                myAcCusDebitNoteM.CurrencyRate = dCurrencyRate
                ' The local totals also start at 0 and are set from the line sums near the end.
                myAcCusDebitNoteM.DocumentLocalItemTotalPrice = 0
                myAcCusDebitNoteM.DocumentLocalDiscountAmount = 0
                myAcCusDebitNoteM.DocumentLocalNetAmount = 0
                myAcCusDebitNoteM.DocumentLocalCentBalance = 0
                myAcCusDebitNoteM.DocumentLocalFinalAmount = 0
                ' A note with no original document number is linked to "NA".
                If Not String.IsNullOrEmpty(DocumentNumberOriginal) Then
                    myAcCusDebitNoteM.AcCusInvoiceMID = DocumentNumberOriginal
                Else
                    myAcCusDebitNoteM.AcCusInvoiceMID = "NA"
                End If

                ' Reason, extra remarks, note and your-reference have no sheet column, so they are
                ' stored empty. IsCancel is the constant N on every imported note.
                myAcCusDebitNoteM.DocumentReason = String.Empty
                myAcCusDebitNoteM.RefDocumentNo = DocumentReference 'Document Reference
                myAcCusDebitNoteM.DocumentRemark = DocumentRemark 'Document Remark
                myAcCusDebitNoteM.ExtraRemark1 = String.Empty
                myAcCusDebitNoteM.ExtraRemark2 = String.Empty
                myAcCusDebitNoteM.ExtraRemark3 = String.Empty
                myAcCusDebitNoteM.ExtraRemark4 = String.Empty
                myAcCusDebitNoteM.DocumentNote = String.Empty
                myAcCusDebitNoteM.IsCancel = "N"
                myAcCusDebitNoteM.DocumentYourReference = String.Empty

                ' Ship-via and ship-to remark are left empty. The address, phones, fax, contacts
                ' and attention below come from the customer record, not from the sheet.
                myAcCusDebitNoteM.ShipToRemark = String.Empty
                myAcCusDebitNoteM.ShipToShipVia = String.Empty
                myAcCusDebitNoteM.ShipToAddress1 = myCustomer.ShipToAddress1
                myAcCusDebitNoteM.ShipToAddress2 = myCustomer.ShipToAddress2
                myAcCusDebitNoteM.ShipToAddress3 = myCustomer.ShipToAddress3
                myAcCusDebitNoteM.ShipToAddress4 = myCustomer.ShipToAddress4
                myAcCusDebitNoteM.ShipToPhone1 = myCustomer.ShipToPhone1
                myAcCusDebitNoteM.ShipToPhone2 = myCustomer.ShipToPhone2
                myAcCusDebitNoteM.ShipToFax = myCustomer.ShipToFax
                myAcCusDebitNoteM.ShipToContact1 = myCustomer.ShipToContact1
                myAcCusDebitNoteM.ShipToContact2 = myCustomer.ShipToContact2
                myAcCusDebitNoteM.ShipToAttention = myCustomer.ShipToAttention

                ' The create and edit stamps share the same login text and the single timestamp
                ' taken at the start of DoCalculate.
                myAcCusDebitNoteM.CreateBy = sLoginID
                myAcCusDebitNoteM.CreateDate = dtNow
                myAcCusDebitNoteM.EditBy = sLoginID
                myAcCusDebitNoteM.EditDate = dtNow
                ' Stamp starts at 0 for a new note.
                myAcCusDebitNoteM.Stamp = 0
                myAcCusDebitNoteM.AcCountryID = String.Empty
                myAcCusDebitNoteM.AcCompanyID = sAcCompanyID
                ' GST is marked off. The GST amounts and the with-GST and without-GST totals start
                ' at 0 until the line sums replace them.
                myAcCusDebitNoteM.IsEnableGST = "N"
                myAcCusDebitNoteM.DocumentItemGrossTotalWithGST = 0
                myAcCusDebitNoteM.DocumentItemGrossTotalWithoutGST = 0
                myAcCusDebitNoteM.DocumentItemDiscountAmountWithGST = 0
                myAcCusDebitNoteM.DocumentItemDiscountAmountWithoutGST = 0
                myAcCusDebitNoteM.DocumentItemTotalPriceWithGST = 0
                myAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST = 0
                myAcCusDebitNoteM.DocumentItemGSTAmount = 0
                myAcCusDebitNoteM.DocumentItemLocalGSTAmount = 0
                myAcCusDebitNoteM.DocumentLocalItemGrossTotal = 0
                myAcCusDebitNoteM.DocumentLocalItemGrossTotalWithGST = 0
                myAcCusDebitNoteM.DocumentLocalItemGrossTotalWithoutGST = 0
                myAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithGST = 0
                myAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST = 0
                ' The trade, discount and tax accounts, department and job all come from the
                ' company settings. Every note built in one run carries the same ones, and the
                ' sheet cannot override them.
                myAcCusDebitNoteM.AccountNoTrade = myCompanySetting.AccountNoTradeDebtorControl
                myAcCusDebitNoteM.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                myAcCusDebitNoteM.AcAccountJobID = myCompanySetting.AcAccountJobID
                myAcCusDebitNoteM.AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
                myAcCusDebitNoteM.AccountNoTax = myCompanySetting.AccountNoSalesTax

                ' Only Enabled and Enforced turn cent rounding on; Disabled, Enabled_N and any
                ' unknown option leave it off. DocumentCentBalance is still written as 0 either
                ' way.
                Select Case myCompanySetting.CentRoundOptionCusDebitNote
                    Case SmartCompanySystemSetting.SystemCentRoundingOptions.Disabled
                        myAcCusDebitNoteM.IsRoundCent = "N"
                    Case SmartCompanySystemSetting.SystemCentRoundingOptions.Enabled
                        myAcCusDebitNoteM.IsRoundCent = "Y"
                    Case SmartCompanySystemSetting.SystemCentRoundingOptions.Enabled_N
                        myAcCusDebitNoteM.IsRoundCent = "N"
                    Case SmartCompanySystemSetting.SystemCentRoundingOptions.Enforced
                        myAcCusDebitNoteM.IsRoundCent = "Y"
                    Case Else
                        myAcCusDebitNoteM.IsRoundCent = "N"
                End Select


                ' Export declaration, SVT, SLT, SST exemption and shipping method get fixed empty
                ' or N values on imported notes.
                myAcCusDebitNoteM.ExportDeclarationNumber = String.Empty
                myAcCusDebitNoteM.IsEnableSVT = "N"
                myAcCusDebitNoteM.IsEnableSLT = "N"
                myAcCusDebitNoteM.SSTExemptionCertNumber = String.Empty
                myAcCusDebitNoteM.AcShippingMethodID = String.Empty

                ' Decided by the document date from the sheet, not by the run date.
                If myCompanySetting.IsEInvoiceMYSEffective(dDocumentDate) Then
                    myAcCusDebitNoteM.IsEnableEInvoiceMYS = "Y"
                Else
                    myAcCusDebitNoteM.IsEnableEInvoiceMYS = "N"
                End If

                ' Every imported note gets this flow text, whichever value IsEnableEInvoiceMYS was
                ' just given; status and overall status start empty.
                myAcCusDebitNoteM.AcEInvoiceDocumentFlowID = "Ready to Submit"
                myAcCusDebitNoteM.AcEInvoiceDocumentStatusID = String.Empty
                myAcCusDebitNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty
                ' Each date set to Nothing here has no value, and DoSaveToDatabase writes DBNull
                ' for it.
                myAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                myAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom = Nothing
                myAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo = Nothing
                myAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate = Nothing
                myAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo = Nothing
                myAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom = Nothing
                myAcCusDebitNoteM.EInvoiceEligibleCancelDateTo = Nothing

                ' Imported notes are not marked consolidated, so the consolidated document number
                ' stays Nothing.
                myAcCusDebitNoteM.IsConsolidatedEInvoice = "N"
                myAcCusDebitNoteM.EInvoiceDocumentNumber_Consolidated = Nothing

                ' Supplier fields come from the company settings, and buyer fields come from the
                ' customer record loaded above.
                myAcCusDebitNoteM.EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName
                myAcCusDebitNoteM.EInvoiceRegName_Buyer = myCustomer.EInvoiceRegName

                ' Supplier TIN, registration number, nationality flag, registration type and the
                ' four registration numbers are copied exactly as the settings hold them, with no
                ' default for empty values.
                myAcCusDebitNoteM.EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN
                myAcCusDebitNoteM.EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber
                myAcCusDebitNoteM.EInvoiceSupplierIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                myAcCusDebitNoteM.EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType
                myAcCusDebitNoteM.EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                myAcCusDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                myAcCusDebitNoteM.EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                myAcCusDebitNoteM.EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY
                ' An empty SST or tourism tax number is saved as "NA". The buyer's SST number at
                ' 703 follows the same rule.
                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                    myAcCusDebitNoteM.EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
                Else
                    myAcCusDebitNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If
                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                    myAcCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    myAcCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If
                ' Email, MSIC code and business activity text are copied from the settings without
                ' a fallback value.
                myAcCusDebitNoteM.EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail
                myAcCusDebitNoteM.AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID
                myAcCusDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription

                ' The buyer registration fields mirror the supplier block but come from the
                ' customer record. Among them, only the SST number below gets the NA fallback.
                myAcCusDebitNoteM.EInvoiceRegTIN_Buyer = myCustomer.EInvoiceRegTIN
                myAcCusDebitNoteM.EInvoiceRegNumber_Buyer = myCustomer.EInvoiceRegNumber
                myAcCusDebitNoteM.EInvoiceBuyerIsMalaysian = myCustomer.EInvoiceIsMalaysian
                myAcCusDebitNoteM.EInvoiceBuyerRegType = myCustomer.EInvoiceRegType
                myAcCusDebitNoteM.EInvoiceBuyerRegNumber_NRIC = myCustomer.EInvoiceRegNumber_NRIC
                myAcCusDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT = myCustomer.EInvoiceRegNumber_PASSPORT
                myAcCusDebitNoteM.EInvoiceBuyerRegNumber_BRN = myCustomer.EInvoiceRegNumber_BRN
                myAcCusDebitNoteM.EInvoiceBuyerRegNumber_ARMY = myCustomer.EInvoiceRegNumber_ARMY
                If Not String.IsNullOrEmpty(myCustomer.EInvoiceRegSSTNumber) Then
                    myAcCusDebitNoteM.EInvoiceRegSSTNumber_Buyer = myCustomer.EInvoiceRegSSTNumber
                Else
                    myAcCusDebitNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If
                myAcCusDebitNoteM.EInvoiceRegEmail_Buyer = myCustomer.EInvoiceRegEmail

                ' Supplier address lines, postal zone, city, state and country come from the
                ' settings. The buyer block below takes the same fields from the customer.
                myAcCusDebitNoteM.EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0
                myAcCusDebitNoteM.EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1
                myAcCusDebitNoteM.EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2
                myAcCusDebitNoteM.EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone
                myAcCusDebitNoteM.EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName
                myAcCusDebitNoteM.AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID
                myAcCusDebitNoteM.AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID

                myAcCusDebitNoteM.EInvoiceAddressLine0_Buyer = myCustomer.EInvoiceAddressLine0
                myAcCusDebitNoteM.EInvoiceAddressLine1_Buyer = myCustomer.EInvoiceAddressLine1
                myAcCusDebitNoteM.EInvoiceAddressLine2_Buyer = myCustomer.EInvoiceAddressLine2
                myAcCusDebitNoteM.EInvoiceAddressPostalZone_Buyer = myCustomer.EInvoiceAddressPostalZone
                myAcCusDebitNoteM.EInvoiceAddressCityName_Buyer = myCustomer.EInvoiceAddressCityName
                myAcCusDebitNoteM.AcEInvoiceAddressStateID_Buyer = myCustomer.AcEInvoiceAddressStateID
                myAcCusDebitNoteM.AcEInvoiceAddressCountryID_Buyer = myCustomer.AcEInvoiceAddressCountryID

                ' Contact numbers come from the settings for the supplier and from the customer
                ' record for the buyer.
                myAcCusDebitNoteM.EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber
                myAcCusDebitNoteM.EInvoiceRegContactNumber_Buyer = myCustomer.EInvoiceRegContactNumber

                ' The version is read from the e-invoice client created once per run, so every
                ' note in the run carries the same version.
                myAcCusDebitNoteM.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion
                ' The document type code is a fixed string, the same on every note this import
                ' builds.
                myAcCusDebitNoteM.AcEInvoiceDocumentTypeID = "03"
                ' The e-invoice number is the debit note number itself.
                myAcCusDebitNoteM.EInvoiceDocumentNumber = myAcCusDebitNoteM.AcCusDebitNoteMID
                ' No original validation UUID or cancel reason is known at import, so both start
                ' empty.
                myAcCusDebitNoteM.EInvoiceValidationUUID_Original = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelReason = String.Empty
                ' The e-invoice date is the day of the run, not the document date. The time of day
                ' is taken to whole seconds.
                myAcCusDebitNoteM.EInvoiceDate = Date.Now.Date
                myAcCusDebitNoteM.EInvoiceDateTime = New Date(myAcCusDebitNoteM.EInvoiceDate.Value.Year, myAcCusDebitNoteM.EInvoiceDate.Value.Month, myAcCusDebitNoteM.EInvoiceDate.Value.Day, Now.Hour, Now.Minute, Now.Second)
                myAcCusDebitNoteM.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency and rate repeat the header's currency, taken from the
                ' customer, and the rate, taken from the sheet.
                myAcCusDebitNoteM.AcEInvoiceCurrencyID = myCustomer.AcCurrencyID
                myAcCusDebitNoteM.EInvoiceCurrencyRate = dCurrencyRate
                ' No billing frequency or period is given. The period dates stay Nothing and are
                ' saved as DBNull.
                myAcCusDebitNoteM.AcEInvoiceBillingFrequencyID = String.Empty
                myAcCusDebitNoteM.EInvoiceBillingPeriodStartDate = Nothing
                myAcCusDebitNoteM.EInvoiceBillingPeriodEndDate = Nothing
                ' The same fixed tax type code is written on every line at 997.
                myAcCusDebitNoteM.AcEInvoiceItemTaxTypeID_Document = "06"
                ' Placeholders only. The tax and total fields are set again after the lines are
                ' summed.
                myAcCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0.0
                myAcCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0.0
                myAcCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing
                myAcCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax = 0.0
                myAcCusDebitNoteM.EInvoiceTotalExcludingTax = 0.0
                myAcCusDebitNoteM.EInvoiceTotalIncludingTax = 0.0
                myAcCusDebitNoteM.EInvoiceTotalNetAmount = 0.0
                myAcCusDebitNoteM.EInvoiceTotalDiscountValue = 0.0
                myAcCusDebitNoteM.EInvoiceTotalFeeChargeAmount = 0.0
                myAcCusDebitNoteM.EInvoiceTotalTaxAmount = 0.0
                myAcCusDebitNoteM.EInvoiceTotalPayableAmount = 0.0
                myAcCusDebitNoteM.EInvoiceRoundingAmount = 0.0
                ' Payment mode, bank account, payment terms and prepayment details are not in the
                ' sheet, so they start empty, 0 or Nothing.
                myAcCusDebitNoteM.AcEInvoicePaymentModeID = String.Empty
                myAcCusDebitNoteM.EInvoiceSupplierBankAccountNumber = String.Empty
                myAcCusDebitNoteM.EInvoicePaymentTerms = String.Empty
                myAcCusDebitNoteM.EInvoicePrePaymentAmount = 0.0
                myAcCusDebitNoteM.EInvoicePrePaymentDate = Nothing
                myAcCusDebitNoteM.EInvoicePrePaymentDateTime = Nothing
                myAcCusDebitNoteM.EInvoicePrePaymentReferenceNumber = Nothing
                myAcCusDebitNoteM.EInvoiceBillReferenceNumber = Nothing
                ' The shipping recipient is marked not applicable, with billing the same as
                ' shipping, and the recipient fields are empty. The nationality flag and
                ' registration type still get the fixed values Y and BRN.
                myAcCusDebitNoteM.EInvoiceIsShippingRecipientApplicable = "N"
                myAcCusDebitNoteM.EInvoiceIsBillingSameAsShipping = "Y"
                myAcCusDebitNoteM.EInvoiceShippingRecipientName = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientAddressCityName = String.Empty
                myAcCusDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myAcCusDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientTIN = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientIsMalaysian = "Y"
                myAcCusDebitNoteM.EInvoiceShippingRecipientRegType = "BRN"
                myAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                ' Customs, incoterms, trade agreement and exporter fields are empty. Additional
                ' discount, fee and other charges are 0, with other charges switched off.
                myAcCusDebitNoteM.EInvoiceCustomsFormReferenceNumber = String.Empty
                myAcCusDebitNoteM.EInvoiceIncoterms = String.Empty
                myAcCusDebitNoteM.EInvoiceFreeTradeAgreement = String.Empty
                myAcCusDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myAcCusDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                myAcCusDebitNoteM.EInvoiceAdditionalDiscountAmount = 0.0
                myAcCusDebitNoteM.EInvoiceAdditionalFeeAmount = 0.0
                myAcCusDebitNoteM.EInvoiceOtherChargesIsEnabled = "N"
                myAcCusDebitNoteM.EInvoiceOtherChargesAmount = 0.0
                myAcCusDebitNoteM.EInvoiceOtherChargesReason = String.Empty
                ' From here on, the submission, validation, get-submission, cancel and process
                ' fields are set to empty text, N, 0 or Nothing, so a new note carries no
                ' submission results when it is inserted.
                myAcCusDebitNoteM.EInvoiceSubmissionUUID = String.Empty
                myAcCusDebitNoteM.EInvoiceValidationUUID = String.Empty
                myAcCusDebitNoteM.EInvoiceValidationDateTime = Nothing
                myAcCusDebitNoteM.EInvoiceValidationDate = Nothing
                myAcCusDebitNoteM.EInvoiceValidationLink = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionDocumentUUID = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionDocumentIsRejected = "N"
                myAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionRequestDate = Nothing
                myAcCusDebitNoteM.EInvoiceSubmissionRequestBy = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionRequestBody = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionResponseDate = Nothing
                myAcCusDebitNoteM.EInvoiceSubmissionResponseBy = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionResponseBody = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionResponseIsError = "N"
                myAcCusDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionResponseErrorCode = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate = Nothing
                myAcCusDebitNoteM.EInvoiceGetSubmissionRequestBy = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionRequestBody = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate = Nothing
                myAcCusDebitNoteM.EInvoiceGetSubmissionResponseBy = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionResponseBody = Nothing
                myAcCusDebitNoteM.EInvoiceGetSubmissionResponseIsError = "N"
                myAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount = 0
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0.0
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0.0
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0.0
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal = 0.0
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelRequestDate = Nothing
                myAcCusDebitNoteM.EInvoiceCancelRequestBy = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelRequestBody = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelResponseDate = Nothing
                myAcCusDebitNoteM.EInvoiceCancelResponseBy = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelResponseBody = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelResponseIsError = "N"
                myAcCusDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelResponseErrorCode = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelResponseErrorMessage = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelResponseErrorTarget = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelResponseErrorDetails = String.Empty
                myAcCusDebitNoteM.EInvoiceProcessStamp = 0
                myAcCusDebitNoteM.EInvoiceProcessName = String.Empty
                myAcCusDebitNoteM.EInvoiceProcessBy = String.Empty
                myAcCusDebitNoteM.EInvoiceProcessStartDate = Nothing
                myAcCusDebitNoteM.EInvoiceProcessEndDate = Nothing
                myAcCusDebitNoteM.EInvoiceProcessLog = String.Empty
                myAcCusDebitNoteM.EInvoiceSEPSelfServiceUrl = String.Empty

                ' Match fields are empty, so this header is not linked to another document through
                ' them.
                myAcCusDebitNoteM.EInvoiceMatchType = String.Empty
                myAcCusDebitNoteM.EInvoiceMatchDocumentNo = String.Empty
                myAcCusDebitNoteM.EInvoiceMatchReferenceNumber = String.Empty

                '-----------------------------------------------------------------------------
                ' CusDebitNoteD
                '-----------------------------------------------------------------------------

                Dim iItemNo As Integer = 0

                ' Lines are built in the order of the line table from DoSyncData, which kept the
                ' sheet row order of this document's rows.
                For Each rowCusDebitNoteD As DataRow In paramCusDebitNoteD.Rows

                    ' A new line object for each row; it is added to the list only after all its
                    ' fields are set.
                    Dim myAcCusDebitNoteDitem As New AcCusDebitNoteD

                    iItemNo += 1
                    ' A Stock ID of "00" is stored as an empty stock ID.
                    Dim rowStockID As String = If(rowCusDebitNoteD("Stock ID").ToString = "00", String.Empty, rowCusDebitNoteD("Stock ID").ToString)
                    ' The full UOM text is kept here. Only the e-invoice measurement below is cut
                    ' to 5 characters.
                    Dim rowStockUOMID As String = rowCusDebitNoteD("UOM ID").ToString
                    Dim rowItemRemark1 As String = rowCusDebitNoteD("Item Remark 1").ToString
                    Dim rowQuantity As Decimal = 0.0
                    Dim rowUnitPrice As Decimal = 0.0
                    Dim rowItemDiscountAmount As Decimal = 0.0
                    Dim rowItemDiscountType As String = rowCusDebitNoteD("Discount").ToString
                    Dim rowClassification As String = rowCusDebitNoteD("Classification").ToString
                    Dim rowTaxID As String = rowCusDebitNoteD("Tax").ToString
                    Dim rowTaxInclusive As Integer = 0
                    Dim rowTaxAmount As Decimal = 0.0
                    Dim rowAmount As Decimal = 0.0
                    ' Starts as N and changes only when TaxInclusive is nonzero.
                    Dim rowItemIsGSTInclusive As String = "N"
                    ' dGSTPercent stays 0 for every line, so each WithGST value built from it
                    ' equals its WithoutGST value. Only ItemTotalPriceWithGST picks up tax, and
                    ' that tax comes from the TaxAmt column rather than from a rate.
                    Dim dGSTPercent As Decimal = 0

                    ' Same empty-cell rule as in DoSyncData: an empty or DBNull cell leaves 0, and
                    ' other text goes through Convert.ToDecimal, which throws if the text is not a
                    ' number.
                    If Not String.IsNullOrEmpty(rowCusDebitNoteD("Quantity").ToString) Then
                        rowQuantity = Convert.ToDecimal(rowCusDebitNoteD("Quantity"))
                    End If

                    If Not String.IsNullOrEmpty(rowCusDebitNoteD("Unit Price").ToString) Then
                        rowUnitPrice = Convert.ToDecimal(rowCusDebitNoteD("Unit Price"))
                    End If

                    If Not String.IsNullOrEmpty(rowCusDebitNoteD("Discount").ToString) Then
                        rowItemDiscountAmount = Convert.ToDecimal(rowCusDebitNoteD("Discount"))
                    End If

                    ' An empty cell leaves the default of 0, which makes the line not
                    ' tax-inclusive.
                    If Not String.IsNullOrEmpty(rowCusDebitNoteD("TaxInclusive").ToString) Then
                        rowTaxInclusive = Convert.ToInt32(rowCusDebitNoteD("TaxInclusive"))
                    End If

                    ' Any nonzero TaxInclusive marks the line as inclusive. Only this flag
                    ' changes; the amounts below are computed the same way either way.
                    If rowTaxInclusive = 0 Then
                        rowItemIsGSTInclusive = "N"
                    Else
                        rowItemIsGSTInclusive = "Y"
                    End If

                    If Not String.IsNullOrEmpty(rowCusDebitNoteD("TaxAmt").ToString) Then
                        rowTaxAmount = Convert.ToDecimal(rowCusDebitNoteD("TaxAmt"))
                    End If

                    If Not String.IsNullOrEmpty(rowCusDebitNoteD("Amount").ToString) Then
                        rowAmount = Convert.ToDecimal(rowCusDebitNoteD("Amount"))
                    End If


                    ' Each line gets a new GUID as its key, so line keys never collide across
                    ' documents or reruns.
                    myAcCusDebitNoteDitem.AcCusDebitNoteDID = Guid.NewGuid.ToString()
                    ' Links the line to its header through the same document number.
                    myAcCusDebitNoteDitem.AcCusDebitNoteMID = myAcCusDebitNoteM.AcCusDebitNoteMID
                    ' Numbered from 1 in sheet order; the display order uses the same number.
                    myAcCusDebitNoteDitem.ItemNo = iItemNo 'Line Seq
                    myAcCusDebitNoteDitem.ItemDisplaySeq = iItemNo
                    myAcCusDebitNoteDitem.AcCompanyID = sAcCompanyID
                    myAcCusDebitNoteDitem.AcStockID = rowStockID
                    myAcCusDebitNoteDitem.AcStockUOMID = rowStockUOMID
                    myAcCusDebitNoteDitem.ItemUnitPrice = rowUnitPrice
                    ' Quantity and unit price are stored as read, unrounded. They do not feed the
                    ' line totals, which come from Amount.
                    myAcCusDebitNoteDitem.ItemQuantity = rowQuantity
                    ' The sheet's Amount is used as-is for both gross total and total price.
                    ' Discount is stored beside it and not subtracted. Rounding is to two places
                    ' with halves away from zero, so an Amount of 100.005 becomes 100.01.
                    myAcCusDebitNoteDitem.ItemGrossTotal = Math.Round(rowAmount, 2, MidpointRounding.AwayFromZero)
                    ' The discount type column holds the discount amount written as text.
                    myAcCusDebitNoteDitem.ItemDiscountType = rowItemDiscountAmount.ToString
                    ' The discount is stored at full precision here, while its local copy below is
                    ' rounded to two places.
                    myAcCusDebitNoteDitem.ItemDiscountAmount = rowItemDiscountAmount
                    ' Equal to ItemGrossTotal, because the discount is not subtracted. A line with
                    ' Amount 100 and Discount 10 stores 100 in both fields.
                    myAcCusDebitNoteDitem.ItemTotalPrice = Math.Round(rowAmount, 2, MidpointRounding.AwayFromZero)
                    ' Every line carries the header's rate, so all local figures of one note use
                    ' the same rate.
                    myAcCusDebitNoteDitem.ItemCurrencyRate = dCurrencyRate
                    ' Each local figure is the foreign figure times the line's currency rate,
                    ' rounded on its own. With a gross total of 100.01 and a rate of 4.5, 450.045
                    ' rounds to 450.05.
                    myAcCusDebitNoteDitem.ItemLocalGrossTotal = Math.Round((myAcCusDebitNoteDitem.ItemGrossTotal * myAcCusDebitNoteDitem.ItemCurrencyRate), 2, MidpointRounding.AwayFromZero)
                    myAcCusDebitNoteDitem.ItemLocalDiscountAmount = Math.Round((myAcCusDebitNoteDitem.ItemDiscountAmount * myAcCusDebitNoteDitem.ItemCurrencyRate), 2, MidpointRounding.AwayFromZero)
                    myAcCusDebitNoteDitem.ItemLocalTotalPrice = Math.Round((myAcCusDebitNoteDitem.ItemTotalPrice * myAcCusDebitNoteDitem.ItemCurrencyRate), 2, MidpointRounding.AwayFromZero)
                    ' Item Remark 1 comes from the sheet. Remark 2 has no column and is left
                    ' empty.
                    myAcCusDebitNoteDitem.ItemRemark1 = rowItemRemark1
                    myAcCusDebitNoteDitem.ItemRemark2 = String.Empty 'Item Remark 2
                    ' Match fields start inactive and empty.
                    myAcCusDebitNoteDitem.MatchIsActive = "N"
                    myAcCusDebitNoteDitem.MatchType = String.Empty
                    myAcCusDebitNoteDitem.MatchDocumentNo = String.Empty
                    myAcCusDebitNoteDitem.MatchItemNo = 0
                    myAcCusDebitNoteDitem.CreateBy = sLoginID
                    myAcCusDebitNoteDitem.CreateDate = dtNow
                    myAcCusDebitNoteDitem.EditBy = sLoginID
                    myAcCusDebitNoteDitem.EditDate = dtNow
                    myAcCusDebitNoteDitem.Stamp = 0
                    ' The text of the Tax cell is stored as the tax ID; this class does not look
                    ' it up.
                    myAcCusDebitNoteDitem.AcTaxID = rowTaxID
                    myAcCusDebitNoteDitem.ItemIsGSTInclusive = rowItemIsGSTInclusive
                    ' Capital goods is set to N on every imported line.
                    myAcCusDebitNoteDitem.ItemIsCapitalGoods = "N"
                    myAcCusDebitNoteDitem.ItemGSTPercent = dGSTPercent
                    ' The input price and the without-tax price both equal the sheet's unit price,
                    ' unrounded.
                    myAcCusDebitNoteDitem.ItemUnitPriceInput = myAcCusDebitNoteDitem.ItemUnitPrice
                    ' With the percent at 0, this works out to the unit price itself: 12.345 stays
                    ' 12.345 and is not rounded.
                    myAcCusDebitNoteDitem.ItemUnitPriceWithGST = myAcCusDebitNoteDitem.ItemUnitPrice + (myAcCusDebitNoteDitem.ItemUnitPrice * dGSTPercent / 100)
                    myAcCusDebitNoteDitem.ItemUnitPriceWithoutGST = myAcCusDebitNoteDitem.ItemUnitPrice
                    ' Rounded to two places, but because ItemGrossTotal is already rounded and the
                    ' percent is 0, the result equals ItemGrossTotal.
                    myAcCusDebitNoteDitem.ItemGrossTotalWithGST = Math.Round(myAcCusDebitNoteDitem.ItemGrossTotal + (myAcCusDebitNoteDitem.ItemGrossTotal * dGSTPercent / 100), 2, MidpointRounding.AwayFromZero)
                    myAcCusDebitNoteDitem.ItemGrossTotalWithoutGST = myAcCusDebitNoteDitem.ItemGrossTotal
                    ' Rounded to two places, so a raw discount of 1.005 becomes 1.01 here, while
                    ' ItemDiscountAmount and the without-GST discount keep 1.005.
                    myAcCusDebitNoteDitem.ItemDiscountAmountWithGST = Math.Round(myAcCusDebitNoteDitem.ItemDiscountAmount + (myAcCusDebitNoteDitem.ItemDiscountAmount * dGSTPercent / 100), 2, MidpointRounding.AwayFromZero)
                    myAcCusDebitNoteDitem.ItemDiscountAmountWithoutGST = myAcCusDebitNoteDitem.ItemDiscountAmount
                    ' Tax is added on top of the Amount exactly as given, without rounding. An
                    ' Amount of 100 with TaxAmt 8 gives 108.
                    myAcCusDebitNoteDitem.ItemTotalPriceWithGST = myAcCusDebitNoteDitem.ItemTotalPrice + rowTaxAmount
                    myAcCusDebitNoteDitem.ItemTotalPriceWithoutGST = myAcCusDebitNoteDitem.ItemTotalPrice
                    ' The sheet's TaxAmt is stored here unrounded, while its local copy is
                    ' rounded. A TaxAmt of 1.005 at rate 1 gives 1.005 here and 1.01 locally.
                    myAcCusDebitNoteDitem.ItemGSTAmount = rowTaxAmount
                    myAcCusDebitNoteDitem.ItemLocalGSTAmount = Math.Round(rowTaxAmount * myAcCusDebitNoteDitem.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    ' Each local figure multiplies its foreign figure by the line rate and rounds
                    ' the product on its own. ItemLocalTotalPriceWithGST starts from an unrounded
                    ' sum whenever TaxAmt has more than two decimal places.
                    myAcCusDebitNoteDitem.ItemLocalGrossTotalWithGST = Math.Round(myAcCusDebitNoteDitem.ItemGrossTotalWithGST * myAcCusDebitNoteDitem.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    myAcCusDebitNoteDitem.ItemLocalGrossTotalWithoutGST = Math.Round(myAcCusDebitNoteDitem.ItemGrossTotalWithoutGST * myAcCusDebitNoteDitem.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    myAcCusDebitNoteDitem.ItemLocalDiscountAmountWithGST = Math.Round(myAcCusDebitNoteDitem.ItemDiscountAmountWithGST * myAcCusDebitNoteDitem.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    myAcCusDebitNoteDitem.ItemLocalDiscountAmountWithoutGST = Math.Round(myAcCusDebitNoteDitem.ItemDiscountAmountWithoutGST * myAcCusDebitNoteDitem.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    myAcCusDebitNoteDitem.ItemLocalTotalPriceWithGST = Math.Round(myAcCusDebitNoteDitem.ItemTotalPriceWithGST * myAcCusDebitNoteDitem.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    myAcCusDebitNoteDitem.ItemLocalTotalPriceWithoutGST = Math.Round(myAcCusDebitNoteDitem.ItemTotalPriceWithoutGST * myAcCusDebitNoteDitem.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    ' Sales and GST output accounts, department and job come from the company
                    ' settings and are the same on every line.
                    myAcCusDebitNoteDitem.AccountNoItem = myCompanySetting.AccountNoSales
                    myAcCusDebitNoteDitem.AccountNoGST = myCompanySetting.AccountNoGSTOutputControl
                    myAcCusDebitNoteDitem.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                    myAcCusDebitNoteDitem.AcAccountJobID = myCompanySetting.AcAccountJobID
                    ' Tariff, barcode and remark 3 have no column and are empty. The
                    ' classification is stored as the sheet's text.
                    myAcCusDebitNoteDitem.AcTariffID = String.Empty
                    myAcCusDebitNoteDitem.StockBarcode = String.Empty
                    myAcCusDebitNoteDitem.ItemRemark3 = String.Empty
                    myAcCusDebitNoteDitem.AcEInvoiceItemClassificationID = rowClassification
                    ' Item descriptions longer than 300 characters are cut to the first 300.
                    If myAcCusDebitNoteDitem.ItemRemark1.Length <= 300 Then
                        myAcCusDebitNoteDitem.EInvoiceItemDescription = myAcCusDebitNoteDitem.ItemRemark1
                    Else
                        myAcCusDebitNoteDitem.EInvoiceItemDescription = myAcCusDebitNoteDitem.ItemRemark1.Substring(0, 300)
                    End If
                    ' The e-invoice unit price is the plain unit price, since the without-GST
                    ' price equals it.
                    myAcCusDebitNoteDitem.EInvoiceItemUnitPrice = myAcCusDebitNoteDitem.ItemUnitPriceWithoutGST
                    ' The same fixed tax type code as the header's document-level value.
                    myAcCusDebitNoteDitem.AcEInvoiceItemTaxTypeID = "06"
                    ' The reported tax rate is the GST percent, which is 0 on every line, while
                    ' the tax amount is the sheet's TaxAmt.
                    myAcCusDebitNoteDitem.EInvoiceItemTaxRate = myAcCusDebitNoteDitem.ItemGSTPercent
                    myAcCusDebitNoteDitem.EInvoiceItemTaxAmount = myAcCusDebitNoteDitem.ItemGSTAmount
                    myAcCusDebitNoteDitem.EInvoiceItemTaxExemptionDetails = String.Empty
                    myAcCusDebitNoteDitem.EInvoiceItemAmountExemptedFromTax = 0.0
                    ' Subtotal and total excluding tax are both the rounded Amount. The e-invoice
                    ' quantity is the sheet's quantity.
                    myAcCusDebitNoteDitem.EInvoiceItemSubTotal = myAcCusDebitNoteDitem.ItemGrossTotalWithoutGST
                    myAcCusDebitNoteDitem.EInvoiceItemTotalExcludingTax = myAcCusDebitNoteDitem.ItemTotalPriceWithoutGST
                    myAcCusDebitNoteDitem.EInvoiceItemQuantity = myAcCusDebitNoteDitem.ItemQuantity
                    ' UOM IDs longer than 5 characters are cut to the first 5, so "PIECES" becomes
                    ' "PIECE". The stored AcStockUOMID keeps the full value.
                    If myAcCusDebitNoteDitem.AcStockUOMID.Length <= 5 Then
                        myAcCusDebitNoteDitem.EInvoiceItemMeasurement = myAcCusDebitNoteDitem.AcStockUOMID
                    Else
                        myAcCusDebitNoteDitem.EInvoiceItemMeasurement = myAcCusDebitNoteDitem.AcStockUOMID.Substring(0, 5)
                    End If
                    ' Discount rate and fee fields are 0. The e-invoice discount amount is the
                    ' unrounded line discount.
                    myAcCusDebitNoteDitem.EInvoiceItemDiscountRate = 0.0
                    myAcCusDebitNoteDitem.EInvoiceItemDiscountAmount = myAcCusDebitNoteDitem.ItemDiscountAmount
                    myAcCusDebitNoteDitem.EInvoiceItemFeeChargeRate = 0.0
                    myAcCusDebitNoteDitem.EInvoiceItemFeeChargeAmount = 0.0
                    myAcCusDebitNoteDitem.EInvoiceItemProductTariffCode = String.Empty
                    myAcCusDebitNoteDitem.AcEInvoiceItemOriginCountryID = String.Empty

                    ' Added only after every field is set. If any conversion above throws, the
                    ' Catch returns False, and this local list never reaches the caller.
                    myAcCusDebitNoteD.Add(myAcCusDebitNoteDitem)

                Next

                ' Header totals are plain sums of the already rounded line values.
                myAcCusDebitNoteM.DocumentItemGrossTotal = myAcCusDebitNoteD.Sum(Function(x) x.ItemGrossTotal)
                ' Sum of the unrounded line discounts.
                myAcCusDebitNoteM.DocumentItemDiscountTotal = myAcCusDebitNoteD.Sum(Function(x) x.ItemDiscountAmount)
                myAcCusDebitNoteM.DocumentItemTotalPrice = myAcCusDebitNoteD.Sum(Function(x) x.ItemTotalPrice)
                ' No document-level discount is taken from the sheet.
                myAcCusDebitNoteM.DocumentDiscountType = String.Empty
                myAcCusDebitNoteM.DocumentDiscountAmount = 0
                ' The net amount is the sum of the line totals including TaxAmt. Cent balance and
                ' document discount are 0, so the final amount equals it.
                myAcCusDebitNoteM.DocumentNetAmount = myAcCusDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcCusDebitNoteM.DocumentCentBalance = 0
                myAcCusDebitNoteM.DocumentFinalAmount = myAcCusDebitNoteM.DocumentNetAmount

                ' Summed from the per-line local totals, each already rounded, so it can differ by
                ' a cent from the foreign total times the rate. Two lines of 0.01 at a rate of 0.5
                ' each round to 0.01 and sum to 0.02, while 0.02 times 0.5 is 0.01.
                myAcCusDebitNoteM.DocumentLocalItemTotalPrice = myAcCusDebitNoteD.Sum(Function(x) x.ItemLocalTotalPrice)
                ' Set to 0 rather than summed. The lines' local discounts are summed separately
                ' into the local discount totals with and without GST below.
                myAcCusDebitNoteM.DocumentLocalDiscountAmount = 0
                ' With a rate of 4.5 and one line of Amount 100 and TaxAmt 8, the line's local
                ' total with tax is 108 times 4.5, which is 486. That becomes both the local net
                ' amount and the local final amount.
                myAcCusDebitNoteM.DocumentLocalNetAmount = myAcCusDebitNoteD.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                myAcCusDebitNoteM.DocumentLocalCentBalance = 0
                myAcCusDebitNoteM.DocumentLocalFinalAmount = myAcCusDebitNoteM.DocumentLocalNetAmount

                ' With GSTPercent at 0, the with-GST and without-GST gross totals come out equal.
                ' The total price pair differs by the summed TaxAmt.
                myAcCusDebitNoteM.DocumentItemGrossTotalWithGST = myAcCusDebitNoteD.Sum(Function(x) x.ItemGrossTotalWithGST)
                myAcCusDebitNoteM.DocumentItemGrossTotalWithoutGST = myAcCusDebitNoteD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                myAcCusDebitNoteM.DocumentItemDiscountAmountWithGST = myAcCusDebitNoteD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                myAcCusDebitNoteM.DocumentItemDiscountAmountWithoutGST = myAcCusDebitNoteD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                myAcCusDebitNoteM.DocumentItemTotalPriceWithGST = myAcCusDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST = myAcCusDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                ' Sum of the unrounded TaxAmt values. The local GST total below sums the rounded
                ' local amounts instead.
                myAcCusDebitNoteM.DocumentItemGSTAmount = myAcCusDebitNoteD.Sum(Function(x) x.ItemGSTAmount)
                myAcCusDebitNoteM.DocumentItemLocalGSTAmount = myAcCusDebitNoteD.Sum(Function(x) x.ItemLocalGSTAmount)
                myAcCusDebitNoteM.DocumentLocalItemGrossTotal = myAcCusDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotal)
                myAcCusDebitNoteM.DocumentLocalItemGrossTotalWithGST = myAcCusDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                myAcCusDebitNoteM.DocumentLocalItemGrossTotalWithoutGST = myAcCusDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                myAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithGST = myAcCusDebitNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                myAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST = myAcCusDebitNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                ' The per-tax-type and exemption fields stay 0 or empty at the document level.
                myAcCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0.0 '0.00
                myAcCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0.0 '0.00
                myAcCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myAcCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax = 0.0 '0.00
                ' The discount reported on the e-invoice is the summed line discount, even though
                ' it was never subtracted from the totals.
                myAcCusDebitNoteM.EInvoiceTotalDiscountValue = myAcCusDebitNoteM.DocumentItemDiscountAmountWithoutGST
                myAcCusDebitNoteM.EInvoiceTotalFeeChargeAmount = 0.0 '0.00
                myAcCusDebitNoteM.EInvoiceRoundingAmount = 0.0 '0.00
                ' The tax total is the summed TaxAmt, and the net amount is the lines' total
                ' without tax.
                myAcCusDebitNoteM.EInvoiceTotalTaxAmount = myAcCusDebitNoteM.DocumentItemGSTAmount
                myAcCusDebitNoteM.EInvoiceTotalNetAmount = myAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST
                ' DocumentDiscountAmount is 0 here, so the excluding-tax total equals the lines'
                ' total without tax. For two lines of 100 and 50 with TaxAmt 8 and 4, excluding is
                ' 150, tax is 12, including is 162, and payable equals DocumentFinalAmount, also
                ' 162.
                myAcCusDebitNoteM.EInvoiceTotalExcludingTax = myAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST - myAcCusDebitNoteM.DocumentDiscountAmount
                myAcCusDebitNoteM.EInvoiceTotalIncludingTax = myAcCusDebitNoteM.EInvoiceTotalExcludingTax + myAcCusDebitNoteM.DocumentItemGSTAmount
                myAcCusDebitNoteM.EInvoiceTotalPayableAmount = myAcCusDebitNoteM.DocumentFinalAmount

                ' Assigned at the end of each header row. With the single header row the caller
                ' passes, this is the one document built.
                paramAcCusDebitNoteM = myAcCusDebitNoteM
                paramAcCusDebitNoteD = myAcCusDebitNoteD

            Next

            ' Reached only when every row was built without an exception and no zero rate was
            ' found.
            oResult = True

        Catch ex As Exception
            ' Only the message is passed back. For example, a date that fits no format gives the
            ' FormatException message, which DoSyncData throws again and the outer Catch logs.
            paramError = ex.Message
            oResult = False

        End Try

        Return oResult

    End Function

    ''' <summary>
    ''' Inserts the header row and its line rows into AcCusDebitNoteM and AcCusDebitNoteD. Returns
    ''' True on success, or False with paramError holding the exception message.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusDebitNoteM As AcCusDebitNoteM,
                                      ByRef paramMyAcCusDebitNoteD As List(Of AcCusDebitNoteD),
                                      ByRef paramError As String,
                                      ByRef paramAcCusDebitNoteMFromExcel As DataTable) As Boolean

        ' Stays False unless the commit finishes.
        Dim oResult As Boolean = False

        Try

            ' WHERE 1 = 2 returns no rows, only the column schema. Fill therefore yields empty
            ' tables with the real columns and types, and the command builders can generate INSERT
            ' statements from them.
            Dim sSQL_AcCusDebitNoteM As String = "SELECT * FROM AcCusDebitNoteM WHERE 1 = 2"
            Dim sSQL_AcCusDebitNoteD As String = "SELECT * FROM AcCusDebitNoteD WHERE 1 = 2"

            ' Uses its own connection, separate from the one in the class field.
            Using oConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                ' These builders are not read again after creation. A command builder attached to
                ' an adapter supplies that adapter's INSERT command when Update runs.
                Dim oCmdBuilderAcCusDebitNoteD As SqlClient.SqlCommandBuilder
                Dim oCmdBuilderAcCusDebitNoteM As SqlClient.SqlCommandBuilder

                ' This adapter is built on the AcCusDebitNoteM query, so it fills and later
                ' updates the header table. daAcCusDebitNoteM at 1100 serves the line table. Keep
                ' each adapter paired with the table it filled, since its command builder
                ' generates the INSERT for that table's columns only.
                Dim daAcCusDebitNoteD As New SqlClient.SqlDataAdapter(sSQL_AcCusDebitNoteM, oConnection)
                oCmdBuilderAcCusDebitNoteM = New SqlClient.SqlCommandBuilder(daAcCusDebitNoteD)

                Dim daAcCusDebitNoteM As New SqlClient.SqlDataAdapter(sSQL_AcCusDebitNoteD, oConnection)
                oCmdBuilderAcCusDebitNoteD = New SqlClient.SqlCommandBuilder(daAcCusDebitNoteM)

                Dim dtAcCusDebitNoteM As New DataTable("AcCusDebitNoteM")
                ' Fill opens and closes a closed connection by itself, so both schema reads finish
                ' before the explicit Open further down.
                daAcCusDebitNoteD.Fill(dtAcCusDebitNoteM)
                Dim dtAcCusDebitNoteD As New DataTable("AcCusDebitNoteD")
                daAcCusDebitNoteM.Fill(dtAcCusDebitNoteD)

                '-----------------------------------------------------------------------------
                ' AcCusDebitNoteM
                '-----------------------------------------------------------------------------
                Dim drNewAcCusDebitNoteM As DataRow
                ' NewRow returns a row with the table's columns. Any column not assigned below
                ' stays DBNull in the row.
                drNewAcCusDebitNoteM = dtAcCusDebitNoteM.NewRow
                ' Assigning to a column name that the table lacks throws. Each name here must
                ' therefore match a database column exactly; otherwise the function returns False
                ' and the run stops.
                drNewAcCusDebitNoteM("AcCusDebitNoteMID") = paramMyAcCusDebitNoteM.AcCusDebitNoteMID
                drNewAcCusDebitNoteM("AcCustomerID") = paramMyAcCusDebitNoteM.AcCustomerID
                drNewAcCusDebitNoteM("AcLocationID") = paramMyAcCusDebitNoteM.AcLocationID
                ' The parsed sheet date goes into the DocumentDate column.
                drNewAcCusDebitNoteM("DocumentDate") = paramMyAcCusDebitNoteM.DocumentDate
                ' An empty term is saved as "CASH" and an empty salesman as "NA". These defaults
                ' apply only here, after the sheet's raw values were passed to DoAddTerms and
                ' DoAddSalesmans.
                drNewAcCusDebitNoteM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusDebitNoteM.AcTermID), "CASH", paramMyAcCusDebitNoteM.AcTermID)
                drNewAcCusDebitNoteM("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusDebitNoteM.AcSalesmanID), "NA", paramMyAcCusDebitNoteM.AcSalesmanID)
                ' Totals are copied as DoCalculate summed them; nothing is recalculated or rounded
                ' again here.
                drNewAcCusDebitNoteM("DocumentItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentItemGrossTotal
                drNewAcCusDebitNoteM("DocumentItemDiscountTotal") = paramMyAcCusDebitNoteM.DocumentItemDiscountTotal
                drNewAcCusDebitNoteM("DocumentItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentItemTotalPrice
                drNewAcCusDebitNoteM("DocumentDiscountType") = paramMyAcCusDebitNoteM.DocumentDiscountType
                drNewAcCusDebitNoteM("DocumentDiscountAmount") = paramMyAcCusDebitNoteM.DocumentDiscountAmount
                drNewAcCusDebitNoteM("DocumentNetAmount") = paramMyAcCusDebitNoteM.DocumentNetAmount
                drNewAcCusDebitNoteM("DocumentCentBalance") = paramMyAcCusDebitNoteM.DocumentCentBalance
                drNewAcCusDebitNoteM("DocumentFinalAmount") = paramMyAcCusDebitNoteM.DocumentFinalAmount
                ' The currency comes from the customer and the rate from the sheet, both as
                ' DoCalculate set them.
                drNewAcCusDebitNoteM("AcCurrencyID") = paramMyAcCusDebitNoteM.AcCurrencyID
                drNewAcCusDebitNoteM("CurrencyRate") = paramMyAcCusDebitNoteM.CurrencyRate
                drNewAcCusDebitNoteM("DocumentLocalItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentLocalItemTotalPrice
                drNewAcCusDebitNoteM("DocumentLocalDiscountAmount") = paramMyAcCusDebitNoteM.DocumentLocalDiscountAmount
                drNewAcCusDebitNoteM("DocumentLocalNetAmount") = paramMyAcCusDebitNoteM.DocumentLocalNetAmount
                drNewAcCusDebitNoteM("DocumentLocalCentBalance") = paramMyAcCusDebitNoteM.DocumentLocalCentBalance
                drNewAcCusDebitNoteM("DocumentLocalFinalAmount") = paramMyAcCusDebitNoteM.DocumentLocalFinalAmount
                ' Holds the original document number, or NA, as DoCalculate set it.
                drNewAcCusDebitNoteM("AcCusInvoiceMID") = paramMyAcCusDebitNoteM.AcCusInvoiceMID
                drNewAcCusDebitNoteM("DocumentReason") = paramMyAcCusDebitNoteM.DocumentReason
                drNewAcCusDebitNoteM("RefDocumentNo") = paramMyAcCusDebitNoteM.RefDocumentNo
                drNewAcCusDebitNoteM("DocumentRemark") = paramMyAcCusDebitNoteM.DocumentRemark
                drNewAcCusDebitNoteM("ExtraRemark1") = paramMyAcCusDebitNoteM.ExtraRemark1
                drNewAcCusDebitNoteM("ExtraRemark2") = paramMyAcCusDebitNoteM.ExtraRemark2
                drNewAcCusDebitNoteM("ExtraRemark3") = paramMyAcCusDebitNoteM.ExtraRemark3
                drNewAcCusDebitNoteM("ExtraRemark4") = paramMyAcCusDebitNoteM.ExtraRemark4
                drNewAcCusDebitNoteM("DocumentNote") = paramMyAcCusDebitNoteM.DocumentNote
                drNewAcCusDebitNoteM("IsCancel") = paramMyAcCusDebitNoteM.IsCancel
                drNewAcCusDebitNoteM("DocumentYourReference") = paramMyAcCusDebitNoteM.DocumentYourReference
                drNewAcCusDebitNoteM("ShipToRemark") = paramMyAcCusDebitNoteM.ShipToRemark
                drNewAcCusDebitNoteM("ShipToShipVia") = paramMyAcCusDebitNoteM.ShipToShipVia
                ' Ship-to values are the ones copied from the customer record.
                drNewAcCusDebitNoteM("ShipToAddress1") = paramMyAcCusDebitNoteM.ShipToAddress1
                drNewAcCusDebitNoteM("ShipToAddress2") = paramMyAcCusDebitNoteM.ShipToAddress2
                drNewAcCusDebitNoteM("ShipToAddress3") = paramMyAcCusDebitNoteM.ShipToAddress3
                drNewAcCusDebitNoteM("ShipToAddress4") = paramMyAcCusDebitNoteM.ShipToAddress4
                drNewAcCusDebitNoteM("ShipToPhone1") = paramMyAcCusDebitNoteM.ShipToPhone1
                drNewAcCusDebitNoteM("ShipToPhone2") = paramMyAcCusDebitNoteM.ShipToPhone2
                drNewAcCusDebitNoteM("ShipToFax") = paramMyAcCusDebitNoteM.ShipToFax
                drNewAcCusDebitNoteM("ShipToContact1") = paramMyAcCusDebitNoteM.ShipToContact1
                drNewAcCusDebitNoteM("ShipToContact2") = paramMyAcCusDebitNoteM.ShipToContact2
                drNewAcCusDebitNoteM("ShipToAttention") = paramMyAcCusDebitNoteM.ShipToAttention
                ' The create and edit stamps share the one timestamp from DoCalculate.
                drNewAcCusDebitNoteM("CreateBy") = paramMyAcCusDebitNoteM.CreateBy
                drNewAcCusDebitNoteM("CreateDate") = paramMyAcCusDebitNoteM.CreateDate
                drNewAcCusDebitNoteM("EditBy") = paramMyAcCusDebitNoteM.EditBy
                drNewAcCusDebitNoteM("EditDate") = paramMyAcCusDebitNoteM.EditDate
                drNewAcCusDebitNoteM("Stamp") = paramMyAcCusDebitNoteM.Stamp
                drNewAcCusDebitNoteM("AcCountryID") = paramMyAcCusDebitNoteM.AcCountryID
                drNewAcCusDebitNoteM("AcCompanyID") = paramMyAcCusDebitNoteM.AcCompanyID
                drNewAcCusDebitNoteM("IsEnableGST") = paramMyAcCusDebitNoteM.IsEnableGST
                drNewAcCusDebitNoteM("DocumentItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithGST
                drNewAcCusDebitNoteM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithoutGST
                drNewAcCusDebitNoteM("DocumentItemDiscountAmountWithGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithGST
                drNewAcCusDebitNoteM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithoutGST
                drNewAcCusDebitNoteM("DocumentItemTotalPriceWithGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithGST
                drNewAcCusDebitNoteM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST
                drNewAcCusDebitNoteM("DocumentItemGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemGSTAmount
                drNewAcCusDebitNoteM("DocumentItemLocalGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemLocalGSTAmount
                drNewAcCusDebitNoteM("DocumentLocalItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotal
                drNewAcCusDebitNoteM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithGST
                drNewAcCusDebitNoteM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithoutGST
                drNewAcCusDebitNoteM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithGST
                drNewAcCusDebitNoteM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST
                ' Account numbers taken from the company settings.
                drNewAcCusDebitNoteM("AccountNoTrade") = paramMyAcCusDebitNoteM.AccountNoTrade
                drNewAcCusDebitNoteM("AcAccountDepartmentID") = paramMyAcCusDebitNoteM.AcAccountDepartmentID
                drNewAcCusDebitNoteM("AcAccountJobID") = paramMyAcCusDebitNoteM.AcAccountJobID
                drNewAcCusDebitNoteM("AccountNoDiscount") = paramMyAcCusDebitNoteM.AccountNoDiscount
                drNewAcCusDebitNoteM("AccountNoTax") = paramMyAcCusDebitNoteM.AccountNoTax
                ' Y or N, as chosen from the cent rounding option.
                drNewAcCusDebitNoteM("IsRoundCent") = paramMyAcCusDebitNoteM.IsRoundCent
                drNewAcCusDebitNoteM("ExportDeclarationNumber") = paramMyAcCusDebitNoteM.ExportDeclarationNumber
                drNewAcCusDebitNoteM("IsEnableSVT") = paramMyAcCusDebitNoteM.IsEnableSVT
                drNewAcCusDebitNoteM("IsEnableSLT") = paramMyAcCusDebitNoteM.IsEnableSLT
                drNewAcCusDebitNoteM("SSTExemptionCertNumber") = paramMyAcCusDebitNoteM.SSTExemptionCertNumber
                drNewAcCusDebitNoteM("AcShippingMethodID") = paramMyAcCusDebitNoteM.AcShippingMethodID
                ' Y or N, from the e-invoice effective-date test on the document date.
                drNewAcCusDebitNoteM("IsEnableEInvoiceMYS") = paramMyAcCusDebitNoteM.IsEnableEInvoiceMYS
                drNewAcCusDebitNoteM("AcEInvoiceDocumentFlowID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentFlowID
                drNewAcCusDebitNoteM("AcEInvoiceDocumentStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentStatusID
                drNewAcCusDebitNoteM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentOverallStatusID
                ' Nullable dates without a value are written as DBNull. The same pattern repeats
                ' for every nullable date below.
                If (paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing) Then
                    drNewAcCusDebitNoteM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If (paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing) Then
                    drNewAcCusDebitNoteM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If (paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing) Then
                    drNewAcCusDebitNoteM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If (paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                If (paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If (paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                If (paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If (paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                If (paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If (paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceEligibleCancelDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo
                End If
                drNewAcCusDebitNoteM("IsConsolidatedEInvoice") = paramMyAcCusDebitNoteM.IsConsolidatedEInvoice
                drNewAcCusDebitNoteM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber_Consolidated
                ' Registration fields are copied unchanged; the NA fallbacks were already applied
                ' in DoCalculate.
                drNewAcCusDebitNoteM("EInvoiceRegName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegName_Supplier
                drNewAcCusDebitNoteM("EInvoiceRegName_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegName_Buyer
                drNewAcCusDebitNoteM("EInvoiceRegTIN_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTIN_Supplier
                drNewAcCusDebitNoteM("EInvoiceRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegNumber_Supplier
                drNewAcCusDebitNoteM("EInvoiceSupplierIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceSupplierIsMalaysian
                drNewAcCusDebitNoteM("EInvoiceSupplierRegType") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegType
                drNewAcCusDebitNoteM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_NRIC
                drNewAcCusDebitNoteM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT
                drNewAcCusDebitNoteM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_BRN
                drNewAcCusDebitNoteM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_ARMY
                drNewAcCusDebitNoteM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegSSTNumber_Supplier
                drNewAcCusDebitNoteM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                drNewAcCusDebitNoteM("EInvoiceRegEmail_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegEmail_Supplier
                drNewAcCusDebitNoteM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceSupplierMSICID_Supplier
                drNewAcCusDebitNoteM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                drNewAcCusDebitNoteM("EInvoiceRegTIN_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegTIN_Buyer
                drNewAcCusDebitNoteM("EInvoiceRegNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegNumber_Buyer
                drNewAcCusDebitNoteM("EInvoiceBuyerIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceBuyerIsMalaysian
                drNewAcCusDebitNoteM("EInvoiceBuyerRegType") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegType
                drNewAcCusDebitNoteM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_NRIC
                drNewAcCusDebitNoteM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT
                drNewAcCusDebitNoteM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_BRN
                drNewAcCusDebitNoteM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_ARMY
                drNewAcCusDebitNoteM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegSSTNumber_Buyer
                drNewAcCusDebitNoteM("EInvoiceRegEmail_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegEmail_Buyer
                drNewAcCusDebitNoteM("EInvoiceAddressLine0_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine0_Supplier
                drNewAcCusDebitNoteM("EInvoiceAddressLine1_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine1_Supplier
                drNewAcCusDebitNoteM("EInvoiceAddressLine2_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine2_Supplier
                drNewAcCusDebitNoteM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressPostalZone_Supplier
                drNewAcCusDebitNoteM("EInvoiceAddressCityName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressCityName_Supplier
                drNewAcCusDebitNoteM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_Supplier
                drNewAcCusDebitNoteM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_Supplier
                drNewAcCusDebitNoteM("EInvoiceAddressLine0_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine0_Buyer
                drNewAcCusDebitNoteM("EInvoiceAddressLine1_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine1_Buyer
                drNewAcCusDebitNoteM("EInvoiceAddressLine2_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine2_Buyer
                drNewAcCusDebitNoteM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressPostalZone_Buyer
                drNewAcCusDebitNoteM("EInvoiceAddressCityName_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressCityName_Buyer
                drNewAcCusDebitNoteM("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_Buyer
                drNewAcCusDebitNoteM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_Buyer
                drNewAcCusDebitNoteM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegContactNumber_Supplier
                drNewAcCusDebitNoteM("EInvoiceRegContactNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegContactNumber_Buyer
                ' Version, type code and e-invoice number are copied as set in DoCalculate.
                drNewAcCusDebitNoteM("EInvoiceVersion") = paramMyAcCusDebitNoteM.EInvoiceVersion
                drNewAcCusDebitNoteM("AcEInvoiceDocumentTypeID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentTypeID
                drNewAcCusDebitNoteM("EInvoiceDocumentNumber") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber
                drNewAcCusDebitNoteM("EInvoiceValidationUUID_Original") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID_Original
                drNewAcCusDebitNoteM("EInvoiceCancelReason") = paramMyAcCusDebitNoteM.EInvoiceCancelReason
                ' EInvoiceDate and EInvoiceDateTime always have a value on notes built by
                ' DoCalculate, so they are written without a null check.
                drNewAcCusDebitNoteM("EInvoiceDate") = paramMyAcCusDebitNoteM.EInvoiceDate
                drNewAcCusDebitNoteM("EInvoiceDateTime") = paramMyAcCusDebitNoteM.EInvoiceDateTime
                drNewAcCusDebitNoteM("EInvoiceIssuerDigitalSignature") = paramMyAcCusDebitNoteM.EInvoiceIssuerDigitalSignature
                drNewAcCusDebitNoteM("AcEInvoiceCurrencyID") = paramMyAcCusDebitNoteM.AcEInvoiceCurrencyID
                drNewAcCusDebitNoteM("EInvoiceCurrencyRate") = paramMyAcCusDebitNoteM.EInvoiceCurrencyRate
                drNewAcCusDebitNoteM("AcEInvoiceBillingFrequencyID") = paramMyAcCusDebitNoteM.AcEInvoiceBillingFrequencyID
                ' The billing period dates are Nothing on imported notes, so both become DBNull.
                If (paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceBillingPeriodStartDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate
                End If
                If (paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceBillingPeriodEndDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate
                End If
                ' The tax type code and the e-invoice totals derived from the line sums are
                ' written as DoCalculate left them.
                drNewAcCusDebitNoteM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusDebitNoteM.AcEInvoiceItemTaxTypeID_Document
                drNewAcCusDebitNoteM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType
                drNewAcCusDebitNoteM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                drNewAcCusDebitNoteM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails
                drNewAcCusDebitNoteM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax
                drNewAcCusDebitNoteM("EInvoiceTotalExcludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalExcludingTax
                drNewAcCusDebitNoteM("EInvoiceTotalIncludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalIncludingTax
                drNewAcCusDebitNoteM("EInvoiceTotalNetAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalNetAmount
                drNewAcCusDebitNoteM("EInvoiceTotalDiscountValue") = paramMyAcCusDebitNoteM.EInvoiceTotalDiscountValue
                drNewAcCusDebitNoteM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalFeeChargeAmount
                drNewAcCusDebitNoteM("EInvoiceTotalTaxAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalTaxAmount
                drNewAcCusDebitNoteM("EInvoiceTotalPayableAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalPayableAmount
                drNewAcCusDebitNoteM("EInvoiceRoundingAmount") = paramMyAcCusDebitNoteM.EInvoiceRoundingAmount
                drNewAcCusDebitNoteM("AcEInvoicePaymentModeID") = paramMyAcCusDebitNoteM.AcEInvoicePaymentModeID
                drNewAcCusDebitNoteM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusDebitNoteM.EInvoiceSupplierBankAccountNumber
                drNewAcCusDebitNoteM("EInvoicePaymentTerms") = paramMyAcCusDebitNoteM.EInvoicePaymentTerms
                drNewAcCusDebitNoteM("EInvoicePrePaymentAmount") = paramMyAcCusDebitNoteM.EInvoicePrePaymentAmount
                ' Prepayment dates are Nothing on imported notes, so both become DBNull.
                If (paramMyAcCusDebitNoteM.EInvoicePrePaymentDate Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoicePrePaymentDate") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDate
                End If
                If (paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoicePrePaymentDateTime") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime
                End If
                drNewAcCusDebitNoteM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusDebitNoteM.EInvoicePrePaymentReferenceNumber
                drNewAcCusDebitNoteM("EInvoiceBillReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceBillReferenceNumber
                ' Shipping recipient values are the fixed defaults from DoCalculate.
                drNewAcCusDebitNoteM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusDebitNoteM.EInvoiceIsShippingRecipientApplicable
                drNewAcCusDebitNoteM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusDebitNoteM.EInvoiceIsBillingSameAsShipping
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientName
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine0
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine1
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine2
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressPostalZone
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressCityName
                drNewAcCusDebitNoteM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                drNewAcCusDebitNoteM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientTIN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientTIN
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientIsMalaysian
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientRegType") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegType
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                drNewAcCusDebitNoteM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormReferenceNumber
                drNewAcCusDebitNoteM("EInvoiceIncoterms") = paramMyAcCusDebitNoteM.EInvoiceIncoterms
                drNewAcCusDebitNoteM("EInvoiceFreeTradeAgreement") = paramMyAcCusDebitNoteM.EInvoiceFreeTradeAgreement
                drNewAcCusDebitNoteM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                drNewAcCusDebitNoteM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                drNewAcCusDebitNoteM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalDiscountAmount
                drNewAcCusDebitNoteM("EInvoiceAdditionalFeeAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalFeeAmount
                drNewAcCusDebitNoteM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesIsEnabled
                drNewAcCusDebitNoteM("EInvoiceOtherChargesAmount") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesAmount
                drNewAcCusDebitNoteM("EInvoiceOtherChargesReason") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesReason
                ' Submission and validation fields hold the empty defaults of a new note.
                drNewAcCusDebitNoteM("EInvoiceSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionUUID
                drNewAcCusDebitNoteM("EInvoiceValidationUUID") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID
                If (paramMyAcCusDebitNoteM.EInvoiceValidationDateTime Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceValidationDateTime") = paramMyAcCusDebitNoteM.EInvoiceValidationDateTime
                End If
                If (paramMyAcCusDebitNoteM.EInvoiceValidationDate Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceValidationDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceValidationDate") = paramMyAcCusDebitNoteM.EInvoiceValidationDate
                End If
                drNewAcCusDebitNoteM("EInvoiceValidationLink") = paramMyAcCusDebitNoteM.EInvoiceValidationLink
                drNewAcCusDebitNoteM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentUUID
                drNewAcCusDebitNoteM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                drNewAcCusDebitNoteM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentIsRejected
                drNewAcCusDebitNoteM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                drNewAcCusDebitNoteM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                drNewAcCusDebitNoteM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                drNewAcCusDebitNoteM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If (paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate
                End If
                drNewAcCusDebitNoteM("EInvoiceSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBy
                drNewAcCusDebitNoteM("EInvoiceSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBody
                If (paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate
                End If
                drNewAcCusDebitNoteM("EInvoiceSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBy
                drNewAcCusDebitNoteM("EInvoiceSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBody
                drNewAcCusDebitNoteM("EInvoiceSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseIsError
                drNewAcCusDebitNoteM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                drNewAcCusDebitNoteM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorCode
                drNewAcCusDebitNoteM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorMessage
                drNewAcCusDebitNoteM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorTarget
                drNewAcCusDebitNoteM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorDetails
                If (paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate
                End If
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBy
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBody
                If (paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate
                End If
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBy
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBody
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseIsError
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorCode
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                ' The document count starts at 0.
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If (paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If (paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If (paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If (paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If (paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If (paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If (paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceCancelRequestDate") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate
                End If
                drNewAcCusDebitNoteM("EInvoiceCancelRequestBy") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBy
                drNewAcCusDebitNoteM("EInvoiceCancelRequestBody") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBody
                If (paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceCancelResponseDate") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate
                End If
                drNewAcCusDebitNoteM("EInvoiceCancelResponseBy") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBy
                drNewAcCusDebitNoteM("EInvoiceCancelResponseBody") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBody
                drNewAcCusDebitNoteM("EInvoiceCancelResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseIsError
                drNewAcCusDebitNoteM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                drNewAcCusDebitNoteM("EInvoiceCancelResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorCode
                drNewAcCusDebitNoteM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorMessage
                drNewAcCusDebitNoteM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorTarget
                drNewAcCusDebitNoteM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorDetails
                ' Process fields are empty or 0 on a new note.
                drNewAcCusDebitNoteM("EInvoiceProcessStamp") = paramMyAcCusDebitNoteM.EInvoiceProcessStamp
                drNewAcCusDebitNoteM("EInvoiceProcessName") = paramMyAcCusDebitNoteM.EInvoiceProcessName
                drNewAcCusDebitNoteM("EInvoiceProcessBy") = paramMyAcCusDebitNoteM.EInvoiceProcessBy
                If (paramMyAcCusDebitNoteM.EInvoiceProcessStartDate Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceProcessStartDate") = paramMyAcCusDebitNoteM.EInvoiceProcessStartDate
                End If
                If (paramMyAcCusDebitNoteM.EInvoiceProcessEndDate Is Nothing) Then
                    drNewAcCusDebitNoteM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceProcessEndDate") = paramMyAcCusDebitNoteM.EInvoiceProcessEndDate
                End If
                drNewAcCusDebitNoteM("EInvoiceProcessLog") = paramMyAcCusDebitNoteM.EInvoiceProcessLog
                drNewAcCusDebitNoteM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusDebitNoteM.EInvoiceSEPSelfServiceUrl
                ' Match fields are empty strings.
                drNewAcCusDebitNoteM("EInvoiceMatchType") = paramMyAcCusDebitNoteM.EInvoiceMatchType
                drNewAcCusDebitNoteM("EInvoiceMatchDocumentNo") = paramMyAcCusDebitNoteM.EInvoiceMatchDocumentNo
                drNewAcCusDebitNoteM("EInvoiceMatchReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceMatchReferenceNumber

                ' Rows added through NewRow and Rows.Add are in the Added state, so Update issues
                ' only INSERT statements for them.
                dtAcCusDebitNoteM.Rows.Add(drNewAcCusDebitNoteM)

                '-----------------------------------------------------------------------------
                ' AcCusDebitNoteD
                '-----------------------------------------------------------------------------
                For Each rowAcCusDebitNoteD In paramMyAcCusDebitNoteD

                    ' One new row per line object, in list order, which is ItemNo order.
                    Dim rowNewAcCusDebitNoteD As DataRow
                    rowNewAcCusDebitNoteD = dtAcCusDebitNoteD.NewRow()
                    ' The GUID key generated in DoCalculate.
                    rowNewAcCusDebitNoteD("AcCusDebitNoteDID") = rowAcCusDebitNoteD.AcCusDebitNoteDID
                    rowNewAcCusDebitNoteD("AcCusDebitNoteMID") = rowAcCusDebitNoteD.AcCusDebitNoteMID
                    rowNewAcCusDebitNoteD("ItemNo") = rowAcCusDebitNoteD.ItemNo
                    rowNewAcCusDebitNoteD("ItemDisplaySeq") = rowAcCusDebitNoteD.ItemDisplaySeq
                    rowNewAcCusDebitNoteD("AcCompanyID") = rowAcCusDebitNoteD.AcCompanyID
                    rowNewAcCusDebitNoteD("AcStockID") = rowAcCusDebitNoteD.AcStockID
                    rowNewAcCusDebitNoteD("AcStockUOMID") = rowAcCusDebitNoteD.AcStockUOMID
                    rowNewAcCusDebitNoteD("ItemUnitPrice") = rowAcCusDebitNoteD.ItemUnitPrice
                    rowNewAcCusDebitNoteD("ItemQuantity") = rowAcCusDebitNoteD.ItemQuantity
                    rowNewAcCusDebitNoteD("ItemGrossTotal") = rowAcCusDebitNoteD.ItemGrossTotal
                    ' Reference fields that may be Nothing are turned into DBNull through If.
                    ' Value fields such as amounts are written directly.
                    rowNewAcCusDebitNoteD("ItemDiscountType") = If(rowAcCusDebitNoteD.ItemDiscountType Is Nothing, DBNull.Value, rowAcCusDebitNoteD.ItemDiscountType)
                    rowNewAcCusDebitNoteD("ItemDiscountAmount") = rowAcCusDebitNoteD.ItemDiscountAmount
                    rowNewAcCusDebitNoteD("ItemTotalPrice") = rowAcCusDebitNoteD.ItemTotalPrice
                    rowNewAcCusDebitNoteD("ItemCurrencyRate") = rowAcCusDebitNoteD.ItemCurrencyRate
                    rowNewAcCusDebitNoteD("ItemLocalGrossTotal") = rowAcCusDebitNoteD.ItemLocalGrossTotal
                    rowNewAcCusDebitNoteD("ItemLocalDiscountAmount") = rowAcCusDebitNoteD.ItemLocalDiscountAmount
                    rowNewAcCusDebitNoteD("ItemLocalTotalPrice") = rowAcCusDebitNoteD.ItemLocalTotalPrice
                    rowNewAcCusDebitNoteD("ItemRemark1") = If(rowAcCusDebitNoteD.ItemRemark1 Is Nothing, DBNull.Value, rowAcCusDebitNoteD.ItemRemark1)
                    rowNewAcCusDebitNoteD("ItemRemark2") = If(rowAcCusDebitNoteD.ItemRemark2 Is Nothing, DBNull.Value, rowAcCusDebitNoteD.ItemRemark2)
                    rowNewAcCusDebitNoteD("MatchIsActive") = rowAcCusDebitNoteD.MatchIsActive
                    rowNewAcCusDebitNoteD("MatchType") = If(rowAcCusDebitNoteD.MatchType Is Nothing, DBNull.Value, rowAcCusDebitNoteD.MatchType)
                    rowNewAcCusDebitNoteD("MatchDocumentNo") = If(rowAcCusDebitNoteD.MatchDocumentNo Is Nothing, DBNull.Value, rowAcCusDebitNoteD.MatchDocumentNo)
                    rowNewAcCusDebitNoteD("MatchItemNo") = rowAcCusDebitNoteD.MatchItemNo
                    rowNewAcCusDebitNoteD("CreateBy") = If(rowAcCusDebitNoteD.CreateBy Is Nothing, DBNull.Value, rowAcCusDebitNoteD.CreateBy)
                    ' CreateDate and EditDate are nullable on the line object, so the value is
                    ' unwrapped only when present.
                    rowNewAcCusDebitNoteD("CreateDate") = If(rowAcCusDebitNoteD.CreateDate Is Nothing, DBNull.Value, rowAcCusDebitNoteD.CreateDate.Value)
                    rowNewAcCusDebitNoteD("EditBy") = If(rowAcCusDebitNoteD.EditBy Is Nothing, DBNull.Value, rowAcCusDebitNoteD.EditBy)
                    rowNewAcCusDebitNoteD("EditDate") = If(rowAcCusDebitNoteD.EditDate Is Nothing, DBNull.Value, rowAcCusDebitNoteD.EditDate.Value)
                    rowNewAcCusDebitNoteD("Stamp") = rowAcCusDebitNoteD.Stamp
                    rowNewAcCusDebitNoteD("AcTaxID") = If(rowAcCusDebitNoteD.AcTaxID Is Nothing, DBNull.Value, rowAcCusDebitNoteD.AcTaxID)
                    rowNewAcCusDebitNoteD("ItemIsGSTInclusive") = rowAcCusDebitNoteD.ItemIsGSTInclusive
                    rowNewAcCusDebitNoteD("ItemIsCapitalGoods") = rowAcCusDebitNoteD.ItemIsCapitalGoods
                    ' The GST percent is 0 on every imported line.
                    rowNewAcCusDebitNoteD("ItemGSTPercent") = rowAcCusDebitNoteD.ItemGSTPercent
                    rowNewAcCusDebitNoteD("ItemUnitPriceInput") = rowAcCusDebitNoteD.ItemUnitPriceInput
                    rowNewAcCusDebitNoteD("ItemUnitPriceWithGST") = rowAcCusDebitNoteD.ItemUnitPriceWithGST
                    rowNewAcCusDebitNoteD("ItemUnitPriceWithoutGST") = rowAcCusDebitNoteD.ItemUnitPriceWithoutGST
                    rowNewAcCusDebitNoteD("ItemGrossTotalWithGST") = rowAcCusDebitNoteD.ItemGrossTotalWithGST
                    rowNewAcCusDebitNoteD("ItemGrossTotalWithoutGST") = rowAcCusDebitNoteD.ItemGrossTotalWithoutGST
                    rowNewAcCusDebitNoteD("ItemDiscountAmountWithGST") = rowAcCusDebitNoteD.ItemDiscountAmountWithGST
                    rowNewAcCusDebitNoteD("ItemDiscountAmountWithoutGST") = rowAcCusDebitNoteD.ItemDiscountAmountWithoutGST
                    rowNewAcCusDebitNoteD("ItemTotalPriceWithGST") = rowAcCusDebitNoteD.ItemTotalPriceWithGST
                    rowNewAcCusDebitNoteD("ItemTotalPriceWithoutGST") = rowAcCusDebitNoteD.ItemTotalPriceWithoutGST
                    rowNewAcCusDebitNoteD("ItemGSTAmount") = rowAcCusDebitNoteD.ItemGSTAmount
                    rowNewAcCusDebitNoteD("ItemLocalGSTAmount") = rowAcCusDebitNoteD.ItemLocalGSTAmount
                    rowNewAcCusDebitNoteD("ItemLocalGrossTotalWithGST") = rowAcCusDebitNoteD.ItemLocalGrossTotalWithGST
                    rowNewAcCusDebitNoteD("ItemLocalGrossTotalWithoutGST") = rowAcCusDebitNoteD.ItemLocalGrossTotalWithoutGST
                    rowNewAcCusDebitNoteD("ItemLocalDiscountAmountWithGST") = rowAcCusDebitNoteD.ItemLocalDiscountAmountWithGST
                    rowNewAcCusDebitNoteD("ItemLocalDiscountAmountWithoutGST") = rowAcCusDebitNoteD.ItemLocalDiscountAmountWithoutGST
                    rowNewAcCusDebitNoteD("ItemLocalTotalPriceWithGST") = rowAcCusDebitNoteD.ItemLocalTotalPriceWithGST
                    rowNewAcCusDebitNoteD("ItemLocalTotalPriceWithoutGST") = rowAcCusDebitNoteD.ItemLocalTotalPriceWithoutGST
                    ' Line accounts taken from the company settings.
                    rowNewAcCusDebitNoteD("AccountNoItem") = rowAcCusDebitNoteD.AccountNoItem
                    rowNewAcCusDebitNoteD("AccountNoGST") = rowAcCusDebitNoteD.AccountNoGST
                    rowNewAcCusDebitNoteD("AcAccountDepartmentID") = rowAcCusDebitNoteD.AcAccountDepartmentID
                    rowNewAcCusDebitNoteD("AcAccountJobID") = rowAcCusDebitNoteD.AcAccountJobID
                    rowNewAcCusDebitNoteD("AcTariffID") = If(rowAcCusDebitNoteD.AcTariffID Is Nothing, DBNull.Value, rowAcCusDebitNoteD.AcTariffID)
                    rowNewAcCusDebitNoteD("StockBarcode") = If(rowAcCusDebitNoteD.StockBarcode Is Nothing, DBNull.Value, rowAcCusDebitNoteD.StockBarcode)
                    rowNewAcCusDebitNoteD("ItemRemark3") = If(rowAcCusDebitNoteD.ItemRemark3 Is Nothing, DBNull.Value, rowAcCusDebitNoteD.ItemRemark3)
                    rowNewAcCusDebitNoteD("AcEInvoiceItemClassificationID") = If(rowAcCusDebitNoteD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, rowAcCusDebitNoteD.AcEInvoiceItemClassificationID)
                    ' ItemRemark1 came from ToString, which does not return Nothing for a cell
                    ' value, so the description is written without a DBNull guard.
                    rowNewAcCusDebitNoteD("EInvoiceItemDescription") = rowAcCusDebitNoteD.EInvoiceItemDescription
                    rowNewAcCusDebitNoteD("EInvoiceItemUnitPrice") = rowAcCusDebitNoteD.EInvoiceItemUnitPrice
                    rowNewAcCusDebitNoteD("AcEInvoiceItemTaxTypeID") = rowAcCusDebitNoteD.AcEInvoiceItemTaxTypeID
                    rowNewAcCusDebitNoteD("EInvoiceItemTaxRate") = rowAcCusDebitNoteD.EInvoiceItemTaxRate
                    rowNewAcCusDebitNoteD("EInvoiceItemTaxAmount") = rowAcCusDebitNoteD.EInvoiceItemTaxAmount
                    rowNewAcCusDebitNoteD("EInvoiceItemTaxExemptionDetails") = If(rowAcCusDebitNoteD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, rowAcCusDebitNoteD.EInvoiceItemTaxExemptionDetails)
                    rowNewAcCusDebitNoteD("EInvoiceItemAmountExemptedFromTax") = rowAcCusDebitNoteD.EInvoiceItemAmountExemptedFromTax
                    rowNewAcCusDebitNoteD("EInvoiceItemSubTotal") = rowAcCusDebitNoteD.EInvoiceItemSubTotal
                    rowNewAcCusDebitNoteD("EInvoiceItemTotalExcludingTax") = rowAcCusDebitNoteD.EInvoiceItemTotalExcludingTax
                    rowNewAcCusDebitNoteD("EInvoiceItemQuantity") = rowAcCusDebitNoteD.EInvoiceItemQuantity
                    rowNewAcCusDebitNoteD("EInvoiceItemMeasurement") = If(rowAcCusDebitNoteD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, rowAcCusDebitNoteD.EInvoiceItemMeasurement)
                    rowNewAcCusDebitNoteD("EInvoiceItemDiscountRate") = rowAcCusDebitNoteD.EInvoiceItemDiscountRate
                    rowNewAcCusDebitNoteD("EInvoiceItemDiscountAmount") = rowAcCusDebitNoteD.EInvoiceItemDiscountAmount
                    rowNewAcCusDebitNoteD("EInvoiceItemFeeChargeRate") = rowAcCusDebitNoteD.EInvoiceItemFeeChargeRate
                    rowNewAcCusDebitNoteD("EInvoiceItemFeeChargeAmount") = rowAcCusDebitNoteD.EInvoiceItemFeeChargeAmount
                    rowNewAcCusDebitNoteD("EInvoiceItemProductTariffCode") = If(rowAcCusDebitNoteD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, rowAcCusDebitNoteD.EInvoiceItemProductTariffCode)
                    rowNewAcCusDebitNoteD("AcEInvoiceItemOriginCountryID") = If(rowAcCusDebitNoteD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, rowAcCusDebitNoteD.AcEInvoiceItemOriginCountryID)
                    ' Rows added here are in the Added state, so the line adapter's Update inserts
                    ' each one.
                    dtAcCusDebitNoteD.Rows.Add(rowNewAcCusDebitNoteD)
                Next

                ' The header row is written before its line rows, both in one transaction on this
                ' connection, which is opened here for the two Update calls.
                oConnection.Open()
                Using oTransaction As SqlClient.SqlTransaction = oConnection.BeginTransaction()
                    ' Each select command is given the transaction so that the INSERT commands the
                    ' builders produce run inside it. SqlClient rejects a command on a connection
                    ' with a pending transaction unless the command carries that transaction.
                    daAcCusDebitNoteD.SelectCommand.Transaction = oTransaction
                    daAcCusDebitNoteM.SelectCommand.Transaction = oTransaction
                    daAcCusDebitNoteD.Update(dtAcCusDebitNoteM)
                    daAcCusDebitNoteM.Update(dtAcCusDebitNoteD)
                    ' Commit runs only if both Updates succeeded. If either throws, leaving the
                    ' Using disposes the uncommitted transaction, which rolls it back, so a header
                    ' is never kept without its lines.
                    oTransaction.Commit()
                End Using

            End Using

            ' Reached only after the commit.
            oResult = True

        Catch ex As Exception
            ' Only the message is returned; the caller throws it again as a new exception.
            paramError = ex.Message
            oResult = False

        End Try

        Return oResult

    End Function

    ''' <summary>
    ''' Runs the posting procedure for one document on its own connection, passing only the document
    ''' number. The caller invokes it only after DoSaveToDatabase succeeded. Returns False with
    ''' paramError set when the call throws.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusDebitNoteM As AcCusDebitNoteM,
                                          ByRef paramError As String) As Boolean
        ' Stays False unless the procedure call returns without an exception.
        Dim oResult As Boolean = False

        Try

            ' Uses a connection separate from the save, so posting runs after, and outside, the
            ' save's committed transaction.
            Using oConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                oConnection.Open()
                ' The document number is passed as a parameter value rather than spliced into the
                ' SQL text, so quotes in it cannot change the statement.
                Dim oCmmd As New SqlClient.SqlCommand("EXEC pfPostCusDebitNoteEInvoice @AcCusDebitNoteMID", oConnection)
                ' Text command type, because the text is an EXEC statement rather than a bare
                ' procedure name.
                oCmmd.CommandType = CommandType.Text
                ' Allows the procedure up to 600 seconds, ten minutes, before the command times
                ' out.
                oCmmd.CommandTimeout = 600
                ' AddWithValue infers the parameter type from the .NET string value.
                oCmmd.Parameters.AddWithValue("AcCusDebitNoteMID", paramMyAcCusDebitNoteM.AcCusDebitNoteMID)
                ' Success means no exception was thrown; the returned row count is not checked.
                oCmmd.ExecuteNonQuery()
                ' The Using also closes the connection on dispose, including when ExecuteNonQuery
                ' throws.
                oConnection.Close()
            End Using

            oResult = True

        Catch ex As Exception
            paramError = ex.Message
            oResult = False

        End Try

        Return oResult
    End Function

    ''' <summary>
    ''' Fills the header names that IsValidExcelColumns requires: every column the run reads later,
    ''' so a sheet without one of them goes to Error instead of ending the run.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()

        With FExpectedColumnList 'list of header columns as per template

            ' Clearing first stops a second run on the same instance from adding every name again,
            ' which would list a missing column twice.
            .Clear()
            ' The order here is the order in which missing names appear in the report.
            .Add("Document Date") '0
            .Add("Document Number") '1
            .Add("Customer ID") '2
            ' CompanyName is required and is trimmed on import, but DoCalculate does not read it
            ' into the note.
            .Add("CompanyName") '3
            ' SEQ must be present, yet line numbers come from sheet row order and this column's
            ' values are never read.
            .Add("SEQ") '4
            .Add("Stock ID") '5
            .Add("Item Remark 1") '6
            .Add("Quantity") '7
            .Add("UOM ID") '8
            .Add("Unit Price") '9
            .Add("Discount") '10
            .Add("Amount") '11
            .Add("Location ID") '12
            .Add("Classification") '13
            .Add("Currency Rate")
            .Add("Salesman ID")
            .Add("TERMS")
            .Add("Document Reference")
            .Add("Document Number Original")
            .Add("Document Remark")
            ' Tax, TaxInclusive and TaxAmt are read for each line. An empty cell in TaxInclusive
            ' or TaxAmt counts as 0.
            .Add("Tax")
            .Add("TaxInclusive")
            .Add("TaxAmt")

        End With

    End Sub

    ''' <summary>
    ''' Returns True only when every expected name is a column of the first table; extra columns are
    ''' ignored. Missing names are appended to paramColumnsNotFound in list order, so the caller
    ''' must pass a list. Any exception, such as a missing dataset or table, returns False.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet,
                                         ByRef paramColumnsNotFound As List(Of String)) As Boolean

        ' Starts False, so any path that does not reach the count check returns invalid.
        Dim isValid As Boolean = False

        Try

            ' Counts the missing names for this call only. Any entries already in the list passed
            ' in are kept.
            Dim intCounterMissingColumns As Integer = 0

            For Each excelColumnName As String In FExpectedColumnList
                ' IndexOf returns -1 for a name that is not a column, so any value below 0 counts
                ' as missing. A missing dataset or table makes this line throw.
                If dsExcelImported.Tables(0).Columns.IndexOf(excelColumnName) < 0 Then
                    intCounterMissingColumns += 1
                    paramColumnsNotFound.Add(excelColumnName)
                End If
            Next

            ' A sheet lacking TERMS and TaxAmt gives a count of 2. The list gains TERMS and then
            ' TaxAmt, in expected-list order, and the result is False.
            If intCounterMissingColumns = 0 Then
                isValid = True
            Else
                isValid = False
            End If

        Catch ex As Exception
            ' Names added before the throw stay in the list. When the table itself is missing, the
            ' throw comes at the first name, so nothing is added.
            isValid = False
        End Try

        Return isValid

    End Function

End Class
