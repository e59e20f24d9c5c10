Imports System.Data.SqlClient

''' <summary>
''' Import task for customer debit notes. Each file matching the mask in ImportPath is checked for
''' required columns, then for known locations and customers. Each document number not yet in the
''' database is built, saved and posted on its own, and the file is then copied to the Processed
''' subfolder. Documents that already exist are skipped, not updated, so a file can be run again
''' without duplicating notes already saved.
''' </summary>
Public Class SmartIntegrationTaskRun_DORVITIA_IMPORT_CUS_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Replaced at the start of every run with a new connection on the task's connection string. It
    ''' is passed unopened to SmartCompanySystemSetting and to each AcCustomer built in DoCalculate.
    ''' The save and post steps open their own connections instead.
    ''' </summary>
    Private myConnection As New SqlClient.SqlConnection
    Private colNameDocNumOri As String = "Document Number Original"
    ''' <summary>
    ''' Column names every imported sheet must contain. It is filled by DoInit_ExpectedColumnList
    ''' and read by IsValidExcelColumns; extra columns in the sheet are allowed.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' Set by DoCalculate when a date or amount of the note does not convert.
    ''' </summary>
    Private isHasError As Boolean = False

    ''' <summary>
    ''' Adds nothing of its own. The trigger method is handed to the base implementation unchanged,
    ''' so any behaviour that depends on how the run was triggered lives there rather than in this
    ''' task.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()
        ' MyBase.New has already returned by this point, so any code in the base constructor runs
        ' before AcIntegrationTaskMID holds this task's value.
        Me.AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.DORVITIA_IMPORT_CUS_DEBIT_NOTE
    End Sub

    ''' <summary>
    ''' Processes every matching file in name order. Any exception inside the loop ends the run at
    ''' the outer handler. This includes the ones thrown when a document fails to build, save or
    ''' post. Notes already saved and posted stay, and the file in progress is left in the import
    ''' folder.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base work runs first, ahead of the column list, the connection and the settings
        ' objects set up below, so none of that setup has happened yet while it runs.
        MyBase.DoSyncData()

        Dim currentDateTimeString = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim paramAllRecordCount As Integer = 0
        Dim currentRecordCount As Integer = 0
        Dim currentSyncSource = String.Empty

        ' Must run before the file loop, because IsValidExcelColumns checks each file against this
        ' list.
        Me.DoInit_ExpectedColumnList()

        ' The field is swapped for a new, unopened connection, so the company settings and every
        ' customer read in this run use the task's current connection string.
        myConnection = New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)

        ' Built once and shared by every document in every file of this run. Company settings and
        ' the e-invoice client version are therefore read once at the start, not per document.
        Dim companySetting As New SmartCompanySystemSetting(Me.AcCompanyID, myConnection)
        ' Built before the Try, as companySetting is, so an exception from either constructor is
        ' not handled by the catch at the end of this method. The client gets the connection
        ' settings object rather than the SqlConnection, and DoCalculate reads only its
        ' EInvoiceVersion.
        Dim eInvoiceApiClient = New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, Me.myDBConnection)

        Try

            ' FoundError gathers every file-level and document-level problem of the run. It is set
            ' in several places and never cleared inside the loop, and after the loop it alone
            ' decides whether the run ends as Success or Failed.
            Dim FoundError As Boolean = False

            Dim newSmartIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            ' Used only for the progress text. currentFileCount numbers files from 1, and
            ' allFileCount is the total found by the search below.
            Dim currentFileCount As Integer = 0
            Dim allFileCount As Integer = 0

            ' ImportPath is the folder scanned, and FileFormatFileName is the search mask applied
            ' to it.
            Dim DirPath As String = ImportPath
            Dim DirMask As String = Me.FileFormatFileName

            ' Set up the directories
            Dim dirError As String = IO.Path.Combine(DirPath, "Error")
            ' Both folders sit inside the import folder. The file search below is
            ' TopDirectoryOnly, so files already moved into Error or Processed are not picked up
            ' again.
            Dim dirProcessed = IO.Path.Combine(DirPath, "Processed")

            ' Retrieve files from the directory with the specified mask
            Dim fileArray As String() = IO.Directory.GetFiles(DirPath, DirMask, IO.SearchOption.TopDirectoryOnly)

            ' The default string sort gives a repeatable order, so files named with a sortable
            ' prefix are imported in that order.
            Array.Sort(fileArray)

            ' When the search finds nothing, the count is 0 and the loop body never runs.
            ' FoundError then stays False, and the run ends as Success with an empty bar.
            allFileCount = fileArray.Length

            ' The bar moves one step per file, not per document.
            pbarMaster.Properties.Maximum = allFileCount
            ' Reset to 0 at the start of every run, so the bar starts empty even after an earlier
            ' run filled it.
            pbarMaster.Position = 0

            ' Process each file
            For Each currentFilePath As String In fileArray

                ' Reset per file because the location and customer checks below test this value.
                ' Without the reset, one file with an unknown location would make every later file
                ' skip its import.
                Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
                ' The per-file flag that keeps a file in the import folder after its copy to
                ' Processed. Declaring it inside the loop gives every file a fresh False.
                Dim isSkipFile As Boolean = False

                ' Counting starts at 1 for the first file, so the label reads "[1/3 files]" for
                ' the first of three.
                currentFileCount += 1
                currentRecordCount += 1

                ' The "n0" format adds the current culture's group separators, so 1234 files show
                ' as "1,234" under an English culture.
                Me.lblProgress.Text = $"Processing file: {currentFilePath} [{currentFileCount.ToString("n0")}/{allFileCount.ToString("n0")} files]"
                Me.DoAddLog(Me.lblProgress.Text)

                ' The bar moves on as each file starts, not when it finishes. With four files,
                ' starting the third puts the bar at 3 of 4.
                pbarMaster.Position += 1

                ' The loop runs on the UI thread. DoEvents lets the progress label and bar
                ' repaint, and it also lets other queued UI events run in the middle of an import.
                Application.DoEvents()

                ' Collects only the text of an invalid-column report, which reaches the log as one
                ' block.
                Dim excelData As New System.Text.StringBuilder
                Dim proceed As Boolean = False

                ' A new reader is made for each file, so no dataset from an earlier file can carry
                ' over into this one.
                Dim objSmartExcelFile As SmartExcelLib = New SmartExcelLib
                objSmartExcelFile.DoImportFile(currentFilePath, True)

                ' DatasetForProcessing may be Nothing or hold no tables. Both cases are handled by
                ' the checks below and by IsValidExcelColumns.
                Dim ds As DataSet = objSmartExcelFile.DatasetForProcessing
                Dim dt As DataTable

                ' When the reader gives no dataset or no tables, nothing is trimmed.
                ' IsValidExcelColumns then returns False through its own handler, so the file goes
                ' to the Error folder with an empty list of missing columns.
                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        ' Every later step of this import reads only the first table. Other sheets
                        ' or tables in the dataset are ignored.
                        dt = ds.Tables(0)
                        ' Only these text columns are trimmed, so that later lookups, Distinct and
                        ' the document filter treat "C001 " and "C001" as one value. Date and
                        ' numeric columns are left as read, and blank (DBNull) cells are skipped.
                        Dim columnsToTrim As String() = New String() {"Document Number", "Customer ID", "CompanyName", "Salesman ID", "TERMS", "Document Reference", "Document Remark",
                                                                       "Location ID", "Stock ID", "Item Remark 1", "UOM ID", "Classification"}

                        ' Every row is visited once for each of the 12 names. Names the sheet
                        ' lacks are skipped by Contains, so a sheet missing a column is still
                        ' trimmed on the rest and is then rejected by the column check.
                        For Each row As DataRow In dt.Rows
                            For Each columnName As String In columnsToTrim
                                If dt.Columns.Contains(columnName) AndAlso Not IsDBNull(row(columnName)) Then
                                    ' The trimmed text is written back into the same row. Every
                                    ' later DataView, Distinct and lookup over ds.Tables(0)
                                    ' therefore sees the trimmed value.
                                    row(columnName) = row(columnName).ToString().Trim()
                                End If
                            Next
                        Next
                    End If
                End If

                ' Filled by IsValidExcelColumns through its ByRef parameter. It must be a live
                ' list, because that method adds to it.
                Dim ColumnsNotFouund As New List(Of String)
                ' Only missing columns fail this check. A failing file is moved to Error and
                ' skipped, and it sets FoundError, so the run ends as Failed.
                If Me.IsValidExcelColumns(ds, ColumnsNotFouund) = False Then

                    ' The same heading goes to the run log through excelData and to SyncErrorLog,
                    ' which collects errors from every file of the run.
                    excelData.AppendLine()
                    excelData.AppendLine($"Invalid File Format: {currentFilePath}{vbCrLf}" & "Columns must exists for:")

                    Me.SyncErrorLog.AppendLine()
                    Me.SyncErrorLog.AppendLine($"Invalid File Format: {currentFilePath}{vbCrLf}" & "Columns must exists for:")
                    For Each item In ColumnsNotFouund
                        excelData.AppendLine($"{item}")
                        Me.SyncErrorLog.AppendLine($"{item}")
                    Next

                    ' The heading and every missing column name reach the log as one entry.
                    DoAddLog(excelData.ToString)

                    ' The Error folder is created on first use.
                    If Not IO.Directory.Exists(dirError) Then
                        IO.Directory.CreateDirectory(dirError)
                    End If

                    Try
                        ' Copies and then deletes, with overwrite, so an earlier file of the same
                        ' name in Error is replaced. If the copy fails, the delete never runs and
                        ' the file stays in the import folder to be read again next run. If only
                        ' the delete fails, the file ends up in both places.
                        IO.File.Copy(currentFilePath, IO.Path.Combine(dirError, IO.Path.GetFileName(currentFilePath)), True)
                        IO.File.Delete(currentFilePath)
                    Catch ex As Exception
                        ' A failed move is only recorded. FoundError is still set below, so the
                        ' run ends as Failed whether or not the move worked.
                        Me.SyncErrorLog.AppendLine($"Failed to move file to {dirError}. {ex.Message}")
                    End Try

                    ' SyncStatus is left alone here. Setting FoundError is enough, because the
                    ' status at the end of the run comes from FoundError.
                    FoundError = True
                    ' Skips every later step for this file, including the location and customer
                    ' checks, and goes on to the next file.
                    Continue For
                End If

                ' Tables(0) can be read safely here, because IsValidExcelColumns returns True only
                ' after reading Tables(0) without error.
                Dim dvLocation As New DataView(ds.Tables(0))
                ' With one column kept, ToTable(True, ...) drops every other column, and the rows
                ' left are the unique location values.
                Dim ColumnsToKeepLoc As String() = New String() {"Location ID"}
                ' Distinct location IDs, so each location is looked up once however many lines use
                ' it. For example, 200 lines over 3 locations make 3 lookups.
                Dim dtLocation As DataTable = dvLocation.ToTable(True, ColumnsToKeepLoc)
                'Generate new datatable
                Dim invalidLocation As New System.Text.StringBuilder
                ' The loop does not stop at the first unknown location, so the log lists every
                ' missing one for the file in a single run.
                For Each dr As DataRow In dtLocation.Rows
                    ' A blank cell comes through ToString as an empty string and is looked up like
                    ' any other ID.
                    Dim locationID As String = dr("Location ID").ToString
                    If Not SmartIntegrationLib.IsLocationExists(locationID, myDBConnection) Then
                        DoAddLog(String.Format("Location ID: {0} not found.", locationID))
                        invalidLocation.AppendLine(String.Format("Location ID: {0} not found.", locationID))
                        ' SyncStatus is set rather than FoundError, so the loop goes on checking
                        ' the remaining locations. The status becomes FoundError at the end of
                        ' this file.
                        Me.SyncStatus = SyncStatusEnum.Failed
                    End If
                Next
                ' When a location or customer is unknown, the file is neither moved nor deleted.
                ' It stays in the import folder and is read again on the next run, and no notes
                ' are created from it.
                If Me.SyncStatus <> SyncStatusEnum.Failed Then

                    ' Reached only when every location in the file is known. A file with a bad
                    ' location therefore does not report its unknown customers in the same run.
                    Dim dataView2 As New DataView(ds.Tables(0))
                    Dim ColumnsToKeepCust As String() = New String() {"Customer ID"}
                    Dim dtCustomer As DataTable = dataView2.ToTable(True, ColumnsToKeepCust)
                    'Generate new datatable
                    Dim invalidCustomer As New System.Text.StringBuilder
                    For Each dr As DataRow In dtCustomer.Rows
                        ' As with locations, a blank cell becomes an empty string and is checked
                        ' like any other ID.
                        Dim checkCustomerID As String = dr("Customer ID").ToString
                        If Not SmartIntegrationLib.IsExists_AcCustomerID(checkCustomerID, myDBConnection) Then
                            DoAddLog(String.Format("Customer ID: {0} not found.", checkCustomerID))
                            invalidCustomer.AppendLine(String.Format("Customer ID: {0} not found.", checkCustomerID))
                            ' Like the location loop, this keeps going so that every unknown
                            ' customer in the file is listed. The failure reaches FoundError at
                            ' the end of the file.
                            Me.SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next

                    ' From here on every location and customer in the file is known, so the notes
                    ' built below refer only to known IDs of those two kinds.
                    If Me.SyncStatus <> SyncStatusEnum.Failed Then

                        ' Field(Of String) requires these columns to be read as text. A
                        ' numeric-typed column raises InvalidCastException here, which ends the
                        ' whole run. Blank cells come through as Nothing and are part of the list
                        ' passed on.
                        Dim tmpListSalesman As List(Of String) = (From row As DataRow In ds.Tables(0).Rows Select row.Field(Of String)("Salesman ID")).Distinct.ToList
                        ' Runs before any note is built, so every salesman and term ID in the file
                        ' has gone through DoAddSalesmans and DoAddTerms before a note refers to
                        ' it.
                        SmartIntegrationLib.DoAddSalesmans(tmpListSalesman, myDBConnection)
                        ' Terms follow the same rule as salesmen. The column must come through as
                        ' text, and blank cells give Nothing in the list.
                        Dim tmpListAcTerm As List(Of String) = (From row As DataRow In ds.Tables(0).Rows Select row.Field(Of String)("TERMS")).Distinct.ToList
                        ' The list is distinct, so three lines with terms "30D", "30D" and "COD"
                        ' pass two entries to DoAddTerms.
                        SmartIntegrationLib.DoAddTerms(tmpListAcTerm, myDBConnection)


                        ' One entry per distinct Document Number. All spreadsheet rows with that
                        ' number become one note.
                        Dim tmpListSalesOrderMIDs As List(Of String) = (From row As DataRow In ds.Tables(0).Rows Select row.Field(Of String)("Document Number")).Distinct.ToList
                        ' The total and the running count appear only in the progress text.
                        ' Skipped and existing documents are counted as well.
                        Dim cntImportTotal As Integer = tmpListSalesOrderMIDs.Count
                        Dim cntImportCurrent As Integer = 0

                        ' Each document is built, saved and posted before the next one starts, so
                        ' an error part way through leaves earlier documents complete.
                        For Each currentDocNo As String In tmpListSalesOrderMIDs 'to loop through document by document
                            ' Counted before the existence check, so the running number advances
                            ' for skipped documents too.
                            cntImportCurrent += 1
                            ' With five documents, the second one shows as "[2/5 documents]".
                            Me.lblProgress.Text = $"Processing document: {currentDocNo} [{cntImportCurrent.ToString("n0")}/{cntImportTotal.ToString("n0")} documents]"
                            Me.DoAddLog(Me.lblProgress.Text)
                            Application.DoEvents()

                            ' An existing note is skipped, not updated. Corrected lines in a
                            ' re-imported file therefore never reach a note that was already
                            ' saved.
                            If Not SmartIntegrationLib.IsExists_AcCusDebitNoteMID(currentDocNo, myDBConnection) Then  'insert new data
                                DoAddLog(String.Format("Creating New Document: {0}", currentDocNo))
                                Application.DoEvents()

                                ' A fresh view over the whole first table for each document. Its
                                ' filter is set below to this document's rows.
                                Dim dvUpdateData As New DataView(ds.Tables(0))
                                Dim args As New SymeTra("[Document Number] = @DocumentNumber#s")
                                ' The document number goes in through SetParameter, not by pasting
                                ' it into the filter text in this code.
                                args.SetParameter("DocumentNumber", currentDocNo, True)
                                ' The same filter string is applied again to the detail view
                                ' below, so header and lines are taken from the same spreadsheet
                                ' rows.
                                dvUpdateData.RowFilter = args.GenerateScript(False)
                                ' Only header-level columns are kept. All ten are in the expected
                                ' column list, so the column check has already made sure they
                                ' exist.
                                Dim ColumnsToKeepAgg As String() = New String() {"Document Date", "Document Number", "Customer ID", "CompanyName", "Salesman ID", "TERMS", "Document Reference", "Document Remark", "Location ID", "Document Number Original"}
                                ' ToTable(False, ...) keeps one row per spreadsheet line, with the
                                ' header values repeated on each line.
                                Dim distinctData As DataTable = dvUpdateData.ToTable(False, ColumnsToKeepAgg)

                                ' Use LINQ to group by and then get the first item from each group
                                Dim distinctDataTable = distinctData.AsEnumerable() _
                                          .GroupBy(Function(row) New With {
                                                        Key .DocumentDate = row("Document Date"),
                                                        Key .DocumentNumber = row("Document Number")
                                                    }) _
                                          .Select(Function(grp) grp.First())

                                ' Convert the result back to a DataTable
                                distinctData = distinctDataTable.CopyToDataTable()

                                ' All rows here share the document number, so the grouping above
                                ' leaves one row per distinct Document Date. More than one row
                                ' means the same number carries two dates. For example, three
                                ' lines where two share one date and the third has another give
                                ' two groups, and the document is skipped. Other header columns
                                ' that differ between lines are not checked; the first line of the
                                ' group supplies them. When the filter matches no rows,
                                ' CopyToDataTable throws and the run ends.
                                If distinctData.Rows.Count > 1 Then
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    ' The document is skipped and no note is created. The message
                                    ' goes to the run log only, not to SyncErrorLog.
                                    DoAddLog(String.Format("Record skipped due to Duplicate Document Number within the Excel: {0}", currentDocNo))
                                    DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                    Application.DoEvents()
                                    ' FoundError is never cleared inside the file loop. Once set,
                                    ' the run ends as Failed; isSkipFile keeps only this file in
                                    ' the import folder after its copy to Processed.
                                    FoundError = True
                                    isSkipFile = True
                                Else
                                    ' Runs exactly once, since the check above leaves a single
                                    ' header row.
                                    For Each dr As DataRow In distinctData.Rows
                                        ' These header values are read here only for the log.
                                        ' DoCalculate reads the same row again on its own.
                                        Dim DocDate As String = dr("Document Date").ToString
                                        Dim CustomerID As String = dr("Customer ID").ToString
                                        Dim SalesID As String = dr("Salesman ID").ToString
                                        Dim AcTermID As String = dr("TERMS").ToString
                                        Dim DocRef As String = dr("Document Reference").ToString
                                        Dim DocRem As String = dr("Document Remark").ToString
                                        ' Read as it stands, because Document Number Original is
                                        ' not among the trimmed columns, so any surrounding spaces
                                        ' are kept.
                                        Dim DocNoOri As String = dr("Document Number Original").ToString


                                        ' The header values are logged one per entry, before the
                                        ' entries for the lines.
                                        DoAddLog(String.Format("Document Date: {0}", DocDate))
                                        DoAddLog(String.Format("Customer ID : {0}", CustomerID))
                                        DoAddLog(String.Format("Salesman ID : {0}", SalesID))
                                        DoAddLog(String.Format("AcTerm ID : {0}", AcTermID))
                                        DoAddLog(String.Format("Document Reference : {0}", DocRef))
                                        DoAddLog(String.Format("Document Remark : {0}", DocRem))
                                        DoAddLog(String.Format("Document Number Original : {0}", DocNoOri))
                                        Application.DoEvents()

                                        ' A second view with the same filter, this time keeping
                                        ' the line-level columns.
                                        Dim dtUpdateData As New DataView(ds.Tables(0))
                                        dtUpdateData.RowFilter = args.GenerateScript(False)
                                        ' All eleven line columns are in the expected list, so
                                        ' they exist once the column check has passed.
                                        Dim ColumnsToKeep As String() = New String() {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "Tax", "TaxInclusive", "TaxAmt", "Amount", "Classification"}
                                        ' Every matching spreadsheet row becomes one line, in
                                        ' sheet order. Repeated lines are kept, not merged.
                                        Dim distinctDataDetail As DataTable = dtUpdateData.ToTable(False, ColumnsToKeep)

                                        ' Numbers lines only in the log. DoCalculate keeps its own
                                        ' counter from 1 in the same sheet order, so the logged
                                        ' numbers match the stored ItemNo.
                                        Dim itemNo As Integer = 0
                                        For Each drDetail As DataRow In distinctDataDetail.Rows

                                            itemNo = itemNo + 1
                                            Dim StockID = drDetail("Stock ID").ToString
                                            Dim UOMID = drDetail("UOM ID").ToString
                                            Dim ItemRemark As String = drDetail("Item Remark 1").ToString
                                            Dim Quantity As Decimal = 0
                                            Dim UnitPrice As Decimal = 0
                                            Dim Discount As Decimal = 0
                                            ' Read as text and used only in the log entry below.
                                            Dim Tax As String = drDetail("Tax").ToString
                                            Dim TaxInclusive As Integer = 0
                                            Dim TaxAmount As Decimal = 0
                                            Dim Amount As Decimal = 0
                                            Dim Classification As String = drDetail("Classification").ToString

                                            ' A blank cell gives an empty string through ToString
                                            ' and keeps the default of 0. Text that is not a
                                            ' number makes Convert throw FormatException; its
                                            ' message is logged, and DoCalculate, which parses the
                                            ' same cells again, fails the note on it.
                                            Try
                                            ' The conversions run in this order: TaxInclusive,
                                            ' TaxAmt, Quantity, Unit Price, Discount, Amount. When
                                            ' one throws, the rest are skipped and keep 0, so a
                                            ' bad Quantity also logs Unit Price, Discount and
                                            ' Amount as 0.
                                            If Not String.IsNullOrEmpty(drDetail("TaxInclusive").ToString) Then
                                                ' Convert.ToInt32 rounds a numeric cell to the
                                                ' nearest even integer at the midpoint, so 0.5 gives
                                                ' 0 and 1.5 gives 2. Text such as "1.5" throws
                                                ' FormatException instead.
                                                TaxInclusive = Convert.ToInt32(drDetail("TaxInclusive"))
                                            End If
                                            If Not String.IsNullOrEmpty(drDetail("TaxAmt").ToString) Then
                                                TaxAmount = Convert.ToDecimal(drDetail("TaxAmt"))
                                            End If
                                            If Not String.IsNullOrEmpty(drDetail("Quantity").ToString) Then
                                                Quantity = Convert.ToDecimal(drDetail("Quantity"))
                                            End If
                                            If Not String.IsNullOrEmpty(drDetail("Unit Price").ToString) Then
                                                UnitPrice = Convert.ToDecimal(drDetail("Unit Price"))
                                            End If
                                            If Not String.IsNullOrEmpty(drDetail("Discount").ToString) Then
                                                Discount = Convert.ToDecimal(drDetail("Discount"))
                                            End If
                                            If Not String.IsNullOrEmpty(drDetail("Amount").ToString) Then
                                                ' Amount is parsed only so it can be logged. The
                                                ' stored amounts are recomputed from price, quantity
                                                ' and discount in DoCalculate.
                                                Amount = Convert.ToDecimal(drDetail("Amount"))
                                            End If
                                            Catch exLog As Exception
                                                ' Only the message is logged, without the document
                                                ' number. The progress and header entries just
                                                ' before it show which document it belongs to.
                                                DoAddLog(exLog.Message)
                                            End Try

                                            DoAddLog(String.Format("   Item No: {0}", itemNo.ToString))
                                            DoAddLog(String.Format("   Stock ID: {0}", StockID))
                                            DoAddLog(String.Format("   UOM ID: {0}", UOMID))
                                            DoAddLog(String.Format("   Item Remark 1 : {0}", ItemRemark))
                                            ' This formatting affects the log only. A quantity of
                                            ' 2.4 is logged as "2" while the stored quantity keeps
                                            ' its decimals.
                                            DoAddLog(String.Format("   Quantity : {0}", Quantity.ToString("N0")))
                                            ' Shown with two decimals in the current culture's
                                            ' format, so 12.5 appears as "12.50".
                                            DoAddLog(String.Format("   Unit Price : {0}", UnitPrice.ToString("N2")))
                                            DoAddLog(String.Format("   Discount : {0}", Discount.ToString("N2")))
                                            DoAddLog(String.Format("   Tax : {0}", Tax))
                                            DoAddLog(String.Format("   TaxAmt : {0}", TaxAmount.ToString("N2")))
                                            DoAddLog(String.Format("   Amount : {0}", Amount.ToString("N2")))
                                            DoAddLog(String.Format("   Classification : {0}", Classification))

                                            Application.DoEvents()
                                        Next

                                        ' New, empty models for each document. DoCalculate
                                        ' replaces them when it succeeds.
                                        Dim mySmartAcc_AcCusDebitNoteM As New SmartAcc.DynaMod.Models.AcCusDebitNoteM
                                        Dim mySmartAcc_AcCusDebitNoteD As New List(Of SmartAcc.DynaMod.Models.AcCusDebitNoteD)
                                        ' Receives the exception message when DoCalculate returns
                                        ' False.
                                        Dim ErrMsg As String = String.Empty
                                        ' A False result is turned into an exception so that the
                                        ' outer handler stops the run. Notes saved earlier from
                                        ' this file stay. A date or amount that does not convert
                                        ' skips only this note, as a duplicate document number
                                        ' does, and goes to the error log.
                                        If Not DoCalculate(distinctData, distinctDataDetail, mySmartAcc_AcCusDebitNoteM,
                                                           mySmartAcc_AcCusDebitNoteD, companySetting, eInvoiceApiClient, ErrMsg) Then
                                            ' A failure that is not a conversion error becomes a
                                            ' new exception. The outer handler adds its message to
                                            ' SyncErrorLog and ends the run.
                                            If Not isHasError Then Throw New Exception(ErrMsg)
                                            ' isHasError is a field shared by every note of the
                                            ' run, so it is cleared as soon as it is read.
                                            ' Otherwise a later failure of another kind would be
                                            ' taken for a conversion error and skipped instead of
                                            ' ending the run.
                                            isHasError = False
                                            DoAddLog(ErrMsg)
                                            ' Unlike the duplicate-date skip, this goes to
                                            ' SyncErrorLog with the document number in front, for
                                            ' example "DN001: " followed by the message.
                                            Me.SyncErrorLog.AppendLine(String.Format("{0}: {1}", currentDocNo, ErrMsg))
                                            FoundError = True
                                            ' The file stays in the import folder after its copy
                                            ' to Processed. On the next run the notes already
                                            ' saved are skipped as existing, and this note is
                                            ' tried again.
                                            isSkipFile = True
                                            ' Continue For acts on the innermost loop, the
                                            ' single-row header loop, so control moves straight on
                                            ' to the next document number.
                                            Continue For
                                        End If

                                        Me.lblProgress.Text = $"Saving document: {currentDocNo}..."
                                        Me.DoAddLog(Me.lblProgress.Text)
                                        Application.DoEvents()

                                        ' Receives the message of any failure while saving.
                                        Dim DBErrorMsg As String = String.Empty
                                        ' Save and post are separate steps on separate
                                        ' connections. A note saved here stays saved if posting
                                        ' fails. A later run skips it as existing, so this task
                                        ' does not post it again.
                                        If Not DoSaveToDatabase(mySmartAcc_AcCusDebitNoteM, mySmartAcc_AcCusDebitNoteD, DBErrorMsg, distinctData) Then
                                            ' A save failure ends the whole run through the outer
                                            ' handler. The transaction in DoSaveToDatabase leaves
                                            ' no part of this note written.
                                            Throw New Exception(DBErrorMsg)
                                        End If

                                        Me.lblProgress.Text = $"Posting document: {currentDocNo}..."
                                        Me.DoAddLog(Me.lblProgress.Text)
                                        Application.DoEvents()

                                        ErrMsg = String.Empty
                                        ' Posting needs the saved rows, so it runs only after the
                                        ' save has returned True.
                                        If Not DoPostingTransaction(mySmartAcc_AcCusDebitNoteM, ErrMsg) Then
                                            ' A posting failure also ends the run, and the note
                                            ' stays saved but not posted, as the comment above the
                                            ' save explains.
                                            Throw New Exception(ErrMsg)
                                        End If

                                    Next
                                End If
                            Else
                                ' Existing documents do not set FoundError. A file whose notes are
                                ' all present is still deleted after the copy to Processed, unless
                                ' a document of this file was skipped above.
                                DoAddLog(String.Format("Record skipped due to Document already exists: {0}", currentDocNo))
                                Application.DoEvents()
                            End If
                        Next

                        'move to processed folder
                        If Not IO.Directory.Exists(dirProcessed) Then
                            ' Created on first use, like the Error folder.
                            IO.Directory.CreateDirectory(dirProcessed)
                        End If

                        Try
                            ' The copy always runs, with overwrite. The original is deleted only
                            ' when no duplicate-date document was found in this file. If the
                            ' copy throws, the delete is not reached and the file stays in the
                            ' import folder.
                            IO.File.Copy(currentFilePath, IO.Path.Combine(dirProcessed, IO.Path.GetFileName(currentFilePath)), True)
                            If isSkipFile = False Then
                                ' isSkipFile is True after a duplicate-date document or a note
                                ' whose date or amount did not convert. In both cases the file
                                ' stays in the import folder as well as in Processed.
                                IO.File.Delete(currentFilePath)
                            End If
                        Catch ex As Exception
                            ' The message goes to the run log and to SyncErrorLog.
                            DoAddLog(ex.Message)
                            Me.SyncErrorLog.AppendLine($"Failed to move file to {dirProcessed}. {ex.Message}")
                            ' Failed here reaches FoundError through the check at the end of this
                            ' file.
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Application.DoEvents()
                            ' Handle the error during file copy or deletion
                        End Try

                    Else
                        ' Unknown customers reach SyncErrorLog only here, after the loop. The file
                        ' is neither moved nor deleted.
                        Me.SyncErrorLog.Append(invalidCustomer.ToString)
                    End If 'end Invalid Customer Code
                Else
                    ' Unknown locations are reported the same way. Customers are not checked for
                    ' this file.
                    Me.SyncErrorLog.Append(invalidLocation.ToString)
                End If 'end Invalid Location Code
                ' Turns any per-file failure recorded in SyncStatus into FoundError for the run.
                ' Such a failure comes from an unknown location or customer or a failed move to
                ' Processed.
                If Me.SyncStatus = SyncStatusEnum.Failed Then FoundError = True
            Next

            ' This sets the run status from FoundError alone, which a file with a bad column
            ' layout, an unknown location or customer or a failed move to Processed has also set.
            If FoundError = False Then
                Me.lblProgress.Text = "Process completed."
                Application.DoEvents()
                Me.SyncStatus = SyncStatusEnum.Success
            Else
                Me.lblProgress.Text = "Process completed with errors."
                Me.SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Any exception that escapes the loop lands here. Examples are a note that fails to
            ' build, save or post, a failed Field(Of String) cast, or CopyToDataTable on no rows.
            ' Files after the current one are not processed in this run.
            Me.lblProgress.Text = "Process completed with errors."
            Me.SyncStatus = SyncStatusEnum.Failed
            ' Only the exception message is kept, not its type or stack trace.
            Me.SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()

        End Try

    End Sub

    ''' <summary>
    ''' Builds the note header and its lines from one header row and its detail rows. The ByRef
    ''' outputs are replaced only after a header row has been processed without error. With several
    ''' header rows only the last one survives; the caller passes exactly one. On any exception it
    ''' returns False with the message and leaves the outputs as the caller created them.
    ''' </summary>
    Private Function DoCalculate(paramCusDebitNoteM As DataTable,
                            paramCusDebitNoteD As DataTable,
                            ByRef paramAcCusDebitNoteM As SmartAcc.DynaMod.Models.AcCusDebitNoteM,
                            ByRef paramAcCusDebitNoteD As List(Of SmartAcc.DynaMod.Models.AcCusDebitNoteD),
                            paramCompanySetting As SmartCompanySystemSetting,
                            paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                            ByRef paramError As String) As Boolean

        ' Stays False unless the loop over header rows finishes without an exception.
        Dim myResult As Boolean = False
        Dim myLogDetail As New System.Text.StringBuilder
        Dim numRowCount As Integer = 1
        Try
            ' Recorded as creator and editor on the header and on every line.
            Dim currentUserID As String = "SMART"
            ' One timestamp for the header and all its lines, so CreateDate and EditDate match
            ' across the note.
            Dim DocxDateTime As Date = Now

            ' One pass per header row. The caller passes a table that holds exactly one.
            For Each row As DataRow In paramCusDebitNoteM.Rows

                'Assign Hardcode Variables
                Dim ACompanyID As String = Me.AcCompanyID

                ' Document Number becomes the note ID, and below it also becomes the e-invoice
                ' document number.
                Dim AcCusDebitNoteMID As String = row("Document Number").ToString
                ' The cell text must match this exact pattern, including milliseconds, or
                ' ParseExact throws FormatException and the document fails. A cell read as a date
                ' rather than as text converts through the current culture's general format, which
                ' has no milliseconds part, so the column must arrive as text in this pattern.
                Dim DocumentDate As Date = DateTime.ParseExact(row("Document Date").ToString, "yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture)
                ' Location, customer, salesman and term IDs are copied as read. The caller has
                ' already checked locations and customers and has passed salesmen and terms to
                ' DoAddSalesmans and DoAddTerms.
                Dim LocationID As String = row("Location ID").ToString
                Dim CustomerID As String = row("Customer ID").ToString
                Dim SalesmanID As String = row("Salesman ID").ToString
                Dim AcTermID As String = row("TERMS").ToString
                Dim DocumentReference As String = row("Document Reference").ToString
                Dim DocumentRemark As String = row("Document Remark").ToString
                ' Empty when the cell is blank, which picks the "NA" fallback for AcCusInvoiceMID
                ' below.
                Dim DocNoFromExcel As String = row("Document Number Original").ToString

                Dim newAcCusDebitNoteM As New SmartAcc.DynaMod.Models.AcCusDebitNoteM
                Dim newAcCusDebitNoteD As New List(Of SmartAcc.DynaMod.Models.AcCusDebitNoteD)
                ' Local names for the settings and client passed in from DoSyncData, where each
                ' was built once for the whole run.
                Dim newAcCompanySetting As SmartCompanySystemSetting = paramCompanySetting
                Dim newEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                ' Reads the customer through the shared connection. Its ship-to and e-invoice
                ' fields are copied onto the header below.
                Dim newAcCustomer As New SmartAcc.DynaMod.Models.AcCustomer(CustomerID, Me.myConnection)

                With newAcCusDebitNoteM

                    .AcCusDebitNoteMID = AcCusDebitNoteMID
                    .AcCustomerID = CustomerID
                    .AcLocationID = LocationID
                    ' The time part of the spreadsheet date is dropped here. The date alone also
                    ' sets the date part of EInvoiceDateTime below.
                    .DocumentDate = DocumentDate.Date
                    .AcTermID = AcTermID
                    ' Salesman and term may be blank here. DoSaveToDatabase substitutes its own
                    ' values for blanks in the saved row.
                    .AcSalesmanID = SalesmanID

                    ' Placeholders only. Every total here is replaced by the sums after the line
                    ' loop.
                    .DocumentItemGrossTotal = 0
                    .DocumentItemDiscountTotal = 0
                    .DocumentItemTotalPrice = 0
                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0
                    .DocumentNetAmount = 0
                    .DocumentCentBalance = 0
                    .DocumentFinalAmount = 0
                    ' The header currency is fixed here, while AcEInvoiceCurrencyID below comes
                    ' from company settings.
                    .AcCurrencyID = "MYR"
                    ' Fixed currency at rate 1, so every local amount below equals its document
                    ' amount.
                    .CurrencyRate = 1

                    .DocumentLocalItemTotalPrice = 0
                    .DocumentLocalDiscountAmount = 0
                    .DocumentLocalNetAmount = 0
                    .DocumentLocalCentBalance = 0
                    .DocumentLocalFinalAmount = 0

                    ' Document Number Original, when present, is stored as the linked invoice
                    ' number. "NA" is stored when it is blank.
                    If Not String.IsNullOrEmpty(DocNoFromExcel) Then
                        ' The text is stored as read. Document Number Original is not among the
                        ' columns the caller trims, so surrounding spaces are kept.
                        .AcCusInvoiceMID = DocNoFromExcel
                    Else
                        .AcCusInvoiceMID = "NA"
                    End If

                    .DocumentReason = String.Empty
                    ' Document Reference goes into RefDocumentNo and Document Remark into
                    ' DocumentRemark, both as trimmed by the caller.
                    .RefDocumentNo = DocumentReference
                    .DocumentRemark = DocumentRemark
                    .ExtraRemark1 = String.Empty
                    .ExtraRemark2 = String.Empty
                    .ExtraRemark3 = String.Empty
                    .ExtraRemark4 = String.Empty
                    .DocumentNote = String.Empty
                    ' Every note is created as not cancelled.
                    .IsCancel = "N"
                    .DocumentYourReference = String.Empty
                    .ShipToRemark = String.Empty
                    .ShipToShipVia = String.Empty
                    ' Ship-to details come from the customer record, not from the sheet.
                    .ShipToAddress1 = newAcCustomer.ShipToAddress1
                    .ShipToAddress2 = newAcCustomer.ShipToAddress2
                    .ShipToAddress3 = newAcCustomer.ShipToAddress3
                    .ShipToAddress4 = newAcCustomer.ShipToAddress4
                    .ShipToPhone1 = newAcCustomer.ShipToPhone1
                    .ShipToPhone2 = newAcCustomer.ShipToPhone2
                    .ShipToFax = newAcCustomer.ShipToFax
                    .ShipToContact1 = newAcCustomer.ShipToContact1
                    .ShipToContact2 = newAcCustomer.ShipToContact2
                    .ShipToAttention = newAcCustomer.ShipToAttention

                    .CreateBy = currentUserID
                    .CreateDate = DocxDateTime
                    .EditBy = currentUserID
                    .EditDate = DocxDateTime
                    ' Stamp starts at 0 on the header and on every line.
                    .Stamp = 0
                    .AcCountryID = String.Empty

                    .AcCompanyID = ACompanyID

                    ' GST is off on the header. Its with-GST and without-GST totals start at 0 and
                    ' are replaced by line sums after the loop.
                    .IsEnableGST = "N"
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

                    ' The control, department, job, discount and tax accounts all come from
                    ' company settings, so every note in the run uses the same accounts.
                    .AccountNoTrade = newAcCompanySetting.AccountNoTradeDebtorControl
                    .AcAccountDepartmentID = newAcCompanySetting.AcAccountDepartmentID
                    .AcAccountJobID = newAcCompanySetting.AcAccountJobID
                    .AccountNoDiscount = newAcCompanySetting.AccountNoSalesDiscount
                    .AccountNoTax = newAcCompanySetting.AccountNoSalesTax
                    .IsRoundCent = "N"
                    .ExportDeclarationNumber = String.Empty
                    .IsEnableSVT = "N"
                    .IsEnableSLT = "N"
                    .SSTExemptionCertNumber = String.Empty
                    .AcShippingMethodID = String.Empty
                    ' Whether the note takes the e-invoice flow depends on the document date, not
                    ' on the date of the run.
                    If newAcCompanySetting.IsEInvoiceMYSEffective(DocumentDate.Date) = True Then
                        .IsEnableEInvoiceMYS = "Y"
                    Else
                        .IsEnableEInvoiceMYS = "N"
                    End If
                    ' Set the same way whether IsEnableEInvoiceMYS is "Y" or "N".
                    .AcEInvoiceDocumentFlowID = "Ready to Submit"
                    .AcEInvoiceDocumentStatusID = String.Empty
                    .AcEInvoiceDocumentOverallStatusID = String.Empty
                    ' These dates stay Nothing, which DoSaveToDatabase writes as DBNull.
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

                    ' Every note is created as not consolidated.
                    .IsConsolidatedEInvoice = "N"
                    .EInvoiceDocumentNumber_Consolidated = Nothing

                    ' Supplier fields come from company settings and buyer fields from the
                    ' customer record, pair by pair, down to the contact numbers.
                    .EInvoiceRegName_Supplier = newAcCompanySetting.EInvoiceRegName
                    .EInvoiceRegName_Buyer = newAcCustomer.EInvoiceRegName

                    .EInvoiceRegTIN_Supplier = newAcCompanySetting.EInvoiceRegTIN
                    .EInvoiceRegNumber_Supplier = newAcCompanySetting.EInvoiceRegNumber
                    .EInvoiceSupplierIsMalaysian = newAcCompanySetting.EInvoiceIsMalaysian
                    .EInvoiceSupplierRegType = newAcCompanySetting.EInvoiceRegType
                    .EInvoiceSupplierRegNumber_NRIC = newAcCompanySetting.EInvoiceRegNumber_NRIC
                    .EInvoiceSupplierRegNumber_PASSPORT = newAcCompanySetting.EInvoiceRegNumber_PASSPORT
                    .EInvoiceSupplierRegNumber_BRN = newAcCompanySetting.EInvoiceRegNumber_BRN
                    .EInvoiceSupplierRegNumber_ARMY = newAcCompanySetting.EInvoiceRegNumber_ARMY
                    ' Blank registration numbers are stored as "NA" rather than left empty.
                    If Not String.IsNullOrEmpty(newAcCompanySetting.EInvoiceRegSSTNumber) Then
                        .EInvoiceRegSSTNumber_Supplier = newAcCompanySetting.EInvoiceRegSSTNumber
                    Else
                        .EInvoiceRegSSTNumber_Supplier = "NA"
                    End If
                    If Not String.IsNullOrEmpty(newAcCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                        .EInvoiceRegTourismTaxRegNumber_Supplier = newAcCompanySetting.EInvoiceRegTourismTaxRegNumber
                    Else
                        .EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                    End If
                    .EInvoiceRegEmail_Supplier = newAcCompanySetting.EInvoiceRegEmail
                    .AcEInvoiceSupplierMSICID_Supplier = newAcCompanySetting.AcEInvoiceSupplierMSICID
                    .EInvoiceRegBusinessActivityDescription_Supplier = newAcCompanySetting.EInvoiceRegBusinessActivityDescription

                    ' Buyer registration details are copied as read from the customer. Only the
                    ' SST number gets the "NA" fallback, as the supplier's does.
                    .EInvoiceRegTIN_Buyer = newAcCustomer.EInvoiceRegTIN
                    .EInvoiceRegNumber_Buyer = newAcCustomer.EInvoiceRegNumber
                    .EInvoiceBuyerIsMalaysian = newAcCustomer.EInvoiceIsMalaysian
                    .EInvoiceBuyerRegType = newAcCustomer.EInvoiceRegType
                    .EInvoiceBuyerRegNumber_NRIC = newAcCustomer.EInvoiceRegNumber_NRIC
                    .EInvoiceBuyerRegNumber_PASSPORT = newAcCustomer.EInvoiceRegNumber_PASSPORT
                    .EInvoiceBuyerRegNumber_BRN = newAcCustomer.EInvoiceRegNumber_BRN
                    .EInvoiceBuyerRegNumber_ARMY = newAcCustomer.EInvoiceRegNumber_ARMY
                    If Not String.IsNullOrEmpty(newAcCustomer.EInvoiceRegSSTNumber) Then
                        .EInvoiceRegSSTNumber_Buyer = newAcCustomer.EInvoiceRegSSTNumber
                    Else
                        .EInvoiceRegSSTNumber_Buyer = "NA"
                    End If
                    .EInvoiceRegEmail_Buyer = newAcCustomer.EInvoiceRegEmail

                    .EInvoiceAddressLine0_Supplier = newAcCompanySetting.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Supplier = newAcCompanySetting.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Supplier = newAcCompanySetting.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Supplier = newAcCompanySetting.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Supplier = newAcCompanySetting.EInvoiceAddressCityName
                    .AcEInvoiceAddressStateID_Supplier = newAcCompanySetting.AcEInvoiceAddressStateID
                    .AcEInvoiceAddressCountryID_Supplier = newAcCompanySetting.AcEInvoiceAddressCountryID

                    .EInvoiceAddressLine0_Buyer = newAcCustomer.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Buyer = newAcCustomer.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Buyer = newAcCustomer.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Buyer = newAcCustomer.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Buyer = newAcCustomer.EInvoiceAddressCityName
                    .AcEInvoiceAddressStateID_Buyer = newAcCustomer.AcEInvoiceAddressStateID
                    .AcEInvoiceAddressCountryID_Buyer = newAcCustomer.AcEInvoiceAddressCountryID

                    .EInvoiceRegContactNumber_Supplier = newAcCompanySetting.EInvoiceRegContactNumber
                    .EInvoiceRegContactNumber_Buyer = newAcCustomer.EInvoiceRegContactNumber

                    ' Read from the client built once in DoSyncData, so every note of a run
                    ' carries the same version.
                    .EInvoiceVersion = newEInvoiceApiClient.EInvoiceVersion
                    .AcEInvoiceDocumentTypeID = "03"
                    ' The e-invoice document number is the note number itself.
                    .EInvoiceDocumentNumber = .AcCusDebitNoteMID
                    .EInvoiceValidationUUID_Original = String.Empty
                    .EInvoiceCancelReason = String.Empty

                    ' The date alone. The time of day goes into EInvoiceDateTime below.
                    .EInvoiceDate = DocumentDate.Date
                    ' The date comes from the document and the time of day from the clock while
                    ' the note is built.
                    .EInvoiceDateTime = New DateTime(DocumentDate.Year, DocumentDate.Month, DocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                    .EInvoiceIssuerDigitalSignature = String.Empty

                    .AcEInvoiceCurrencyID = newAcCompanySetting.AcCurrencyID
                    ' Rate 1, matching CurrencyRate on the header.
                    .EInvoiceCurrencyRate = 1
                    .AcEInvoiceBillingFrequencyID = String.Empty
                    .EInvoiceBillingPeriodStartDate = Nothing
                    .EInvoiceBillingPeriodEndDate = Nothing
                    ' Fixed tax-type code, also set on every line.
                    .AcEInvoiceItemTaxTypeID_Document = "06"
                    .EInvoiceDocumentTaxAmountPerTaxType = 0
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    ' Set to Nothing here and replaced by an empty string after the line loop.
                    .EInvoiceDocumentTaxExemptionDetails = Nothing
                    .EInvoiceDocumentAmountExemptedFromTax = 0

                    ' These totals are 0 only until the line loop ends. They are set from the line
                    ' sums after it.
                    .EInvoiceTotalExcludingTax = 0 'THIS SHOULD BE AMOUNT BEFORE TAX
                    .EInvoiceTotalIncludingTax = 0 'THIS SHOULD BE AMOUNT + TAX
                    .EInvoiceTotalNetAmount = 0
                    .EInvoiceTotalDiscountValue = 0
                    .EInvoiceTotalFeeChargeAmount = 0
                    .EInvoiceTotalTaxAmount = 0
                    .EInvoiceTotalPayableAmount = 0
                    .EInvoiceRoundingAmount = 0

                    .AcEInvoicePaymentModeID = String.Empty
                    .EInvoiceSupplierBankAccountNumber = String.Empty
                    .EInvoicePaymentTerms = String.Empty
                    .EInvoicePrePaymentAmount = 0
                    .EInvoicePrePaymentDate = Nothing
                    .EInvoicePrePaymentDateTime = Nothing
                    .EInvoicePrePaymentReferenceNumber = Nothing
                    .EInvoiceBillReferenceNumber = Nothing

                    ' No separate shipping recipient is used. Billing is marked as the same as
                    ' shipping, and the recipient fields stay empty apart from the fixed "Y" and
                    ' "BRN".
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
                    .EInvoiceAdditionalDiscountAmount = 0
                    .EInvoiceAdditionalFeeAmount = 0
                    .EInvoiceOtherChargesIsEnabled = "N"
                    .EInvoiceOtherChargesAmount = 0
                    .EInvoiceOtherChargesReason = String.Empty

                    ' Every submission, status, cancel and process field from here down starts as
                    ' empty, "N", 0 or Nothing. None of them is filled anywhere in this class.
                    .EInvoiceSubmissionUUID = String.Empty
                    .EInvoiceValidationUUID = String.Empty
                    .EInvoiceValidationDateTime = Nothing
                    .EInvoiceValidationDate = Nothing
                    .EInvoiceValidationLink = String.Empty
                    .EInvoiceSubmissionDocumentUUID = String.Empty
                    .EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                    .EInvoiceSubmissionDocumentIsRejected = "N"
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
                    .EInvoiceSubmissionResponseIsError = "N"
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
                    .EInvoiceGetSubmissionResponseIsError = "N"
                    .EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                    .EInvoiceGetSubmissionResponseErrorCode = String.Empty
                    .EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                    .EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                    .EInvoiceGetSubmissionResponseErrorDetails = String.Empty

                    .EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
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

                    .EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                    .EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                    .EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                    .EInvoiceGetSubmissionOutputDocumentTotal = 0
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
                    .EInvoiceCancelResponseIsError = "N"
                    .EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                    .EInvoiceCancelResponseErrorCode = String.Empty
                    .EInvoiceCancelResponseErrorMessage = String.Empty
                    .EInvoiceCancelResponseErrorTarget = String.Empty
                    .EInvoiceCancelResponseErrorDetails = String.Empty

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
                End With

                ' Line numbers start at 1 and follow sheet order, so ItemNo and ItemDisplaySeq
                ' always match.
                Dim lineNo As Integer = 0
                ' One pass per spreadsheet line of this document, in sheet order.
                For Each rowDtl As DataRow In paramCusDebitNoteD.Rows
                    lineNo += 1

                    ' Stock and UOM IDs are taken as trimmed by the caller. A blank cell gives an
                    ' empty string.
                    Dim StockID = rowDtl("Stock ID").ToString
                    Dim UOMID = rowDtl("UOM ID").ToString
                    Dim ItemRemark As String = rowDtl("Item Remark 1").ToString
                    Dim Quantity As Decimal = 0
                    Dim UnitPrice As Decimal = 0
                    Dim Discount As Decimal = 0
                    Dim DiscountStr As String = rowDtl("Discount").ToString
                    Dim ItemDiscountAmount As Decimal = 0
                    Dim ItemTotalPrice As Decimal = 0
                    Dim ItemIsGSTInclusive As String = "N"
                    Dim Classification As String = rowDtl("Classification").ToString

                    ' The line account comes from company settings, with a fixed fallback when
                    ' that setting is empty.
                    Dim AccountNoItem As String = newAcCompanySetting.AccountNoSales
                    Dim Tax As String = rowDtl("Tax").ToString
                    Dim TaxInclusive As Integer = 0
                    Dim TaxAmount As Decimal = 0

                    ' These conversions have no Try of their own. A value that does not convert
                    ' throws to the catch at the end, which marks it as a conversion error and
                    ' fails the whole note, not just the line.
                    If Not String.IsNullOrEmpty(rowDtl("Quantity").ToString) Then
                        Quantity = Convert.ToDecimal(rowDtl("Quantity"))
                    End If
                    If Not String.IsNullOrEmpty(rowDtl("Unit Price").ToString) Then
                        UnitPrice = Convert.ToDecimal(rowDtl("Unit Price"))
                    End If
                    If Not String.IsNullOrEmpty(rowDtl("Discount").ToString) Then
                        Discount = Convert.ToDecimal(rowDtl("Discount"))
                    End If

                    If Not String.IsNullOrEmpty(rowDtl("TaxInclusive").ToString) Then
                        ' Uses the same rounding as the caller's log, so a numeric 0.5 becomes 0
                        ' and the line counts as not inclusive.
                        TaxInclusive = Convert.ToInt32(rowDtl("TaxInclusive"))
                    End If
                    ' Any non-zero value, such as 1 or -1, marks the line as tax-inclusive. Only
                    ' the flag is stored; the with-tax and without-tax price fields below are not
                    ' split by it.
                    If TaxInclusive = 0 Then
                        ItemIsGSTInclusive = "N"
                    Else
                        ItemIsGSTInclusive = "Y"
                    End If
                    If Not String.IsNullOrEmpty(rowDtl("TaxAmt").ToString) Then
                        ' TaxAmt is taken as the amount for the whole line, not per unit. It is
                        ' never multiplied by quantity.
                        TaxAmount = Convert.ToDecimal(rowDtl("TaxAmt"))
                    End If
                    ' A blank classification falls back to a fixed code.
                    If Not String.IsNullOrEmpty(rowDtl("Classification").ToString) Then
                        Classification = rowDtl("Classification").ToString
                    Else
                        Classification = "022"
                    End If
                    ' AccountNoSales is checked again here. The value read above is kept only when
                    ' it is non-empty, and an empty setting gives the fixed fallback.
                    If Not String.IsNullOrEmpty(newAcCompanySetting.AccountNoSales) Then
                        AccountNoItem = newAcCompanySetting.AccountNoSales
                    Else
                        AccountNoItem = "50030"
                    End If

                    ' A new line model for each sheet row.
                    Dim newRow As New SmartAcc.DynaMod.Models.AcCusDebitNoteD

                    With newRow

                        ' A new GUID string per line, so line IDs never depend on sheet content,
                        ' and two identical sheet rows still get distinct IDs.
                        .AcCusDebitNoteDID = Guid.NewGuid.ToString
                        ' Links the line to its header by the same document number.
                        .AcCusDebitNoteMID = newAcCusDebitNoteM.AcCusDebitNoteMID
                        .ItemNo = lineNo
                        .ItemDisplaySeq = lineNo
                        .AcCompanyID = ACompanyID
                        .AcStockID = StockID
                        .AcStockUOMID = UOMID

                        .ItemUnitPrice = UnitPrice
                        .ItemQuantity = Quantity
                        ' Discount is an amount, not a rate. Example: price 10 × quantity 3 gives
                        ' gross 30, and discount 5 gives a total of 25. The sheet's Amount column
                        ' is not read here; stored totals are always recomputed from price,
                        ' quantity and discount.
                        .ItemGrossTotal = .ItemUnitPrice * .ItemQuantity
                        ' Stores the discount amount as text, so a discount of 5 is stored as "5".
                        .ItemDiscountType = Discount.ToString
                        .ItemDiscountAmount = Discount
                        ' Negative results are kept. A discount larger than the gross gives a
                        ' negative line total; for example, gross 30 and discount 40 give -10.
                        .ItemTotalPrice = .ItemGrossTotal - .ItemDiscountAmount
                        ' Rate 1, so each local value equals its document value.
                        .ItemCurrencyRate = 1

                        .ItemLocalGrossTotal = .ItemGrossTotal * .ItemCurrencyRate
                        .ItemLocalDiscountAmount = .ItemDiscountAmount * .ItemCurrencyRate
                        .ItemLocalTotalPrice = .ItemTotalPrice * .ItemCurrencyRate
                        .ItemRemark1 = ItemRemark
                        .ItemRemark2 = String.Empty

                        ' Lines are not matched to any other document.
                        .MatchIsActive = "N"
                        .MatchType = String.Empty
                        .MatchDocumentNo = String.Empty
                        .MatchItemNo = 0

                        .CreateBy = currentUserID
                        .CreateDate = DocxDateTime
                        .EditBy = currentUserID
                        .EditDate = DocxDateTime
                        .Stamp = 0

                        ' AcTaxID stays empty, so DoSaveToDatabase writes an empty string rather
                        ' than DBNull.
                        .AcTaxID = String.Empty
                        .ItemIsGSTInclusive = ItemIsGSTInclusive
                        .ItemIsCapitalGoods = "N"
                        ' The tax rate stays 0, and the tax amount is taken as given from the
                        ' TaxAmt column rather than computed from a rate. The with-tax and
                        ' without-tax fields below carry the same untaxed amounts, except the total
                        ' with tax, which adds TaxAmt.
                        .ItemGSTPercent = 0
                        .ItemUnitPriceInput = .ItemUnitPrice
                        .ItemUnitPriceWithGST = .ItemUnitPrice
                        .ItemUnitPriceWithoutGST = .ItemUnitPrice
                        .ItemGrossTotalWithGST = .ItemGrossTotal
                        .ItemGrossTotalWithoutGST = .ItemGrossTotal
                        .ItemDiscountAmountWithGST = .ItemDiscountAmount
                        .ItemDiscountAmountWithoutGST = .ItemDiscountAmount
                        ' For example, a line total of 25 with TaxAmt 2 gives 27 here, while the
                        ' without-GST total stays 25.
                        .ItemTotalPriceWithGST = .ItemTotalPrice + TaxAmount
                        .ItemTotalPriceWithoutGST = .ItemTotalPrice
                        .ItemGSTAmount = TaxAmount 'decimal 18 2
                        .ItemLocalGSTAmount = .ItemGSTAmount * .ItemCurrencyRate

                        .ItemLocalGrossTotalWithGST = .ItemGrossTotalWithGST * .ItemCurrencyRate
                        .ItemLocalGrossTotalWithoutGST = .ItemGrossTotalWithoutGST * .ItemCurrencyRate
                        .ItemLocalDiscountAmountWithGST = .ItemDiscountAmountWithGST * .ItemCurrencyRate
                        .ItemLocalDiscountAmountWithoutGST = .ItemDiscountAmountWithoutGST * .ItemCurrencyRate
                        .ItemLocalTotalPriceWithGST = .ItemTotalPriceWithGST * .ItemCurrencyRate
                        .ItemLocalTotalPriceWithoutGST = .ItemTotalPriceWithoutGST * .ItemCurrencyRate

                        .AccountNoItem = AccountNoItem
                        ' The tax account comes from company settings and is the same for every
                        ' line.
                        .AccountNoGST = newAcCompanySetting.AccountNoGSTOutputControl
                        .AcAccountDepartmentID = newAcCompanySetting.AcAccountDepartmentID
                        .AcAccountJobID = newAcCompanySetting.AcAccountJobID
                        .AcTariffID = String.Empty
                        ' Stock and UOM joined with an underscore, so "A100" and "PCS" give
                        ' "A100_PCS".
                        .StockBarcode = StockID + "_" + UOMID
                        .ItemRemark3 = String.Empty

                        ' Either the trimmed classification from the sheet or the fixed fallback
                        ' chosen above.
                        .AcEInvoiceItemClassificationID = Classification
                        ' Capped at 300 characters; a 350-character remark keeps its first 300.
                        ' ItemRemark1 comes from ToString, so it is never Nothing here.
                        If .ItemRemark1.Length <= 300 Then
                            .EInvoiceItemDescription = .ItemRemark1
                        Else
                            .EInvoiceItemDescription = .ItemRemark1.Substring(0, 300)
                        End If
                        ' The e-invoice unit price, subtotal and total excluding tax all use the
                        ' without-GST values, which here equal the plain price and totals.
                        .EInvoiceItemUnitPrice = .ItemUnitPriceWithoutGST
                        .AcEInvoiceItemTaxTypeID = "06"
                        .EInvoiceItemTaxRate = .ItemGSTPercent
                        ' The tax amount is TaxAmt as given, while the tax rate stays 0.
                        .EInvoiceItemTaxAmount = .ItemGSTAmount
                        .EInvoiceItemTaxExemptionDetails = String.Empty
                        .EInvoiceItemAmountExemptedFromTax = 0
                        .EInvoiceItemSubTotal = .ItemGrossTotalWithoutGST
                        .EInvoiceItemTotalExcludingTax = .ItemTotalPriceWithoutGST
                        .EInvoiceItemQuantity = .ItemQuantity
                        ' Capped at 5 characters, so "CARTON" becomes "CARTO".
                        If .AcStockUOMID.Length <= 5 Then
                            .EInvoiceItemMeasurement = .AcStockUOMID
                        Else
                            .EInvoiceItemMeasurement = .AcStockUOMID.Substring(0, 5)
                        End If
                        .EInvoiceItemDiscountRate = 0
                        ' Carries the same amount as ItemDiscountAmount, and its rate stays 0.
                        .EInvoiceItemDiscountAmount = .ItemDiscountAmount
                        .EInvoiceItemFeeChargeRate = 0
                        .EInvoiceItemFeeChargeAmount = 0
                        .EInvoiceItemProductTariffCode = String.Empty
                        .AcEInvoiceItemOriginCountryID = String.Empty

                    End With

                    ' Lines are added in sheet order, the same order in which DoSaveToDatabase
                    ' stages them for insert.
                    newAcCusDebitNoteD.Add(newRow)

                Next

                With newAcCusDebitNoteM
                    ' Header totals are plain sums of the lines. The net, final and payable
                    ' amounts sum the line totals with tax, so they include TaxAmt, as
                    ' EInvoiceTotalIncludingTax does. Example: lines of 25 and 15 with tax 2 and
                    ' 1.20 give net, final and payable of 43.20, total tax 3.20, excluding tax 40
                    ' and including tax 43.20.
                    .DocumentItemGrossTotal = newAcCusDebitNoteD.Sum(Function(x) x.ItemGrossTotal)
                    ' For example, lines with gross 30 and 20 and discounts 5 and 5 give a gross
                    ' total of 50, a discount total of 10 and an item total of 40.
                    .DocumentItemDiscountTotal = newAcCusDebitNoteD.Sum(Function(x) x.ItemDiscountAmount)
                    .DocumentItemTotalPrice = newAcCusDebitNoteD.Sum(Function(x) x.ItemTotalPrice)
                    .DocumentDiscountType = String.Empty
                    ' No document-level discount is applied, so DocumentDiscountAmount stays 0.
                    .DocumentDiscountAmount = 0
                    .DocumentNetAmount = newAcCusDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentCentBalance = 0
                    .DocumentFinalAmount = .DocumentNetAmount

                    ' The sum of the line local totals before tax. In the example above it is 40,
                    ' while the local net amount below includes tax.
                    .DocumentLocalItemTotalPrice = newAcCusDebitNoteD.Sum(Function(x) x.ItemLocalTotalPrice)
                    .DocumentLocalDiscountAmount = 0
                    ' Local amounts equal document amounts because the rate is fixed at 1.
                    .DocumentLocalNetAmount = .DocumentNetAmount
                    .DocumentLocalCentBalance = 0
                    .DocumentLocalFinalAmount = .DocumentNetAmount

                    .DocumentItemGrossTotalWithGST = newAcCusDebitNoteD.Sum(Function(x) x.ItemGrossTotalWithGST)
                    .DocumentItemGrossTotalWithoutGST = newAcCusDebitNoteD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                    .DocumentItemDiscountAmountWithGST = newAcCusDebitNoteD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                    .DocumentItemDiscountAmountWithoutGST = newAcCusDebitNoteD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                    .DocumentItemTotalPriceWithGST = newAcCusDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentItemTotalPriceWithoutGST = newAcCusDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                    ' The sum of the TaxAmt values, 3.20 in the example above.
                    .DocumentItemGSTAmount = newAcCusDebitNoteD.Sum(Function(x) x.ItemGSTAmount)
                    .DocumentItemLocalGSTAmount = newAcCusDebitNoteD.Sum(Function(x) x.ItemLocalGSTAmount)
                    .DocumentLocalItemGrossTotal = newAcCusDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotal)

                    .DocumentLocalItemGrossTotalWithGST = newAcCusDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                    .DocumentLocalItemGrossTotalWithoutGST = newAcCusDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                    .DocumentLocalItemDiscountTotalWithGST = newAcCusDebitNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                    .DocumentLocalItemDiscountTotalWithoutGST = newAcCusDebitNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                    .EInvoiceDocumentTaxAmountPerTaxType = 0
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    ' Replaces the Nothing set before the line loop with an empty string.
                    .EInvoiceDocumentTaxExemptionDetails = String.Empty
                    .EInvoiceDocumentAmountExemptedFromTax = 0
                    ' Taken from the local without-tax discount sum, which equals the document sum
                    ' at rate 1.
                    .EInvoiceTotalDiscountValue = .DocumentLocalItemDiscountTotalWithoutGST
                    .EInvoiceTotalFeeChargeAmount = 0
                    .EInvoiceRoundingAmount = 0
                    ' The sum of the TaxAmt values exactly as given in the sheet.
                    .EInvoiceTotalTaxAmount = .DocumentItemGSTAmount
                    ' The e-invoice net amount is the sum before tax, 40 in the example above.
                    .EInvoiceTotalNetAmount = .DocumentItemTotalPriceWithoutGST
                    ' DocumentDiscountAmount is always 0 here, so this equals
                    ' DocumentItemTotalPriceWithoutGST.
                    .EInvoiceTotalExcludingTax = .DocumentItemTotalPriceWithoutGST - .DocumentDiscountAmount
                    ' Adds the summed tax, so 40 plus 3.20 gives 43.20, the same as the payable
                    ' amount below.
                    .EInvoiceTotalIncludingTax = .EInvoiceTotalExcludingTax + .DocumentItemGSTAmount
                    ' Equals DocumentNetAmount, so it already includes TaxAmt.
                    .EInvoiceTotalPayableAmount = .DocumentFinalAmount

                End With

                ' Assigned per header row, so the outputs are set only once the whole note has
                ' been built.
                paramAcCusDebitNoteM = newAcCusDebitNoteM
                paramAcCusDebitNoteD = newAcCusDebitNoteD

            Next

            ' With no header rows the loop body never runs, so True is returned and the ByRef
            ' outputs are left as the caller created them.
            myResult = True

        Catch ex As Exception
            ' A date or amount that does not convert fails only this note; any other exception
            ' stops the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                isHasError = True
            End If
            ' Only the message goes back. The caller either logs it or throws it as a new
            ' exception.
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' Inserts one header row and its lines. The select statements return no rows; Fill loads only
    ''' the table schema, so NewRow has every column and SqlCommandBuilder can generate the INSERT
    ''' commands. Every column name used below must exist in the table. Otherwise the assignment
    ''' throws and the method returns False with nothing written.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusDebitNoteM As SmartAcc.DynaMod.Models.AcCusDebitNoteM,
                                      ByRef paramMyAcCusDebitNoteD As List(Of SmartAcc.DynaMod.Models.AcCusDebitNoteD),
                                      ByRef paramError As String,
                                      ByRef paramAcCusDebitNoteMFromExcel As DataTable) As Boolean

        ' Stays False unless both updates have been committed.
        Dim myResult As Boolean = False

        Try

            Dim sqlSelect = "SELECT * FROM AcCusDebitNoteM WHERE 1 = 2"
            Dim sqlSelectD = "SELECT * FROM AcCusDebitNoteD WHERE 1 = 2"

            ' A separate connection from myConnection. Fill opens and closes it itself; it is
            ' opened before the two updates so that both run in one transaction.
            Using objConn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)

                ' Each SqlCommandBuilder derives the INSERT command for its adapter from that
                ' adapter's select. Only inserts run here, because every row added below is new.
                Dim sqlDA As New SqlClient.SqlDataAdapter(sqlSelect, objConn)
                Dim sqlCB As New SqlClient.SqlCommandBuilder(sqlDA)

                Dim sqlDAD As New SqlClient.SqlDataAdapter(sqlSelectD, objConn)
                Dim sqlCBD As New SqlClient.SqlCommandBuilder(sqlDAD)

                Dim dtM As New DataTable("AcCusDebitNoteM") : sqlDA.Fill(dtM)
                Dim dtD As New DataTable("AcCusDebitNoteD") : sqlDAD.Fill(dtD)

                ' NewRow gives a row with every column of the schema loaded by Fill.
                Dim drM As DataRow : drM = dtM.NewRow()

                ' The note ID is the sheet's document number, the same value the caller checked
                ' with IsExists_AcCusDebitNoteMID before building the note.
                drM("AcCusDebitNoteMID") = paramMyAcCusDebitNoteM.AcCusDebitNoteMID
                drM("AcCustomerID") = paramMyAcCusDebitNoteM.AcCustomerID
                drM("AcLocationID") = paramMyAcCusDebitNoteM.AcLocationID
                ' The date alone, as DoCalculate stored it.
                drM("DocumentDate") = paramMyAcCusDebitNoteM.DocumentDate
                ' Blank term and salesman are replaced with "CASH" and "NA" only in the saved row;
                ' the model keeps the blank values.
                drM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusDebitNoteM.AcTermID), "CASH", paramMyAcCusDebitNoteM.AcTermID)
                drM("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusDebitNoteM.AcSalesmanID), "NA", paramMyAcCusDebitNoteM.AcSalesmanID)
                drM("DocumentItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentItemGrossTotal
                drM("DocumentItemDiscountTotal") = paramMyAcCusDebitNoteM.DocumentItemDiscountTotal
                drM("DocumentItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentItemTotalPrice
                drM("DocumentDiscountType") = paramMyAcCusDebitNoteM.DocumentDiscountType
                drM("DocumentDiscountAmount") = paramMyAcCusDebitNoteM.DocumentDiscountAmount
                drM("DocumentNetAmount") = paramMyAcCusDebitNoteM.DocumentNetAmount
                drM("DocumentCentBalance") = paramMyAcCusDebitNoteM.DocumentCentBalance
                drM("DocumentFinalAmount") = paramMyAcCusDebitNoteM.DocumentFinalAmount
                drM("AcCurrencyID") = paramMyAcCusDebitNoteM.AcCurrencyID
                drM("CurrencyRate") = paramMyAcCusDebitNoteM.CurrencyRate

                drM("DocumentLocalItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentLocalItemTotalPrice
                drM("DocumentLocalDiscountAmount") = paramMyAcCusDebitNoteM.DocumentLocalDiscountAmount
                drM("DocumentLocalNetAmount") = paramMyAcCusDebitNoteM.DocumentLocalNetAmount
                drM("DocumentLocalCentBalance") = paramMyAcCusDebitNoteM.DocumentLocalCentBalance
                drM("DocumentLocalFinalAmount") = paramMyAcCusDebitNoteM.DocumentLocalFinalAmount

                ' Either Document Number Original as read or "NA" from DoCalculate.
                drM("AcCusInvoiceMID") = paramMyAcCusDebitNoteM.AcCusInvoiceMID
                drM("DocumentReason") = paramMyAcCusDebitNoteM.DocumentReason
                drM("RefDocumentNo") = paramMyAcCusDebitNoteM.RefDocumentNo
                drM("DocumentRemark") = paramMyAcCusDebitNoteM.DocumentRemark
                drM("ExtraRemark1") = paramMyAcCusDebitNoteM.ExtraRemark1
                drM("ExtraRemark2") = paramMyAcCusDebitNoteM.ExtraRemark2
                drM("ExtraRemark3") = paramMyAcCusDebitNoteM.ExtraRemark3
                drM("ExtraRemark4") = paramMyAcCusDebitNoteM.ExtraRemark4
                drM("DocumentNote") = paramMyAcCusDebitNoteM.DocumentNote
                drM("IsCancel") = paramMyAcCusDebitNoteM.IsCancel
                drM("DocumentYourReference") = paramMyAcCusDebitNoteM.DocumentYourReference
                drM("ShipToRemark") = paramMyAcCusDebitNoteM.ShipToRemark
                drM("ShipToShipVia") = paramMyAcCusDebitNoteM.ShipToShipVia

                drM("ShipToAddress1") = paramMyAcCusDebitNoteM.ShipToAddress1
                drM("ShipToAddress2") = paramMyAcCusDebitNoteM.ShipToAddress2
                drM("ShipToAddress3") = paramMyAcCusDebitNoteM.ShipToAddress3
                drM("ShipToAddress4") = paramMyAcCusDebitNoteM.ShipToAddress4
                drM("ShipToPhone1") = paramMyAcCusDebitNoteM.ShipToPhone1
                drM("ShipToPhone2") = paramMyAcCusDebitNoteM.ShipToPhone2
                drM("ShipToFax") = paramMyAcCusDebitNoteM.ShipToFax
                drM("ShipToContact1") = paramMyAcCusDebitNoteM.ShipToContact1
                drM("ShipToContact2") = paramMyAcCusDebitNoteM.ShipToContact2
                drM("ShipToAttention") = paramMyAcCusDebitNoteM.ShipToAttention

                ' Creator and editor are both "SMART", with the one timestamp set in DoCalculate.
                drM("CreateBy") = paramMyAcCusDebitNoteM.CreateBy
                drM("CreateDate") = paramMyAcCusDebitNoteM.CreateDate
                drM("EditBy") = paramMyAcCusDebitNoteM.EditBy
                drM("EditDate") = paramMyAcCusDebitNoteM.EditDate
                drM("Stamp") = paramMyAcCusDebitNoteM.Stamp
                drM("AcCountryID") = paramMyAcCusDebitNoteM.AcCountryID

                drM("AcCompanyID") = paramMyAcCusDebitNoteM.AcCompanyID

                drM("IsEnableGST") = paramMyAcCusDebitNoteM.IsEnableGST
                drM("DocumentItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithGST
                drM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithoutGST
                drM("DocumentItemDiscountAmountWithGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithGST
                drM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithoutGST
                drM("DocumentItemTotalPriceWithGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithGST
                drM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST
                drM("DocumentItemGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemGSTAmount
                drM("DocumentItemLocalGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemLocalGSTAmount

                drM("DocumentLocalItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotal

                drM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithGST
                drM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithoutGST
                drM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithGST
                drM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST

                drM("AccountNoTrade") = paramMyAcCusDebitNoteM.AccountNoTrade
                drM("AcAccountDepartmentID") = paramMyAcCusDebitNoteM.AcAccountDepartmentID
                drM("AcAccountJobID") = paramMyAcCusDebitNoteM.AcAccountJobID
                drM("AccountNoDiscount") = paramMyAcCusDebitNoteM.AccountNoDiscount
                drM("AccountNoTax") = paramMyAcCusDebitNoteM.AccountNoTax

                drM("IsRoundCent") = paramMyAcCusDebitNoteM.IsRoundCent
                drM("ExportDeclarationNumber") = paramMyAcCusDebitNoteM.ExportDeclarationNumber
                drM("IsEnableSVT") = paramMyAcCusDebitNoteM.IsEnableSVT
                drM("IsEnableSLT") = paramMyAcCusDebitNoteM.IsEnableSLT
                drM("SSTExemptionCertNumber") = paramMyAcCusDebitNoteM.SSTExemptionCertNumber
                drM("AcShippingMethodID") = paramMyAcCusDebitNoteM.AcShippingMethodID
                ' "Y" or "N", as DoCalculate set it from the document date.
                drM("IsEnableEInvoiceMYS") = paramMyAcCusDebitNoteM.IsEnableEInvoiceMYS
                drM("AcEInvoiceDocumentFlowID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentFlowID
                drM("AcEInvoiceDocumentStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentStatusID
                drM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentOverallStatusID
                ' Nullable dates with no value are written as DBNull, so the column stores NULL.
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    drM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = System.DBNull.Value
                Else
                    drM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    drM("ConsolidatedEInvoiceEligibleSubmitDateTo") = System.DBNull.Value
                Else
                    drM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    drM("ConsolidatedEInvoiceScheduledSubmitDate") = System.DBNull.Value
                Else
                    drM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    drM("EInvoiceEligibleSubmitDateFrom") = System.DBNull.Value
                Else
                    drM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    drM("EInvoiceEligibleSubmitDateTo") = System.DBNull.Value
                Else
                    drM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    drM("EInvoiceEligibleScheduledSubmitDate") = System.DBNull.Value
                Else
                    drM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    drM("EInvoiceEligibleRequestRejectDateFrom") = System.DBNull.Value
                Else
                    drM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    drM("EInvoiceEligibleRequestRejectDateTo") = System.DBNull.Value
                Else
                    drM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    drM("EInvoiceEligibleCancelDateFrom") = System.DBNull.Value
                Else
                    drM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    drM("EInvoiceEligibleCancelDateTo") = System.DBNull.Value
                Else
                    drM("EInvoiceEligibleCancelDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo
                End If

                drM("IsConsolidatedEInvoice") = paramMyAcCusDebitNoteM.IsConsolidatedEInvoice
                drM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber_Consolidated

                drM("EInvoiceRegName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegName_Supplier
                drM("EInvoiceRegName_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegName_Buyer

                drM("EInvoiceRegTIN_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTIN_Supplier
                drM("EInvoiceRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegNumber_Supplier
                drM("EInvoiceSupplierIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceSupplierIsMalaysian
                drM("EInvoiceSupplierRegType") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegType
                drM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_NRIC
                drM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT
                drM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_BRN
                drM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_ARMY
                drM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegSSTNumber_Supplier
                drM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                drM("EInvoiceRegEmail_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegEmail_Supplier
                drM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceSupplierMSICID_Supplier
                drM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier

                drM("EInvoiceRegTIN_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegTIN_Buyer
                drM("EInvoiceRegNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegNumber_Buyer
                drM("EInvoiceBuyerIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceBuyerIsMalaysian
                drM("EInvoiceBuyerRegType") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegType
                drM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_NRIC
                drM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT
                drM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_BRN
                drM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_ARMY
                drM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegSSTNumber_Buyer
                drM("EInvoiceRegEmail_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegEmail_Buyer

                drM("EInvoiceAddressLine0_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine0_Supplier
                drM("EInvoiceAddressLine1_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine1_Supplier
                drM("EInvoiceAddressLine2_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine2_Supplier
                drM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressPostalZone_Supplier
                drM("EInvoiceAddressCityName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressCityName_Supplier
                drM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_Supplier
                drM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_Supplier

                drM("EInvoiceAddressLine0_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine0_Buyer
                drM("EInvoiceAddressLine1_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine1_Buyer
                drM("EInvoiceAddressLine2_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine2_Buyer
                drM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressPostalZone_Buyer
                drM("EInvoiceAddressCityName_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressCityName_Buyer
                drM("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_Buyer
                drM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_Buyer

                drM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegContactNumber_Supplier
                drM("EInvoiceRegContactNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegContactNumber_Buyer

                drM("EInvoiceVersion") = paramMyAcCusDebitNoteM.EInvoiceVersion
                drM("AcEInvoiceDocumentTypeID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentTypeID
                drM("EInvoiceDocumentNumber") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber
                drM("EInvoiceValidationUUID_Original") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID_Original
                drM("EInvoiceCancelReason") = paramMyAcCusDebitNoteM.EInvoiceCancelReason

                drM("EInvoiceDate") = paramMyAcCusDebitNoteM.EInvoiceDate
                ' The document date combined with the time of day at which the note was built.
                drM("EInvoiceDateTime") = paramMyAcCusDebitNoteM.EInvoiceDateTime
                drM("EInvoiceIssuerDigitalSignature") = paramMyAcCusDebitNoteM.EInvoiceIssuerDigitalSignature

                drM("AcEInvoiceCurrencyID") = paramMyAcCusDebitNoteM.AcEInvoiceCurrencyID
                drM("EInvoiceCurrencyRate") = paramMyAcCusDebitNoteM.EInvoiceCurrencyRate
                drM("AcEInvoiceBillingFrequencyID") = paramMyAcCusDebitNoteM.AcEInvoiceBillingFrequencyID
                If paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    drM("EInvoiceBillingPeriodStartDate") = System.DBNull.Value
                Else
                    drM("EInvoiceBillingPeriodStartDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    drM("EInvoiceBillingPeriodEndDate") = System.DBNull.Value
                Else
                    drM("EInvoiceBillingPeriodEndDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate
                End If
                drM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusDebitNoteM.AcEInvoiceItemTaxTypeID_Document
                drM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType
                drM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                drM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails
                drM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax
                drM("EInvoiceTotalExcludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalExcludingTax
                drM("EInvoiceTotalIncludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalIncludingTax
                drM("EInvoiceTotalNetAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalNetAmount
                drM("EInvoiceTotalDiscountValue") = paramMyAcCusDebitNoteM.EInvoiceTotalDiscountValue
                drM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalFeeChargeAmount
                drM("EInvoiceTotalTaxAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalTaxAmount
                drM("EInvoiceTotalPayableAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalPayableAmount
                drM("EInvoiceRoundingAmount") = paramMyAcCusDebitNoteM.EInvoiceRoundingAmount
                drM("AcEInvoicePaymentModeID") = paramMyAcCusDebitNoteM.AcEInvoicePaymentModeID
                drM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusDebitNoteM.EInvoiceSupplierBankAccountNumber
                drM("EInvoicePaymentTerms") = paramMyAcCusDebitNoteM.EInvoicePaymentTerms
                drM("EInvoicePrePaymentAmount") = paramMyAcCusDebitNoteM.EInvoicePrePaymentAmount
                If paramMyAcCusDebitNoteM.EInvoicePrePaymentDate Is Nothing Then
                    drM("EInvoicePrePaymentDate") = System.DBNull.Value
                Else
                    drM("EInvoicePrePaymentDate") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDate
                End If
                If paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    drM("EInvoicePrePaymentDateTime") = System.DBNull.Value
                Else
                    drM("EInvoicePrePaymentDateTime") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime
                End If
                drM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusDebitNoteM.EInvoicePrePaymentReferenceNumber
                drM("EInvoiceBillReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceBillReferenceNumber
                drM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusDebitNoteM.EInvoiceIsShippingRecipientApplicable
                drM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusDebitNoteM.EInvoiceIsBillingSameAsShipping
                drM("EInvoiceShippingRecipientName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientName
                drM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine0
                drM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine1
                drM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine2
                drM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressPostalZone
                drM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressCityName
                drM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                drM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                drM("EInvoiceShippingRecipientTIN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientTIN
                drM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber
                drM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientIsMalaysian
                drM("EInvoiceShippingRecipientRegType") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegType
                drM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                drM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                drM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN
                drM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                drM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormReferenceNumber
                drM("EInvoiceIncoterms") = paramMyAcCusDebitNoteM.EInvoiceIncoterms
                drM("EInvoiceFreeTradeAgreement") = paramMyAcCusDebitNoteM.EInvoiceFreeTradeAgreement
                drM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                drM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                drM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalDiscountAmount
                drM("EInvoiceAdditionalFeeAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalFeeAmount
                drM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesIsEnabled
                drM("EInvoiceOtherChargesAmount") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesAmount
                drM("EInvoiceOtherChargesReason") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesReason
                drM("EInvoiceSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionUUID
                drM("EInvoiceValidationUUID") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID
                If paramMyAcCusDebitNoteM.EInvoiceValidationDateTime Is Nothing Then
                    drM("EInvoiceValidationDateTime") = System.DBNull.Value
                Else
                    drM("EInvoiceValidationDateTime") = paramMyAcCusDebitNoteM.EInvoiceValidationDateTime
                End If
                If paramMyAcCusDebitNoteM.EInvoiceValidationDate Is Nothing Then
                    drM("EInvoiceValidationDate") = System.DBNull.Value
                Else
                    drM("EInvoiceValidationDate") = paramMyAcCusDebitNoteM.EInvoiceValidationDate
                End If
                drM("EInvoiceValidationLink") = paramMyAcCusDebitNoteM.EInvoiceValidationLink
                drM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentUUID
                drM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                drM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentIsRejected
                drM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                drM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                drM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                drM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    drM("EInvoiceSubmissionRequestDate") = System.DBNull.Value
                Else
                    drM("EInvoiceSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate
                End If
                drM("EInvoiceSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBy
                drM("EInvoiceSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBody
                If paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    drM("EInvoiceSubmissionResponseDate") = System.DBNull.Value
                Else
                    drM("EInvoiceSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate
                End If
                drM("EInvoiceSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBy
                drM("EInvoiceSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBody
                drM("EInvoiceSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseIsError
                drM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                drM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorCode
                drM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorMessage
                drM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorTarget
                drM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    drM("EInvoiceGetSubmissionRequestDate") = System.DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate
                End If
                drM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBy
                drM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    drM("EInvoiceGetSubmissionResponseDate") = System.DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate
                End If
                drM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBy
                drM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBody
                drM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseIsError
                drM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                drM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorCode
                drM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage
                drM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget
                drM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails
                drM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                drM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputDateTimeReceived") = System.DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                drM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus
                drM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                drM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                drM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                drM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                drM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                drM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                drM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                drM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                drM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                drM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = System.DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = System.DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = System.DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                drM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                drM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                drM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                drM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                drM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputCancelDateTime") = System.DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = System.DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                drM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                drM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    drM("EInvoiceCancelRequestDate") = System.DBNull.Value
                Else
                    drM("EInvoiceCancelRequestDate") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate
                End If
                drM("EInvoiceCancelRequestBy") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBy
                drM("EInvoiceCancelRequestBody") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBody
                If paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    drM("EInvoiceCancelResponseDate") = System.DBNull.Value
                Else
                    drM("EInvoiceCancelResponseDate") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate
                End If
                drM("EInvoiceCancelResponseBy") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBy
                drM("EInvoiceCancelResponseBody") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBody
                drM("EInvoiceCancelResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseIsError
                drM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                drM("EInvoiceCancelResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorCode
                drM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorMessage
                drM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorTarget
                drM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorDetails
                drM("EInvoiceProcessStamp") = paramMyAcCusDebitNoteM.EInvoiceProcessStamp
                drM("EInvoiceProcessName") = paramMyAcCusDebitNoteM.EInvoiceProcessName
                drM("EInvoiceProcessBy") = paramMyAcCusDebitNoteM.EInvoiceProcessBy
                If paramMyAcCusDebitNoteM.EInvoiceProcessStartDate Is Nothing Then
                    drM("EInvoiceProcessStartDate") = System.DBNull.Value
                Else
                    drM("EInvoiceProcessStartDate") = paramMyAcCusDebitNoteM.EInvoiceProcessStartDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceProcessEndDate Is Nothing Then
                    drM("EInvoiceProcessEndDate") = System.DBNull.Value
                Else
                    drM("EInvoiceProcessEndDate") = paramMyAcCusDebitNoteM.EInvoiceProcessEndDate
                End If
                drM("EInvoiceProcessLog") = paramMyAcCusDebitNoteM.EInvoiceProcessLog
                drM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusDebitNoteM.EInvoiceSEPSelfServiceUrl
                drM("EInvoiceMatchType") = paramMyAcCusDebitNoteM.EInvoiceMatchType
                drM("EInvoiceMatchDocumentNo") = paramMyAcCusDebitNoteM.EInvoiceMatchDocumentNo
                drM("EInvoiceMatchReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceMatchReferenceNumber
                ' The row is only staged in dtM. Nothing reaches the database until Update runs
                ' inside the transaction below.
                dtM.Rows.Add(drM)

                ' One detail row per line model, in list order.
                For Each myNewAcCusDebitNoteD In paramMyAcCusDebitNoteD

                    Dim drD As DataRow : drD = dtD.NewRow()

                    ' The GUID string made in DoCalculate.
                    drD("AcCusDebitNoteDID") = myNewAcCusDebitNoteD.AcCusDebitNoteDID
                    ' Matches the header's AcCusDebitNoteMID, which links each line to the header
                    ' row staged above.
                    drD("AcCusDebitNoteMID") = myNewAcCusDebitNoteD.AcCusDebitNoteMID
                    drD("ItemNo") = myNewAcCusDebitNoteD.ItemNo
                    drD("ItemDisplaySeq") = myNewAcCusDebitNoteD.ItemDisplaySeq
                    drD("AcCompanyID") = myNewAcCusDebitNoteD.AcCompanyID
                    drD("AcStockID") = myNewAcCusDebitNoteD.AcStockID
                    drD("AcStockUOMID") = myNewAcCusDebitNoteD.AcStockUOMID

                    drD("ItemUnitPrice") = myNewAcCusDebitNoteD.ItemUnitPrice
                    drD("ItemQuantity") = myNewAcCusDebitNoteD.ItemQuantity
                    drD("ItemGrossTotal") = myNewAcCusDebitNoteD.ItemGrossTotal
                    ' String fields that are Nothing go in as DBNull.
                    drD("ItemDiscountType") = If(myNewAcCusDebitNoteD.ItemDiscountType Is Nothing, DBNull.Value, myNewAcCusDebitNoteD.ItemDiscountType)
                    drD("ItemDiscountAmount") = myNewAcCusDebitNoteD.ItemDiscountAmount
                    drD("ItemTotalPrice") = myNewAcCusDebitNoteD.ItemTotalPrice
                    drD("ItemCurrencyRate") = myNewAcCusDebitNoteD.ItemCurrencyRate
                    drD("ItemLocalGrossTotal") = myNewAcCusDebitNoteD.ItemLocalGrossTotal
                    drD("ItemLocalDiscountAmount") = myNewAcCusDebitNoteD.ItemLocalDiscountAmount
                    drD("ItemLocalTotalPrice") = myNewAcCusDebitNoteD.ItemLocalTotalPrice
                    drD("ItemRemark1") = If(myNewAcCusDebitNoteD.ItemRemark1 Is Nothing, DBNull.Value, myNewAcCusDebitNoteD.ItemRemark1)
                    drD("ItemRemark2") = If(myNewAcCusDebitNoteD.ItemRemark2 Is Nothing, DBNull.Value, myNewAcCusDebitNoteD.ItemRemark2)

                    drD("MatchIsActive") = myNewAcCusDebitNoteD.MatchIsActive
                    drD("MatchType") = If(myNewAcCusDebitNoteD.MatchType Is Nothing, DBNull.Value, myNewAcCusDebitNoteD.MatchType)
                    drD("MatchDocumentNo") = If(myNewAcCusDebitNoteD.MatchDocumentNo Is Nothing, DBNull.Value, myNewAcCusDebitNoteD.MatchDocumentNo)
                    drD("MatchItemNo") = myNewAcCusDebitNoteD.MatchItemNo
                    drD("CreateBy") = If(myNewAcCusDebitNoteD.CreateBy Is Nothing, DBNull.Value, myNewAcCusDebitNoteD.CreateBy)
                    ' CreateDate and EditDate are checked with Is Nothing and read through .Value.
                    ' DoCalculate always fills them.
                    drD("CreateDate") = If(myNewAcCusDebitNoteD.CreateDate Is Nothing, DBNull.Value, myNewAcCusDebitNoteD.CreateDate.Value)
                    drD("EditBy") = If(myNewAcCusDebitNoteD.EditBy Is Nothing, DBNull.Value, myNewAcCusDebitNoteD.EditBy)
                    drD("EditDate") = If(myNewAcCusDebitNoteD.EditDate Is Nothing, DBNull.Value, myNewAcCusDebitNoteD.EditDate.Value)
                    drD("Stamp") = myNewAcCusDebitNoteD.Stamp
                    drD("AcTaxID") = If(myNewAcCusDebitNoteD.AcTaxID Is Nothing, DBNull.Value, myNewAcCusDebitNoteD.AcTaxID)
                    ' "Y" or "N", taken from the TaxInclusive cell.
                    drD("ItemIsGSTInclusive") = myNewAcCusDebitNoteD.ItemIsGSTInclusive
                    drD("ItemIsCapitalGoods") = myNewAcCusDebitNoteD.ItemIsCapitalGoods
                    drD("ItemGSTPercent") = myNewAcCusDebitNoteD.ItemGSTPercent
                    drD("ItemUnitPriceInput") = myNewAcCusDebitNoteD.ItemUnitPriceInput
                    drD("ItemUnitPriceWithGST") = myNewAcCusDebitNoteD.ItemUnitPriceWithGST
                    drD("ItemUnitPriceWithoutGST") = myNewAcCusDebitNoteD.ItemUnitPriceWithoutGST
                    drD("ItemGrossTotalWithGST") = myNewAcCusDebitNoteD.ItemGrossTotalWithGST
                    drD("ItemGrossTotalWithoutGST") = myNewAcCusDebitNoteD.ItemGrossTotalWithoutGST
                    drD("ItemDiscountAmountWithGST") = myNewAcCusDebitNoteD.ItemDiscountAmountWithGST
                    drD("ItemDiscountAmountWithoutGST") = myNewAcCusDebitNoteD.ItemDiscountAmountWithoutGST
                    drD("ItemTotalPriceWithGST") = myNewAcCusDebitNoteD.ItemTotalPriceWithGST
                    drD("ItemTotalPriceWithoutGST") = myNewAcCusDebitNoteD.ItemTotalPriceWithoutGST
                    drD("ItemGSTAmount") = myNewAcCusDebitNoteD.ItemGSTAmount
                    drD("ItemLocalGSTAmount") = myNewAcCusDebitNoteD.ItemLocalGSTAmount
                    drD("ItemLocalGrossTotalWithGST") = myNewAcCusDebitNoteD.ItemLocalGrossTotalWithGST
                    drD("ItemLocalGrossTotalWithoutGST") = myNewAcCusDebitNoteD.ItemLocalGrossTotalWithoutGST
                    drD("ItemLocalDiscountAmountWithGST") = myNewAcCusDebitNoteD.ItemLocalDiscountAmountWithGST
                    drD("ItemLocalDiscountAmountWithoutGST") = myNewAcCusDebitNoteD.ItemLocalDiscountAmountWithoutGST
                    drD("ItemLocalTotalPriceWithGST") = myNewAcCusDebitNoteD.ItemLocalTotalPriceWithGST
                    drD("ItemLocalTotalPriceWithoutGST") = myNewAcCusDebitNoteD.ItemLocalTotalPriceWithoutGST
                    drD("AccountNoItem") = myNewAcCusDebitNoteD.AccountNoItem
                    drD("AccountNoGST") = myNewAcCusDebitNoteD.AccountNoGST
                    drD("AcAccountDepartmentID") = myNewAcCusDebitNoteD.AcAccountDepartmentID
                    drD("AcAccountJobID") = myNewAcCusDebitNoteD.AcAccountJobID
                    drD("AcTariffID") = If(myNewAcCusDebitNoteD.AcTariffID Is Nothing, DBNull.Value, myNewAcCusDebitNoteD.AcTariffID)
                    drD("StockBarcode") = If(myNewAcCusDebitNoteD.StockBarcode Is Nothing, DBNull.Value, myNewAcCusDebitNoteD.StockBarcode)
                    drD("ItemRemark3") = If(myNewAcCusDebitNoteD.ItemRemark3 Is Nothing, DBNull.Value, myNewAcCusDebitNoteD.ItemRemark3)

                    drD("AcEInvoiceItemClassificationID") = If(myNewAcCusDebitNoteD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, myNewAcCusDebitNoteD.AcEInvoiceItemClassificationID)
                    ' Assigned without a Nothing check. DoCalculate always sets it from the remark
                    ' text, so it is never Nothing here.
                    drD("EInvoiceItemDescription") = myNewAcCusDebitNoteD.EInvoiceItemDescription
                    drD("EInvoiceItemUnitPrice") = myNewAcCusDebitNoteD.EInvoiceItemUnitPrice
                    drD("AcEInvoiceItemTaxTypeID") = myNewAcCusDebitNoteD.AcEInvoiceItemTaxTypeID
                    drD("EInvoiceItemTaxRate") = myNewAcCusDebitNoteD.EInvoiceItemTaxRate
                    drD("EInvoiceItemTaxAmount") = myNewAcCusDebitNoteD.EInvoiceItemTaxAmount
                    drD("EInvoiceItemTaxExemptionDetails") = If(myNewAcCusDebitNoteD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, myNewAcCusDebitNoteD.EInvoiceItemTaxExemptionDetails)
                    drD("EInvoiceItemAmountExemptedFromTax") = myNewAcCusDebitNoteD.EInvoiceItemAmountExemptedFromTax
                    drD("EInvoiceItemSubTotal") = myNewAcCusDebitNoteD.EInvoiceItemSubTotal
                    drD("EInvoiceItemTotalExcludingTax") = myNewAcCusDebitNoteD.EInvoiceItemTotalExcludingTax
                    drD("EInvoiceItemQuantity") = myNewAcCusDebitNoteD.EInvoiceItemQuantity
                    drD("EInvoiceItemMeasurement") = If(myNewAcCusDebitNoteD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, myNewAcCusDebitNoteD.EInvoiceItemMeasurement)
                    drD("EInvoiceItemDiscountRate") = myNewAcCusDebitNoteD.EInvoiceItemDiscountRate
                    drD("EInvoiceItemDiscountAmount") = myNewAcCusDebitNoteD.EInvoiceItemDiscountAmount
                    drD("EInvoiceItemFeeChargeRate") = myNewAcCusDebitNoteD.EInvoiceItemFeeChargeRate
                    drD("EInvoiceItemFeeChargeAmount") = myNewAcCusDebitNoteD.EInvoiceItemFeeChargeAmount
                    drD("EInvoiceItemProductTariffCode") = If(myNewAcCusDebitNoteD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, myNewAcCusDebitNoteD.EInvoiceItemProductTariffCode)
                    drD("AcEInvoiceItemOriginCountryID") = If(myNewAcCusDebitNoteD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, myNewAcCusDebitNoteD.AcEInvoiceItemOriginCountryID)

                    dtD.Rows.Add(drD)

                Next

                ' Header first, then lines, in one transaction. If the line insert fails, the
                ' header insert is rolled back and the method returns False.
                objConn.Open()
                ' When an Update throws before Commit, disposing the uncommitted transaction is
                ' what performs the rollback described above.
                Using objTrans As SqlClient.SqlTransaction = objConn.BeginTransaction()
                    ' Setting the transaction on each select command is what lets the
                    ' builder-generated inserts run inside it on the open connection.
                    sqlDA.SelectCommand.Transaction = objTrans
                    sqlDAD.SelectCommand.Transaction = objTrans
                    ' Header before lines, in the order the rows were staged.
                    sqlDA.Update(dtM)
                    sqlDAD.Update(dtD)
                    ' Nothing is made permanent until both updates have succeeded.
                    objTrans.Commit()
                End Using

            End Using

            ' True means both inserts were committed.
            myResult = True
        Catch ex As Exception
            ' On any failure, including a column name the table lacks, only the message goes back,
            ' and nothing of this note has been committed.
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Posts a saved note by running pfPostCusDebitNoteEInvoice with its ID, so it must run after
    ''' DoSaveToDatabase has written the note. Any error is returned as False with the message.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcCusDebitNoteM As SmartAcc.DynaMod.Models.AcCusDebitNoteM, ByRef paramError As String) As Boolean
        ' Stays False unless the procedure runs without an error.
        Dim myResult As Boolean = False

        Try

            Using myConnPost As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
                ' ExecuteNonQuery needs an open connection, unlike the adapter calls in
                ' DoSaveToDatabase.
                myConnPost.Open()

                ' The note ID goes in as a parameter rather than being joined into the EXEC text.
                Dim myCmd As New SqlClient.SqlCommand("EXEC pfPostCusDebitNoteEInvoice @AcCusDebitNoteMID", myConnPost)
                myCmd.CommandType = CommandType.Text
                ' 60 × 10 = 600 seconds before the command times out.
                myCmd.CommandTimeout = 60 * 10

                ' AddWithValue takes the parameter type from the value, here the string note ID.
                myCmd.Parameters.AddWithValue("AcCusDebitNoteMID", paramMyAcCusDebitNoteM.AcCusDebitNoteMID)
                ' The rows-affected count is not checked. Any error raised by the procedure comes
                ' back as an exception and becomes a False result below.
                myCmd.ExecuteNonQuery()

                myConnPost.Close()
            End Using

            ' True means the procedure ran without raising an error.
            myResult = True
        Catch ex As Exception
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' The sheet must contain each of these names as a column. The caller runs this before the file
    ''' loop.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            ' Cleared first, so calling this on every run leaves one copy of each name rather than
            ' adding them again.
            .Clear()
            ' Twenty-two names. Every column the import reads later is among them, so once the
            ' check passes, no later lookup by these names fails because the column is missing.
            .Add("Document Date")
            .Add("Document Number")
            .Add("Customer ID")
            .Add("CompanyName")
            .Add("Salesman ID")
            .Add("TERMS")
            .Add("Document Reference")
            .Add("Document Number Original")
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
    ''' Returns True only when every expected column is present, and lists each missing one in
    ''' paramColumnsNotFound. A dataset that is Nothing or has no tables throws inside and gives
    ''' False. The list then holds only the names found missing before the error.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean

        ' Starts False, so any path that does not reach the count check below returns False.
        Dim myResult As Boolean = False

        Try

            ' Counts missing names. The list receives the same names in the order of
            ' FExpectedColumnList.
            Dim cntColumnsNotFound As Integer = 0

            For Each myColumnNameRequired In FExpectedColumnList

                ' Only the first table is checked, matching the rest of the import, which reads
                ' Tables(0) alone.
                If dsExcelImported.Tables(0).Columns.IndexOf(myColumnNameRequired) < 0 Then
                    cntColumnsNotFound += 1
                    ' Appends to the caller's list. If that list were Nothing, Add would throw,
                    ' and the method would return False through the handler.
                    paramColumnsNotFound.Add(myColumnNameRequired)
                End If

            Next

            ' A single missing column is enough to fail. For example, a sheet lacking only "SEQ"
            ' gives False with one entry in the list.
            If cntColumnsNotFound = 0 Then
                myResult = True
            Else
                myResult = False
            End If

        Catch ex As Exception
            ' The caller treats this False the same as missing columns and moves the file to the
            ' Error folder.
            myResult = False

        End Try

        Return myResult

    End Function

End Class
