Imports System.IO
Imports Newtonsoft.Json
Imports CsvHelper.Configuration
Imports CsvHelper
Imports System.Globalization
Imports System.Text
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Windows.Forms.VisualStyles
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports Stimulsoft.Report.Components
Imports System.Data.SqlClient
Imports SmartAccLibrary
Imports DevExpress.Data
Imports Stimulsoft.Base
Imports SmartEInvoiceRestClient
Imports DevExpress.Office.History
Imports ValbeRo.DynaModTransactionManager
Imports DevExpress.Office.Utils
Imports SmartAcc = ValbeRo.EldeNix

''' <summary>
''' Integration task that turns the rows of each sheet file in the import folder into supplier
''' credit notes. Each distinct document number becomes one note, which is saved and then posted
''' through a stored procedure. A file goes to Error for missing columns or a zero currency rate,
''' and to Processed otherwise. A file with an unknown location or supplier is left where it is.
''' </summary>
Public Class SmartIntegrationTaskRun_MELMERIO_IMPORT_SUP_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Adds nothing of its own. The trigger method goes straight to
    ''' SmartIntegrationTaskBase.RunProcess, and the import work of this class lives in the
    ''' DoSyncData override instead.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Shared connection that is handed to SmartCompanySystemSetting and to every AcSupplier that
    ''' DoCalculate builds. The object created here has no connection string. DoSyncData replaces it
    ''' at the start of each run, so DoCalculate relies on DoSyncData having set it first.
    ''' </summary>
    Dim myConnection As New SqlConnection

    ''' <summary>
    ''' Names of the sheet columns that a file must contain. DoInit_ExpectedColumnList fills this
    ''' list at the start of each run and IsValidExcelColumns reads it. While the list is empty, the
    ''' column check passes any first table, because there is nothing to look for.
    ''' </summary>
    Dim FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' Set only by DoCalculate when a header's currency rate is 0. The document loop in DoSyncData
    ''' then reads and clears it. It lives on the instance because DoCalculate's return value and
    ''' error argument do not carry this case.
    ''' </summary>
    Dim isHasError As Boolean = False
    ''' <summary>
    ''' Message that goes with isHasError. Inside the document loop, a local variable also named
    ''' ErrorMsg hides this field, which is why the loop reaches the field as Me.ErrorMsg.
    ''' </summary>
    Dim ErrorMsg As String = ""

    ''' <summary>
    ''' Per-file flag. The zero-rate path sets it while the file's documents are processed. The
    ''' file-moving step reads it to choose Error over Processed and then clears it before the next
    ''' file.
    ''' </summary>
    Dim isMoveToError As Boolean = False
    ''' <summary>
    ''' The task ID tells the base class which integration this instance runs.
    ''' </summary>
    Public Sub New()
        ' The base constructor runs first, so the task ID below is not yet set while it runs.
        MyBase.New()

        AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.MELMERIO_IMPORT_SUP_CREDIT_NOTE
    End Sub

    ''' <summary>
    ''' Reads every file in ImportPath that matches FileFormatFileName, in name order. For each file
    ''' it trims the text columns, checks the headers, then the locations, then the suppliers. Each
    ''' new document number is then calculated, saved and posted in turn. Numbers already in the
    ''' database are skipped, so a file can be re-run without creating notes twice.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base class's work runs before this override resets its own fields or reads any file.
        MyBase.DoSyncData()

        ' These are instance fields shared with DoCalculate and the file loop, so each run starts
        ' them clean.
        isHasError = False
        ErrorMsg = ""

        isMoveToError = False

        Dim vStampNow As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        Dim LogCount As Integer = 0
        Dim vAcJournalMID As String = String.Empty

        ' The list is rebuilt on each run before the first file is read. IsValidExcelColumns needs
        ' it filled, otherwise any sheet would pass the column check.
        DoInit_ExpectedColumnList()

        ' A new connection object is created for each run. SmartCompanySystemSetting and
        ' AcSupplier are given this one, while saving and posting open their own connections from
        ' the same connection string.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        ' One settings object serves every document of the run. DoCalculate reads the ledger
        ' accounts, the line location, the discount tax ID and the company's e-invoice
        ' registration from it, and asks it whether the e-invoice applies on each document's date.
        Dim cSS As SmartCompanySystemSetting = New SmartCompanySystemSetting(AcCompanyID, myConnection)

        ' Within this class, only its EInvoiceVersion is read, when each header is built.
        Dim cEInvoiceApiClientManager As SmartEInvoiceRestApiClientManager = New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' Inside this block, .Properties and .Position refer to the pbarMaster progress bar.
        With pbarMaster
            ' Any exception thrown below, including the Throw statements after a failed
            ' calculation, save or post, jumps to the Catch at the end and ends the whole run. The
            ' file being handled then stays in the import folder, and files later in the sort
            ' order are not read until the next run.
            Try
                Dim mySmartIntegrationManager As SmartIntegrationManager = New SmartIntegrationManager(myDBConnection.DBConnectionString)
                ' Run-wide flag set only by the duplicate-header skip. It is not tied to moving a
                ' file. It only decides the final status, together with isRunHasError.
                Dim isHasImportError As Boolean = False
                ' Run-wide flag for files rejected by the column, location or supplier checks, for
                ' files sent to Error for a zero rate, and for files whose copy to Processed
                ' failed. Either this flag or isHasImportError makes the final status Failed.
                Dim isRunHasError As Boolean = False
                Dim iLoopCount As Integer = 0
                Dim iTotalFiles As Integer = 0
                ' Despite its name, FileNames holds the import folder path, not file names. The
                ' Error and Processed folders are built under it, and the file search starts
                ' there.
                Dim FileNames As String = ImportPath

                ' Wildcard pattern passed to Directory.GetFiles. With a pattern ending in a
                ' three-letter extension such as *.xls, GetFiles also returns files whose
                ' extension only begins with those letters, such as .xlsx, so both kinds are
                ' imported.
                Dim FilePattern As String = FileFormatFileName
                ' With an import folder named Import, this is Import\Error. It is created only
                ' when a file is first sent there.
                Dim ErrorFileDirectory As String = System.IO.Path.Combine(FileNames, "Error")
                ' Likewise Import\Processed, for files that were read through to the end without a
                ' zero rate.
                Dim SuccessFileDirectory As String = System.IO.Path.Combine(FileNames, "Processed")

                ' TopDirectoryOnly keeps the Error and Processed subfolders, which live under the
                ' import folder, from being read back in as new input.
                Dim myFiles As String() = Directory.GetFiles(FileNames, FilePattern, SearchOption.TopDirectoryOnly)
                ' Array.Sort on strings compares with the current culture, so files run in name
                ' order, not in creation or modification order.
                Array.Sort(myFiles) 'sorting is important example for handle multiple excel row for a documents .. (one document can have many excel rows)

                ' When no file matches, the loop never runs, both run flags stay False, and the
                ' run ends as Success with nothing imported.
                iTotalFiles = myFiles.Length

                ' The bar counts files, not documents. It is advanced before the file is read, so
                ' a rejected file still moves it.
                .Properties.Maximum = iTotalFiles
                ' Starting at 0 means that Position equals Maximum once the last file has been
                ' started.
                .Position = 0

                For Each sFile As String In myFiles

                    ' SyncStatus doubles as the per-file failure flag for the location and
                    ' supplier checks below, so it is reset for each file. Without this, one file
                    ' with an unknown location would make every later file stop at that check.
                    Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
                    ' Per-file counterpart of isHasImportError. Only a duplicate-header skip in
                    ' this file sets it. After the file has been copied to Processed, it keeps the
                    ' source from being deleted.
                    Dim isHasImportErrorInFile As Boolean = False

                    ' The 1-based file number shown in the label. The third of twelve files shows
                    ' as 3 of 12.
                    iLoopCount += 1
                    LogCount += 1

                    ' The n0 format prints whole numbers with the current culture's group
                    ' separator, so the thousandth of 1200 files shows as [1,000/1,200 files] in
                    ' an English culture.
                    lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", sFile, iLoopCount.ToString("n0"), iTotalFiles.ToString("n0"))
                    ' The same text goes to the log, so each file's details in the log start with
                    ' this line.
                    DoAddLog(lblProgress.Text)
                    .Position += 1

                    ' Labels and the bar are updated directly inside this long loop, and DoEvents
                    ' lets them repaint between steps.
                    Application.DoEvents()


                    ' Per-file buffer used only for the missing-column report. Each file gets a
                    ' new one, so one file's report never runs into the next file's report.
                    Dim sbLog As New StringBuilder


                    ' A new reader is made for each file, so nothing read from the previous file
                    ' can remain in DatasetForProcessing.
                    Dim mySmartExcelLibrary1 As SmartExcelLib = New SmartExcelLib

                    ' Reads the sheet into the reader. The result is then taken from
                    ' DatasetForProcessing, and only the first table of that dataset is used from
                    ' here on.
                    Call mySmartExcelLibrary1.DoImportFile(sFile, True)
                    Dim dsImport As DataSet = mySmartExcelLibrary1.DatasetForProcessing

                    ' When the reader gives no dataset or a dataset with no table, trimming is
                    ' skipped and the column check below rejects the file.
                    If dsImport IsNot Nothing AndAlso dsImport.Tables.Count > 0 Then

                        ' The first table holds every row of the file, across all of its
                        ' documents. A document with three item lines has three rows here.
                        Dim dtImport As DataTable = dsImport.Tables(0)
                        Dim trimColumns As String() = {"Document Number", "Supplier ID",
                                                        "Supplier Name", "Document Reference", "Document Remark",
                                                        "Stock ID", "Item Remark 1", "UOM ID", "Location ID", "Classification", "Document Number Orig"}

                        ' Text columns are trimmed before validation and grouping, so "A1 " and
                        ' "A1" count as one document number. Only listed columns that exist and
                        ' are not DBNull are touched; numeric columns keep the values as read.
                        For Each row As DataRow In dtImport.Rows
                            For Each col As String In trimColumns
                                ' Contains guards a listed column the sheet lacks. IsDBNull leaves
                                ' empty cells as DBNull, and later ToString calls on them still
                                ' give an empty string.
                                If dtImport.Columns.Contains(col) AndAlso Not IsDBNull(row(col)) Then
                                    row(col) = row(col).ToString().Trim()
                                End If
                            Next
                        Next
                    End If

                    ' Filled by IsValidExcelColumns through its ByRef argument. A new list for
                    ' each file keeps one file's missing names out of the next file's report.
                    Dim listColumnsNotFound As New List(Of String)

                    ' If the dataset is Nothing or has no tables, IsValidExcelColumns returns
                    ' False with an empty list. The file then goes to Error with the heading and
                    ' no column names under it.
                    If IsValidExcelColumns(dsImport, listColumnsNotFound) = False Then

                        ' The report goes both to the per-file buffer, which is shown through
                        ' DoAddLog, and to SyncErrorLog, which gathers errors across the whole
                        ' run.
                        sbLog.AppendLine()
                        sbLog.AppendLine($"Invalid File Format: {sFile}{vbCrLf}Columns must exists for:")
                        SyncErrorLog.AppendLine()
                        SyncErrorLog.AppendLine($"Invalid File Format: {sFile}{vbCrLf}Columns must exists for:")

                        ' One missing name is written on each line under the heading. A sheet
                        ' without Supplier Name and TaxAmt lists exactly those two names, in the
                        ' order of the expected list.
                        For Each strColumn As String In listColumnsNotFound
                            sbLog.AppendLine($"{strColumn}")
                            SyncErrorLog.AppendLine($"{strColumn}")
                        Next

                        DoAddLog(sbLog.ToString)


                        ' The Error folder is created under the import folder the first time a
                        ' file needs it.
                        If Not IO.Directory.Exists(ErrorFileDirectory) Then
                            IO.Directory.CreateDirectory(ErrorFileDirectory)
                        End If

                        Try
                            ' Copy with overwrite replaces any file of the same name already in
                            ' Error. Delete runs only after the copy succeeds, so on any failure
                            ' the source stays in the import folder and is tried again on the next
                            ' run.
                            IO.File.Copy(sFile, IO.Path.Combine(ErrorFileDirectory, IO.Path.GetFileName(sFile)), True)
                            System.IO.File.Delete(sFile)

                        Catch ex As Exception
                            ' A failed move is written only to SyncErrorLog, not to the progress
                            ' log. The file stays in the import folder and is rejected again on
                            ' the next run for the same missing columns.
                            SyncErrorLog.AppendLine($"Failed to move file to {ErrorFileDirectory}. {ex.Message}")
                        End Try

                        ' The file counts toward a Failed final status even when the move above
                        ' succeeded.
                        isRunHasError = True
                        ' Skips the location and supplier lookups, because the missing columns may
                        ' include Location ID or Supplier ID, and the distinct views below need
                        ' both.
                        Continue For
                    End If


                    ' Tables(0) exists at this point, because the column check fails when there is
                    ' no first table.
                    Dim dv As New DataView(dsImport.Tables(0))

                    Dim rmColumn As String() = {"Location ID"}
                    ' ToTable with distinct set to True yields each location once, so a location
                    ' used on many rows is looked up only once.
                    Dim dtLoc As DataTable = dv.ToTable(True, rmColumn)

                    Dim sbLocErrorMsg As New StringBuilder

                    ' Every distinct location is checked instead of stopping at the first missing
                    ' one, so a single run reports all unknown locations of the file.
                    For Each row As DataRow In dtLoc.Rows

                        Dim locID As String = row("Location ID").ToString

                        ' Each distinct value is passed to IsLocationExists together with the
                        ' task's database connection. A location used on forty rows is asked about
                        ' once.
                        Dim isLocExist As Boolean = SmartIntegrationLib.IsLocationExists(locID, myDBConnection)

                        If Not isLocExist Then
                            ' The same message goes to the progress log and to SyncErrorLog, so it
                            ' is seen both during the run and in the run's error summary.
                            DoAddLog(String.Format("Location ID: {0} not found.", locID))

                            sbLocErrorMsg.AppendLine(String.Format("Location ID: {0} not found.", locID))
                            SyncErrorLog.AppendLine(String.Format("Location ID: {0} not found.", locID))
                            ' Setting Failed does not stop this loop. It only blocks the supplier
                            ' check below and keeps the file out of the import.
                            Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                        End If
                    Next

                    ' Suppliers are checked only when all locations passed. A file with both
                    ' problems therefore logs only the missing locations on this run.
                    If Me.SyncStatus <> SmartIntegrationTaskBase.SyncStatusEnum.Failed Then
                        'check SupplierID

                        Dim dv2 As New DataView(dsImport.Tables(0))

                        Dim rmColumn2 As String() = {"Supplier ID"}
                        ' As with locations, ToTable with distinct set to True looks up each
                        ' supplier ID once, however many rows carry it.
                        Dim dtSupp As DataTable = dv2.ToTable(True, rmColumn2)

                        Dim sbSuppErrorMsg As New StringBuilder

                        ' All distinct suppliers are checked, so every unknown supplier of the
                        ' file is reported in the same run.
                        For Each row As DataRow In dtSupp.Rows

                            Dim suppID As String = row("Supplier ID").ToString

                            Dim isSuppExist As Boolean = SmartIntegrationLib.IsSupplierExists(suppID, myDBConnection)

                            If Not isSuppExist Then
                                DoAddLog(String.Format("Supplier ID: {0} not found.", suppID))

                                sbSuppErrorMsg.AppendLine(String.Format("Supplier ID: {0} not found.", suppID))
                                SyncErrorLog.AppendLine(String.Format("Supplier ID: {0} not found.", suppID))
                                ' This is the same per-file failure mark as for locations. The
                                ' supplier loop still runs to its end after setting it.
                                Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                            End If
                        Next
                    End If

                    ' A file rejected by the location or supplier check is neither imported nor
                    ' moved. It stays in the import folder and is read again on the next run.
                    If Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed Then
                        ' Marks the run as Failed even though the file was not moved. The file is
                        ' checked again from the start on the next run.
                        isRunHasError = True
                        'continue to check second file
                        Continue For
                    End If

                    ' Each distinct document number becomes one credit note. Field(Of String)
                    ' gives Nothing for an empty cell.
                    Dim listOfDocNo As List(Of String) = dsImport.Tables(0).Rows.Cast(Of Object)().Select(Function(row) CType(row, DataRow)) _
                                        .Select(Function(row) row.Field(Of String)("Document Number")) _
                                        .Distinct() _
                                        .ToList()
                    ' iLoop is the 1-based position of the current document in listOfDocNo.
                    ' Distinct keeps the order in which each number first appears in the sheet, so
                    ' documents are saved in that order.
                    Dim iLoop As Integer = 0
                    ' The number of distinct document numbers, shown as the total in the label.
                    ' Rows for A1, A1 and B7 give 2.
                    Dim iCount As Integer = listOfDocNo.Count

                    ' Each distinct number is handled once. The rows behind each number are found
                    ' again by filtering the first table, so their position in the sheet does not
                    ' matter.
                    For Each varDocNo As String In listOfDocNo 'listOfExcelCoulms includes documentNo

                        iLoop += 1
                        ' For the first of two documents numbered A1, the label reads Processing
                        ' document: A1 [1/2 documents].
                        lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", varDocNo, iLoop.ToString("n0"), iCount.ToString("n0"))
                        DoAddLog(lblProgress.Text)

                        Application.DoEvents()

                        '======================================
                        'check document is exists

                        Dim isJournalMExists As Boolean = SmartIntegrationLib.IsExists_AcSupCreditNoteMID(varDocNo, myDBConnection)
                        '======================================

                        If isJournalMExists = False Then
                            ' Only numbers that IsExists_AcSupCreditNoteMID did not find reach
                            ' this branch. The document is then inserted unless the
                            ' duplicate-header check below skips it.
                            DoAddLog(String.Format("Creating New Document: {0}", varDocNo))
                            Application.DoEvents()

                            ' The header view starts on the whole first table. The row filter set
                            ' below narrows it to this document's rows.
                            Dim mDv As New DataView(dsImport.Tables(0))
                            ' The document number enters the row filter through SymeTra
                            ' parameters rather than being pasted into the filter text by hand.
                            Dim mDv_query As New SymeTra("[Document Number] = @DocumentNumber#s")
                            mDv_query.SetParameter("DocumentNumber", varDocNo, True)
                            ' The script built from the parameter becomes the RowFilter, so mDv
                            ' now shows only rows whose Document Number equals varDocNo.
                            mDv.RowFilter = mDv_query.GenerateScript(False)
                            ' Supplier Name, Document Reference and Document Remark are checked by
                            ' IsValidExcelColumns, so a file lacking one is sent to Error before
                            ' this point.
                            Dim columns_m As String() = {"Document Number", "Document Date", "Supplier ID",
                                               "Supplier Name", "Document Reference", "Document Remark",
                                               "Location ID", "Currency Rate"}

                            'Filtered editor In memory

                            Dim mDt As DataTable = mDv.ToTable(False, columns_m)

                            ' Rows of one document are grouped by number and date, and the first
                            ' row of each group supplies supplier, location, remark and currency
                            ' rate. Three rows of one number all dated day A give one header. If
                            ' one of them is dated day B, there are two groups and the document is
                            ' skipped below. Differences between rows in the other header columns
                            ' are not detected.
                            mDt = mDt.AsEnumerable() _
                                .GroupBy(Function(row) New With {Key .AcSupCreditNoteMID = row("Document Number"), Key .DocumentDate = row("Document Date")}) _
                                .Select(Function(grp) grp.First()) _
                                .CopyToDataTable()

                            ' The skip sets isHasImportError, which marks the whole run as Failed
                            ' at the end, and keeps this file in the import folder after its copy
                            ' to Processed.
                            If mDt.Rows.Count > 1 Then
                                ' Separator lines frame the skip message so that it stands out in
                                ' a long log.
                                DoAddLog("----------------------------------------------------------------------------------------------------")
                                DoAddLog(String.Format("Record skipped due to Duplicate AcSupCreditNoteMID within the Excel: {0}", varDocNo))
                                DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)

                                Application.DoEvents()

                                ' Makes the run's final status Failed, even though the other
                                ' documents of the file are still imported.
                                isHasImportError = True
                                ' Keeps this file in the import folder after it has been copied to
                                ' Processed, so it is read again on the next run.
                                isHasImportErrorInFile = True
                                ' Moves on to the next document. This document is neither saved
                                ' nor posted, while the other documents of the file go on as
                                ' usual.
                                Continue For
                            End If

                            ' mDt holds exactly one row at this point, so this loop runs once per
                            ' document.
                            For Each r As DataRow In mDt.Rows

                                'AcSupCreditNoteMID,AcCompanyID,AcSupplierID,SupplierCreditNoteNumber,DocumentDate,AcCurrencyID,AcCreditorTermGroupMID,
                                'EditDate,EditBy,CreateDate,CreateBy,Stamp

                                Dim DocumentDate As String = r("Document Date").ToString
                                ' The values read here feed only the log. DoCalculate reads the
                                ' same header row again to build the note itself.
                                Dim AcSupplierID As String = r("Supplier ID").ToString
                                ' Logged as the term. DoCalculate sets the same CASH term on the
                                ' header on its own, so changing this line alone changes only the
                                ' log.
                                Dim AcTermID As String = "CASH"

                                ' Holds the sheet's Document Reference for logging. On the saved
                                ' header, this text goes to RefDocumentNo.
                                Dim SupplierCreditNoteNumber As String = r("Document Reference").ToString 'can be null "newly active on 2025-03-23 by source input from excel importer - import from Supplier Invoice"
                                Dim DocumentRemark As String = r("Document Remark").ToString

                                DoAddLog(String.Format("Document Date: {0}", DocumentDate))
                                DoAddLog(String.Format("Supplier ID : {0}", AcSupplierID))
                                DoAddLog(String.Format("AcTerm ID : {0}", AcTermID))

                                DoAddLog(String.Format("Document Reference : {0}", SupplierCreditNoteNumber))
                                DoAddLog(String.Format("Document Remark : {0}", DocumentRemark))
                                Application.DoEvents()

                                ' A second view on the same first table, used for the line columns
                                ' instead of the header columns.
                                Dim dDv As New DataView(dsImport.Tables(0))
                                ' The same filter as the header view is reused, so the lines are
                                ' exactly the rows that share this document number.
                                dDv.RowFilter = mDv_query.GenerateScript(False)

                                ' TaxAmt and Document Number Orig are in the expected-column list
                                ' too, so a file lacking one is sent to Error before this point.
                                Dim columns As String() = {"Stock ID", "Item Remark 1", "Quantity", "UOM ID",
                                               "Unit Price", "Discount", "TaxAmt", "Amount", "Classification", "Document Number Orig"}

                                'Filtered editor In memory

                                Dim dt As DataTable = dDv.ToTable(False, columns)

                                ' Counts lines for the log's Item No. DoCalculate numbers ItemNo
                                ' the same way over the same table, so Item No 2 in the log is
                                ' ItemNo 2 on the saved line.
                                Dim iCountDT As Integer = 0

                                ' This pass only parses and logs, and DoCalculate reads the same
                                ' rows again. A cell Convert.ToDecimal cannot parse throws here,
                                ' before anything of this document is saved, and ends the run
                                ' through the outer Catch.
                                For Each r1 As DataRow In dt.Rows

                                    iCountDT += 1

                                    Dim StockID As String = r1("Stock ID").ToString
                                    Dim UOMID As String = r1("UOM ID").ToString
                                    Dim ItemRemark1 As String = r1("Item Remark 1").ToString

                                    ' Blank cells leave these at 0. A line with no Unit Price
                                    ' therefore has a gross of 0 instead of failing.
                                    Dim QTY As Decimal = 0.0
                                    Dim UnitPrice As Decimal = 0.0
                                    Dim Discount As Decimal = 0.0
                                    Dim Amount As Decimal = 0.0
                                    Dim TaxCode As String = String.Empty
                                    Dim TaxAmt As Decimal = 0.0

                                    Dim Classification As String = r1("Classification").ToString

                                    ' The blank test uses the cell's text, and DBNull gives an
                                    ' empty string, so an empty cell keeps 0. Numeric columns are
                                    ' not trimmed, so a cell holding only spaces is not empty by
                                    ' this test and reaches Convert.ToDecimal.
                                    If Not String.IsNullOrEmpty(r1("TaxAmt").ToString) Then
                                        ' Text in the cell is parsed with the current culture. A
                                        ' cell read as Double goes through
                                        ' Convert.ToDecimal(Double), which keeps at most 15
                                        ' significant digits.
                                        TaxAmt = Convert.ToDecimal(r1("TaxAmt"))
                                    End If


                                    If Not String.IsNullOrEmpty(r1("Quantity").ToString) Then
                                        ' The same rules as TaxAmt apply: a blank cell keeps 0,
                                        ' and anything else must convert, or the run ends before
                                        ' this document is saved.
                                        QTY = Convert.ToDecimal(r1("Quantity"))
                                    End If


                                    If Not String.IsNullOrEmpty(r1("Unit Price").ToString) Then
                                        UnitPrice = Convert.ToDecimal(r1("Unit Price"))
                                    End If

                                    If Not String.IsNullOrEmpty(r1("Discount").ToString) Then
                                        Discount = Convert.ToDecimal(r1("Discount"))
                                    End If

                                    If Not String.IsNullOrEmpty(r1("Amount").ToString) Then
                                        ' The sheet's Amount is only logged. DoCalculate derives
                                        ' line totals from Unit Price, Quantity and Discount and
                                        ' does not read this column.
                                        Amount = Convert.ToDecimal(r1("Amount"))
                                    End If

                                    ' Item lines are indented by three spaces in the log, under
                                    ' the header fields of their document.
                                    DoAddLog(String.Format("   Item No: {0}", iCountDT.ToString))
                                    DoAddLog(String.Format("   Stock ID: {0}", StockID))
                                    DoAddLog(String.Format("   UOM ID: {0}", UOMID))
                                    DoAddLog(String.Format("   Item Remark 1 : {0}", ItemRemark1))
                                    ' N0 rounds only the logged text, so a quantity of 1.75 shows
                                    ' as 2 while the value used later keeps its decimals.
                                    DoAddLog(String.Format("   Quantity : {0}", QTY.ToString("N0")))
                                    ' N2 shows two decimals with group separators, so 1234.5 is
                                    ' logged as 1,234.50 in an English culture. As with N0, only
                                    ' the text is rounded.
                                    DoAddLog(String.Format("   Unit Price : {0}", UnitPrice.ToString("N2")))
                                    DoAddLog(String.Format("   Discount : {0}", Discount.ToString("N2")))
                                    DoAddLog(String.Format("   TaxAmt : {0}", TaxAmt.ToString("N2")))
                                    DoAddLog(String.Format("   Amount : {0}", Amount.ToString("N2")))
                                    DoAddLog(String.Format("   Classification : {0}", Classification))

                                    Application.DoEvents()

                                Next


                                ' These two objects are only starting values. DoCalculate replaces
                                ' both through its ByRef arguments when it succeeds.
                                Dim myAcSupCreditNoteM As SmartAcc.DynaMod.Models.AcSupCreditNoteM = New SmartAcc.DynaMod.Models.AcSupCreditNoteM
                                Dim myAcSupCreditNoteD As List(Of SmartAcc.DynaMod.Models.AcSupCreditNoteD) = New List(Of SmartAcc.DynaMod.Models.AcSupCreditNoteD)

                                Dim isSuccessDoCalculate As Boolean = False
                                ' This local hides the ErrorMsg field for the rest of the block.
                                ' It receives DoCalculate's exception text, while the zero-rate
                                ' message stays in Me.ErrorMsg.
                                Dim ErrorMsg As String = String.Empty
                                ' DoCalculate builds new header and line objects and hands them
                                ' back through the ByRef arguments, replacing the two created just
                                ' above.
                                isSuccessDoCalculate = DoCalculate(mDt, dt, myAcSupCreditNoteM, myAcSupCreditNoteD, cSS, cEInvoiceApiClientManager, ErrorMsg)

                                ' DoCalculate reports a zero currency rate only through the
                                ' instance fields isHasError and ErrorMsg. It does not use its
                                ' return value or its ErrorMsg argument for this, so this check
                                ' must run before the isSuccessDoCalculate test below. In the
                                ' other order, a zero rate would reach the Throw with an empty
                                ' message and end the whole run, instead of sending just this file
                                ' to Error.
                                If Me.isHasError Then
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    DoAddLog(Me.ErrorMsg)
                                    DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)

                                    ' Both fields live on the instance, so they are cleared here;
                                    ' otherwise every later document would be flagged too.
                                    Me.isHasError = False
                                    Me.ErrorMsg = ""

                                    isMoveToError = True
                                    ' Exit For leaves only the single-pass header loop. The next
                                    ' document in the same file is still calculated, saved and
                                    ' posted. isMoveToError then sends the whole file to the Error
                                    ' folder after all its documents have been tried.
                                    Exit For
                                End If


                                ' A False return here means DoCalculate caught an exception, such
                                ' as a date not in yyyy-MM-dd form or a rate that cannot be read.
                                ' The Throw ends the whole run through the outer Catch. Documents
                                ' of this file that were already saved and posted stay in the
                                ' database.
                                If isSuccessDoCalculate = False Then
                                    Throw New Exception(ErrorMsg)
                                End If

                                lblProgress.Text = String.Format("Saving document: {0}...", varDocNo)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()


                                Dim ErrorMsg2 As String = String.Empty
                                ' Saving uses its own connection and one transaction, so either
                                ' the header and all of its lines are stored, or none of them are.
                                Dim isSuccessSaved As Boolean = DoSaveToDatabase(myAcSupCreditNoteM, myAcSupCreditNoteD, ErrorMsg2, mDt)

                                ' On a False return, nothing of this document is in the database.
                                ' The Throw ends the run, and the save error reaches SyncErrorLog
                                ' through the outer Catch.
                                If isSuccessSaved = False Then
                                    Throw New Exception(ErrorMsg2)
                                End If

                                lblProgress.Text = String.Format("Posting document: {0}...", varDocNo)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()


                                Dim ErrorMsg3 As String = String.Empty
                                ' Posting receives only the document ID, so it must follow a
                                ' successful save. If posting fails, the saved note stays in the
                                ' database unposted and the run ends.
                                Dim isSuccessPosted As Boolean = DoPostingTransaction(myAcSupCreditNoteM, ErrorMsg3)

                                If isSuccessPosted = False Then
                                    Throw New Exception(ErrorMsg3)
                                End If

                            Next
                        Else
                            ' Existing documents are skipped without setting isHasImportError.
                            ' Re-running a file whose notes are already saved still moves it to
                            ' Processed.
                            DoAddLog(String.Format("Record skipped due to Document already exists: {0}", varDocNo))
                            Application.DoEvents()
                        End If
                    Next


                    ' isMoveToError is set only by the zero currency rate path inside the document
                    ' loop.
                    If isMoveToError = True Then
                        ' A file sent to Error for a zero rate still makes the run's final status
                        ' Failed.
                        isRunHasError = True
                        If Not IO.Directory.Exists(ErrorFileDirectory) Then
                            IO.Directory.CreateDirectory(ErrorFileDirectory)
                        End If

                        Try
                            IO.File.Copy(sFile, IO.Path.Combine(ErrorFileDirectory, IO.Path.GetFileName(sFile)), True)
                            System.IO.File.Delete(sFile)

                        Catch ex As Exception
                            ' On failure the file stays in the import folder and is read again on
                            ' the next run. The failure is written to SyncErrorLog but not to the
                            ' progress log.
                            SyncErrorLog.AppendLine($"Failed to move file to {ErrorFileDirectory}. {ex.Message}")
                        End Try

                        ' The flag is an instance field, so it is cleared before the next file.
                        isMoveToError = False
                    Else
                        ' The Processed folder is created under the import folder on first use.
                        If Not IO.Directory.Exists(SuccessFileDirectory) Then
                            IO.Directory.CreateDirectory(SuccessFileDirectory)
                        End If

                        Try
                            ' Copy with overwrite replaces a file of the same name already in
                            ' Processed.
                            IO.File.Copy(sFile, IO.Path.Combine(SuccessFileDirectory, IO.Path.GetFileName(sFile)), True)

                            ' After a duplicate skip in this file, it is copied to Processed and
                            ' also left in the import folder.
                            If isHasImportErrorInFile = False Then
                                IO.File.Delete(sFile)
                            End If

                        Catch ex As Exception
                            ' Unlike a failed move to Error, this failure is also shown in the
                            ' progress log.
                            DoAddLog(ex.Message)
                            SyncErrorLog.AppendLine($"Failed to move file to {SuccessFileDirectory}. {ex.Message}")
                            ' The final status block sets SyncStatus again, and isRunHasError
                            ' makes it Failed there as well.
                            Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                            isRunHasError = True
                            Application.DoEvents()
                        End Try
                    End If

                Next

                ' The final status depends on isHasImportError, which the duplicate-header skip
                ' sets, and on isRunHasError, which files rejected by the column, location or
                ' supplier check, or sent to Error for a zero rate, set.
                If isHasImportError = False AndAlso isRunHasError = False Then
                    ' Success needs both flags clear: no duplicate header was skipped, and no file
                    ' was rejected, sent to Error, or left behind after a failed copy.
                    lblProgress.Text = "Process completed."
                    Application.DoEvents()

                    Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
                Else
                    lblProgress.Text = "Process completed with errors."
                    ' This status describes the run as a whole. Files handled before the failing
                    ' one keep their imported documents and have already been moved.
                    Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed

                    Application.DoEvents()
                End If

            Catch ex As Exception
                ' Reached from any Throw or unexpected exception. The message is added to
                ' SyncErrorLog, and files not yet handled wait in the import folder for the next
                ' run.
                lblProgress.Text = "Process completed with errors."
                Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                SyncErrorLog.AppendLine(ex.Message)
                Application.DoEvents()
            End Try

        End With


    End Sub

    ''' <summary>
    ''' Builds one AcSupCreditNoteM and its AcSupCreditNoteD list from one document's header row and
    ''' line rows. Any exception returns False with paramError set. A zero currency rate instead
    ''' sets isHasError and ErrorMsg and returns False with paramError unchanged. The caller passes
    ''' one header row; each pass overwrites the ByRef outputs, so with more rows only the last
    ''' document would come back.
    ''' </summary>
    Private Function DoCalculate(paramSupCreditNoteM As DataTable,
                              paramSupCreditNoteD As DataTable,
                              ByRef paramAcSupCreditNoteM As SmartAcc.DynaMod.Models.AcSupCreditNoteM,
                              ByRef paramAcSupCreditNoteD As List(Of SmartAcc.DynaMod.Models.AcSupCreditNoteD),
                              ByVal paramCompanySetting As SmartCompanySystemSetting,
                              ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                              ByRef paramError As String) As Boolean
        ' Starts as False, so leaving through the zero-rate Exit Function returns False without
        ' any further assignment.
        Dim isSuccess As Boolean = False

        Dim myCompanySetting As SmartCompanySystemSetting = paramCompanySetting

        Try

            ' Written as CreateBy and EditBy on the header and on every line.
            Dim stampby As String = "SMART"
            ' One timestamp and one user name are shared by the header and every line of the
            ' document.
            Dim stampDate As Date = Now

            ' DoSyncData passes exactly one grouped header row, so this body runs once per call.
            For Each row As DataRow In paramSupCreditNoteM.Rows


                ' This local copy of the company ID hides the instance member for the rest of the
                ' loop, including the place where each line's AcCompanyID is set.
                Dim AcCompanyID As String = Me.AcCompanyID
                ' The Document Number is the note's key. It becomes AcSupCreditNoteMID,
                ' SupplierCreditNoteNumber and EInvoiceDocumentNumber on the header, and
                ' AcSupCreditNoteMID on each line.
                Dim AcSupCreditNoteMID As String = row("Document Number").ToString
                ' The date text must be a four-digit year, month and day joined by hyphens. Any
                ' other text throws FormatException, and the Catch below turns it into a False
                ' return with paramError set. That includes a date-typed cell whose ToString uses
                ' the machine's date format.
                Dim DocumentDate As Date = Date.ParseExact(row("Document Date").ToString, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)

                ' The sheet's location goes on the header only. Lines take the location from the
                ' company setting.
                Dim AcLocationID As String = row("Location ID").ToString
                Dim AcSupplierID As String = row("Supplier ID").ToString
                ' Fixed term, so every note imported here is saved with CASH.
                Dim AcTermID As String = "CASH"
                Dim DocumentReference As String = row("Document Reference").ToString 'can be null "newly active on 2025-03-23 by source input from excel importer - import from Supplier Invoice"
                Dim DocumentRemark As String = row("Document Remark").ToString

                ' The rate text is converted with the current culture. A blank or non-numeric cell
                ' throws InvalidCastException, which ends up in paramError.
                Dim vCurrencyRate As Decimal = CType(row("Currency Rate").ToString, Decimal)

                ' Exit Function returns the initial False without touching paramError. The caller
                ' can tell this case apart only through isHasError.
                If vCurrencyRate = 0 Then
                    ' These instance fields are the only report of this case. DoSyncData clears
                    ' them after reading them.
                    isHasError = True
                    ErrorMsg = "Currency Rate cannot be 0. Import failed."
                    ' Leaves before any supplier lookup or object is built. The caller's two
                    ' output objects stay the empty ones it passed in.
                    Exit Function
                End If

                ' The credit-note number saved on the header is the document number itself. The
                ' sheet's Document Reference is stored in RefDocumentNo instead.
                Dim SupplierCreditNoteNumber As String = AcSupCreditNoteMID

                ' Built fresh on each pass and copied to the ByRef outputs only at the end of the
                ' pass, after the totals are summed.
                Dim myAcSupCreditNoteM As SmartAcc.DynaMod.Models.AcSupCreditNoteM = New SmartAcc.DynaMod.Models.AcSupCreditNoteM
                Dim myAcSupCreditNoteD As List(Of SmartAcc.DynaMod.Models.AcSupCreditNoteD) = New List(Of SmartAcc.DynaMod.Models.AcSupCreditNoteD)

                Dim cEInvoiceApiClientManager As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                ' The currency comes from the supplier master and only the rate comes from the
                ' sheet. AcSupplier uses the shared class connection.
                Dim cSupp As AcSupplier = New AcSupplier(AcSupplierID, myConnection)

                ' The header key is the document number as trimmed in DoSyncData, so A1 with a
                ' trailing space is saved as A1.
                myAcSupCreditNoteM.AcSupCreditNoteMID = AcSupCreditNoteMID
                myAcSupCreditNoteM.AcSupplierID = AcSupplierID
                myAcSupCreditNoteM.AcLocationID = AcLocationID
                myAcSupCreditNoteM.DocumentDate = DocumentDate
                myAcSupCreditNoteM.AcTermID = AcTermID

                myAcSupCreditNoteM.SupplierCreditNoteNumber = SupplierCreditNoteNumber
                ' Totals start at zero and are replaced by the line sums once all lines are built.
                myAcSupCreditNoteM.DocumentItemGrossTotal = 0
                myAcSupCreditNoteM.DocumentItemDiscountTotal = 0
                myAcSupCreditNoteM.DocumentItemTaxTotal = 0
                myAcSupCreditNoteM.DocumentItemTotalPrice = 0
                myAcSupCreditNoteM.DocumentDiscountType = String.Empty
                myAcSupCreditNoteM.DocumentDiscountAmount = 0
                myAcSupCreditNoteM.DocumentNetAmount = 0
                myAcSupCreditNoteM.DocumentCentBalance = 0
                myAcSupCreditNoteM.DocumentFinalAmount = 0
                ' The note's currency is the supplier's, even though its rate comes from the
                ' sheet.
                myAcSupCreditNoteM.AcCurrencyID = cSupp.AcCurrencyID
                ' A rate of 4.2 here means that every local amount below is the document amount
                ' times 4.2.
                myAcSupCreditNoteM.CurrencyRate = vCurrencyRate
                myAcSupCreditNoteM.DocumentLocalItemTaxTotal = 0
                myAcSupCreditNoteM.DocumentLocalItemTotalPrice = 0
                myAcSupCreditNoteM.DocumentLocalDiscountAmount = 0
                myAcSupCreditNoteM.DocumentLocalNetAmount = 0
                myAcSupCreditNoteM.DocumentLocalCentBalance = 0
                myAcSupCreditNoteM.DocumentLocalFinalAmount = 0
                myAcSupCreditNoteM.DocumentItemAppliedAmount = 0
                myAcSupCreditNoteM.DocumentUnappliedAmount = 0
                myAcSupCreditNoteM.RefDocumentNo = DocumentReference
                myAcSupCreditNoteM.DocumentRemark = DocumentRemark
                myAcSupCreditNoteM.ExtraRemark1 = String.Empty
                myAcSupCreditNoteM.ExtraRemark2 = String.Empty
                myAcSupCreditNoteM.ExtraRemark3 = String.Empty
                myAcSupCreditNoteM.ExtraRemark4 = String.Empty
                myAcSupCreditNoteM.DocumentNote = String.Empty
                ' The note is saved as not cancelled.
                myAcSupCreditNoteM.IsCancel = "N"
                myAcSupCreditNoteM.CreateBy = stampby
                myAcSupCreditNoteM.CreateDate = stampDate
                myAcSupCreditNoteM.EditBy = stampby
                myAcSupCreditNoteM.EditDate = stampDate
                myAcSupCreditNoteM.Stamp = 0
                myAcSupCreditNoteM.ImportDeclarationNumber = String.Empty
                myAcSupCreditNoteM.AcCompanyID = AcCompanyID
                ' GST is switched off on the header. The lines still carry the sheet's TaxAmt as
                ' their tax amount.
                myAcSupCreditNoteM.IsEnableGST = "N"
                myAcSupCreditNoteM.DocumentItemGrossTotalWithGST = 0
                myAcSupCreditNoteM.DocumentItemGrossTotalWithoutGST = 0
                myAcSupCreditNoteM.DocumentItemDiscountAmountWithGST = 0
                myAcSupCreditNoteM.DocumentItemDiscountAmountWithoutGST = 0
                myAcSupCreditNoteM.DocumentItemTotalPriceWithGST = 0
                myAcSupCreditNoteM.DocumentItemTotalPriceWithoutGST = 0
                myAcSupCreditNoteM.DocumentItemGSTAmount = 0
                myAcSupCreditNoteM.DocumentItemLocalGSTAmount = 0
                myAcSupCreditNoteM.DocumentLocalItemGrossTotal = 0
                myAcSupCreditNoteM.DocumentLocalItemGrossTotalWithGST = 0
                myAcSupCreditNoteM.DocumentLocalItemGrossTotalWithoutGST = 0
                myAcSupCreditNoteM.DocumentLocalItemDiscountTotalWithGST = 0
                myAcSupCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST = 0
                ' Ledger accounts for the header come from the company settings, not from the
                ' sheet or from the supplier.
                myAcSupCreditNoteM.AccountNoTrade = myCompanySetting.AccountNoTradeCreditorControl
                myAcSupCreditNoteM.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                myAcSupCreditNoteM.AcAccountJobID = myCompanySetting.AcAccountJobID
                myAcSupCreditNoteM.AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
                myAcSupCreditNoteM.AccountNoTax = myCompanySetting.AccountNoSalesTax
                myAcSupCreditNoteM.DocumentItemGSTAdjustmentAmount = 0
                myAcSupCreditNoteM.DocumentItemLocalGSTAdjustmentAmount = 0
                myAcSupCreditNoteM.DocumentItemGSTSystemAmount = 0
                myAcSupCreditNoteM.DocumentItemLocalGSTSystemAmount = 0
                ' The tax ID for the document-level discount comes from the company's purchase
                ' standard rate setting. The document discount itself stays 0.
                myAcSupCreditNoteM.AcTaxIDDocumentDiscount = myCompanySetting.AcTaxIDPurchaseStandardRate
                myAcSupCreditNoteM.DocumentDiscountIsGSTInclusive = "Y"
                myAcSupCreditNoteM.DocumentDiscountGSTPercent = 0
                myAcSupCreditNoteM.DocumentDiscountGSTAmount = 0
                myAcSupCreditNoteM.DocumentLocalDiscountGSTAmount = 0
                myAcSupCreditNoteM.DocumentDiscountAmountWithGST = 0
                myAcSupCreditNoteM.DocumentDiscountAmountWithoutGST = 0
                myAcSupCreditNoteM.DocumentLocalDiscountAmountWithGST = 0
                myAcSupCreditNoteM.DocumentLocalDiscountAmountWithoutGST = 0
                myAcSupCreditNoteM.DocumentTotalGSTAmount = 0
                myAcSupCreditNoteM.DocumentTotalLocalGSTAmount = 0
                myAcSupCreditNoteM.AccountNoGSTForDiscount = myCompanySetting.AccountNoGSTInputControl
                myAcSupCreditNoteM.IsDeferredGST = "N"
                ' The GST document date is the same as the document date.
                myAcSupCreditNoteM.GSTDocumentDate = DocumentDate
                myAcSupCreditNoteM.DocumentItemCurrencyAppliedAmount = 0
                myAcSupCreditNoteM.DocumentUnappliedCurrencyAmount = 0
                myAcSupCreditNoteM.DocumentItemExchangeGainAmount = 0
                myAcSupCreditNoteM.DocumentItemExchangeLossAmount = 0
                myAcSupCreditNoteM.DocumentItemExchangeGainLossAmount = 0

                ' The purchase group is the fixed value SYSTEM for every imported note.
                myAcSupCreditNoteM.AcPurchaseGroupMID = "SYSTEM"
                myAcSupCreditNoteM.AccountNoTradeBadDebt = myCompanySetting.AccountNoTradeCreditorBadDebtControl
                myAcSupCreditNoteM.SSTExemptionCertNumber = String.Empty

                myAcSupCreditNoteM.IsEnableSVT = "N"
                myAcSupCreditNoteM.IsEnableSLT = "N"

                ' Whether the e-invoice flag is set is decided by each document's own date, so
                ' notes in one file can differ.
                If myCompanySetting.IsEInvoiceMYSEffective(DocumentDate) Then
                    ' The flag is Y only when IsEInvoiceMYSEffective returns True for this
                    ' document's date.
                    myAcSupCreditNoteM.IsEnableEInvoiceMYS = "Y"
                Else
                    myAcSupCreditNoteM.IsEnableEInvoiceMYS = "N"
                End If

                ' Every note starts in the Ready to Submit flow with empty status fields.
                myAcSupCreditNoteM.AcEInvoiceDocumentFlowID = "Ready to Submit"
                myAcSupCreditNoteM.AcEInvoiceDocumentStatusID = String.Empty
                myAcSupCreditNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty

                ' Scheduling dates start as Nothing, and DoSaveToDatabase writes them as NULL.
                myAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myAcSupCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing

                myAcSupCreditNoteM.EInvoiceEligibleSubmitDateFrom = Nothing
                myAcSupCreditNoteM.EInvoiceEligibleSubmitDateTo = Nothing
                myAcSupCreditNoteM.EInvoiceEligibleScheduledSubmitDate = Nothing

                myAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateTo = Nothing

                myAcSupCreditNoteM.EInvoiceEligibleCancelDateFrom = Nothing
                myAcSupCreditNoteM.EInvoiceEligibleCancelDateTo = Nothing

                ' Each note is a standalone e-invoice, not part of a consolidated one, so it has
                ' no consolidated number.
                myAcSupCreditNoteM.IsConsolidatedEInvoice = "N"
                myAcSupCreditNoteM.EInvoiceDocumentNumber_Consolidated = Nothing

                ' Any value other than "N", including an empty one, takes the second branch and
                ' fills the supplier side from the supplier master. With "N", the supplier-side
                ' e-invoice fields carry the company's own registration.
                If cSupp.EInvoiceIsSelfBilledSupplier = "N" Then
                    myAcSupCreditNoteM.EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName

                    myAcSupCreditNoteM.EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN
                    myAcSupCreditNoteM.EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber

                    myAcSupCreditNoteM.EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType
                    myAcSupCreditNoteM.EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                    myAcSupCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                    myAcSupCreditNoteM.EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                    myAcSupCreditNoteM.EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY

                    myAcSupCreditNoteM.EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail

                    myAcSupCreditNoteM.AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID
                    myAcSupCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription

                    ' Only this branch replaces a blank SST or tourism-tax number with "NA". The
                    ' supplier branch copies the supplier's values as they are.
                    If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                        myAcSupCreditNoteM.EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
                    Else
                        myAcSupCreditNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
                    End If

                    If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                        myAcSupCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
                    Else
                        myAcSupCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                    End If

                    myAcSupCreditNoteM.EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0
                    myAcSupCreditNoteM.EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1
                    myAcSupCreditNoteM.EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2
                    myAcSupCreditNoteM.EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone
                    myAcSupCreditNoteM.EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName
                    myAcSupCreditNoteM.AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID
                    myAcSupCreditNoteM.AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID
                    myAcSupCreditNoteM.EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber

                Else
                    ' With any other flag value, the supplier side is copied from the supplier
                    ' master, including the SST and tourism-tax numbers, and a blank value stays
                    ' blank.
                    myAcSupCreditNoteM.EInvoiceRegName_Supplier = cSupp.EInvoiceRegName

                    myAcSupCreditNoteM.EInvoiceRegTIN_Supplier = cSupp.EInvoiceRegTIN
                    myAcSupCreditNoteM.EInvoiceRegNumber_Supplier = cSupp.EInvoiceRegNumber

                    myAcSupCreditNoteM.EInvoiceSupplierRegType = cSupp.EInvoiceRegType
                    myAcSupCreditNoteM.EInvoiceSupplierRegNumber_NRIC = cSupp.EInvoiceRegNumber_NRIC
                    myAcSupCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT = cSupp.EInvoiceRegNumber_PASSPORT
                    myAcSupCreditNoteM.EInvoiceSupplierRegNumber_BRN = cSupp.EInvoiceRegNumber_BRN
                    myAcSupCreditNoteM.EInvoiceSupplierRegNumber_ARMY = cSupp.EInvoiceRegNumber_ARMY

                    myAcSupCreditNoteM.EInvoiceRegEmail_Supplier = cSupp.EInvoiceRegEmail

                    myAcSupCreditNoteM.AcEInvoiceSupplierMSICID_Supplier = cSupp.AcEInvoiceSupplierMSICID
                    myAcSupCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier = cSupp.EInvoiceRegBusinessActivityDescription

                    myAcSupCreditNoteM.EInvoiceRegSSTNumber_Supplier = cSupp.EInvoiceRegSSTNumber
                    myAcSupCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = cSupp.EInvoiceRegTourismTaxRegNumber

                    myAcSupCreditNoteM.EInvoiceAddressLine0_Supplier = cSupp.EInvoiceAddressLine0
                    myAcSupCreditNoteM.EInvoiceAddressLine1_Supplier = cSupp.EInvoiceAddressLine1
                    myAcSupCreditNoteM.EInvoiceAddressLine2_Supplier = cSupp.EInvoiceAddressLine2
                    myAcSupCreditNoteM.EInvoiceAddressPostalZone_Supplier = cSupp.EInvoiceAddressPostalZone
                    myAcSupCreditNoteM.EInvoiceAddressCityName_Supplier = cSupp.EInvoiceAddressCityName
                    myAcSupCreditNoteM.AcEInvoiceAddressStateID_Supplier = cSupp.AcEInvoiceAddressStateID
                    myAcSupCreditNoteM.AcEInvoiceAddressCountryID_Supplier = cSupp.AcEInvoiceAddressCountryID

                    myAcSupCreditNoteM.EInvoiceRegContactNumber_Supplier = cSupp.EInvoiceRegContactNumber
                End If


                ' Buyer fields always come from the company settings, whichever branch filled the
                ' supplier side.
                myAcSupCreditNoteM.EInvoiceRegName_Buyer = myCompanySetting.EInvoiceRegName

                ' Follows the same flag as the supplier-side branch, so the supplier's Malaysian
                ' flag comes from the same source as its name and registration.
                myAcSupCreditNoteM.EInvoiceSupplierIsMalaysian = If(cSupp.EInvoiceIsSelfBilledSupplier = "N", myCompanySetting.EInvoiceIsMalaysian, cSupp.EInvoiceIsMalaysian)

                myAcSupCreditNoteM.EInvoiceRegTIN_Buyer = myCompanySetting.EInvoiceRegTIN
                myAcSupCreditNoteM.EInvoiceRegNumber_Buyer = myCompanySetting.EInvoiceRegNumber

                ' The buyer side always describes the company itself, whichever source filled the
                ' supplier side.
                myAcSupCreditNoteM.EInvoiceBuyerIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                myAcSupCreditNoteM.EInvoiceBuyerRegType = myCompanySetting.EInvoiceRegType
                myAcSupCreditNoteM.EInvoiceBuyerRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                myAcSupCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                myAcSupCreditNoteM.EInvoiceBuyerRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                myAcSupCreditNoteM.EInvoiceBuyerRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY

                ' On the buyer side, a blank company SST number becomes NA whatever the supplier
                ' flag.
                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                    myAcSupCreditNoteM.EInvoiceRegSSTNumber_Buyer = myCompanySetting.EInvoiceRegSSTNumber
                Else
                    myAcSupCreditNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If

                myAcSupCreditNoteM.EInvoiceRegEmail_Buyer = myCompanySetting.EInvoiceRegEmail

                myAcSupCreditNoteM.EInvoiceAddressLine0_Buyer = myCompanySetting.EInvoiceAddressLine0
                myAcSupCreditNoteM.EInvoiceAddressLine1_Buyer = myCompanySetting.EInvoiceAddressLine1
                myAcSupCreditNoteM.EInvoiceAddressLine2_Buyer = myCompanySetting.EInvoiceAddressLine2
                myAcSupCreditNoteM.EInvoiceAddressPostalZone_Buyer = myCompanySetting.EInvoiceAddressPostalZone
                myAcSupCreditNoteM.EInvoiceAddressCityName_Buyer = myCompanySetting.EInvoiceAddressCityName
                myAcSupCreditNoteM.AcEInvoiceAddressStateID_Buyer = myCompanySetting.AcEInvoiceAddressStateID
                myAcSupCreditNoteM.AcEInvoiceAddressCountryID_Buyer = myCompanySetting.AcEInvoiceAddressCountryID

                myAcSupCreditNoteM.EInvoiceRegContactNumber_Buyer = myCompanySetting.EInvoiceRegContactNumber

                myAcSupCreditNoteM.EInvoiceVersion = cEInvoiceApiClientManager.EInvoiceVersion

                ' This is the same test as above, so the document type always matches the branch
                ' that filled the supplier side.
                If cSupp.EInvoiceIsSelfBilledSupplier = "N" Then
                    myAcSupCreditNoteM.AcEInvoiceDocumentTypeID = "NA"
                Else
                    myAcSupCreditNoteM.AcEInvoiceDocumentTypeID = "12"
                End If


                ' The e-invoice number is the document number, the same value as the note's key.
                myAcSupCreditNoteM.EInvoiceDocumentNumber = myAcSupCreditNoteM.AcSupCreditNoteMID
                myAcSupCreditNoteM.EInvoiceValidationUUID_Original = String.Empty
                myAcSupCreditNoteM.EInvoiceCancelReason = String.Empty

                ' ParseExact gave a date at midnight, so EInvoiceDate has no time part. The time
                ' is added only in EInvoiceDateTime.
                myAcSupCreditNoteM.EInvoiceDate = DocumentDate
                ' The date part comes from the document and the time part from the clock at
                ' import. A document on day D imported at 14:05:09 gets day D 14:05:09. Now is
                ' read three times, so near a boundary the hour, minute and second may come from
                ' different instants.
                myAcSupCreditNoteM.EInvoiceDateTime = New Date(DocumentDate.Year, DocumentDate.Month, DocumentDate.Day, Now.Hour, Now.Minute, Now.Second)

                myAcSupCreditNoteM.EInvoiceIssuerDigitalSignature = String.Empty

                ' The e-invoice currency follows the supplier's currency, like AcCurrencyID on the
                ' header.
                myAcSupCreditNoteM.AcEInvoiceCurrencyID = cSupp.AcCurrencyID

                ' This is the same sheet rate as CurrencyRate, so both rate fields always agree.
                myAcSupCreditNoteM.EInvoiceCurrencyRate = vCurrencyRate

                myAcSupCreditNoteM.AcEInvoiceBillingFrequencyID = String.Empty

                myAcSupCreditNoteM.EInvoiceBillingPeriodStartDate = Nothing
                myAcSupCreditNoteM.EInvoiceBillingPeriodEndDate = Nothing

                myAcSupCreditNoteM.AcEInvoiceItemTaxTypeID_Document = "06" 'EInvoice Not Applicable tax type

                ' The e-invoice totals start at 0. The With block at the end overwrites the net,
                ' excluding-tax, including-tax, discount, tax and payable totals, and leaves fee
                ' charge and rounding at 0.
                myAcSupCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcSupCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                ' Set to Nothing here and then to an empty string in the With block, and the empty
                ' string is the value that gets saved.
                myAcSupCreditNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing

                myAcSupCreditNoteM.EInvoiceDocumentAmountExemptedFromTax = 0

                myAcSupCreditNoteM.EInvoiceTotalExcludingTax = 0
                myAcSupCreditNoteM.EInvoiceTotalIncludingTax = 0
                myAcSupCreditNoteM.EInvoiceTotalNetAmount = 0
                myAcSupCreditNoteM.EInvoiceTotalDiscountValue = 0
                myAcSupCreditNoteM.EInvoiceTotalFeeChargeAmount = 0
                myAcSupCreditNoteM.EInvoiceTotalTaxAmount = 0
                myAcSupCreditNoteM.EInvoiceTotalPayableAmount = 0
                myAcSupCreditNoteM.EInvoiceRoundingAmount = 0

                myAcSupCreditNoteM.AcEInvoicePaymentModeID = String.Empty
                myAcSupCreditNoteM.EInvoiceSupplierBankAccountNumber = String.Empty
                myAcSupCreditNoteM.EInvoicePaymentTerms = String.Empty

                myAcSupCreditNoteM.EInvoicePrePaymentAmount = Nothing
                myAcSupCreditNoteM.EInvoicePrePaymentDate = Nothing
                myAcSupCreditNoteM.EInvoicePrePaymentDateTime = Nothing
                myAcSupCreditNoteM.EInvoicePrePaymentReferenceNumber = Nothing

                myAcSupCreditNoteM.EInvoiceBillReferenceNumber = Nothing

                ' No shipping recipient is used and billing equals shipping. The recipient fields
                ' stay empty apart from the fixed Y and BRN defaults.
                myAcSupCreditNoteM.EInvoiceIsShippingRecipientApplicable = "N"
                myAcSupCreditNoteM.EInvoiceIsBillingSameAsShipping = "Y"
                myAcSupCreditNoteM.EInvoiceShippingRecipientName = String.Empty
                myAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myAcSupCreditNoteM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myAcSupCreditNoteM.EInvoiceShippingRecipientAddressCityName = String.Empty
                myAcSupCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myAcSupCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                myAcSupCreditNoteM.EInvoiceShippingRecipientTIN = String.Empty
                myAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber = String.Empty
                myAcSupCreditNoteM.EInvoiceShippingRecipientIsMalaysian = "Y"
                myAcSupCreditNoteM.EInvoiceShippingRecipientRegType = "BRN"
                myAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty

                myAcSupCreditNoteM.EInvoiceCustomsFormReferenceNumber = String.Empty
                myAcSupCreditNoteM.EInvoiceIncoterms = String.Empty
                myAcSupCreditNoteM.EInvoiceFreeTradeAgreement = String.Empty
                myAcSupCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myAcSupCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty

                myAcSupCreditNoteM.EInvoiceAdditionalDiscountAmount = 0
                myAcSupCreditNoteM.EInvoiceAdditionalFeeAmount = 0

                myAcSupCreditNoteM.EInvoiceOtherChargesIsEnabled = "N"
                myAcSupCreditNoteM.EInvoiceOtherChargesAmount = 0
                myAcSupCreditNoteM.EInvoiceOtherChargesReason = String.Empty

                ' Submission, validation and cancel fields start empty. This task only saves and
                ' posts the note.
                myAcSupCreditNoteM.EInvoiceSubmissionUUID = String.Empty
                myAcSupCreditNoteM.EInvoiceValidationUUID = String.Empty
                myAcSupCreditNoteM.EInvoiceValidationDateTime = Nothing
                myAcSupCreditNoteM.EInvoiceValidationDate = Nothing
                myAcSupCreditNoteM.EInvoiceValidationLink = String.Empty

                myAcSupCreditNoteM.EInvoiceSubmissionDocumentUUID = String.Empty
                myAcSupCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty

                myAcSupCreditNoteM.EInvoiceSubmissionDocumentIsRejected = "N"
                myAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty

                myAcSupCreditNoteM.EInvoiceSubmissionRequestDate = Nothing
                myAcSupCreditNoteM.EInvoiceSubmissionRequestBy = String.Empty
                myAcSupCreditNoteM.EInvoiceSubmissionRequestBody = String.Empty

                myAcSupCreditNoteM.EInvoiceSubmissionResponseDate = Nothing
                myAcSupCreditNoteM.EInvoiceSubmissionResponseBy = String.Empty
                myAcSupCreditNoteM.EInvoiceSubmissionResponseBody = String.Empty

                myAcSupCreditNoteM.EInvoiceSubmissionResponseIsError = "N"
                myAcSupCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcSupCreditNoteM.EInvoiceSubmissionResponseErrorCode = String.Empty
                myAcSupCreditNoteM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myAcSupCreditNoteM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myAcSupCreditNoteM.EInvoiceSubmissionResponseErrorDetails = String.Empty

                myAcSupCreditNoteM.EInvoiceGetSubmissionRequestDate = Nothing
                myAcSupCreditNoteM.EInvoiceGetSubmissionRequestBy = String.Empty
                myAcSupCreditNoteM.EInvoiceGetSubmissionRequestBody = String.Empty

                myAcSupCreditNoteM.EInvoiceGetSubmissionResponseDate = Nothing
                myAcSupCreditNoteM.EInvoiceGetSubmissionResponseBy = String.Empty
                myAcSupCreditNoteM.EInvoiceGetSubmissionResponseBody = Nothing

                myAcSupCreditNoteM.EInvoiceGetSubmissionResponseIsError = "N"
                myAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty

                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount = 0
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty

                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty

                myAcSupCreditNoteM.EInvoiceCancelRequestDate = Nothing
                myAcSupCreditNoteM.EInvoiceCancelRequestBy = String.Empty
                myAcSupCreditNoteM.EInvoiceCancelRequestBody = String.Empty
                myAcSupCreditNoteM.EInvoiceCancelResponseDate = Nothing
                myAcSupCreditNoteM.EInvoiceCancelResponseBy = String.Empty
                myAcSupCreditNoteM.EInvoiceCancelResponseBody = String.Empty

                myAcSupCreditNoteM.EInvoiceCancelResponseIsError = "N"
                myAcSupCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myAcSupCreditNoteM.EInvoiceCancelResponseErrorCode = String.Empty
                myAcSupCreditNoteM.EInvoiceCancelResponseErrorMessage = String.Empty
                myAcSupCreditNoteM.EInvoiceCancelResponseErrorTarget = String.Empty
                myAcSupCreditNoteM.EInvoiceCancelResponseErrorDetails = String.Empty

                myAcSupCreditNoteM.EInvoiceProcessStamp = 0
                myAcSupCreditNoteM.EInvoiceProcessName = String.Empty
                myAcSupCreditNoteM.EInvoiceProcessBy = String.Empty
                myAcSupCreditNoteM.EInvoiceProcessStartDate = Nothing
                myAcSupCreditNoteM.EInvoiceProcessEndDate = Nothing
                myAcSupCreditNoteM.EInvoiceProcessLog = String.Empty

                myAcSupCreditNoteM.EInvoiceSEPSelfServiceUrl = String.Empty
                myAcSupCreditNoteM.EInvoiceMatchType = String.Empty
                myAcSupCreditNoteM.EInvoiceMatchDocumentNo = String.Empty
                myAcSupCreditNoteM.EInvoiceMatchReferenceNumber = String.Empty

                'Added on 2025-10-15
                myAcSupCreditNoteM.DocumentItemAdvanceCostAmount = 0
                myAcSupCreditNoteM.DocumentItemLocalAdvanceCostAmount = 0
                myAcSupCreditNoteM.AdvanceCostCalculationMethod = String.Empty

                ' ItemNo and ItemDisplaySeq count from 1 in the order ToTable returned the rows.
                Dim iCount As Integer = 0

                ' One AcSupCreditNoteD is built for each filtered sheet row, in the row order of
                ' the table DoSyncData passed in.
                For Each r As DataRow In paramSupCreditNoteD.Rows

                    iCount += 1


                    ' These values arrive trimmed from the sheet. An empty cell gives an empty
                    ' string here, never Nothing.
                    Dim StockID As String = r("Stock ID").ToString
                    Dim UOMID As String = r("UOM ID").ToString
                    Dim ItemRemark1 As String = r("Item Remark 1").ToString

                    Dim QTY As Decimal = 0.0
                    Dim UnitPrice As Decimal = 0.0
                    ' Discount stays 0 when the cell is blank; the check below reads it
                    ' otherwise.
                    Dim Discount As Decimal = 0.0
                    ' Starts as N, and the TaxPercent test below can only keep it N.
                    Dim IsGSTInclusive As String = "N"
                    Dim Classification As String = r("Classification").ToString
                    Dim TaxCode As String = "06" '06 is Not Applicable in EInvoice
                    ' TaxPercent is never changed from 0, so IsGSTInclusive is always "N" and
                    ' every line is saved as tax exclusive with ItemGSTPercent 0. Tax enters only
                    ' as the TaxAmt amount.
                    Dim TaxPercent As Integer = 0
                    Dim TaxAmt As Decimal = 0

                    ' The original document number from the sheet. It is kept on the line as
                    ' MatchDocumentNo.
                    Dim DocumentNumberOriginalCode As String = r("Document Number Orig").ToString

                    If Not String.IsNullOrEmpty(r("Quantity").ToString) Then
                        ' The blank-to-zero rule and the conversion are the same as in
                        ' DoSyncData's logging pass, which has already converted these cells of
                        ' these rows without error.
                        QTY = Convert.ToDecimal(r("Quantity"))
                    End If

                    If Not String.IsNullOrEmpty(r("Unit Price").ToString) Then
                        UnitPrice = Convert.ToDecimal(r("Unit Price"))
                    End If

                    If Not String.IsNullOrEmpty(r("Discount").ToString) Then
                        Discount = Convert.ToDecimal(r("Discount"))
                    End If

                    If TaxPercent = 0 Then
                        IsGSTInclusive = "N"
                    Else
                        IsGSTInclusive = "Y"
                    End If

                    If Not String.IsNullOrEmpty(r("TaxAmt").ToString) Then
                        TaxAmt = Convert.ToDecimal(r("TaxAmt"))
                    End If

                    Dim myNewAcSupCreditNoteD As SmartAcc.DynaMod.Models.AcSupCreditNoteD = New SmartAcc.DynaMod.Models.AcSupCreditNoteD

                    ' A fresh GUID is made for each line, so line IDs differ every time a document
                    ' is built.
                    myNewAcSupCreditNoteD.AcSupCreditNoteDID = Guid.NewGuid.ToString
                    ' Links the line to its header through the document number.
                    myNewAcSupCreditNoteD.AcSupCreditNoteMID = myAcSupCreditNoteM.AcSupCreditNoteMID
                    myNewAcSupCreditNoteD.ItemNo = iCount
                    myNewAcSupCreditNoteD.ItemDisplaySeq = iCount
                    ' AcCompanyID here is the local copy made at the top of the header loop.
                    myNewAcSupCreditNoteD.AcCompanyID = AcCompanyID

                    ' Stock and UOM IDs are taken as written in the sheet after trimming. Nothing
                    ' in this method checks them against stock data.
                    myNewAcSupCreditNoteD.AcStockID = StockID
                    myNewAcSupCreditNoteD.AcStockUOMID = UOMID

                    myNewAcSupCreditNoteD.ItemUnitPrice = UnitPrice
                    ' Quantity keeps all of its decimals, so 1.75 at a unit price of 12.50 gives a
                    ' gross of 21.875.
                    myNewAcSupCreditNoteD.ItemQuantity = QTY
                    ' Unit Price 12.50 and Quantity 4 give a gross of 50.00. Discount is an
                    ' amount, not a percent, so a Discount of 5 makes the line total 45.00.
                    myNewAcSupCreditNoteD.ItemGrossTotal = UnitPrice * QTY

                    ' The discount type field holds the discount amount in text form.
                    myNewAcSupCreditNoteD.ItemDiscountType = Discount.ToString
                    myNewAcSupCreditNoteD.ItemDiscountAmount = Discount

                    myNewAcSupCreditNoteD.ItemTaxInput = String.Empty
                    ' The sheet's TaxAmt is taken as an amount. There is no rate here to derive it
                    ' from.
                    myNewAcSupCreditNoteD.ItemTaxAmount = TaxAmt
                    ' ItemTotalPrice excludes TaxAmt. Tax is added only in ItemTotalPriceWithGST
                    ' below.
                    myNewAcSupCreditNoteD.ItemTotalPrice = myNewAcSupCreditNoteD.ItemGrossTotal - myNewAcSupCreditNoteD.ItemDiscountAmount

                    ' Every local amount is the line amount times the header rate. With a rate of
                    ' 4.2, a line total of 45.00 becomes 189.00 locally.
                    myNewAcSupCreditNoteD.ItemCurrencyRate = vCurrencyRate
                    ' A gross of 50.00 at rate 4.2 gives 210.00 locally.
                    myNewAcSupCreditNoteD.ItemLocalGrossTotal = myNewAcSupCreditNoteD.ItemGrossTotal * myNewAcSupCreditNoteD.ItemCurrencyRate
                    ' A discount of 5.00 gives 21.00 locally.
                    myNewAcSupCreditNoteD.ItemLocalDiscountAmount = myNewAcSupCreditNoteD.ItemDiscountAmount * myNewAcSupCreditNoteD.ItemCurrencyRate
                    ' A tax of 2.70 gives 11.34 locally.
                    myNewAcSupCreditNoteD.ItemLocalTaxAmount = myNewAcSupCreditNoteD.ItemTaxAmount * myNewAcSupCreditNoteD.ItemCurrencyRate
                    myNewAcSupCreditNoteD.ItemLocalTotalPrice = myNewAcSupCreditNoteD.ItemTotalPrice * myNewAcSupCreditNoteD.ItemCurrencyRate
                    myNewAcSupCreditNoteD.ItemRemark1 = ItemRemark1

                    '2025-09-30
                    myNewAcSupCreditNoteD.ItemRemark2 = String.Empty

                    'Tax Code and Tax Amt

                    myNewAcSupCreditNoteD.MatchIsActive = "N"
                    myNewAcSupCreditNoteD.MatchType = String.Empty

                    ' The original document number is kept for reference, while MatchIsActive
                    ' stays "N" and MatchItemNo stays 0.
                    myNewAcSupCreditNoteD.MatchDocumentNo = DocumentNumberOriginalCode
                    myNewAcSupCreditNoteD.MatchItemNo = 0

                    myNewAcSupCreditNoteD.SupplierSKU = String.Empty
                    myNewAcSupCreditNoteD.CreateBy = stampby 'loginname 
                    myNewAcSupCreditNoteD.CreateDate = stampDate 'Stamp date time
                    myNewAcSupCreditNoteD.EditBy = stampby
                    myNewAcSupCreditNoteD.EditDate = stampDate
                    myNewAcSupCreditNoteD.Stamp = 0


                    ' The line location comes from the company setting, not from the sheet. The
                    ' sheet's Location ID is stored on the header only.
                    myNewAcSupCreditNoteD.AcLocationID = myCompanySetting.AcLocationID

                    ' No tax ID is set on the line. It goes with an ItemGSTPercent of 0 and the
                    ' tax type code taken from TaxCode.
                    myNewAcSupCreditNoteD.AcTaxID = String.Empty

                    myNewAcSupCreditNoteD.ItemIsGSTInclusive = IsGSTInclusive
                    myNewAcSupCreditNoteD.ItemIsCapitalGoods = "N"

                    myNewAcSupCreditNoteD.ItemGSTPercent = 0
                    myNewAcSupCreditNoteD.ItemUnitPriceInput = myNewAcSupCreditNoteD.ItemUnitPrice
                    'Confirm ItemUnitPriceInput  = exclude tax, but include discount
                    myNewAcSupCreditNoteD.ItemUnitPriceWithGST = myNewAcSupCreditNoteD.ItemUnitPrice
                    myNewAcSupCreditNoteD.ItemUnitPriceWithoutGST = myNewAcSupCreditNoteD.ItemUnitPrice
                    myNewAcSupCreditNoteD.ItemGrossTotalWithGST = myNewAcSupCreditNoteD.ItemGrossTotal
                    myNewAcSupCreditNoteD.ItemGrossTotalWithoutGST = myNewAcSupCreditNoteD.ItemGrossTotal
                    myNewAcSupCreditNoteD.ItemDiscountAmountWithGST = myNewAcSupCreditNoteD.ItemDiscountAmount
                    myNewAcSupCreditNoteD.ItemDiscountAmountWithoutGST = myNewAcSupCreditNoteD.ItemDiscountAmount
                    ' With TaxAmt 2.70, the 45.00 line above becomes 47.70 with tax and stays
                    ' 45.00 without. Because the line is tax exclusive, the unit price and gross
                    ' fields with and without GST carry the same values.
                    myNewAcSupCreditNoteD.ItemTotalPriceWithGST = myNewAcSupCreditNoteD.ItemTotalPrice + TaxAmt
                    myNewAcSupCreditNoteD.ItemTotalPriceWithoutGST = myNewAcSupCreditNoteD.ItemTotalPrice
                    ' ItemGSTAmount and ItemTaxAmount both hold the sheet's TaxAmt, so the
                    ' header's tax total and GST total come out equal.
                    myNewAcSupCreditNoteD.ItemGSTAmount = TaxAmt
                    ' A tax of 2.70 at rate 4.2 gives 11.34, the same as ItemLocalTaxAmount.
                    myNewAcSupCreditNoteD.ItemLocalGSTAmount = TaxAmt * myNewAcSupCreditNoteD.ItemCurrencyRate


                    ' The gross of 50.00 gives 210.00 locally both with and without GST.
                    myNewAcSupCreditNoteD.ItemLocalGrossTotalWithGST = myNewAcSupCreditNoteD.ItemGrossTotalWithGST * myNewAcSupCreditNoteD.ItemCurrencyRate
                    myNewAcSupCreditNoteD.ItemLocalGrossTotalWithoutGST = myNewAcSupCreditNoteD.ItemGrossTotalWithoutGST * myNewAcSupCreditNoteD.ItemCurrencyRate
                    myNewAcSupCreditNoteD.ItemLocalDiscountAmountWithGST = myNewAcSupCreditNoteD.ItemDiscountAmountWithGST * myNewAcSupCreditNoteD.ItemCurrencyRate
                    myNewAcSupCreditNoteD.ItemLocalDiscountAmountWithoutGST = myNewAcSupCreditNoteD.ItemDiscountAmountWithoutGST * myNewAcSupCreditNoteD.ItemCurrencyRate
                    ' 47.70 with tax gives 200.34 locally, while the amount without tax gives
                    ' 189.00.
                    myNewAcSupCreditNoteD.ItemLocalTotalPriceWithGST = myNewAcSupCreditNoteD.ItemTotalPriceWithGST * myNewAcSupCreditNoteD.ItemCurrencyRate
                    myNewAcSupCreditNoteD.ItemLocalTotalPriceWithoutGST = myNewAcSupCreditNoteD.ItemTotalPriceWithoutGST * myNewAcSupCreditNoteD.ItemCurrencyRate
                    ' Line ledger accounts come from the company settings, because the sheet has
                    ' no account column.
                    myNewAcSupCreditNoteD.AccountNoItem = myCompanySetting.AccountNoSales
                    myNewAcSupCreditNoteD.AccountNoGST = myCompanySetting.AccountNoGSTOutputControl
                    myNewAcSupCreditNoteD.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                    myNewAcSupCreditNoteD.AcAccountJobID = myCompanySetting.AcAccountJobID
                    ' These four are left as Nothing on the line, so the header sums of them at
                    ' the end come out as 0.
                    myNewAcSupCreditNoteD.ItemGSTAdjustmentAmount = Nothing
                    myNewAcSupCreditNoteD.ItemGSTSystemAmount = Nothing
                    myNewAcSupCreditNoteD.ItemLocalGSTAdjustmentAmount = Nothing
                    myNewAcSupCreditNoteD.ItemLocalGSTSystemAmount = Nothing
                    myNewAcSupCreditNoteD.AccountNoDeferredGST = myCompanySetting.AccountNoDeferredGSTInput

                    myNewAcSupCreditNoteD.AcTariffID = String.Empty
                    myNewAcSupCreditNoteD.StockBarcode = String.Empty
                    myNewAcSupCreditNoteD.ItemRemark3 = String.Empty

                    ' Classification is the cell text from ToString, so an empty cell is saved as
                    ' an empty string, not as DBNull.
                    myNewAcSupCreditNoteD.AcEInvoiceItemClassificationID = Classification 'could be null

                    ' The e-invoice description keeps at most 300 characters, so a 450-character
                    ' remark is cut to its first 300. ItemRemark1 comes from ToString, so Length
                    ' is safe on an empty cell.
                    If myNewAcSupCreditNoteD.ItemRemark1.Length <= 300 Then
                        myNewAcSupCreditNoteD.EInvoiceItemDescription = myNewAcSupCreditNoteD.ItemRemark1
                    Else
                        myNewAcSupCreditNoteD.EInvoiceItemDescription = myNewAcSupCreditNoteD.ItemRemark1.Substring(0, 300)
                    End If

                    ' The e-invoice unit price is the tax-exclusive price, which here equals the
                    ' sheet's Unit Price.
                    myNewAcSupCreditNoteD.EInvoiceItemUnitPrice = myNewAcSupCreditNoteD.ItemUnitPriceWithoutGST

                    myNewAcSupCreditNoteD.AcEInvoiceItemTaxTypeID = TaxCode 'EInvoice Not Applicable tax type

                    ' A tax rate of 0 goes with the sheet's tax amount, matching ItemGSTPercent
                    ' and ItemGSTAmount.
                    myNewAcSupCreditNoteD.EInvoiceItemTaxRate = myNewAcSupCreditNoteD.ItemGSTPercent
                    myNewAcSupCreditNoteD.EInvoiceItemTaxAmount = myNewAcSupCreditNoteD.ItemGSTAmount
                    myNewAcSupCreditNoteD.EInvoiceItemTaxExemptionDetails = String.Empty
                    myNewAcSupCreditNoteD.EInvoiceItemAmountExemptedFromTax = Nothing
                    ' The subtotal is before discount and the total excluding tax is after it:
                    ' 50.00 and 45.00 in the example above.
                    myNewAcSupCreditNoteD.EInvoiceItemSubTotal = myNewAcSupCreditNoteD.ItemGrossTotalWithoutGST
                    myNewAcSupCreditNoteD.EInvoiceItemTotalExcludingTax = myNewAcSupCreditNoteD.ItemTotalPriceWithoutGST
                    myNewAcSupCreditNoteD.EInvoiceItemQuantity = myNewAcSupCreditNoteD.ItemQuantity

                    ' The e-invoice measurement keeps at most 5 characters, so a UOM ID of
                    ' "PIECES" is stored there as "PIECE". AcStockUOMID keeps the full text.
                    If myNewAcSupCreditNoteD.AcStockUOMID.Length <= 5 Then
                        myNewAcSupCreditNoteD.EInvoiceItemMeasurement = myNewAcSupCreditNoteD.AcStockUOMID
                    Else
                        myNewAcSupCreditNoteD.EInvoiceItemMeasurement = myNewAcSupCreditNoteD.AcStockUOMID.Substring(0, 5)
                    End If

                    ' The discount goes to the e-invoice as an amount with a rate of 0, for
                    ' example 5.00 off the 50.00 line.
                    myNewAcSupCreditNoteD.EInvoiceItemDiscountRate = 0
                    myNewAcSupCreditNoteD.EInvoiceItemDiscountAmount = myNewAcSupCreditNoteD.ItemDiscountAmount

                    myNewAcSupCreditNoteD.EInvoiceItemFeeChargeRate = Nothing
                    myNewAcSupCreditNoteD.EInvoiceItemFeeChargeAmount = Nothing

                    '2025 09 03 Changes in Version 1.1
                    myNewAcSupCreditNoteD.EInvoiceItemProductTariffCode = String.Empty
                    myNewAcSupCreditNoteD.AcEInvoiceItemOriginCountryID = String.Empty

                    ' No advance cost is carried, so these are 0 and the matching header sums are
                    ' 0 too.
                    myNewAcSupCreditNoteD.ItemAdvanceCostAmount = 0
                    myNewAcSupCreditNoteD.ItemLocalAdvanceCostAmount = 0

                    ' A line joins the list only after all of its fields are set. An exception on
                    ' a later line drops the whole list together with the pass.
                    myAcSupCreditNoteD.Add(myNewAcSupCreditNoteD)
                Next


                With myAcSupCreditNoteM

                    ' Header totals are plain sums over the lines, taken only after every line
                    ' exists.
                    .DocumentItemGrossTotal = myAcSupCreditNoteD.Sum(Function(x) x.ItemGrossTotal)
                    ' Line discounts of 5.00 and 0 give 5.00.
                    .DocumentItemDiscountTotal = myAcSupCreditNoteD.Sum(Function(x) x.ItemDiscountAmount)
                    ' TaxAmt values of 2.70 and 0 give a tax total of 2.70.
                    .DocumentItemTaxTotal = myAcSupCreditNoteD.Sum(Function(x) x.ItemTaxAmount)
                    ' Line totals of 45.00 and 30.00 give 75.00, before tax.
                    .DocumentItemTotalPrice = myAcSupCreditNoteD.Sum(Function(x) x.ItemTotalPrice)
                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0
                    ' Net and final amounts include tax because they sum ItemTotalPriceWithGST.
                    ' Lines of 47.70 and 30.00 give 77.70. DocumentDiscountAmount stays 0, so
                    ' there is no document-level discount.
                    .DocumentNetAmount = myAcSupCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentCentBalance = 0

                    ' The cent balance is 0, so the final amount is the net amount with no
                    ' rounding: 77.70 in the example.
                    .DocumentFinalAmount = .DocumentNetAmount

                    ' With one taxed line of 2.70 at rate 4.2, this is 11.34.
                    .DocumentLocalItemTaxTotal = myAcSupCreditNoteD.Sum(Function(x) x.ItemLocalTaxAmount)
                    ' 75.00 at rate 4.2 gives 315.00.
                    .DocumentLocalItemTotalPrice = myAcSupCreditNoteD.Sum(Function(x) x.ItemLocalTotalPrice)

                    .DocumentLocalDiscountAmount = 0
                    ' Local totals with tax of 200.34 and 126.00 give 326.34, which is 77.70 times
                    ' 4.2.
                    .DocumentLocalNetAmount = myAcSupCreditNoteD.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                    .DocumentLocalCentBalance = 0
                    .DocumentLocalFinalAmount = .DocumentLocalNetAmount

                    ' These two assign each field to itself, so both keep the 0 set when the
                    ' header was built.
                    .DocumentItemAppliedAmount = .DocumentItemAppliedAmount
                    .DocumentUnappliedAmount = .DocumentUnappliedAmount
                    ' Gross totals of 50.00 and 30.00 give 80.00, the same with or without GST,
                    ' since no line is tax inclusive.
                    .DocumentItemGrossTotalWithGST = myAcSupCreditNoteD.Sum(Function(x) x.ItemGrossTotalWithGST)
                    .DocumentItemGrossTotalWithoutGST = myAcSupCreditNoteD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                    .DocumentItemDiscountAmountWithGST = myAcSupCreditNoteD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                    .DocumentItemDiscountAmountWithoutGST = myAcSupCreditNoteD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                    ' 77.70 in the example, equal to DocumentNetAmount.
                    .DocumentItemTotalPriceWithGST = myAcSupCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentItemTotalPriceWithoutGST = myAcSupCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                    ' The same 2.70 as DocumentItemTaxTotal, since each line holds TaxAmt in both
                    ' fields.
                    .DocumentItemGSTAmount = myAcSupCreditNoteD.Sum(Function(x) x.ItemGSTAmount)
                    .DocumentItemLocalGSTAmount = myAcSupCreditNoteD.Sum(Function(x) x.ItemLocalGSTAmount)
                    .DocumentLocalItemGrossTotal = myAcSupCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotal)
                    .DocumentLocalItemGrossTotalWithGST = myAcSupCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                    .DocumentLocalItemGrossTotalWithoutGST = myAcSupCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                    .DocumentLocalItemDiscountTotalWithGST = myAcSupCreditNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                    .DocumentLocalItemDiscountTotalWithoutGST = myAcSupCreditNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)
                    ' The lines leave these as Nothing, so all four sums are 0.
                    .DocumentItemGSTAdjustmentAmount = myAcSupCreditNoteD.Sum(Function(x) x.ItemGSTAdjustmentAmount)
                    .DocumentItemLocalGSTAdjustmentAmount = myAcSupCreditNoteD.Sum(Function(x) x.ItemLocalGSTAdjustmentAmount)
                    .DocumentItemGSTSystemAmount = myAcSupCreditNoteD.Sum(Function(x) x.ItemGSTSystemAmount)
                    .DocumentItemLocalGSTSystemAmount = myAcSupCreditNoteD.Sum(Function(x) x.ItemLocalGSTSystemAmount)
                    ' The document-level discount and its GST stay 0, because all discount sits on
                    ' the lines.
                    .DocumentDiscountGSTPercent = 0
                    .DocumentDiscountGSTAmount = 0
                    .DocumentLocalDiscountGSTAmount = 0
                    .DocumentDiscountAmountWithGST = 0
                    .DocumentDiscountAmountWithoutGST = 0
                    .DocumentLocalDiscountAmountWithGST = 0
                    .DocumentLocalDiscountAmountWithoutGST = 0
                    ' DocumentTotalGSTAmount stays 0, while the line tax is carried in
                    ' DocumentItemGSTAmount and EInvoiceTotalTaxAmount.
                    .DocumentTotalGSTAmount = 0
                    .DocumentTotalLocalGSTAmount = 0
                    ' No part of the note is applied yet, so the applied, unapplied and exchange
                    ' figures are 0.
                    .DocumentItemCurrencyAppliedAmount = 0
                    .DocumentUnappliedCurrencyAmount = 0
                    .DocumentItemExchangeGainAmount = 0
                    .DocumentItemExchangeLossAmount = 0
                    .DocumentItemExchangeGainLossAmount = 0

                    ' Per-tax-type totals stay 0, and the exemption details become an empty
                    ' string, which is the value saved.
                    .EInvoiceDocumentTaxAmountPerTaxType = 0
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    .EInvoiceDocumentTaxExemptionDetails = String.Empty
                    .EInvoiceDocumentAmountExemptedFromTax = 0
                    ' The e-invoice discount is the sum of line discounts, 5.00 in the example.
                    .EInvoiceTotalDiscountValue = .DocumentItemDiscountAmountWithoutGST
                    .EInvoiceTotalFeeChargeAmount = 0
                    .EInvoiceRoundingAmount = 0

                    ' The same 2.70 tax total as DocumentItemGSTAmount.
                    .EInvoiceTotalTaxAmount = .DocumentItemGSTAmount

                    ' 75.00 in the example: the lines' total after discount and before tax.
                    .EInvoiceTotalNetAmount = .DocumentItemTotalPriceWithoutGST
                    ' DocumentDiscountAmount is 0 here, so the total excluding tax equals the
                    ' lines' total without tax. Line totals of 45.00 and 30.00 with tax 2.70 give
                    ' 75.00 excluding tax, 77.70 including it, and 77.70 payable from
                    ' DocumentFinalAmount.
                    .EInvoiceTotalExcludingTax = .DocumentItemTotalPriceWithoutGST - .DocumentDiscountAmount 'levy amt
                    .EInvoiceTotalIncludingTax = .EInvoiceTotalExcludingTax + .DocumentItemGSTAmount
                    .EInvoiceTotalPayableAmount = .DocumentFinalAmount

                    .DocumentItemAdvanceCostAmount = myAcSupCreditNoteD.Sum(Function(x) x.ItemAdvanceCostAmount)
                    .DocumentItemLocalAdvanceCostAmount = myAcSupCreditNoteD.Sum(Function(x) x.ItemLocalAdvanceCostAmount)
                End With

                ' The ByRef outputs are set only after every line is built. If anything throws
                ' first, the caller keeps the empty objects it passed in.
                paramAcSupCreditNoteM = myAcSupCreditNoteM
                ' Both outputs are replaced together, after the header sums, so the caller never
                ' receives a header without its lines.
                paramAcSupCreditNoteD = myAcSupCreditNoteD


            Next

            ' With no header rows, the loop does nothing and True is returned with the outputs
            ' untouched.
            isSuccess = True

        Catch ex As Exception

            ' Only the message is kept. The exception type and stack trace are not passed back.
            paramError = ex.Message
            isSuccess = False

        End Try

        Return isSuccess

    End Function

    ''' <summary>
    ''' Inserts one header row and its lines through SqlDataAdapter and SqlCommandBuilder. Any
    ''' exception returns False with paramError set.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcSupCreditNoteM As SmartAcc.DynaMod.Models.AcSupCreditNoteM,
                                   ByRef paramMyAcSupCreditNoteD As List(Of SmartAcc.DynaMod.Models.AcSupCreditNoteD),
                                   ByRef paramError As String,
                                   ByRef paramAcSupCreditNoteMFromExcel As DataTable) As Boolean

        Dim isSuccess As Boolean = False
        ' Any exception, from a column name the table lacks to a failed insert, becomes a False
        ' return with its message in paramError.
        Try

            ' WHERE 1 = 2 matches no rows, so Fill loads only the column layout. SqlCommandBuilder
            ' derives the INSERT commands from these SELECTs.
            Dim mSQLM As String = "SELECT * FROM AcSupCreditNoteM WHERE 1 = 2"
            Dim mSQLD As String = "SELECT * FROM AcSupCreditNoteD WHERE 1 = 2"

            ' Fill opens and closes this connection itself as needed. It is opened before the two
            ' Update calls so that both run in one transaction.
            Using conn As New SqlConnection(myDBConnection.DBConnectionString)
                ' Both adapters share one connection, so that both can join a single transaction
                ' later.
                Dim adapterM As New SqlDataAdapter(mSQLM, conn)
                ' Creating the builder registers it with its adapter, and that is how Update gets
                ' an INSERT command. No command is written by hand.
                Dim builderM As New SqlCommandBuilder(adapterM)

                Dim adapterD As New SqlDataAdapter(mSQLD, conn)
                Dim builderD As New SqlCommandBuilder(adapterD)

                Dim mySOM As DataTable = New DataTable("AcSupCreditNoteM")
                adapterM.Fill(mySOM)

                Dim mySOD As DataTable = New DataTable("AcSupCreditNoteD")
                adapterD.Fill(mySOD)

                ' Each column is assigned by name. A model property not mapped here is not saved,
                ' and a name the table lacks makes the assignment throw.
                Dim newMRow As DataRow = mySOM.NewRow
                ' Every value here was set by DoCalculate. This method only copies values, apart
                ' from the term fallback below.
                newMRow("AcSupCreditNoteMID") = paramMyAcSupCreditNoteM.AcSupCreditNoteMID
                newMRow("AcSupplierID") = paramMyAcSupCreditNoteM.AcSupplierID
                newMRow("AcLocationID") = paramMyAcSupCreditNoteM.AcLocationID
                newMRow("DocumentDate") = paramMyAcSupCreditNoteM.DocumentDate
                ' DoCalculate always sets CASH, so the stored term is CASH either way.
                newMRow("AcTermID") = If(String.IsNullOrEmpty(paramMyAcSupCreditNoteM.AcTermID), "CASH", paramMyAcSupCreditNoteM.AcTermID) 'default to cash if blank to avoid credit note to null term
                newMRow("SupplierCreditNoteNumber") = paramMyAcSupCreditNoteM.SupplierCreditNoteNumber
                ' The totals copied here are the line sums worked out at the end of DoCalculate.
                newMRow("DocumentItemGrossTotal") = paramMyAcSupCreditNoteM.DocumentItemGrossTotal
                newMRow("DocumentItemDiscountTotal") = paramMyAcSupCreditNoteM.DocumentItemDiscountTotal
                newMRow("DocumentItemTaxTotal") = paramMyAcSupCreditNoteM.DocumentItemTaxTotal
                newMRow("DocumentItemTotalPrice") = paramMyAcSupCreditNoteM.DocumentItemTotalPrice
                newMRow("DocumentDiscountType") = paramMyAcSupCreditNoteM.DocumentDiscountType
                newMRow("DocumentDiscountAmount") = paramMyAcSupCreditNoteM.DocumentDiscountAmount
                newMRow("DocumentNetAmount") = paramMyAcSupCreditNoteM.DocumentNetAmount
                newMRow("DocumentCentBalance") = paramMyAcSupCreditNoteM.DocumentCentBalance
                newMRow("DocumentFinalAmount") = paramMyAcSupCreditNoteM.DocumentFinalAmount
                ' Currency and rate are stored as DoCalculate set them: the supplier's currency
                ' with the sheet's rate.
                newMRow("AcCurrencyID") = paramMyAcSupCreditNoteM.AcCurrencyID
                newMRow("CurrencyRate") = paramMyAcSupCreditNoteM.CurrencyRate
                newMRow("DocumentLocalItemTaxTotal") = paramMyAcSupCreditNoteM.DocumentLocalItemTaxTotal
                newMRow("DocumentLocalItemTotalPrice") = paramMyAcSupCreditNoteM.DocumentLocalItemTotalPrice
                newMRow("DocumentLocalDiscountAmount") = paramMyAcSupCreditNoteM.DocumentLocalDiscountAmount
                newMRow("DocumentLocalNetAmount") = paramMyAcSupCreditNoteM.DocumentLocalNetAmount
                newMRow("DocumentLocalCentBalance") = paramMyAcSupCreditNoteM.DocumentLocalCentBalance
                newMRow("DocumentLocalFinalAmount") = paramMyAcSupCreditNoteM.DocumentLocalFinalAmount
                newMRow("DocumentItemAppliedAmount") = paramMyAcSupCreditNoteM.DocumentItemAppliedAmount
                newMRow("DocumentUnappliedAmount") = paramMyAcSupCreditNoteM.DocumentUnappliedAmount
                ' RefDocumentNo carries the sheet's Document Reference, while
                ' SupplierCreditNoteNumber carries the document number.
                newMRow("RefDocumentNo") = paramMyAcSupCreditNoteM.RefDocumentNo
                newMRow("DocumentRemark") = paramMyAcSupCreditNoteM.DocumentRemark
                newMRow("ExtraRemark1") = paramMyAcSupCreditNoteM.ExtraRemark1
                newMRow("ExtraRemark2") = paramMyAcSupCreditNoteM.ExtraRemark2
                newMRow("ExtraRemark3") = paramMyAcSupCreditNoteM.ExtraRemark3
                newMRow("ExtraRemark4") = paramMyAcSupCreditNoteM.ExtraRemark4
                newMRow("DocumentNote") = paramMyAcSupCreditNoteM.DocumentNote
                newMRow("IsCancel") = paramMyAcSupCreditNoteM.IsCancel
                newMRow("CreateBy") = paramMyAcSupCreditNoteM.CreateBy
                ' CreateDate and EditDate hold the single timestamp that DoCalculate took for the
                ' whole document.
                newMRow("CreateDate") = paramMyAcSupCreditNoteM.CreateDate
                newMRow("EditBy") = paramMyAcSupCreditNoteM.EditBy
                newMRow("EditDate") = paramMyAcSupCreditNoteM.EditDate
                newMRow("Stamp") = paramMyAcSupCreditNoteM.Stamp
                newMRow("ImportDeclarationNumber") = paramMyAcSupCreditNoteM.ImportDeclarationNumber
                newMRow("AcCompanyID") = paramMyAcSupCreditNoteM.AcCompanyID
                newMRow("IsEnableGST") = paramMyAcSupCreditNoteM.IsEnableGST
                newMRow("DocumentItemGrossTotalWithGST") = paramMyAcSupCreditNoteM.DocumentItemGrossTotalWithGST
                newMRow("DocumentItemGrossTotalWithoutGST") = paramMyAcSupCreditNoteM.DocumentItemGrossTotalWithoutGST
                newMRow("DocumentItemDiscountAmountWithGST") = paramMyAcSupCreditNoteM.DocumentItemDiscountAmountWithGST
                newMRow("DocumentItemDiscountAmountWithoutGST") = paramMyAcSupCreditNoteM.DocumentItemDiscountAmountWithoutGST
                newMRow("DocumentItemTotalPriceWithGST") = paramMyAcSupCreditNoteM.DocumentItemTotalPriceWithGST
                newMRow("DocumentItemTotalPriceWithoutGST") = paramMyAcSupCreditNoteM.DocumentItemTotalPriceWithoutGST
                newMRow("DocumentItemGSTAmount") = paramMyAcSupCreditNoteM.DocumentItemGSTAmount
                newMRow("DocumentItemLocalGSTAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalGSTAmount
                newMRow("DocumentLocalItemGrossTotal") = paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotal
                newMRow("DocumentLocalItemGrossTotalWithGST") = paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotalWithGST
                newMRow("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotalWithoutGST
                newMRow("DocumentLocalItemDiscountTotalWithGST") = paramMyAcSupCreditNoteM.DocumentLocalItemDiscountTotalWithGST
                newMRow("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcSupCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST
                newMRow("AccountNoTrade") = paramMyAcSupCreditNoteM.AccountNoTrade
                newMRow("AcAccountDepartmentID") = paramMyAcSupCreditNoteM.AcAccountDepartmentID
                newMRow("AcAccountJobID") = paramMyAcSupCreditNoteM.AcAccountJobID
                newMRow("AccountNoDiscount") = paramMyAcSupCreditNoteM.AccountNoDiscount
                newMRow("AccountNoTax") = paramMyAcSupCreditNoteM.AccountNoTax
                newMRow("DocumentItemGSTAdjustmentAmount") = paramMyAcSupCreditNoteM.DocumentItemGSTAdjustmentAmount
                newMRow("DocumentItemLocalGSTAdjustmentAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalGSTAdjustmentAmount
                newMRow("DocumentItemGSTSystemAmount") = paramMyAcSupCreditNoteM.DocumentItemGSTSystemAmount
                newMRow("DocumentItemLocalGSTSystemAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalGSTSystemAmount
                newMRow("AcTaxIDDocumentDiscount") = paramMyAcSupCreditNoteM.AcTaxIDDocumentDiscount
                newMRow("DocumentDiscountIsGSTInclusive") = paramMyAcSupCreditNoteM.DocumentDiscountIsGSTInclusive
                newMRow("DocumentDiscountGSTPercent") = paramMyAcSupCreditNoteM.DocumentDiscountGSTPercent
                newMRow("DocumentDiscountGSTAmount") = paramMyAcSupCreditNoteM.DocumentDiscountGSTAmount
                newMRow("DocumentLocalDiscountGSTAmount") = paramMyAcSupCreditNoteM.DocumentLocalDiscountGSTAmount
                newMRow("DocumentDiscountAmountWithGST") = paramMyAcSupCreditNoteM.DocumentDiscountAmountWithGST
                newMRow("DocumentDiscountAmountWithoutGST") = paramMyAcSupCreditNoteM.DocumentDiscountAmountWithoutGST
                newMRow("DocumentLocalDiscountAmountWithGST") = paramMyAcSupCreditNoteM.DocumentLocalDiscountAmountWithGST
                newMRow("DocumentLocalDiscountAmountWithoutGST") = paramMyAcSupCreditNoteM.DocumentLocalDiscountAmountWithoutGST
                newMRow("DocumentTotalGSTAmount") = paramMyAcSupCreditNoteM.DocumentTotalGSTAmount
                newMRow("DocumentTotalLocalGSTAmount") = paramMyAcSupCreditNoteM.DocumentTotalLocalGSTAmount
                newMRow("AccountNoGSTForDiscount") = paramMyAcSupCreditNoteM.AccountNoGSTForDiscount
                newMRow("IsDeferredGST") = paramMyAcSupCreditNoteM.IsDeferredGST
                newMRow("GSTDocumentDate") = paramMyAcSupCreditNoteM.GSTDocumentDate
                newMRow("DocumentItemCurrencyAppliedAmount") = paramMyAcSupCreditNoteM.DocumentItemCurrencyAppliedAmount
                newMRow("DocumentUnappliedCurrencyAmount") = paramMyAcSupCreditNoteM.DocumentUnappliedCurrencyAmount
                newMRow("DocumentItemExchangeGainAmount") = paramMyAcSupCreditNoteM.DocumentItemExchangeGainAmount
                newMRow("DocumentItemExchangeLossAmount") = paramMyAcSupCreditNoteM.DocumentItemExchangeLossAmount
                newMRow("DocumentItemExchangeGainLossAmount") = paramMyAcSupCreditNoteM.DocumentItemExchangeGainLossAmount
                newMRow("AcPurchaseGroupMID") = paramMyAcSupCreditNoteM.AcPurchaseGroupMID
                newMRow("AccountNoTradeBadDebt") = paramMyAcSupCreditNoteM.AccountNoTradeBadDebt
                newMRow("SSTExemptionCertNumber") = paramMyAcSupCreditNoteM.SSTExemptionCertNumber
                newMRow("IsEnableSVT") = paramMyAcSupCreditNoteM.IsEnableSVT
                newMRow("IsEnableSLT") = paramMyAcSupCreditNoteM.IsEnableSLT
                newMRow("IsEnableEInvoiceMYS") = paramMyAcSupCreditNoteM.IsEnableEInvoiceMYS
                newMRow("AcEInvoiceDocumentFlowID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentFlowID
                newMRow("AcEInvoiceDocumentStatusID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentStatusID
                newMRow("AcEInvoiceDocumentOverallStatusID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentOverallStatusID
                ' Date fields left as Nothing by DoCalculate are written as DBNull.Value, so the
                ' column is stored as NULL.
                If paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then newMRow("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value Else newMRow("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                If paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then newMRow("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value Else newMRow("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                If paramMyAcSupCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then newMRow("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value Else newMRow("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcSupCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                If paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then newMRow("EInvoiceEligibleSubmitDateFrom") = DBNull.Value Else newMRow("EInvoiceEligibleSubmitDateFrom") = paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateFrom
                If paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then newMRow("EInvoiceEligibleSubmitDateTo") = DBNull.Value Else newMRow("EInvoiceEligibleSubmitDateTo") = paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateTo
                If paramMyAcSupCreditNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then newMRow("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value Else newMRow("EInvoiceEligibleScheduledSubmitDate") = paramMyAcSupCreditNoteM.EInvoiceEligibleScheduledSubmitDate
                If paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then newMRow("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value Else newMRow("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateFrom
                If paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then newMRow("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value Else newMRow("EInvoiceEligibleRequestRejectDateTo") = paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateTo
                If paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then newMRow("EInvoiceEligibleCancelDateFrom") = DBNull.Value Else newMRow("EInvoiceEligibleCancelDateFrom") = paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateFrom
                If paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then newMRow("EInvoiceEligibleCancelDateTo") = DBNull.Value Else newMRow("EInvoiceEligibleCancelDateTo") = paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateTo
                newMRow("IsConsolidatedEInvoice") = paramMyAcSupCreditNoteM.IsConsolidatedEInvoice
                newMRow("EInvoiceDocumentNumber_Consolidated") = paramMyAcSupCreditNoteM.EInvoiceDocumentNumber_Consolidated
                newMRow("EInvoiceRegName_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegName_Supplier
                newMRow("EInvoiceRegName_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegName_Buyer
                newMRow("EInvoiceRegTIN_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegTIN_Supplier
                newMRow("EInvoiceRegNumber_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegNumber_Supplier
                newMRow("EInvoiceSupplierIsMalaysian") = paramMyAcSupCreditNoteM.EInvoiceSupplierIsMalaysian
                newMRow("EInvoiceSupplierRegType") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegType
                newMRow("EInvoiceSupplierRegNumber_NRIC") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_NRIC
                newMRow("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT
                newMRow("EInvoiceSupplierRegNumber_BRN") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_BRN
                newMRow("EInvoiceSupplierRegNumber_ARMY") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_ARMY
                newMRow("EInvoiceRegSSTNumber_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegSSTNumber_Supplier
                newMRow("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                newMRow("EInvoiceRegEmail_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegEmail_Supplier
                newMRow("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcSupCreditNoteM.AcEInvoiceSupplierMSICID_Supplier
                newMRow("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                newMRow("EInvoiceRegTIN_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegTIN_Buyer
                newMRow("EInvoiceRegNumber_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegNumber_Buyer
                newMRow("EInvoiceBuyerIsMalaysian") = paramMyAcSupCreditNoteM.EInvoiceBuyerIsMalaysian
                newMRow("EInvoiceBuyerRegType") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegType
                newMRow("EInvoiceBuyerRegNumber_NRIC") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_NRIC
                newMRow("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT
                newMRow("EInvoiceBuyerRegNumber_BRN") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_BRN
                newMRow("EInvoiceBuyerRegNumber_ARMY") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_ARMY
                newMRow("EInvoiceRegSSTNumber_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegSSTNumber_Buyer
                newMRow("EInvoiceRegEmail_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegEmail_Buyer
                newMRow("EInvoiceAddressLine0_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressLine0_Supplier
                newMRow("EInvoiceAddressLine1_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressLine1_Supplier
                newMRow("EInvoiceAddressLine2_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressLine2_Supplier
                newMRow("EInvoiceAddressPostalZone_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressPostalZone_Supplier
                newMRow("EInvoiceAddressCityName_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressCityName_Supplier
                newMRow("AcEInvoiceAddressStateID_Supplier") = paramMyAcSupCreditNoteM.AcEInvoiceAddressStateID_Supplier
                newMRow("AcEInvoiceAddressCountryID_Supplier") = paramMyAcSupCreditNoteM.AcEInvoiceAddressCountryID_Supplier
                newMRow("EInvoiceAddressLine0_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressLine0_Buyer
                newMRow("EInvoiceAddressLine1_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressLine1_Buyer
                newMRow("EInvoiceAddressLine2_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressLine2_Buyer
                newMRow("EInvoiceAddressPostalZone_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressPostalZone_Buyer
                newMRow("EInvoiceAddressCityName_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressCityName_Buyer
                newMRow("AcEInvoiceAddressStateID_Buyer") = paramMyAcSupCreditNoteM.AcEInvoiceAddressStateID_Buyer
                newMRow("AcEInvoiceAddressCountryID_Buyer") = paramMyAcSupCreditNoteM.AcEInvoiceAddressCountryID_Buyer
                newMRow("EInvoiceRegContactNumber_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegContactNumber_Supplier
                newMRow("EInvoiceRegContactNumber_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegContactNumber_Buyer
                newMRow("EInvoiceVersion") = paramMyAcSupCreditNoteM.EInvoiceVersion
                newMRow("AcEInvoiceDocumentTypeID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentTypeID
                newMRow("EInvoiceDocumentNumber") = paramMyAcSupCreditNoteM.EInvoiceDocumentNumber
                newMRow("EInvoiceValidationUUID_Original") = paramMyAcSupCreditNoteM.EInvoiceValidationUUID_Original
                newMRow("EInvoiceCancelReason") = paramMyAcSupCreditNoteM.EInvoiceCancelReason
                ' EInvoiceDate is the document date at midnight. EInvoiceDateTime adds the clock
                ' time of the import.
                newMRow("EInvoiceDate") = paramMyAcSupCreditNoteM.EInvoiceDate
                newMRow("EInvoiceDateTime") = paramMyAcSupCreditNoteM.EInvoiceDateTime
                newMRow("EInvoiceIssuerDigitalSignature") = paramMyAcSupCreditNoteM.EInvoiceIssuerDigitalSignature
                newMRow("AcEInvoiceCurrencyID") = paramMyAcSupCreditNoteM.AcEInvoiceCurrencyID
                newMRow("EInvoiceCurrencyRate") = paramMyAcSupCreditNoteM.EInvoiceCurrencyRate
                newMRow("AcEInvoiceBillingFrequencyID") = paramMyAcSupCreditNoteM.AcEInvoiceBillingFrequencyID
                If paramMyAcSupCreditNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then newMRow("EInvoiceBillingPeriodStartDate") = DBNull.Value Else newMRow("EInvoiceBillingPeriodStartDate") = paramMyAcSupCreditNoteM.EInvoiceBillingPeriodStartDate
                If paramMyAcSupCreditNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then newMRow("EInvoiceBillingPeriodEndDate") = DBNull.Value Else newMRow("EInvoiceBillingPeriodEndDate") = paramMyAcSupCreditNoteM.EInvoiceBillingPeriodEndDate
                newMRow("AcEInvoiceItemTaxTypeID_Document") = paramMyAcSupCreditNoteM.AcEInvoiceItemTaxTypeID_Document
                newMRow("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcSupCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType
                newMRow("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcSupCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                newMRow("EInvoiceDocumentTaxExemptionDetails") = paramMyAcSupCreditNoteM.EInvoiceDocumentTaxExemptionDetails
                newMRow("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcSupCreditNoteM.EInvoiceDocumentAmountExemptedFromTax
                ' These are the e-invoice totals from DoCalculate: 75.00 excluding tax and 77.70
                ' including it in that method's example.
                newMRow("EInvoiceTotalExcludingTax") = paramMyAcSupCreditNoteM.EInvoiceTotalExcludingTax
                newMRow("EInvoiceTotalIncludingTax") = paramMyAcSupCreditNoteM.EInvoiceTotalIncludingTax
                newMRow("EInvoiceTotalNetAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalNetAmount
                newMRow("EInvoiceTotalDiscountValue") = paramMyAcSupCreditNoteM.EInvoiceTotalDiscountValue
                newMRow("EInvoiceTotalFeeChargeAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalFeeChargeAmount
                newMRow("EInvoiceTotalTaxAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalTaxAmount
                newMRow("EInvoiceTotalPayableAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalPayableAmount
                newMRow("EInvoiceRoundingAmount") = paramMyAcSupCreditNoteM.EInvoiceRoundingAmount
                newMRow("AcEInvoicePaymentModeID") = paramMyAcSupCreditNoteM.AcEInvoicePaymentModeID
                newMRow("EInvoiceSupplierBankAccountNumber") = paramMyAcSupCreditNoteM.EInvoiceSupplierBankAccountNumber
                newMRow("EInvoicePaymentTerms") = paramMyAcSupCreditNoteM.EInvoicePaymentTerms
                newMRow("EInvoicePrePaymentAmount") = paramMyAcSupCreditNoteM.EInvoicePrePaymentAmount
                If paramMyAcSupCreditNoteM.EInvoicePrePaymentDate Is Nothing Then newMRow("EInvoicePrePaymentDate") = DBNull.Value Else newMRow("EInvoicePrePaymentDate") = paramMyAcSupCreditNoteM.EInvoicePrePaymentDate
                If paramMyAcSupCreditNoteM.EInvoicePrePaymentDateTime Is Nothing Then newMRow("EInvoicePrePaymentDateTime") = DBNull.Value Else newMRow("EInvoicePrePaymentDateTime") = paramMyAcSupCreditNoteM.EInvoicePrePaymentDateTime
                newMRow("EInvoicePrePaymentReferenceNumber") = paramMyAcSupCreditNoteM.EInvoicePrePaymentReferenceNumber
                newMRow("EInvoiceBillReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceBillReferenceNumber
                newMRow("EInvoiceIsShippingRecipientApplicable") = paramMyAcSupCreditNoteM.EInvoiceIsShippingRecipientApplicable
                newMRow("EInvoiceIsBillingSameAsShipping") = paramMyAcSupCreditNoteM.EInvoiceIsBillingSameAsShipping
                newMRow("EInvoiceShippingRecipientName") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientName
                newMRow("EInvoiceShippingRecipientAddressLine0") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine0
                newMRow("EInvoiceShippingRecipientAddressLine1") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine1
                newMRow("EInvoiceShippingRecipientAddressLine2") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine2
                newMRow("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressPostalZone
                newMRow("EInvoiceShippingRecipientAddressCityName") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressCityName
                newMRow("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcSupCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                newMRow("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcSupCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                newMRow("EInvoiceShippingRecipientTIN") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientTIN
                newMRow("EInvoiceShippingRecipientRegNumber") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber
                newMRow("EInvoiceShippingRecipientIsMalaysian") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientIsMalaysian
                newMRow("EInvoiceShippingRecipientRegType") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegType
                newMRow("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                newMRow("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                newMRow("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN
                newMRow("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                newMRow("EInvoiceCustomsFormReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceCustomsFormReferenceNumber
                newMRow("EInvoiceIncoterms") = paramMyAcSupCreditNoteM.EInvoiceIncoterms
                newMRow("EInvoiceFreeTradeAgreement") = paramMyAcSupCreditNoteM.EInvoiceFreeTradeAgreement
                newMRow("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcSupCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                newMRow("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                newMRow("EInvoiceAdditionalDiscountAmount") = paramMyAcSupCreditNoteM.EInvoiceAdditionalDiscountAmount
                newMRow("EInvoiceAdditionalFeeAmount") = paramMyAcSupCreditNoteM.EInvoiceAdditionalFeeAmount
                newMRow("EInvoiceOtherChargesIsEnabled") = paramMyAcSupCreditNoteM.EInvoiceOtherChargesIsEnabled
                newMRow("EInvoiceOtherChargesAmount") = paramMyAcSupCreditNoteM.EInvoiceOtherChargesAmount
                newMRow("EInvoiceOtherChargesReason") = paramMyAcSupCreditNoteM.EInvoiceOtherChargesReason
                newMRow("EInvoiceSubmissionUUID") = paramMyAcSupCreditNoteM.EInvoiceSubmissionUUID
                newMRow("EInvoiceValidationUUID") = paramMyAcSupCreditNoteM.EInvoiceValidationUUID
                If paramMyAcSupCreditNoteM.EInvoiceValidationDateTime Is Nothing Then newMRow("EInvoiceValidationDateTime") = DBNull.Value Else newMRow("EInvoiceValidationDateTime") = paramMyAcSupCreditNoteM.EInvoiceValidationDateTime
                If paramMyAcSupCreditNoteM.EInvoiceValidationDate Is Nothing Then newMRow("EInvoiceValidationDate") = DBNull.Value Else newMRow("EInvoiceValidationDate") = paramMyAcSupCreditNoteM.EInvoiceValidationDate
                newMRow("EInvoiceValidationLink") = paramMyAcSupCreditNoteM.EInvoiceValidationLink
                newMRow("EInvoiceSubmissionDocumentUUID") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentUUID
                newMRow("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                newMRow("EInvoiceSubmissionDocumentIsRejected") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentIsRejected
                newMRow("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                newMRow("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                newMRow("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                newMRow("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestDate Is Nothing Then newMRow("EInvoiceSubmissionRequestDate") = DBNull.Value Else newMRow("EInvoiceSubmissionRequestDate") = paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestDate
                newMRow("EInvoiceSubmissionRequestBy") = paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestBy
                newMRow("EInvoiceSubmissionRequestBody") = paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestBody
                If paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseDate Is Nothing Then newMRow("EInvoiceSubmissionResponseDate") = DBNull.Value Else newMRow("EInvoiceSubmissionResponseDate") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseDate
                newMRow("EInvoiceSubmissionResponseBy") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseBy
                newMRow("EInvoiceSubmissionResponseBody") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseBody
                newMRow("EInvoiceSubmissionResponseIsError") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseIsError
                newMRow("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                newMRow("EInvoiceSubmissionResponseErrorCode") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorCode
                newMRow("EInvoiceSubmissionResponseErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorMessage
                newMRow("EInvoiceSubmissionResponseErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorTarget
                newMRow("EInvoiceSubmissionResponseErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then newMRow("EInvoiceGetSubmissionRequestDate") = DBNull.Value Else newMRow("EInvoiceGetSubmissionRequestDate") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestDate
                newMRow("EInvoiceGetSubmissionRequestBy") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestBy
                newMRow("EInvoiceGetSubmissionRequestBody") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestBody
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then newMRow("EInvoiceGetSubmissionResponseDate") = DBNull.Value Else newMRow("EInvoiceGetSubmissionResponseDate") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseDate
                newMRow("EInvoiceGetSubmissionResponseBy") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseBy
                newMRow("EInvoiceGetSubmissionResponseBody") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseBody
                newMRow("EInvoiceGetSubmissionResponseIsError") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseIsError
                newMRow("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                newMRow("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorCode
                newMRow("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage
                newMRow("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget
                newMRow("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails
                newMRow("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                newMRow("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then newMRow("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value Else newMRow("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                newMRow("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus
                newMRow("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                newMRow("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                newMRow("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                newMRow("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                newMRow("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                newMRow("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                newMRow("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                newMRow("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                newMRow("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                newMRow("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then newMRow("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value Else newMRow("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then newMRow("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value Else newMRow("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then newMRow("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value Else newMRow("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                newMRow("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                newMRow("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                newMRow("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                newMRow("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                newMRow("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then newMRow("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value Else newMRow("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then newMRow("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value Else newMRow("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                newMRow("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                newMRow("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcSupCreditNoteM.EInvoiceCancelRequestDate Is Nothing Then newMRow("EInvoiceCancelRequestDate") = DBNull.Value Else newMRow("EInvoiceCancelRequestDate") = paramMyAcSupCreditNoteM.EInvoiceCancelRequestDate
                newMRow("EInvoiceCancelRequestBy") = paramMyAcSupCreditNoteM.EInvoiceCancelRequestBy
                newMRow("EInvoiceCancelRequestBody") = paramMyAcSupCreditNoteM.EInvoiceCancelRequestBody
                If paramMyAcSupCreditNoteM.EInvoiceCancelResponseDate Is Nothing Then newMRow("EInvoiceCancelResponseDate") = DBNull.Value Else newMRow("EInvoiceCancelResponseDate") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseDate
                newMRow("EInvoiceCancelResponseBy") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseBy
                newMRow("EInvoiceCancelResponseBody") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseBody
                newMRow("EInvoiceCancelResponseIsError") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseIsError
                newMRow("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                newMRow("EInvoiceCancelResponseErrorCode") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorCode
                newMRow("EInvoiceCancelResponseErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorMessage
                newMRow("EInvoiceCancelResponseErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorTarget
                newMRow("EInvoiceCancelResponseErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorDetails
                newMRow("EInvoiceProcessStamp") = paramMyAcSupCreditNoteM.EInvoiceProcessStamp
                newMRow("EInvoiceProcessName") = paramMyAcSupCreditNoteM.EInvoiceProcessName
                newMRow("EInvoiceProcessBy") = paramMyAcSupCreditNoteM.EInvoiceProcessBy
                If paramMyAcSupCreditNoteM.EInvoiceProcessStartDate Is Nothing Then newMRow("EInvoiceProcessStartDate") = DBNull.Value Else newMRow("EInvoiceProcessStartDate") = paramMyAcSupCreditNoteM.EInvoiceProcessStartDate
                If paramMyAcSupCreditNoteM.EInvoiceProcessEndDate Is Nothing Then newMRow("EInvoiceProcessEndDate") = DBNull.Value Else newMRow("EInvoiceProcessEndDate") = paramMyAcSupCreditNoteM.EInvoiceProcessEndDate
                newMRow("EInvoiceProcessLog") = paramMyAcSupCreditNoteM.EInvoiceProcessLog
                newMRow("EInvoiceSEPSelfServiceUrl") = paramMyAcSupCreditNoteM.EInvoiceSEPSelfServiceUrl
                newMRow("EInvoiceMatchType") = paramMyAcSupCreditNoteM.EInvoiceMatchType
                newMRow("EInvoiceMatchDocumentNo") = paramMyAcSupCreditNoteM.EInvoiceMatchDocumentNo
                newMRow("EInvoiceMatchReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceMatchReferenceNumber
                newMRow("DocumentItemAdvanceCostAmount") = paramMyAcSupCreditNoteM.DocumentItemAdvanceCostAmount
                newMRow("DocumentItemLocalAdvanceCostAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalAdvanceCostAmount
                newMRow("AdvanceCostCalculationMethod") = paramMyAcSupCreditNoteM.AdvanceCostCalculationMethod

                ' Rows added through Rows.Add are in the Added state, which is what makes Update
                ' issue INSERTs for them.
                mySOM.Rows.Add(newMRow)

                ' One row is added for each line model, in list order, so the line with ItemNo 1
                ' is added first.
                For Each DD As SmartAcc.DynaMod.Models.AcSupCreditNoteD In paramMyAcSupCreditNoteD
                    Dim newDRow As DataRow = mySOD.NewRow
                    ' The line key is the GUID text made by DoCalculate. A new one is made each
                    ' time a document is built.
                    newDRow("AcSupCreditNoteDID") = DD.AcSupCreditNoteDID
                    newDRow("AcSupCreditNoteMID") = DD.AcSupCreditNoteMID
                    newDRow("ItemNo") = DD.ItemNo
                    newDRow("ItemDisplaySeq") = DD.ItemDisplaySeq
                    newDRow("AcCompanyID") = DD.AcCompanyID
                    newDRow("AcStockID") = DD.AcStockID
                    newDRow("AcStockUOMID") = DD.AcStockUOMID
                    newDRow("ItemUnitPrice") = DD.ItemUnitPrice
                    newDRow("ItemQuantity") = DD.ItemQuantity
                    newDRow("ItemGrossTotal") = DD.ItemGrossTotal
                    ' Reference fields that may be Nothing are mapped to DBNull.Value, while
                    ' numeric fields are assigned directly.
                    newDRow("ItemDiscountType") = If(DD.ItemDiscountType Is Nothing, DBNull.Value, DD.ItemDiscountType)
                    newDRow("ItemDiscountAmount") = DD.ItemDiscountAmount
                    newDRow("ItemTaxInput") = DD.ItemTaxInput
                    newDRow("ItemTaxAmount") = DD.ItemTaxAmount
                    newDRow("ItemTotalPrice") = DD.ItemTotalPrice
                    newDRow("ItemCurrencyRate") = DD.ItemCurrencyRate
                    newDRow("ItemLocalGrossTotal") = DD.ItemLocalGrossTotal
                    newDRow("ItemLocalDiscountAmount") = DD.ItemLocalDiscountAmount
                    newDRow("ItemLocalTaxAmount") = DD.ItemLocalTaxAmount
                    newDRow("ItemLocalTotalPrice") = DD.ItemLocalTotalPrice
                    ' ItemRemark1 comes from ToString in DoCalculate, so for rows built there it
                    ' is a string and the DBNull branch is not taken.
                    newDRow("ItemRemark1") = If(DD.ItemRemark1 Is Nothing, DBNull.Value, DD.ItemRemark1)
                    newDRow("ItemRemark2") = If(DD.ItemRemark2 Is Nothing, DBNull.Value, DD.ItemRemark2)
                    newDRow("MatchIsActive") = DD.MatchIsActive
                    newDRow("MatchType") = If(DD.MatchType Is Nothing, DBNull.Value, DD.MatchType)
                    ' MatchDocumentNo holds the sheet's Document Number Orig text, which likewise
                    ' comes from ToString.
                    newDRow("MatchDocumentNo") = If(DD.MatchDocumentNo Is Nothing, DBNull.Value, DD.MatchDocumentNo)
                    newDRow("MatchItemNo") = DD.MatchItemNo
                    newDRow("SupplierSKU") = DD.SupplierSKU
                    newDRow("CreateBy") = If(DD.CreateBy Is Nothing, DBNull.Value, DD.CreateBy)
                    ' DoCalculate sets both CreateDate and EditDate, so .Value is read only when a
                    ' value is present. Nothing would be written as DBNull.
                    newDRow("CreateDate") = If(DD.CreateDate Is Nothing, DBNull.Value, DD.CreateDate.Value)
                    newDRow("EditBy") = If(DD.EditBy Is Nothing, DBNull.Value, DD.EditBy)
                    newDRow("EditDate") = If(DD.EditDate Is Nothing, DBNull.Value, DD.EditDate.Value)
                    newDRow("Stamp") = DD.Stamp
                    ' The line location is the company-setting location that DoCalculate assigned.
                    newDRow("AcLocationID") = DD.AcLocationID
                    newDRow("AcTaxID") = If(DD.AcTaxID Is Nothing, DBNull.Value, DD.AcTaxID)
                    newDRow("ItemIsGSTInclusive") = DD.ItemIsGSTInclusive
                    newDRow("ItemIsCapitalGoods") = DD.ItemIsCapitalGoods
                    newDRow("ItemGSTPercent") = DD.ItemGSTPercent
                    newDRow("ItemUnitPriceInput") = DD.ItemUnitPriceInput
                    newDRow("ItemUnitPriceWithGST") = DD.ItemUnitPriceWithGST
                    newDRow("ItemUnitPriceWithoutGST") = DD.ItemUnitPriceWithoutGST
                    newDRow("ItemGrossTotalWithGST") = DD.ItemGrossTotalWithGST
                    newDRow("ItemGrossTotalWithoutGST") = DD.ItemGrossTotalWithoutGST
                    newDRow("ItemDiscountAmountWithGST") = DD.ItemDiscountAmountWithGST
                    newDRow("ItemDiscountAmountWithoutGST") = DD.ItemDiscountAmountWithoutGST
                    newDRow("ItemTotalPriceWithGST") = DD.ItemTotalPriceWithGST
                    newDRow("ItemTotalPriceWithoutGST") = DD.ItemTotalPriceWithoutGST
                    newDRow("ItemGSTAmount") = DD.ItemGSTAmount
                    newDRow("ItemLocalGSTAmount") = DD.ItemLocalGSTAmount
                    newDRow("ItemLocalGrossTotalWithGST") = DD.ItemLocalGrossTotalWithGST
                    newDRow("ItemLocalGrossTotalWithoutGST") = DD.ItemLocalGrossTotalWithoutGST
                    newDRow("ItemLocalDiscountAmountWithGST") = DD.ItemLocalDiscountAmountWithGST
                    newDRow("ItemLocalDiscountAmountWithoutGST") = DD.ItemLocalDiscountAmountWithoutGST
                    newDRow("ItemLocalTotalPriceWithGST") = DD.ItemLocalTotalPriceWithGST
                    newDRow("ItemLocalTotalPriceWithoutGST") = DD.ItemLocalTotalPriceWithoutGST
                    newDRow("AccountNoItem") = DD.AccountNoItem
                    newDRow("AccountNoGST") = DD.AccountNoGST
                    newDRow("AcAccountDepartmentID") = DD.AcAccountDepartmentID
                    newDRow("AcAccountJobID") = DD.AcAccountJobID
                    newDRow("ItemGSTAdjustmentAmount") = DD.ItemGSTAdjustmentAmount
                    newDRow("ItemGSTSystemAmount") = DD.ItemGSTSystemAmount
                    newDRow("ItemLocalGSTAdjustmentAmount") = DD.ItemLocalGSTAdjustmentAmount
                    newDRow("ItemLocalGSTSystemAmount") = DD.ItemLocalGSTSystemAmount
                    newDRow("AccountNoDeferredGST") = DD.AccountNoDeferredGST
                    newDRow("AcTariffID") = If(DD.AcTariffID Is Nothing, DBNull.Value, DD.AcTariffID)
                    newDRow("StockBarcode") = If(DD.StockBarcode Is Nothing, DBNull.Value, DD.StockBarcode)
                    newDRow("ItemRemark3") = If(DD.ItemRemark3 Is Nothing, DBNull.Value, DD.ItemRemark3)
                    newDRow("AcEInvoiceItemClassificationID") = If(DD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, DD.AcEInvoiceItemClassificationID)
                    newDRow("EInvoiceItemDescription") = DD.EInvoiceItemDescription
                    newDRow("EInvoiceItemUnitPrice") = DD.EInvoiceItemUnitPrice
                    newDRow("AcEInvoiceItemTaxTypeID") = DD.AcEInvoiceItemTaxTypeID
                    newDRow("EInvoiceItemTaxRate") = DD.EInvoiceItemTaxRate
                    newDRow("EInvoiceItemTaxAmount") = DD.EInvoiceItemTaxAmount
                    newDRow("EInvoiceItemTaxExemptionDetails") = If(DD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, DD.EInvoiceItemTaxExemptionDetails)
                    newDRow("EInvoiceItemAmountExemptedFromTax") = DD.EInvoiceItemAmountExemptedFromTax
                    newDRow("EInvoiceItemSubTotal") = DD.EInvoiceItemSubTotal
                    newDRow("EInvoiceItemTotalExcludingTax") = DD.EInvoiceItemTotalExcludingTax
                    newDRow("EInvoiceItemQuantity") = DD.EInvoiceItemQuantity
                    newDRow("EInvoiceItemMeasurement") = If(DD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, DD.EInvoiceItemMeasurement)
                    newDRow("EInvoiceItemDiscountRate") = DD.EInvoiceItemDiscountRate
                    newDRow("EInvoiceItemDiscountAmount") = DD.EInvoiceItemDiscountAmount
                    newDRow("EInvoiceItemFeeChargeRate") = DD.EInvoiceItemFeeChargeRate
                    newDRow("EInvoiceItemFeeChargeAmount") = DD.EInvoiceItemFeeChargeAmount
                    newDRow("EInvoiceItemProductTariffCode") = If(DD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, DD.EInvoiceItemProductTariffCode)
                    newDRow("AcEInvoiceItemOriginCountryID") = If(DD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, DD.AcEInvoiceItemOriginCountryID)
                    newDRow("ItemAdvanceCostAmount") = DD.ItemAdvanceCostAmount
                    newDRow("ItemLocalAdvanceCostAmount") = DD.ItemLocalAdvanceCostAmount
                    mySOD.Rows.Add(newDRow)
                Next

                'for update data using dataAdapter
                conn.Open()
                ' If anything throws before Commit, disposing the transaction at the end of this
                ' Using rolls it back, and neither table keeps the new rows.
                Using trans As SqlTransaction = conn.BeginTransaction()
                    ' The command builder gives its generated INSERT commands the SelectCommand's
                    ' connection and transaction, so setting the transaction here is what puts
                    ' both Updates inside trans.
                    adapterM.SelectCommand.Transaction = trans
                    adapterD.SelectCommand.Transaction = trans
                    ' The header row is inserted before the line rows.
                    adapterM.Update(mySOM)
                    ' The header and the lines are inserted in one transaction. A failure while
                    ' inserting the lines therefore leaves no header row in the database.
                    adapterD.Update(mySOD)
                    ' After Commit, the header and its lines are stored together. The outer Using
                    ' then closes the connection.
                    trans.Commit()
                End Using
            End Using

            isSuccess = True
        Catch ex As Exception
            paramError = ex.Message
            isSuccess = False

        End Try

        Return isSuccess
    End Function

    ''' <summary>
    ''' Runs the posting procedure for one saved credit note on its own connection. Any failure
    ''' returns False with paramError set.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcSupCreditNoteM As SmartAcc.DynaMod.Models.AcSupCreditNoteM, ByRef paramError As String) As Boolean
        Dim isSuccess As Boolean = False
        Try
            Using conn As New SqlConnection(myDBConnection.DBConnectionString)
                ' Opened here because ExecuteNonQuery needs an open connection, unlike Fill, which
                ' opens one itself.
                conn.Open()

                ' CommandTimeout is in seconds, so posting may run up to 600 s, ten minutes,
                ' before SqlClient gives up; the default is 30 s.
                Dim cmd As SqlCommand = New SqlCommand("EXEC pfPostSupCreditNoteEInvoice @AcSupCreditNoteMID", conn) With {.CommandType = CommandType.Text, .CommandTimeout = 600}
                ' The ID is sent as a parameter, not spliced into the EXEC text.
                cmd.Parameters.AddWithValue("AcSupCreditNoteMID", paramMyAcSupCreditNoteM.AcSupCreditNoteMID)

                ' No transaction is opened here, so whether posting is all or nothing depends on
                ' the procedure itself.
                cmd.ExecuteNonQuery()

                ' The Using block would close and dispose the connection anyway. This Close only
                ' does it sooner and is skipped when ExecuteNonQuery throws.
                conn.Close()
            End Using

            isSuccess = True
        Catch ex As Exception
            ' The procedure's error text reaches the caller as paramError, and DoSyncData then
            ' throws it, which ends the run.
            paramError = ex.Message
            isSuccess = False

        End Try

        Return isSuccess
    End Function

    ''' <summary>
    ''' The names must match the sheet's header row. The letters in the comments record the layout,
    ''' but IsValidExcelColumns checks only that each name is present, not its position.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        ' l is the same list object as the field, not a copy, so adding to l fills
        ' FExpectedColumnList.
        Dim l As List(Of String) = FExpectedColumnList

        ' Clearing first keeps a second run on the same instance from listing each name twice.
        l.Clear()

        ' DoCalculate parses Document Date as yyyy-MM-dd text, so a different date layout fails
        ' there, after the column check has passed.
        l.Add("Document Date")                      '-0- , A
        l.Add("Document Number")                    '-1- , B
        ' Supplier ID values must also exist in the database, or the file is held back before
        ' import.
        l.Add("Supplier ID")                        '-2- , C
        ' Currency Rate must convert to a number. A rate of 0 sends the file to Error.
        l.Add("Currency Rate")                      '-3- , D
        l.Add("SEQ")                                '-4- , E   
        l.Add("Stock ID")                           '-5- , F
        l.Add("Item Remark 1")                      '-6- , G
        l.Add("Quantity")                           '-7- , H
        l.Add("UOM ID")                             '-8- , I
        l.Add("Unit Price")                         '-9- , J
        l.Add("Discount")                           '-10- , K
        l.Add("Amount")                             '-11- , L
        ' Location ID values are looked up before import, and the value is stored on the header
        ' only.
        l.Add("Location ID")                         '-12- , M
        l.Add("Classification")                               '-13- , N
        l.Add("Supplier Name")
        l.Add("Document Reference")
        l.Add("Document Remark")
        ' TaxAmt is read per line as an amount and added on top of the line total.
        l.Add("TaxAmt")
        ' Document Number Orig ends up as each line's MatchDocumentNo.
        l.Add("Document Number Orig")

    End Sub
    ''' <summary>
    ''' Returns True only when every expected name is a column of the first table, and collects the
    ''' names that are missing. Any exception returns False with whatever was collected so far.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim isSuccess As Boolean = False

        Try

            ' Counts the names this call found missing. With two missing names it is 2, and the
            ' result is False.
            Dim iCountColumnNotFound As Integer = 0

            ' Missing names are reported in the order of the expected list, not the order of the
            ' sheet.
            For Each sExpectedCoulmns As String In FExpectedColumnList

                ' IndexOf returns -1 for a name the table lacks. When the dataset is Nothing or
                ' has no table, Tables(0) throws and the Catch below takes over.
                If dsExcelImported.Tables(0).Columns.IndexOf(sExpectedCoulmns) < 0 Then
                    iCountColumnNotFound += 1
                    paramColumnsNotFound.Add(sExpectedCoulmns)
                End If
            Next


            If iCountColumnNotFound = 0 Then
                isSuccess = True
            Else
                isSuccess = False
            End If

        Catch ex As Exception

            ' The exception itself is dropped, so the caller sees only False and whatever names
            ' were collected before it.
            isSuccess = False
        End Try

        Return isSuccess
    End Function
End Class
