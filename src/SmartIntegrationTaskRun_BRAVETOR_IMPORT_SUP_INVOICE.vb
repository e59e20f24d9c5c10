' Imports supplier invoices from spreadsheet files in ImportPath into the AcSupInvoiceM and
' AcSupInvoiceD tables, one invoice for each distinct Document Number, and posts each invoice
' after saving it. DoSyncData takes every file through column, location, supplier and tax checks.
' For each new document it then calls DoCalculate to build the header and lines, DoSaveToDatabase
' to insert them in one transaction, and DoPostingTransaction to run the posting procedure, always
' in that order. DoCalculate reports bad values back through the isHasError and ErrorMsg fields.
' isMoveToError decides whether a finished file goes to the Error subfolder or to Processed.
Imports ValbeRo.EldeNix.DynaMod
Imports ValbeRo.EldeNix.DynaMod.Models
Imports DxDateLib
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text

''' <summary>
''' Per-pass state is kept in instance fields. DoSyncData rebuilds the connection and the expected
''' column list at the start of each pass. The three error fields carry results from DoCalculate and
''' from the row-level tax checks back to the file loop, which reads and resets them between
''' documents and between files.
''' </summary>
Public Class SmartIntegrationTaskRun_BRAVETOR_IMPORT_SUP_INVOICE : Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Replaced at the start of every DoSyncData pass. This class never opens it itself;
    ''' SmartCompanySystemSetting and AcSupplier receive it. DoSaveToDatabase declares a local
    ''' connection with the same name, which hides this field inside that method, so saving never
    ''' uses this connection.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Holds the column names that IsValidExcelColumns requires of every sheet, in the order in
    ''' which missing names are reported. DoInit_ExpectedColumnList fills it at the start of each
    ''' DoSyncData pass, before the first file is read.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' DoCalculate sets this when a document carries a value it cannot use: a zero currency rate,
    ''' or a date or amount that fails with a format, cast or overflow exception. DoSyncData tests
    ''' it right after each DoCalculate call, logs ErrorMsg, then clears both fields so that the
    ''' next document starts clean.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' Text that goes with isHasError. It only has meaning while isHasError is True, and the caller
    ''' empties it at the same moment it clears the flag.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Flag for the whole file. Once any row fails a tax rule, or DoCalculate rejects a document,
    ''' the file is sent to Error after all of its documents have been tried. Documents from the
    ''' same file that were saved before or after that point stay in the database. The flag is reset
    ''' after the move and at the start of each pass.
    ''' </summary>
    Private isMoveToError As Boolean = False


    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' Only sets AcIntegrationTaskMID to the IntegrationTaskEnum member shown. No connection,
    ''' settings or column list is prepared until DoSyncData runs.
    ''' </summary>
    Public Sub New()
        AcIntegrationTaskMID = IntegrationTaskEnum.SYLANOR_IMPORT_SUP_INVOICE

    End Sub

    ''' <summary>
    ''' Runs one pass over the import folder. For each file it normalises the header names and trims
    ''' the text cells. It then checks the columns, then locations and suppliers against the
    ''' database, then the tax fields row by row, and finally imports each distinct document that is
    ''' not already in the database. A file with wrong columns goes to Error. A file with an unknown
    ''' location or supplier stays where it is. Every other file goes to Error or Processed
    ''' depending on isMoveToError.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' These flags are shared with DoCalculate and with the row checks. A previous pass that
        ' ended in the outer Catch can leave isMoveToError or isHasError set. Clearing them here
        ' keeps the first file of this pass from being marked by that earlier failure.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        Dim SyncStartDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim RecordCount As Integer = 0
        Dim isHasSkipped As Boolean = False
        Dim SkippedLogMessage As String = String.Empty
        Dim CountRecordInserted As Integer = 0
        Dim CountRecordUpdated As Integer = 0
        Dim CountRecordDeleted As Integer = 0

        'dont remove next line
        DoInit_ExpectedColumnList()

        ' A new class-level connection is made for each pass from the current connection string.
        ' Only the settings object and the supplier lookups in DoCalculate receive it; saving and
        ' posting each open their own connection.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        ' Company settings and the e-invoice client are created once per pass and handed to
        ' DoCalculate for every document. DoCalculate takes accounts, addresses, registration data
        ' and the e-invoice start date from the settings. From the client it reads only
        ' EInvoiceVersion.
        Dim myPurchaseSetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try
            Dim isHasError_DoImportCertification As Boolean = False

            Dim mySmartIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            Dim FileProcessedCount As Integer = 0
            Dim TotalFileCount As Integer = 0

            Dim inFolder As String = Me.ImportPath
            Dim inFilename As String = Me.FileFormatFileName
            ' Error and Processed are subfolders of the import folder. The search below looks only
            ' at the top folder, so files already moved into either subfolder are never picked up
            ' again.
            Dim errFolder As String = System.IO.Path.Combine(inFolder, "Error")
            Dim DanFolder As String = System.IO.Path.Combine(inFolder, "Processed")

            ' FileFormatFileName is passed as the search pattern and may contain wildcards.
            ' Array.Sort then puts the full paths in string order, so on every pass the files are
            ' handled in the same name order, and one file is finished before the next one starts.
            Dim files() As String = Directory.GetFiles(inFolder, inFilename, SearchOption.TopDirectoryOnly)
            Array.Sort(files)
            TotalFileCount = files.Length

            ' The master bar counts files, not documents. It advances once for each file before
            ' the file is read, so a file that later fails its checks still moves the bar forward.
            pbarMaster.Properties.Maximum = TotalFileCount
            pbarMaster.Position = 0

            For Each XlsFileName As String In files
                ' SyncStatus starts each file as Success. The location and supplier checks set it
                ' to Failed and then test it to decide whether to skip the file. Without this
                ' reset, one failed file would make every later file in the pass look failed at
                ' those checks.
                Me.SyncStatus = SyncStatusEnum.Success
                Dim isFileHasSkipped As Boolean = False
                FileProcessedCount += 1
                RecordCount += 1

                Me.lblProgress.Text = $"Processing file: {XlsFileName} [{FileProcessedCount.ToString("n0")}/{TotalFileCount.ToString("n0")} files]"
                DoAddLog(Me.lblProgress.Text)
                pbarMaster.Position += 1
                ' The whole import runs on the calling thread. DoEvents lets the label, the log
                ' and the bar repaint between steps, and the same call follows most log writes
                ' below.
                Application.DoEvents()

                Dim logBuilder As New StringBuilder
                Dim myExcel As New SmartExcelLib
                ' The code accepts a DatasetForProcessing that is Nothing or has no tables: the
                ' normalising block is then skipped. IsValidExcelColumns fails inside its own
                ' Catch, so the file goes to Error with an empty list of missing columns.
                myExcel.DoImportFile(XlsFileName, True)
                Dim ds As DataSet = myExcel.DatasetForProcessing

                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then
                        Dim dt As DataTable = ds.Tables(0)

                        For Each column As DataColumn In dt.Columns
                            ' Header names are normalised before the column check runs. A
                            ' non-breaking space anywhere in a header, not only at its ends,
                            ' becomes an ordinary space, so a header typed as "Supplier" +
                            ' character 160 + "ID" still matches "Supplier ID".
                            column.ColumnName = column.ColumnName.Replace(ChrW(160), " ").Trim() ' remove non-breaking space (leading + trailing)
                        Next

                        ' Only these columns have their values trimmed. Numeric columns such as
                        ' Quantity, Unit Price and Amount keep their text as read.
                        Dim arrExcelColumns() As String = {"Document Number", "Supplier ID", "Supplier Name", "Document Reference", "Document Remark", "Stock ID", "Item Remark 1", "UOM ID", "Location ID", "Classification", "EInvoiceRefNumberCustom", "Tax", "Tax Type ID"}
                        ' Trimming happens before the distinct location and supplier lookups and
                        ' before documents are grouped. " L1" and "L1 " therefore collapse into
                        ' one value and one database call, and "INV1 " and "INV1" become one
                        ' document. DBNull cells are left untouched, so they keep reading as
                        ' blank.
                        For Each row As DataRow In dt.Rows
                            For Each colName In arrExcelColumns
                                If dt.Columns.Contains(colName) Then
                                    If Not IsDBNull(row.Item(colName)) Then
                                        row.Item(colName) = row.Item(colName).ToString.Trim() ' remove leading and trailing spaces
                                    End If
                                End If
                            Next
                        Next
                    End If
                End If

                Dim columnsNotFound As New List(Of String)
                ' A new list is made for each file, so the log for a rejected file names only the
                ' columns that this file lacks.
                If Not IsValidExcelColumns(ds, columnsNotFound) Then
                    'File Format Wrong
                    logBuilder.AppendLine()
                    ' The same text goes both to the on-screen log, through logBuilder, and to
                    ' SyncErrorLog. The missing names follow, one per line, in the order of the
                    ' expected list.
                    logBuilder.AppendLine($"Invalid File Format: {XlsFileName}{vbCrLf}Columns must exists for:")
                    Me.SyncErrorLog.AppendLine()
                    Me.SyncErrorLog.AppendLine($"Invalid File Format: {XlsFileName}{vbCrLf}Columns must exists for:")
                    For Each columnname As String In columnsNotFound
                        logBuilder.AppendLine($"{columnname}")
                        Me.SyncErrorLog.AppendLine($"{columnname}")
                    Next
                    DoAddLog(logBuilder.ToString)
                    ' Move file to error folder
                    If Not Directory.Exists(errFolder) Then
                        Directory.CreateDirectory(errFolder)
                    End If
                    Try
                        ' Copy with overwrite followed by Delete works as a move that replaces any
                        ' older file of the same name in Error. If the copy throws, the delete is
                        ' never tried and the file stays in the import folder, to be read again
                        ' next pass. The failure is only written to SyncErrorLog.
                        File.Copy(XlsFileName, System.IO.Path.Combine(errFolder, System.IO.Path.GetFileName(XlsFileName)), True)
                        File.Delete(XlsFileName)
                    Catch ex As Exception
                        Me.SyncErrorLog.AppendLine($"Failed to move file to {errFolder}. {ex.Message}")
                    End Try
                    Me.SyncStatus = SyncStatusEnum.Failed
                    ' isHasSkipped keeps this failure for the final status of the pass, because
                    ' the next file resets SyncStatus to Success.
                    isHasSkipped = True
                    Continue For
                End If

                ' Location ID mandatory validation
                ds.Tables(0).Columns.Add("LocationTrim", GetType(String), "TRIM([Location ID])")
                Dim uniqueLoc = New DataView(ds.Tables(0))
                uniqueLoc.RowFilter = "LocationTrim IS NOT NULL AND LocationTrim <> ''"
                Dim arrLocations() As String = {"Location ID"}
                ' ToTable with True returns only the distinct Location ID values, so each location
                ' is looked up once however many rows use it. For example, 40 rows spread over 2
                ' locations make 2 calls to IsLocationExists.
                Dim distinctLocs As DataTable = uniqueLoc.ToTable(True, arrLocations)

                Dim logLocation As New StringBuilder
                ' Every distinct location is checked even after one is found unknown. Each unknown
                ' ID is logged both on screen and in SyncErrorLog before the file is skipped.
                For Each rowLoc As DataRow In distinctLocs.Rows
                    Dim myLocationID As String = rowLoc.Item("Location ID").ToString()

                    If Not SmartIntegrationLib.IsLocationExists(myLocationID, myDBConnection) Then
                        DoAddLog($"Location ID: {myLocationID} not found.")
                        logLocation.AppendLine($"Location ID: {myLocationID} not found.")
                        Me.SyncErrorLog.AppendLine($"Location ID: {myLocationID} not found.")
                        Me.SyncStatus = SyncStatusEnum.Failed
                    End If
                Next

                ' An unknown location stops this file without moving it; the unknown IDs go to
                ' SyncErrorLog. The file stays in the import folder and is read again on the next
                ' pass. Every distinct location is checked first, so the log names all unknown IDs
                ' at once.
                If Me.SyncStatus = SyncStatusEnum.Failed Then
                    isHasSkipped = True
                    Continue For
                End If

                ' Supplier ID mandatory validation
                ds.Tables(0).Columns.Add("SupplierTrim", GetType(String), "TRIM([Supplier ID])")
                Dim uniqueSupp = New DataView(ds.Tables(0))
                uniqueSupp.RowFilter = "SupplierTrim IS NOT NULL AND SupplierTrim <> ''"
                Dim arrSuppliers() As String = {"Supplier ID"}
                Dim distinctSupps As DataTable = uniqueSupp.ToTable(True, arrSuppliers)

                Dim logSupplier As New StringBuilder
                For Each rowSupp As DataRow In distinctSupps.Rows
                    Dim mySupplierID As String = rowSupp.Item("Supplier ID").ToString()

                    If Not SmartIntegrationLib.IsSupplierExists(mySupplierID, myDBConnection) Then
                        DoAddLog($"Supplier ID: {mySupplierID} not found.")
                        logSupplier.AppendLine($"Supplier ID: {mySupplierID} not found.")
                        Me.SyncErrorLog.AppendLine($"Supplier ID: {mySupplierID} not found.")
                        Me.SyncStatus = SyncStatusEnum.Failed
                    End If
                Next

                ' An unknown supplier leaves the file in the import folder without moving it, just
                ' like an unknown location. The file is read again on the next pass, and it
                ' imports once every supplier it names exists.
                If Me.SyncStatus = SyncStatusEnum.Failed Then
                    isHasSkipped = True
                    Continue For
                End If

                ' Tax Type ID valid in AcEInvoiceItemTaxType (one query per distinct value)
                Dim distinctTaxTypes As New List(Of String)
                ' distinctTaxTypes, despite its name, collects the Document Number of every row
                ' that fails a tax rule, and the import loop skips those documents entirely.
                ' invalidTaxTypes holds the mapped Tax Type IDs that
                ' IsExists_AcEInvoiceItemTaxTypeID rejected.
                Dim invalidTaxTypes As New List(Of String)
                ' The lookup of Tax Type IDs runs only when the column exists. When it does not,
                ' invalidTaxTypes stays empty, and the row rules below cannot fail on an unknown
                ' type.
                If Not ds.Tables(0).Columns.Contains("Tax Type ID") Then
                    DoAddLog($"{"Tax Type ID"} column not found. Defaulting to {"06"}.")
                Else
                    Dim uniqueTaxTypes As New DataView(ds.Tables(0))
                    Dim arrTaxTypes() As String = {"Tax Type ID"}
                    ' Distinct raw values are taken first, so the database is queried once for
                    ' each distinct Tax Type ID cell value rather than once for each row.
                    Dim distinctTaxTypeDt As DataTable = uniqueTaxTypes.ToTable(True, arrTaxTypes)
                    For Each row As DataRow In distinctTaxTypeDt.Rows
                        ' Blank cells are never looked up. The same mapping,
                        ' GetEInvoiceItemTaxTypeIDFromRow, produces both the ID checked here and
                        ' the ID compared in the row rules below, so the two always agree on its
                        ' form.
                        If SmartIntegrationLib.IsExcelValueKeyedIn(row, "Tax Type ID") Then
                            Dim taxTypeId As String = SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(row, "Tax Type ID")
                            ' An ID already found invalid is not queried again. This matters when
                            ' two different raw cell values map to the same ID. IDs that passed
                            ' are not remembered, so such a repeat is queried again.
                            If Not invalidTaxTypes.Contains(taxTypeId) Then
                                If Not SmartIntegrationLib.IsExists_AcEInvoiceItemTaxTypeID(taxTypeId, myDBConnection) Then
                                    invalidTaxTypes.Add(taxTypeId)
                                End If
                            End If
                        End If
                    Next
                End If
                ' rowNum is raised before it is used, so the first data row is reported as row 2,
                ' matching a sheet whose row 1 holds the headers. The tenth data row is reported
                ' as row 11.
                Dim rowNum As Integer = 1
                Dim hasTaxValidationError As Boolean = False
                ' Every row is checked and every failing row is logged, even when its document
                ' already failed on an earlier row, so the log shows all tax problems of a file at
                ' once.
                For Each row As DataRow In ds.Tables(0).Rows
                    rowNum += 1
                    ' Each rule below uses only these three keyed-in flags, the mapped Tax Type ID
                    ' and the invalid list; the numeric TaxAmt value itself is not checked here.
                    Dim taxIsKeyedIn As Boolean = SmartIntegrationLib.IsExcelValueKeyedIn(row, "Tax")
                    Dim taxTypeIsKeyedIn As Boolean = SmartIntegrationLib.IsExcelValueKeyedIn(row, "Tax Type ID")
                    Dim taxAmtIsKeyedIn As Boolean = SmartIntegrationLib.IsExcelValueKeyedIn(row, "TaxAmt")
                    Dim taxTypeId As String = SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(row, "Tax Type ID")
                    ' This is the same trimmed text the document list below is built from, so the
                    ' skip test in the import loop compares like with like.
                    Dim docNo As String = row.Item("Document Number").ToString()
                    Dim taxError As String = String.Empty
                    ' The rules are tried in order, and only the first match is reported for a
                    ' row. A keyed-in Tax outside the accepted list fails the first rule whatever
                    ' else is set. Tax and Tax Type ID keyed in with TaxAmt blank fails the third.
                    ' TaxAmt keyed in with Tax blank fails the fourth. Only Tax Type ID keyed in,
                    ' TaxAmt blank and a taxable type fails the fifth. A row with all three blank
                    ' passes.
                    If taxIsKeyedIn AndAlso Not SmartIntegrationLib.IsAllowedImportTaxID(row.Item("Tax").ToString()) Then
                        taxError = $"Tax ({row.Item("Tax").ToString().Trim}) is not an accepted tax code. Accepted codes are {SmartIntegrationLib.GetAllowedImportTaxIDDisplayList()}."
                    ElseIf taxTypeIsKeyedIn AndAlso invalidTaxTypes.Contains(taxTypeId) Then
                        taxError = $"{"Tax Type ID"} ({taxTypeId}) not found."
                    ElseIf taxIsKeyedIn AndAlso taxTypeIsKeyedIn AndAlso Not taxAmtIsKeyedIn Then
                        taxError = $"Tax ({row.Item("Tax").ToString()}) and {"Tax Type ID"} ({row.Item("Tax Type ID").ToString()}) are keyed in but TaxAmt is empty."
                    ElseIf taxAmtIsKeyedIn AndAlso (Not taxIsKeyedIn OrElse Not taxTypeIsKeyedIn) Then
                        taxError = $"TaxAmt ({row.Item("TaxAmt").ToString()}) is keyed in but Tax or {"Tax Type ID"} is empty."
                    ElseIf taxTypeIsKeyedIn AndAlso Not taxAmtIsKeyedIn AndAlso SmartIntegrationLib.IsTaxableEInvoiceItemTaxTypeID(taxTypeId) Then
                        taxError = $"{"Tax Type ID"} ({taxTypeId}) is a taxable type but TaxAmt is empty."
                    End If
                    ' A failing row marks its document for skipping and the whole file for Error.
                    ' Rows of other documents in the same file are still imported.
                    If taxError.Length > 0 Then
                        hasTaxValidationError = True
                        Dim errorLog As String = $"Row {rowNum.ToString()}, Document Number {docNo}: {taxError} Document skipped."
                        DoAddLog(errorLog)
                        Me.SyncErrorLog.AppendLine(errorLog)
                        If Not distinctTaxTypes.Contains(docNo) Then distinctTaxTypes.Add(docNo)
                        isMoveToError = True
                    End If
                Next

                ' Get distinct Document Number
                Dim documentNumbers As List(Of String) = ds.Tables(0).
                                            Rows.Cast(Of Object)().
                                            Select(Function(row) DirectCast(row, DataRow)).
                                            Select(Function(row) row.Field(Of String)("Document Number")).
                                            Distinct().
                                            ToList()

                ' The counter advances only for documents that reach the import.
                ' TotalDocumentNumberCount counts every distinct value, including a blank one and
                ' the tax-skipped ones, so the progress text can stop short of its total, for
                ' example at 3/5.
                Dim DocumentNumberProcessedCount As Integer = 0
                Dim TotalDocumentNumberCount As Integer = documentNumbers.Count

                ' Loop through each unique document number
                For Each strDocumentNumber As String In documentNumbers
                    ' Field(Of String) returns Nothing for a DBNull cell, and in VB a Nothing
                    ' string compares equal to String.Empty, so the first test alone catches both
                    ' cases. Rows without a document number are never imported, and nothing is
                    ' logged for them.
                    If strDocumentNumber = String.Empty Or IsNothing(strDocumentNumber) Then
                        Continue For
                    Else

                        ' --- DYNAMIC SKIP CHECK ---
                        ' If this doc had a tax validation error, skip all its rows.
                        If distinctTaxTypes.Contains(strDocumentNumber) Then
                            ' A tax-skipped document neither advances DocumentNumberProcessedCount
                            ' nor sets isHasSkipped here. Its effect on the file comes only
                            ' through isMoveToError, which was set when the row failed.
                            DoAddLog($"Record skipped due to tax validation error: {strDocumentNumber}")
                            Application.DoEvents()
                            Continue For
                        Else
                            DocumentNumberProcessedCount = DocumentNumberProcessedCount + 1
                            Me.lblProgress.Text = $"Processing document: {strDocumentNumber} [{DocumentNumberProcessedCount.ToString("n0")}/{TotalDocumentNumberCount.ToString("n0")} documents]"
                            DoAddLog(Me.lblProgress.Text)
                            Application.DoEvents()


                            ' An existing document is skipped, not updated, and it does not mark
                            ' the file, so a file whose documents all exist already still moves to
                            ' Processed. Because of this, a file left in place by an earlier pass
                            ' can be read again without inserting its saved documents a second
                            ' time.
                            If Not SmartIntegrationLib.IsExists_AcSupInvoiceMID(strDocumentNumber, myDBConnection) Then
                                'not found

                                DoAddLog($"Creating New Document: {strDocumentNumber}")
                                Application.DoEvents()

                                ' The header and detail views share one filter, built by SymeTra
                                ' with the document number bound as a parameter, so both select
                                ' exactly this document's rows.
                                Dim dv = New DataView(ds.Tables(0))
                                Dim sqlHDFilter As New SymeTra("[Document Number] = @DocumentNumber#s")
                                sqlHDFilter.SetParameter("DocumentNumber", strDocumentNumber, True)
                                dv.RowFilter = sqlHDFilter.GenerateScript(False)

                                Dim arrColumnNames() As String
                                'master
                                arrColumnNames = New String() {"Document Date", "Document Number", "Supplier ID", "Supplier Name", "Document Reference", "Document Remark", "Location ID", "Currency Rate", "EInvoiceRefNumberCustom"}
                                Dim dtHeader As DataTable = dv.ToTable(False, arrColumnNames)

                                ' Remove duplicate rows with identical values in selected columns
                                Dim distinctHeader = dtHeader.AsEnumerable() _
                                                        .GroupBy(Function(row) New With {
                                                            Key .AcSupInvoiceMID = row("Document Number"),
                                                            Key .DocumentDate = row("Document Date")
                                                                }) _
                                                        .Select(Function(grp) grp.First())

                                ' Rows are grouped by Document Number and Document Date only, and
                                ' the first row of each group is kept. Lines that repeat the same
                                ' date fold into one header, and any differences between them in
                                ' Supplier ID, Location ID, Currency Rate or remarks give way to
                                ' the first line's values. Two different dates leave two rows, and
                                ' the document is skipped below.
                                dtHeader = distinctHeader.CopyToDataTable()

                                ' Example: INV1 on three lines all dated 01/02 gives one header
                                ' row and is imported. If one line reads 02/02 there are two rows
                                ' and INV1 is skipped. The skip sets isFileHasSkipped, so the file
                                ' is copied to Processed but also left in the import folder. On
                                ' the next pass its other, already saved documents are skipped as
                                ' existing.
                                If dtHeader.Rows.Count > 1 Then

                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    DoAddLog($"Record skipped due to Duplicate AcSupInvoiceMID within the Excel: {strDocumentNumber}")
                                    DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                    Application.DoEvents()
                                    isHasSkipped = True
                                    isFileHasSkipped = True
                                    Continue For
                                Else
                                    ' dtHeader has exactly one row here: more than one was
                                    ' rejected above, and the document came from the table, so at
                                    ' least one exists. This loop therefore runs once for each
                                    ' document.
                                    For Each headerRow As DataRow In dtHeader.Rows
                                        Dim SupInvoiceMIDString As String = headerRow.Item("Document Date").ToString
                                        Dim SupplierIDString As String = headerRow.Item("Supplier ID").ToString
                                        ' The term is fixed at CASH for this log line. DoCalculate
                                        ' puts the same value on the header, and DoSaveToDatabase
                                        ' falls back to it as well.
                                        Dim AcTermID As String = "CASH"
                                        Dim DocumentReference As String = headerRow.Item("Document Reference").ToString
                                        Dim DocumentRemark As String = headerRow.Item("Document Remark").ToString

                                        DoAddLog($"Document Date: {SupInvoiceMIDString}")
                                        DoAddLog($"Supplier ID : {SupplierIDString}")
                                        DoAddLog($"AcTerm ID : {AcTermID}") 'debugging
                                        DoAddLog($"Document Reference : {DocumentReference}")
                                        DoAddLog($"Document Remark : {DocumentRemark}")
                                        Application.DoEvents()

                                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                        ' detail
                                        Dim dvDetail = New DataView(ds.Tables(0))
                                        ' The detail view keeps every sheet line of the document,
                                        ' including the lines folded into the header above, so
                                        ' each sheet line becomes one invoice line in DoCalculate.
                                        dvDetail.RowFilter = sqlHDFilter.GenerateScript(False)

                                        Dim arrColumnNameList As New List(Of String)
                                        ' Only these columns reach DoCalculate as lines. Any other
                                        ' column in the sheet, SEQ included, is dropped here, and
                                        ' Tax Type ID is added only when the sheet has it.
                                        arrColumnNameList.AddRange(New String() {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "Tax", "TaxAmt", "Amount", "Classification"})
                                        If ds.Tables(0).Columns.Contains("Tax Type ID") Then
                                            arrColumnNameList.Add("Tax Type ID")
                                        End If
                                        Dim arrColumnNames_Detail As String() = arrColumnNameList.ToArray()
                                        Dim dtDetail As DataTable = dvDetail.ToTable(False, arrColumnNames_Detail) 'to populate item list

                                        Dim ItemNoCount As Integer = 0
                                        ' This loop only logs each line; DoCalculate reads the
                                        ' same rows again. The log therefore shows the raw
                                        ' Quantity before a value of 0 or less is raised to 1.
                                        ' Convert.ToDecimal here throws on text that is not a
                                        ' number; its message is logged, and DoCalculate fails
                                        ' the document on it.
                                        For Each detailRow As DataRow In dtDetail.Rows
                                            ItemNoCount = ItemNoCount + 1

                                            ' StockID and UomId are never read from the row in
                                            ' this loop, so these two log lines always show blank.
                                            ' DoCalculate reads the real Stock ID and UOM ID.
                                            Dim StockID As String = String.Empty '"000"
                                            Dim UomId As String = String.Empty '"UNIT"
                                            Dim ItemRemark1 As String = detailRow.Item("Item Remark 1").ToString
                                            ' These defaults match DoCalculate's: Quantity 1 and
                                            ' every amount 0, used when a cell is empty. Tax,
                                            ' Classification and the mapped Tax Type ID are read
                                            ' as text and cannot fail here.
                                            Dim Quantity As Decimal = 1D
                                            Dim Price As Decimal = 0D
                                            Dim Discount As Decimal = 0D
                                            Dim TaxID As String = detailRow.Item("Tax").ToString
                                            Dim TaxAmt As Decimal = 0D
                                            Dim Classification As String = detailRow.Item("Classification").ToString
                                            ' Tax Type ID: per-row override, falls back to hardcoded default (06)
                                            Dim TaxTypeID As String = SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(detailRow, "Tax Type ID")
                                            Dim Amount As Decimal = 0D


                                            ' All five conversions share one Try, so the first bad
                                            ' cell stops the rest for this row. With Quantity
                                            ' "abc", Unit Price, Discount and Amount are logged as
                                            ' 0 even though the sheet has values. TaxAmt is
                                            ' converted first, so the others cannot affect it.
                                            Try
                                            If Not String.IsNullOrEmpty(detailRow.Item("TaxAmt").ToString) Then
                                                TaxAmt = Convert.ToDecimal(detailRow.Item("TaxAmt"))
                                            End If

                                            If Not String.IsNullOrEmpty(detailRow.Item("Quantity").ToString) Then
                                                Quantity = Convert.ToDecimal(detailRow.Item("Quantity"))
                                            End If

                                            If Not String.IsNullOrEmpty(detailRow.Item("Unit Price").ToString) Then
                                                Price = Convert.ToDecimal(detailRow.Item("Unit Price"))
                                            End If

                                            If Not String.IsNullOrEmpty(detailRow.Item("Discount").ToString) Then
                                                Discount = Convert.ToDecimal(detailRow.Item("Discount"))
                                            End If

                                            If Not String.IsNullOrEmpty(detailRow.Item("Amount").ToString) Then
                                                Amount = Convert.ToDecimal(detailRow.Item("Amount"))
                                            End If
                                            Catch exLog As Exception
                                                ' Only the message is logged; the loop carries on to
                                                ' the next line. The same text makes DoCalculate
                                                ' throw again, and that failure is the one that
                                                ' rejects the document.
                                                DoAddLog(exLog.Message)
                                            End Try

                                            DoAddLog($"   Item No: {ItemNoCount.ToString()}")
                                            DoAddLog($"   Stock ID: {StockID}")
                                            DoAddLog($"   UOM ID: {UomId}")
                                            DoAddLog($"   Item Remark 1 : {ItemRemark1}") 'debugging
                                            ' N0 shows Quantity without decimals, so 2.5 appears
                                            ' rounded to a whole number in the log, while the
                                            ' invoice line keeps 2.5. The other amounts use two
                                            ' decimals.
                                            DoAddLog($"   Quantity : {Quantity.ToString("N0")}")
                                            DoAddLog($"   Unit Price : {Price.ToString("N2")}")
                                            DoAddLog($"   Discount : {Discount.ToString("N2")}")
                                            DoAddLog($"   Tax : {TaxID}")
                                            DoAddLog($"   Amount : {Amount.ToString("N2")}") 'debugging
                                            DoAddLog($"   Classification : {Classification}")
                                            DoAddLog($"   Tax Type ID : {TaxTypeID}")
                                            Application.DoEvents()

                                        Next

                                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                                        ' pass -> to object
                                        Dim myAcSupInvoiceM As New AcSupInvoiceM
                                        ' DoCalculate fills both through its ByRef parameters. If
                                        ' it returns early, both stay as these new, empty objects
                                        ' and are never saved.
                                        Dim myAcSupInvoiceD_List As New List(Of AcSupInvoiceD)
                                        Dim val As Boolean

                                        Dim calcErrorMsg As String = String.Empty
                                        ' DoCalculate reports problems in two ways. isHasError
                                        ' marks a bad value (a zero currency rate, or a date or
                                        ' amount that does not convert), which skips this document. A
                                        ' False result with calcErrorMsg marks an exception, which
                                        ' is thrown on below.
                                        val = DoCalculate(dtHeader, dtDetail, myAcSupInvoiceM, myAcSupInvoiceD_List, myPurchaseSetting, myEInvoiceApiClient, calcErrorMsg)

                                        ' This is checked before val because a zero currency rate
                                        ' returns False with calcErrorMsg still empty; throwing
                                        ' that empty message would end the pass. Exit For leaves
                                        ' the one-row header loop, so this document is not saved
                                        ' and the next document continues.
                                        If isHasError = True Then
                                            DoAddLog("----------------------------------------------------------------------------------------------------")
                                            DoAddLog($"{ErrorMsg}")
                                            Me.SyncErrorLog.AppendLine($"{strDocumentNumber}: {ErrorMsg}")

                                            DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                            ' Clearing here makes the two fields describe only the
                                            ' current document. The file-level outcome is kept in
                                            ' isMoveToError.
                                            isHasError = False
                                            ErrorMsg = ""
                                            isMoveToError = True
                                            Exit For
                                        End If

                                        ' A False result left at this point comes from an
                                        ' exception that DoCalculate did not treat as a bad value.
                                        ' The Throw ends the whole pass in the outer Catch and
                                        ' leaves this file in the import folder, unmoved.
                                        If val = False Then
                                            Throw New Exception(calcErrorMsg)
                                        End If

                                        Me.lblProgress.Text = $"Saving document: {strDocumentNumber}..."
                                        DoAddLog(Me.lblProgress.Text)
                                        Application.DoEvents()
                                        Dim saveError As String = String.Empty
                                        ' DoSaveToDatabase commits the header and its lines
                                        ' together or not at all. A failure stops the pass.
                                        ' Documents of this file saved earlier stay in the
                                        ' database, and the file stays in the import folder to be
                                        ' read again.
                                        If DoSaveToDatabase(myAcSupInvoiceM, myAcSupInvoiceD_List, saveError, dtHeader) = False Then
                                            Throw New Exception(saveError)
                                        End If

                                        Me.lblProgress.Text = $"Posting document: {strDocumentNumber}..."
                                        DoAddLog(Me.lblProgress.Text)
                                        Application.DoEvents()
                                        Dim postError As String = String.Empty
                                        ' Posting uses its own connection and runs after the
                                        ' insert has committed, so a posting failure leaves the
                                        ' document saved but unposted, and the pass stops here.
                                        If DoPostingTransaction(myAcSupInvoiceM, postError) = False Then
                                            Throw New Exception(postError)
                                        End If


                                    Next

                                End If


                            Else

                                DoAddLog(String.Format("Record skipped due to Document already exists: {0}", strDocumentNumber))
                                Application.DoEvents()
                            End If
                        End If
                    End If
                Next

                ' The destination is decided only after every document of the file has been tried.
                ' Documents already saved and posted from this file remain in the database even
                ' when the file goes to Error.
                If isMoveToError = True Then
                    isHasSkipped = True
                    If Not Directory.Exists(errFolder) Then
                        Directory.CreateDirectory(errFolder)
                    End If
                    Try
                        ' This is the same copy-then-delete move as for a file with wrong columns.
                        ' If the copy fails, the file stays in the import folder and the failure
                        ' is only logged.
                        File.Copy(XlsFileName, System.IO.Path.Combine(errFolder, System.IO.Path.GetFileName(XlsFileName)), True)
                        File.Delete(XlsFileName)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine($"Failed to move file to {errFolder}. {ex.Message}")
                    End Try
                    isMoveToError = False
                Else
                    If Not Directory.Exists(DanFolder) Then
                        Directory.CreateDirectory(DanFolder)
                    End If
                    Try
                        ' The copy always happens. The delete is skipped when a document with
                        ' conflicting header dates was skipped, so the original stays in the
                        ' import folder and is read again next pass, beside its copy in Processed.
                        File.Copy(XlsFileName, System.IO.Path.Combine(DanFolder, System.IO.Path.GetFileName(XlsFileName)), True)

                        If isFileHasSkipped = False Then
                            File.Delete(XlsFileName)
                        End If

                    Catch ex As Exception
                        ' A failed copy marks the pass Failed, but the file's documents are
                        ' already saved, and the original stays in the import folder for the next
                        ' pass.
                        DoAddLog(ex.Message)
                        SyncErrorLog.AppendLine($"Failed to move file to {DanFolder}. {ex.Message}")
                        Me.SyncStatus = SyncStatusEnum.Failed
                        isHasSkipped = True
                        Application.DoEvents()
                    End Try
                End If
            Next

            ' This replaces the SyncStatus left by the last file. A skipped duplicate-header
            ' document, or any file that failed its checks or went to Error, ends the pass as
            ' Failed.
            If isHasSkipped = False Then
                Me.lblProgress.Text = $"Process completed."
                Application.DoEvents()
                Me.SyncStatus = SyncStatusEnum.Success
            Else
                Me.lblProgress.Text = $"Process completed with errors."
                Me.SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Any exception thrown inside the file loop lands here and ends the pass. Later files
            ' are not touched in this pass, and the current file is neither moved nor deleted.
            ' Only the exception message is kept in SyncErrorLog.
            Me.lblProgress.Text = $"Process completed with errors."
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Builds one AcSupInvoiceM and its list of AcSupInvoiceD from the folded header row and the
    ''' document's sheet lines. Line totals come from the sheet's Amount and TaxAmt, not from
    ''' Quantity times Unit Price, and the header totals are sums of the rounded lines. The outputs
    ''' are assigned only when the whole build finishes. Returns True on success, and False on an
    ''' early exit or an exception.
    ''' </summary>
    Private Function DoCalculate(
        paramCusInvoiceM As DataTable,
        paramCusInvoiceD As DataTable,
        ByRef paramAcSupInvoiceM As AcSupInvoiceM,
        ByRef paramAcSupInvoiceD As List(Of AcSupInvoiceD),
        paramCompanySetting As SmartCompanySystemSetting,
        paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
        ByRef paramError As String) As Boolean

        Dim result As Boolean = False
        Dim myAcSupInvoiceM As AcSupInvoiceM
        Dim myAcSupInvoiceD As AcSupInvoiceD
        Dim myAcSupInvoiceD_List As List(Of AcSupInvoiceD)

        Dim mySetting As SmartCompanySystemSetting = paramCompanySetting
        ' Header and lines are all stamped as created and edited by SMART at the same CurrentDate,
        ' taken once per call, so every row of one document shares one timestamp.
        Dim sCurrentUserID As String = "SMART"

        Try
            Dim SupInvoiceMDate As DateTime
            Dim CurrentDate As DateTime = Now()
            Dim DateFormats As String() = {"d/M/yyyy", "d/MM/yyyy", "dd/M/yyyy", "dd/MM/yyyy"}

            ' When called from DoSyncData, paramCusInvoiceM holds exactly one row. Each row
            ' rebuilds the header and all lines from the same detail table and replaces the
            ' outputs.
            For Each row As DataRow In paramCusInvoiceM.Rows
                Dim myCompanyID As String = AcCompanyID
                Dim DocNo As String = row("Document Number").ToString()
                ' DateTime.Parse reads the cell text with the machine's current culture, so
                ' whether a day-month pair such as 03/04 means the third or the fourth month
                ' depends on that setting. The ParseExact step that follows only drops the time.
                SupInvoiceMDate = DateTime.Parse(row("Document Date").ToString())
                ' Formatting as dd/MM/yyyy and parsing back with the fixed formats keeps only day,
                ' month and year. A value carrying 14:30 becomes midnight of the same day. Text
                ' that Parse rejects throws and fails the document.
                SupInvoiceMDate = DateTime.ParseExact(SupInvoiceMDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture).Trim(), DateFormats, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AllowWhiteSpaces)
                Dim LocationID As String = row("Location ID").ToString()
                Dim SupplierID As String = row("Supplier ID").ToString()
                Dim AcTermID As String = "CASH" 'debugging
                Dim DocumentReference As String = row("Document Reference").ToString()
                Dim DocumentRemark As String = row("Document Remark").ToString()
                ' The text is converted by VB rules. An empty or non-numeric cell throws and fails
                ' the document, so only a value that reads as 0 reaches the zero
                ' check below. Negative rates pass.
                Dim CurrencyRate As Decimal = row("Currency Rate").ToString()
                ' Stored later as the customs form reference. It is the only e-invoice field in
                ' the header that is read from the sheet.
                Dim EInvoiceRefNumberCustom As String = row("EInvoiceRefNumberCustom").ToString()

                ' Check if document has more than one Tax Type ID
                Dim hasMultipleTaxType As Boolean = False
                ' Every line's Tax Type ID is scanned, but only the first line's value becomes the
                ' type at document level. Mixing types only writes this log line and never fails
                ' the document.
                Dim firstTaxTypeId As String = SmartIntegrationLib.GetDocumentEInvoiceItemTaxTypeID(paramCusInvoiceD, "Tax Type ID", hasMultipleTaxType)
                If hasMultipleTaxType Then
                    DoAddLog($"Document {DocNo} has more than one {"Tax Type ID"}. Document level Tax Type set to {firstTaxTypeId} from the first line.")
                End If

                ' A zero rate jumps to the label at the end of the function, past Return, so the
                ' function returns the default False with paramError untouched and no outputs
                ' assigned. Example: a Currency Rate cell of 0 or 0.00 lands here, while -1 passes
                ' and is used as the rate.
                If CurrencyRate = 0 Then
                    isHasError = True
                    ErrorMsg = "Currency Rate cannot be 0. Import failed."
                    GoTo ExitUpdateModuleAccessGroup
                End If

                ' myRemarks is only declared here; the header remarks come from the sheet's
                ' Document Reference and Document Remark columns.
                Dim myRemarks As String = String.Empty

                ' New objects are made for each header row, so nothing from a previous call or row
                ' leaks into this document.
                myAcSupInvoiceM = New AcSupInvoiceM
                myAcSupInvoiceD_List = New List(Of AcSupInvoiceD)

                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                ' The supplier record is loaded through the class-level connection. Its currency,
                ' its self-billed flag and, for self-billed suppliers, its registration and
                ' address data all feed the header.
                Dim mySupplier = New AcSupplier(SupplierID, myConnection)

                'Header
                myAcSupInvoiceM.AcSupInvoiceMID = DocNo
                myAcSupInvoiceM.AcSupplierID = SupplierID
                myAcSupInvoiceM.AcLocationID = LocationID
                ' The document date is the sheet date with its time removed, and the GST document
                ' date and the e-invoice start check below use the same value.
                myAcSupInvoiceM.DocumentDate = SupInvoiceMDate
                myAcSupInvoiceM.AcTermID = AcTermID

                myAcSupInvoiceM.SupplierDONumber = String.Empty
                ' The sheet's Document Number serves as the invoice key, as the supplier invoice
                ' number and, further down, as the e-invoice document number.
                myAcSupInvoiceM.SupplierInvoiceNumber = DocNo

                ' These totals start at zero and are replaced by sums over the lines once every
                ' line is built. The document discount type and amount stay empty and zero
                ' throughout.
                myAcSupInvoiceM.DocumentItemGrossTotal = 0D
                myAcSupInvoiceM.DocumentItemDiscountTotal = 0D
                myAcSupInvoiceM.DocumentItemTaxTotal = 0D
                myAcSupInvoiceM.DocumentItemTotalPrice = 0D
                myAcSupInvoiceM.DocumentDiscountType = String.Empty 'debugging
                myAcSupInvoiceM.DocumentDiscountAmount = 0D
                myAcSupInvoiceM.DocumentNetAmount = 0D
                myAcSupInvoiceM.DocumentCentBalance = 0D
                myAcSupInvoiceM.DocumentFinalAmount = 0D
                ' The currency comes from the supplier record, while the rate comes from the
                ' sheet. The same rate is copied to every line and to the e-invoice rate.
                myAcSupInvoiceM.AcCurrencyID = mySupplier.AcCurrencyID
                myAcSupInvoiceM.CurrencyRate = CurrencyRate
                myAcSupInvoiceM.DocumentLocalItemTaxTotal = 0D
                myAcSupInvoiceM.DocumentLocalItemTotalPrice = 0D
                myAcSupInvoiceM.DocumentLocalDiscountAmount = 0D
                myAcSupInvoiceM.DocumentLocalNetAmount = 0D
                myAcSupInvoiceM.DocumentLocalCentBalance = 0D
                myAcSupInvoiceM.DocumentLocalFinalAmount = 0D
                myAcSupInvoiceM.RefDocumentNo = DocumentReference 'debugging
                myAcSupInvoiceM.DocumentRemark = DocumentRemark 'debugging
                myAcSupInvoiceM.ExtraRemark1 = String.Empty
                myAcSupInvoiceM.ExtraRemark2 = String.Empty
                myAcSupInvoiceM.ExtraRemark3 = String.Empty
                myAcSupInvoiceM.ExtraRemark4 = String.Empty
                myAcSupInvoiceM.DocumentNote = String.Empty
                ' The document is created uncancelled, with Stamp at 0 and every GST option off;
                ' this import sets no GST values.
                myAcSupInvoiceM.IsCancel = "N"
                myAcSupInvoiceM.CreateBy = sCurrentUserID
                myAcSupInvoiceM.CreateDate = CurrentDate
                myAcSupInvoiceM.EditBy = sCurrentUserID
                myAcSupInvoiceM.EditDate = CurrentDate
                myAcSupInvoiceM.Stamp = 0
                myAcSupInvoiceM.DocumentIsGSTSelfBilled = "N"
                myAcSupInvoiceM.DocumentGSTSelfBilledApprovalNumber = String.Empty
                myAcSupInvoiceM.ImportDeclarationNumber = String.Empty

                myAcSupInvoiceM.AcCompanyID = myCompanyID 'GetType String
                myAcSupInvoiceM.IsEnableGST = "N" 'GetType String
                myAcSupInvoiceM.DocumentItemGrossTotalWithGST = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentItemGrossTotalWithoutGST = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentItemDiscountAmountWithGST = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentItemDiscountAmountWithoutGST = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentItemTotalPriceWithGST = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentItemTotalPriceWithoutGST = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentItemGSTAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentItemLocalGSTAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentLocalItemGrossTotal = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentLocalItemGrossTotalWithGST = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentLocalItemGrossTotalWithoutGST = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentLocalItemDiscountTotalWithGST = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = 0D 'GetType Decimal
                ' Every account, department and job field of the header comes from company
                ' settings; nothing in the sheet overrides them.
                myAcSupInvoiceM.AccountNoTrade = mySetting.AccountNoTradeCreditorControl 'GetType String
                myAcSupInvoiceM.AcAccountDepartmentID = mySetting.AcAccountDepartmentID 'GetType String
                myAcSupInvoiceM.AcAccountJobID = mySetting.AcAccountJobID 'GetType String
                myAcSupInvoiceM.AccountNoDiscount = mySetting.AccountNoSalesDiscount 'GetType String
                myAcSupInvoiceM.AccountNoTax = mySetting.AccountNoSalesTax 'GetType String
                myAcSupInvoiceM.DocumentItemGSTAdjustmentAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentItemGSTSystemAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentItemLocalGSTSystemAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.AcTaxIDDocumentDiscount = mySetting.AcTaxIDPurchaseStandardRate 'GetType String
                myAcSupInvoiceM.DocumentDiscountIsGSTInclusive = "Y" 'GetType String
                myAcSupInvoiceM.DocumentDiscountGSTPercent = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentDiscountGSTAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentLocalDiscountGSTAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentDiscountAmountWithGST = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentDiscountAmountWithoutGST = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentLocalDiscountAmountWithGST = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentLocalDiscountAmountWithoutGST = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentTotalGSTAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentTotalLocalGSTAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.AccountNoGSTForDiscount = mySetting.AccountNoGSTInputControl 'GetType String
                myAcSupInvoiceM.IsDeferredGST = "N" 'GetType String
                ' The GST document date is the same as the document date.
                myAcSupInvoiceM.GSTDocumentDate = SupInvoiceMDate 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.AcPurchaseGroupMID = "SYSTEM" 'GetType String
                myAcSupInvoiceM.DocumentItemGSTAdjustmentAmount_SRCA_C = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount_SRCA_C = 0D 'GetType Decimal
                myAcSupInvoiceM.SSTExemptionCertNumber = String.Empty 'GetType String
                myAcSupInvoiceM.IsEnableSVT = "N" 'GetType String
                myAcSupInvoiceM.IsEnableSLT = "N" 'GetType String

                ' The e-invoice flag depends on the document date read from the sheet, so two
                ' documents in the same file can get different values when the effective date
                ' falls between them.
                Dim isEInvoiceMYS_Effective As Boolean = mySetting.IsEInvoiceMYSEffective(SupInvoiceMDate)
                If isEInvoiceMYS_Effective = True Then
                    myAcSupInvoiceM.IsEnableEInvoiceMYS = "Y" 'GetType String
                Else
                    myAcSupInvoiceM.IsEnableEInvoiceMYS = "N" 'GetType String
                End If
                ' Every imported document starts in the Ready to Submit flow with empty status
                ' fields. All the submission, response, cancellation and process fields set below
                ' start blank, N or Nothing.
                myAcSupInvoiceM.AcEInvoiceDocumentFlowID = "Ready to Submit" 'GetType String
                myAcSupInvoiceM.AcEInvoiceDocumentStatusID = String.Empty  'GetType String
                myAcSupInvoiceM.AcEInvoiceDocumentOverallStatusID = String.Empty 'GetType String
                myAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceEligibleSubmitDateFrom = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceEligibleSubmitDateTo = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceEligibleScheduledSubmitDate = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceEligibleRequestRejectDateFrom = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceEligibleRequestRejectDateTo = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceEligibleCancelDateFrom = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceEligibleCancelDateTo = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.IsConsolidatedEInvoice = "N" 'GetType String
                myAcSupInvoiceM.EInvoiceDocumentNumber_Consolidated = Nothing 'GetType String

                ' Only an exact "N" makes the company's own settings the supplier party. Any other
                ' value, including an empty string, copies the supplier's own registration and
                ' address data from the supplier record.
                If mySupplier.EInvoiceIsSelfBilledSupplier = "N" Then
                    'my company
                    myAcSupInvoiceM.EInvoiceRegName_Supplier = mySetting.EInvoiceRegName 'GetType String
                    myAcSupInvoiceM.EInvoiceRegTIN_Supplier = mySetting.EInvoiceRegTIN 'GetType String
                    myAcSupInvoiceM.EInvoiceRegNumber_Supplier = mySetting.EInvoiceRegNumber 'GetType String

                    myAcSupInvoiceM.EInvoiceSupplierRegType = mySetting.EInvoiceRegType 'GetType String
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_NRIC = mySetting.EInvoiceRegNumber_NRIC 'GetType String
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_PASSPORT = mySetting.EInvoiceRegNumber_PASSPORT 'GetType String
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_BRN = mySetting.EInvoiceRegNumber_BRN 'GetType String
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_ARMY = mySetting.EInvoiceRegNumber_ARMY 'GetType String

                    myAcSupInvoiceM.EInvoiceRegEmail_Supplier = mySetting.EInvoiceRegEmail 'GetType String
                    myAcSupInvoiceM.AcEInvoiceSupplierMSICID_Supplier = mySetting.AcEInvoiceSupplierMSICID 'GetType String
                    myAcSupInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier = mySetting.EInvoiceRegBusinessActivityDescription 'GetType String
                    ' An empty SST or tourism number in the company settings is stored as NA. In
                    ' the self-billed branch below, the supplier's values are copied as they are,
                    ' even when empty.
                    If Not String.IsNullOrEmpty(mySetting.EInvoiceRegSSTNumber) Then 'NEW
                        myAcSupInvoiceM.EInvoiceRegSSTNumber_Supplier = mySetting.EInvoiceRegSSTNumber 'GetType String
                    Else
                        myAcSupInvoiceM.EInvoiceRegSSTNumber_Supplier = "NA"
                    End If
                    If Not String.IsNullOrEmpty(mySetting.EInvoiceRegTourismTaxRegNumber) Then 'NEW
                        myAcSupInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = mySetting.EInvoiceRegTourismTaxRegNumber 'GetType String
                    Else
                        myAcSupInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                    End If

                    myAcSupInvoiceM.EInvoiceAddressLine0_Supplier = mySetting.EInvoiceAddressLine0 'GetType String
                    myAcSupInvoiceM.EInvoiceAddressLine1_Supplier = mySetting.EInvoiceAddressLine1 'GetType String
                    myAcSupInvoiceM.EInvoiceAddressLine2_Supplier = mySetting.EInvoiceAddressLine2 'GetType String
                    myAcSupInvoiceM.EInvoiceAddressPostalZone_Supplier = mySetting.EInvoiceAddressPostalZone 'GetType String
                    myAcSupInvoiceM.EInvoiceAddressCityName_Supplier = mySetting.EInvoiceAddressCityName 'GetType String
                    myAcSupInvoiceM.AcEInvoiceAddressStateID_Supplier = mySetting.AcEInvoiceAddressStateID 'GetType String
                    myAcSupInvoiceM.AcEInvoiceAddressCountryID_Supplier = mySetting.AcEInvoiceAddressCountryID 'GetType String
                    myAcSupInvoiceM.EInvoiceRegContactNumber_Supplier = mySetting.EInvoiceRegContactNumber 'GetType String

                Else
                    'supplier
                    myAcSupInvoiceM.EInvoiceRegName_Supplier = mySupplier.EInvoiceRegName 'GetType String
                    myAcSupInvoiceM.EInvoiceRegTIN_Supplier = mySupplier.EInvoiceRegTIN 'GetType String
                    myAcSupInvoiceM.EInvoiceRegNumber_Supplier = mySupplier.EInvoiceRegNumber 'GetType String

                    myAcSupInvoiceM.EInvoiceSupplierRegType = mySupplier.EInvoiceRegType 'GetType String
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_NRIC = mySupplier.EInvoiceRegNumber_NRIC 'GetType String
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_PASSPORT = mySupplier.EInvoiceRegNumber_PASSPORT 'GetType String
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_BRN = mySupplier.EInvoiceRegNumber_BRN 'GetType String
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_ARMY = mySupplier.EInvoiceRegNumber_ARMY 'GetType String

                    myAcSupInvoiceM.EInvoiceRegEmail_Supplier = mySupplier.EInvoiceRegEmail 'GetType String
                    myAcSupInvoiceM.AcEInvoiceSupplierMSICID_Supplier = mySupplier.AcEInvoiceSupplierMSICID 'GetType String
                    myAcSupInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier = mySupplier.EInvoiceRegBusinessActivityDescription 'GetType String
                    myAcSupInvoiceM.EInvoiceRegSSTNumber_Supplier = mySupplier.EInvoiceRegSSTNumber 'GetType String
                    myAcSupInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = mySupplier.EInvoiceRegTourismTaxRegNumber 'GetType String
                    myAcSupInvoiceM.EInvoiceAddressLine0_Supplier = mySupplier.EInvoiceAddressLine0 'GetType String
                    myAcSupInvoiceM.EInvoiceAddressLine1_Supplier = mySupplier.EInvoiceAddressLine1 'GetType String
                    myAcSupInvoiceM.EInvoiceAddressLine2_Supplier = mySupplier.EInvoiceAddressLine2 'GetType String
                    myAcSupInvoiceM.EInvoiceAddressPostalZone_Supplier = mySupplier.EInvoiceAddressPostalZone 'GetType String
                    myAcSupInvoiceM.EInvoiceAddressCityName_Supplier = mySupplier.EInvoiceAddressCityName 'GetType String
                    myAcSupInvoiceM.AcEInvoiceAddressStateID_Supplier = mySupplier.AcEInvoiceAddressStateID 'GetType String
                    myAcSupInvoiceM.AcEInvoiceAddressCountryID_Supplier = mySupplier.AcEInvoiceAddressCountryID 'GetType String
                    myAcSupInvoiceM.EInvoiceRegContactNumber_Supplier = mySupplier.EInvoiceRegContactNumber 'GetType String

                End If

                '*************************************************************************************************************
                'buyer : my company

                myAcSupInvoiceM.EInvoiceRegName_Buyer = mySetting.EInvoiceRegName 'GetType String
                ' Follows the same "N" test as the supplier party fields, so the supplier's
                ' nationality always comes from the same source as the rest of the supplier party.
                myAcSupInvoiceM.EInvoiceSupplierIsMalaysian = If(mySupplier.EInvoiceIsSelfBilledSupplier = "N", mySetting.EInvoiceIsMalaysian, mySupplier.EInvoiceIsMalaysian) 'GetType String

                ' The buyer is always the company itself, taken from settings whatever the
                ' supplier flag. Only the buyer SST number gets the NA fallback.
                myAcSupInvoiceM.EInvoiceRegTIN_Buyer = mySetting.EInvoiceRegTIN 'GetType String
                myAcSupInvoiceM.EInvoiceRegNumber_Buyer = mySetting.EInvoiceRegNumber 'GetType String
                myAcSupInvoiceM.EInvoiceBuyerIsMalaysian = mySetting.EInvoiceIsMalaysian 'GetType String

                myAcSupInvoiceM.EInvoiceBuyerRegType = mySetting.EInvoiceRegType 'GetType String
                myAcSupInvoiceM.EInvoiceBuyerRegNumber_NRIC = mySetting.EInvoiceRegNumber_NRIC 'GetType String
                myAcSupInvoiceM.EInvoiceBuyerRegNumber_PASSPORT = mySetting.EInvoiceRegNumber_PASSPORT 'GetType String
                myAcSupInvoiceM.EInvoiceBuyerRegNumber_BRN = mySetting.EInvoiceRegNumber_BRN 'GetType String
                myAcSupInvoiceM.EInvoiceBuyerRegNumber_ARMY = mySetting.EInvoiceRegNumber_ARMY 'GetType String

                If Not String.IsNullOrEmpty(mySetting.EInvoiceRegSSTNumber) Then 'NEW
                    myAcSupInvoiceM.EInvoiceRegSSTNumber_Buyer = mySetting.EInvoiceRegSSTNumber 'GetType String
                Else
                    myAcSupInvoiceM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If

                myAcSupInvoiceM.EInvoiceRegEmail_Buyer = mySetting.EInvoiceRegEmail 'GetType String
                myAcSupInvoiceM.EInvoiceAddressLine0_Buyer = mySetting.EInvoiceAddressLine0 'GetType String
                myAcSupInvoiceM.EInvoiceAddressLine1_Buyer = mySetting.EInvoiceAddressLine1 'GetType String
                myAcSupInvoiceM.EInvoiceAddressLine2_Buyer = mySetting.EInvoiceAddressLine2 'GetType String
                myAcSupInvoiceM.EInvoiceAddressPostalZone_Buyer = mySetting.EInvoiceAddressPostalZone 'GetType String
                myAcSupInvoiceM.EInvoiceAddressCityName_Buyer = mySetting.EInvoiceAddressCityName 'GetType String

                myAcSupInvoiceM.AcEInvoiceAddressStateID_Buyer = mySetting.AcEInvoiceAddressStateID 'GetType String

                myAcSupInvoiceM.AcEInvoiceAddressCountryID_Buyer = mySetting.AcEInvoiceAddressCountryID 'GetType String
                myAcSupInvoiceM.EInvoiceRegContactNumber_Buyer = mySetting.EInvoiceRegContactNumber 'GetType String

                ' The version is the only value read from the e-invoice client.
                myAcSupInvoiceM.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion 'GetType String

                ' The document type is NA for suppliers marked "N" and 11 for every other
                ' supplier, the same split as the supplier party fields above.
                If mySupplier.EInvoiceIsSelfBilledSupplier = "N" Then 'NEW
                    myAcSupInvoiceM.AcEInvoiceDocumentTypeID = "NA" 'GetType String
                Else
                    myAcSupInvoiceM.AcEInvoiceDocumentTypeID = "11" 'GetType String
                End If

                ' The e-invoice document number reuses the invoice key, which is the sheet's
                ' Document Number.
                myAcSupInvoiceM.EInvoiceDocumentNumber = myAcSupInvoiceM.AcSupInvoiceMID 'GetType String
                myAcSupInvoiceM.EInvoiceValidationUUID_Original = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceCancelReason = String.Empty 'GetType String
                ' EInvoiceDate is the date of the run, not the document date, and EInvoiceDateTime
                ' adds the current hour, minute and second to it. A document dated weeks earlier
                ' still gets today's e-invoice date.
                myAcSupInvoiceM.EInvoiceDate = DateTime.Now.Date 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceDateTime = New DateTime(myAcSupInvoiceM.EInvoiceDate.Value.Year, myAcSupInvoiceM.EInvoiceDate.Value.Month, myAcSupInvoiceM.EInvoiceDate.Value.Day, Now.Hour, Now.Minute, Now.Second)
                myAcSupInvoiceM.EInvoiceIssuerDigitalSignature = String.Empty 'GetType String
                ' The e-invoice currency and rate repeat the header's supplier currency and sheet
                ' rate.
                myAcSupInvoiceM.AcEInvoiceCurrencyID = mySupplier.AcCurrencyID 'GetType String
                myAcSupInvoiceM.EInvoiceCurrencyRate = CurrencyRate 'GetType Decimal
                myAcSupInvoiceM.AcEInvoiceBillingFrequencyID = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceBillingPeriodStartDate = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceBillingPeriodEndDate = Nothing 'GetType Nullable(Of DateTime)

                ' Tax Type ID for document (from first line)
                myAcSupInvoiceM.AcEInvoiceItemTaxTypeID_Document = firstTaxTypeId 'GetType String
                ' The per-tax-type amounts and e-invoice totals are zeroed here, and some are set
                ' again after the lines are summed.
                myAcSupInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoiceDocumentTaxExemptionDetails = Nothing 'GetType String
                myAcSupInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoiceTotalExcludingTax = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoiceTotalIncludingTax = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoiceTotalNetAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoiceTotalDiscountValue = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoiceTotalFeeChargeAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoiceTotalTaxAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoiceTotalPayableAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoiceRoundingAmount = 0D 'GetType Decimal

                myAcSupInvoiceM.AcEInvoicePaymentModeID = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceSupplierBankAccountNumber = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoicePaymentTerms = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoicePrePaymentAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoicePrePaymentDate = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoicePrePaymentDateTime = Nothing  'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoicePrePaymentReferenceNumber = Nothing 'GetType String
                myAcSupInvoiceM.EInvoiceBillReferenceNumber = Nothing 'GetType String
                ' No separate shipping recipient is recorded: billing is marked the same as
                ' shipping, and the recipient fields hold empty text with fixed defaults for
                ' nationality and registration type.
                myAcSupInvoiceM.EInvoiceIsShippingRecipientApplicable = "N" 'GetType String
                myAcSupInvoiceM.EInvoiceIsBillingSameAsShipping = "Y" 'GetType String
                myAcSupInvoiceM.EInvoiceShippingRecipientName = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceShippingRecipientAddressLine0 = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceShippingRecipientAddressLine1 = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceShippingRecipientAddressLine2 = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceShippingRecipientAddressPostalZone = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceShippingRecipientAddressCityName = String.Empty 'GetType String
                myAcSupInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty 'GetType String
                myAcSupInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceShippingRecipientTIN = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceShippingRecipientRegNumber = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceShippingRecipientIsMalaysian = "Y" 'GetType String
                myAcSupInvoiceM.EInvoiceShippingRecipientRegType = "BRN" 'GetType String
                myAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty 'GetType String

                ' The customs form reference is the sheet's EInvoiceRefNumberCustom value, taken
                ' from the first line of the document.
                myAcSupInvoiceM.EInvoiceCustomsFormReferenceNumber = EInvoiceRefNumberCustom 'GetType String
                myAcSupInvoiceM.EInvoiceIncoterms = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceFreeTradeAgreement = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceAdditionalDiscountAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoiceAdditionalFeeAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoiceOtherChargesIsEnabled = "N" 'GetType String
                myAcSupInvoiceM.EInvoiceOtherChargesAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoiceOtherChargesReason = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceSubmissionUUID = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceValidationUUID = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceValidationDateTime = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceValidationDate = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceValidationLink = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceSubmissionDocumentUUID = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceSubmissionDocumentIsRejected = "N" 'GetType String
                myAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceSubmissionRequestDate = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceSubmissionRequestBy = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceSubmissionRequestBody = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceSubmissionResponseDate = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceSubmissionResponseBy = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceSubmissionResponseBody = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceSubmissionResponseIsError = "N" 'GetType String
                myAcSupInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceSubmissionResponseErrorCode = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceSubmissionResponseErrorMessage = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceSubmissionResponseErrorTarget = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceSubmissionResponseErrorDetails = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionRequestDate = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceGetSubmissionRequestBy = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionRequestBody = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseDate = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseBy = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseBody = Nothing 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseIsError = "N" 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorCode = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentCount = 0 'GetType Integer
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceCancelRequestDate = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceCancelRequestBy = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceCancelRequestBody = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceCancelResponseDate = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceCancelResponseBy = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceCancelResponseBody = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceCancelResponseIsError = "N" 'GetType String
                myAcSupInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceCancelResponseErrorCode = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceCancelResponseErrorMessage = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceCancelResponseErrorTarget = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceCancelResponseErrorDetails = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceProcessStamp = 0 'GetType Integer
                myAcSupInvoiceM.EInvoiceProcessName = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceProcessBy = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceProcessStartDate = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceProcessEndDate = Nothing 'GetType Nullable(Of DateTime)
                myAcSupInvoiceM.EInvoiceProcessLog = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceSEPSelfServiceUrl = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceMatchType = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceMatchDocumentNo = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceMatchReferenceNumber = String.Empty 'GetType String

                ' Advance cost is zero on the header and on every line, so the sums later also
                ' stay zero.
                myAcSupInvoiceM.DocumentItemAdvanceCostAmount = 0D
                myAcSupInvoiceM.DocumentItemLocalAdvanceCostAmount = 0D
                myAcSupInvoiceM.AdvanceCostCalculationMethod = String.Empty

                'Detail
                Dim RunningNo As Integer = 0
                ' Lines follow the order of the sheet rows. RunningNo starts at 1 and fills both
                ' ItemNo and ItemDisplaySeq, so a document with three lines gets 1, 2 and 3.
                For Each rowd As DataRow In paramCusInvoiceD.Rows
                    RunningNo = RunningNo + 1

                    ' A Stock ID of exactly "00" becomes empty, so the line carries no stock item.
                    ' " 00" was already trimmed to "00" and is cleared too, while "000" and "0"
                    ' keep their text.
                    Dim StockID As String = If(rowd.Item("Stock ID").ToString() = "00", String.Empty, rowd.Item("Stock ID").ToString()) '"000"
                    ' The UOM ID is taken as written. The e-invoice measurement below keeps at
                    ' most five characters of it.
                    Dim UomId As String = rowd.Item("UOM ID").ToString() '"UNIT"
                    Dim ItemRemark1 As String = rowd.Item("Item Remark 1").ToString 'debugging
                    Dim Quantity As Decimal = 1D
                    Dim Price As Decimal = 0D
                    Dim Amount As Decimal = 0D
                    Dim Discount As Decimal = 0D
                    Dim GSTInclusive As String = "N"
                    Dim Classification As String = rowd.Item("Classification").ToString
                    ' Tax Type ID: per-row override, falls back to hardcoded default (06)
                    Dim TaxTypeID As String = SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(rowd, "Tax Type ID")
                    Dim GSTInclusiveFlag As Integer = 0
                    Dim TaxAmt As Decimal = 0D
                    Dim Tax As String = rowd.Item("Tax").ToString

                    ' An empty cell keeps 1, and a cell of 0 or -3 is raised to 1, while 2.5 stays
                    ' 2.5. Quantity is stored on the line only and enters no total.
                    If Not String.IsNullOrEmpty(rowd.Item("Quantity").ToString) Then
                        Quantity = Convert.ToDecimal(rowd.Item("Quantity"))

                        ' --- Ensure Quantity is never 0 ---
                        If Quantity <= 0 Then
                            Quantity = 1D
                        End If

                    End If

                    ' Unit Price and Discount are stored as given but never change the totals. A
                    ' price of 10 with quantity 3 and an Amount of 25 still gives a line total of
                    ' 25.
                    If Not String.IsNullOrEmpty(rowd.Item("Unit Price").ToString) Then
                        Price = Convert.ToDecimal(rowd.Item("Unit Price"))
                    End If

                    If Not String.IsNullOrEmpty(rowd.Item("Discount").ToString) Then
                        Discount = Convert.ToDecimal(rowd.Item("Discount"))
                    End If

                    ' GSTInclusiveFlag is set to 0 above and never changes, so every line gets
                    ' "N".
                    If GSTInclusiveFlag = 0 Then
                        GSTInclusive = "N"
                    Else
                        GSTInclusive = "Y"
                    End If

                    ' Text that does not convert throws a format or cast exception, which the
                    ' Catch of this method turns into isHasError. The whole document is then
                    ' rejected, not just this line.
                    If Not String.IsNullOrEmpty(rowd.Item("TaxAmt").ToString) Then
                        TaxAmt = Convert.ToDecimal(rowd.Item("TaxAmt"))
                    End If

                    If Not String.IsNullOrEmpty(rowd.Item("Amount").ToString) Then
                        Amount = Convert.ToDecimal(rowd.Item("Amount"))
                    End If

                    myAcSupInvoiceD = New AcSupInvoiceD

                    ' Line keys are new GUID strings that have nothing to do with the sheet. Only
                    ' the header key comes from the sheet.
                    myAcSupInvoiceD.AcSupInvoiceDID = Guid.NewGuid.ToString()
                    myAcSupInvoiceD.AcSupInvoiceMID = myAcSupInvoiceM.AcSupInvoiceMID
                    myAcSupInvoiceD.ItemNo = RunningNo
                    myAcSupInvoiceD.ItemDisplaySeq = RunningNo
                    ' The company comes from the running task, not from the sheet.
                    myAcSupInvoiceD.AcCompanyID = myCompanyID ' Not from input
                    myAcSupInvoiceD.AcStockID = StockID
                    myAcSupInvoiceD.AcStockUOMID = UomId '"UNIT"
                    myAcSupInvoiceD.ItemUnitPrice = Price

                    myAcSupInvoiceD.ItemQuantity = Quantity
                    ' Gross total and total price are both the sheet's Amount rounded to two
                    ' places away from zero. 10.005 becomes 10.01, 10.004 becomes 10.00 and
                    ' -10.005 becomes -10.01.
                    myAcSupInvoiceD.ItemGrossTotal = Math.Round(Amount, 2, MidpointRounding.AwayFromZero)

                    ' The discount type receives the discount amount as text in the current
                    ' culture's number format, so a Discount of 5.5 is stored as its text form
                    ' rather than as a type code.
                    myAcSupInvoiceD.ItemDiscountType = CStr(Discount).ToString
                    myAcSupInvoiceD.ItemDiscountAmount = Discount
                    myAcSupInvoiceD.ItemTaxInput = String.Empty
                    ' The tax amount is the sheet's TaxAmt as given; no rate is applied, and it is
                    ' not rounded.
                    myAcSupInvoiceD.ItemTaxAmount = TaxAmt
                    myAcSupInvoiceD.ItemTotalPrice = Math.Round(Amount, 2, MidpointRounding.AwayFromZero)
                    ' Every line shares the header's rate, so all local amounts of one document
                    ' use the same rate.
                    myAcSupInvoiceD.ItemCurrencyRate = CurrencyRate
                    ' Local amounts multiply the already rounded foreign amount by the rate and
                    ' round again. A total of 10.01 at a rate of 4.35 gives 43.5435, stored as
                    ' 43.54.
                    myAcSupInvoiceD.ItemLocalGrossTotal = Math.Round(myAcSupInvoiceD.ItemGrossTotal * myAcSupInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    myAcSupInvoiceD.ItemLocalDiscountAmount = Math.Round(myAcSupInvoiceD.ItemDiscountAmount * myAcSupInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    myAcSupInvoiceD.ItemLocalTaxAmount = Math.Round(myAcSupInvoiceD.ItemTaxAmount * myAcSupInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    myAcSupInvoiceD.ItemLocalTotalPrice = Math.Round(myAcSupInvoiceD.ItemTotalPrice * myAcSupInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    ' The full remark is kept here; the e-invoice description below may be
                    ' shortened.
                    myAcSupInvoiceD.ItemRemark1 = ItemRemark1

                    myAcSupInvoiceD.ItemRemark2 = String.Empty 'GetType String
                    ' No line is matched to another document: matching is off, with empty
                    ' references and item 0.
                    myAcSupInvoiceD.MatchIsActive = "N" 'GetType String
                    myAcSupInvoiceD.MatchType = String.Empty 'GetType String
                    myAcSupInvoiceD.MatchDocumentNo = String.Empty 'GetType String
                    myAcSupInvoiceD.MatchItemNo = 0 'GetType Integer
                    myAcSupInvoiceD.SupplierSKU = String.Empty 'GetType String
                    myAcSupInvoiceD.CreateBy = sCurrentUserID 'GetType String
                    myAcSupInvoiceD.CreateDate = CurrentDate 'GetType Nullable(Of DateTime)
                    myAcSupInvoiceD.EditBy = sCurrentUserID 'GetType String
                    myAcSupInvoiceD.EditDate = CurrentDate 'GetType Nullable(Of DateTime)
                    myAcSupInvoiceD.Stamp = 0 'GetType Integer
                    ' The line location comes from company settings, while the header location
                    ' comes from the sheet's Location ID, so the two can differ.
                    myAcSupInvoiceD.AcLocationID = mySetting.AcLocationID 'GetType String
                    ' The Tax cell text is stored as the tax ID without any mapping. When it is
                    ' keyed in, the row checks in DoSyncData have already limited it to the
                    ' accepted codes.
                    myAcSupInvoiceD.AcTaxID = Tax
                    myAcSupInvoiceD.ItemIsGSTInclusive = GSTInclusive 'GetType String
                    myAcSupInvoiceD.ItemIsCapitalGoods = "N" 'GetType String
                    myAcSupInvoiceD.ItemGSTPercent = 0D 'GetType Decimal
                    ' No tax-inclusive split is made. Unit price, gross and discount amounts are
                    ' copied unchanged into both their with-tax and without-tax versions.
                    myAcSupInvoiceD.ItemUnitPriceInput = myAcSupInvoiceD.ItemUnitPrice 'GetType Decimal   'data
                    myAcSupInvoiceD.ItemUnitPriceWithGST = myAcSupInvoiceD.ItemUnitPrice 'GetType Decimal
                    myAcSupInvoiceD.ItemUnitPriceWithoutGST = myAcSupInvoiceD.ItemUnitPrice 'GetType Decimal
                    myAcSupInvoiceD.ItemGrossTotalWithGST = myAcSupInvoiceD.ItemGrossTotal 'GetType Decimal
                    myAcSupInvoiceD.ItemGrossTotalWithoutGST = myAcSupInvoiceD.ItemGrossTotal 'GetType Decimal
                    myAcSupInvoiceD.ItemDiscountAmountWithGST = myAcSupInvoiceD.ItemDiscountAmount 'GetType Decimal
                    myAcSupInvoiceD.ItemDiscountAmountWithoutGST = myAcSupInvoiceD.ItemDiscountAmount 'GetType Decimal
                    ' Only the total with tax adds TaxAmt. 100.00 plus 6.00 gives 106.00, while
                    ' the total without tax stays 100.00.
                    myAcSupInvoiceD.ItemTotalPriceWithGST = Math.Round(myAcSupInvoiceD.ItemTotalPrice + TaxAmt, 2, MidpointRounding.AwayFromZero) 'GetType Decimal
                    myAcSupInvoiceD.ItemTotalPriceWithoutGST = myAcSupInvoiceD.ItemTotalPrice 'GetType Decimal
                    myAcSupInvoiceD.ItemGSTAmount = TaxAmt 'GetType Decimal  'NEW
                    ' The local tax is TaxAmt times the rate, rounded to two places: 6.00 at 4.2
                    ' gives 25.20.
                    myAcSupInvoiceD.ItemLocalGSTAmount = Math.Round(TaxAmt * myAcSupInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero) 'GetType Decimal  'NEW
                    ' Each local with-tax and without-tax figure is its own foreign figure times
                    ' the rate, rounded separately, the same way as the local amounts above.
                    myAcSupInvoiceD.ItemLocalGrossTotalWithGST = Math.Round(myAcSupInvoiceD.ItemGrossTotalWithGST * myAcSupInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    myAcSupInvoiceD.ItemLocalGrossTotalWithoutGST = Math.Round(myAcSupInvoiceD.ItemGrossTotalWithoutGST * myAcSupInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    myAcSupInvoiceD.ItemLocalDiscountAmountWithGST = Math.Round(myAcSupInvoiceD.ItemDiscountAmountWithGST * myAcSupInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    myAcSupInvoiceD.ItemLocalDiscountAmountWithoutGST = Math.Round(myAcSupInvoiceD.ItemDiscountAmountWithoutGST * myAcSupInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    myAcSupInvoiceD.ItemLocalTotalPriceWithGST = Math.Round(myAcSupInvoiceD.ItemTotalPriceWithGST * myAcSupInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    myAcSupInvoiceD.ItemLocalTotalPriceWithoutGST = Math.Round(myAcSupInvoiceD.ItemTotalPriceWithoutGST * myAcSupInvoiceD.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)

                    ' Every line account, department and job comes from company settings; the
                    ' sheet does not choose accounts.
                    myAcSupInvoiceD.AccountNoItem = mySetting.AccountNoSales 'GetType String
                    myAcSupInvoiceD.AccountNoGST = mySetting.AccountNoGSTOutputControl 'GetType String
                    myAcSupInvoiceD.AcAccountDepartmentID = mySetting.AcAccountDepartmentID 'GetType String
                    myAcSupInvoiceD.AcAccountJobID = mySetting.AcAccountJobID 'GetType String
                    myAcSupInvoiceD.ItemGSTAdjustmentAmount = 0D 'GetType Decimal
                    myAcSupInvoiceD.ItemGSTSystemAmount = 0D 'GetType Decimal
                    myAcSupInvoiceD.ItemLocalGSTAdjustmentAmount = 0D 'GetType Decimal
                    myAcSupInvoiceD.ItemLocalGSTSystemAmount = 0D 'GetType Decimal
                    myAcSupInvoiceD.AccountNoDeferredGST = mySetting.AccountNoDeferredGSTInput 'GetType String
                    myAcSupInvoiceD.AcTaxID_SRCA_C = String.Empty 'GetType String
                    myAcSupInvoiceD.AccountNoGST_SRCA_C = mySetting.AccountNoGSTOutputControl 'GetType String
                    myAcSupInvoiceD.ItemGSTAdjustmentAmount_SRCA_C = 0D 'GetType Decimal
                    myAcSupInvoiceD.ItemLocalGSTAdjustmentAmount_SRCA_C = 0D 'GetType Decimal
                    myAcSupInvoiceD.AcTariffID = String.Empty 'GetType String
                    myAcSupInvoiceD.StockBarcode = String.Empty 'GetType String
                    myAcSupInvoiceD.ItemRemark3 = String.Empty 'GetType String

                    ' The classification is the sheet's Classification text, trimmed but not
                    ' checked against any list here.
                    myAcSupInvoiceD.AcEInvoiceItemClassificationID = Classification 'GetType String
                    'validation detail
                    If myAcSupInvoiceD.ItemRemark1.Length <= 300 Then 'NEW
                        myAcSupInvoiceD.EInvoiceItemDescription = myAcSupInvoiceD.ItemRemark1 'GetType String
                    Else
                        myAcSupInvoiceD.EInvoiceItemDescription = myAcSupInvoiceD.ItemRemark1.Substring(0, 300) 'NEW
                    End If
                    myAcSupInvoiceD.EInvoiceItemUnitPrice = myAcSupInvoiceD.ItemUnitPriceWithoutGST 'GetType Decimal
                    myAcSupInvoiceD.AcEInvoiceItemTaxTypeID = TaxTypeID
                    ' The rate is ItemGSTPercent, which is 0 on every line, so the e-invoice line
                    ' carries a tax amount with a zero rate.
                    myAcSupInvoiceD.EInvoiceItemTaxRate = myAcSupInvoiceD.ItemGSTPercent 'GetType Decimal
                    myAcSupInvoiceD.EInvoiceItemTaxAmount = myAcSupInvoiceD.ItemGSTAmount 'GetType Decimal
                    myAcSupInvoiceD.EInvoiceItemTaxExemptionDetails = String.Empty  'GetType String
                    ' Exemption details are always set empty just above, so every line with Tax
                    ' Type E gets this warning. The line is still built and saved.
                    If myAcSupInvoiceD.AcEInvoiceItemTaxTypeID = "E" AndAlso String.IsNullOrEmpty(myAcSupInvoiceD.EInvoiceItemTaxExemptionDetails) Then
                        DoAddLog($"   WARNING: Item No {myAcSupInvoiceD.ItemNo.ToString()} has Tax Type {myAcSupInvoiceD.AcEInvoiceItemTaxTypeID} without Details of Tax Exemption. MyInvois will reject the submission.")
                    End If
                    myAcSupInvoiceD.EInvoiceItemAmountExemptedFromTax = 0D 'GetType Decimal
                    ' The e-invoice subtotal and the total excluding tax both equal the rounded
                    ' Amount, because no discount is subtracted anywhere.
                    myAcSupInvoiceD.EInvoiceItemSubTotal = myAcSupInvoiceD.ItemGrossTotalWithoutGST 'GetType Decimal
                    myAcSupInvoiceD.EInvoiceItemTotalExcludingTax = myAcSupInvoiceD.ItemTotalPriceWithoutGST 'GetType Decimal
                    myAcSupInvoiceD.EInvoiceItemQuantity = myAcSupInvoiceD.ItemQuantity 'GetType Decimal
                    ' The measurement keeps at most five characters of the UOM ID: CARTON becomes
                    ' CARTO, while PCS stays PCS. The line itself keeps the full UOM ID.
                    If myAcSupInvoiceD.AcStockUOMID.Length <= 5 Then 'NEW
                        myAcSupInvoiceD.EInvoiceItemMeasurement = myAcSupInvoiceD.AcStockUOMID
                    Else
                        myAcSupInvoiceD.EInvoiceItemMeasurement = myAcSupInvoiceD.AcStockUOMID.Substring(0, 5)
                    End If
                    myAcSupInvoiceD.EInvoiceItemDiscountRate = 0D 'GetType Decimal
                    ' The e-invoice discount amount repeats the sheet's Discount with a zero rate;
                    ' it reduces no total.
                    myAcSupInvoiceD.EInvoiceItemDiscountAmount = myAcSupInvoiceD.ItemDiscountAmount 'GetType Decimal
                    myAcSupInvoiceD.EInvoiceItemFeeChargeRate = 0D 'GetType Decimal
                    myAcSupInvoiceD.EInvoiceItemFeeChargeAmount = 0D 'GetType Decimal
                    myAcSupInvoiceD.EInvoiceItemProductTariffCode = String.Empty 'GetType String
                    myAcSupInvoiceD.AcEInvoiceItemOriginCountryID = String.Empty 'GetType String
                    myAcSupInvoiceD.ItemAdvanceCostAmount = 0D
                    myAcSupInvoiceD.ItemLocalAdvanceCostAmount = 0D

                    ' The line is added only after every field is set, so the list never holds a
                    ' half-built line.
                    myAcSupInvoiceD_List.Add(myAcSupInvoiceD)

                Next

                ' Header totals are plain sums over the already rounded lines. With two lines
                ' totalling 100.00 and 50.00 and tax of 6.00 and 3.00, DocumentItemTotalPrice is
                ' 150.00, DocumentItemTaxTotal is 9.00 and DocumentNetAmount is 159.00.
                ' DocumentFinalAmount equals the net amount, since there is no document discount
                ' or cent balance.
                myAcSupInvoiceM.DocumentItemGrossTotal = myAcSupInvoiceD_List.Sum(Function(x) x.ItemGrossTotal)
                myAcSupInvoiceM.DocumentItemDiscountTotal = myAcSupInvoiceD_List.Sum(Function(x) x.ItemDiscountAmount)
                myAcSupInvoiceM.DocumentItemTaxTotal = myAcSupInvoiceD_List.Sum(Function(x) x.ItemTaxAmount)
                myAcSupInvoiceM.DocumentItemTotalPrice = myAcSupInvoiceD_List.Sum(Function(x) x.ItemTotalPrice)
                myAcSupInvoiceM.DocumentDiscountType = String.Empty
                myAcSupInvoiceM.DocumentDiscountAmount = 0.0000 'GetType Decimal
                myAcSupInvoiceM.DocumentNetAmount = myAcSupInvoiceD_List.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcSupInvoiceM.DocumentCentBalance = 0.0000 'GetType Decimal
                myAcSupInvoiceM.DocumentFinalAmount = myAcSupInvoiceM.DocumentNetAmount 'GetType Decimal

                ' Local totals are sums of the rounded local line amounts, not the foreign totals
                ' times the rate, so they can differ by a cent from DocumentNetAmount times
                ' CurrencyRate.
                myAcSupInvoiceM.DocumentLocalItemTaxTotal = myAcSupInvoiceD_List.Sum(Function(x) x.ItemLocalTaxAmount)
                myAcSupInvoiceM.DocumentLocalItemTotalPrice = myAcSupInvoiceD_List.Sum(Function(x) x.ItemLocalTotalPrice)
                myAcSupInvoiceM.DocumentLocalDiscountAmount = 0D
                myAcSupInvoiceM.DocumentLocalNetAmount = myAcSupInvoiceD_List.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                myAcSupInvoiceM.DocumentLocalCentBalance = 0D
                myAcSupInvoiceM.DocumentLocalFinalAmount = myAcSupInvoiceM.DocumentLocalNetAmount

                ' These with-tax and without-tax sums follow the lines' copies, so gross and
                ' discount give the same figure in both versions, and only the total price
                ' differs, by the tax.
                myAcSupInvoiceM.DocumentItemGrossTotalWithGST = myAcSupInvoiceD_List.Sum(Function(x) x.ItemGrossTotalWithGST)
                myAcSupInvoiceM.DocumentItemGrossTotalWithoutGST = myAcSupInvoiceD_List.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                myAcSupInvoiceM.DocumentItemDiscountAmountWithGST = myAcSupInvoiceD_List.Sum(Function(x) x.ItemDiscountAmountWithGST)
                myAcSupInvoiceM.DocumentItemDiscountAmountWithoutGST = myAcSupInvoiceD_List.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                myAcSupInvoiceM.DocumentItemTotalPriceWithGST = myAcSupInvoiceD_List.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcSupInvoiceM.DocumentItemTotalPriceWithoutGST = myAcSupInvoiceD_List.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                myAcSupInvoiceM.DocumentItemGSTAmount = myAcSupInvoiceD_List.Sum(Function(x) x.ItemGSTAmount)
                myAcSupInvoiceM.DocumentItemLocalGSTAmount = myAcSupInvoiceD_List.Sum(Function(x) x.ItemLocalGSTAmount)

                myAcSupInvoiceM.DocumentLocalItemGrossTotal = myAcSupInvoiceD_List.Sum(Function(x) x.ItemLocalGrossTotal)
                myAcSupInvoiceM.DocumentLocalItemGrossTotalWithGST = myAcSupInvoiceD_List.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                myAcSupInvoiceM.DocumentLocalItemGrossTotalWithoutGST = myAcSupInvoiceD_List.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                myAcSupInvoiceM.DocumentLocalItemDiscountTotalWithGST = myAcSupInvoiceD_List.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                myAcSupInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = myAcSupInvoiceD_List.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                ' Every line has zero adjustment and system amounts, so these sums are always
                ' zero.
                myAcSupInvoiceM.DocumentItemGSTAdjustmentAmount = myAcSupInvoiceD_List.Sum(Function(x) x.ItemGSTAdjustmentAmount)
                myAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount = myAcSupInvoiceD_List.Sum(Function(x) x.ItemLocalGSTAdjustmentAmount)
                myAcSupInvoiceM.DocumentItemGSTSystemAmount = myAcSupInvoiceD_List.Sum(Function(x) x.ItemGSTSystemAmount)
                myAcSupInvoiceM.DocumentItemLocalGSTSystemAmount = myAcSupInvoiceD_List.Sum(Function(x) x.ItemLocalGSTSystemAmount)

                ' Document-level discount and its tax stay at zero, because this import has no
                ' document discount.
                myAcSupInvoiceM.DocumentDiscountGSTPercent = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentDiscountGSTAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentLocalDiscountGSTAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentDiscountAmountWithGST = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentDiscountAmountWithoutGST = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentLocalDiscountAmountWithGST = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentLocalDiscountAmountWithoutGST = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentTotalGSTAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentTotalLocalGSTAmount = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentItemGSTAdjustmentAmount_SRCA_C = 0D 'GetType Decimal
                myAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount_SRCA_C = 0D 'GetType Decimal

                ' The per-tax-type fields stay zero or empty. Continuing the example above, the
                ' totals set below become 150.00 net and excluding tax, 9.00 tax, 159.00 including
                ' tax and 159.00 payable. The discount value is the sum of the line discounts,
                ' which reduce none of these.
                myAcSupInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0D 'GetType Decimal
                myAcSupInvoiceM.EInvoiceDocumentTaxExemptionDetails = String.Empty 'GetType String
                myAcSupInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0D 'GetType Decimal
                'row['701'] - String (NonMandatory)
                myAcSupInvoiceM.EInvoiceTotalDiscountValue = myAcSupInvoiceM.DocumentItemDiscountAmountWithoutGST
                'row['704'] - String (Mandatory)
                myAcSupInvoiceM.EInvoiceTotalFeeChargeAmount = 0D
                'row['804'] - String (NonMandatory)
                myAcSupInvoiceM.EInvoiceRoundingAmount = 0D
                'row['202'] - String (Mandatory)
                myAcSupInvoiceM.EInvoiceTotalTaxAmount = myAcSupInvoiceM.DocumentItemGSTAmount
                'rowH['102'] - String (Mandatory)
                myAcSupInvoiceM.EInvoiceTotalNetAmount = myAcSupInvoiceM.DocumentItemTotalPriceWithoutGST
                'row['205'] - String (Mandatory)
                myAcSupInvoiceM.EInvoiceTotalExcludingTax = myAcSupInvoiceM.DocumentItemTotalPriceWithoutGST - myAcSupInvoiceM.DocumentDiscountAmount
                'row['207'] - String (Mandatory)
                myAcSupInvoiceM.EInvoiceTotalIncludingTax = myAcSupInvoiceM.EInvoiceTotalExcludingTax + myAcSupInvoiceM.DocumentItemGSTAmount
                'row['209'] - String (Mandatory)
                myAcSupInvoiceM.EInvoiceTotalPayableAmount = myAcSupInvoiceM.DocumentFinalAmount

                ' Both sums are zero because every line's advance cost is zero.
                myAcSupInvoiceM.DocumentItemAdvanceCostAmount = myAcSupInvoiceD_List.Sum(Function(x) x.ItemAdvanceCostAmount)
                myAcSupInvoiceM.DocumentItemLocalAdvanceCostAmount = myAcSupInvoiceD_List.Sum(Function(x) x.ItemLocalAdvanceCostAmount)

                ' The outputs are assigned only here, after the header and every line are
                ' complete, so an exception part-way through leaves the caller's objects as they
                ' were.
                paramAcSupInvoiceM = myAcSupInvoiceM
                paramAcSupInvoiceD = myAcSupInvoiceD_List


            Next

            ' True is reached only after every header row has been built without an exception or a
            ' zero-rate exit.
            result = True

        Catch ex As Exception
            ' A date or amount that does not convert fails the document like a zero currency
            ' rate, so the caller sends the file to Error. Any other exception stops the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                isHasError = True
                ErrorMsg = ex.Message
            End If
            ' paramError is set for every exception, including bad values. The caller checks
            ' isHasError first, so it never throws those messages.
            paramError = ex.Message
            result = False
        End Try

        Return result
' Reached only by the GoTo for a zero currency rate. Running into End Function without Return
' yields the default Boolean, False, and paramError keeps the caller's empty value.
ExitUpdateModuleAccessGroup:
    End Function

    ''' <summary>
    ''' DO NOT change metohd name ONLY 
    ''' </summary>
    ''' <returns></returns>
    Private Function DoSaveToDatabase(ByRef paramMyAcSupInvoiceM As AcSupInvoiceM,
                                      ByRef paramMyAcSupInvoiceD As List(Of AcSupInvoiceD),
                                      ByRef paramError As String,
                                      ByRef paramAcSupInvoiceMFromExcel As DataTable) As Boolean
        ' Inserts the header and the lines as new rows and never updates existing ones. A
        ' duplicate key, or a column that the table lacks, throws; the message comes back through
        ' paramError with False. The ByRef parameters are only read.
        Dim result As Boolean = False

        Try

            ' WHERE 1 = 2 returns no rows but the full column list. Fill therefore builds an empty
            ' table with the real schema, and SqlCommandBuilder can generate an INSERT covering
            ' every column.
            Dim strSupInvoice_M As String = "SELECT * FROM AcSupInvoiceM WHERE 1 = 2"
            Dim strSupInvoice_D As String = "SELECT * FROM AcSupInvoiceD WHERE 1 = 2"

            ' This connection is separate from the class-level one. Fill opens it when it is
            ' closed and closes it again afterwards; it is opened again for the inserts.
            Using myConnection As New SqlConnection(myDBConnection.DBConnectionString)
                Dim SupInvoice_MAdapter As New SqlDataAdapter(strSupInvoice_M, myConnection)
                Dim SupInvoice_MAdapterCmdBuilder = New SqlCommandBuilder(SupInvoice_MAdapter)

                Dim SupInvoice_DAdapter As New SqlDataAdapter(strSupInvoice_D, myConnection)
                Dim SupInvoice_DAdapterCmdBuilder = New SqlCommandBuilder(SupInvoice_DAdapter)

                Dim dtAcSupInvoiceM As New DataTable("AcSupInvoiceM")
                SupInvoice_MAdapter.Fill(dtAcSupInvoiceM)

                Dim dtAcSupInvoiceD As New DataTable("AcSupInvoiceD")
                SupInvoice_DAdapter.Fill(dtAcSupInvoiceD)

                ' Columns are set by name. A name missing from the table throws before anything is
                ' written, because nothing reaches the database until Update.
                Dim drMaster = dtAcSupInvoiceM.NewRow
                drMaster("AcSupInvoiceMID") = paramMyAcSupInvoiceM.AcSupInvoiceMID
                drMaster("AcSupplierID") = paramMyAcSupInvoiceM.AcSupplierID
                drMaster("AcLocationID") = paramMyAcSupInvoiceM.AcLocationID
                drMaster("DocumentDate") = paramMyAcSupInvoiceM.DocumentDate
                ' Falls back to CASH when empty; DoCalculate already sets CASH, so this only
                ' guards other callers.
                drMaster("AcTermID") = If(String.IsNullOrEmpty(paramMyAcSupInvoiceM.AcTermID), "CASH", paramMyAcSupInvoiceM.AcTermID)
                drMaster("SupplierDONumber") = paramMyAcSupInvoiceM.SupplierDONumber
                drMaster("SupplierInvoiceNumber") = paramMyAcSupInvoiceM.SupplierInvoiceNumber
                drMaster("DocumentItemGrossTotal") = paramMyAcSupInvoiceM.DocumentItemGrossTotal
                drMaster("DocumentItemDiscountTotal") = paramMyAcSupInvoiceM.DocumentItemDiscountTotal
                drMaster("DocumentItemTaxTotal") = paramMyAcSupInvoiceM.DocumentItemTaxTotal
                drMaster("DocumentItemTotalPrice") = paramMyAcSupInvoiceM.DocumentItemTotalPrice
                drMaster("DocumentDiscountType") = paramMyAcSupInvoiceM.DocumentDiscountType
                drMaster("DocumentDiscountAmount") = paramMyAcSupInvoiceM.DocumentDiscountAmount
                drMaster("DocumentNetAmount") = paramMyAcSupInvoiceM.DocumentNetAmount
                drMaster("DocumentCentBalance") = paramMyAcSupInvoiceM.DocumentCentBalance
                drMaster("DocumentFinalAmount") = paramMyAcSupInvoiceM.DocumentFinalAmount
                drMaster("AcCurrencyID") = paramMyAcSupInvoiceM.AcCurrencyID
                drMaster("CurrencyRate") = paramMyAcSupInvoiceM.CurrencyRate
                drMaster("DocumentLocalItemTaxTotal") = paramMyAcSupInvoiceM.DocumentLocalItemTaxTotal
                drMaster("DocumentLocalItemTotalPrice") = paramMyAcSupInvoiceM.DocumentLocalItemTotalPrice
                drMaster("DocumentLocalDiscountAmount") = paramMyAcSupInvoiceM.DocumentLocalDiscountAmount
                drMaster("DocumentLocalNetAmount") = paramMyAcSupInvoiceM.DocumentLocalNetAmount
                drMaster("DocumentLocalCentBalance") = paramMyAcSupInvoiceM.DocumentLocalCentBalance
                drMaster("DocumentLocalFinalAmount") = paramMyAcSupInvoiceM.DocumentLocalFinalAmount
                drMaster("RefDocumentNo") = paramMyAcSupInvoiceM.RefDocumentNo
                drMaster("DocumentRemark") = paramMyAcSupInvoiceM.DocumentRemark
                drMaster("ExtraRemark1") = paramMyAcSupInvoiceM.ExtraRemark1
                drMaster("ExtraRemark2") = paramMyAcSupInvoiceM.ExtraRemark2
                drMaster("ExtraRemark3") = paramMyAcSupInvoiceM.ExtraRemark3
                drMaster("ExtraRemark4") = paramMyAcSupInvoiceM.ExtraRemark4
                drMaster("DocumentNote") = paramMyAcSupInvoiceM.DocumentNote
                drMaster("IsCancel") = paramMyAcSupInvoiceM.IsCancel
                drMaster("CreateBy") = paramMyAcSupInvoiceM.CreateBy
                drMaster("CreateDate") = paramMyAcSupInvoiceM.CreateDate
                drMaster("EditBy") = paramMyAcSupInvoiceM.EditBy
                drMaster("EditDate") = paramMyAcSupInvoiceM.EditDate
                drMaster("Stamp") = paramMyAcSupInvoiceM.Stamp
                drMaster("DocumentIsGSTSelfBilled") = paramMyAcSupInvoiceM.DocumentIsGSTSelfBilled
                drMaster("DocumentGSTSelfBilledApprovalNumber") = paramMyAcSupInvoiceM.DocumentGSTSelfBilledApprovalNumber
                drMaster("ImportDeclarationNumber") = paramMyAcSupInvoiceM.ImportDeclarationNumber
                drMaster("AcCompanyID") = paramMyAcSupInvoiceM.AcCompanyID
                drMaster("IsEnableGST") = paramMyAcSupInvoiceM.IsEnableGST
                drMaster("DocumentItemGrossTotalWithGST") = paramMyAcSupInvoiceM.DocumentItemGrossTotalWithGST
                drMaster("DocumentItemGrossTotalWithoutGST") = paramMyAcSupInvoiceM.DocumentItemGrossTotalWithoutGST
                drMaster("DocumentItemDiscountAmountWithGST") = paramMyAcSupInvoiceM.DocumentItemDiscountAmountWithGST
                drMaster("DocumentItemDiscountAmountWithoutGST") = paramMyAcSupInvoiceM.DocumentItemDiscountAmountWithoutGST
                drMaster("DocumentItemTotalPriceWithGST") = paramMyAcSupInvoiceM.DocumentItemTotalPriceWithGST
                drMaster("DocumentItemTotalPriceWithoutGST") = paramMyAcSupInvoiceM.DocumentItemTotalPriceWithoutGST
                drMaster("DocumentItemGSTAmount") = paramMyAcSupInvoiceM.DocumentItemGSTAmount
                drMaster("DocumentItemLocalGSTAmount") = paramMyAcSupInvoiceM.DocumentItemLocalGSTAmount
                drMaster("DocumentLocalItemGrossTotal") = paramMyAcSupInvoiceM.DocumentLocalItemGrossTotal
                drMaster("DocumentLocalItemGrossTotalWithGST") = paramMyAcSupInvoiceM.DocumentLocalItemGrossTotalWithGST
                drMaster("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcSupInvoiceM.DocumentLocalItemGrossTotalWithoutGST
                drMaster("DocumentLocalItemDiscountTotalWithGST") = paramMyAcSupInvoiceM.DocumentLocalItemDiscountTotalWithGST
                drMaster("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcSupInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                drMaster("AccountNoTrade") = paramMyAcSupInvoiceM.AccountNoTrade
                drMaster("AcAccountDepartmentID") = paramMyAcSupInvoiceM.AcAccountDepartmentID
                drMaster("AcAccountJobID") = paramMyAcSupInvoiceM.AcAccountJobID
                drMaster("AccountNoDiscount") = paramMyAcSupInvoiceM.AccountNoDiscount
                drMaster("AccountNoTax") = paramMyAcSupInvoiceM.AccountNoTax
                drMaster("DocumentItemGSTAdjustmentAmount") = paramMyAcSupInvoiceM.DocumentItemGSTAdjustmentAmount
                drMaster("DocumentItemLocalGSTAdjustmentAmount") = paramMyAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount
                drMaster("DocumentItemGSTSystemAmount") = paramMyAcSupInvoiceM.DocumentItemGSTSystemAmount
                drMaster("DocumentItemLocalGSTSystemAmount") = paramMyAcSupInvoiceM.DocumentItemLocalGSTSystemAmount
                drMaster("AcTaxIDDocumentDiscount") = paramMyAcSupInvoiceM.AcTaxIDDocumentDiscount
                drMaster("DocumentDiscountIsGSTInclusive") = paramMyAcSupInvoiceM.DocumentDiscountIsGSTInclusive
                drMaster("DocumentDiscountGSTPercent") = paramMyAcSupInvoiceM.DocumentDiscountGSTPercent
                drMaster("DocumentDiscountGSTAmount") = paramMyAcSupInvoiceM.DocumentDiscountGSTAmount
                drMaster("DocumentLocalDiscountGSTAmount") = paramMyAcSupInvoiceM.DocumentLocalDiscountGSTAmount
                drMaster("DocumentDiscountAmountWithGST") = paramMyAcSupInvoiceM.DocumentDiscountAmountWithGST
                drMaster("DocumentDiscountAmountWithoutGST") = paramMyAcSupInvoiceM.DocumentDiscountAmountWithoutGST
                drMaster("DocumentLocalDiscountAmountWithGST") = paramMyAcSupInvoiceM.DocumentLocalDiscountAmountWithGST
                drMaster("DocumentLocalDiscountAmountWithoutGST") = paramMyAcSupInvoiceM.DocumentLocalDiscountAmountWithoutGST
                drMaster("DocumentTotalGSTAmount") = paramMyAcSupInvoiceM.DocumentTotalGSTAmount
                drMaster("DocumentTotalLocalGSTAmount") = paramMyAcSupInvoiceM.DocumentTotalLocalGSTAmount
                drMaster("AccountNoGSTForDiscount") = paramMyAcSupInvoiceM.AccountNoGSTForDiscount
                drMaster("IsDeferredGST") = paramMyAcSupInvoiceM.IsDeferredGST
                drMaster("GSTDocumentDate") = paramMyAcSupInvoiceM.GSTDocumentDate
                drMaster("AcPurchaseGroupMID") = paramMyAcSupInvoiceM.AcPurchaseGroupMID
                drMaster("DocumentItemGSTAdjustmentAmount_SRCA_C") = paramMyAcSupInvoiceM.DocumentItemGSTAdjustmentAmount_SRCA_C
                drMaster("DocumentItemLocalGSTAdjustmentAmount_SRCA_C") = paramMyAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount_SRCA_C
                drMaster("SSTExemptionCertNumber") = paramMyAcSupInvoiceM.SSTExemptionCertNumber
                drMaster("IsEnableSVT") = paramMyAcSupInvoiceM.IsEnableSVT
                drMaster("IsEnableSLT") = paramMyAcSupInvoiceM.IsEnableSLT
                drMaster("IsEnableEInvoiceMYS") = paramMyAcSupInvoiceM.IsEnableEInvoiceMYS 'GetType String
                drMaster("AcEInvoiceDocumentFlowID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentFlowID 'GetType String
                drMaster("AcEInvoiceDocumentStatusID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentStatusID 'GetType String
                drMaster("AcEInvoiceDocumentOverallStatusID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentOverallStatusID 'GetType String
                ' A nullable date that is Nothing is written as DBNull.Value explicitly. The same
                ' pattern repeats below for every optional date.
                If paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drMaster("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drMaster("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcSupInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    drMaster("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcSupInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateFrom Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drMaster("EInvoiceEligibleSubmitDateFrom") = paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateTo Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drMaster("EInvoiceEligibleSubmitDateTo") = paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    drMaster("EInvoiceEligibleScheduledSubmitDate") = paramMyAcSupInvoiceM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    drMaster("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    drMaster("EInvoiceEligibleRequestRejectDateTo") = paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateFrom Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    drMaster("EInvoiceEligibleCancelDateFrom") = paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateTo Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    drMaster("EInvoiceEligibleCancelDateTo") = paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateTo
                End If
                drMaster("IsConsolidatedEInvoice") = paramMyAcSupInvoiceM.IsConsolidatedEInvoice 'GetType String
                drMaster("EInvoiceDocumentNumber_Consolidated") = paramMyAcSupInvoiceM.EInvoiceDocumentNumber_Consolidated 'GetType String
                drMaster("EInvoiceRegName_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegName_Supplier 'GetType String
                drMaster("EInvoiceRegName_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegName_Buyer 'GetType String
                drMaster("EInvoiceRegTIN_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegTIN_Supplier 'GetType String
                drMaster("EInvoiceRegNumber_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegNumber_Supplier 'GetType String
                drMaster("EInvoiceSupplierIsMalaysian") = paramMyAcSupInvoiceM.EInvoiceSupplierIsMalaysian 'GetType String
                drMaster("EInvoiceSupplierRegType") = paramMyAcSupInvoiceM.EInvoiceSupplierRegType 'GetType String
                drMaster("EInvoiceSupplierRegNumber_NRIC") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_NRIC 'GetType String
                drMaster("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_PASSPORT 'GetType String
                drMaster("EInvoiceSupplierRegNumber_BRN") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_BRN 'GetType String
                drMaster("EInvoiceSupplierRegNumber_ARMY") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_ARMY 'GetType String
                drMaster("EInvoiceRegSSTNumber_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegSSTNumber_Supplier 'GetType String

                drMaster("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier 'GetType String

                drMaster("EInvoiceRegEmail_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegEmail_Supplier 'GetType String
                drMaster("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcSupInvoiceM.AcEInvoiceSupplierMSICID_Supplier 'GetType String
                drMaster("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier 'GetType String
                drMaster("EInvoiceRegTIN_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegTIN_Buyer 'GetType String
                drMaster("EInvoiceRegNumber_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegNumber_Buyer 'GetType String
                drMaster("EInvoiceBuyerIsMalaysian") = paramMyAcSupInvoiceM.EInvoiceBuyerIsMalaysian 'GetType String
                drMaster("EInvoiceBuyerRegType") = paramMyAcSupInvoiceM.EInvoiceBuyerRegType 'GetType String
                drMaster("EInvoiceBuyerRegNumber_NRIC") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_NRIC 'GetType String
                drMaster("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_PASSPORT 'GetType String
                drMaster("EInvoiceBuyerRegNumber_BRN") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_BRN 'GetType String
                drMaster("EInvoiceBuyerRegNumber_ARMY") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_ARMY 'GetType String
                drMaster("EInvoiceRegSSTNumber_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegSSTNumber_Buyer 'GetType String
                drMaster("EInvoiceRegEmail_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegEmail_Buyer 'GetType String
                drMaster("EInvoiceAddressLine0_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressLine0_Supplier 'GetType String
                drMaster("EInvoiceAddressLine1_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressLine1_Supplier 'GetType String
                drMaster("EInvoiceAddressLine2_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressLine2_Supplier 'GetType String
                drMaster("EInvoiceAddressPostalZone_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressPostalZone_Supplier 'GetType String
                drMaster("EInvoiceAddressCityName_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressCityName_Supplier 'GetType String
                drMaster("AcEInvoiceAddressStateID_Supplier") = paramMyAcSupInvoiceM.AcEInvoiceAddressStateID_Supplier 'GetType String
                drMaster("AcEInvoiceAddressCountryID_Supplier") = paramMyAcSupInvoiceM.AcEInvoiceAddressCountryID_Supplier 'GetType String
                drMaster("EInvoiceAddressLine0_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressLine0_Buyer 'GetType String
                drMaster("EInvoiceAddressLine1_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressLine1_Buyer 'GetType String
                drMaster("EInvoiceAddressLine2_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressLine2_Buyer 'GetType String
                drMaster("EInvoiceAddressPostalZone_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressPostalZone_Buyer 'GetType String
                drMaster("EInvoiceAddressCityName_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressCityName_Buyer 'GetType String
                drMaster("AcEInvoiceAddressStateID_Buyer") = paramMyAcSupInvoiceM.AcEInvoiceAddressStateID_Buyer 'GetType String
                drMaster("AcEInvoiceAddressCountryID_Buyer") = paramMyAcSupInvoiceM.AcEInvoiceAddressCountryID_Buyer 'GetType String
                drMaster("EInvoiceRegContactNumber_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegContactNumber_Supplier 'GetType String
                drMaster("EInvoiceRegContactNumber_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegContactNumber_Buyer 'GetType String
                drMaster("EInvoiceVersion") = paramMyAcSupInvoiceM.EInvoiceVersion 'GetType String
                drMaster("AcEInvoiceDocumentTypeID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentTypeID 'GetType String
                drMaster("EInvoiceDocumentNumber") = paramMyAcSupInvoiceM.EInvoiceDocumentNumber 'GetType String
                drMaster("EInvoiceValidationUUID_Original") = paramMyAcSupInvoiceM.EInvoiceValidationUUID_Original 'GetType String
                drMaster("EInvoiceCancelReason") = paramMyAcSupInvoiceM.EInvoiceCancelReason 'GetType String
                ' EInvoiceDate and EInvoiceDateTime are assigned without the Nothing test, because
                ' DoCalculate always fills them from the run date.
                drMaster("EInvoiceDate") = paramMyAcSupInvoiceM.EInvoiceDate 'GetType Nullable(Of DateTime)
                drMaster("EInvoiceDateTime") = paramMyAcSupInvoiceM.EInvoiceDateTime 'GetType Nullable(Of DateTime)
                drMaster("EInvoiceIssuerDigitalSignature") = paramMyAcSupInvoiceM.EInvoiceIssuerDigitalSignature 'GetType String
                drMaster("AcEInvoiceCurrencyID") = paramMyAcSupInvoiceM.AcEInvoiceCurrencyID 'GetType String
                drMaster("EInvoiceCurrencyRate") = paramMyAcSupInvoiceM.EInvoiceCurrencyRate 'GetType Decimal
                drMaster("AcEInvoiceBillingFrequencyID") = paramMyAcSupInvoiceM.AcEInvoiceBillingFrequencyID 'GetType String
                If paramMyAcSupInvoiceM.EInvoiceBillingPeriodStartDate Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    drMaster("EInvoiceBillingPeriodStartDate") = paramMyAcSupInvoiceM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcSupInvoiceM.EInvoiceBillingPeriodEndDate Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    drMaster("EInvoiceBillingPeriodEndDate") = paramMyAcSupInvoiceM.EInvoiceBillingPeriodEndDate
                End If
                drMaster("AcEInvoiceItemTaxTypeID_Document") = paramMyAcSupInvoiceM.AcEInvoiceItemTaxTypeID_Document 'GetType String
                drMaster("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcSupInvoiceM.EInvoiceDocumentTaxAmountPerTaxType 'GetType Decimal
                drMaster("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcSupInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType 'GetType Decimal
                drMaster("EInvoiceDocumentTaxExemptionDetails") = paramMyAcSupInvoiceM.EInvoiceDocumentTaxExemptionDetails 'GetType String
                drMaster("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcSupInvoiceM.EInvoiceDocumentAmountExemptedFromTax 'GetType Decimal
                drMaster("EInvoiceTotalExcludingTax") = paramMyAcSupInvoiceM.EInvoiceTotalExcludingTax 'GetType Decimal
                drMaster("EInvoiceTotalIncludingTax") = paramMyAcSupInvoiceM.EInvoiceTotalIncludingTax 'GetType Decimal
                drMaster("EInvoiceTotalNetAmount") = paramMyAcSupInvoiceM.EInvoiceTotalNetAmount 'GetType Decimal
                drMaster("EInvoiceTotalDiscountValue") = paramMyAcSupInvoiceM.EInvoiceTotalDiscountValue 'GetType Decimal
                drMaster("EInvoiceTotalFeeChargeAmount") = paramMyAcSupInvoiceM.EInvoiceTotalFeeChargeAmount 'GetType Decimal
                drMaster("EInvoiceTotalTaxAmount") = paramMyAcSupInvoiceM.EInvoiceTotalTaxAmount 'GetType Decimal
                drMaster("EInvoiceTotalPayableAmount") = paramMyAcSupInvoiceM.EInvoiceTotalPayableAmount 'GetType Decimal
                drMaster("EInvoiceRoundingAmount") = paramMyAcSupInvoiceM.EInvoiceRoundingAmount 'GetType Decimal
                drMaster("AcEInvoicePaymentModeID") = paramMyAcSupInvoiceM.AcEInvoicePaymentModeID 'GetType String
                drMaster("EInvoiceSupplierBankAccountNumber") = paramMyAcSupInvoiceM.EInvoiceSupplierBankAccountNumber 'GetType String
                drMaster("EInvoicePaymentTerms") = paramMyAcSupInvoiceM.EInvoicePaymentTerms 'GetType String
                drMaster("EInvoicePrePaymentAmount") = paramMyAcSupInvoiceM.EInvoicePrePaymentAmount 'GetType Decimal
                If paramMyAcSupInvoiceM.EInvoicePrePaymentDate Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    drMaster("EInvoicePrePaymentDate") = paramMyAcSupInvoiceM.EInvoicePrePaymentDate
                End If
                If paramMyAcSupInvoiceM.EInvoicePrePaymentDateTime Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    drMaster("EInvoicePrePaymentDateTime") = paramMyAcSupInvoiceM.EInvoicePrePaymentDateTime
                End If
                drMaster("EInvoicePrePaymentReferenceNumber") = paramMyAcSupInvoiceM.EInvoicePrePaymentReferenceNumber 'GetType String
                drMaster("EInvoiceBillReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceBillReferenceNumber 'GetType String
                drMaster("EInvoiceIsShippingRecipientApplicable") = paramMyAcSupInvoiceM.EInvoiceIsShippingRecipientApplicable 'GetType String
                drMaster("EInvoiceIsBillingSameAsShipping") = paramMyAcSupInvoiceM.EInvoiceIsBillingSameAsShipping 'GetType String
                drMaster("EInvoiceShippingRecipientName") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientName 'GetType String
                drMaster("EInvoiceShippingRecipientAddressLine0") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressLine0 'GetType String
                drMaster("EInvoiceShippingRecipientAddressLine1") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressLine1 'GetType String
                drMaster("EInvoiceShippingRecipientAddressLine2") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressLine2 'GetType String
                drMaster("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressPostalZone 'GetType String
                drMaster("EInvoiceShippingRecipientAddressCityName") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressCityName 'GetType String
                drMaster("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcSupInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient 'GetType String
                drMaster("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcSupInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient 'GetType String
                drMaster("EInvoiceShippingRecipientTIN") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientTIN 'GetType String
                drMaster("EInvoiceShippingRecipientRegNumber") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber 'GetType String
                drMaster("EInvoiceShippingRecipientIsMalaysian") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientIsMalaysian 'GetType String
                drMaster("EInvoiceShippingRecipientRegType") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegType 'GetType String
                drMaster("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC 'GetType String
                drMaster("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT 'GetType String
                drMaster("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_BRN 'GetType String
                drMaster("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY 'GetType String
                drMaster("EInvoiceCustomsFormReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceCustomsFormReferenceNumber 'GetType String
                drMaster("EInvoiceIncoterms") = paramMyAcSupInvoiceM.EInvoiceIncoterms 'GetType String
                drMaster("EInvoiceFreeTradeAgreement") = paramMyAcSupInvoiceM.EInvoiceFreeTradeAgreement 'GetType String
                drMaster("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcSupInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter 'GetType String
                drMaster("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber 'GetType String
                drMaster("EInvoiceAdditionalDiscountAmount") = paramMyAcSupInvoiceM.EInvoiceAdditionalDiscountAmount 'GetType Decimal
                drMaster("EInvoiceAdditionalFeeAmount") = paramMyAcSupInvoiceM.EInvoiceAdditionalFeeAmount 'GetType Decimal
                drMaster("EInvoiceOtherChargesIsEnabled") = paramMyAcSupInvoiceM.EInvoiceOtherChargesIsEnabled 'GetType String
                drMaster("EInvoiceOtherChargesAmount") = paramMyAcSupInvoiceM.EInvoiceOtherChargesAmount 'GetType Decimal
                drMaster("EInvoiceOtherChargesReason") = paramMyAcSupInvoiceM.EInvoiceOtherChargesReason 'GetType String
                drMaster("EInvoiceSubmissionUUID") = paramMyAcSupInvoiceM.EInvoiceSubmissionUUID 'GetType String
                drMaster("EInvoiceValidationUUID") = paramMyAcSupInvoiceM.EInvoiceValidationUUID 'GetType String
                If paramMyAcSupInvoiceM.EInvoiceValidationDateTime Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    drMaster("EInvoiceValidationDateTime") = paramMyAcSupInvoiceM.EInvoiceValidationDateTime
                End If
                If paramMyAcSupInvoiceM.EInvoiceValidationDate Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceValidationDate") = DBNull.Value
                Else
                    drMaster("EInvoiceValidationDate") = paramMyAcSupInvoiceM.EInvoiceValidationDate
                End If
                drMaster("EInvoiceValidationLink") = paramMyAcSupInvoiceM.EInvoiceValidationLink 'GetType String
                drMaster("EInvoiceSubmissionDocumentUUID") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentUUID 'GetType String
                drMaster("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber 'GetType String
                drMaster("EInvoiceSubmissionDocumentIsRejected") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentIsRejected 'GetType String
                drMaster("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode 'GetType String
                drMaster("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage 'GetType String
                drMaster("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget 'GetType String
                drMaster("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails 'GetType String
                If paramMyAcSupInvoiceM.EInvoiceSubmissionRequestDate Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    drMaster("EInvoiceSubmissionRequestDate") = paramMyAcSupInvoiceM.EInvoiceSubmissionRequestDate
                End If
                drMaster("EInvoiceSubmissionRequestBy") = paramMyAcSupInvoiceM.EInvoiceSubmissionRequestBy 'GetType String
                drMaster("EInvoiceSubmissionRequestBody") = paramMyAcSupInvoiceM.EInvoiceSubmissionRequestBody 'GetType String
                If paramMyAcSupInvoiceM.EInvoiceSubmissionResponseDate Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    drMaster("EInvoiceSubmissionResponseDate") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseDate
                End If
                drMaster("EInvoiceSubmissionResponseBy") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseBy 'GetType String
                drMaster("EInvoiceSubmissionResponseBody") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseBody 'GetType String
                drMaster("EInvoiceSubmissionResponseIsError") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseIsError 'GetType String
                drMaster("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode 'GetType String
                drMaster("EInvoiceSubmissionResponseErrorCode") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorCode 'GetType String
                drMaster("EInvoiceSubmissionResponseErrorMessage") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorMessage 'GetType String
                drMaster("EInvoiceSubmissionResponseErrorTarget") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorTarget 'GetType String
                drMaster("EInvoiceSubmissionResponseErrorDetails") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorDetails 'GetType String
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestDate Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    drMaster("EInvoiceGetSubmissionRequestDate") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestDate
                End If
                drMaster("EInvoiceGetSubmissionRequestBy") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestBy 'GetType String
                drMaster("EInvoiceGetSubmissionRequestBody") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestBody 'GetType String
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseDate Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    drMaster("EInvoiceGetSubmissionResponseDate") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseDate
                End If
                drMaster("EInvoiceGetSubmissionResponseBy") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseBy 'GetType String
                drMaster("EInvoiceGetSubmissionResponseBody") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseBody 'GetType String
                drMaster("EInvoiceGetSubmissionResponseIsError") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseIsError 'GetType String
                drMaster("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode 'GetType String
                drMaster("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorCode 'GetType String
                drMaster("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorMessage 'GetType String
                drMaster("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorTarget 'GetType String
                drMaster("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorDetails 'GetType String
                drMaster("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID 'GetType String
                drMaster("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentCount 'GetType Integer
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    drMaster("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                drMaster("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputOverallStatus 'GetType String
                drMaster("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID 'GetType String
                drMaster("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID 'GetType String
                drMaster("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID 'GetType String
                drMaster("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID 'GetType String
                drMaster("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName 'GetType String
                drMaster("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName 'GetType String
                drMaster("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN 'GetType String
                drMaster("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName 'GetType String
                drMaster("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID 'GetType String
                drMaster("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName 'GetType String
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    drMaster("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    drMaster("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    drMaster("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                drMaster("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales 'GetType Decimal
                drMaster("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount 'GetType Decimal
                drMaster("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount 'GetType Decimal
                drMaster("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal 'GetType Decimal
                drMaster("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus 'GetType String
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    drMaster("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    drMaster("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                drMaster("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason 'GetType String
                drMaster("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID 'GetType String
                If paramMyAcSupInvoiceM.EInvoiceCancelRequestDate Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    drMaster("EInvoiceCancelRequestDate") = paramMyAcSupInvoiceM.EInvoiceCancelRequestDate
                End If
                drMaster("EInvoiceCancelRequestBy") = paramMyAcSupInvoiceM.EInvoiceCancelRequestBy 'GetType String
                drMaster("EInvoiceCancelRequestBody") = paramMyAcSupInvoiceM.EInvoiceCancelRequestBody 'GetType String
                If paramMyAcSupInvoiceM.EInvoiceCancelResponseDate Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    drMaster("EInvoiceCancelResponseDate") = paramMyAcSupInvoiceM.EInvoiceCancelResponseDate
                End If
                drMaster("EInvoiceCancelResponseBy") = paramMyAcSupInvoiceM.EInvoiceCancelResponseBy 'GetType String
                drMaster("EInvoiceCancelResponseBody") = paramMyAcSupInvoiceM.EInvoiceCancelResponseBody 'GetType String
                drMaster("EInvoiceCancelResponseIsError") = paramMyAcSupInvoiceM.EInvoiceCancelResponseIsError 'GetType String
                drMaster("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode 'GetType String
                drMaster("EInvoiceCancelResponseErrorCode") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorCode 'GetType String
                drMaster("EInvoiceCancelResponseErrorMessage") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorMessage 'GetType String
                drMaster("EInvoiceCancelResponseErrorTarget") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorTarget 'GetType String
                drMaster("EInvoiceCancelResponseErrorDetails") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorDetails 'GetType String
                drMaster("EInvoiceProcessStamp") = paramMyAcSupInvoiceM.EInvoiceProcessStamp 'GetType Integer
                drMaster("EInvoiceProcessName") = paramMyAcSupInvoiceM.EInvoiceProcessName 'GetType String
                drMaster("EInvoiceProcessBy") = paramMyAcSupInvoiceM.EInvoiceProcessBy 'GetType String
                If paramMyAcSupInvoiceM.EInvoiceProcessStartDate Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    drMaster("EInvoiceProcessStartDate") = paramMyAcSupInvoiceM.EInvoiceProcessStartDate
                End If
                If paramMyAcSupInvoiceM.EInvoiceProcessEndDate Is Nothing Then 'GetType Nullable(Of DateTime)
                    drMaster("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    drMaster("EInvoiceProcessEndDate") = paramMyAcSupInvoiceM.EInvoiceProcessEndDate
                End If
                drMaster("EInvoiceProcessLog") = paramMyAcSupInvoiceM.EInvoiceProcessLog 'GetType String
                drMaster("EInvoiceSEPSelfServiceUrl") = paramMyAcSupInvoiceM.EInvoiceSEPSelfServiceUrl 'GetType String
                drMaster("EInvoiceMatchType") = paramMyAcSupInvoiceM.EInvoiceMatchType 'GetType String
                drMaster("EInvoiceMatchDocumentNo") = paramMyAcSupInvoiceM.EInvoiceMatchDocumentNo 'GetType String
                drMaster("EInvoiceMatchReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceMatchReferenceNumber 'GetType String
                drMaster("DocumentItemAdvanceCostAmount") = paramMyAcSupInvoiceM.DocumentItemAdvanceCostAmount
                drMaster("DocumentItemLocalAdvanceCostAmount") = paramMyAcSupInvoiceM.DocumentItemLocalAdvanceCostAmount
                drMaster("AdvanceCostCalculationMethod") = paramMyAcSupInvoiceM.AdvanceCostCalculationMethod
                ' Adding the row marks it as new, which is what makes Update send it through the
                ' INSERT command.
                dtAcSupInvoiceM.Rows.Add(drMaster)

                ' One row is added for each line, in list order, so ItemNo follows the sheet
                ' order.
                For Each mySupInvoiceD As AcSupInvoiceD In paramMyAcSupInvoiceD
                    Dim dr = dtAcSupInvoiceD.NewRow
                    dr("AcSupInvoiceDID") = mySupInvoiceD.AcSupInvoiceDID 'GetType String
                    dr("AcSupInvoiceMID") = mySupInvoiceD.AcSupInvoiceMID 'GetType String
                    dr("ItemNo") = mySupInvoiceD.ItemNo 'GetType Integer
                    dr("ItemDisplaySeq") = mySupInvoiceD.ItemDisplaySeq 'GetType Decimal
                    dr("AcCompanyID") = mySupInvoiceD.AcCompanyID 'GetType String
                    dr("AcStockID") = mySupInvoiceD.AcStockID 'GetType String
                    dr("AcStockUOMID") = mySupInvoiceD.AcStockUOMID 'GetType String
                    dr("ItemUnitPrice") = mySupInvoiceD.ItemUnitPrice 'GetType Decimal
                    dr("ItemQuantity") = mySupInvoiceD.ItemQuantity 'GetType Decimal
                    dr("ItemGrossTotal") = mySupInvoiceD.ItemGrossTotal 'GetType Decimal
                    ' Strings that may be Nothing are written as DBNull. CType to Object lets If
                    ' return either DBNull or the string.
                    dr("ItemDiscountType") = If(mySupInvoiceD.ItemDiscountType Is Nothing, DBNull.Value, CType(mySupInvoiceD.ItemDiscountType, Object))
                    dr("ItemDiscountAmount") = mySupInvoiceD.ItemDiscountAmount 'GetType Decimal
                    dr("ItemTaxInput") = mySupInvoiceD.ItemTaxInput
                    dr("ItemTaxAmount") = mySupInvoiceD.ItemTaxAmount 'GetType Decimal
                    dr("ItemTotalPrice") = mySupInvoiceD.ItemTotalPrice
                    dr("ItemCurrencyRate") = mySupInvoiceD.ItemCurrencyRate 'GetType Decimal
                    dr("ItemLocalGrossTotal") = mySupInvoiceD.ItemLocalGrossTotal 'GetType Decimal
                    dr("ItemLocalDiscountAmount") = mySupInvoiceD.ItemLocalDiscountAmount 'GetType Decimal
                    dr("ItemLocalTaxAmount") = mySupInvoiceD.ItemLocalTaxAmount
                    dr("ItemLocalTotalPrice") = mySupInvoiceD.ItemLocalTotalPrice

                    dr("ItemRemark1") = If(mySupInvoiceD.ItemRemark1 Is Nothing, DBNull.Value, CType(mySupInvoiceD.ItemRemark1, Object)) 'GetType String
                    dr("ItemRemark2") = If(mySupInvoiceD.ItemRemark2 Is Nothing, DBNull.Value, CType(mySupInvoiceD.ItemRemark2, Object)) 'GetType String
                    dr("MatchIsActive") = mySupInvoiceD.MatchIsActive 'GetType String
                    dr("MatchType") = If(mySupInvoiceD.MatchType Is Nothing, DBNull.Value, CType(mySupInvoiceD.MatchType, Object)) 'GetType String
                    dr("MatchDocumentNo") = If(mySupInvoiceD.MatchDocumentNo Is Nothing, DBNull.Value, CType(mySupInvoiceD.MatchDocumentNo, Object)) 'GetType String
                    dr("MatchItemNo") = mySupInvoiceD.MatchItemNo 'GetType Integer
                    dr("SupplierSKU") = mySupInvoiceD.SupplierSKU 'GetType String
                    dr("CreateBy") = If(mySupInvoiceD.CreateBy Is Nothing, DBNull.Value, CType(mySupInvoiceD.CreateBy, Object)) 'GetType String
                    ' CreateDate and EditDate are nullable, so .Value is read only after the
                    ' Nothing test.
                    dr("CreateDate") = If(mySupInvoiceD.CreateDate Is Nothing, DBNull.Value, CType(mySupInvoiceD.CreateDate.Value, Object)) 'GetType Nullable(Of DateTime)
                    dr("EditBy") = If(mySupInvoiceD.EditBy Is Nothing, DBNull.Value, CType(mySupInvoiceD.EditBy, Object)) 'GetType String
                    dr("EditDate") = If(mySupInvoiceD.EditDate Is Nothing, DBNull.Value, CType(mySupInvoiceD.EditDate.Value, Object)) 'GetType Nullable(Of DateTime)
                    dr("Stamp") = mySupInvoiceD.Stamp 'GetType Integer
                    dr("AcLocationID") = mySupInvoiceD.AcLocationID 'GetType String
                    dr("AcTaxID") = If(mySupInvoiceD.AcTaxID Is Nothing, DBNull.Value, CType(mySupInvoiceD.AcTaxID, Object)) 'GetType String
                    dr("ItemIsGSTInclusive") = mySupInvoiceD.ItemIsGSTInclusive 'GetType String
                    dr("ItemIsCapitalGoods") = mySupInvoiceD.ItemIsCapitalGoods 'GetType String
                    dr("ItemGSTPercent") = mySupInvoiceD.ItemGSTPercent 'GetType Decimal
                    dr("ItemUnitPriceInput") = mySupInvoiceD.ItemUnitPriceInput 'GetType Decimal
                    dr("ItemUnitPriceWithGST") = mySupInvoiceD.ItemUnitPriceWithGST 'GetType Decimal
                    dr("ItemUnitPriceWithoutGST") = mySupInvoiceD.ItemUnitPriceWithoutGST 'GetType Decimal
                    dr("ItemGrossTotalWithGST") = mySupInvoiceD.ItemGrossTotalWithGST 'GetType Decimal
                    dr("ItemGrossTotalWithoutGST") = mySupInvoiceD.ItemGrossTotalWithoutGST 'GetType Decimal
                    dr("ItemDiscountAmountWithGST") = mySupInvoiceD.ItemDiscountAmountWithGST 'GetType Decimal
                    dr("ItemDiscountAmountWithoutGST") = mySupInvoiceD.ItemDiscountAmountWithoutGST 'GetType Decimal
                    dr("ItemTotalPriceWithGST") = mySupInvoiceD.ItemTotalPriceWithGST 'GetType Decimal
                    dr("ItemTotalPriceWithoutGST") = mySupInvoiceD.ItemTotalPriceWithoutGST 'GetType Decimal
                    dr("ItemGSTAmount") = mySupInvoiceD.ItemGSTAmount 'GetType Decimal 
                    dr("ItemLocalGSTAmount") = mySupInvoiceD.ItemLocalGSTAmount
                    dr("ItemLocalGrossTotalWithGST") = mySupInvoiceD.ItemLocalGrossTotalWithGST
                    dr("ItemLocalGrossTotalWithoutGST") = mySupInvoiceD.ItemLocalGrossTotalWithoutGST
                    dr("ItemLocalDiscountAmountWithGST") = mySupInvoiceD.ItemLocalDiscountAmountWithGST
                    dr("ItemLocalDiscountAmountWithoutGST") = mySupInvoiceD.ItemLocalDiscountAmountWithoutGST
                    dr("ItemLocalTotalPriceWithGST") = mySupInvoiceD.ItemLocalTotalPriceWithGST
                    dr("ItemLocalTotalPriceWithoutGST") = mySupInvoiceD.ItemLocalTotalPriceWithoutGST
                    dr("AccountNoItem") = mySupInvoiceD.AccountNoItem 'GetType String
                    dr("AccountNoGST") = mySupInvoiceD.AccountNoGST 'GetType String
                    dr("AcAccountDepartmentID") = mySupInvoiceD.AcAccountDepartmentID 'GetType String
                    dr("AcAccountJobID") = mySupInvoiceD.AcAccountJobID 'GetType String
                    dr("ItemGSTAdjustmentAmount") = mySupInvoiceD.ItemGSTAdjustmentAmount 'GetType Decimal
                    dr("ItemGSTSystemAmount") = mySupInvoiceD.ItemGSTSystemAmount 'GetType Decimal
                    dr("ItemLocalGSTAdjustmentAmount") = mySupInvoiceD.ItemLocalGSTAdjustmentAmount
                    dr("ItemLocalGSTSystemAmount") = mySupInvoiceD.ItemLocalGSTSystemAmount
                    dr("AccountNoDeferredGST") = mySupInvoiceD.AccountNoDeferredGST 'GetType String
                    dr("AcTaxID_SRCA_C") = mySupInvoiceD.AcTaxID_SRCA_C 'GetType String
                    dr("AccountNoGST_SRCA_C") = mySupInvoiceD.AccountNoGST_SRCA_C 'GetType String
                    dr("ItemGSTAdjustmentAmount_SRCA_C") = mySupInvoiceD.ItemGSTAdjustmentAmount_SRCA_C 'GetType Decimal
                    dr("ItemLocalGSTAdjustmentAmount_SRCA_C") = mySupInvoiceD.ItemLocalGSTAdjustmentAmount_SRCA_C 'GetType Decimal
                    dr("AcTariffID") = If(mySupInvoiceD.AcTariffID Is Nothing, DBNull.Value, CType(mySupInvoiceD.AcTariffID, Object)) 'GetType String
                    dr("StockBarcode") = If(mySupInvoiceD.StockBarcode Is Nothing, DBNull.Value, CType(mySupInvoiceD.StockBarcode, Object)) 'GetType String
                    dr("ItemRemark3") = If(mySupInvoiceD.ItemRemark3 Is Nothing, DBNull.Value, CType(mySupInvoiceD.ItemRemark3, Object)) 'GetType String
                    dr("AcEInvoiceItemClassificationID") = If(mySupInvoiceD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, CType(mySupInvoiceD.AcEInvoiceItemClassificationID, Object)) 'GetType String
                    dr("EInvoiceItemDescription") = mySupInvoiceD.EInvoiceItemDescription 'GetType String
                    dr("EInvoiceItemUnitPrice") = mySupInvoiceD.EInvoiceItemUnitPrice 'GetType Decimal
                    dr("AcEInvoiceItemTaxTypeID") = mySupInvoiceD.AcEInvoiceItemTaxTypeID 'GetType String
                    dr("EInvoiceItemTaxRate") = mySupInvoiceD.EInvoiceItemTaxRate 'GetType Decimal
                    dr("EInvoiceItemTaxAmount") = mySupInvoiceD.EInvoiceItemTaxAmount 'GetType Decimal
                    dr("EInvoiceItemTaxExemptionDetails") = If(mySupInvoiceD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, CType(mySupInvoiceD.EInvoiceItemTaxExemptionDetails, Object)) 'GetType String
                    dr("EInvoiceItemAmountExemptedFromTax") = mySupInvoiceD.EInvoiceItemAmountExemptedFromTax 'GetType Decimal
                    dr("EInvoiceItemSubTotal") = mySupInvoiceD.EInvoiceItemSubTotal 'GetType Decimal
                    dr("EInvoiceItemTotalExcludingTax") = mySupInvoiceD.EInvoiceItemTotalExcludingTax 'GetType Decimal
                    dr("EInvoiceItemQuantity") = mySupInvoiceD.EInvoiceItemQuantity 'GetType Decimal
                    dr("EInvoiceItemMeasurement") = If(mySupInvoiceD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, CType(mySupInvoiceD.EInvoiceItemMeasurement, Object)) 'GetType String
                    dr("EInvoiceItemDiscountRate") = mySupInvoiceD.EInvoiceItemDiscountRate 'GetType Decimal
                    dr("EInvoiceItemDiscountAmount") = mySupInvoiceD.EInvoiceItemDiscountAmount 'GetType Decimal
                    dr("EInvoiceItemFeeChargeRate") = mySupInvoiceD.EInvoiceItemFeeChargeRate 'GetType Decimal
                    dr("EInvoiceItemFeeChargeAmount") = mySupInvoiceD.EInvoiceItemFeeChargeAmount 'GetType Decimal
                    dr("EInvoiceItemProductTariffCode") = If(mySupInvoiceD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, CType(mySupInvoiceD.EInvoiceItemProductTariffCode, Object)) 'GetType String
                    dr("AcEInvoiceItemOriginCountryID") = If(mySupInvoiceD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, CType(mySupInvoiceD.AcEInvoiceItemOriginCountryID, Object)) 'GetType String
                    dr("ItemAdvanceCostAmount") = mySupInvoiceD.ItemAdvanceCostAmount
                    dr("ItemLocalAdvanceCostAmount") = mySupInvoiceD.ItemLocalAdvanceCostAmount
                    dtAcSupInvoiceD.Rows.Add(dr)
                Next

                ' The master is written first, then the lines, both on this one connection and in
                ' one transaction.
                Dim SupInvoice_MInsertCmd As SqlCommand = SupInvoice_MAdapterCmdBuilder.GetInsertCommand()
                ' The insert commands are taken from the builders before the transaction starts,
                ' so that each can be given the transaction and set on its adapter. A command on a
                ' connection with an open SqlTransaction fails unless its Transaction is that
                ' transaction.
                Dim SupInvoice_DInsertCmd As SqlCommand = SupInvoice_DAdapterCmdBuilder.GetInsertCommand()
                ' Opened by hand because Fill closed it again; the transaction needs the
                ' connection open.
                myConnection.Open()
                Using myTransaction As SqlTransaction = myConnection.BeginTransaction()
                    SupInvoice_MAdapter.SelectCommand.Transaction = myTransaction
                    SupInvoice_DAdapter.SelectCommand.Transaction = myTransaction
                    SupInvoice_MInsertCmd.Transaction = myTransaction
                    SupInvoice_DInsertCmd.Transaction = myTransaction
                    SupInvoice_MAdapter.InsertCommand = SupInvoice_MInsertCmd
                    SupInvoice_DAdapter.InsertCommand = SupInvoice_DInsertCmd
                    ' If either Update throws, Commit is never reached, and disposing the
                    ' transaction at End Using rolls it back, so a header is never left without
                    ' its lines.
                    SupInvoice_MAdapter.Update(dtAcSupInvoiceM)
                    SupInvoice_DAdapter.Update(dtAcSupInvoiceD)
                    myTransaction.Commit()
                End Using


            End Using

            result = True

        Catch ex As Exception
            paramError = ex.Message
            result = False
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Runs the posting procedure for one invoice that has already been saved, on a new connection
    ''' outside the insert transaction. Returns True only when the procedure finishes without an
    ''' exception; the error text comes back in paramError.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcSupInvoiceM As AcSupInvoiceM, ByRef paramError As String) As Boolean
        Dim result As Boolean = False

        Try
            Using con As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                con.Open()

                ' CommandTimeout is in seconds, so posting may run for up to ten minutes before
                ' SqlClient gives up with a timeout exception.
                Dim cmd As New SqlClient.SqlCommand("EXEC pfPostSupInvoiceEInvoice @AcSupInvoiceMID", con) With {
                        .CommandType = CommandType.Text,
                        .CommandTimeout = 600
                    }

                ' The key is passed as a parameter rather than written into the command text.
                cmd.Parameters.AddWithValue("AcSupInvoiceMID", paramMyAcSupInvoiceM.AcSupInvoiceMID)

                cmd.ExecuteNonQuery()

                con.Close()
            End Using

            result = True

        Catch ex As Exception
            paramError = ex.Message
            result = False
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Lists the columns a file must have to pass IsValidExcelColumns. DoSyncData fills this list
    ''' at the start of every pass, before any file is checked; with an empty list every file would
    ''' pass. It names every column the run reads later, so a file lacking one goes to Error.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        ' The order of these names is the order in which missing columns are listed in the log.
        With FExpectedColumnList
            .Add("Document Date")
            .Add("Document Number")
            .Add("Supplier ID")
            .Add("Supplier Name")
            .Add("Currency Rate")
            ' SEQ must be present, although nothing in this class reads its values.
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
            .Add("Tax")
            .Add("Tax Type ID")
            .Add("Document Reference")
            .Add("Document Remark")
            .Add("EInvoiceRefNumberCustom")
            .Add("TaxAmt")
        End With
    End Sub

    ''' <summary>
    ''' Returns True only when every expected name is found in the first table. Missing names are
    ''' appended to the caller's list in the expected order. For example, a sheet lacking SEQ and
    ''' TaxAmt returns False with those two names, SEQ first.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet,
                                           ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim result As Boolean = False
        Try
            ' loop thru expected column list
            Dim NotExistsColumnCount As Integer = 0
            ' Every expected name is checked even after one is missing, so the log names all of a
            ' file's missing columns at once.
            For Each columnname As String In Me.FExpectedColumnList
                'check if excel has it

                If dsExcelImported.Tables(0).Columns.IndexOf(columnname) < 0 Then ' if it is -1, then it is not found
                    NotExistsColumnCount = NotExistsColumnCount + 1
                    paramColumnsNotFound.Add(columnname)
                End If
            Next

            ' Any single missing name is enough to reject the file; extra columns in the sheet are
            ' allowed.
            If NotExistsColumnCount = 0 Then
                result = True
            Else
                result = False
            End If


        Catch ex As Exception
            ' Reached when the data set is Nothing or has no first table. The file is then
            ' rejected, possibly with no names listed.
            result = False
        End Try

        Return result
    End Function

End Class
