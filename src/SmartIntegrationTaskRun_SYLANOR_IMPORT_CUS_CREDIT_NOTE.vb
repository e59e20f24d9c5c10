Imports System.IO
Imports ValbeRo.EldeNix.DynaMod.Models

''' <summary>
''' This task imports customer credit notes from spreadsheet files in the import folder. Each file
''' is checked for columns, locations and customers, then any missing salesmen and terms are added.
''' Each document number not yet in the database is built, saved and posted, and the file is moved
''' to Processed or Error.
''' </summary>
Public Class SmartIntegrationTaskRun_SYLANOR_IMPORT_CUS_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase
    ''' <summary>
    ''' This connection is shared by the company setting, customer records and tax lookups. Saving
    ''' and posting open their own connections.
    ''' </summary>
    Dim myConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection()

    ''' <summary>
    ''' Filled by DoInit_ExpectedColumnList at the start of each run and read only by
    ''' IsValidExcelColumns. The fill clears the list first, so running again on the same instance
    ''' does not add each name twice. The order of the names here sets the order in which missing
    ''' columns are written to the logs.
    ''' </summary>
    Dim FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' These are set by DoCalculate for errors that should skip one document instead of ending the
    ''' run, and read and reset by DoSyncData.
    ''' </summary>
    Dim isHasError As Boolean = False
    ''' <summary>
    ''' Holds the refusal text DoCalculate picked, either the zero-rate message or the unknown-tax
    ''' message. DoSyncData writes it to the screen log and, prefixed with the document number, to
    ''' SyncErrorLog. It then empties it so the next document is not reported with stale text.
    ''' </summary>
    Dim ErrorMsg As String = ""
    ''' <summary>
    ''' DoSyncData itself sets this when a document is refused through isHasError, and resets it at
    ''' the start of every file. After a file's document loop it picks the destination: True sends
    ''' the file to Error, False to Processed. One refused document is enough to send the whole file
    ''' to Error, even when its other documents were saved and posted.
    ''' </summary>
    Dim isMoveToError As Boolean = False

    ''' <summary>
    ''' Adds nothing of its own and passes the trigger method on to the base class. The import work
    ''' of this class lives in the DoSyncData override.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()

        ' The identifier is set once, when the instance is built, so base-class code that reads
        ' AcIntegrationTaskMID sees this value from the first call on.
        AcIntegrationTaskMID = IntegrationTaskEnum.SYLANOR_IMPORT_CUS_CREDIT_NOTE
    End Sub

    ''' <summary>
    ''' Works file by file: load the sheet, trim key columns, check the columns, then check each
    ''' distinct location and customer. Only a file that passes all of these has its salesmen and
    ''' terms sent on. Then each distinct document number not yet stored is built by DoCalculate,
    ''' inserted by DoSaveToDatabase and posted by DoPostingTransaction, in that order. Finally the
    ''' file is copied to Processed or Error. Run-wide and per-file flags, together with SyncStatus,
    ''' decide whether the run ends as Success or Failed.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base step runs before anything else here, ahead of the reset of the error fields and
        ' the rebuild of the field connection.
        MyBase.DoSyncData()

        ' These fields live on the instance and DoCalculate sets them, so they are cleared at the
        ' start of each run.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        Dim mydate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim SuccessCount As Integer = 0
        Dim myLastFileName As String = String.Empty


        ' This must run before IsValidExcelColumns, which checks against the list it fills.
        DoInit_ExpectedColumnList()

        ' The field connection is replaced per run. SmartCompanySystemSetting, AcCustomer and the
        ' tax lookup in DoCalculate all use it.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        ''''''''''''''''''''''''''''''''''
        'Get New Revision from Database
        ''''''''''''''''''''''''''''''''''

        Dim myCompanySetting As SmartCompanySystemSetting = New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' The e-invoice client is created once per run. DoCalculate reads only its EInvoiceVersion
        ' from it.
        Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' Any exception reaching the outer Catch ends the whole run. This includes the ones thrown
        ' on purpose after a failed calculation, save or post. The current file is not moved, so
        ' it is read again next time. Documents from it that were already saved and posted stay in
        ' the database and are skipped next time as already existing.
        Try
            ' Once set, this stays True for the rest of the run and ends it as Failed. Which files
            ' stay in the import folder is decided per file.
            Dim IsHasMissingData As Boolean = False
            Dim myIntegrationManager As SmartIntegrationManager = New SmartIntegrationManager(myDBConnection.DBConnectionString)

            ''''''''''''''''''''''''''''''''
            '1. Import Cus Credit Note & Import Cus Credit Note D
            ''''''''''''''''''''''''''''''''
            Dim myCounter_Success As Integer = 0
            Dim myCounter_Fail As Integer = 0

            ' Set once from the file list. It is the denominator shown in every file progress
            ' label of this run and the maximum of the progress bar.
            Dim myTotalCount As Integer = 0

            ' The import folder is read once into a local, so every folder path below is derived
            ' from the same value for the whole run.
            Dim myTmpImportPath As String = ImportPath
            ' The value is passed to Directory.GetFiles as a search pattern, so wildcards in it,
            ' such as an asterisk for any name, pick up every matching file at once.
            Dim myTmpFilename As String = FileFormatFileName
            ' Both target folders are subfolders of the import folder itself. Each is created only
            ' when a file is about to be copied into it, so a run in which every file succeeds
            ' never creates the Error folder.
            Dim myTmpErrorPath As String = Path.Combine(myTmpImportPath, "Error")
            ' Processed sits beside Error inside the import folder and is likewise created only
            ' when first needed, just before the first file is copied into it.
            Dim myTmpProcessPath As String = Path.Combine(myTmpImportPath, "Processed")

            ' Only the top folder is searched, so files already moved into Error or Processed are
            ' never picked up again.
            Dim myFiles As String() = IO.Directory.GetFiles(myTmpImportPath, myTmpFilename, IO.SearchOption.TopDirectoryOnly)

            ' Files are handled in sorted path order. Since all share one folder, this is
            ' file-name order.
            Array.Sort(myFiles)

            ' With no matching files, the bar's maximum is 0 and the loop body never runs.
            ' IsHasMissingData then stays False, and the outcome depends only on whatever
            ' SyncStatus held before the loop.
            myTotalCount = myFiles.Length
            ' The bar advances once per file, whatever the outcome.
            pbarMaster.Properties.Maximum = myTotalCount
            ' The bar starts from zero on every run, even when an earlier run stopped partway
            ' through.
            pbarMaster.Position = 0

            ' Each pass handles one whole file, from loading to moving it. A file that fails a
            ' check is dealt with, and the loop goes on with the next file, unless an exception
            ' escapes to the outer Catch and stops the run at this file.
            For Each ItemFile As String In myFiles
                ' SyncStatus is about to be reset for this file, so a location or customer failure
                ' left by the previous file is copied into the run-wide flag first. Example: file
                ' 1 has an unknown location and file 2 is fine. On file 2's pass, IsHasMissingData
                ' is set here, and the run still ends Failed although file 2 ran cleanly.
                If SyncStatus = SyncStatusEnum.Failed Then IsHasMissingData = True
                ' Set only when a document in this file is skipped for conflicting dates. It keeps
                ' the original in the import folder after the copy, so the file is read again next
                ' run. Documents already saved from it are then skipped as existing.
                Dim IsFileHasMissingData As Boolean = False

                ' This is reset for every file so that a Failed status from an earlier file does
                ' not block this file's location and customer checks.
                SyncStatus = SyncStatusEnum.Success
                ' Reset per file, so a refused document in an earlier file does not send this file
                ' to Error.
                isMoveToError = False

                ' This counts files started, not files that succeeded, and gives the position in
                ' the progress label. The third of five files shows [3/5].
                myCounter_Success += 1
                SuccessCount += 1

                ' The n0 format prints whole numbers with the current culture's group separator. A
                ' run of 1200 files shows 1,200 where the culture groups with commas.
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", ItemFile, myCounter_Success.ToString("n0"), myTotalCount.ToString("n0"))
                DoAddLog(lblProgress.Text)
                ' The bar moves forward before the file is processed, so it reaches its maximum as
                ' soon as the last file starts, not when that file finishes.
                pbarMaster.Position += 1
                ' DoEvents lets the form repaint the label and bar between steps of this long
                ' loop.
                Application.DoEvents()

                '====================================================================================
                'Insert New Doc from Excel File into DB
                Dim myMessage As Text.StringBuilder = New Text.StringBuilder

                ' A new reader is created per file, so nothing loaded from one file is seen when
                ' the next is read.
                Dim ds As SmartExcelLib = New SmartExcelLib
                ' Only the first table of the resulting dataset is used anywhere below. Any
                ' further tables the reader produces are ignored.
                ds.DoImportFile(ItemFile, True)

                Dim myExcelDataset As DataSet = ds.DatasetForProcessing

                ' If the spreadsheet yields no dataset or no table, trimming is skipped.
                ' IsValidExcelColumns then fails inside its own Try and returns False with an
                ' empty list, so the file goes to Error with no column names listed.
                If Not myExcelDataset Is Nothing Then
                    If myExcelDataset.Tables.Count > 0 Then
                        ' This is the same table object reached later through
                        ' myExcelDataset.Tables(0). The trimmed values written here are therefore
                        ' what every DataView below filters and copies.
                        Dim myDataTable = myExcelDataset.Tables(0)

                        ' Only the names listed here are trimmed. A listed name the sheet lacks is
                        ' skipped without error.
                        Dim myTrimCols() As String = {
                                "Document Number",
                                "Customer ID",
                                "CompanyName",
                                "Salesman ID",
                                "TERMS",
                                "Document Reference",
                                "Document Remark",
                                "Location ID",
                                "Document Number Orig",
                                "Stock ID",
                                "Item Remark 1",
                                "UOM ID",
                                "Classification"
                            }

                        ' Trimming runs before validation and before the distinct lists are built.
                        ' Without it, "LOC1 " and "LOC1" would be looked up as two different
                        ' locations.
                        For Each row As DataRow In myDataTable.Rows
                            ' The inner loop runs once per listed name for every row, so a sheet
                            ' of 500 rows makes 6,500 checks. The Contains test lets the same list
                            ' serve sheets that lack some of these columns.
                            For Each col As String In myTrimCols
                                ' The DBNull check keeps empty cells as DBNull instead of writing
                                ' an empty string. Later Field(Of String) reads then return
                                ' Nothing for them.
                                If myDataTable.Columns.Contains(col) AndAlso Not IsDBNull(row(col)) Then
                                    ' The trimmed text replaces the cell in place, so the
                                    ' untrimmed value is not kept anywhere for later steps.
                                    row(col) = row(col).ToString().Trim()
                                End If
                            Next
                        Next
                    End If
                End If


                ' Validate format of Excel
                Dim mylist = New List(Of String)
                ' mylist collects every missing expected column, so the message names all of them
                ' at once.
                If Not IsValidExcelColumns(myExcelDataset, mylist) Then
                    ' Log the error and continue with the next file
                    myMessage.AppendLine()
                    ' vbCrLf puts the file path and the heading on separate lines. Each missing
                    ' column name then follows on its own line.
                    myMessage.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", ItemFile, vbCrLf))

                    ' The blank line separates this file's entry from whatever the run has already
                    ' written to SyncErrorLog.
                    SyncErrorLog.AppendLine()
                    ' SyncErrorLog receives the same text as the screen log. The text is built a
                    ' second time rather than copied from myMessage.
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", ItemFile, vbCrLf))
                    ' Names come out in the order of the expected list, because
                    ' IsValidExcelColumns appends them while walking that list.
                    For Each col As String In mylist
                        myMessage.AppendLine(String.Format("{0}", col))

                        SyncErrorLog.AppendLine(String.Format("{0}", col))
                    Next

                    ' The screen log gets the whole message in one call, after every missing
                    ' column name has been appended.
                    DoAddLog(myMessage.ToString())

                    ' === Move file to Error folder ===
                    If Not Directory.Exists(myTmpErrorPath) Then Directory.CreateDirectory(myTmpErrorPath)

                    ' Copy and then delete is used instead of a single move, so an existing file
                    ' of the same name in Error can be overwritten.
                    Try
                        ' The copy overwrites a file of the same name already in Error. If the
                        ' copy fails, the delete is not reached and the original stays for the
                        ' next run. If only the delete fails, the file exists in both folders.
                        ' Either failure goes to SyncErrorLog only.
                        File.Copy(ItemFile, Path.Combine(myTmpErrorPath, Path.GetFileName(ItemFile)), True)
                        ' The delete runs only after the copy has returned, so the sheet is not
                        ' removed from the import folder unless a copy exists in Error.
                        File.Delete(ItemFile)
                    Catch ex As Exception
                        ' The message names the target folder and the exception text but not the
                        ' file. The file path appears only in the format message written just
                        ' before.
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myTmpErrorPath, ex.Message))
                    End Try

                    ' The format failure is written to SyncErrorLog and ends the run as Failed.
                    IsHasMissingData = True
                    ' This skips the location and customer checks, the salesman and term calls and
                    ' every document of this file, and goes straight to the next file.
                    Continue For
                End If

                ''''''''''''''''''''''''''''
                'Validate if LocationID is exists
                ''''''''''''''''''''''''''''
                Dim myDataView4 As DataView = New DataView(myExcelDataset.Tables(0))
                Dim myColumns4() As String = {"Location ID"}
                ' Passing True to ToTable keeps one row per distinct Location ID. Ten sheet rows
                ' that use two locations cause two lookups, not ten.
                Dim myTable4 As DataTable = myDataView4.ToTable(True, myColumns4)

                Dim myLocationMissingStr As Text.StringBuilder = New Text.StringBuilder

                For Each myRow4 As DataRow In myTable4.Rows

                    ' DBNull.ToString returns an empty string, so a blank Location ID cell is
                    ' looked up as an empty ID rather than being skipped.
                    Dim ItemLocationID As String = myRow4("Location ID").ToString()

                    ' Every location is checked even after one is missing, so the log lists all
                    ' missing ones at once.
                    Dim isLocationExists As Boolean = SmartIntegrationLib.IsLocationExists(ItemLocationID, myDBConnection)

                    If Not isLocationExists Then
                        ' Each missing location is reported in three places: the screen log, the
                        ' local builder and, with the file path in front, SyncErrorLog.
                        DoAddLog(String.Format("Location ID: {0} not found.", ItemLocationID))

                        myLocationMissingStr.AppendLine(String.Format("Location ID: {0} not found.", ItemLocationID))
                        ' The file path prefix lets SyncErrorLog entries from several files of one
                        ' run be told apart.
                        SyncErrorLog.AppendLine(String.Format("{0}: Location ID: {1} not found.", ItemFile, ItemLocationID))

                        ' After a missing location, this file skips the customer check, the
                        ' salesman and term inserts and all documents. The file is left in the
                        ' import folder, because both folder moves for this path sit inside the
                        ' blocks below.
                        SyncStatus = SyncStatusEnum.Failed
                    End If
                Next


                ''''''''''''''''''''''''''''
                'Validate if Customer  is exists
                ''''''''''''''''''''''''''''
                If SyncStatus <> SyncStatusEnum.Failed Then
                    ' The customer check runs only when every location of this file was found. A
                    ' file with both an unknown location and an unknown customer therefore reports
                    ' only the location.
                    Dim myDataView5 As DataView = New DataView(myExcelDataset.Tables(0))
                    Dim myColumns5() As String = {"Customer ID"}
                    ' As with locations, passing True yields distinct Customer IDs, so each
                    ' customer is looked up once per file however many rows name it.
                    Dim myTable5 As DataTable = myDataView5.ToTable(True, myColumns5)

                    Dim myMSG5 As Text.StringBuilder = New Text.StringBuilder

                    ' Every distinct customer is checked before the status is acted on, so all
                    ' missing customers are logged together.
                    For Each myRow5 As DataRow In myTable5.Rows


                        ' A blank Customer ID cell becomes an empty string here and is looked up
                        ' as such.
                        Dim ID As String = myRow5("Customer ID").ToString()

                        ' The lookup goes through myDBConnection, like the location check, not
                        ' through the field connection that the customer record in DoCalculate is
                        ' built on.
                        Dim isExists As Boolean = SmartIntegrationLib.IsExists_AcCustomerID(ID, myDBConnection)

                        If Not isExists Then
                            DoAddLog(String.Format("Customer ID: {0} not found.", ID))

                            myMSG5.AppendLine(String.Format("Customer ID: {0} not found.", ID))
                            ' As for locations, the SyncErrorLog entry starts with the file path,
                            ' while the screen log entry does not.
                            SyncErrorLog.AppendLine(String.Format("{0}: Customer ID: {1} not found.", ItemFile, ID))

                            ' Failed set here also blocks the salesman and term calls and every
                            ' document of this file. It keeps the file in the import folder, as a
                            ' missing location does.
                            SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next

                    ''''''''''''''''''''''''''''
                    'Make sure AcSalesman & AcTerm is exists
                    ''''''''''''''''''''''''''''
                    If SyncStatus <> SyncStatusEnum.Failed Then

                        ' Salesman ID and TERMS are in the expected column list, so a sheet
                        ' lacking either has already gone to Error.
                        ' Field(Of String) turns empty cells into Nothing, and Distinct keeps a
                        ' single Nothing.
                        SmartIntegrationLib.DoAddSalesmans(myExcelDataset.Tables(0).Rows.Cast(Of DataRow)().Select(Function(row) row.Field(Of String)("Salesman ID")).Distinct().ToList(), myDBConnection)

                        ' DataTable column lookup ignores case when no two columns differ only by
                        ' case. So "TERMS" here and "Terms" in the header column list reach the
                        ' same column.
                        SmartIntegrationLib.DoAddTerms(myExcelDataset.Tables(0).Rows.Cast(Of DataRow)().Select(Function(row) row.Field(Of String)("TERMS")).Distinct().ToList(), myDBConnection)

                        ''''''''''''''''''
                        'MASTER
                        ''''''''''''''''''

                        Dim myDocNoList As List(Of String) =
                            myExcelDataset.Tables(0).Rows.Cast(Of DataRow)().
                                Select(Function(row) row.Field(Of String)("Document Number")).
                                Distinct().ToList()

                        ' index6 counts documents within this file only and restarts at zero for
                        ' each file.
                        Dim index6 As Integer = 0
                        ' count6 is the number of distinct document numbers, not the number of
                        ' sheet rows. A file of 12 rows holding four documents shows [1/4] up to
                        ' [4/4].
                        Dim count6 As Integer = myDocNoList.Count

                        ' Each distinct number is handled on its own. An existing number is
                        ' skipped. A conflicting or refused document is skipped with its flag set.
                        ' A failing save or post ends the run.
                        For Each DocNo As String In myDocNoList
                            index6 += 1

                            ' The label is overwritten per document, so after a run-ending
                            ' exception it still names the document that was being processed.
                            lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", DocNo, index6.ToString("n0"), count6.ToString("n0"))
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            ''''''''''''''''
                            'Check If Exists first before insert thw new records
                            'If not exists, then insert new one
                            Dim isExists = SmartIntegrationLib.IsExists_AcCusCreditNoteMID(DocNo, myDBConnection)

                            ' Existing documents are never updated. DoSaveToDatabase only inserts,
                            ' so changed data in a re-sent file is ignored for numbers already in
                            ' the database.
                            If Not isExists Then


                                ' This line is logged only for numbers not found in the database.
                                ' Existing numbers get the skip message instead.
                                DoAddLog(String.Format("Creating New Document: {0}", DocNo))
                                Application.DoEvents()

                                ' A new DataView over the whole table is made for each document,
                                ' so the filter set on it does not carry over to the views used
                                ' for other documents.
                                Dim myDataView7 As DataView = New DataView(myExcelDataset.Tables(0))
                                ' This filter is reused for the line rows, so header and lines
                                ' always come from the same set of sheet rows.
                                Dim mycmd7 As SymeTra = New SymeTra("[Document Number] = @DocumentNumber#s")
                                ' DocNo is handed to SetParameter rather than joined into the
                                ' filter text by hand. The script generated next carries this
                                ' document's number as the DocumentNumber value.
                                mycmd7.SetParameter("DocumentNumber", DocNo, True)
                                ' The resulting filter restricts the view to the rows whose
                                ' Document Number equals DocNo. The header columns below are
                                ' copied only from those rows.
                                myDataView7.RowFilter = mycmd7.GenerateScript(False)

                                ' Every name here is checked by IsValidExcelColumns, so a sheet
                                ' without one has already gone to Error.
                                Dim myColumns7() As String = {
                                    "Document Date", "Document Number", "Customer ID", "CompanyName",
                                    "Salesman ID", "Terms", "Document Reference", "Document Remark", "Location ID", "Document Number Orig", "Currency Rate"}

                                ' Passing False keeps one row per sheet row, so a three-line
                                ' document gives three header rows here until the duplicate check
                                ' below.
                                Dim myCusCreditNoteM As DataTable = myDataView7.ToTable(False, myColumns7)


                                'Check For Duplicate
                                myCusCreditNoteM = myCusCreditNoteM.AsEnumerable().
                                    GroupBy(Function(row) New With {Key .DocumentDate = row("Document Date"), Key .DocumentNumber = row("Document Number")}).
                                    Select(Function(grp) grp.First()).CopyToDataTable()

                                ' Grouping on date and number leaves one row per distinct Document
                                ' Date. Three lines of one document with the same date collapse to
                                ' one row and go on. Two lines with two different dates leave two
                                ' rows, and the document is skipped. Other header fields are not
                                ' compared, so if they differ between lines the first line's
                                ' values are used.
                                If myCusCreditNoteM.Rows.Count > 1 Then
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    ' The skip is written only to the screen log. Nothing about it
                                    ' goes to SyncErrorLog, although the flags set next still make
                                    ' the run end as Failed.
                                    DoAddLog(String.Format("Record skipped due to Duplicate Document Number within the Excel: {0}", DocNo))
                                    DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                    Application.DoEvents()
                                    ' IsFileHasMissingData keeps this file in the import folder;
                                    ' IsHasMissingData ends the run as Failed.
                                    IsHasMissingData = True
                                    IsFileHasMissingData = True

                                    ' This continues the document-number loop, so only this
                                    ' document is skipped and the others in the file are still
                                    ' processed.
                                    Continue For
                                End If

                                ' After the duplicate check this table holds exactly one row, so
                                ' this loop runs once per document, and Exit For below affects
                                ' only this document.
                                For Each row As DataRow In myCusCreditNoteM.Rows
                                    ' These values feed only the log lines below. DoCalculate
                                    ' reads the same header row again on its own, so changing
                                    ' these locals alters nothing that is saved.
                                    Dim DocDate = row("Document Date").ToString()
                                    Dim CusID = row("Customer ID").ToString()
                                    Dim SalesmanID = row("Salesman ID").ToString()
                                    Dim TermsID = row("Terms").ToString()
                                    Dim DocRef = row("Document Reference").ToString()
                                    Dim DocRmk = row("Document Remark").ToString()
                                    Dim DocNoOrig = row("Document Number Orig").ToString()

                                    ' Every value is logged as the cell's raw text, so a date
                                    ' appears exactly as the sheet delivered it, before
                                    ' DoCalculate parses it.
                                    DoAddLog(String.Format("Document Date: {0}", DocDate))
                                    DoAddLog(String.Format("Customer ID : {0}", CusID))
                                    DoAddLog(String.Format("Salesman ID : {0}", SalesmanID))
                                    DoAddLog(String.Format("AcTerm ID : {0}", TermsID))
                                    DoAddLog(String.Format("Document Reference : {0}", DocRef))
                                    DoAddLog(String.Format("Document Remark : {0}", DocRmk))
                                    DoAddLog(String.Format("Document Number Original : {0}", DocNoOrig))
                                    Application.DoEvents()


                                    '''''''''''''''''''''''''
                                    'Calculate Er
                                    '''''''''''''''''''''''''
                                    Dim mydataviewStock As DataView = New DataView(myExcelDataset.Tables(0))
                                    ' Lines are taken with the same filter as the header, so a
                                    ' document's lines are exactly its sheet rows, wherever they
                                    ' sit in the sheet.
                                    mydataviewStock.RowFilter = mycmd7.GenerateScript(False)

                                    ' These are the line columns DoCalculate reads. Each of them
                                    ' is in the expected column list, so none can be missing by
                                    ' the time this runs.
                                    Dim mycolumnsStock() As String = {
                                    "Stock ID", "Item Remark 1", "Quantity",
                                     "UOM ID", "Unit Price", "Discount", "Tax", "TaxInclusive", "TaxAmt", "Amount", "Classification"}

                                    Dim mytblStock As DataTable = mydataviewStock.ToTable(False, mycolumnsStock)
                                    ' counterI numbers lines from 1 in the same order DoCalculate
                                    ' uses for ItemNo, so the Item No shown in the log matches the
                                    ' stored line.
                                    Dim counterI As Integer = 0
                                    ' This loop only logs. A non-numeric value in any of these
                                    ' cells makes Convert.ToDecimal or Convert.ToInt32 throw
                                    ' before DoCalculate runs, which ends the run. Blank and
                                    ' DBNull cells both give 0, because the check uses ToString.
                                    For Each rowsx As DataRow In mytblStock.Rows
                                        counterI += 1


                                        Dim StockID = rowsx("Stock ID").ToString()

                                        Dim UOMID = rowsx("UOM ID").ToString()
                                        Dim Desc = rowsx("Item Remark 1").ToString()
                                        Dim ItemUnitPrice As Decimal = 0
                                        Dim ItemQty As Decimal = 0
                                        Dim ItemDisc As Decimal = 0
                                        ' Tax is kept as text here and only printed. Whether the
                                        ' code exists is checked later, in DoCalculate.
                                        Dim ItemTax = rowsx("Tax").ToString()
                                        Dim ItemTaxAmt As Decimal = 0
                                        Dim ItemAmt As Decimal = 0

                                        ' Classification is logged as given. DoCalculate later
                                        ' stores it as the line's e-invoice classification ID
                                        ' without any lookup.
                                        Dim ItemClassification = rowsx("Classification").ToString()

                                        Dim ItemTaxInclusive As Integer = 0

                                        If Not String.IsNullOrEmpty(rowsx("TaxInclusive").ToString()) Then
                                            ItemTaxInclusive = Convert.ToInt32(rowsx("TaxInclusive"))
                                        End If

                                        If Not String.IsNullOrEmpty(rowsx("TaxAmt").ToString()) Then
                                            ItemTaxAmt = Convert.ToDecimal(rowsx("TaxAmt"))
                                        End If

                                        If Not String.IsNullOrEmpty(rowsx("Quantity").ToString()) Then
                                            ItemQty = Convert.ToDecimal(rowsx("Quantity"))
                                        End If

                                        If Not String.IsNullOrEmpty(rowsx("Unit Price").ToString()) Then
                                            ItemUnitPrice = Convert.ToDecimal(rowsx("Unit Price"))
                                        End If

                                        If Not String.IsNullOrEmpty(rowsx("Discount").ToString()) Then
                                            ItemDisc = Convert.ToDecimal(rowsx("Discount"))
                                        End If

                                        ' Amount is parsed and logged here, but the stored line
                                        ' totals are computed from price, quantity and discount,
                                        ' not taken from this cell.
                                        If Not String.IsNullOrEmpty(rowsx("Amount").ToString()) Then
                                            ItemAmt = Convert.ToDecimal(rowsx("Amount"))
                                        End If

                                        ' Each line is logged with an indent so its fields stand
                                        ' apart from the header fields logged above.
                                        DoAddLog(String.Format("   Item No: {0}", counterI.ToString()))
                                        DoAddLog(String.Format("   Stock ID: {0}", StockID))
                                        DoAddLog(String.Format("   UOM ID: {0}", UOMID))
                                        DoAddLog(String.Format("   Item Remark 1 : {0}", Desc))
                                        ' N0 rounds in the log only. A quantity of 1.5 logs as "2"
                                        ' but is stored as 1.5.
                                        DoAddLog(String.Format("   Quantity : {0}", ItemQty.ToString("N0")))
                                        ' N2 rounds to two decimals in the log only. A price of
                                        ' 3.456 logs as 3.46 but reaches DoCalculate unrounded.
                                        DoAddLog(String.Format("   Unit Price : {0}", ItemUnitPrice.ToString("N2")))
                                        DoAddLog(String.Format("   Discount : {0}", ItemDisc.ToString("N2")))
                                        DoAddLog(String.Format("   Tax : {0}", ItemTax))
                                        DoAddLog(String.Format("   TaxAmt : {0}", ItemTaxAmt.ToString("N2")))
                                        DoAddLog(String.Format("   Amount : {0}", ItemAmt.ToString("N2")))
                                        DoAddLog(String.Format("   Classification : {0}", ItemClassification))

                                        ' One DoEvents per line keeps the form responsive while
                                        ' long documents are logged.
                                        Application.DoEvents()
                                    Next


                                    'Init Class
                                    Dim myAcCusCreditNoteM As New ValbeRo.EldeNix.DynaMod.Models.AcCusCreditNoteM
                                    ' Fresh objects are created per document, so nothing from an
                                    ' earlier or refused document can be carried into this one.
                                    Dim myAcCusCreditNoteD As New List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusCreditNoteD)
                                    Dim isOkay As Boolean = False
                                    ' Filled only when DoCalculate catches an exception. It stays
                                    ' empty when the function fails through the shared error
                                    ' fields instead.
                                    Dim myErrorMsg1 As String = String.Empty

                                    '''''''''''''''''''''''''''''
                                    'Calculate DataTable
                                    '''''''''''''''''''''''''''''
                                    isOkay = DoCalculate(myCusCreditNoteM, mytblStock, myAcCusCreditNoteM, myAcCusCreditNoteD, myCompanySetting, myEInvoiceApiClient, myErrorMsg1)

                                    ' DoCalculate reports a zero currency rate or an unknown tax
                                    ' code through isHasError and ErrorMsg, not through its error
                                    ' text. This flag must be checked before isOkay. Otherwise the
                                    ' same False return would throw an exception with an empty
                                    ' message and end the whole run, instead of skipping only this
                                    ' document.
                                    If isHasError Then
                                        DoAddLog("----------------------------------------------------------------------------------------------------")
                                        DoAddLog(ErrorMsg)
                                        ' This SyncErrorLog entry is prefixed with the document
                                        ' number, while the location and customer entries are
                                        ' prefixed with the file path.
                                        SyncErrorLog.AppendLine(String.Format("{0}: {1}", DocNo, ErrorMsg))
                                        ' This is what makes a refused document end the run as
                                        ' Failed, even though the run itself goes on with the next
                                        ' document.
                                        IsHasMissingData = True
                                        DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                        ' Clearing the shared fields here matters. If isHasError
                                        ' stayed True, every later document of the run would be
                                        ' treated as refused, even one that DoCalculate built
                                        ' without trouble.
                                        isHasError = False
                                        ErrorMsg = ""
                                        ' Once set, this stays True for the rest of the file, so a
                                        ' single refused document sends the whole file to Error.
                                        isMoveToError = True

                                        ' This leaves the single-row loop, so the document is
                                        ' neither saved nor posted. Processing goes on with the
                                        ' next document number, and the file then goes to the
                                        ' Error folder instead of Processed.
                                        Exit For
                                    End If


                                    ' Other calculation failures carry their message in
                                    ' myErrorMsg1, and throwing it ends the run through the outer
                                    ' Catch.
                                    If Not isOkay Then
                                        ' The new exception carries only DoCalculate's message.
                                        ' The outer Catch writes that message to SyncErrorLog
                                        ' without the document number.
                                        Dim myError1 As New Exception(myErrorMsg1)
                                        Throw myError1
                                    End If

                                    '''''''''''''''''''''''''''''
                                    'SAVE
                                    '''''''''''''''''''''''''''''
                                    lblProgress.Text = String.Format("Saving document: {0}...", DocNo)
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    ' Filled by DoSaveToDatabase only on failure. It stays empty
                                    ' when the save succeeds.
                                    Dim myErrorMsg2 As String = String.Empty


                                    ' The save failing throws, which ends the run through the
                                    ' outer Catch. Nothing from this document is posted.
                                    If Not DoSaveToDatabase(myAcCusCreditNoteM, myAcCusCreditNoteD, myErrorMsg2, myCusCreditNoteM) Then

                                        ' Throwing here leaves the file in the import folder, so
                                        ' it is read again next run. This number is then looked up
                                        ' again, and since the insert was not committed it is
                                        ' still absent.
                                        Dim myError2 As New Exception(myErrorMsg2)
                                        Throw myError2
                                    End If


                                    '''''''''''''''''''''''''''''
                                    'POSTING
                                    '''''''''''''''''''''''''''''
                                    lblProgress.Text = String.Format("Posting document: {0}...", DocNo)
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    ' Like the save's message, this is filled only when posting
                                    ' fails.
                                    Dim myErrorMsg3 As String = String.Empty

                                    ' Posting runs only after a successful save. If it fails, the
                                    ' saved document stays unposted and the run ends. A later run
                                    ' finds the number already present and skips it, so posting is
                                    ' not retried from here.
                                    If Not DoPostingTransaction(myAcCusCreditNoteM, myErrorMsg3) Then
                                        ' The thrown message comes straight from the posting
                                        ' call's exception text.
                                        Dim myError3 As New Exception(myErrorMsg3)
                                        Throw myError3
                                    End If


                                Next

                            Else
                                ' An existing document sets no flag, so by itself it does not make
                                ' the run fail.
                                DoAddLog(String.Format("Record skipped due to Document already exists: {0}", DocNo))
                                Application.DoEvents()
                            End If

                        Next

                        ' The Processed step also runs when every document was skipped as already
                        ' existing. A file with a document left out by a calculation error goes to
                        ' the Error folder instead.
                        Dim myTmpTargetPath As String = If(isMoveToError, myTmpErrorPath, myTmpProcessPath)
                        ' The Error folder may already exist from a format failure earlier in this
                        ' run, so it is created only when missing.
                        If Not Directory.Exists(myTmpTargetPath) Then
                            IO.Directory.CreateDirectory(myTmpTargetPath)
                        End If

                        ' Any exception from the copy or the delete is caught here, so trouble
                        ' moving the file neither ends the run nor changes its status.
                        Try
                            ' The copy overwrites any earlier file of the same name in Processed.
                            ' The original is deleted only when no document in this file was
                            ' skipped for conflicting dates.
                            System.IO.File.Copy(ItemFile, IO.Path.Combine(myTmpTargetPath, IO.Path.GetFileName(ItemFile)), True)

                            If Not IsFileHasMissingData Then
                                System.IO.File.Delete(ItemFile)
                            End If

                        Catch ex As Exception
                            ' A failed move here goes only to the on-screen log, not to
                            ' SyncErrorLog.
                            DoAddLog(ex.Message)
                            Application.DoEvents()
                        End Try
                    End If
                End If

            Next

            ' The run fails when a file had an invalid format, conflicting dates or a document
            ' left out by a calculation error, or failed its location or customer check.
            If Not IsHasMissingData AndAlso SyncStatus <> SyncStatusEnum.Failed Then
                ' Reaching here needs both tests to pass. IsHasMissingData covers earlier files
                ' and skipped or refused documents. The SyncStatus test catches a location or
                ' customer failure in the last file, which no later loop pass copies into
                ' IsHasMissingData.
                lblProgress.Text = "Process completed."
                Application.DoEvents()

                ' Setting Success here overwrites whatever status value the loop left behind, so a
                ' clean run ends as Success.
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If
        Catch ex As Exception

            lblProgress.Text = "Process completed with errors."
            ' Reaching this Catch means the loop stopped at the current file. Files after it in
            ' sorted order are not looked at in this run.
            SyncStatus = SyncStatusEnum.Failed

            ' Only the message is kept, without the file name or document number. The last
            ' Processing document line on the screen log shows which document was in progress.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' This builds the header and its lines from the sheet rows. It returns True on success, and
    ''' False with paramError set when an exception is caught. It also returns False with paramError
    ''' untouched when it sets isHasError for a zero currency rate or an unknown tax code. The ByRef
    ''' outputs are assigned only after a header row is complete, so an early exit leaves the
    ''' caller's empty objects.
    ''' </summary>
    Private Function DoCalculate(paramCusCreditNoteM As DataTable, paramCusCreditNoteD As DataTable, ByRef paramAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramAcCusCreditNoteD As List(Of AcCusCreditNoteD), paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' myResult stays False unless the whole loop completes, so both the Catch and an early
        ' Exit Function return False.
        Dim myResult As Boolean = False


        ' Any exception from here on is caught below and turned into a False return with its
        ' message. This includes exceptions from building the customer record, the database
        ' lookups and the value conversions.
        Try

            ' This user name goes into the create and edit fields of the header and every line.
            Dim myCurrentUserName As String = "SMART"
            ' One timestamp is shared by the header and all of its lines.
            Dim myCurrentDate As DateTime = Now

            ' Each pass builds a complete header and its lines from scratch. The lines for every
            ' pass come from the same paramCusCreditNoteD table.
            For Each mRow1 As DataRow In paramCusCreditNoteM.Rows

                ' The company comes from the instance, not from the sheet, so every header and
                ' line of the run carries the same company ID.
                Dim myAcCompanyID As String = Me.AcCompanyID

                '================================================================================================
                'Master Part

                Dim myDocNo = mRow1("Document Number").ToString()

                ' Document Date must read exactly as four-digit year, two-digit month and
                ' two-digit day joined by hyphens. A single-digit month or a time part makes
                ' ParseExact throw, which makes the function return False and ends the run.
                Dim myDocDate = DateTime.ParseExact(mRow1("Document Date").ToString(), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)

                '================================================================================================
                'Location
                Dim myAcLocationID As String = mRow1("Location ID").ToString()
                '================================================================================================
                'Customer
                Dim myCustID = mRow1("Customer ID").ToString()

                '================================================================================================
                'Salesman
                Dim mySalesmanID = mRow1("Salesman ID").ToString()

                '================================================================================================
                'AcTerm
                Dim myTermID = mRow1("TERMS").ToString()

                '================================================================================================
                'DocRef
                Dim myDocRef = mRow1("Document Reference").ToString()

                '================================================================================================
                'DocRmk
                Dim myDocRmk = mRow1("Document Remark").ToString()

                '================================================================================================
                'DocNoOrig
                Dim myDocNoOrig = mRow1("Document Number Orig").ToString()

                '================================================================================================
                'ItemExch
                Dim myCurrencyRate As Decimal = CType(mRow1("Currency Rate").ToString(), Decimal)

                ' A zero rate would zero every local amount. It is refused through the shared
                ' error fields, so the caller skips just this document.
                If myCurrencyRate = 0 Then
                    ' Only a rate that converts to exactly 0 reaches this refusal. A blank or
                    ' non-numeric Currency Rate cell has already made the CType conversion throw,
                    ' so the function returns False with that message and the run ends. A negative
                    ' rate passes and is used as given.
                    isHasError = True
                    ErrorMsg = "Currency Rate cannot be 0. Import failed."

                    Exit Function
                End If

                '================================================================================================
                'E-Invoice Standard Setup
                'E-Invoice: Related Document ID, If no match invoice found, use NA.
                Dim myEInvoiceBuyerInfo As DataTable = Nothing
                ' This stays False unless an original customer invoice was found and its buyer
                ' lookup returned at least one row. Only then are the buyer fields copied from
                ' that invoice.
                Dim isExistsEInvoiceBuyerInfo As Boolean = False

                ' When no customer invoice has the given original number, "NA" is used in its
                ' place. DocumentRemark then stores "NA", the UUID lookup runs with "NA", and the
                ' match fields stay empty. A real invoice numbered NA takes the same no-match
                ' path.
                If Not SmartIntegrationLib.IsExists_AcCusInvoiceMID(myDocNoOrig, myDBConnection) Then
                    ' From here on the variable holds NA. Every later use of the original number,
                    ' including the stored remark, the UUID lookup and the match fields, sees NA
                    ' rather than the sheet value.
                    myDocNoOrig = "NA"
                Else
                    ' The lookup is keyed by the original invoice number, so the credit note's
                    ' buyer block can be copied from that invoice instead of rebuilt from the
                    ' customer record.
                    myEInvoiceBuyerInfo = SmartIntegrationLib.GetAcCusInvoiceM_EInvoiceBuyerInfo(myDocNoOrig, myDBConnection)

                    ' A Nothing result leaves the flag False, and the buyer fields then come from
                    ' the customer record.
                    If Not myEInvoiceBuyerInfo Is Nothing Then
                        'Will be using Existing E-Invoice Buyer Info
                        isExistsEInvoiceBuyerInfo = IIf(myEInvoiceBuyerInfo.Rows.Count() > 0, True, False)
                    End If
                End If


                'Init myAcCusCreditNoteM
                Dim myAcCusCreditNoteM As New ValbeRo.EldeNix.DynaMod.Models.AcCusCreditNoteM
                Dim myAcCusCreditNoteD As New List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusCreditNoteD)

                ' These are aliases only. The same setting object and client are shared by every
                ' document of the run.
                Dim myAcCompanySetting = paramCompanySetting
                Dim myEInvoiceApiClient = paramEInvoiceApiClient

                ' The customer supplies the currency, ship-to details and, when no original
                ' invoice matched, the e-invoice buyer details.
                Dim myAcCustomer As New AcCustomer(myCustID, myConnection)

                ' The header key is the sheet's Document Number. It is the same value the
                ' existence check used, so the two stay in step.
                myAcCusCreditNoteM.AcCusCreditNoteMID = myDocNo
                ' Customer, location, date, term and salesman are stored as read from the sheet. A
                ' blank term or salesman is replaced only at save time.
                myAcCusCreditNoteM.AcCustomerID = myCustID
                myAcCusCreditNoteM.AcLocationID = myAcLocationID
                myAcCusCreditNoteM.DocumentDate = myDocDate
                myAcCusCreditNoteM.AcTermID = myTermID
                myAcCusCreditNoteM.AcSalesmanID = mySalesmanID

                ' These totals are zeroed now and recomputed from the lines once they are built.
                myAcCusCreditNoteM.DocumentItemGrossTotal = 0
                myAcCusCreditNoteM.DocumentItemDiscountTotal = 0
                myAcCusCreditNoteM.DocumentItemTotalPrice = 0
                myAcCusCreditNoteM.DocumentDiscountType = String.Empty
                myAcCusCreditNoteM.DocumentDiscountAmount = 0
                myAcCusCreditNoteM.DocumentNetAmount = 0
                myAcCusCreditNoteM.DocumentCentBalance = 0
                myAcCusCreditNoteM.DocumentFinalAmount = 0

                ' The currency comes from the customer record, not from the sheet. The sheet
                ' supplies only the rate, which is applied to that currency.
                myAcCusCreditNoteM.AcCurrencyID = myAcCustomer.AcCurrencyID
                myAcCusCreditNoteM.CurrencyRate = myCurrencyRate
                myAcCusCreditNoteM.DocumentLocalItemTotalPrice = 0
                myAcCusCreditNoteM.DocumentLocalDiscountAmount = 0
                myAcCusCreditNoteM.DocumentLocalNetAmount = 0
                myAcCusCreditNoteM.DocumentLocalCentBalance = 0
                myAcCusCreditNoteM.DocumentLocalFinalAmount = 0

                ' The sheet's Document Reference column becomes RefDocumentNo.
                myAcCusCreditNoteM.RefDocumentNo = myDocRef
                ' DocumentRemark receives the original invoice number, or NA, not the sheet's
                ' Document Remark column.
                myAcCusCreditNoteM.DocumentRemark = myDocNoOrig
                ' The four extra remarks, the note, your-reference, the ship-to remark and
                ' ship-via start empty. No sheet column feeds them.
                myAcCusCreditNoteM.ExtraRemark1 = String.Empty
                myAcCusCreditNoteM.ExtraRemark2 = String.Empty
                myAcCusCreditNoteM.ExtraRemark3 = String.Empty
                myAcCusCreditNoteM.ExtraRemark4 = String.Empty
                myAcCusCreditNoteM.DocumentNote = String.Empty
                ' Every imported note is stored as not cancelled.
                myAcCusCreditNoteM.IsCancel = "N"
                myAcCusCreditNoteM.DocumentYourReference = String.Empty
                myAcCusCreditNoteM.ShipToRemark = String.Empty
                myAcCusCreditNoteM.ShipToShipVia = String.Empty
                ' The ship-to block is copied field by field from the customer record as it reads
                ' at import time.
                myAcCusCreditNoteM.ShipToAddress1 = myAcCustomer.ShipToAddress1
                myAcCusCreditNoteM.ShipToAddress2 = myAcCustomer.ShipToAddress2
                myAcCusCreditNoteM.ShipToAddress3 = myAcCustomer.ShipToAddress3
                myAcCusCreditNoteM.ShipToAddress4 = myAcCustomer.ShipToAddress4
                myAcCusCreditNoteM.ShipToPhone1 = myAcCustomer.ShipToPhone1
                myAcCusCreditNoteM.ShipToPhone2 = myAcCustomer.ShipToPhone2
                myAcCusCreditNoteM.ShipToFax = myAcCustomer.ShipToFax
                myAcCusCreditNoteM.ShipToContact1 = myAcCustomer.ShipToContact1
                myAcCusCreditNoteM.ShipToContact2 = myAcCustomer.ShipToContact2
                myAcCusCreditNoteM.ShipToAttention = myAcCustomer.ShipToAttention

                ' Create and edit fields get the same user and the same timestamp, so a freshly
                ' imported note shows no edit after creation.
                myAcCusCreditNoteM.CreateBy = myCurrentUserName
                myAcCusCreditNoteM.CreateDate = myCurrentDate
                myAcCusCreditNoteM.EditBy = myCurrentUserName
                myAcCusCreditNoteM.EditDate = myCurrentDate
                ' Stamp starts at 0 for the header, as it does for every line below.
                myAcCusCreditNoteM.Stamp = 0
                myAcCusCreditNoteM.AcCountryID = String.Empty
                ' The company ID is the one read from the instance at the top of the loop.
                myAcCusCreditNoteM.AcCompanyID = myAcCompanyID
                myAcCusCreditNoteM.IsEnableGST = "N"

                ' All GST totals start at 0. They are replaced by line sums once the lines are
                ' built.
                myAcCusCreditNoteM.DocumentItemGrossTotalWithGST = 0
                myAcCusCreditNoteM.DocumentItemGrossTotalWithoutGST = 0
                myAcCusCreditNoteM.DocumentItemDiscountAmountWithGST = 0
                myAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST = 0
                myAcCusCreditNoteM.DocumentItemTotalPriceWithGST = 0
                myAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST = 0
                myAcCusCreditNoteM.DocumentItemGSTAmount = 0
                myAcCusCreditNoteM.DocumentItemLocalGSTAmount = 0

                myAcCusCreditNoteM.DocumentLocalItemGrossTotal = 0
                myAcCusCreditNoteM.DocumentLocalItemGrossTotalWithGST = 0
                myAcCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST = 0
                myAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST = 0
                myAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST = 0

                '================================================================================================
                'Accounting
                myAcCusCreditNoteM.AccountNoTrade = myAcCompanySetting.AccountNoTradeDebtorControl
                ' Department and job come from the company setting. The same two values are copied
                ' to every line as well, so header and lines share one department and job.
                myAcCusCreditNoteM.AcAccountDepartmentID = myAcCompanySetting.AcAccountDepartmentID
                myAcCusCreditNoteM.AcAccountJobID = myAcCompanySetting.AcAccountJobID

                ' The discount and tax accounts also come from the company setting and are the
                ' same for every document of the run.
                myAcCusCreditNoteM.AccountNoDiscount = myAcCompanySetting.AccountNoSalesDiscount
                myAcCusCreditNoteM.AccountNoTax = myAcCompanySetting.AccountNoSalesTax
                ' With cent rounding off, the cent balance stays 0 and the final amount later
                ' equals the net amount.
                myAcCusCreditNoteM.IsRoundCent = "N"

                myAcCusCreditNoteM.ExportDeclarationNumber = String.Empty
                '================================================================================================
                'Tax
                myAcCusCreditNoteM.IsEnableSVT = "N"
                ' The SVT and SLT flags are N and the exemption certificate number is empty on
                ' every imported note.
                myAcCusCreditNoteM.IsEnableSLT = "N"
                myAcCusCreditNoteM.SSTExemptionCertNumber = String.Empty

                myAcCusCreditNoteM.AcShippingMethodID = String.Empty


                ' The e-invoice flag is decided by the document date, not by the import date.
                If myAcCompanySetting.IsEInvoiceMYSEffective(myDocDate) Then
                    myAcCusCreditNoteM.IsEnableEInvoiceMYS = "Y"
                Else
                    myAcCusCreditNoteM.IsEnableEInvoiceMYS = "N"
                End If

                ' The flow state is set to "Ready to Submit" whichever way the e-invoice flag was
                ' set.
                myAcCusCreditNoteM.AcEInvoiceDocumentFlowID = "Ready to Submit"
                ' The two e-invoice status fields start empty. Of this group only the flow ID is
                ' filled at import.
                myAcCusCreditNoteM.AcEInvoiceDocumentStatusID = String.Empty
                myAcCusCreditNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty
                ' Unset dates are left as Nothing here. DoSaveToDatabase writes each of them as
                ' DBNull.
                myAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                myAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom = Nothing
                myAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo = Nothing
                myAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate = Nothing
                myAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo = Nothing
                myAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom = Nothing
                myAcCusCreditNoteM.EInvoiceEligibleCancelDateTo = Nothing
                ' Each imported note is marked as not consolidated, with no consolidated document
                ' number.
                myAcCusCreditNoteM.IsConsolidatedEInvoice = "N"
                myAcCusCreditNoteM.EInvoiceDocumentNumber_Consolidated = Nothing

                '================================================================================================
                'E-Invoice: Company Related Info (Come from Company Setting)
                myAcCusCreditNoteM.EInvoiceRegName_Supplier = myAcCompanySetting.EInvoiceRegName
                ' Every supplier field is copied from the company setting, so all notes of one run
                ' carry the same supplier block.
                myAcCusCreditNoteM.EInvoiceRegTIN_Supplier = myAcCompanySetting.EInvoiceRegTIN
                myAcCusCreditNoteM.EInvoiceRegNumber_Supplier = myAcCompanySetting.EInvoiceRegNumber
                myAcCusCreditNoteM.EInvoiceSupplierIsMalaysian = myAcCompanySetting.EInvoiceIsMalaysian
                myAcCusCreditNoteM.EInvoiceSupplierRegType = myAcCompanySetting.EInvoiceRegType
                myAcCusCreditNoteM.EInvoiceSupplierRegNumber_NRIC = myAcCompanySetting.EInvoiceRegNumber_NRIC
                myAcCusCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT = myAcCompanySetting.EInvoiceRegNumber_PASSPORT
                myAcCusCreditNoteM.EInvoiceSupplierRegNumber_BRN = myAcCompanySetting.EInvoiceRegNumber_BRN
                myAcCusCreditNoteM.EInvoiceSupplierRegNumber_ARMY = myAcCompanySetting.EInvoiceRegNumber_ARMY

                ' Blank SST and tourism tax numbers are stored as "NA" rather than left empty. The
                ' buyer SST number follows the same rule below.
                If Not String.IsNullOrEmpty(myAcCompanySetting.EInvoiceRegSSTNumber) Then
                    myAcCusCreditNoteM.EInvoiceRegSSTNumber_Supplier = myAcCompanySetting.EInvoiceRegSSTNumber
                Else
                    myAcCusCreditNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If

                If Not String.IsNullOrEmpty(myAcCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                    myAcCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = myAcCompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    myAcCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If


                myAcCusCreditNoteM.EInvoiceRegEmail_Supplier = myAcCompanySetting.EInvoiceRegEmail
                myAcCusCreditNoteM.AcEInvoiceSupplierMSICID_Supplier = myAcCompanySetting.AcEInvoiceSupplierMSICID
                myAcCusCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier = myAcCompanySetting.EInvoiceRegBusinessActivityDescription
                myAcCusCreditNoteM.EInvoiceAddressLine0_Supplier = myAcCompanySetting.EInvoiceAddressLine0
                myAcCusCreditNoteM.EInvoiceAddressLine1_Supplier = myAcCompanySetting.EInvoiceAddressLine1
                myAcCusCreditNoteM.EInvoiceAddressLine2_Supplier = myAcCompanySetting.EInvoiceAddressLine2
                myAcCusCreditNoteM.EInvoiceAddressPostalZone_Supplier = myAcCompanySetting.EInvoiceAddressPostalZone
                myAcCusCreditNoteM.EInvoiceAddressCityName_Supplier = myAcCompanySetting.EInvoiceAddressCityName
                myAcCusCreditNoteM.AcEInvoiceAddressStateID_Supplier = myAcCompanySetting.AcEInvoiceAddressStateID
                myAcCusCreditNoteM.AcEInvoiceAddressCountryID_Supplier = myAcCompanySetting.AcEInvoiceAddressCountryID
                myAcCusCreditNoteM.EInvoiceRegContactNumber_Supplier = myAcCompanySetting.EInvoiceRegContactNumber

                '================================================================================================
                'E-Invoice: Buyer Related Info (Come from Customer)
                If Not isExistsEInvoiceBuyerInfo Then
                    ' The name is copied as stored on the customer record, with no fallback when
                    ' blank, unlike the TIN and the SST number below.
                    myAcCusCreditNoteM.EInvoiceRegName_Buyer = myAcCustomer.EInvoiceRegName

                    ' A blank customer TIN is replaced by a fixed TIN with registration type NRIC
                    ' and an empty registration number.
                    If String.IsNullOrEmpty(myAcCustomer.EInvoiceRegTIN) = True Then
                        myAcCusCreditNoteM.EInvoiceRegTIN_Buyer = "EI00000000010"
                        myAcCusCreditNoteM.EInvoiceRegNumber_Buyer = ""
                        myAcCusCreditNoteM.EInvoiceBuyerRegType = "NRIC"
                    Else
                        ' With a TIN present, the registration number and type are both taken from
                        ' the customer record as they stand.
                        myAcCusCreditNoteM.EInvoiceRegTIN_Buyer = myAcCustomer.EInvoiceRegTIN
                        myAcCusCreditNoteM.EInvoiceRegNumber_Buyer = myAcCustomer.EInvoiceRegNumber
                        myAcCusCreditNoteM.EInvoiceBuyerRegType = myAcCustomer.EInvoiceRegType
                    End If

                    If Not String.IsNullOrEmpty(myAcCustomer.EInvoiceRegSSTNumber) Then
                        myAcCusCreditNoteM.EInvoiceRegSSTNumber_Buyer = myAcCustomer.EInvoiceRegSSTNumber
                    Else
                        myAcCusCreditNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                    End If

                    ' The remaining buyer fields are copied without defaults, so blanks on the
                    ' customer record stay blank on the note.
                    myAcCusCreditNoteM.EInvoiceBuyerIsMalaysian = myAcCustomer.EInvoiceIsMalaysian
                    myAcCusCreditNoteM.EInvoiceBuyerRegNumber_NRIC = myAcCustomer.EInvoiceRegNumber_NRIC
                    myAcCusCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT = myAcCustomer.EInvoiceRegNumber_PASSPORT
                    myAcCusCreditNoteM.EInvoiceBuyerRegNumber_BRN = myAcCustomer.EInvoiceRegNumber_BRN
                    myAcCusCreditNoteM.EInvoiceBuyerRegNumber_ARMY = myAcCustomer.EInvoiceRegNumber_ARMY
                    myAcCusCreditNoteM.EInvoiceRegEmail_Buyer = myAcCustomer.EInvoiceRegEmail
                    myAcCusCreditNoteM.EInvoiceAddressLine0_Buyer = myAcCustomer.EInvoiceAddressLine0
                    myAcCusCreditNoteM.EInvoiceAddressLine1_Buyer = myAcCustomer.EInvoiceAddressLine1
                    myAcCusCreditNoteM.EInvoiceAddressLine2_Buyer = myAcCustomer.EInvoiceAddressLine2
                    myAcCusCreditNoteM.EInvoiceAddressPostalZone_Buyer = myAcCustomer.EInvoiceAddressPostalZone
                    myAcCusCreditNoteM.EInvoiceAddressCityName_Buyer = myAcCustomer.EInvoiceAddressCityName
                    myAcCusCreditNoteM.AcEInvoiceAddressStateID_Buyer = myAcCustomer.AcEInvoiceAddressStateID
                    myAcCusCreditNoteM.AcEInvoiceAddressCountryID_Buyer = myAcCustomer.AcEInvoiceAddressCountryID
                    myAcCusCreditNoteM.EInvoiceRegContactNumber_Buyer = myAcCustomer.EInvoiceRegContactNumber
                Else
                    ' Only the first row is used. Apart from the four registration numbers, a
                    ' DBNull in any of these columns makes CType or CStr throw, so the calculation
                    ' returns False and the run ends.
                    Dim myEInvoiceBuyerRow0 As DataRow = myEInvoiceBuyerInfo.Rows(0)

                    ' From here the buyer block is taken from the original invoice's stored buyer
                    ' fields, so the credit note names the same buyer as that invoice.
                    myAcCusCreditNoteM.EInvoiceRegName_Buyer = CType(myEInvoiceBuyerRow0("EInvoiceRegName_Buyer"), String)
                    myAcCusCreditNoteM.EInvoiceRegTIN_Buyer = CType(myEInvoiceBuyerRow0("EInvoiceRegTIN_Buyer"), String)
                    myAcCusCreditNoteM.EInvoiceRegNumber_Buyer = CType(myEInvoiceBuyerRow0("EInvoiceRegNumber_Buyer"), String)
                    myAcCusCreditNoteM.EInvoiceBuyerIsMalaysian = CType(myEInvoiceBuyerRow0("EInvoiceBuyerIsMalaysian"), String)
                    myAcCusCreditNoteM.EInvoiceBuyerRegType = CType(myEInvoiceBuyerRow0("EInvoiceBuyerRegType"), String)
                    ' The four registration numbers are the only buyer fields here that accept
                    ' DBNull. An empty cell gives Nothing instead of an exception.
                    myAcCusCreditNoteM.EInvoiceBuyerRegNumber_NRIC = If(IsDBNull(myEInvoiceBuyerRow0("EInvoiceBuyerRegNumber_NRIC")), Nothing, myEInvoiceBuyerRow0("EInvoiceBuyerRegNumber_NRIC").ToString())
                    myAcCusCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT = If(IsDBNull(myEInvoiceBuyerRow0("EInvoiceBuyerRegNumber_PASSPORT")), Nothing, myEInvoiceBuyerRow0("EInvoiceBuyerRegNumber_PASSPORT").ToString())
                    myAcCusCreditNoteM.EInvoiceBuyerRegNumber_BRN = If(IsDBNull(myEInvoiceBuyerRow0("EInvoiceBuyerRegNumber_BRN")), Nothing, myEInvoiceBuyerRow0("EInvoiceBuyerRegNumber_BRN").ToString())
                    myAcCusCreditNoteM.EInvoiceBuyerRegNumber_ARMY = If(IsDBNull(myEInvoiceBuyerRow0("EInvoiceBuyerRegNumber_ARMY")), Nothing, myEInvoiceBuyerRow0("EInvoiceBuyerRegNumber_ARMY").ToString())

                    If Not String.IsNullOrEmpty(CStr(myEInvoiceBuyerRow0("EInvoiceRegSSTNumber_Buyer"))) Then
                        myAcCusCreditNoteM.EInvoiceRegSSTNumber_Buyer = CType(myEInvoiceBuyerRow0("EInvoiceRegSSTNumber_Buyer"), String)
                    Else
                        myAcCusCreditNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                    End If

                    myAcCusCreditNoteM.EInvoiceRegEmail_Buyer = CType(myEInvoiceBuyerRow0("EInvoiceRegEmail_Buyer"), String)
                    myAcCusCreditNoteM.EInvoiceAddressLine0_Buyer = CType(myEInvoiceBuyerRow0("EInvoiceAddressLine0_Buyer"), String)
                    myAcCusCreditNoteM.EInvoiceAddressLine1_Buyer = CType(myEInvoiceBuyerRow0("EInvoiceAddressLine1_Buyer"), String)
                    myAcCusCreditNoteM.EInvoiceAddressLine2_Buyer = CType(myEInvoiceBuyerRow0("EInvoiceAddressLine2_Buyer"), String)
                    myAcCusCreditNoteM.EInvoiceAddressPostalZone_Buyer = CType(myEInvoiceBuyerRow0("EInvoiceAddressPostalZone_Buyer"), String)
                    myAcCusCreditNoteM.EInvoiceAddressCityName_Buyer = CType(myEInvoiceBuyerRow0("EInvoiceAddressCityName_Buyer"), String)
                    myAcCusCreditNoteM.AcEInvoiceAddressStateID_Buyer = CType(myEInvoiceBuyerRow0("AcEInvoiceAddressStateID_Buyer"), String)
                    myAcCusCreditNoteM.AcEInvoiceAddressCountryID_Buyer = CType(myEInvoiceBuyerRow0("AcEInvoiceAddressCountryID_Buyer"), String)
                    myAcCusCreditNoteM.EInvoiceRegContactNumber_Buyer = CType(myEInvoiceBuyerRow0("EInvoiceRegContactNumber_Buyer"), String)
                End If

                '================================================================================================
                'E-Invoice: Document Related Info
                myAcCusCreditNoteM.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion
                ' The document type code is fixed and the same for every note this class creates.
                myAcCusCreditNoteM.AcEInvoiceDocumentTypeID = "02"
                myAcCusCreditNoteM.EInvoiceDocumentNumber = myAcCusCreditNoteM.AcCusCreditNoteMID 'End-users can customize this line as needed.
                ' When no original invoice matched, this looks up "NA".
                myAcCusCreditNoteM.EInvoiceValidationUUID_Original = SmartIntegrationLib.GetAcCusInvoiceM_EInvoiceValidationUUID(myDocNoOrig, myDBConnection)
                ' A new note has no cancel reason.
                myAcCusCreditNoteM.EInvoiceCancelReason = String.Empty
                ' EInvoiceDate carries the document date with no time part, because ParseExact
                ' with a date-only format yields midnight.
                myAcCusCreditNoteM.EInvoiceDate = myDocDate
                ' Date parts come from the document and the time of day from the clock. For
                ' example, a document date combined with a current time of 14:05:09 gives that day
                ' at 14:05:09.
                myAcCusCreditNoteM.EInvoiceDateTime = New Date(myDocDate.Year, myDocDate.Month, myDocDate.Day, Now.Hour, Now.Minute, Now.Second)

                myAcCusCreditNoteM.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency and rate repeat the header's AcCurrencyID and the sheet's
                ' rate, so the two pairs match on every imported note.
                myAcCusCreditNoteM.AcEInvoiceCurrencyID = myAcCustomer.AcCurrencyID
                myAcCusCreditNoteM.EInvoiceCurrencyRate = myCurrencyRate
                ' Billing frequency is empty and both billing period dates stay Nothing, which
                ' DoSaveToDatabase saves as DBNull.
                myAcCusCreditNoteM.AcEInvoiceBillingFrequencyID = String.Empty
                myAcCusCreditNoteM.EInvoiceBillingPeriodStartDate = Nothing
                myAcCusCreditNoteM.EInvoiceBillingPeriodEndDate = Nothing
                ' The same fixed tax type code is written on every line later, so the document and
                ' its lines agree.
                myAcCusCreditNoteM.AcEInvoiceItemTaxTypeID_Document = "06"
                myAcCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myAcCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing
                myAcCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' These totals start at 0 and are overwritten once the lines are summed. The fee
                ' charge and rounding amounts are set to 0 again at that point.
                myAcCusCreditNoteM.EInvoiceTotalExcludingTax = 0
                myAcCusCreditNoteM.EInvoiceTotalIncludingTax = 0
                myAcCusCreditNoteM.EInvoiceTotalNetAmount = 0
                myAcCusCreditNoteM.EInvoiceTotalDiscountValue = 0
                myAcCusCreditNoteM.EInvoiceTotalFeeChargeAmount = 0
                myAcCusCreditNoteM.EInvoiceTotalTaxAmount = 0
                myAcCusCreditNoteM.EInvoiceTotalPayableAmount = 0
                myAcCusCreditNoteM.EInvoiceRoundingAmount = 0
                ' Payment mode, supplier bank account and payment terms are all empty on imported
                ' notes.
                myAcCusCreditNoteM.AcEInvoicePaymentModeID = String.Empty

                myAcCusCreditNoteM.EInvoiceSupplierBankAccountNumber = String.Empty


                myAcCusCreditNoteM.EInvoicePaymentTerms = String.Empty


                ' No prepayment is recorded: the amount is 0 and its dates and references are
                ' Nothing.
                myAcCusCreditNoteM.EInvoicePrePaymentAmount = 0
                myAcCusCreditNoteM.EInvoicePrePaymentDate = Nothing
                myAcCusCreditNoteM.EInvoicePrePaymentDateTime = Nothing
                myAcCusCreditNoteM.EInvoicePrePaymentReferenceNumber = Nothing
                myAcCusCreditNoteM.EInvoiceBillReferenceNumber = Nothing
                ' Shipping recipient details are marked not applicable and billing the same as
                ' shipping, so the recipient fields below stay empty.
                myAcCusCreditNoteM.EInvoiceIsShippingRecipientApplicable = "N"
                myAcCusCreditNoteM.EInvoiceIsBillingSameAsShipping = "Y"
                myAcCusCreditNoteM.EInvoiceShippingRecipientName = String.Empty
                myAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myAcCusCreditNoteM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myAcCusCreditNoteM.EInvoiceShippingRecipientAddressCityName = String.Empty
                myAcCusCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myAcCusCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                myAcCusCreditNoteM.EInvoiceShippingRecipientTIN = String.Empty
                myAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber = String.Empty
                myAcCusCreditNoteM.EInvoiceShippingRecipientIsMalaysian = "Y"
                myAcCusCreditNoteM.EInvoiceShippingRecipientRegType = "BRN"
                myAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                myAcCusCreditNoteM.EInvoiceCustomsFormReferenceNumber = String.Empty
                myAcCusCreditNoteM.EInvoiceIncoterms = String.Empty
                myAcCusCreditNoteM.EInvoiceFreeTradeAgreement = String.Empty
                myAcCusCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myAcCusCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                myAcCusCreditNoteM.EInvoiceAdditionalDiscountAmount = 0
                myAcCusCreditNoteM.EInvoiceAdditionalFeeAmount = 0
                myAcCusCreditNoteM.EInvoiceOtherChargesIsEnabled = "N"
                myAcCusCreditNoteM.EInvoiceOtherChargesAmount = 0
                myAcCusCreditNoteM.EInvoiceOtherChargesReason = String.Empty
                ' From here to the process fields, every submission, validation, status and cancel
                ' value starts empty, N or 0. The dates among them stay Nothing and become DBNull
                ' at save.
                myAcCusCreditNoteM.EInvoiceSubmissionUUID = String.Empty
                myAcCusCreditNoteM.EInvoiceValidationUUID = String.Empty
                myAcCusCreditNoteM.EInvoiceValidationDateTime = Nothing
                myAcCusCreditNoteM.EInvoiceValidationDate = Nothing
                myAcCusCreditNoteM.EInvoiceValidationLink = String.Empty
                myAcCusCreditNoteM.EInvoiceSubmissionDocumentUUID = String.Empty
                myAcCusCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                myAcCusCreditNoteM.EInvoiceSubmissionDocumentIsRejected = "N"
                myAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                myAcCusCreditNoteM.EInvoiceSubmissionRequestDate = Nothing
                myAcCusCreditNoteM.EInvoiceSubmissionRequestBy = String.Empty
                myAcCusCreditNoteM.EInvoiceSubmissionRequestBody = String.Empty
                myAcCusCreditNoteM.EInvoiceSubmissionResponseDate = Nothing
                myAcCusCreditNoteM.EInvoiceSubmissionResponseBy = String.Empty
                myAcCusCreditNoteM.EInvoiceSubmissionResponseBody = String.Empty
                myAcCusCreditNoteM.EInvoiceSubmissionResponseIsError = "N"
                myAcCusCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcCusCreditNoteM.EInvoiceSubmissionResponseErrorCode = String.Empty
                myAcCusCreditNoteM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myAcCusCreditNoteM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myAcCusCreditNoteM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate = Nothing
                myAcCusCreditNoteM.EInvoiceGetSubmissionRequestBy = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionRequestBody = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate = Nothing
                myAcCusCreditNoteM.EInvoiceGetSubmissionResponseBy = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionResponseBody = Nothing
                myAcCusCreditNoteM.EInvoiceGetSubmissionResponseIsError = "N"
                myAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount = 0
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                myAcCusCreditNoteM.EInvoiceCancelRequestDate = Nothing
                myAcCusCreditNoteM.EInvoiceCancelRequestBy = String.Empty
                myAcCusCreditNoteM.EInvoiceCancelRequestBody = String.Empty
                myAcCusCreditNoteM.EInvoiceCancelResponseDate = Nothing
                myAcCusCreditNoteM.EInvoiceCancelResponseBy = String.Empty
                myAcCusCreditNoteM.EInvoiceCancelResponseBody = String.Empty
                myAcCusCreditNoteM.EInvoiceCancelResponseIsError = "N"
                myAcCusCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myAcCusCreditNoteM.EInvoiceCancelResponseErrorCode = String.Empty
                myAcCusCreditNoteM.EInvoiceCancelResponseErrorMessage = String.Empty
                myAcCusCreditNoteM.EInvoiceCancelResponseErrorTarget = String.Empty
                myAcCusCreditNoteM.EInvoiceCancelResponseErrorDetails = String.Empty
                ' The process stamp starts at 0, and the process name, user, dates and log are
                ' empty.
                myAcCusCreditNoteM.EInvoiceProcessStamp = 0
                myAcCusCreditNoteM.EInvoiceProcessName = String.Empty
                myAcCusCreditNoteM.EInvoiceProcessBy = String.Empty
                myAcCusCreditNoteM.EInvoiceProcessStartDate = Nothing
                myAcCusCreditNoteM.EInvoiceProcessEndDate = Nothing
                myAcCusCreditNoteM.EInvoiceProcessLog = String.Empty
                myAcCusCreditNoteM.EInvoiceSEPSelfServiceUrl = String.Empty
                ' Match fields are filled only when an original customer invoice was found.
                If myDocNoOrig.ToString() = "NA" Then
                    ' With no original invoice, the match type, document and reference are all
                    ' empty strings.
                    myAcCusCreditNoteM.EInvoiceMatchType = String.Empty
                    myAcCusCreditNoteM.EInvoiceMatchDocumentNo = String.Empty
                    myAcCusCreditNoteM.EInvoiceMatchReferenceNumber = String.Empty
                Else
                    ' With a match, both the match document number and the match reference are the
                    ' original invoice number.
                    myAcCusCreditNoteM.EInvoiceMatchType = "Customer Invoice"
                    myAcCusCreditNoteM.EInvoiceMatchDocumentNo = myDocNoOrig.ToString()
                    myAcCusCreditNoteM.EInvoiceMatchReferenceNumber = myDocNoOrig.ToString()
                End If

                '================================================================================================
                '================================================================================================
                'Detail Part..

                Dim myItemNo As Integer = 0

                ' Lines are built in the order of paramCusCreditNoteD's rows, which is the sheet
                ' order the caller kept with ToTable(False).
                For Each mRow2 As DataRow In paramCusCreditNoteD.Rows

                    ' ItemNo starts at 1 for the first line and rises by one per line. It restarts
                    ' for each header row.
                    myItemNo += 1

                    ' Stock and UOM IDs are stored as read, with no lookup in this method.
                    Dim myAcStockID = mRow2("Stock ID").ToString()
                    Dim myAcStockUOMID = mRow2("UOM ID").ToString()
                    ' Cells are read with ToString, so a blank Item Remark 1 gives an empty
                    ' string, not Nothing. The length checks further down therefore always have a
                    ' string to measure.
                    Dim myDesc = mRow2("Item Remark 1").ToString()

                    Dim myItemUnitPrice As Decimal = 0
                    Dim myItemQty As Decimal = 0
                    Dim myItemDisc = mRow2("Discount").ToString()

                    Dim myItemDiscAmount As Decimal = 0

                    ' The tax-inclusive flag defaults to N and turns Y only for a non-zero
                    ' TaxInclusive cell.
                    Dim myTaxInclusiveStr As String = "N"
                    Dim myitmClassification = mRow2("Classification").ToString()
                    ' The Tax cell text is the key for the tax percent lookup just below and is
                    ' also stored as the line's tax ID.
                    Dim myAcTaxID = mRow2("Tax").ToString()
                    Dim myTaxInclusive As Integer = 0
                    Dim myItemTaxAmt As Decimal = 0
                    Dim myTaxPercent As Decimal = 0

                    ' The tax percent is looked up once per line through the field connection.
                    ' SqlDataAdapter opens and closes a closed connection itself.
                    Dim mydt As New DataTable()
                    ' One query runs per line even when several lines share a tax code. A document
                    ' of five lines with one code makes five lookups.
                    Dim mycmd As New SymeTra("SELECT TaxPercent FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                    ' The line's Tax text is the parameter value, so a blank Tax cell looks up an
                    ' empty ID. If no row matches, the document is refused.
                    mycmd.SetParameter("AcTaxID", myAcTaxID, True)
                    Dim mystr As String = mycmd.GenerateScript(False)

                    Using dataAdapter As New SqlClient.SqlDataAdapter(mystr, myConnection)
                        dataAdapter.Fill(mydt)

                        Application.DoEvents()
                    End Using

                    ' An unknown tax code stops the whole document through the shared error
                    ' fields. Lines built so far are discarded.
                    If mydt.Rows.Count = 0 Then
                        ' isHasError is set before leaving. DoSyncData tests it before the False
                        ' return value, so only this document is skipped and the file goes to
                        ' Error.
                        isHasError = True
                        ErrorMsg = "Tax Type not found in DB, Import failed."

                        Exit Function
                    End If

                    ' A DBNull TaxPercent makes CDec throw, so the calculation returns False and
                    ' the run ends.
                    myTaxPercent = CDec(mydt.Rows(0)("TaxPercent"))

                    ' DoSyncData's log loop has already run these same conversions on these same
                    ' cells, so by now each has parsed once. They are repeated because this method
                    ' reads the cells itself.
                    If Not String.IsNullOrEmpty(mRow2("Quantity").ToString()) Then
                        myItemQty = Convert.ToDecimal(mRow2("Quantity"))
                    End If

                    If Not String.IsNullOrEmpty(mRow2("Unit Price").ToString()) Then
                        myItemUnitPrice = Convert.ToDecimal(mRow2("Unit Price"))
                    End If

                    If Not String.IsNullOrEmpty(mRow2("Discount").ToString()) Then
                        myItemDiscAmount = Convert.ToDecimal(mRow2("Discount"))
                    End If

                    ' Convert.ToInt32 accepts any integer text, so 1, 2 or -1 all mark the line as
                    ' tax-inclusive.
                    If Not String.IsNullOrEmpty(mRow2("TaxInclusive").ToString()) Then
                        myTaxInclusive = Convert.ToInt32(mRow2("TaxInclusive"))
                    End If

                    ' Zero gives "N" and any other integer gives "Y". Only the flag is stored, and
                    ' no amount below is adjusted for tax-inclusive prices.
                    If myTaxInclusive = 0 Then
                        myTaxInclusiveStr = "N"
                    Else
                        myTaxInclusiveStr = "Y"
                    End If

                    If Not String.IsNullOrEmpty(mRow2("TaxAmt").ToString()) Then
                        ' TaxAmt is taken as given for the line. It is not checked against the
                        ' looked-up percent.
                        myItemTaxAmt = Convert.ToDecimal(mRow2("TaxAmt"))
                    End If

                    Dim myAcCusCreditNoteD1 As New ValbeRo.EldeNix.DynaMod.Models.AcCusCreditNoteD()

                    ' A new GUID is made for every line, so line keys never repeat across runs.
                    myAcCusCreditNoteD1.AcCusCreditNoteDID = Guid.NewGuid().ToString()
                    ' Each line's header key is copied from the header built above, which is the
                    ' sheet's Document Number. This ties the lines to their header in the
                    ' database.
                    myAcCusCreditNoteD1.AcCusCreditNoteMID = myAcCusCreditNoteM.AcCusCreditNoteMID
                    ' ItemNo and ItemDisplaySeq carry the same value, so lines display in the
                    ' order they were numbered.
                    myAcCusCreditNoteD1.ItemNo = myItemNo
                    myAcCusCreditNoteD1.ItemDisplaySeq = myItemNo
                    myAcCusCreditNoteD1.AcCompanyID = myAcCompanyID
                    myAcCusCreditNoteD1.AcStockID = myAcStockID
                    myAcCusCreditNoteD1.AcStockUOMID = myAcStockUOMID
                    myAcCusCreditNoteD1.ItemUnitPrice = myItemUnitPrice
                    myAcCusCreditNoteD1.ItemQuantity = myItemQty
                    ' Discount is one amount for the whole line, not per unit. Unit price 10 and
                    ' quantity 3 give gross 30, and discount 5 gives total 25. At rate 4.2 this
                    ' becomes local gross 126, local discount 21 and local total 105.
                    myAcCusCreditNoteD1.ItemGrossTotal = myItemUnitPrice * myItemQty
                    ' The discount amount is stored as text here, so a discount of 5 gives "5".
                    myAcCusCreditNoteD1.ItemDiscountType = myItemDiscAmount.ToString()
                    ' The same single discount amount is also used below as the line's e-invoice
                    ' discount amount.
                    myAcCusCreditNoteD1.ItemDiscountAmount = myItemDiscAmount
                    ' Nothing keeps the total at or above zero. Gross 30 with discount 40 gives
                    ' -10, and that figure flows into every sum below.
                    myAcCusCreditNoteD1.ItemTotalPrice = myAcCusCreditNoteD1.ItemGrossTotal - myAcCusCreditNoteD1.ItemDiscountAmount
                    ' Every line uses the header's rate, so header and line local amounts are
                    ' converted alike.
                    myAcCusCreditNoteD1.ItemCurrencyRate = myCurrencyRate
                    myAcCusCreditNoteD1.ItemLocalGrossTotal = myAcCusCreditNoteD1.ItemGrossTotal * myAcCusCreditNoteD1.ItemCurrencyRate
                    myAcCusCreditNoteD1.ItemLocalDiscountAmount = myAcCusCreditNoteD1.ItemDiscountAmount * myAcCusCreditNoteD1.ItemCurrencyRate
                    myAcCusCreditNoteD1.ItemLocalTotalPrice = myAcCusCreditNoteD1.ItemTotalPrice * myAcCusCreditNoteD1.ItemCurrencyRate
                    myAcCusCreditNoteD1.ItemRemark1 = myDesc
                    ' ItemRemark2 is empty on every line.
                    myAcCusCreditNoteD1.ItemRemark2 = String.Empty

                    ' Line-level matching is off on every line, even when the header carries match
                    ' fields for an original invoice.
                    myAcCusCreditNoteD1.MatchIsActive = "N"
                    myAcCusCreditNoteD1.MatchType = String.Empty
                    myAcCusCreditNoteD1.MatchDocumentNo = String.Empty
                    myAcCusCreditNoteD1.MatchItemNo = 0
                    myAcCusCreditNoteD1.CreateBy = myCurrentUserName
                    myAcCusCreditNoteD1.CreateDate = myCurrentDate
                    myAcCusCreditNoteD1.EditBy = myCurrentUserName
                    myAcCusCreditNoteD1.EditDate = myCurrentDate
                    myAcCusCreditNoteD1.Stamp = 0
                    ' The stored tax ID is the same Tax text that passed the lookup above.
                    myAcCusCreditNoteD1.AcTaxID = myAcTaxID
                    myAcCusCreditNoteD1.ItemIsGSTInclusive = myTaxInclusiveStr
                    myAcCusCreditNoteD1.ItemIsCapitalGoods = "N"
                    ' The looked-up percent feeds only the WithGST unit, gross and discount
                    ' figures. ItemGSTPercent, and so EInvoiceItemTaxRate, stays 0.
                    myAcCusCreditNoteD1.ItemGSTPercent = 0
                    ' The input price is the sheet's unit price, unchanged.
                    myAcCusCreditNoteD1.ItemUnitPriceInput = myAcCusCreditNoteD1.ItemUnitPrice
                    ' At 6 percent, unit price 10 becomes 10.6, gross 30 becomes 31.8 and discount
                    ' 5 becomes 5.3.
                    myAcCusCreditNoteD1.ItemUnitPriceWithGST = myAcCusCreditNoteD1.ItemUnitPrice + ((myAcCusCreditNoteD1.ItemUnitPrice * myTaxPercent) / 100)
                    ' The without-GST unit price, gross and discount equal the base figures.
                    myAcCusCreditNoteD1.ItemUnitPriceWithoutGST = myAcCusCreditNoteD1.ItemUnitPrice

                    myAcCusCreditNoteD1.ItemGrossTotalWithGST = myAcCusCreditNoteD1.ItemGrossTotal + ((myAcCusCreditNoteD1.ItemGrossTotal * myTaxPercent) / 100)
                    myAcCusCreditNoteD1.ItemGrossTotalWithoutGST = myAcCusCreditNoteD1.ItemGrossTotal
                    myAcCusCreditNoteD1.ItemDiscountAmountWithGST = myAcCusCreditNoteD1.ItemDiscountAmount + ((myAcCusCreditNoteD1.ItemDiscountAmount * myTaxPercent) / 100)
                    myAcCusCreditNoteD1.ItemDiscountAmountWithoutGST = myAcCusCreditNoteD1.ItemDiscountAmount
                    ' The line total with tax adds the sheet's TaxAmt, not the looked-up percent.
                    ' Total 25 with TaxAmt 1.50 gives 26.50, and the header net amount is summed
                    ' from these figures.
                    myAcCusCreditNoteD1.ItemTotalPriceWithGST = myAcCusCreditNoteD1.ItemTotalPrice + myItemTaxAmt
                    ' The without-tax total is the plain line total, gross minus discount.
                    myAcCusCreditNoteD1.ItemTotalPriceWithoutGST = myAcCusCreditNoteD1.ItemTotalPrice
                    ' The sheet's TaxAmt becomes the line's tax amount.
                    myAcCusCreditNoteD1.ItemGSTAmount = myItemTaxAmt
                    ' The local tax amount converts TaxAmt at the header rate: 1.50 at rate 4.2
                    ' gives 6.30.
                    myAcCusCreditNoteD1.ItemLocalGSTAmount = myItemTaxAmt * myAcCusCreditNoteD1.ItemCurrencyRate

                    ' Each local with-GST and without-GST figure is the matching foreign figure
                    ' times the rate. Gross with GST 31.8 at rate 4.2 gives 133.56, and total with
                    ' GST 26.50 gives 111.30.
                    myAcCusCreditNoteD1.ItemLocalGrossTotalWithGST = myAcCusCreditNoteD1.ItemGrossTotalWithGST * myAcCusCreditNoteD1.ItemCurrencyRate
                    myAcCusCreditNoteD1.ItemLocalGrossTotalWithoutGST = myAcCusCreditNoteD1.ItemGrossTotalWithoutGST * myAcCusCreditNoteD1.ItemCurrencyRate
                    myAcCusCreditNoteD1.ItemLocalDiscountAmountWithGST = myAcCusCreditNoteD1.ItemDiscountAmountWithGST * myAcCusCreditNoteD1.ItemCurrencyRate
                    myAcCusCreditNoteD1.ItemLocalDiscountAmountWithoutGST = myAcCusCreditNoteD1.ItemDiscountAmountWithoutGST * myAcCusCreditNoteD1.ItemCurrencyRate
                    myAcCusCreditNoteD1.ItemLocalTotalPriceWithGST = myAcCusCreditNoteD1.ItemTotalPriceWithGST * myAcCusCreditNoteD1.ItemCurrencyRate
                    myAcCusCreditNoteD1.ItemLocalTotalPriceWithoutGST = myAcCusCreditNoteD1.ItemTotalPriceWithoutGST * myAcCusCreditNoteD1.ItemCurrencyRate

                    '================================================================================================
                    'Accounting

                    myAcCusCreditNoteD1.AccountNoItem = myAcCompanySetting.AccountNoSales
                    ' The GST account, like the sales account above and the department and job
                    ' below, comes from the company setting and is the same on every line.
                    myAcCusCreditNoteD1.AccountNoGST = myAcCompanySetting.AccountNoGSTOutputControl
                    myAcCusCreditNoteD1.AcAccountDepartmentID = myAcCompanySetting.AcAccountDepartmentID
                    myAcCusCreditNoteD1.AcAccountJobID = myAcCompanySetting.AcAccountJobID

                    ' Tariff, barcode and third remark are empty on every line.
                    myAcCusCreditNoteD1.AcTariffID = String.Empty
                    myAcCusCreditNoteD1.StockBarcode = String.Empty
                    myAcCusCreditNoteD1.ItemRemark3 = String.Empty
                    '===========================================================================================

                    myAcCusCreditNoteD1.AcEInvoiceItemClassificationID = myitmClassification
                    ' The e-invoice description is capped at 300 characters, while ItemRemark1
                    ' keeps the full text.
                    If myAcCusCreditNoteD1.ItemRemark1.Length <= 300 Then
                        ' An Item Remark 1 of up to 300 characters is used whole as the e-invoice
                        ' description.
                        myAcCusCreditNoteD1.EInvoiceItemDescription = myAcCusCreditNoteD1.ItemRemark1
                    Else
                        ' Longer text keeps its first 300 characters, so a 350-character remark
                        ' gives a 300-character description.
                        myAcCusCreditNoteD1.EInvoiceItemDescription = myAcCusCreditNoteD1.ItemRemark1.Substring(0, 300)
                    End If
                    ' The e-invoice unit price is the base price without GST.
                    myAcCusCreditNoteD1.EInvoiceItemUnitPrice = myAcCusCreditNoteD1.ItemUnitPriceWithoutGST
                    myAcCusCreditNoteD1.AcEInvoiceItemTaxTypeID = "06" 'Fixed Field for now.
                    myAcCusCreditNoteD1.EInvoiceItemTaxRate = myAcCusCreditNoteD1.ItemGSTPercent
                    ' The e-invoice tax amount is the sheet's TaxAmt, the same value as
                    ' ItemGSTAmount.
                    myAcCusCreditNoteD1.EInvoiceItemTaxAmount = myAcCusCreditNoteD1.ItemGSTAmount
                    myAcCusCreditNoteD1.EInvoiceItemTaxExemptionDetails = String.Empty
                    myAcCusCreditNoteD1.EInvoiceItemAmountExemptedFromTax = 0
                    ' The subtotal is the gross before discount, and the total excluding tax is
                    ' the figure after discount. Price 10, quantity 3 and discount 5 give 30 and
                    ' 25.
                    myAcCusCreditNoteD1.EInvoiceItemSubTotal = myAcCusCreditNoteD1.ItemGrossTotalWithoutGST
                    myAcCusCreditNoteD1.EInvoiceItemTotalExcludingTax = myAcCusCreditNoteD1.ItemTotalPriceWithoutGST
                    myAcCusCreditNoteD1.EInvoiceItemQuantity = myAcCusCreditNoteD1.ItemQuantity
                    'Fixed Field Size = 5
                    If myAcCusCreditNoteD1.AcStockUOMID.Length <= 5 Then
                        ' UOM IDs of up to five characters pass unchanged.
                        myAcCusCreditNoteD1.EInvoiceItemMeasurement = myAcCusCreditNoteD1.AcStockUOMID
                    Else
                        ' Longer IDs keep their first five characters, so a six-letter UOM such as
                        ' CARTON becomes CARTO.
                        myAcCusCreditNoteD1.EInvoiceItemMeasurement = myAcCusCreditNoteD1.AcStockUOMID.Substring(0, 5)
                    End If
                    myAcCusCreditNoteD1.EInvoiceItemDiscountRate = 0 'Do Not Use Rate
                    ' The e-invoice discount is the same single amount for the whole line, with
                    ' the rate left at 0.
                    myAcCusCreditNoteD1.EInvoiceItemDiscountAmount = myAcCusCreditNoteD1.ItemDiscountAmount
                    myAcCusCreditNoteD1.EInvoiceItemFeeChargeRate = 0 'Do Not Use Rate
                    ' No fee or charge is recorded on any line.
                    myAcCusCreditNoteD1.EInvoiceItemFeeChargeAmount = 0
                    myAcCusCreditNoteD1.EInvoiceItemProductTariffCode = String.Empty
                    myAcCusCreditNoteD1.AcEInvoiceItemOriginCountryID = String.Empty

                    ' Lines are added in numbering order, and DoSaveToDatabase inserts them in
                    ' this list's order.
                    myAcCusCreditNoteD.Add(myAcCusCreditNoteD1)

                Next


                'Recalculate the Amount...
                myAcCusCreditNoteM.DocumentItemGrossTotal = myAcCusCreditNoteD.Sum(Function(x) x.ItemGrossTotal)
                myAcCusCreditNoteM.DocumentItemDiscountTotal = myAcCusCreditNoteD.Sum(Function(x) x.ItemDiscountAmount)
                ' Gross, discount and total are plain sums of the line figures. Lines of 30/5/25
                ' and 10/0/10 give 40, 5 and 35.
                myAcCusCreditNoteM.DocumentItemTotalPrice = myAcCusCreditNoteD.Sum(Function(x) x.ItemTotalPrice)
                ' The document-level discount type and amount are set again to empty and 0. No
                ' document discount is applied on top of the line discounts.
                myAcCusCreditNoteM.DocumentDiscountType = String.Empty
                myAcCusCreditNoteM.DocumentDiscountAmount = 0
                ' The net amount is the sum of the lines' totals with tax. Lines of 26.50 and
                ' 10.00 give 36.50. With no document discount and no cent rounding, the final
                ' amount equals it.
                myAcCusCreditNoteM.DocumentNetAmount = myAcCusCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcCusCreditNoteM.DocumentCentBalance = 0
                myAcCusCreditNoteM.DocumentFinalAmount = myAcCusCreditNoteM.DocumentNetAmount
                ' The local item total is the sum of the line local totals. Totals 25 and 10 at
                ' rate 4.2 give 105 and 42, so 147.
                myAcCusCreditNoteM.DocumentLocalItemTotalPrice = myAcCusCreditNoteD.Sum(Function(x) x.ItemLocalTotalPrice)
                myAcCusCreditNoteM.DocumentLocalDiscountAmount = 0
                ' The local net is the foreign net times the rate, not a sum of line local
                ' figures. 36.50 at rate 4.2 gives 153.30.
                myAcCusCreditNoteM.DocumentLocalNetAmount = myAcCusCreditNoteM.DocumentNetAmount * myCurrencyRate
                myAcCusCreditNoteM.DocumentLocalCentBalance = 0
                myAcCusCreditNoteM.DocumentLocalFinalAmount = myAcCusCreditNoteM.DocumentLocalNetAmount
                ' Each with-GST and without-GST document total is the sum of the matching line
                ' field. Gross with GST of 31.8 and 10.6 gives 42.4.
                myAcCusCreditNoteM.DocumentItemGrossTotalWithGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemGrossTotalWithGST)
                myAcCusCreditNoteM.DocumentItemGrossTotalWithoutGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                myAcCusCreditNoteM.DocumentItemDiscountAmountWithGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                myAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                myAcCusCreditNoteM.DocumentItemTotalPriceWithGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                myAcCusCreditNoteM.DocumentItemGSTAmount = myAcCusCreditNoteD.Sum(Function(x) x.ItemGSTAmount)
                ' The local tax amount sums the lines' converted TaxAmt. Values of 6.30 and 0 give
                ' 6.30.
                myAcCusCreditNoteM.DocumentItemLocalGSTAmount = myAcCusCreditNoteD.Sum(Function(x) x.ItemLocalGSTAmount)
                ' Local gross totals and local discounts likewise sum the lines' converted
                ' figures.
                myAcCusCreditNoteM.DocumentLocalItemGrossTotal = myAcCusCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotal)
                myAcCusCreditNoteM.DocumentLocalItemGrossTotalWithGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                myAcCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                myAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                myAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST = myAcCusCreditNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)


                'E-INVOICE: ENTERPRISE EDITION
                'Master..
                myAcCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                ' The per-tax-type amounts and the exemption fields stay 0 or empty after the
                ' lines are summed.
                myAcCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myAcCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myAcCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' The e-invoice discount total is the sum of line discounts without GST. Discounts
                ' of 5 and 0 give 5.
                myAcCusCreditNoteM.EInvoiceTotalDiscountValue = myAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST
                myAcCusCreditNoteM.EInvoiceTotalFeeChargeAmount = 0
                myAcCusCreditNoteM.EInvoiceRoundingAmount = 0
                ' The e-invoice tax total is the summed sheet TaxAmt.
                myAcCusCreditNoteM.EInvoiceTotalTaxAmount = myAcCusCreditNoteM.DocumentItemGSTAmount
                ' The e-invoice net amount is the sum of line totals without GST, the same figure
                ' that becomes the total excluding tax below.
                myAcCusCreditNoteM.EInvoiceTotalNetAmount = myAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST

                ' DocumentDiscountAmount is always 0 here, so this is the sum of line totals
                ' without tax. Lines of 25 and 10 with tax 1.50 give 35 excluding tax, 36.50
                ' including tax, and 36.50 payable.
                myAcCusCreditNoteM.EInvoiceTotalExcludingTax = myAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST - myAcCusCreditNoteM.DocumentDiscountAmount

                myAcCusCreditNoteM.EInvoiceTotalIncludingTax = myAcCusCreditNoteM.EInvoiceTotalExcludingTax + myAcCusCreditNoteM.DocumentItemGSTAmount
                myAcCusCreditNoteM.EInvoiceTotalPayableAmount = myAcCusCreditNoteM.DocumentFinalAmount

                ' With one header row these run once. With more rows, the last one would replace
                ' the earlier results.
                paramAcCusCreditNoteM = myAcCusCreditNoteM
                paramAcCusCreditNoteD = myAcCusCreditNoteD

            Next

            ' True is set only after every header row has finished. An exception or early exit
            ' above leaves it False.
            myResult = True
        Catch ex As Exception
            ' The exception text reaches the caller, which turns it into a run-ending exception.
            paramError = ex.Message
            myResult = False

        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' This inserts one header row and its lines through command builders. It uses its own
    ''' connection and returns False with the exception text on any failure.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramMyAcCusCreditNoteD As List(Of AcCusCreditNoteD), ByRef paramError As String, ByRef paramAcCusCreditNoteMFromExcel As DataTable) As Boolean
        ' Stays False unless both inserts have been committed.
        Dim myResult As Boolean = False

        Try

            ' A condition that is never true returns only the table schema, so the adapter sees
            ' only added rows and issues only INSERTs.
            Dim myAcCusCreditNoteMSQL As String = "SELECT * FROM AcCusCreditNoteM WHERE 1 = 2" 'Only Import New is allowed.

            ' The line table is opened the same way, schema only, so both adapters issue INSERTs
            ' and nothing else.
            Dim myAcCusCreditNoteDSQL As String = "SELECT * FROM AcCusCreditNoteD WHERE 1 = 2" 'Only Import New is allowed.

            ' Fill opens and closes this connection as needed; it is opened by hand for the
            ' inserts, which run in one transaction.
            Using myDBConnection1 As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)


                'Cus Credit Note M
                Dim myAcCusCreditNoteMAdapter As New SqlClient.SqlDataAdapter(myAcCusCreditNoteMSQL, myDBConnection1)

                ' The builder derives the INSERT from the columns SELECT * returns. Each new row
                ' holds DBNull in any column not assigned below, and that value is sent as NULL.
                Dim myAcCusCreditNoteMCmdBulider As New SqlClient.SqlCommandBuilder(myAcCusCreditNoteMAdapter)

                'Cus Credit Note D
                Dim myAcCusCreditNoteDAdapter As New SqlClient.SqlDataAdapter(myAcCusCreditNoteDSQL, myDBConnection1)

                ' The line builder works the same way against the line table.
                Dim myAcCusCreditNoteDCmdBulider As New SqlClient.SqlCommandBuilder(myAcCusCreditNoteDAdapter)


                Dim dt0 As New DataTable("AcCusCreditNoteM")
                myAcCusCreditNoteMAdapter.Fill(dt0)

                Dim dt1 As New DataTable("AcCusCreditNoteD")
                myAcCusCreditNoteDAdapter.Fill(dt1)


                ' A single header row is created per call, matching the one document DoCalculate
                ' built.
                Dim dr_M As DataRow = dt0.NewRow()

                'Save to DB
                dr_M("AcCusCreditNoteMID") = paramMyAcCusCreditNoteM.AcCusCreditNoteMID
                ' The key comes from the model, which DoCalculate set to the sheet's Document
                ' Number.
                dr_M("AcCustomerID") = paramMyAcCusCreditNoteM.AcCustomerID
                dr_M("AcLocationID") = paramMyAcCusCreditNoteM.AcLocationID

                dr_M("DocumentDate") = paramMyAcCusCreditNoteM.DocumentDate
                ' A blank term is stored as CASH and a blank salesman as NA. These defaults are
                ' not passed to DoAddTerms or DoAddSalesmans.
                dr_M("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusCreditNoteM.AcTermID), "CASH", paramMyAcCusCreditNoteM.AcTermID)

                dr_M("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusCreditNoteM.AcSalesmanID), "NA", paramMyAcCusCreditNoteM.AcSalesmanID)
                dr_M("DocumentItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentItemGrossTotal
                dr_M("DocumentItemDiscountTotal") = paramMyAcCusCreditNoteM.DocumentItemDiscountTotal
                dr_M("DocumentItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentItemTotalPrice

                dr_M("DocumentDiscountType") = paramMyAcCusCreditNoteM.DocumentDiscountType
                dr_M("DocumentDiscountAmount") = paramMyAcCusCreditNoteM.DocumentDiscountAmount
                ' The amounts are copied as DoCalculate computed them. Nothing is recalculated at
                ' save time.
                dr_M("DocumentNetAmount") = paramMyAcCusCreditNoteM.DocumentNetAmount
                dr_M("DocumentCentBalance") = paramMyAcCusCreditNoteM.DocumentCentBalance
                dr_M("DocumentFinalAmount") = paramMyAcCusCreditNoteM.DocumentFinalAmount
                dr_M("AcCurrencyID") = paramMyAcCusCreditNoteM.AcCurrencyID
                dr_M("CurrencyRate") = paramMyAcCusCreditNoteM.CurrencyRate
                dr_M("DocumentLocalItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentLocalItemTotalPrice

                dr_M("DocumentLocalDiscountAmount") = paramMyAcCusCreditNoteM.DocumentLocalDiscountAmount
                dr_M("DocumentLocalNetAmount") = paramMyAcCusCreditNoteM.DocumentLocalNetAmount
                dr_M("DocumentLocalCentBalance") = paramMyAcCusCreditNoteM.DocumentLocalCentBalance
                dr_M("DocumentLocalFinalAmount") = paramMyAcCusCreditNoteM.DocumentLocalFinalAmount
                dr_M("RefDocumentNo") = paramMyAcCusCreditNoteM.RefDocumentNo
                ' DocumentRemark already holds the original invoice number or NA, as DoCalculate
                ' set it.
                dr_M("DocumentRemark") = paramMyAcCusCreditNoteM.DocumentRemark
                dr_M("ExtraRemark1") = paramMyAcCusCreditNoteM.ExtraRemark1
                dr_M("ExtraRemark2") = paramMyAcCusCreditNoteM.ExtraRemark2
                dr_M("ExtraRemark3") = paramMyAcCusCreditNoteM.ExtraRemark3
                dr_M("ExtraRemark4") = paramMyAcCusCreditNoteM.ExtraRemark4
                dr_M("DocumentNote") = paramMyAcCusCreditNoteM.DocumentNote
                dr_M("IsCancel") = paramMyAcCusCreditNoteM.IsCancel
                dr_M("DocumentYourReference") = paramMyAcCusCreditNoteM.DocumentYourReference
                dr_M("ShipToRemark") = paramMyAcCusCreditNoteM.ShipToRemark
                dr_M("ShipToShipVia") = paramMyAcCusCreditNoteM.ShipToShipVia
                dr_M("ShipToAddress1") = paramMyAcCusCreditNoteM.ShipToAddress1
                dr_M("ShipToAddress2") = paramMyAcCusCreditNoteM.ShipToAddress2
                dr_M("ShipToAddress3") = paramMyAcCusCreditNoteM.ShipToAddress3
                dr_M("ShipToAddress4") = paramMyAcCusCreditNoteM.ShipToAddress4
                dr_M("ShipToPhone1") = paramMyAcCusCreditNoteM.ShipToPhone1
                dr_M("ShipToPhone2") = paramMyAcCusCreditNoteM.ShipToPhone2
                dr_M("ShipToFax") = paramMyAcCusCreditNoteM.ShipToFax
                dr_M("ShipToContact1") = paramMyAcCusCreditNoteM.ShipToContact1
                dr_M("ShipToContact2") = paramMyAcCusCreditNoteM.ShipToContact2
                dr_M("ShipToAttention") = paramMyAcCusCreditNoteM.ShipToAttention
                ' The create and edit user and time come from the model and are the same as on
                ' every line of the document.
                dr_M("CreateBy") = paramMyAcCusCreditNoteM.CreateBy
                dr_M("CreateDate") = paramMyAcCusCreditNoteM.CreateDate
                dr_M("EditBy") = paramMyAcCusCreditNoteM.EditBy
                dr_M("EditDate") = paramMyAcCusCreditNoteM.EditDate
                dr_M("Stamp") = paramMyAcCusCreditNoteM.Stamp
                dr_M("AcCountryID") = paramMyAcCusCreditNoteM.AcCountryID
                dr_M("AcCompanyID") = paramMyAcCusCreditNoteM.AcCompanyID

                dr_M("IsEnableGST") = paramMyAcCusCreditNoteM.IsEnableGST
                dr_M("DocumentItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithGST
                dr_M("DocumentItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithoutGST
                dr_M("DocumentItemDiscountAmountWithGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithGST
                dr_M("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST
                dr_M("DocumentItemTotalPriceWithGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithGST
                dr_M("DocumentItemTotalPriceWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST
                dr_M("DocumentItemGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemGSTAmount
                dr_M("DocumentItemLocalGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemLocalGSTAmount
                dr_M("DocumentLocalItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotal
                dr_M("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithGST
                dr_M("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST
                dr_M("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST
                dr_M("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST
                dr_M("AccountNoTrade") = paramMyAcCusCreditNoteM.AccountNoTrade
                dr_M("AcAccountDepartmentID") = paramMyAcCusCreditNoteM.AcAccountDepartmentID
                dr_M("AcAccountJobID") = paramMyAcCusCreditNoteM.AcAccountJobID
                dr_M("AccountNoDiscount") = paramMyAcCusCreditNoteM.AccountNoDiscount
                dr_M("AccountNoTax") = paramMyAcCusCreditNoteM.AccountNoTax
                dr_M("IsRoundCent") = paramMyAcCusCreditNoteM.IsRoundCent
                dr_M("ExportDeclarationNumber") = paramMyAcCusCreditNoteM.ExportDeclarationNumber
                dr_M("IsEnableSVT") = paramMyAcCusCreditNoteM.IsEnableSVT
                dr_M("IsEnableSLT") = paramMyAcCusCreditNoteM.IsEnableSLT
                dr_M("SSTExemptionCertNumber") = paramMyAcCusCreditNoteM.SSTExemptionCertNumber
                dr_M("AcShippingMethodID") = paramMyAcCusCreditNoteM.AcShippingMethodID

                ' The e-invoice flag, Y or N, is the one DoCalculate chose from the document date.
                dr_M("IsEnableEInvoiceMYS") = paramMyAcCusCreditNoteM.IsEnableEInvoiceMYS
                dr_M("AcEInvoiceDocumentFlowID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentFlowID
                dr_M("AcEInvoiceDocumentStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentStatusID
                dr_M("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentOverallStatusID

                ' Unset dates are written as DBNull.Value. The same pattern repeats for every
                ' nullable date below.
                If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    dr_M("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    dr_M("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If

                If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    dr_M("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    dr_M("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If

                If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    dr_M("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    dr_M("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If

                If paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    dr_M("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    dr_M("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom
                End If

                If paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    dr_M("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    dr_M("EInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo
                End If

                If paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    dr_M("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    dr_M("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate
                End If

                If paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    dr_M("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    dr_M("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If

                If paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    dr_M("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    dr_M("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo
                End If

                If paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    dr_M("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    dr_M("EInvoiceEligibleCancelDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom
                End If

                If paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    dr_M("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    dr_M("EInvoiceEligibleCancelDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo
                End If

                dr_M("IsConsolidatedEInvoice") = paramMyAcCusCreditNoteM.IsConsolidatedEInvoice
                dr_M("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber_Consolidated
                dr_M("EInvoiceRegName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegName_Supplier
                dr_M("EInvoiceRegName_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegName_Buyer
                dr_M("EInvoiceRegTIN_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTIN_Supplier
                dr_M("EInvoiceRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegNumber_Supplier

                dr_M("EInvoiceSupplierIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceSupplierIsMalaysian
                dr_M("EInvoiceSupplierRegType") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegType
                dr_M("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_NRIC
                dr_M("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT
                dr_M("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_BRN
                dr_M("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_ARMY

                dr_M("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Supplier
                dr_M("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                dr_M("EInvoiceRegEmail_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegEmail_Supplier
                dr_M("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceSupplierMSICID_Supplier
                dr_M("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                dr_M("EInvoiceRegTIN_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegTIN_Buyer
                dr_M("EInvoiceRegNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegNumber_Buyer

                dr_M("EInvoiceBuyerIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceBuyerIsMalaysian
                dr_M("EInvoiceBuyerRegType") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegType
                dr_M("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_NRIC
                dr_M("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT
                dr_M("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_BRN
                dr_M("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_ARMY

                dr_M("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Buyer

                dr_M("EInvoiceRegEmail_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegEmail_Buyer
                dr_M("EInvoiceAddressLine0_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine0_Supplier
                dr_M("EInvoiceAddressLine1_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine1_Supplier
                dr_M("EInvoiceAddressLine2_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine2_Supplier
                dr_M("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressPostalZone_Supplier
                dr_M("EInvoiceAddressCityName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressCityName_Supplier

                dr_M("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_Supplier
                dr_M("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_Supplier
                dr_M("EInvoiceAddressLine0_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine0_Buyer
                dr_M("EInvoiceAddressLine1_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine1_Buyer
                dr_M("EInvoiceAddressLine2_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine2_Buyer
                dr_M("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressPostalZone_Buyer
                dr_M("EInvoiceAddressCityName_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressCityName_Buyer


                dr_M("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_Buyer
                dr_M("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_Buyer
                dr_M("EInvoiceRegContactNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegContactNumber_Supplier
                dr_M("EInvoiceRegContactNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegContactNumber_Buyer

                ' The version is the one the run's e-invoice client reported when DoCalculate ran.
                dr_M("EInvoiceVersion") = paramMyAcCusCreditNoteM.EInvoiceVersion

                dr_M("AcEInvoiceDocumentTypeID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentTypeID
                dr_M("EInvoiceDocumentNumber") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber 'End-users can customize this line as needed.
                dr_M("EInvoiceValidationUUID_Original") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID_Original
                dr_M("EInvoiceCancelReason") = paramMyAcCusCreditNoteM.EInvoiceCancelReason
                dr_M("EInvoiceDate") = paramMyAcCusCreditNoteM.EInvoiceDate
                ' EInvoiceDateTime holds the document date with the import's time of day, as
                ' DoCalculate combined them.
                dr_M("EInvoiceDateTime") = paramMyAcCusCreditNoteM.EInvoiceDateTime
                dr_M("EInvoiceIssuerDigitalSignature") = paramMyAcCusCreditNoteM.EInvoiceIssuerDigitalSignature
                dr_M("AcEInvoiceCurrencyID") = paramMyAcCusCreditNoteM.AcEInvoiceCurrencyID
                dr_M("EInvoiceCurrencyRate") = paramMyAcCusCreditNoteM.EInvoiceCurrencyRate
                dr_M("AcEInvoiceBillingFrequencyID") = paramMyAcCusCreditNoteM.AcEInvoiceBillingFrequencyID

                If paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    dr_M("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    dr_M("EInvoiceBillingPeriodStartDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate
                End If

                If paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    dr_M("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    dr_M("EInvoiceBillingPeriodEndDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate
                End If

                dr_M("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusCreditNoteM.AcEInvoiceItemTaxTypeID_Document
                dr_M("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType
                dr_M("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                dr_M("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails
                dr_M("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax
                dr_M("EInvoiceTotalExcludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalExcludingTax
                dr_M("EInvoiceTotalIncludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalIncludingTax

                dr_M("EInvoiceTotalNetAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalNetAmount

                dr_M("EInvoiceTotalDiscountValue") = paramMyAcCusCreditNoteM.EInvoiceTotalDiscountValue
                dr_M("EInvoiceTotalFeeChargeAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalFeeChargeAmount
                dr_M("EInvoiceTotalTaxAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalTaxAmount
                ' The payable amount equals DocumentFinalAmount, as set by DoCalculate.
                dr_M("EInvoiceTotalPayableAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalPayableAmount
                dr_M("EInvoiceRoundingAmount") = paramMyAcCusCreditNoteM.EInvoiceRoundingAmount
                dr_M("AcEInvoicePaymentModeID") = paramMyAcCusCreditNoteM.AcEInvoicePaymentModeID
                dr_M("EInvoiceSupplierBankAccountNumber") = paramMyAcCusCreditNoteM.EInvoiceSupplierBankAccountNumber
                dr_M("EInvoicePaymentTerms") = paramMyAcCusCreditNoteM.EInvoicePaymentTerms

                dr_M("EInvoicePrePaymentAmount") = paramMyAcCusCreditNoteM.EInvoicePrePaymentAmount
                If paramMyAcCusCreditNoteM.EInvoicePrePaymentDate Is Nothing Then
                    dr_M("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    dr_M("EInvoicePrePaymentDate") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDate
                End If
                If paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    dr_M("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    dr_M("EInvoicePrePaymentDateTime") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime
                End If
                dr_M("EInvoicePrePaymentReferenceNumber") = paramMyAcCusCreditNoteM.EInvoicePrePaymentReferenceNumber
                dr_M("EInvoiceBillReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceBillReferenceNumber
                dr_M("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusCreditNoteM.EInvoiceIsShippingRecipientApplicable
                dr_M("EInvoiceIsBillingSameAsShipping") = paramMyAcCusCreditNoteM.EInvoiceIsBillingSameAsShipping
                dr_M("EInvoiceShippingRecipientName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientName
                dr_M("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine0
                dr_M("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine1
                dr_M("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine2
                dr_M("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressPostalZone
                dr_M("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressCityName
                dr_M("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                dr_M("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                dr_M("EInvoiceShippingRecipientTIN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientTIN
                dr_M("EInvoiceShippingRecipientRegNumber") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber
                dr_M("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientIsMalaysian
                dr_M("EInvoiceShippingRecipientRegType") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegType
                dr_M("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                dr_M("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                dr_M("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN
                dr_M("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                dr_M("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormReferenceNumber
                dr_M("EInvoiceIncoterms") = paramMyAcCusCreditNoteM.EInvoiceIncoterms
                dr_M("EInvoiceFreeTradeAgreement") = paramMyAcCusCreditNoteM.EInvoiceFreeTradeAgreement
                dr_M("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                dr_M("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                dr_M("EInvoiceAdditionalDiscountAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalDiscountAmount
                dr_M("EInvoiceAdditionalFeeAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalFeeAmount
                dr_M("EInvoiceOtherChargesIsEnabled") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesIsEnabled
                dr_M("EInvoiceOtherChargesAmount") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesAmount
                dr_M("EInvoiceOtherChargesReason") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesReason

                dr_M("EInvoiceSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionUUID
                dr_M("EInvoiceValidationUUID") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID

                If paramMyAcCusCreditNoteM.EInvoiceValidationDateTime Is Nothing Then
                    dr_M("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    dr_M("EInvoiceValidationDateTime") = paramMyAcCusCreditNoteM.EInvoiceValidationDateTime
                End If
                If paramMyAcCusCreditNoteM.EInvoiceValidationDate Is Nothing Then
                    dr_M("EInvoiceValidationDate") = DBNull.Value
                Else
                    dr_M("EInvoiceValidationDate") = paramMyAcCusCreditNoteM.EInvoiceValidationDate
                End If

                dr_M("EInvoiceValidationLink") = paramMyAcCusCreditNoteM.EInvoiceValidationLink
                dr_M("EInvoiceSubmissionDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentUUID
                dr_M("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                dr_M("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentIsRejected
                dr_M("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                dr_M("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                dr_M("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                dr_M("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails

                If paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    dr_M("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    dr_M("EInvoiceSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate
                End If

                dr_M("EInvoiceSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBy
                dr_M("EInvoiceSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBody

                If paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    dr_M("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    dr_M("EInvoiceSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate
                End If

                dr_M("EInvoiceSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBy
                dr_M("EInvoiceSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBody
                dr_M("EInvoiceSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseIsError
                dr_M("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                dr_M("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorCode
                dr_M("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorMessage
                dr_M("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorTarget
                dr_M("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorDetails

                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    dr_M("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    dr_M("EInvoiceGetSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate
                End If

                dr_M("EInvoiceGetSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBy
                dr_M("EInvoiceGetSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBody

                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    dr_M("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    dr_M("EInvoiceGetSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate
                End If

                dr_M("EInvoiceGetSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBy
                dr_M("EInvoiceGetSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBody
                dr_M("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseIsError
                dr_M("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                dr_M("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorCode
                dr_M("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage
                dr_M("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget
                dr_M("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails
                dr_M("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                dr_M("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount

                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    dr_M("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    dr_M("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If

                dr_M("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus
                dr_M("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                dr_M("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                dr_M("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                dr_M("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                dr_M("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                dr_M("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                dr_M("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                dr_M("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                dr_M("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                dr_M("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName

                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    dr_M("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    dr_M("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If

                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    dr_M("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    dr_M("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If

                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    dr_M("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    dr_M("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If

                dr_M("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                dr_M("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                dr_M("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                dr_M("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                dr_M("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus

                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    dr_M("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    dr_M("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If

                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    dr_M("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    dr_M("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If

                dr_M("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                dr_M("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID

                If paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    dr_M("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    dr_M("EInvoiceCancelRequestDate") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate
                End If

                dr_M("EInvoiceCancelRequestBy") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBy
                dr_M("EInvoiceCancelRequestBody") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBody

                If paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    dr_M("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    dr_M("EInvoiceCancelResponseDate") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate
                End If

                dr_M("EInvoiceCancelResponseBy") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBy
                dr_M("EInvoiceCancelResponseBody") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBody
                dr_M("EInvoiceCancelResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseIsError
                dr_M("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                dr_M("EInvoiceCancelResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorCode
                dr_M("EInvoiceCancelResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorMessage
                dr_M("EInvoiceCancelResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorTarget
                dr_M("EInvoiceCancelResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorDetails
                dr_M("EInvoiceProcessStamp") = paramMyAcCusCreditNoteM.EInvoiceProcessStamp
                dr_M("EInvoiceProcessName") = paramMyAcCusCreditNoteM.EInvoiceProcessName
                dr_M("EInvoiceProcessBy") = paramMyAcCusCreditNoteM.EInvoiceProcessBy

                If paramMyAcCusCreditNoteM.EInvoiceProcessStartDate Is Nothing Then
                    dr_M("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    dr_M("EInvoiceProcessStartDate") = paramMyAcCusCreditNoteM.EInvoiceProcessStartDate
                End If

                If paramMyAcCusCreditNoteM.EInvoiceProcessEndDate Is Nothing Then
                    dr_M("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    dr_M("EInvoiceProcessEndDate") = paramMyAcCusCreditNoteM.EInvoiceProcessEndDate
                End If

                dr_M("EInvoiceProcessLog") = paramMyAcCusCreditNoteM.EInvoiceProcessLog
                dr_M("EInvoiceSEPSelfServiceUrl") = paramMyAcCusCreditNoteM.EInvoiceSEPSelfServiceUrl

                dr_M("EInvoiceMatchType") = paramMyAcCusCreditNoteM.EInvoiceMatchType
                dr_M("EInvoiceMatchDocumentNo") = paramMyAcCusCreditNoteM.EInvoiceMatchDocumentNo
                ' The match fields are empty strings when no original invoice matched, never
                ' Nothing, so they are written without a DBNull check.
                dr_M("EInvoiceMatchReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceMatchReferenceNumber

                ' The header row joins its table before any line row is built.
                dt0.Rows.Add(dr_M)

                ' Lines are written in list order, so ItemNo 1 is added before ItemNo 2.
                For Each ItemDetail As ValbeRo.EldeNix.DynaMod.Models.AcCusCreditNoteD In paramMyAcCusCreditNoteD

                    Dim dr1 As DataRow = dt1.NewRow()

                    ' Each line's key is the GUID text DoCalculate created for it.
                    dr1("AcCusCreditNoteDID") = ItemDetail.AcCusCreditNoteDID
                    ' The header key ties the line to the header row added above, and both go into
                    ' the same transaction.
                    dr1("AcCusCreditNoteMID") = ItemDetail.AcCusCreditNoteMID
                    dr1("ItemNo") = ItemDetail.ItemNo
                    dr1("ItemDisplaySeq") = ItemDetail.ItemDisplaySeq
                    dr1("AcCompanyID") = ItemDetail.AcCompanyID
                    dr1("AcStockID") = ItemDetail.AcStockID
                    dr1("AcStockUOMID") = ItemDetail.AcStockUOMID
                    dr1("ItemUnitPrice") = ItemDetail.ItemUnitPrice
                    dr1("ItemQuantity") = ItemDetail.ItemQuantity
                    dr1("ItemGrossTotal") = ItemDetail.ItemGrossTotal
                    ' Strings that may be Nothing are turned into DBNull.Value explicitly, so the
                    ' column receives NULL. If returns Object here, so either value can be
                    ' assigned.
                    dr1("ItemDiscountType") = If(ItemDetail.ItemDiscountType Is Nothing, DBNull.Value, ItemDetail.ItemDiscountType)
                    dr1("ItemDiscountAmount") = ItemDetail.ItemDiscountAmount
                    dr1("ItemTotalPrice") = ItemDetail.ItemTotalPrice
                    dr1("ItemCurrencyRate") = ItemDetail.ItemCurrencyRate
                    dr1("ItemLocalGrossTotal") = ItemDetail.ItemLocalGrossTotal
                    dr1("ItemLocalDiscountAmount") = ItemDetail.ItemLocalDiscountAmount
                    dr1("ItemLocalTotalPrice") = ItemDetail.ItemLocalTotalPrice
                    dr1("ItemRemark1") = If(ItemDetail.ItemRemark1 Is Nothing, DBNull.Value, ItemDetail.ItemRemark1)
                    dr1("ItemRemark2") = If(ItemDetail.ItemRemark2 Is Nothing, DBNull.Value, ItemDetail.ItemRemark2)
                    dr1("MatchIsActive") = ItemDetail.MatchIsActive
                    dr1("MatchType") = If(ItemDetail.MatchType Is Nothing, DBNull.Value, ItemDetail.MatchType)
                    dr1("MatchDocumentNo") = If(ItemDetail.MatchDocumentNo Is Nothing, DBNull.Value, ItemDetail.MatchDocumentNo)
                    ' MatchItemNo is 0 on every line DoCalculate builds.
                    dr1("MatchItemNo") = ItemDetail.MatchItemNo
                    dr1("CreateBy") = If(ItemDetail.CreateBy Is Nothing, DBNull.Value, ItemDetail.CreateBy)
                    dr1("CreateDate") = If(ItemDetail.CreateDate Is Nothing, DBNull.Value, ItemDetail.CreateDate)
                    dr1("EditBy") = If(ItemDetail.EditBy Is Nothing, DBNull.Value, ItemDetail.EditBy)
                    dr1("EditDate") = If(ItemDetail.EditDate Is Nothing, DBNull.Value, ItemDetail.EditDate)
                    dr1("Stamp") = ItemDetail.Stamp
                    dr1("AcTaxID") = If(ItemDetail.AcTaxID Is Nothing, DBNull.Value, ItemDetail.AcTaxID)
                    dr1("ItemIsGSTInclusive") = ItemDetail.ItemIsGSTInclusive
                    dr1("ItemIsCapitalGoods") = ItemDetail.ItemIsCapitalGoods
                    dr1("ItemGSTPercent") = ItemDetail.ItemGSTPercent
                    dr1("ItemUnitPriceInput") = ItemDetail.ItemUnitPriceInput
                    dr1("ItemUnitPriceWithGST") = ItemDetail.ItemUnitPriceWithGST
                    dr1("ItemUnitPriceWithoutGST") = ItemDetail.ItemUnitPriceWithoutGST
                    dr1("ItemGrossTotalWithGST") = ItemDetail.ItemGrossTotalWithGST
                    dr1("ItemGrossTotalWithoutGST") = ItemDetail.ItemGrossTotalWithoutGST
                    dr1("ItemDiscountAmountWithGST") = ItemDetail.ItemDiscountAmountWithGST
                    dr1("ItemDiscountAmountWithoutGST") = ItemDetail.ItemDiscountAmountWithoutGST
                    dr1("ItemTotalPriceWithGST") = ItemDetail.ItemTotalPriceWithGST
                    dr1("ItemTotalPriceWithoutGST") = ItemDetail.ItemTotalPriceWithoutGST
                    dr1("ItemGSTAmount") = ItemDetail.ItemGSTAmount
                    dr1("ItemLocalGSTAmount") = ItemDetail.ItemLocalGSTAmount
                    dr1("ItemLocalGrossTotalWithGST") = ItemDetail.ItemLocalGrossTotalWithGST
                    dr1("ItemLocalGrossTotalWithoutGST") = ItemDetail.ItemLocalGrossTotalWithoutGST
                    dr1("ItemLocalDiscountAmountWithGST") = ItemDetail.ItemLocalDiscountAmountWithGST
                    dr1("ItemLocalDiscountAmountWithoutGST") = ItemDetail.ItemLocalDiscountAmountWithoutGST
                    dr1("ItemLocalTotalPriceWithGST") = ItemDetail.ItemLocalTotalPriceWithGST
                    dr1("ItemLocalTotalPriceWithoutGST") = ItemDetail.ItemLocalTotalPriceWithoutGST
                    dr1("AccountNoItem") = ItemDetail.AccountNoItem
                    dr1("AccountNoGST") = ItemDetail.AccountNoGST
                    dr1("AcAccountDepartmentID") = ItemDetail.AcAccountDepartmentID
                    dr1("AcAccountJobID") = ItemDetail.AcAccountJobID
                    dr1("AcTariffID") = If(ItemDetail.AcTariffID Is Nothing, DBNull.Value, ItemDetail.AcTariffID)
                    dr1("StockBarcode") = If(ItemDetail.StockBarcode Is Nothing, DBNull.Value, ItemDetail.StockBarcode)
                    dr1("ItemRemark3") = If(ItemDetail.ItemRemark3 Is Nothing, DBNull.Value, ItemDetail.ItemRemark3)

                    dr1("AcEInvoiceItemClassificationID") = If(ItemDetail.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, ItemDetail.AcEInvoiceItemClassificationID)
                    ' The description has no Nothing check, because DoCalculate fills it from a
                    ' string of at most 300 characters in both branches.
                    dr1("EInvoiceItemDescription") = ItemDetail.EInvoiceItemDescription
                    dr1("EInvoiceItemUnitPrice") = ItemDetail.EInvoiceItemUnitPrice
                    dr1("AcEInvoiceItemTaxTypeID") = ItemDetail.AcEInvoiceItemTaxTypeID
                    dr1("EInvoiceItemTaxRate") = ItemDetail.EInvoiceItemTaxRate
                    dr1("EInvoiceItemTaxAmount") = ItemDetail.EInvoiceItemTaxAmount
                    dr1("EInvoiceItemTaxExemptionDetails") = If(ItemDetail.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, ItemDetail.EInvoiceItemTaxExemptionDetails)
                    dr1("EInvoiceItemAmountExemptedFromTax") = ItemDetail.EInvoiceItemAmountExemptedFromTax
                    dr1("EInvoiceItemSubTotal") = ItemDetail.EInvoiceItemSubTotal
                    dr1("EInvoiceItemTotalExcludingTax") = ItemDetail.EInvoiceItemTotalExcludingTax
                    dr1("EInvoiceItemQuantity") = ItemDetail.EInvoiceItemQuantity
                    ' The measurement is the UOM ID cut to at most five characters.
                    dr1("EInvoiceItemMeasurement") = If(ItemDetail.EInvoiceItemMeasurement Is Nothing, DBNull.Value, ItemDetail.EInvoiceItemMeasurement)
                    dr1("EInvoiceItemDiscountRate") = ItemDetail.EInvoiceItemDiscountRate
                    dr1("EInvoiceItemDiscountAmount") = ItemDetail.EInvoiceItemDiscountAmount
                    dr1("EInvoiceItemFeeChargeRate") = ItemDetail.EInvoiceItemFeeChargeRate
                    dr1("EInvoiceItemFeeChargeAmount") = ItemDetail.EInvoiceItemFeeChargeAmount
                    dr1("EInvoiceItemProductTariffCode") = If(ItemDetail.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, ItemDetail.EInvoiceItemProductTariffCode)
                    dr1("AcEInvoiceItemOriginCountryID") = If(ItemDetail.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, ItemDetail.AcEInvoiceItemOriginCountryID)

                    ' Each row joins the line table in the Added state, which is the state Update
                    ' turns into an INSERT.
                    dt1.Rows.Add(dr1)
                Next
                ' The header is sent before the lines so no line reaches the table ahead of its
                ' header. If the lines' Update throws, the transaction is not committed and the
                ' header row is not kept either.
                myAcCusCreditNoteMAdapter.InsertCommand = myAcCusCreditNoteMCmdBulider.GetInsertCommand()
                ' Setting each InsertCommand explicitly gives a command object to which the
                ' transaction can be attached below.
                myAcCusCreditNoteDAdapter.InsertCommand = myAcCusCreditNoteDCmdBulider.GetInsertCommand()
                ' The connection is opened by hand because a transaction can begin only on an open
                ' connection.
                myDBConnection1.Open()
                Using myTrans As SqlClient.SqlTransaction = myDBConnection1.BeginTransaction()
                    ' SqlClient requires each command run on a connection with a pending local
                    ' transaction to carry that transaction, so both insert commands get it before
                    ' Update.
                    myAcCusCreditNoteMAdapter.InsertCommand.Transaction = myTrans
                    myAcCusCreditNoteDAdapter.InsertCommand.Transaction = myTrans
                    ' Update sends one INSERT per Added row: one for the header, then one per
                    ' line.
                    myAcCusCreditNoteMAdapter.Update(dt0)
                    myAcCusCreditNoteDAdapter.Update(dt1)
                    ' Commit is reached only after both Update calls have returned. Disposing the
                    ' transaction without it rolls back both inserts.
                    myTrans.Commit()
                End Using
            End Using

            ' True means header and lines are stored together, so DoPostingTransaction can post
            ' the document by its key.
            myResult = True
        Catch ex As Exception
            ' Only the message text is passed back. DoSyncData wraps it in a new exception.
            paramError = ex.Message
            myResult = False

        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' This posts an already saved document through a stored procedure. It returns False with the
    ''' exception text if the call fails.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramError As String) As Boolean
        ' Stays False unless the procedure runs without raising an error.
        Dim myResult As Boolean = False

        Try
            ' Posting uses a connection of its own, separate from the one the save used.
            Using myDBConnection1 As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                myDBConnection1.Open()

                ' The procedure is called through an EXEC text command with one parameter, the
                ' header key.
                Dim cmm As New SqlClient.SqlCommand("EXEC pfPostCusCreditNoteEInvoice @AcCusCreditNoteMID", myDBConnection1)
                ' Text is the command type because the command is an EXEC statement, not a bare
                ' procedure name.
                cmm.CommandType = CommandType.Text
                ' Posting may take up to 600 seconds, ten minutes, before the command times out.
                cmm.CommandTimeout = 600
                ' The key passed is the header ID just inserted, which is the sheet's Document
                ' Number.
                cmm.Parameters.AddWithValue("AcCusCreditNoteMID", paramMyAcCusCreditNoteM.AcCusCreditNoteMID)

                ' The affected-row count is not used. Success means only that no exception was
                ' raised.
                cmm.ExecuteNonQuery()

                myDBConnection1.Close()
            End Using

            myResult = True
        Catch ex As Exception
            ' The message reaches DoSyncData, which throws it and ends the run with the document
            ' saved but not posted.
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' These are the columns a sheet must have to pass validation, including every column the
    ''' run reads later, so a sheet lacking one goes to Error instead of ending the run.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        ' Clear runs first, so each run starts from exactly these names.
        With FExpectedColumnList
            .Clear()
            ' Document Date, Document Number, Customer ID and Currency Rate are read for every
            ' header.
            .Add("Document Date")
            .Add("Document Number")
            .Add("Customer ID")
            .Add("Currency Rate")
            .Add("CompanyName")
            .Add("SEQ")

            ' The line columns follow. DoSyncData and DoCalculate read each of them for every
            ' line.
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
            ' TERMS also passes when the sheet header reads Terms, because lookup of a column by
            ' name ignores case when no exact match exists.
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
    ''' This returns True only when every expected column exists in the first table. It lists each
    ''' missing name in paramColumnsNotFound, and it returns False if the dataset or its first table
    ''' is missing.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        ' Starts False, so an exception from a missing dataset or table leaves the result False.
        Dim bIsValid As Boolean = False

        Try
            Dim columnCount As Integer = 0

            ' Every expected name is checked, not just up to the first miss, so one message can
            ' list them all.
            For Each expectedCol As String In FExpectedColumnList
                ' IndexOf returns -1 for a name not among the table's columns. A Nothing dataset
                ' or an empty Tables collection throws here instead and is caught below.
                If dsExcelImported.Tables(0).Columns.IndexOf(expectedCol) < 0 Then
                    columnCount += 1
                    ' Names are appended in list order. With two of the 23 expected names missing,
                    ' the list holds those two names and the count is 2.
                    paramColumnsNotFound.Add(expectedCol)
                End If
            Next

            ' Only a count of 0 makes the sheet valid. Any other count returns False.
            If columnCount = 0 Then
                bIsValid = True
            Else
                bIsValid = False
            End If

        Catch ex As Exception
            bIsValid = False
        End Try

        Return bIsValid
    End Function

End Class
