Imports System.Data.SqlClient
Imports ValbeRo.EldeNix.DynaMod.InventoryMan.Models
Imports ValbeRo.EldeNix.DynaMod.PurchaseMan.Models
Imports ValbeRo.EldeNix.DynaMod.Models
Imports System.IO
Imports System.Text
Imports System.Configuration

''' <summary>
''' Integration task that imports supplier debit notes from spreadsheets in ImportPath. It saves and
''' posts each new document with its lines, then files the spreadsheet into Error or Processed.
''' </summary>
Public Class SmartIntegrationTaskRun_SYLANOR_IMPORT_SUP_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase
    ''' <summary>
    ''' Replaced at the start of each run. It is passed to SmartCompanySystemSetting and to the
    ''' AcSupplier lookup in DoCalculate.
    ''' </summary>
    Dim myConnection As New SqlClient.SqlConnection

    ''' <summary>
    ''' Column names a sheet must have to pass IsValidExcelColumns. DoInit_ExpectedColumnList fills
    ''' it.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' Set by DoCalculate when a Currency Rate is zero. DoSyncData reads it after each calculation
    ''' and then clears it.
    ''' </summary>
    Dim isHasError As Boolean = False
    ''' <summary>
    ''' Message that goes with isHasError. It is logged by DoSyncData and then cleared.
    ''' </summary>
    Dim ErrorMsg As String = ""
    ''' <summary>
    ''' Per-file flag. True sends the current spreadsheet to Error after all its documents have been
    ''' tried. It is reset after the move.
    ''' </summary>
    Dim isMoveToError As Boolean = False

    ''' <summary>
    ''' Runs the base task flow. The import itself happens in DoSyncData.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)

        ' The trigger method is handed to the base flow unchanged, and this override adds no steps
        ' before or after that call.
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' Identifies this task to SmartIntegrationTaskBase.
    ''' </summary>
    Public Sub New()
        ' This value is set in the constructor, so it is in place before any run starts. It is the
        ' enum member whose name matches this class's suffix.
        AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.SYLANOR_IMPORT_SUP_DEBIT_NOTE
    End Sub

    ''' <summary>
    ''' Processes every matching file in ImportPath. For each file it reads the sheet, trims key
    ''' text columns, and checks the required columns and locations. Then, for each document number
    ''' not yet in the database, it builds, saves and posts a debit note. A file ends in Error after
    ''' a format error or a zero Currency Rate, and in Processed otherwise. It stays in place after
    ''' a location error or an exception.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base step runs first, before this task clears its own flags and before any file is
        ' read.
        MyBase.DoSyncData()
        ' These flags are class fields shared with DoCalculate, so they are cleared at the start
        ' of each run.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        Dim mySQL As String = ""
        Dim myErrorMessage As String = ""
        Dim mySyncDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' This counts files started in this run, one for each pass of the file loop, including
        ' files that later fail a check. It does not count documents.
        Dim myTotalRecord As Integer = 0
        Dim myActionDescription As String = String.Empty


        ' Fills FExpectedColumnList before any file is checked.
        DoInit_ExpectedColumnList()

        '//---- Open database connection 
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        ' Both objects are created before the Try, so an error while they are built is not handled
        ' by this method's Catch and goes to the caller. The company setting is built once per run
        ' on the connection opened just above. Every DoCalculate call reads the header and line
        ' accounts, the default line location and the company's e-invoice registration from it.
        Dim myCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' Only its EInvoiceVersion is read, by DoCalculate, which copies it onto each header. It
        ' is built once here and shared by every document in every file.
        Dim myEInvoiceApi As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try

            ' Set only by the duplicate check inside the document loop. It decides the final
            ' status and whether processed files are deleted from the import folder.
            Dim isHasErrorSync As Boolean = False

            Dim myIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)
            ' MyImportCounter is the 1-based position shown in the progress text.
            ' MyTotalImportFiles is fixed once the file list has been read.
            Dim MyImportCounter As Integer = 0
            Dim MyTotalImportFiles As Integer = 0
            Dim myPath As String = ImportPath 'Get from Setting
            ' The pattern is passed to Directory.GetFiles as a search pattern, so the wildcards *
            ' and ? apply to file names in the import folder.
            Dim myFilePattern As String = FileFormatFileName 'Get from Setting

            ' Both folders sit inside the import folder and are created on first use.
            Dim errorFilePath As String = Path.Combine(myPath, "Error")
            Dim successFilePath As String = Path.Combine(myPath, "Processed")

#Region "Reading Actual File"

            ' If ImportPath is missing or cannot be read, GetFiles throws, and the outer Catch
            ' marks the run as failed before any file is touched. The sort that follows orders
            ' files by their full path text, not by file time. First-in-first-out therefore holds
            ' only when file names sort in the order the files arrived.
            Dim arrOfFiles As String()

            ' TopDirectoryOnly keeps the Error and Processed subfolders, which sit inside myPath,
            ' out of the scan.
            arrOfFiles = Directory.GetFiles(myPath, myFilePattern, SearchOption.TopDirectoryOnly)

            'Sort The Files FIFO (First In First Out)
            Array.Sort(arrOfFiles)

            ' With no matching files, the loop body never runs and isHasErrorSync stays False. The
            ' final check then depends only on SyncStatus as it stood before the loop.
            MyTotalImportFiles = arrOfFiles.Length
            ' Position is advanced before each file is processed, so it shows files started rather
            ' than files finished.
            pbarMaster.Properties.Maximum = MyTotalImportFiles
            pbarMaster.Position = 0

            ' Each pass handles one spreadsheet on its own: its dataset, its logs and its filing
            ' decision are all local. isHasErrorSync, SyncStatus and isMoveToError are the only
            ' values carried from one file to the next.
            For Each myFile In arrOfFiles
                ' This reads the status the previous file left behind before it is reset below. A
                ' location failure in any earlier file therefore still marks the run as failed. A
                ' failure in the last file is caught instead by the final check after the loop,
                ' which reads SyncStatus directly.
                If SyncStatus = SyncStatusEnum.Failed Then isHasErrorSync = True
                ' This flag is declared inside the loop, so every file starts with it False. Only
                ' the duplicate-date check sets it.
                Dim isFileHasError As Boolean = False

                ' SyncStatus is reset per file, so a location failure in an earlier file does not
                ' block the next one.
                SyncStatus = SyncStatusEnum.Success

                ' The counters advance before any check runs, so a file that fails its column or
                ' location check still moves the progress numbers.
                MyImportCounter += 1
                myTotalRecord += 1
                ' Process each file here
                lblProgress.Text = $"Processing file: {myFile} [{MyImportCounter.ToString("n0")}/{MyTotalImportFiles.ToString("n0")} files]"
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' The work runs on the UI thread, since it writes lblProgress and pbarMaster
                ' directly. DoEvents lets them repaint between steps.
                Application.DoEvents()

                ' A fresh builder for each file holds that file's column-format message, so it can
                ' be logged as one block. Messages from earlier files never appear in it.
                Dim myLog As New StringBuilder
                Dim myExcelLib As New SmartExcelLib
                ' This call is not wrapped in its own Try. If it throws, the outer Catch ends the
                ' whole run, and this file and every later one stay in the import folder.
                myExcelLib.DoImportFile(myFile, True)
                Dim ds = myExcelLib.DatasetForProcessing

                ' Trimming happens before the location check and the document grouping. A value
                ' with stray spaces therefore matches the same location, and groups under the same
                ' document number, as its trimmed form. A column absent from the sheet, or a
                ' DBNull cell, is left as it is.
                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                    ' Only the first table is trimmed and read. This is the same table that
                    ' IsValidExcelColumns checks and that the document loop filters.
                    Dim dt As DataTable = ds.Tables(0)
                    'check trim empty space
                    Dim myExcelTrimColumnList As String() = {"Document Number", "Supplier ID", "Supplier Name", "Document Reference", "Document Remark", "Stock ID",
                                                           "Item Remark 1", "UOM ID", "Location ID", "Classification"}
                    For Each row As DataRow In dt.Rows
                        For Each colName In myExcelTrimColumnList
                            If dt.Columns.Contains(colName) AndAlso Not IsDBNull(row(colName)) Then
                                ' The trimmed text is written back into the same DataTable. Every
                                ' later read of these columns therefore sees the trimmed value,
                                ' including the RowFilter views, the ToTable copies and
                                ' DoCalculate. A cell holding only spaces becomes an empty string.
                                row(colName) = row(colName).ToString().Trim()
                            End If
                        Next
                    Next

                    ' Columns read later but not required are added empty when the sheet lacks them.
                    For Each colName As String In New String() {"Supplier Name", "Document Reference", "Document Remark", "TaxAmt"}
                        ' A String column added this way holds DBNull in every existing row. Later
                        ' reads call ToString on those cells and get an empty string. For TaxAmt,
                        ' the empty string keeps the tax at zero.
                        If Not dt.Columns.Contains(colName) Then dt.Columns.Add(colName, GetType(String))
                    Next
                End If
                ' A new list is created for each file. IsValidExcelColumns fills it with the
                ' expected names the sheet lacks, in the order of FExpectedColumnList.
                Dim MissingColumnList As New List(Of String)
                ' A null dataset, or one without tables, also fails here, because
                ' IsValidExcelColumns turns the resulting exception into False. The file then goes
                ' to Error with no column names listed.
                If Not IsValidExcelColumns(ds, MissingColumnList) Then
                    myLog.AppendLine()
                    myLog.AppendLine($"Invalid File Format: {myFile}{vbCrLf}Columns must exists for:")
                    ' SyncErrorLog is not cleared per file here, so the messages of every file in
                    ' the run build up in it. myLog is written to the progress log at once and
                    ' then dropped with the file.
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine($"Invalid File Format: {myFile}{vbCrLf}Columns must exists for:")
                    ' One line is written per missing name, in both logs, in the order the names
                    ' appear in FExpectedColumnList.
                    For Each missingColumn In MissingColumnList
                        myLog.AppendLine($"{missingColumn}")
                        SyncErrorLog.AppendLine($"{missingColumn}")
                    Next
                    DoAddLog(myLog.ToString)

                    ' Creating the folder happens outside the inner Try. If the Error folder
                    ' cannot be created, the outer Catch ends the whole run, and this file stays
                    ' where it is.
                    If Not Directory.Exists(errorFilePath) Then
                        Directory.CreateDirectory(errorFilePath)
                    End If
                    Try

                        ' Copying with overwrite and then deleting acts as a move that replaces a
                        ' same-named file left in Error by an earlier run. If the delete fails,
                        ' the copy stays in Error and the original remains in the import folder
                        ' for the next run.
                        File.Copy(myFile, Path.Combine(errorFilePath, Path.GetFileName(myFile)), True)

                        File.Delete(myFile)
                    Catch ex As Exception
                        ' A failed move is recorded in SyncErrorLog and the loop goes on to the
                        ' next file. The run is already marked as failed just below, whichever way
                        ' the move went.
                        SyncErrorLog.AppendLine($"Failed to move file to {errorFilePath}. {ex.Message}")
                    End Try
                    ' Nothing from a file that fails the column check reaches the database.
                    isHasErrorSync = True
                    Continue For
                End If

                ' This view covers every row of the first table and is used only to produce the
                ' distinct Location IDs below.
                Dim dv0 As New DataView(ds.Tables(0))
                Dim myTrimCheckList As String() = {"Location ID"}
                ' ToTable with True keeps one row per distinct value. An empty or DBNull Location
                ' ID is one more distinct value, and it reaches IsLocationExists as an empty
                ' string.
                Dim dtHeader0 As DataTable = dv0.ToTable(True, myTrimCheckList)
                'For Checking Validation
                Dim myLogTrim As New StringBuilder
                ' Each distinct Location ID in the file is checked once. One unknown location
                ' marks the whole file as failed, even when its other rows are valid.
                For Each row0 As DataRow In dtHeader0.Rows
                    Dim row0LocationID As String = row0("Location ID").ToString
                    ' This is one call per distinct Location ID, not one per sheet row. A file
                    ' that repeats the same location on a hundred rows makes a single check.
                    If Not SmartIntegrationLib.IsLocationExists(row0LocationID, myDBConnection) Then
                        DoAddLog($"Location ID: {row0LocationID} not found.")
                        myLogTrim.AppendLine($"Location ID: {row0LocationID} not found.")
                        SyncErrorLog.AppendLine($"{myFile}: Location ID: {row0LocationID} not found.")
                        ' Setting Failed does not stop the loop. Every unknown location in the
                        ' file is reported in the same pass, so all of them can be corrected
                        ' before the next run.
                        SyncStatus = SyncStatusEnum.Failed
                    End If
                Next

                ' A Location ID failure skips this whole block, including the move to Error or
                ' Processed. The spreadsheet stays in the import folder and is checked again on
                ' the next run.
                If SyncStatus <> SyncStatusEnum.Failed Then


                    ' Field(Of String) requires the column to hold strings and throws
                    ' InvalidCastException for any other type. A DBNull Document Number becomes
                    ' Nothing. Distinct reduces the item rows to one entry per document.
                    Dim allDocNumberList = ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(row) row.Field(Of String)("Document Number")).Distinct().ToList()

                    ' totalCount is fixed before the loop. Documents that are skipped as existing
                    ' or as duplicates still count toward it in the progress text.
                    Dim processedCount As Integer = 0
                    Dim totalCount As Integer = allDocNumberList.Count

                    ' Each pass handles one document number. Any number of item rows share that
                    ' number, and together they become one header and its lines.
                    For Each docNumber In allDocNumberList
                        processedCount += 1
                        lblProgress.Text = $"Processing document: {docNumber} [{processedCount.ToString("n0")}/{totalCount.ToString("n0")} documents]"
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        ' This existence check is what lets a spreadsheet left in the import
                        ' folder be run again. Document numbers already saved are logged and
                        ' skipped instead of being inserted a second time.
                        If Not SmartIntegrationLib.IsExists_AcSupDebitNoteMID(docNumber, myDBConnection) Then
                            DoAddLog($"Creating New Document: {docNumber}")
                            Application.DoEvents()

                            ' A new view is made for each document. Setting RowFilter on it does
                            ' not change ds.Tables(0), so the next document again sees every row
                            ' of the sheet.
                            Dim dv As New DataView(ds.Tables(0))
                            ' The text built here is used only as a DataView RowFilter expression,
                            ' on this view and on dv2 below. It is not sent to the database.
                            Dim myRowData = New SymeTra("[Document Number] = @DocumentNumber#s")
                            myRowData.SetParameter("DocumentNumber", docNumber, True)
                            ' The same filter expression is reused for the item rows further down.
                            ' The header and the lines of a document therefore come from the same
                            ' set of sheet rows.
                            dv.RowFilter = myRowData.GenerateScript(False)
                            ' If the filter matches no sheet rows, the CopyToDataTable call below
                            ' throws InvalidOperationException, which ends the whole run through
                            ' the outer Catch. The header columns listed here are also the only
                            ' columns DoCalculate can read from its header row.
                            Dim myColumnList As String() = {"Document Number", "Document Date", "Supplier ID", "Supplier Name", "Document Reference",
                                                   "Document Remark", "Location ID", "Currency Rate", "Document Number Orig"}
                            ' ToTable needs every listed column to exist. "Supplier Name",
                            ' "Document Reference" and "Document Remark" are not in
                            ' FExpectedColumnList and were added empty above when missing; a sheet
                            ' without "Document Number Orig" has already gone to Error.
                            Dim dt As DataTable = dv.ToTable(False, myColumnList)

                            ' Ensure unique records based on Document Number and Document Date
                            dt = dt.AsEnumerable().
                                 GroupBy(Function(row) New With {Key .AcSupInvoiceMID = row("Document Number"),
                                                                 Key .DocumentDate = row("Document Date")}).
                                 Select(Function(grp) grp.First()).
                                 CopyToDataTable()

                            ' The grouping above collapses rows that share both Document Number
                            ' and Document Date. More than one row here means the same number
                            ' appears with different dates. Such a document is skipped, and
                            ' isHasErrorSync marks the run as failed. Rows with the same number
                            ' and date but different supplier or remark values collapse into the
                            ' first row, whose values are used.
                            If dt.Rows.Count > 1 Then
                                DoAddLog("----------------------------------------------------------------------------------------------------")
                                DoAddLog($"Record skipped due to Duplicate AcSupDebitNoteMID within the Excel: {docNumber}")
                                DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                Application.DoEvents()
                                isHasErrorSync = True
                                ' This per-file flag changes only the later filing step. The
                                ' duplicate document itself is not saved, but the other document
                                ' numbers in the same file are still processed.
                                isFileHasError = True
                            Else

                                ' The loop body runs on the single header row left after the
                                ' grouping above, so each document is calculated, saved and posted
                                ' once.
                                For Each row As DataRow In dt.Rows

#Region "Header Variable"


                                    ' These header values are read for the log only. DoCalculate
                                    ' reads the same row again.
                                    Dim myDocumentDate As String = row("Document Date").ToString
                                    Dim myAcSupplierID As String = row("Supplier ID").ToString
                                    ' The term is fixed rather than read from the sheet.
                                    ' DoCalculate sets the same value on the header it builds.
                                    Dim myAcTermID As String = "CASH"
                                    Dim myDocumentReference As String = row("Document Reference").ToString
                                    Dim myDocumentRemark As String = row("Document Remark").ToString
                                    Dim myMatchDocumentNo As String = row("Document Number Orig").ToString
                                    'Supplier Detail


                                    DoAddLog($"Document Date: {myDocumentDate}")
                                    DoAddLog($"Supplier ID : {myAcSupplierID}")
                                    DoAddLog($"AcTerm ID : {myAcTermID}")
                                    DoAddLog($"Document Reference : {myDocumentReference}")
                                    DoAddLog($"Document Remark : {myDocumentRemark}")
                                    DoAddLog($"Match Document No : {myMatchDocumentNo}")
                                    Application.DoEvents()

                                    ' A second view with the same filter supplies the item
                                    ' columns. Every sheet row with this document number becomes
                                    ' one item row, including a row whose item cells are blank.
                                    Dim dv2 As New DataView(ds.Tables(0))
                                    dv2.RowFilter = myRowData.GenerateScript(False)

                                    ' In DoCalculate, line totals come from Quantity, Unit Price
                                    ' and Discount, not from the sheet's Amount column.
                                    Dim myColumnList2 As String() = {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount",
                                                                      "TaxAmt", "Amount", "Classification"}
                                    ' ToTable needs every listed column. "TaxAmt" is not in
                                    ' FExpectedColumnList, so it was added empty above when
                                    ' missing.
                                    Dim dt2 As DataTable = dv2.ToTable(False, myColumnList2)

                                    ' This loop only logs the item values. DoCalculate parses them
                                    ' again when it builds the lines.
                                    Dim idx As Integer = 0
                                    For Each row2 As DataRow In dt2.Rows
                                        idx += 1
                                        Dim myAcStockID As String = row2("Stock ID").ToString
                                        Dim myAcStockUOMID As String = row2("UOM ID").ToString
                                        Dim myItemRemark1 As String = row2("Item Remark 1").ToString
                                        Dim myItemQuantity As Decimal = 0.0
                                        Dim myItemUnitPrice As Decimal = 0.0
                                        Dim myItemDiscountAmount As Decimal = 0.0
                                        Dim myDiscountPercent As String = String.Empty
                                        Dim TaxAmt As Decimal = 0.0
                                        Dim myClassification As String = row2("Classification").ToString
                                        ' These conversions run outside any inner Try. A
                                        ' non-numeric Quantity, Unit Price, Discount or TaxAmt
                                        ' ends the run through the outer Catch before DoCalculate
                                        ' is reached. A blank or DBNull cell gives an empty string
                                        ' and stays zero.
                                        If Not String.IsNullOrEmpty(row2("TaxAmt").ToString) Then
                                            ' A cell already read as a number converts directly. A
                                            ' text cell is parsed with the current culture, so a
                                            ' value such as "1,5" can be read differently on
                                            ' machines with different regional settings.
                                            TaxAmt = Convert.ToDecimal(row2("TaxAmt"))
                                        End If
                                        If Not String.IsNullOrEmpty(row2("Quantity").ToString) Then
                                            myItemQuantity = Convert.ToDecimal(row2("Quantity"))
                                        End If
                                        If Not String.IsNullOrEmpty(row2("Unit Price").ToString) Then
                                            myItemUnitPrice = Convert.ToDecimal(row2("Unit Price"))
                                        End If
                                        If Not String.IsNullOrEmpty(row2("Discount").ToString) Then
                                            myItemDiscountAmount = Convert.ToDecimal(row2("Discount"))
                                        End If


                                        DoAddLog($"   Item No: {idx.ToString()}")
                                        DoAddLog($"   Stock ID: {myAcStockID}")
                                        DoAddLog($"   UOM ID: {myAcStockUOMID}")
                                        DoAddLog($"   Item Remark 1 : {myItemRemark1}")
                                        ' Quantity is logged with no decimals, so 2.4 shows as 2
                                        ' in the log. The line DoCalculate builds keeps 2.4.
                                        DoAddLog($"   Quantity : {myItemQuantity.ToString("N0")}")
                                        DoAddLog($"   Unit Price : {myItemUnitPrice.ToString("N2")}")
                                        DoAddLog($"   Discount : {myItemDiscountAmount.ToString("N2")}")
                                        DoAddLog($"   TaxAmt : {TaxAmt.ToString("N2")}")

                                        DoAddLog($"   Classification : {myClassification}")
                                        Application.DoEvents()

                                    Next

#End Region

                                    Dim myNewAcSupDebitNoteM As New ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteM
                                    Dim myNewAcSupDebitNoteD As New List(Of ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteD)
                                    Dim myIsCalculated As Boolean = False
                                    Dim myErrorDesc As String = String.Empty

                                    ' The single-row header table and the item table come from the
                                    ' same filter, and the company setting and API client are the
                                    ' per-run objects built before the file loop.
                                    myIsCalculated = DoCalculate(dt, dt2, myNewAcSupDebitNoteM, myNewAcSupDebitNoteD, myCompanySetting, myEInvoiceApi, myErrorDesc)

                                    ' DoCalculate reports a zero Currency Rate through isHasError
                                    ' and ErrorMsg, not through its return value or myErrorDesc.
                                    ' This check therefore has to stay ahead of the myIsCalculated
                                    ' test below. If it came after, the zero-rate case would throw
                                    ' with an empty message and end the whole run. Exit For leaves
                                    ' only the one-row header loop. The other document numbers in
                                    ' the same file are still saved and posted, and isMoveToError
                                    ' sends the file to Error once they are done.
                                    If isHasError = True Then
                                        DoAddLog("----------------------------------------------------------------------------------------------------")
                                        DoAddLog(ErrorMsg)
                                        SyncErrorLog.AppendLine($"{docNumber}: {ErrorMsg}")
                                        isHasErrorSync = True
                                        DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                        ' DoCalculate only ever sets these two fields and never
                                        ' clears them. Without this reset, the next document would
                                        ' enter this branch again even after a good calculation.
                                        ' After the reset, isMoveToError alone carries the failure
                                        ' to the filing step.
                                        isHasError = False
                                        ErrorMsg = ""
                                        isMoveToError = True
                                        Exit For
                                    End If

                                    If Not myIsCalculated Then
                                        ' A calculation failure leaves DoSyncData through its
                                        ' outer Catch. The remaining documents and files of this
                                        ' run are not processed, and the current spreadsheet is
                                        ' not moved, so the next run picks it up again.
                                        Throw New Exception(myErrorDesc)
                                    End If

                                    lblProgress.Text = $"Saving document: {docNumber}..."
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()
                                    Dim myErrorSave As String = String.Empty
                                    ' The header and lines are inserted together in one
                                    ' transaction. A failure comes back as myErrorSave and is
                                    ' raised just below.
                                    Dim myIsSaved = DoSaveToDatabase(myNewAcSupDebitNoteM, myNewAcSupDebitNoteD, myErrorSave, dt)

                                    ' A save failure ends the whole run in the same way as a
                                    ' calculation failure, and the file stays in the import
                                    ' folder. No part of the document was committed, so the next
                                    ' run finds the number missing and tries the document again.
                                    If Not myIsSaved Then
                                        Throw New Exception(myErrorSave)
                                    End If

                                    lblProgress.Text = $"Posting document: {docNumber}..."
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()
                                    Dim myErrorPost As String = String.Empty
                                    ' Posting runs on its own connection after the save has
                                    ' finished, and no transaction spans the two. If posting
                                    ' fails, the saved note stays in the database unposted. A
                                    ' later run skips that document number, because the existence
                                    ' check above then finds it.
                                    Dim myIsPosted = DoPostingTransaction(myNewAcSupDebitNoteM, myErrorPost)

                                    ' A posting failure ends the run through the outer Catch. The
                                    ' remaining documents and files of this run wait for the next
                                    ' run.
                                    If Not myIsPosted Then
                                        Throw New Exception(myErrorPost)
                                    End If

                                Next

                            End If
                        Else
                            ' Finding an existing document sets no error flag. A file that holds
                            ' only existing documents therefore goes to Processed, and the run can
                            ' still end as a success.
                            DoAddLog($"Record skipped due to Document already exists: {docNumber}")
                            Application.DoEvents()
                        End If
                    Next


                    ' isMoveToError is set when any document in this file had a zero Currency
                    ' Rate. The whole file then goes to Error, even though its other documents
                    ' were saved and posted. On a rerun those documents are skipped as already
                    ' existing.
                    If isMoveToError Then

                        ' As in the column-format case, the folder is created outside the inner
                        ' Try. A failure here ends the run through the outer Catch, even though
                        ' this file's documents are already in the database.
                        If Not Directory.Exists(errorFilePath) Then
                            Directory.CreateDirectory(errorFilePath)
                        End If
                        Try

                            File.Copy(myFile, Path.Combine(errorFilePath, Path.GetFileName(myFile)), True)

                            File.Delete(myFile)
                        Catch ex As Exception
                            SyncErrorLog.AppendLine($"Failed to move file to {errorFilePath}. {ex.Message}")
                        End Try

                        ' Reset so the next file starts unflagged.
                        isMoveToError = False
                    Else
                        ' Processed is created the first time any file reaches this branch, and
                        ' later files reuse it.
                        If Not Directory.Exists(successFilePath) Then
                            Directory.CreateDirectory(successFilePath)
                        End If
                        Try
                            'save to success
                            File.Copy(myFile, Path.Combine(successFilePath, Path.GetFileName(myFile)), True)
                            ' The copy to Processed is made in every case. The import file is
                            ' deleted only while isFileHasError is still False. Once a duplicate
                            ' document has been met in this file, the file also stays in the import
                            ' folder.
                            If Not isFileHasError Then
                                ' delete the file for Import
                                File.Delete(myFile)
                            End If

                        Catch ex As Exception
                            ' A filing failure is written to the log only. The documents of this
                            ' file are already saved and posted by this point.
                            DoAddLog(ex.Message)
                            Application.DoEvents()
                        End Try

                    End If

                End If

            Next


#End Region

            ' The run fails when a file had missing columns, a duplicate document or a document
            ' that failed its calculation, or failed its location check.
            If isHasErrorSync = False AndAlso SyncStatus <> SyncStatusEnum.Failed Then
                lblProgress.Text = $"Process completed."
                Application.DoEvents()
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = $"Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception

            ' This Catch handles any exception not caught further in, including the rethrown
            ' calculation, save and posting failures. The file being handled stays in the import
            ' folder, and files not yet reached are left for the next run.
            lblProgress.Text = $"Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed


            ' Only the exception text is added to SyncErrorLog, with no file path or document
            ' number attached. The progress log lines just before the failure show which document
            ' was being handled.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()

        End Try

    End Sub


    ''' <summary>
    ''' Builds the debit note header and its lines from one header row and the item rows of the same
    ''' document. On any exception it returns False with paramError set. A zero Currency Rate
    ''' returns False with isHasError and ErrorMsg set and paramError untouched. The ByRef results
    ''' are assigned only at the end, so on failure they keep the objects the caller passed in.
    ''' </summary>
    Private Function DoCalculate(
                         paramSupDebitNoteM As DataTable,
                         paramSupDebitNoteD As DataTable,
                         ByRef paramAcSupDebitNoteM As ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteM,
                         ByRef paramAcSupDebitNoteD As List(Of ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteD),
                         paramCompanySetting As SmartCompanySystemSetting,
                         paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                         ByRef paramError As String) As Boolean
        Dim myResult As Boolean = False

        Dim myCompanySetting As SmartCompanySystemSetting = paramCompanySetting

        Try

            ' SMART is written as the creator and editor of every header and line built here.
            Dim mySysID As String = "SMART"
            ' One timestamp is taken for the whole call, so the header and all its lines share the
            ' same create and edit time.
            Dim mySysDateTime As DateTime = Now

            Dim myDefSupplierWarehouseID As String = "WH01"


            ' The caller passes one header row. With more rows, each pass would overwrite the
            ' ByRef results and leave only the last document.
            For Each rowM As DataRow In paramSupDebitNoteM.Rows

                ' Proceed with calculations for the current record

                Dim myAcCompanyID As String = AcCompanyID
                Dim myAcSupDebitNoteMID As String = rowM("Document Number").ToString


                ' Document Date must arrive as text in exactly yyyy-MM-dd. Any other form raises
                ' FormatException and fails the calculation. That includes a date cell whose
                ' ToString follows the local culture.
                Dim myDocumentDate As Date = Date.ParseExact(rowM("Document Date").ToString, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
                ' The sheet's Location ID is stored on the header. It has already passed
                ' IsLocationExists in DoSyncData.
                Dim myAcLocationID As String = rowM("Location ID").ToString
                Dim myAcSupplierID As String = rowM("Supplier ID").ToString
                Dim myAcTermID As String = "CASH"
                Dim myDocumentReference As String = rowM("Document Reference").ToString
                Dim myDocumentRemark As String = rowM("Document Remark").ToString
                Dim myMatchDocumentNo As String = rowM("Document Number Orig").ToString

                Dim isHasSupInvoice As Boolean = False
                Dim mySupInvoiceDt As DataTable = Nothing
                ' "NA" marks a debit note with no matching supplier invoice. It is stored as
                ' SupplierInvoiceNumber and is still passed to the later invoice lookups. Below,
                ' it selects empty match fields.
                If SmartIntegrationLib.IsExists_SupplierInvoiceNumber(myMatchDocumentNo, myDBConnection) = False Then
                    myMatchDocumentNo = "NA"
                Else
                    ' //--- Retrieve Supplier Invoice No Detail
                    mySupInvoiceDt = SmartIntegrationLib.GetSupplierInvoiceNumber_EInvoiceSupplierInfo(myMatchDocumentNo, myDBConnection)
                    If mySupInvoiceDt IsNot Nothing Then
                        ' The invoice's stored e-invoice data is used only when this lookup
                        ' returned at least one row.
                        isHasSupInvoice = IIf(mySupInvoiceDt.Rows.Count > 0, True, False)
                    End If
                End If

                ' CDec parses with the current culture. An empty cell raises InvalidCastException,
                ' which the Catch below turns into paramError.
                Dim myCurrencyRate As Decimal = CDec(rowM("Currency Rate").ToString)

                ' Every local amount is the foreign amount multiplied by this rate, so a zero rate
                ' is refused.
                If myCurrencyRate = 0 Then
                    isHasError = True
                    ErrorMsg = "Currency Rate cannot be 0. Import failed."
                    Return False
                End If

                Dim myAcSupDebitNoteM As New ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteM
                Dim myAcSupDebitNoteD As New List(Of ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteD)

                ' // Supplier Information
                Dim myAcSupplier As New AcSupplier(myAcSupplierID, myConnection)

                '//--- Supply Information ----------------------------------------------------------------------------------------------------------
                '//--- Set Default Supplier E-Invoice Information
                myAcSupDebitNoteM.AcSupDebitNoteMID = myAcSupDebitNoteMID
                myAcSupDebitNoteM.AcSupplierID = myAcSupplierID
                myAcSupDebitNoteM.AcLocationID = myAcLocationID
                myAcSupDebitNoteM.DocumentDate = myDocumentDate

                myAcSupDebitNoteM.AcTermID = myAcTermID

                myAcSupDebitNoteM.SupplierDONumber = String.Empty
                myAcSupDebitNoteM.SupplierInvoiceNumber = myMatchDocumentNo

                ' Placeholders. The totals are recomputed from the lines after the item loop.
                myAcSupDebitNoteM.DocumentItemGrossTotal = 0
                myAcSupDebitNoteM.DocumentItemDiscountTotal = 0
                myAcSupDebitNoteM.DocumentItemTaxTotal = 0
                myAcSupDebitNoteM.DocumentItemTotalPrice = 0
                myAcSupDebitNoteM.DocumentDiscountType = String.Empty
                myAcSupDebitNoteM.DocumentDiscountAmount = 0
                myAcSupDebitNoteM.DocumentNetAmount = 0
                myAcSupDebitNoteM.DocumentCentBalance = 0
                myAcSupDebitNoteM.DocumentFinalAmount = 0

                ' The currency comes from the supplier record, not from the sheet. The sheet
                ' supplies only the rate applied to that currency.
                myAcSupDebitNoteM.AcCurrencyID = myAcSupplier.AcCurrencyID
                myAcSupDebitNoteM.CurrencyRate = myCurrencyRate
                myAcSupDebitNoteM.DocumentLocalItemTaxTotal = 0
                myAcSupDebitNoteM.DocumentLocalItemTotalPrice = 0
                myAcSupDebitNoteM.DocumentLocalDiscountAmount = 0
                myAcSupDebitNoteM.DocumentLocalNetAmount = 0
                myAcSupDebitNoteM.DocumentLocalCentBalance = 0
                myAcSupDebitNoteM.DocumentLocalFinalAmount = 0

                ' This same lookup by matched number also fills EInvoiceMatchDocumentNo and
                ' EInvoiceMatchReferenceNumber further down when an invoice matched.
                myAcSupDebitNoteM.AcSupInvoiceMID = SmartIntegrationLib.GetAcSupInvoiceM_AcSupInvoiceMID(myMatchDocumentNo, myDBConnection)

                myAcSupDebitNoteM.DocumentReason = String.Empty

                ' The sheet's Document Reference becomes RefDocumentNo.
                myAcSupDebitNoteM.RefDocumentNo = myDocumentReference
                ' DocumentRemark comes from the matched supplier invoice, not from the sheet's
                ' Document Remark, which is only logged.
                myAcSupDebitNoteM.DocumentRemark = SmartIntegrationLib.GetAcSupInvoiceM_SupplierInvoiceNumber(myMatchDocumentNo, myDBConnection)
                myAcSupDebitNoteM.ExtraRemark1 = String.Empty
                myAcSupDebitNoteM.ExtraRemark2 = String.Empty
                myAcSupDebitNoteM.ExtraRemark3 = String.Empty
                myAcSupDebitNoteM.ExtraRemark4 = String.Empty
                myAcSupDebitNoteM.DocumentNote = String.Empty
                myAcSupDebitNoteM.IsCancel = "N"

                myAcSupDebitNoteM.CreateBy = mySysID
                myAcSupDebitNoteM.CreateDate = mySysDateTime
                myAcSupDebitNoteM.EditBy = mySysID
                myAcSupDebitNoteM.EditDate = mySysDateTime
                myAcSupDebitNoteM.Stamp = 0

                myAcSupDebitNoteM.ImportDeclarationNumber = String.Empty

                myAcSupDebitNoteM.AcCompanyID = myAcCompanyID
                ' GST is turned off on the header. The tax amount from the sheet is still carried
                ' in the line and document GST amount fields below.
                myAcSupDebitNoteM.IsEnableGST = "N"
                myAcSupDebitNoteM.DocumentItemGrossTotalWithGST = 0
                myAcSupDebitNoteM.DocumentItemGrossTotalWithoutGST = 0
                myAcSupDebitNoteM.DocumentItemDiscountAmountWithGST = 0
                myAcSupDebitNoteM.DocumentItemDiscountAmountWithoutGST = 0
                myAcSupDebitNoteM.DocumentItemTotalPriceWithGST = 0

                myAcSupDebitNoteM.DocumentItemTotalPriceWithoutGST = 0
                myAcSupDebitNoteM.DocumentItemGSTAmount = 0
                myAcSupDebitNoteM.DocumentItemLocalGSTAmount = 0
                myAcSupDebitNoteM.DocumentLocalItemGrossTotal = 0
                myAcSupDebitNoteM.DocumentLocalItemGrossTotalWithGST = 0

                myAcSupDebitNoteM.DocumentLocalItemGrossTotalWithoutGST = 0
                myAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithGST = 0
                myAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST = 0
                ' All header accounts come from the company setting. Every imported note therefore
                ' uses the same trade, discount and tax accounts, whatever the supplier.
                myAcSupDebitNoteM.AccountNoTrade = myCompanySetting.AccountNoTradeCreditorControl
                myAcSupDebitNoteM.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                myAcSupDebitNoteM.AcAccountJobID = myCompanySetting.AcAccountJobID
                myAcSupDebitNoteM.AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
                myAcSupDebitNoteM.AccountNoTax = myCompanySetting.AccountNoSalesTax

                myAcSupDebitNoteM.IsDeferredGST = "N"
                ' The GST date is the document date from the sheet, the same date used for the
                ' e-invoice date below.
                myAcSupDebitNoteM.GSTDocumentDate = myDocumentDate
                myAcSupDebitNoteM.DocumentItemGSTAdjustmentAmount = 0
                myAcSupDebitNoteM.DocumentItemLocalGSTAdjustmentAmount = 0
                myAcSupDebitNoteM.DocumentItemGSTSystemAmount = 0
                myAcSupDebitNoteM.DocumentItemLocalGSTSystemAmount = 0
                myAcSupDebitNoteM.AcPurchaseGroupMID = "SYSTEM"

                myAcSupDebitNoteM.SSTExemptionCertNumber = String.Empty
                myAcSupDebitNoteM.IsEnableSVT = "N"
                myAcSupDebitNoteM.IsEnableSLT = "N"
                ' The e-invoice flag follows the company setting in force on the document date,
                ' not on the run date.
                If myCompanySetting.IsEInvoiceMYSEffective(myDocumentDate) Then
                    myAcSupDebitNoteM.IsEnableEInvoiceMYS = "Y"
                Else
                    myAcSupDebitNoteM.IsEnableEInvoiceMYS = "N"
                End If
                ' Every imported note starts in this flow state with empty status IDs, whatever
                ' IsEnableEInvoiceMYS was set to just above.
                myAcSupDebitNoteM.AcEInvoiceDocumentFlowID = "Ready to Submit"
                myAcSupDebitNoteM.AcEInvoiceDocumentStatusID = String.Empty
                myAcSupDebitNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty

                ' The consolidated and e-invoice date windows are left as Nothing during import.
                ' DoSaveToDatabase writes each of them as NULL.
                myAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myAcSupDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing

                myAcSupDebitNoteM.EInvoiceEligibleSubmitDateFrom = Nothing
                myAcSupDebitNoteM.EInvoiceEligibleSubmitDateTo = Nothing
                myAcSupDebitNoteM.EInvoiceEligibleScheduledSubmitDate = Nothing
                myAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateTo = Nothing
                myAcSupDebitNoteM.EInvoiceEligibleCancelDateFrom = Nothing
                myAcSupDebitNoteM.EInvoiceEligibleCancelDateTo = Nothing
                myAcSupDebitNoteM.IsConsolidatedEInvoice = "N"
                myAcSupDebitNoteM.EInvoiceDocumentNumber_Consolidated = Nothing

                ' Supplier e-invoice details come from one of three sources. When the supplier is
                ' not self-billed ("N"), the company's own registration is used. Otherwise the
                ' matched supplier invoice's stored details are used if a row was found, and
                ' failing that the supplier master record. Only the exact value "N" selects the
                ' first branch. Any other value, including an empty one, goes to the other two.
                If myAcSupplier.EInvoiceIsSelfBilledSupplier = "N" Then
                    myAcSupDebitNoteM.EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName
                    myAcSupDebitNoteM.EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN
                    myAcSupDebitNoteM.EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber

                    myAcSupDebitNoteM.EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType
                    myAcSupDebitNoteM.EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                    myAcSupDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                    myAcSupDebitNoteM.EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                    myAcSupDebitNoteM.EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY

                    myAcSupDebitNoteM.EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail
                    myAcSupDebitNoteM.AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID
                    myAcSupDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription
                    ' Empty company SST and tourism tax numbers are written as "NA" here and on
                    ' the buyer side. The supplier-master branch copies its values unchanged.
                    If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                        myAcSupDebitNoteM.EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
                    Else
                        myAcSupDebitNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
                    End If
                    If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                        myAcSupDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
                    Else
                        myAcSupDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                    End If
                    myAcSupDebitNoteM.EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0
                    myAcSupDebitNoteM.EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1
                    myAcSupDebitNoteM.EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2
                    myAcSupDebitNoteM.EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone
                    myAcSupDebitNoteM.EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName
                    myAcSupDebitNoteM.AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID
                    myAcSupDebitNoteM.AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID
                    myAcSupDebitNoteM.EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber
                ElseIf isHasSupInvoice Then
                    ' Only the first row of the invoice lookup is used, even when the lookup
                    ' returned several rows.
                    Dim rowDt As DataRow = mySupInvoiceDt.Rows(0)
                    myAcSupDebitNoteM.EInvoiceRegName_Supplier = rowDt("EInvoiceRegName_Supplier")
                    myAcSupDebitNoteM.EInvoiceRegTIN_Supplier = rowDt("EInvoiceRegTIN_Supplier")
                    myAcSupDebitNoteM.EInvoiceRegNumber_Supplier = rowDt("EInvoiceRegNumber_Supplier")

                    myAcSupDebitNoteM.EInvoiceSupplierRegType = rowDt("EInvoiceSupplierRegType")
                    ' These four registration numbers may be DBNull in the invoice row and become
                    ' Nothing. The other columns are assigned as the row returns them.
                    myAcSupDebitNoteM.EInvoiceSupplierRegNumber_NRIC = If(IsDBNull(rowDt("EInvoiceSupplierRegNumber_NRIC")), Nothing, rowDt("EInvoiceSupplierRegNumber_NRIC").ToString)
                    myAcSupDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT = If(IsDBNull(rowDt("EInvoiceSupplierRegNumber_PASSPORT")), Nothing, rowDt("EInvoiceSupplierRegNumber_PASSPORT").ToString)
                    myAcSupDebitNoteM.EInvoiceSupplierRegNumber_BRN = If(IsDBNull(rowDt("EInvoiceSupplierRegNumber_BRN")), Nothing, rowDt("EInvoiceSupplierRegNumber_BRN").ToString)
                    myAcSupDebitNoteM.EInvoiceSupplierRegNumber_ARMY = If(IsDBNull(rowDt("EInvoiceSupplierRegNumber_ARMY")), Nothing, rowDt("EInvoiceSupplierRegNumber_ARMY").ToString)

                    myAcSupDebitNoteM.EInvoiceRegEmail_Supplier = rowDt("EInvoiceRegEmail_Supplier")
                    myAcSupDebitNoteM.AcEInvoiceSupplierMSICID_Supplier = rowDt("AcEInvoiceSupplierMSICID_Supplier")
                    myAcSupDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier = rowDt("EInvoiceRegBusinessActivityDescription_Supplier")
                    myAcSupDebitNoteM.EInvoiceRegSSTNumber_Supplier = rowDt("EInvoiceRegSSTNumber_Supplier")
                    myAcSupDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = rowDt("EInvoiceRegTourismTaxRegNumber_Supplier")

                    myAcSupDebitNoteM.EInvoiceAddressLine0_Supplier = rowDt("EInvoiceAddressLine0_Supplier")
                    myAcSupDebitNoteM.EInvoiceAddressLine1_Supplier = rowDt("EInvoiceAddressLine1_Supplier")
                    myAcSupDebitNoteM.EInvoiceAddressLine2_Supplier = rowDt("EInvoiceAddressLine2_Supplier")
                    myAcSupDebitNoteM.EInvoiceAddressPostalZone_Supplier = rowDt("EInvoiceAddressPostalZone_Supplier")
                    myAcSupDebitNoteM.EInvoiceAddressCityName_Supplier = rowDt("EInvoiceAddressCityName_Supplier")
                    myAcSupDebitNoteM.AcEInvoiceAddressStateID_Supplier = rowDt("AcEInvoiceAddressStateID_Supplier")
                    myAcSupDebitNoteM.AcEInvoiceAddressCountryID_Supplier = rowDt("AcEInvoiceAddressCountryID_Supplier")
                    myAcSupDebitNoteM.EInvoiceRegContactNumber_Supplier = rowDt("EInvoiceRegContactNumber_Supplier")
                Else
                    myAcSupDebitNoteM.EInvoiceRegName_Supplier = myAcSupplier.EInvoiceRegName
                    myAcSupDebitNoteM.EInvoiceRegTIN_Supplier = myAcSupplier.EInvoiceRegTIN
                    myAcSupDebitNoteM.EInvoiceRegNumber_Supplier = myAcSupplier.EInvoiceRegNumber

                    myAcSupDebitNoteM.EInvoiceSupplierRegType = myAcSupplier.EInvoiceRegType
                    myAcSupDebitNoteM.EInvoiceSupplierRegNumber_NRIC = myAcSupplier.EInvoiceRegNumber_NRIC
                    myAcSupDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT = myAcSupplier.EInvoiceRegNumber_PASSPORT
                    myAcSupDebitNoteM.EInvoiceSupplierRegNumber_BRN = myAcSupplier.EInvoiceRegNumber_BRN
                    myAcSupDebitNoteM.EInvoiceSupplierRegNumber_ARMY = myAcSupplier.EInvoiceRegNumber_ARMY

                    myAcSupDebitNoteM.EInvoiceRegEmail_Supplier = myAcSupplier.EInvoiceRegEmail
                    myAcSupDebitNoteM.AcEInvoiceSupplierMSICID_Supplier = myAcSupplier.AcEInvoiceSupplierMSICID
                    myAcSupDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier = myAcSupplier.EInvoiceRegBusinessActivityDescription
                    myAcSupDebitNoteM.EInvoiceRegSSTNumber_Supplier = myAcSupplier.EInvoiceRegSSTNumber
                    myAcSupDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = myAcSupplier.EInvoiceRegTourismTaxRegNumber

                    myAcSupDebitNoteM.EInvoiceAddressLine0_Supplier = myAcSupplier.EInvoiceAddressLine0
                    myAcSupDebitNoteM.EInvoiceAddressLine1_Supplier = myAcSupplier.EInvoiceAddressLine1
                    myAcSupDebitNoteM.EInvoiceAddressLine2_Supplier = myAcSupplier.EInvoiceAddressLine2
                    myAcSupDebitNoteM.EInvoiceAddressPostalZone_Supplier = myAcSupplier.EInvoiceAddressPostalZone
                    myAcSupDebitNoteM.EInvoiceAddressCityName_Supplier = myAcSupplier.EInvoiceAddressCityName
                    myAcSupDebitNoteM.AcEInvoiceAddressStateID_Supplier = myAcSupplier.AcEInvoiceAddressStateID
                    myAcSupDebitNoteM.AcEInvoiceAddressCountryID_Supplier = myAcSupplier.AcEInvoiceAddressCountryID
                    myAcSupDebitNoteM.EInvoiceRegContactNumber_Supplier = myAcSupplier.EInvoiceRegContactNumber
                End If
                ' The buyer side always carries the company's own registration, whichever source
                ' was used for the supplier.
                myAcSupDebitNoteM.EInvoiceRegName_Buyer = myCompanySetting.EInvoiceRegName
                myAcSupDebitNoteM.EInvoiceRegTIN_Buyer = myCompanySetting.EInvoiceRegTIN
                myAcSupDebitNoteM.EInvoiceRegNumber_Buyer = myCompanySetting.EInvoiceRegNumber

                ' The buyer's flags and registration numbers are copied from the company setting
                ' one-for-one, just like the buyer's name, TIN and address.
                myAcSupDebitNoteM.EInvoiceBuyerIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                myAcSupDebitNoteM.EInvoiceBuyerRegType = myCompanySetting.EInvoiceRegType
                myAcSupDebitNoteM.EInvoiceBuyerRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                myAcSupDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                myAcSupDebitNoteM.EInvoiceBuyerRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                myAcSupDebitNoteM.EInvoiceBuyerRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY

                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                    myAcSupDebitNoteM.EInvoiceRegSSTNumber_Buyer = myCompanySetting.EInvoiceRegSSTNumber
                Else
                    myAcSupDebitNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If
                myAcSupDebitNoteM.EInvoiceRegEmail_Buyer = myCompanySetting.EInvoiceRegEmail

                myAcSupDebitNoteM.EInvoiceAddressLine0_Buyer = myCompanySetting.EInvoiceAddressLine0
                myAcSupDebitNoteM.EInvoiceAddressLine1_Buyer = myCompanySetting.EInvoiceAddressLine1
                myAcSupDebitNoteM.EInvoiceAddressLine2_Buyer = myCompanySetting.EInvoiceAddressLine2
                myAcSupDebitNoteM.EInvoiceAddressPostalZone_Buyer = myCompanySetting.EInvoiceAddressPostalZone
                myAcSupDebitNoteM.EInvoiceAddressCityName_Buyer = myCompanySetting.EInvoiceAddressCityName
                myAcSupDebitNoteM.AcEInvoiceAddressStateID_Buyer = myCompanySetting.AcEInvoiceAddressStateID
                myAcSupDebitNoteM.AcEInvoiceAddressCountryID_Buyer = myCompanySetting.AcEInvoiceAddressCountryID
                myAcSupDebitNoteM.EInvoiceRegContactNumber_Buyer = myCompanySetting.EInvoiceRegContactNumber

                ' The version is read from the API client built once per run, so every document in
                ' a run carries the same value.
                myAcSupDebitNoteM.EInvoiceVersion = paramEInvoiceApiClient.EInvoiceVersion
                ' Keyed on the same flag as the supplier-party choice above, so the document type
                ' and the source of the supplier details change together.
                If myAcSupplier.EInvoiceIsSelfBilledSupplier = "N" Then
                    myAcSupDebitNoteM.AcEInvoiceDocumentTypeID = "NA"
                Else
                    myAcSupDebitNoteM.AcEInvoiceDocumentTypeID = "13"
                End If

                ' The e-invoice document number is the debit note number itself.
                myAcSupDebitNoteM.EInvoiceDocumentNumber = myAcSupDebitNoteM.AcSupDebitNoteMID
                ' The original validation UUID comes from the matched supplier invoice. With "NA",
                ' the lookup runs with that value.
                myAcSupDebitNoteM.EInvoiceValidationUUID_Original = SmartIntegrationLib.GetSupplierInvoiceNumber_EInvoiceValidationUUID(myMatchDocumentNo, myDBConnection)
                myAcSupDebitNoteM.EInvoiceCancelReason = String.Empty
                ' The e-invoice date is the sheet's document date, not the day the import runs.
                myAcSupDebitNoteM.EInvoiceDate = myDocumentDate
                ' The date part comes from the document date, and the time of day from the clock
                ' when the note is built.
                myAcSupDebitNoteM.EInvoicedatetime = New Date(myDocumentDate.Year, myDocumentDate.Month, myDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                myAcSupDebitNoteM.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency and rate repeat the header's supplier currency and the
                ' sheet's rate.
                myAcSupDebitNoteM.AcEInvoiceCurrencyID = myAcSupplier.AcCurrencyID
                myAcSupDebitNoteM.EInvoiceCurrencyRate = myCurrencyRate

                myAcSupDebitNoteM.AcEInvoiceBillingFrequencyID = String.Empty
                myAcSupDebitNoteM.EInvoiceBillingPeriodStartDate = Nothing
                myAcSupDebitNoteM.EInvoiceBillingPeriodEndDate = Nothing

                ' Same tax type code as myAcTaxType_DEBIT, which every line uses.
                myAcSupDebitNoteM.AcEInvoiceItemTaxTypeID_Document = "06"
                ' The per-tax-type amounts are zero here and are set to zero again after the line
                ' loop, so no sum over the lines feeds them.
                myAcSupDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcSupDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myAcSupDebitNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing
                myAcSupDebitNoteM.EInvoiceDocumentAmountExemptedFromTax = 0

                ' These e-invoice totals are placeholders. After the line loop they are filled
                ' from the line sums, all except the fee charge and rounding amounts, which stay
                ' zero.
                myAcSupDebitNoteM.EInvoiceTotalExcludingTax = 0
                myAcSupDebitNoteM.EInvoiceTotalIncludingTax = 0
                myAcSupDebitNoteM.EInvoiceTotalNetAmount = 0
                myAcSupDebitNoteM.EInvoiceTotalDiscountValue = 0
                myAcSupDebitNoteM.EInvoiceTotalFeeChargeAmount = 0
                myAcSupDebitNoteM.EInvoiceTotalTaxAmount = 0
                myAcSupDebitNoteM.EInvoiceTotalPayableAmount = 0
                myAcSupDebitNoteM.EInvoiceRoundingAmount = 0

                myAcSupDebitNoteM.AcEInvoicePaymentModeID = String.Empty
                myAcSupDebitNoteM.EInvoiceSupplierBankAccountNumber = String.Empty
                myAcSupDebitNoteM.EInvoicePaymentTerms = String.Empty
                myAcSupDebitNoteM.EInvoicePrePaymentAmount = 0
                myAcSupDebitNoteM.EInvoicePrePaymentDate = Nothing
                myAcSupDebitNoteM.EInvoicePrePaymentdatetime = Nothing
                myAcSupDebitNoteM.EInvoicePrePaymentReferenceNumber = Nothing

                myAcSupDebitNoteM.EInvoiceBillReferenceNumber = Nothing

                ' No sheet column feeds the shipping recipient. Its fields get empty values or the
                ' fixed defaults shown, the same for every note.
                myAcSupDebitNoteM.EInvoiceIsShippingRecipientApplicable = "N"
                myAcSupDebitNoteM.EInvoiceIsBillingSameAsShipping = "Y"
                myAcSupDebitNoteM.EInvoiceShippingRecipientName = String.Empty
                myAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myAcSupDebitNoteM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myAcSupDebitNoteM.EInvoiceShippingRecipientAddressCityName = String.Empty

                myAcSupDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myAcSupDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                myAcSupDebitNoteM.EInvoiceShippingRecipientTIN = String.Empty
                myAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber = String.Empty
                myAcSupDebitNoteM.EInvoiceShippingRecipientIsMalaysian = "Y"
                myAcSupDebitNoteM.EInvoiceShippingRecipientRegType = "BRN"
                myAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                myAcSupDebitNoteM.EInvoiceCustomsFormReferenceNumber = String.Empty
                myAcSupDebitNoteM.EInvoiceIncoterms = String.Empty
                myAcSupDebitNoteM.EInvoiceFreeTradeAgreement = String.Empty
                myAcSupDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myAcSupDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty

                myAcSupDebitNoteM.EInvoiceAdditionalDiscountAmount = 0
                myAcSupDebitNoteM.EInvoiceAdditionalFeeAmount = 0
                myAcSupDebitNoteM.EInvoiceOtherChargesIsEnabled = "N"
                myAcSupDebitNoteM.EInvoiceOtherChargesAmount = 0
                myAcSupDebitNoteM.EInvoiceOtherChargesReason = String.Empty

                ' Every submission, get-submission and cancel field starts empty, zero, Nothing or
                ' "N", and nothing in the import fills them.
                myAcSupDebitNoteM.EInvoiceSubmissionUUID = String.Empty
                myAcSupDebitNoteM.EInvoiceValidationUUID = String.Empty
                myAcSupDebitNoteM.EInvoiceValidationdatetime = Nothing
                myAcSupDebitNoteM.EInvoiceValidationDate = Nothing
                myAcSupDebitNoteM.EInvoiceValidationLink = String.Empty
                myAcSupDebitNoteM.EInvoiceSubmissionDocumentUUID = String.Empty
                myAcSupDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                myAcSupDebitNoteM.EInvoiceSubmissionDocumentIsRejected = "N"
                myAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                myAcSupDebitNoteM.EInvoiceSubmissionRequestDate = Nothing
                myAcSupDebitNoteM.EInvoiceSubmissionRequestBy = String.Empty
                myAcSupDebitNoteM.EInvoiceSubmissionRequestBody = String.Empty
                myAcSupDebitNoteM.EInvoiceSubmissionResponseDate = Nothing
                myAcSupDebitNoteM.EInvoiceSubmissionResponseBy = String.Empty
                myAcSupDebitNoteM.EInvoiceSubmissionResponseBody = String.Empty
                myAcSupDebitNoteM.EInvoiceSubmissionResponseIsError = "N"
                myAcSupDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcSupDebitNoteM.EInvoiceSubmissionResponseErrorCode = String.Empty
                myAcSupDebitNoteM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myAcSupDebitNoteM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myAcSupDebitNoteM.EInvoiceSubmissionResponseErrorDetails = String.Empty

                myAcSupDebitNoteM.EInvoiceGetSubmissionRequestDate = Nothing
                myAcSupDebitNoteM.EInvoiceGetSubmissionRequestBy = String.Empty
                myAcSupDebitNoteM.EInvoiceGetSubmissionRequestBody = String.Empty
                myAcSupDebitNoteM.EInvoiceGetSubmissionResponseDate = Nothing
                myAcSupDebitNoteM.EInvoiceGetSubmissionResponseBy = String.Empty
                myAcSupDebitNoteM.EInvoiceGetSubmissionResponseBody = Nothing
                myAcSupDebitNoteM.EInvoiceGetSubmissionResponseIsError = "N"
                myAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty

                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount = 0
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputdatetimeReceived = Nothing
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty

                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty

                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeIssued = Nothing

                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeReceived = Nothing
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeValidated = Nothing
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputCanceldatetime = Nothing
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestdatetime = Nothing
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty

                myAcSupDebitNoteM.EInvoiceCancelRequestDate = Nothing
                myAcSupDebitNoteM.EInvoiceCancelRequestBy = String.Empty
                myAcSupDebitNoteM.EInvoiceCancelRequestBody = String.Empty
                myAcSupDebitNoteM.EInvoiceCancelResponseDate = Nothing
                myAcSupDebitNoteM.EInvoiceCancelResponseBy = String.Empty
                myAcSupDebitNoteM.EInvoiceCancelResponseBody = String.Empty
                myAcSupDebitNoteM.EInvoiceCancelResponseIsError = "N"
                myAcSupDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myAcSupDebitNoteM.EInvoiceCancelResponseErrorCode = String.Empty
                myAcSupDebitNoteM.EInvoiceCancelResponseErrorMessage = String.Empty
                myAcSupDebitNoteM.EInvoiceCancelResponseErrorTarget = String.Empty
                myAcSupDebitNoteM.EInvoiceCancelResponseErrorDetails = String.Empty

                myAcSupDebitNoteM.EInvoiceProcessStamp = 0
                myAcSupDebitNoteM.EInvoiceProcessName = String.Empty
                myAcSupDebitNoteM.EInvoiceProcessBy = String.Empty
                myAcSupDebitNoteM.EInvoiceProcessStartDate = Nothing
                myAcSupDebitNoteM.EInvoiceProcessEndDate = Nothing
                myAcSupDebitNoteM.EInvoiceProcessLog = String.Empty
                myAcSupDebitNoteM.EInvoiceSEPSelfServiceUrl = String.Empty
                ' With a matched invoice, both the match document number and the reference number
                ' hold the supplier invoice ID found by that number. Without one, all three match
                ' fields are empty.
                If myMatchDocumentNo.ToString = "NA" Then
                    myAcSupDebitNoteM.EInvoiceMatchType = String.Empty
                    myAcSupDebitNoteM.EInvoiceMatchDocumentNo = String.Empty
                    myAcSupDebitNoteM.EInvoiceMatchReferenceNumber = String.Empty
                Else
                    myAcSupDebitNoteM.EInvoiceMatchType = "Supplier Invoice"
                    myAcSupDebitNoteM.EInvoiceMatchDocumentNo = SmartIntegrationLib.GetAcSupInvoiceM_AcSupInvoiceMID(myMatchDocumentNo, myDBConnection)
                    myAcSupDebitNoteM.EInvoiceMatchReferenceNumber = SmartIntegrationLib.GetAcSupInvoiceM_AcSupInvoiceMID(myMatchDocumentNo, myDBConnection)
                End If

                ' Both amounts stay zero. Every line sets its advance cost to 0, so the sums after
                ' the loop are 0 as well.
                myAcSupDebitNoteM.DocumentItemAdvanceCostAmount = 0
                myAcSupDebitNoteM.DocumentItemLocalAdvanceCostAmount = 0
                myAcSupDebitNoteM.AdvanceCostCalculationMethod = String.Empty

                ' Line numbers start at 1 and follow sheet order. They fill both ItemNo and
                ' ItemDisplaySeq.
                Dim rowNo As Integer = 0

                ' Every sheet row of the document becomes one line, in the order the item view
                ' returns them. A row whose item cells are blank gives a line of zero amounts.
                For Each rowD As DataRow In paramSupDebitNoteD.Rows

                    ' Proceed with calculations for the current record
                    rowNo += 1

                    Dim myAcStockID As String = rowD("Stock ID").ToString
                    Dim myAcStockUOMID As String = rowD("UOM ID").ToString
                    Dim myItemRemark1 As String = rowD("Item Remark 1").ToString
                    Dim myItemQuantity As Decimal = 0.0
                    Dim myItemUnitPrice As Decimal = 0.0
                    Dim TaxAmt As Decimal = 0.0
                    Dim myItemDiscountAmount As Decimal = 0.0
                    Dim myDiscountPercent As String = String.Empty
                    Dim myDiscountAmount As Decimal = 0
                    Dim myItemIsGSTInclusive As String = "N"
                    Dim classification As String = rowD("Classification").ToString
                    Dim myAcTaxType_DEBIT As String = "06"
                    Dim rowTaxType As Integer = 0

                    ' These cells are parsed the same way as in DoSyncData's logging loop. A value
                    ' that passed there converts the same way here, and a blank cell leaves the
                    ' value at zero.
                    If Not String.IsNullOrEmpty(rowD("Quantity").ToString) Then
                        myItemQuantity = Convert.ToDecimal(rowD("Quantity"))
                    End If
                    If Not String.IsNullOrEmpty(rowD("Unit Price").ToString) Then
                        myItemUnitPrice = Convert.ToDecimal(rowD("Unit Price"))
                    End If
                    ' Discount is read as a whole amount for the line, not as a percentage. It is
                    ' subtracted in full from the line gross below.
                    If Not String.IsNullOrEmpty(rowD("Discount").ToString) Then
                        myDiscountAmount = Convert.ToDecimal(rowD("Discount"))
                    End If
                    If rowTaxType = 0 Then
                        myItemIsGSTInclusive = "N"
                    Else
                        myItemIsGSTInclusive = "Y"
                    End If

                    If Not String.IsNullOrEmpty(rowD("TaxAmt").ToString) Then
                        TaxAmt = Convert.ToDecimal(rowD("TaxAmt"))
                    End If
                    Dim myNewAcSupDebitNoteD As New ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteD
                    ' A new GUID per line, so line IDs never repeat across runs.
                    myNewAcSupDebitNoteD.AcSupDebitNoteDID = Guid.NewGuid.ToString

                    ' Each line carries the header's document number. That is how the two inserts
                    ' in DoSaveToDatabase are tied together.
                    myNewAcSupDebitNoteD.AcSupDebitNoteMID = myAcSupDebitNoteM.AcSupDebitNoteMID
                    myNewAcSupDebitNoteD.ItemNo = rowNo
                    myNewAcSupDebitNoteD.ItemDisplaySeq = rowNo
                    myNewAcSupDebitNoteD.AcCompanyID = myAcCompanyID
                    myNewAcSupDebitNoteD.AcStockID = myAcStockID
                    myNewAcSupDebitNoteD.AcStockUOMID = myAcStockUOMID
                    myNewAcSupDebitNoteD.ItemUnitPrice = myItemUnitPrice
                    myNewAcSupDebitNoteD.ItemQuantity = myItemQuantity
                    ' Gross is unit price times quantity. For 4 units at 12.50 it is 50.00.
                    myNewAcSupDebitNoteD.ItemGrossTotal = myNewAcSupDebitNoteD.ItemUnitPrice * myNewAcSupDebitNoteD.ItemQuantity
                    myNewAcSupDebitNoteD.ItemDiscountType = CStr(myDiscountAmount).ToString
                    myNewAcSupDebitNoteD.ItemDiscountAmount = myDiscountAmount
                    myNewAcSupDebitNoteD.ItemTaxInput = String.Empty
                    ' The sheet's tax amount is taken as given. No rate is applied to it, and
                    ' ItemGSTPercent stays 0.
                    myNewAcSupDebitNoteD.ItemTaxAmount = TaxAmt

                    ' The line total excludes tax: 50.00 gross less a 5.00 discount gives 45.00.
                    ' The sheet's tax is added only to the WithGST figures, giving 47.70 with a
                    ' tax of 2.70.
                    myNewAcSupDebitNoteD.ItemTotalPrice = myNewAcSupDebitNoteD.ItemGrossTotal - myNewAcSupDebitNoteD.ItemDiscountAmount
                    ' Every local figure below is the foreign figure times this rate. At 4.2, the
                    ' 45.00 total becomes 189.00 locally.
                    myNewAcSupDebitNoteD.ItemCurrencyRate = myCurrencyRate
                    ' For the 50.00 gross at a rate of 4.2, the local gross is 210.00.
                    myNewAcSupDebitNoteD.ItemLocalGrossTotal = myNewAcSupDebitNoteD.ItemGrossTotal * myNewAcSupDebitNoteD.ItemCurrencyRate
                    ' A 5.00 discount at 4.2 becomes 21.00 locally.
                    myNewAcSupDebitNoteD.ItemLocalDiscountAmount = myNewAcSupDebitNoteD.ItemDiscountAmount * myNewAcSupDebitNoteD.ItemCurrencyRate
                    ' The 2.70 tax at 4.2 becomes 11.34 locally.
                    myNewAcSupDebitNoteD.ItemLocalTaxAmount = myNewAcSupDebitNoteD.ItemTaxAmount * myNewAcSupDebitNoteD.ItemCurrencyRate
                    myNewAcSupDebitNoteD.ItemLocalTotalPrice = myNewAcSupDebitNoteD.ItemTotalPrice * myNewAcSupDebitNoteD.ItemCurrencyRate
                    myNewAcSupDebitNoteD.ItemRemark1 = myItemRemark1
                    myNewAcSupDebitNoteD.ItemRemark2 = String.Empty
                    ' Matching is not done line by line. Each line is marked as unmatched, and the
                    ' supplier invoice match is held on the header.
                    myNewAcSupDebitNoteD.MatchIsActive = "N"
                    myNewAcSupDebitNoteD.MatchType = String.Empty
                    myNewAcSupDebitNoteD.MatchDocumentNo = String.Empty
                    myNewAcSupDebitNoteD.MatchItemNo = 0
                    myNewAcSupDebitNoteD.SupplierSKU = String.Empty
                    myNewAcSupDebitNoteD.CreateBy = mySysID
                    myNewAcSupDebitNoteD.CreateDate = mySysDateTime
                    myNewAcSupDebitNoteD.EditBy = mySysID
                    myNewAcSupDebitNoteD.EditDate = mySysDateTime
                    myNewAcSupDebitNoteD.Stamp = 0
                    ' Lines take the company's default location. The sheet's Location ID is stored
                    ' only on the header.
                    myNewAcSupDebitNoteD.AcLocationID = myCompanySetting.AcLocationID
                    ' No tax code is set on the line. Its tax comes only from the TaxAmt amount on
                    ' the sheet.
                    myNewAcSupDebitNoteD.AcTaxID = String.Empty
                    myNewAcSupDebitNoteD.ItemIsGSTInclusive = myItemIsGSTInclusive
                    myNewAcSupDebitNoteD.ItemIsCapitalGoods = "N"
                    ' With the percentage at 0, EInvoiceItemTaxRate below is 0 as well, even when
                    ' the line carries a tax amount.
                    myNewAcSupDebitNoteD.ItemGSTPercent = 0
                    ' The input, with-GST and without-GST unit prices are all the same figure. No
                    ' tax is split out of the price, because the tax arrives as a separate amount.
                    myNewAcSupDebitNoteD.ItemUnitPriceInput = myNewAcSupDebitNoteD.ItemUnitPrice
                    myNewAcSupDebitNoteD.ItemUnitPriceWithGST = myNewAcSupDebitNoteD.ItemUnitPrice
                    myNewAcSupDebitNoteD.ItemUnitPriceWithoutGST = myNewAcSupDebitNoteD.ItemUnitPrice
                    myNewAcSupDebitNoteD.ItemGrossTotalWithGST = myNewAcSupDebitNoteD.ItemGrossTotal
                    myNewAcSupDebitNoteD.ItemGrossTotalWithoutGST = myNewAcSupDebitNoteD.ItemGrossTotal
                    myNewAcSupDebitNoteD.ItemDiscountAmountWithGST = myNewAcSupDebitNoteD.ItemDiscountAmount
                    myNewAcSupDebitNoteD.ItemDiscountAmountWithoutGST = myNewAcSupDebitNoteD.ItemDiscountAmount
                    myNewAcSupDebitNoteD.ItemTotalPriceWithGST = myNewAcSupDebitNoteD.ItemTotalPrice + TaxAmt
                    myNewAcSupDebitNoteD.ItemTotalPriceWithoutGST = myNewAcSupDebitNoteD.ItemTotalPrice
                    myNewAcSupDebitNoteD.ItemGSTAmount = TaxAmt
                    ' This equals ItemLocalTaxAmount, 11.34 in the example, because both multiply
                    ' the same sheet tax by the same rate.
                    myNewAcSupDebitNoteD.ItemLocalGSTAmount = TaxAmt * myNewAcSupDebitNoteD.ItemCurrencyRate
                    myNewAcSupDebitNoteD.ItemLocalGrossTotalWithGST = myNewAcSupDebitNoteD.ItemGrossTotalWithGST * myNewAcSupDebitNoteD.ItemCurrencyRate
                    myNewAcSupDebitNoteD.ItemLocalGrossTotalWithoutGST = myNewAcSupDebitNoteD.ItemGrossTotalWithoutGST * myNewAcSupDebitNoteD.ItemCurrencyRate
                    myNewAcSupDebitNoteD.ItemLocalDiscountAmountWithGST = myNewAcSupDebitNoteD.ItemDiscountAmountWithGST * myNewAcSupDebitNoteD.ItemCurrencyRate
                    myNewAcSupDebitNoteD.ItemLocalDiscountAmountWithoutGST = myNewAcSupDebitNoteD.ItemDiscountAmountWithoutGST * myNewAcSupDebitNoteD.ItemCurrencyRate
                    ' For the 47.70 total with tax, at 4.2 this is 200.34.
                    myNewAcSupDebitNoteD.ItemLocalTotalPriceWithGST = myNewAcSupDebitNoteD.ItemTotalPriceWithGST * myNewAcSupDebitNoteD.ItemCurrencyRate
                    myNewAcSupDebitNoteD.ItemLocalTotalPriceWithoutGST = myNewAcSupDebitNoteD.ItemTotalPriceWithoutGST * myNewAcSupDebitNoteD.ItemCurrencyRate
                    ' The item, GST and deferred GST accounts come from the company setting and
                    ' are the same for every line.
                    myNewAcSupDebitNoteD.AccountNoItem = myCompanySetting.AccountNoSales
                    myNewAcSupDebitNoteD.AccountNoGST = myCompanySetting.AccountNoGSTOutputControl
                    myNewAcSupDebitNoteD.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                    myNewAcSupDebitNoteD.AcAccountJobID = myCompanySetting.AcAccountJobID
                    myNewAcSupDebitNoteD.AccountNoDeferredGST = myCompanySetting.AccountNoDeferredGSTInput
                    myNewAcSupDebitNoteD.ItemGSTAdjustmentAmount = 0
                    myNewAcSupDebitNoteD.ItemGSTSystemAmount = 0
                    myNewAcSupDebitNoteD.ItemLocalGSTAdjustmentAmount = 0
                    myNewAcSupDebitNoteD.ItemLocalGSTSystemAmount = 0
                    myNewAcSupDebitNoteD.AcTariffID = String.Empty
                    myNewAcSupDebitNoteD.StockBarcode = String.Empty
                    myNewAcSupDebitNoteD.ItemRemark3 = String.Empty

                    ' The classification is stored as read from the sheet after trimming. It is
                    ' not checked against any list here.
                    myNewAcSupDebitNoteD.AcEInvoiceItemClassificationID = classification

                    ' The e-invoice description is capped at 300 characters, so a 350-character
                    ' remark keeps its first 300. ItemRemark1 came from ToString, so it is never
                    ' Nothing here.
                    If myNewAcSupDebitNoteD.ItemRemark1.Length <= 300 Then
                        myNewAcSupDebitNoteD.EInvoiceItemDescription = myNewAcSupDebitNoteD.ItemRemark1
                    Else
                        myNewAcSupDebitNoteD.EInvoiceItemDescription = myNewAcSupDebitNoteD.ItemRemark1.Substring(0, 300)
                    End If
                    ' The e-invoice unit price, subtotal and total excluding tax copy the line's
                    ' without-GST figures.
                    myNewAcSupDebitNoteD.EInvoiceItemUnitPrice = myNewAcSupDebitNoteD.ItemUnitPriceWithoutGST
                    myNewAcSupDebitNoteD.AcEInvoiceItemTaxTypeID = myAcTaxType_DEBIT
                    myNewAcSupDebitNoteD.EInvoiceItemTaxRate = myNewAcSupDebitNoteD.ItemGSTPercent
                    myNewAcSupDebitNoteD.EInvoiceItemTaxAmount = myNewAcSupDebitNoteD.ItemGSTAmount
                    myNewAcSupDebitNoteD.EInvoiceItemTaxExemptionDetails = String.Empty
                    myNewAcSupDebitNoteD.EInvoiceItemAmountExemptedFromTax = 0
                    ' For the example line the subtotal is the 50.00 gross, and the total
                    ' excluding tax below is the 45.00 after the discount.
                    myNewAcSupDebitNoteD.EInvoiceItemSubTotal = myNewAcSupDebitNoteD.ItemGrossTotalWithoutGST
                    myNewAcSupDebitNoteD.EInvoiceItemTotalExcludingTax = myNewAcSupDebitNoteD.ItemTotalPriceWithoutGST
                    myNewAcSupDebitNoteD.EInvoiceItemQuantity = myNewAcSupDebitNoteD.ItemQuantity

                    ' The e-invoice measurement is capped at 5 characters. "CARTON" is stored as
                    ' "CARTO", while AcStockUOMID keeps the full value.
                    If myNewAcSupDebitNoteD.AcStockUOMID.Length <= 5 Then
                        myNewAcSupDebitNoteD.EInvoiceItemMeasurement = myNewAcSupDebitNoteD.AcStockUOMID
                    Else
                        myNewAcSupDebitNoteD.EInvoiceItemMeasurement = myNewAcSupDebitNoteD.AcStockUOMID.Substring(0, 5)
                    End If
                    ' Only the discount amount reaches the e-invoice line, 5.00 in the example.
                    ' The rate stays 0 because the sheet gives an amount, not a percentage.
                    myNewAcSupDebitNoteD.EInvoiceItemDiscountRate = 0
                    myNewAcSupDebitNoteD.EInvoiceItemDiscountAmount = myNewAcSupDebitNoteD.ItemDiscountAmount
                    myNewAcSupDebitNoteD.EInvoiceItemFeeChargeRate = 0
                    myNewAcSupDebitNoteD.EInvoiceItemFeeChargeAmount = 0
                    myNewAcSupDebitNoteD.EInvoiceItemProductTariffCode = String.Empty
                    myNewAcSupDebitNoteD.AcEInvoiceItemOriginCountryID = String.Empty
                    myNewAcSupDebitNoteD.ItemAdvanceCostAmount = 0
                    myNewAcSupDebitNoteD.ItemLocalAdvanceCostAmount = 0
                    ' The line is added to the local list. The caller's list is replaced only once
                    ' every line and the header totals are done.
                    myAcSupDebitNoteD.Add(myNewAcSupDebitNoteD)
                Next


                ' Header totals are sums over the lines. With no item rows they stay zero.
                myAcSupDebitNoteM.DocumentItemGrossTotal = myAcSupDebitNoteD.Sum(Function(x) x.ItemGrossTotal)
                ' With the two example lines, and no discount on the second one, the gross total
                ' is 50.00 + 30.00 = 80.00 and the discount total is 5.00.
                myAcSupDebitNoteM.DocumentItemDiscountTotal = myAcSupDebitNoteD.Sum(Function(x) x.ItemDiscountAmount)
                myAcSupDebitNoteM.DocumentItemTaxTotal = myAcSupDebitNoteD.Sum(Function(x) x.ItemTaxAmount)
                ' For the same lines this is 45.00 + 30.00 = 75.00, and the tax total above is
                ' 2.70 + 1.80 = 4.50.
                myAcSupDebitNoteM.DocumentItemTotalPrice = myAcSupDebitNoteD.Sum(Function(x) x.ItemTotalPrice)

                myAcSupDebitNoteM.DocumentDiscountType = String.Empty
                myAcSupDebitNoteM.DocumentDiscountAmount = 0
                ' The net amount includes tax. Lines of 45.00 + 2.70 and 30.00 + 1.80 give 79.50.
                ' That also becomes DocumentFinalAmount, since there is no document discount or
                ' cent balance.
                myAcSupDebitNoteM.DocumentNetAmount = myAcSupDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcSupDebitNoteM.DocumentCentBalance = 0
                myAcSupDebitNoteM.DocumentFinalAmount = myAcSupDebitNoteM.DocumentNetAmount
                ' The local tax is 11.34 + 7.56 = 18.90 at a rate of 4.2.
                myAcSupDebitNoteM.DocumentLocalItemTaxTotal = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalTaxAmount)
                ' The local item total is 189.00 + 126.00 = 315.00.
                myAcSupDebitNoteM.DocumentLocalItemTotalPrice = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalTotalPrice)

                myAcSupDebitNoteM.DocumentLocalDiscountAmount = 0
                ' The local net amount is the document net times the rate: 79.50 × 4.2 = 333.90.
                ' This is not a sum of line figures. With no rounding applied, it equals the sum
                ' of the lines' local with-GST totals, 200.34 + 133.56.
                myAcSupDebitNoteM.DocumentLocalNetAmount = myAcSupDebitNoteM.DocumentNetAmount * myCurrencyRate
                myAcSupDebitNoteM.DocumentLocalCentBalance = 0
                myAcSupDebitNoteM.DocumentLocalFinalAmount = myAcSupDebitNoteM.DocumentLocalNetAmount


                myAcSupDebitNoteM.DocumentItemGrossTotalWithGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemGrossTotalWithGST)
                myAcSupDebitNoteM.DocumentItemGrossTotalWithoutGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                myAcSupDebitNoteM.DocumentItemDiscountAmountWithGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                myAcSupDebitNoteM.DocumentItemDiscountAmountWithoutGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                myAcSupDebitNoteM.DocumentItemTotalPriceWithGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcSupDebitNoteM.DocumentItemTotalPriceWithoutGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                ' This is the sum of the sheet tax amounts, 4.50 for the example, and it also
                ' becomes EInvoiceTotalTaxAmount below.
                myAcSupDebitNoteM.DocumentItemGSTAmount = myAcSupDebitNoteD.Sum(Function(x) x.ItemGSTAmount)
                myAcSupDebitNoteM.DocumentItemLocalGSTAmount = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalGSTAmount)
                myAcSupDebitNoteM.DocumentLocalItemGrossTotal = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotal)
                myAcSupDebitNoteM.DocumentLocalItemGrossTotalWithGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                myAcSupDebitNoteM.DocumentLocalItemGrossTotalWithoutGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                myAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                myAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)
                ' The adjustment and system GST sums are always zero, since every line sets these
                ' amounts to 0.
                myAcSupDebitNoteM.DocumentItemGSTAdjustmentAmount = myAcSupDebitNoteD.Sum(Function(x) x.ItemGSTAdjustmentAmount)
                myAcSupDebitNoteM.DocumentItemLocalGSTAdjustmentAmount = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalGSTAdjustmentAmount)
                myAcSupDebitNoteM.DocumentItemGSTSystemAmount = myAcSupDebitNoteD.Sum(Function(x) x.ItemGSTSystemAmount)
                myAcSupDebitNoteM.DocumentItemLocalGSTSystemAmount = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalGSTSystemAmount)
                myAcSupDebitNoteM.SSTExemptionCertNumber = String.Empty
                myAcSupDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcSupDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                ' This replaces the Nothing set earlier with an empty string, and the empty string
                ' is what gets saved.
                myAcSupDebitNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myAcSupDebitNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' The e-invoice discount is the sum of the line discounts, 5.00 for the example.
                myAcSupDebitNoteM.EInvoiceTotalDiscountValue = myAcSupDebitNoteM.DocumentItemDiscountAmountWithoutGST
                myAcSupDebitNoteM.EInvoiceTotalFeeChargeAmount = 0
                myAcSupDebitNoteM.EInvoiceRoundingAmount = 0
                ' Excluding tax is the sum of line totals less the document discount, which is
                ' zero here. Including tax adds the line GST. For the lines above, that gives
                ' 75.00 and 79.50, and the payable amount equals DocumentFinalAmount, 79.50.
                myAcSupDebitNoteM.EInvoiceTotalTaxAmount = myAcSupDebitNoteM.DocumentItemGSTAmount
                myAcSupDebitNoteM.EInvoiceTotalNetAmount = myAcSupDebitNoteM.DocumentItemTotalPriceWithoutGST
                myAcSupDebitNoteM.EInvoiceTotalExcludingTax = myAcSupDebitNoteM.DocumentItemTotalPriceWithoutGST - myAcSupDebitNoteM.DocumentDiscountAmount
                myAcSupDebitNoteM.EInvoiceTotalIncludingTax = myAcSupDebitNoteM.EInvoiceTotalExcludingTax + myAcSupDebitNoteM.DocumentItemGSTAmount

                myAcSupDebitNoteM.EInvoiceTotalPayableAmount = myAcSupDebitNoteM.DocumentFinalAmount

                myAcSupDebitNoteM.DocumentItemAdvanceCostAmount = myAcSupDebitNoteD.Sum(Function(x) x.ItemAdvanceCostAmount)
                myAcSupDebitNoteM.DocumentItemLocalAdvanceCostAmount = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalAdvanceCostAmount)

                ' The ByRef results are replaced only after the whole header and line list are
                ' built.
                paramAcSupDebitNoteM = myAcSupDebitNoteM
                paramAcSupDebitNoteD = myAcSupDebitNoteD
            Next

            ' This line is reached only after every header row has been handled. The zero-rate
            ' Return and any exception both skip it.
            myResult = True

        Catch ex As Exception

            ' The message is handed back through paramError, and the caller turns it into an
            ' exception.
            paramError = ex.Message

            myResult = False

        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Inserts one debit note header and its lines through data adapters whose INSERT commands come
    ''' from SqlCommandBuilder. Returns False with paramError set on any exception.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcSupDebitNoteM As ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteM,
                                      ByRef paramMyAcSupDebitNoteD As List(Of ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteD),
                                      ByRef paramError As String, ByRef paramAcSupDebitNoteMFromExcel As DataTable) As Boolean

        Dim myResult As Boolean = False

        Try

            Dim mySQL1 As String
            Dim mySQL2 As String

            Dim myDataAdapter1 As SqlClient.SqlDataAdapter
            Dim myDataAdapter2 As SqlClient.SqlDataAdapter

            Dim myDataTable1 As DataTable
            Dim myDataTable2 As DataTable

            Dim myDataRow1 As DataRow
            Dim myDataRow2 As DataRow

            ' WHERE 1 = 2 returns no rows but still gives the tables their database schema. NewRow
            ' then has every column with its database name and type, and the command builder can
            ' derive the INSERT from it.
            mySQL1 = "SELECT * FROM AcSupDebitNoteM WHERE 1 = 2"
            mySQL2 = "SELECT * FROM AcSupDebitNoteD WHERE 1 = 2"

            ' Fill opens and closes this connection itself when it is closed. It is opened
            ' explicitly for the Updates, which run in one transaction.
            Using myConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                ' SqlCommandBuilder derives its INSERT text from the adapter's single-table
                ' SELECT. That is why each table has its own adapter and builder.
                myDataAdapter1 = New SqlClient.SqlDataAdapter(mySQL1, myConnection)
                Dim myCommandBuilder1 As New SqlClient.SqlCommandBuilder(myDataAdapter1)

                myDataAdapter2 = New SqlClient.SqlDataAdapter(mySQL2, myConnection)
                Dim myCommandBuilder2 As New SqlClient.SqlCommandBuilder(myDataAdapter2)

                myDataTable1 = New DataTable("AcSupDebitNoteM")
                ' Fill gives myDataTable1 the table's real columns. Indexing a column name the
                ' table lacks throws ArgumentException, and the save then returns False with that
                ' message.
                myDataAdapter1.Fill(myDataTable1)

                myDataTable2 = New DataTable("AcSupDebitNoteD")
                myDataAdapter2.Fill(myDataTable2)

                '//--- Calculate Data ----------------------------------------------------------------------------------

                myDataRow1 = myDataTable1.NewRow

                myDataRow1("AcSupDebitNoteMID") = paramMyAcSupDebitNoteM.AcSupDebitNoteMID
                myDataRow1("AcSupplierID") = paramMyAcSupDebitNoteM.AcSupplierID
                myDataRow1("AcLocationID") = paramMyAcSupDebitNoteM.AcLocationID
                myDataRow1("DocumentDate") = paramMyAcSupDebitNoteM.DocumentDate

                ' An empty AcTermID is stored as "CASH".
                myDataRow1("AcTermID") = If(
                            String.IsNullOrEmpty(paramMyAcSupDebitNoteM.AcTermID),
                            "CASH",
                            paramMyAcSupDebitNoteM.AcTermID
                        )
                myDataRow1("SupplierDONumber") = paramMyAcSupDebitNoteM.SupplierDONumber
                ' When no supplier invoice matched, this column receives "NA".
                myDataRow1("SupplierInvoiceNumber") = paramMyAcSupDebitNoteM.SupplierInvoiceNumber
                myDataRow1("DocumentItemGrossTotal") = paramMyAcSupDebitNoteM.DocumentItemGrossTotal
                myDataRow1("DocumentItemDiscountTotal") = paramMyAcSupDebitNoteM.DocumentItemDiscountTotal
                myDataRow1("DocumentItemTaxTotal") = paramMyAcSupDebitNoteM.DocumentItemTaxTotal
                myDataRow1("DocumentItemTotalPrice") = paramMyAcSupDebitNoteM.DocumentItemTotalPrice
                myDataRow1("DocumentDiscountType") = paramMyAcSupDebitNoteM.DocumentDiscountType
                myDataRow1("DocumentDiscountAmount") = paramMyAcSupDebitNoteM.DocumentDiscountAmount
                myDataRow1("DocumentNetAmount") = paramMyAcSupDebitNoteM.DocumentNetAmount
                myDataRow1("DocumentCentBalance") = paramMyAcSupDebitNoteM.DocumentCentBalance
                myDataRow1("DocumentFinalAmount") = paramMyAcSupDebitNoteM.DocumentFinalAmount
                myDataRow1("AcCurrencyID") = paramMyAcSupDebitNoteM.AcCurrencyID
                myDataRow1("CurrencyRate") = paramMyAcSupDebitNoteM.CurrencyRate
                myDataRow1("DocumentLocalItemTaxTotal") = paramMyAcSupDebitNoteM.DocumentLocalItemTaxTotal
                myDataRow1("DocumentLocalItemTotalPrice") = paramMyAcSupDebitNoteM.DocumentLocalItemTotalPrice
                myDataRow1("DocumentLocalDiscountAmount") = paramMyAcSupDebitNoteM.DocumentLocalDiscountAmount
                myDataRow1("DocumentLocalNetAmount") = paramMyAcSupDebitNoteM.DocumentLocalNetAmount
                myDataRow1("DocumentLocalCentBalance") = paramMyAcSupDebitNoteM.DocumentLocalCentBalance
                myDataRow1("DocumentLocalFinalAmount") = paramMyAcSupDebitNoteM.DocumentLocalFinalAmount
                myDataRow1("AcSupInvoiceMID") = paramMyAcSupDebitNoteM.AcSupInvoiceMID
                myDataRow1("DocumentReason") = paramMyAcSupDebitNoteM.DocumentReason
                myDataRow1("RefDocumentNo") = paramMyAcSupDebitNoteM.RefDocumentNo
                myDataRow1("DocumentRemark") = paramMyAcSupDebitNoteM.DocumentRemark
                myDataRow1("ExtraRemark1") = paramMyAcSupDebitNoteM.ExtraRemark1
                myDataRow1("ExtraRemark2") = paramMyAcSupDebitNoteM.ExtraRemark2
                myDataRow1("ExtraRemark3") = paramMyAcSupDebitNoteM.ExtraRemark3
                myDataRow1("ExtraRemark4") = paramMyAcSupDebitNoteM.ExtraRemark4
                myDataRow1("DocumentNote") = paramMyAcSupDebitNoteM.DocumentNote
                myDataRow1("IsCancel") = paramMyAcSupDebitNoteM.IsCancel
                myDataRow1("CreateBy") = paramMyAcSupDebitNoteM.CreateBy
                myDataRow1("CreateDate") = paramMyAcSupDebitNoteM.CreateDate
                myDataRow1("EditBy") = paramMyAcSupDebitNoteM.EditBy
                myDataRow1("EditDate") = paramMyAcSupDebitNoteM.EditDate
                myDataRow1("Stamp") = paramMyAcSupDebitNoteM.Stamp
                myDataRow1("ImportDeclarationNumber") = paramMyAcSupDebitNoteM.ImportDeclarationNumber
                myDataRow1("AcCompanyID") = paramMyAcSupDebitNoteM.AcCompanyID
                myDataRow1("IsEnableGST") = paramMyAcSupDebitNoteM.IsEnableGST
                myDataRow1("DocumentItemGrossTotalWithGST") = paramMyAcSupDebitNoteM.DocumentItemGrossTotalWithGST
                myDataRow1("DocumentItemGrossTotalWithoutGST") = paramMyAcSupDebitNoteM.DocumentItemGrossTotalWithoutGST
                myDataRow1("DocumentItemDiscountAmountWithGST") = paramMyAcSupDebitNoteM.DocumentItemDiscountAmountWithGST
                myDataRow1("DocumentItemDiscountAmountWithoutGST") = paramMyAcSupDebitNoteM.DocumentItemDiscountAmountWithoutGST
                myDataRow1("DocumentItemTotalPriceWithGST") = paramMyAcSupDebitNoteM.DocumentItemTotalPriceWithGST
                myDataRow1("DocumentItemTotalPriceWithoutGST") = paramMyAcSupDebitNoteM.DocumentItemTotalPriceWithoutGST
                myDataRow1("DocumentItemGSTAmount") = paramMyAcSupDebitNoteM.DocumentItemGSTAmount
                myDataRow1("DocumentItemLocalGSTAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalGSTAmount
                myDataRow1("DocumentLocalItemGrossTotal") = paramMyAcSupDebitNoteM.DocumentLocalItemGrossTotal
                myDataRow1("DocumentLocalItemGrossTotalWithGST") = paramMyAcSupDebitNoteM.DocumentLocalItemGrossTotalWithGST
                myDataRow1("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcSupDebitNoteM.DocumentLocalItemGrossTotalWithoutGST
                myDataRow1("DocumentLocalItemDiscountTotalWithGST") = paramMyAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithGST
                myDataRow1("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST
                myDataRow1("AccountNoTrade") = paramMyAcSupDebitNoteM.AccountNoTrade
                myDataRow1("AcAccountDepartmentID") = paramMyAcSupDebitNoteM.AcAccountDepartmentID
                myDataRow1("AcAccountJobID") = paramMyAcSupDebitNoteM.AcAccountJobID
                myDataRow1("AccountNoDiscount") = paramMyAcSupDebitNoteM.AccountNoDiscount
                myDataRow1("AccountNoTax") = paramMyAcSupDebitNoteM.AccountNoTax
                myDataRow1("IsDeferredGST") = paramMyAcSupDebitNoteM.IsDeferredGST
                myDataRow1("GSTDocumentDate") = paramMyAcSupDebitNoteM.GSTDocumentDate
                myDataRow1("DocumentItemGSTAdjustmentAmount") = paramMyAcSupDebitNoteM.DocumentItemGSTAdjustmentAmount
                myDataRow1("DocumentItemLocalGSTAdjustmentAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalGSTAdjustmentAmount
                myDataRow1("DocumentItemGSTSystemAmount") = paramMyAcSupDebitNoteM.DocumentItemGSTSystemAmount
                myDataRow1("DocumentItemLocalGSTSystemAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalGSTSystemAmount
                myDataRow1("AcPurchaseGroupMID") = paramMyAcSupDebitNoteM.AcPurchaseGroupMID
                myDataRow1("SSTExemptionCertNumber") = paramMyAcSupDebitNoteM.SSTExemptionCertNumber
                myDataRow1("IsEnableSVT") = paramMyAcSupDebitNoteM.IsEnableSVT
                myDataRow1("IsEnableSLT") = paramMyAcSupDebitNoteM.IsEnableSLT
                myDataRow1("IsEnableEInvoiceMYS") = paramMyAcSupDebitNoteM.IsEnableEInvoiceMYS
                myDataRow1("AcEInvoiceDocumentFlowID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentFlowID
                myDataRow1("AcEInvoiceDocumentStatusID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentStatusID
                myDataRow1("AcEInvoiceDocumentOverallStatusID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentOverallStatusID
                ' Unset optional dates are stored as NULL through DBNull.Value.
                If paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    myDataRow1("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    myDataRow1("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    myDataRow1("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    myDataRow1("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcSupDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    myDataRow1("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    myDataRow1("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcSupDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    myDataRow1("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    myDataRow1("EInvoiceEligibleSubmitDateFrom") = paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    myDataRow1("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    myDataRow1("EInvoiceEligibleSubmitDateTo") = paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcSupDebitNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    myDataRow1("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    myDataRow1("EInvoiceEligibleScheduledSubmitDate") = paramMyAcSupDebitNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    myDataRow1("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    myDataRow1("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    myDataRow1("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    myDataRow1("EInvoiceEligibleRequestRejectDateTo") = paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    myDataRow1("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    myDataRow1("EInvoiceEligibleCancelDateFrom") = paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    myDataRow1("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    myDataRow1("EInvoiceEligibleCancelDateTo") = paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateTo
                End If
                myDataRow1("IsConsolidatedEInvoice") = paramMyAcSupDebitNoteM.IsConsolidatedEInvoice
                myDataRow1("EInvoiceDocumentNumber_Consolidated") = paramMyAcSupDebitNoteM.EInvoiceDocumentNumber_Consolidated
                myDataRow1("EInvoiceRegName_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegName_Supplier
                myDataRow1("EInvoiceRegName_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegName_Buyer
                myDataRow1("EInvoiceRegTIN_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegTIN_Supplier
                myDataRow1("EInvoiceRegNumber_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegNumber_Supplier
                myDataRow1("EInvoiceSupplierIsMalaysian") = paramMyAcSupDebitNoteM.EInvoiceSupplierIsMalaysian
                myDataRow1("EInvoiceSupplierRegType") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegType
                myDataRow1("EInvoiceSupplierRegNumber_NRIC") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_NRIC
                myDataRow1("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT
                myDataRow1("EInvoiceSupplierRegNumber_BRN") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_BRN
                myDataRow1("EInvoiceSupplierRegNumber_ARMY") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_ARMY
                myDataRow1("EInvoiceRegSSTNumber_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegSSTNumber_Supplier
                myDataRow1("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                myDataRow1("EInvoiceRegEmail_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegEmail_Supplier
                myDataRow1("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcSupDebitNoteM.AcEInvoiceSupplierMSICID_Supplier
                myDataRow1("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                myDataRow1("EInvoiceRegTIN_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegTIN_Buyer
                myDataRow1("EInvoiceRegNumber_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegNumber_Buyer
                myDataRow1("EInvoiceBuyerIsMalaysian") = paramMyAcSupDebitNoteM.EInvoiceBuyerIsMalaysian
                myDataRow1("EInvoiceBuyerRegType") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegType
                myDataRow1("EInvoiceBuyerRegNumber_NRIC") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_NRIC
                myDataRow1("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT
                myDataRow1("EInvoiceBuyerRegNumber_BRN") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_BRN
                myDataRow1("EInvoiceBuyerRegNumber_ARMY") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_ARMY
                myDataRow1("EInvoiceRegSSTNumber_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegSSTNumber_Buyer
                myDataRow1("EInvoiceRegEmail_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegEmail_Buyer
                myDataRow1("EInvoiceAddressLine0_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressLine0_Supplier
                myDataRow1("EInvoiceAddressLine1_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressLine1_Supplier
                myDataRow1("EInvoiceAddressLine2_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressLine2_Supplier
                myDataRow1("EInvoiceAddressPostalZone_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressPostalZone_Supplier
                myDataRow1("EInvoiceAddressCityName_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressCityName_Supplier
                myDataRow1("AcEInvoiceAddressStateID_Supplier") = paramMyAcSupDebitNoteM.AcEInvoiceAddressStateID_Supplier
                myDataRow1("AcEInvoiceAddressCountryID_Supplier") = paramMyAcSupDebitNoteM.AcEInvoiceAddressCountryID_Supplier
                myDataRow1("EInvoiceAddressLine0_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressLine0_Buyer
                myDataRow1("EInvoiceAddressLine1_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressLine1_Buyer
                myDataRow1("EInvoiceAddressLine2_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressLine2_Buyer
                myDataRow1("EInvoiceAddressPostalZone_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressPostalZone_Buyer
                myDataRow1("EInvoiceAddressCityName_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressCityName_Buyer
                myDataRow1("AcEInvoiceAddressStateID_Buyer") = paramMyAcSupDebitNoteM.AcEInvoiceAddressStateID_Buyer
                myDataRow1("AcEInvoiceAddressCountryID_Buyer") = paramMyAcSupDebitNoteM.AcEInvoiceAddressCountryID_Buyer
                myDataRow1("EInvoiceRegContactNumber_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegContactNumber_Supplier
                myDataRow1("EInvoiceRegContactNumber_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegContactNumber_Buyer
                myDataRow1("EInvoiceVersion") = paramMyAcSupDebitNoteM.EInvoiceVersion
                myDataRow1("AcEInvoiceDocumentTypeID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentTypeID
                myDataRow1("EInvoiceDocumentNumber") = paramMyAcSupDebitNoteM.EInvoiceDocumentNumber
                myDataRow1("EInvoiceValidationUUID_Original") = paramMyAcSupDebitNoteM.EInvoiceValidationUUID_Original
                myDataRow1("EInvoiceCancelReason") = paramMyAcSupDebitNoteM.EInvoiceCancelReason
                myDataRow1("EInvoiceDate") = paramMyAcSupDebitNoteM.EInvoiceDate
                myDataRow1("EInvoiceDateTime") = paramMyAcSupDebitNoteM.EInvoicedatetime
                myDataRow1("EInvoiceIssuerDigitalSignature") = paramMyAcSupDebitNoteM.EInvoiceIssuerDigitalSignature
                myDataRow1("AcEInvoiceCurrencyID") = paramMyAcSupDebitNoteM.AcEInvoiceCurrencyID
                myDataRow1("EInvoiceCurrencyRate") = paramMyAcSupDebitNoteM.EInvoiceCurrencyRate
                myDataRow1("AcEInvoiceBillingFrequencyID") = paramMyAcSupDebitNoteM.AcEInvoiceBillingFrequencyID
                If paramMyAcSupDebitNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    myDataRow1("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    myDataRow1("EInvoiceBillingPeriodStartDate") = paramMyAcSupDebitNoteM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcSupDebitNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    myDataRow1("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    myDataRow1("EInvoiceBillingPeriodEndDate") = paramMyAcSupDebitNoteM.EInvoiceBillingPeriodEndDate
                End If
                myDataRow1("AcEInvoiceItemTaxTypeID_Document") = paramMyAcSupDebitNoteM.AcEInvoiceItemTaxTypeID_Document
                myDataRow1("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcSupDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType
                myDataRow1("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcSupDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                myDataRow1("EInvoiceDocumentTaxExemptionDetails") = paramMyAcSupDebitNoteM.EInvoiceDocumentTaxExemptionDetails
                myDataRow1("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcSupDebitNoteM.EInvoiceDocumentAmountExemptedFromTax
                myDataRow1("EInvoiceTotalExcludingTax") = paramMyAcSupDebitNoteM.EInvoiceTotalExcludingTax
                myDataRow1("EInvoiceTotalIncludingTax") = paramMyAcSupDebitNoteM.EInvoiceTotalIncludingTax
                myDataRow1("EInvoiceTotalNetAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalNetAmount
                myDataRow1("EInvoiceTotalDiscountValue") = paramMyAcSupDebitNoteM.EInvoiceTotalDiscountValue
                myDataRow1("EInvoiceTotalFeeChargeAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalFeeChargeAmount
                myDataRow1("EInvoiceTotalTaxAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalTaxAmount
                myDataRow1("EInvoiceTotalPayableAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalPayableAmount
                myDataRow1("EInvoiceRoundingAmount") = paramMyAcSupDebitNoteM.EInvoiceRoundingAmount
                myDataRow1("AcEInvoicePaymentModeID") = paramMyAcSupDebitNoteM.AcEInvoicePaymentModeID
                myDataRow1("EInvoiceSupplierBankAccountNumber") = paramMyAcSupDebitNoteM.EInvoiceSupplierBankAccountNumber
                myDataRow1("EInvoicePaymentTerms") = paramMyAcSupDebitNoteM.EInvoicePaymentTerms
                myDataRow1("EInvoicePrePaymentAmount") = paramMyAcSupDebitNoteM.EInvoicePrePaymentAmount
                If paramMyAcSupDebitNoteM.EInvoicePrePaymentDate Is Nothing Then
                    myDataRow1("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    myDataRow1("EInvoicePrePaymentDate") = paramMyAcSupDebitNoteM.EInvoicePrePaymentDate
                End If
                If paramMyAcSupDebitNoteM.EInvoicePrePaymentdatetime Is Nothing Then
                    myDataRow1("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    myDataRow1("EInvoicePrePaymentDateTime") = paramMyAcSupDebitNoteM.EInvoicePrePaymentdatetime
                End If
                myDataRow1("EInvoicePrePaymentReferenceNumber") = paramMyAcSupDebitNoteM.EInvoicePrePaymentReferenceNumber
                myDataRow1("EInvoiceBillReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceBillReferenceNumber
                myDataRow1("EInvoiceIsShippingRecipientApplicable") = paramMyAcSupDebitNoteM.EInvoiceIsShippingRecipientApplicable
                myDataRow1("EInvoiceIsBillingSameAsShipping") = paramMyAcSupDebitNoteM.EInvoiceIsBillingSameAsShipping
                myDataRow1("EInvoiceShippingRecipientName") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientName
                myDataRow1("EInvoiceShippingRecipientAddressLine0") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine0
                myDataRow1("EInvoiceShippingRecipientAddressLine1") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine1
                myDataRow1("EInvoiceShippingRecipientAddressLine2") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine2
                myDataRow1("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressPostalZone
                myDataRow1("EInvoiceShippingRecipientAddressCityName") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressCityName
                myDataRow1("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcSupDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                myDataRow1("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcSupDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                myDataRow1("EInvoiceShippingRecipientTIN") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientTIN
                myDataRow1("EInvoiceShippingRecipientRegNumber") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber
                myDataRow1("EInvoiceShippingRecipientIsMalaysian") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientIsMalaysian
                myDataRow1("EInvoiceShippingRecipientRegType") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegType
                myDataRow1("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                myDataRow1("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                myDataRow1("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN
                myDataRow1("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                myDataRow1("EInvoiceCustomsFormReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceCustomsFormReferenceNumber
                myDataRow1("EInvoiceIncoterms") = paramMyAcSupDebitNoteM.EInvoiceIncoterms
                myDataRow1("EInvoiceFreeTradeAgreement") = paramMyAcSupDebitNoteM.EInvoiceFreeTradeAgreement
                myDataRow1("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcSupDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                myDataRow1("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                myDataRow1("EInvoiceAdditionalDiscountAmount") = paramMyAcSupDebitNoteM.EInvoiceAdditionalDiscountAmount
                myDataRow1("EInvoiceAdditionalFeeAmount") = paramMyAcSupDebitNoteM.EInvoiceAdditionalFeeAmount
                myDataRow1("EInvoiceOtherChargesIsEnabled") = paramMyAcSupDebitNoteM.EInvoiceOtherChargesIsEnabled
                myDataRow1("EInvoiceOtherChargesAmount") = paramMyAcSupDebitNoteM.EInvoiceOtherChargesAmount
                myDataRow1("EInvoiceOtherChargesReason") = paramMyAcSupDebitNoteM.EInvoiceOtherChargesReason
                myDataRow1("EInvoiceSubmissionUUID") = paramMyAcSupDebitNoteM.EInvoiceSubmissionUUID
                myDataRow1("EInvoiceValidationUUID") = paramMyAcSupDebitNoteM.EInvoiceValidationUUID
                If paramMyAcSupDebitNoteM.EInvoiceValidationdatetime Is Nothing Then
                    myDataRow1("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    myDataRow1("EInvoiceValidationDateTime") = paramMyAcSupDebitNoteM.EInvoiceValidationdatetime
                End If
                If paramMyAcSupDebitNoteM.EInvoiceValidationDate Is Nothing Then
                    myDataRow1("EInvoiceValidationDate") = DBNull.Value
                Else
                    myDataRow1("EInvoiceValidationDate") = paramMyAcSupDebitNoteM.EInvoiceValidationDate
                End If
                myDataRow1("EInvoiceValidationLink") = paramMyAcSupDebitNoteM.EInvoiceValidationLink
                myDataRow1("EInvoiceSubmissionDocumentUUID") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentUUID
                myDataRow1("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                myDataRow1("EInvoiceSubmissionDocumentIsRejected") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentIsRejected
                myDataRow1("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                myDataRow1("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                myDataRow1("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                myDataRow1("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    myDataRow1("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    myDataRow1("EInvoiceSubmissionRequestDate") = paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestDate
                End If
                myDataRow1("EInvoiceSubmissionRequestBy") = paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestBy
                myDataRow1("EInvoiceSubmissionRequestBody") = paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestBody
                If paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    myDataRow1("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    myDataRow1("EInvoiceSubmissionResponseDate") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseDate
                End If
                myDataRow1("EInvoiceSubmissionResponseBy") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseBy
                myDataRow1("EInvoiceSubmissionResponseBody") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseBody
                myDataRow1("EInvoiceSubmissionResponseIsError") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseIsError
                myDataRow1("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                myDataRow1("EInvoiceSubmissionResponseErrorCode") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorCode
                myDataRow1("EInvoiceSubmissionResponseErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorMessage
                myDataRow1("EInvoiceSubmissionResponseErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorTarget
                myDataRow1("EInvoiceSubmissionResponseErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    myDataRow1("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    myDataRow1("EInvoiceGetSubmissionRequestDate") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestDate
                End If
                myDataRow1("EInvoiceGetSubmissionRequestBy") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestBy
                myDataRow1("EInvoiceGetSubmissionRequestBody") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestBody
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    myDataRow1("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    myDataRow1("EInvoiceGetSubmissionResponseDate") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseDate
                End If
                myDataRow1("EInvoiceGetSubmissionResponseBy") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseBy
                myDataRow1("EInvoiceGetSubmissionResponseBody") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseBody
                myDataRow1("EInvoiceGetSubmissionResponseIsError") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseIsError
                myDataRow1("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                myDataRow1("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorCode
                myDataRow1("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage
                myDataRow1("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget
                myDataRow1("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails
                myDataRow1("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                myDataRow1("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputdatetimeReceived Is Nothing Then
                    myDataRow1("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    myDataRow1("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputdatetimeReceived
                End If
                myDataRow1("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus
                myDataRow1("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                myDataRow1("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                myDataRow1("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                myDataRow1("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                myDataRow1("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                myDataRow1("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                myDataRow1("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                myDataRow1("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                myDataRow1("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                myDataRow1("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeIssued Is Nothing Then
                    myDataRow1("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    myDataRow1("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeIssued
                End If
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeReceived Is Nothing Then
                    myDataRow1("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    myDataRow1("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeReceived
                End If
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeValidated Is Nothing Then
                    myDataRow1("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    myDataRow1("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeValidated
                End If
                myDataRow1("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                myDataRow1("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                myDataRow1("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                myDataRow1("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                myDataRow1("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputCanceldatetime Is Nothing Then
                    myDataRow1("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    myDataRow1("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputCanceldatetime
                End If
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestdatetime Is Nothing Then
                    myDataRow1("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    myDataRow1("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestdatetime
                End If
                myDataRow1("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                myDataRow1("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcSupDebitNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    myDataRow1("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    myDataRow1("EInvoiceCancelRequestDate") = paramMyAcSupDebitNoteM.EInvoiceCancelRequestDate
                End If
                myDataRow1("EInvoiceCancelRequestBy") = paramMyAcSupDebitNoteM.EInvoiceCancelRequestBy
                myDataRow1("EInvoiceCancelRequestBody") = paramMyAcSupDebitNoteM.EInvoiceCancelRequestBody
                If paramMyAcSupDebitNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    myDataRow1("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    myDataRow1("EInvoiceCancelResponseDate") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseDate
                End If
                myDataRow1("EInvoiceCancelResponseBy") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseBy
                myDataRow1("EInvoiceCancelResponseBody") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseBody
                myDataRow1("EInvoiceCancelResponseIsError") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseIsError
                myDataRow1("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                myDataRow1("EInvoiceCancelResponseErrorCode") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorCode
                myDataRow1("EInvoiceCancelResponseErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorMessage
                myDataRow1("EInvoiceCancelResponseErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorTarget
                myDataRow1("EInvoiceCancelResponseErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorDetails
                myDataRow1("EInvoiceProcessStamp") = paramMyAcSupDebitNoteM.EInvoiceProcessStamp
                myDataRow1("EInvoiceProcessName") = paramMyAcSupDebitNoteM.EInvoiceProcessName
                myDataRow1("EInvoiceProcessBy") = paramMyAcSupDebitNoteM.EInvoiceProcessBy
                If paramMyAcSupDebitNoteM.EInvoiceProcessStartDate Is Nothing Then
                    myDataRow1("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    myDataRow1("EInvoiceProcessStartDate") = paramMyAcSupDebitNoteM.EInvoiceProcessStartDate
                End If
                If paramMyAcSupDebitNoteM.EInvoiceProcessEndDate Is Nothing Then
                    myDataRow1("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    myDataRow1("EInvoiceProcessEndDate") = paramMyAcSupDebitNoteM.EInvoiceProcessEndDate
                End If
                myDataRow1("EInvoiceProcessLog") = paramMyAcSupDebitNoteM.EInvoiceProcessLog
                myDataRow1("EInvoiceSEPSelfServiceUrl") = paramMyAcSupDebitNoteM.EInvoiceSEPSelfServiceUrl
                myDataRow1("EInvoiceMatchType") = paramMyAcSupDebitNoteM.EInvoiceMatchType
                myDataRow1("EInvoiceMatchDocumentNo") = paramMyAcSupDebitNoteM.EInvoiceMatchDocumentNo
                myDataRow1("EInvoiceMatchReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceMatchReferenceNumber
                myDataRow1("DocumentItemAdvanceCostAmount") = paramMyAcSupDebitNoteM.DocumentItemAdvanceCostAmount
                myDataRow1("DocumentItemLocalAdvanceCostAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalAdvanceCostAmount
                myDataRow1("AdvanceCostCalculationMethod") = paramMyAcSupDebitNoteM.AdvanceCostCalculationMethod

                ' The row is added to the table only. Nothing reaches the database until the
                ' Update calls after the line loop.
                myDataTable1.Rows.Add(myDataRow1)
                '//--- Calculate Supplier Debit Note Detail Data ------------------------------------------------------
                For Each myRow As ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteD In paramMyAcSupDebitNoteD

                    ' One row per line, in list order, with ItemNo kept from DoCalculate.
                    myDataRow2 = myDataTable2.NewRow

                    ' The GUID made in DoCalculate becomes the line's key, so every insert gets a
                    ' new ID.
                    myDataRow2("AcSupDebitNoteDID") = myRow.AcSupDebitNoteDID
                    myDataRow2("AcSupDebitNoteMID") = myRow.AcSupDebitNoteMID
                    myDataRow2("ItemNo") = myRow.ItemNo
                    myDataRow2("ItemDisplaySeq") = myRow.ItemDisplaySeq
                    myDataRow2("AcCompanyID") = myRow.AcCompanyID
                    myDataRow2("AcStockID") = myRow.AcStockID
                    myDataRow2("AcStockUOMID") = myRow.AcStockUOMID
                    myDataRow2("ItemUnitPrice") = myRow.ItemUnitPrice
                    myDataRow2("ItemQuantity") = myRow.ItemQuantity
                    myDataRow2("ItemGrossTotal") = myRow.ItemGrossTotal
                    ' Reference values that are Nothing are stored as NULL.
                    myDataRow2("ItemDiscountType") = If(myRow.ItemDiscountType Is Nothing, DBNull.Value, myRow.ItemDiscountType)
                    myDataRow2("ItemDiscountAmount") = myRow.ItemDiscountAmount
                    myDataRow2("ItemTaxInput") = myRow.ItemTaxInput
                    myDataRow2("ItemTaxAmount") = myRow.ItemTaxAmount
                    myDataRow2("ItemTotalPrice") = myRow.ItemTotalPrice
                    myDataRow2("ItemCurrencyRate") = myRow.ItemCurrencyRate
                    myDataRow2("ItemLocalGrossTotal") = myRow.ItemLocalGrossTotal
                    myDataRow2("ItemLocalDiscountAmount") = myRow.ItemLocalDiscountAmount
                    myDataRow2("ItemLocalTaxAmount") = myRow.ItemLocalTaxAmount
                    myDataRow2("ItemLocalTotalPrice") = myRow.ItemLocalTotalPrice
                    myDataRow2("ItemRemark1") = If(myRow.ItemRemark1 Is Nothing, DBNull.Value, myRow.ItemRemark1)
                    myDataRow2("ItemRemark2") = If(myRow.ItemRemark2 Is Nothing, DBNull.Value, myRow.ItemRemark2)
                    myDataRow2("MatchIsActive") = myRow.MatchIsActive
                    myDataRow2("MatchType") = If(myRow.MatchType Is Nothing, DBNull.Value, myRow.MatchType)
                    myDataRow2("MatchDocumentNo") = If(myRow.MatchDocumentNo Is Nothing, DBNull.Value, myRow.MatchDocumentNo)
                    myDataRow2("MatchItemNo") = myRow.MatchItemNo
                    myDataRow2("SupplierSKU") = myRow.SupplierSKU
                    myDataRow2("CreateBy") = If(myRow.CreateBy Is Nothing, DBNull.Value, myRow.CreateBy)
                    myDataRow2("CreateDate") = If(myRow.CreateDate Is Nothing, DBNull.Value, myRow.CreateDate)
                    myDataRow2("EditBy") = If(myRow.EditBy Is Nothing, DBNull.Value, myRow.EditBy)
                    myDataRow2("EditDate") = If(myRow.EditDate Is Nothing, DBNull.Value, myRow.EditDate)
                    myDataRow2("Stamp") = myRow.Stamp
                    myDataRow2("AcLocationID") = myRow.AcLocationID
                    myDataRow2("AcTaxID") = If(myRow.AcTaxID Is Nothing, DBNull.Value, myRow.AcTaxID)
                    myDataRow2("ItemIsGSTInclusive") = myRow.ItemIsGSTInclusive
                    myDataRow2("ItemIsCapitalGoods") = myRow.ItemIsCapitalGoods
                    myDataRow2("ItemGSTPercent") = myRow.ItemGSTPercent
                    myDataRow2("ItemUnitPriceInput") = myRow.ItemUnitPriceInput
                    myDataRow2("ItemUnitPriceWithGST") = myRow.ItemUnitPriceWithGST
                    myDataRow2("ItemUnitPriceWithoutGST") = myRow.ItemUnitPriceWithoutGST
                    myDataRow2("ItemGrossTotalWithGST") = myRow.ItemGrossTotalWithGST
                    myDataRow2("ItemGrossTotalWithoutGST") = myRow.ItemGrossTotalWithoutGST
                    myDataRow2("ItemDiscountAmountWithGST") = myRow.ItemDiscountAmountWithGST
                    myDataRow2("ItemDiscountAmountWithoutGST") = myRow.ItemDiscountAmountWithoutGST
                    myDataRow2("ItemTotalPriceWithGST") = myRow.ItemTotalPriceWithGST
                    myDataRow2("ItemTotalPriceWithoutGST") = myRow.ItemTotalPriceWithoutGST
                    myDataRow2("ItemGSTAmount") = myRow.ItemGSTAmount
                    myDataRow2("ItemLocalGSTAmount") = myRow.ItemLocalGSTAmount
                    myDataRow2("ItemLocalGrossTotalWithGST") = myRow.ItemLocalGrossTotalWithGST
                    myDataRow2("ItemLocalGrossTotalWithoutGST") = myRow.ItemLocalGrossTotalWithoutGST
                    myDataRow2("ItemLocalDiscountAmountWithGST") = myRow.ItemLocalDiscountAmountWithGST
                    myDataRow2("ItemLocalDiscountAmountWithoutGST") = myRow.ItemLocalDiscountAmountWithoutGST
                    myDataRow2("ItemLocalTotalPriceWithGST") = myRow.ItemLocalTotalPriceWithGST
                    myDataRow2("ItemLocalTotalPriceWithoutGST") = myRow.ItemLocalTotalPriceWithoutGST
                    myDataRow2("AccountNoItem") = myRow.AccountNoItem
                    myDataRow2("AccountNoGST") = myRow.AccountNoGST
                    myDataRow2("AcAccountDepartmentID") = myRow.AcAccountDepartmentID
                    myDataRow2("AcAccountJobID") = myRow.AcAccountJobID
                    myDataRow2("AccountNoDeferredGST") = myRow.AccountNoDeferredGST
                    myDataRow2("ItemGSTAdjustmentAmount") = myRow.ItemGSTAdjustmentAmount
                    myDataRow2("ItemGSTSystemAmount") = myRow.ItemGSTSystemAmount
                    myDataRow2("ItemLocalGSTAdjustmentAmount") = myRow.ItemLocalGSTAdjustmentAmount
                    myDataRow2("ItemLocalGSTSystemAmount") = myRow.ItemLocalGSTSystemAmount
                    myDataRow2("AcTariffID") = If(myRow.AcTariffID Is Nothing, DBNull.Value, myRow.AcTariffID)
                    myDataRow2("StockBarcode") = If(myRow.StockBarcode Is Nothing, DBNull.Value, myRow.StockBarcode)
                    myDataRow2("ItemRemark3") = If(myRow.ItemRemark3 Is Nothing, DBNull.Value, myRow.ItemRemark3)
                    myDataRow2("AcEInvoiceItemClassificationID") = If(myRow.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, myRow.AcEInvoiceItemClassificationID)
                    myDataRow2("EInvoiceItemDescription") = myRow.EInvoiceItemDescription
                    myDataRow2("EInvoiceItemUnitPrice") = myRow.EInvoiceItemUnitPrice
                    myDataRow2("AcEInvoiceItemTaxTypeID") = myRow.AcEInvoiceItemTaxTypeID
                    myDataRow2("EInvoiceItemTaxRate") = myRow.EInvoiceItemTaxRate
                    myDataRow2("EInvoiceItemTaxAmount") = myRow.EInvoiceItemTaxAmount
                    myDataRow2("EInvoiceItemTaxExemptionDetails") = If(myRow.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, myRow.EInvoiceItemTaxExemptionDetails)
                    myDataRow2("EInvoiceItemAmountExemptedFromTax") = myRow.EInvoiceItemAmountExemptedFromTax
                    myDataRow2("EInvoiceItemSubTotal") = myRow.EInvoiceItemSubTotal
                    myDataRow2("EInvoiceItemTotalExcludingTax") = myRow.EInvoiceItemTotalExcludingTax
                    myDataRow2("EInvoiceItemQuantity") = myRow.EInvoiceItemQuantity
                    myDataRow2("EInvoiceItemMeasurement") = If(myRow.EInvoiceItemMeasurement Is Nothing, DBNull.Value, myRow.EInvoiceItemMeasurement)
                    myDataRow2("EInvoiceItemDiscountRate") = myRow.EInvoiceItemDiscountRate
                    myDataRow2("EInvoiceItemDiscountAmount") = myRow.EInvoiceItemDiscountAmount
                    myDataRow2("EInvoiceItemFeeChargeRate") = myRow.EInvoiceItemFeeChargeRate
                    myDataRow2("EInvoiceItemFeeChargeAmount") = myRow.EInvoiceItemFeeChargeAmount
                    myDataRow2("EInvoiceItemProductTariffCode") = If(myRow.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, myRow.EInvoiceItemProductTariffCode)
                    myDataRow2("AcEInvoiceItemOriginCountryID") = If(myRow.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, myRow.AcEInvoiceItemOriginCountryID)
                    myDataRow2("ItemAdvanceCostAmount") = myRow.ItemAdvanceCostAmount
                    myDataRow2("ItemLocalAdvanceCostAmount") = myRow.ItemLocalAdvanceCostAmount

                    myDataTable2.Rows.Add(myDataRow2)

                Next
                ' The header is inserted before its lines, in one transaction around both. A
                ' failure while inserting lines therefore leaves no header row saved either.
                myDataAdapter1.InsertCommand = myCommandBuilder1.GetInsertCommand()
                myDataAdapter2.InsertCommand = myCommandBuilder2.GetInsertCommand()
                ' The connection is opened here because a transaction needs an open connection.
                ' Fill has already run and closed it again.
                myConnection.Open()
                ' If either Update throws, Commit is skipped, and disposing the transaction at End
                ' Using rolls back the header insert as well.
                Using myTrans As SqlClient.SqlTransaction = myConnection.BeginTransaction()
                    myDataAdapter1.InsertCommand.Transaction = myTrans
                    myDataAdapter2.InsertCommand.Transaction = myTrans
                    ' Update sends one INSERT for each row added to the table: a single header
                    ' here, then one row per line.
                    myDataAdapter1.Update(myDataTable1)
                    myDataAdapter2.Update(myDataTable2)
                    myTrans.Commit()
                End Using

            End Using

            ' True only after both Updates have completed.
            myResult = True

        Catch ex As Exception

            paramError = ex.Message

            myResult = False

        End Try

        Return myResult

    End Function
    ''' <summary>
    ''' Runs pfPostSupDebitNoteEInvoice for one debit note, passing only its ID, so the note must
    ''' already be saved. Returns False with paramError set when opening the connection or running
    ''' the procedure fails.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcSupDebitNoteM As ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteM, ByRef paramError As String) As Boolean
        Dim myResult As Boolean = False

        Try

            ' This connection is separate from the one used by the save. It is opened and disposed
            ' within this call.
            Using MyConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                MyConn.Open()

                ' The ID travels as a parameter and is not concatenated into the EXEC text.
                Dim mySQL As New SqlClient.SqlCommand("EXEC pfPostSupDebitNoteEInvoice @AcSupDebitNoteMID", MyConn)

                ' Text is used because the command is an EXEC statement with a parameter
                ' placeholder, not a bare procedure name.
                mySQL.CommandType = CommandType.Text
                ' Raises the wait before the command times out from the 30-second default to 600
                ' seconds, which is ten minutes.
                mySQL.CommandTimeout = 600
                ' AddWithValue infers the SQL type from the String value, so the ID is sent as
                ' nvarchar.
                mySQL.Parameters.AddWithValue("AcSupDebitNoteMID", paramMyAcSupDebitNoteM.AcSupDebitNoteMID)

                ' Only an exception counts as failure here. The row count returned by
                ' ExecuteNonQuery is not checked.
                mySQL.ExecuteNonQuery()

                ' End Using would also close the connection, including when the procedure throws.
                MyConn.Close()

            End Using

            myResult = True

        Catch ex As Exception

            paramError = ex.Message

            myResult = False

        End Try

        Return myResult
    End Function
    ''' <summary>
    ''' Column names a sheet must have. Supplier Name, Document Reference, Document Remark and TaxAmt
    ''' are read later but are not in this list: they are added empty when the sheet lacks them.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            ' DoSyncData calls this method on every run. Clearing first stops the list from
            ' gaining a duplicate of each name each time.
            .Clear()
            .Add("Document Date")
            .Add("Document Number")
            .Add("Supplier ID")
            .Add("Currency Rate")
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
            ' A sheet without this column fails the check and goes to Error. DoCalculate reads it
            ' to find the supplier invoice being matched.
            .Add("Document Number Orig")
        End With
    End Sub

    ''' <summary>
    ''' Collects every absent column, not just the first, so the log lists them all. Returns True
    ''' only when none is absent. Any exception, such as a null dataset or one without tables,
    ''' returns False, possibly with an empty list.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim isValid As Boolean = False

        Try
            ' Absences are counted alongside the list, so the result does not depend on the list
            ' being empty when it is passed in.
            Dim intNotFoundCount As Integer = 0
            For Each columnName As String In FExpectedColumnList
                ' Only the first table of the dataset is checked, matching the table the import
                ' reads.
                If dsExcelImported.Tables(0).Columns.IndexOf(columnName) < 0 Then
                    intNotFoundCount += 1
                    paramColumnsNotFound.Add(columnName)
                End If
            Next

            If intNotFoundCount = 0 Then
                isValid = True
            Else
                isValid = False
            End If
        Catch ex As Exception
            ' An exception partway through leaves in paramColumnsNotFound the names found before
            ' it, and DoSyncData logs those names.
            isValid = False
        End Try
        Return isValid
    End Function

End Class
