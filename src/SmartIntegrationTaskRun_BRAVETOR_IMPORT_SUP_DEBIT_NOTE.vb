' Imports supplier debit notes from spreadsheet files into the AcSupDebitNoteM and AcSupDebitNoteD
' tables and posts them. DoSyncData takes the matching files in name order and checks their
' columns, locations, suppliers and tax fields. It then treats each distinct Document Number as
' one header, with that number's rows as its lines. For a number not yet in the database it calls
' DoCalculate to build and total the models, DoSaveToDatabase to insert them in one transaction,
' then DoPostingTransaction. Bad data reported through the shared isHasError and ErrorMsg fields
' sends the file to the Error folder, while a failed save or post ends the run.
Imports DevExpress.XtraEditors
Imports System.IO


''' <summary>
''' Works through members it does not declare, such as ImportPath, FileFormatFileName,
''' myDBConnection, AcCompanyID, SyncStatus, SyncErrorLog, DoAddLog, lblProgress and pbarMaster. The
''' fields below carry state between DoSyncData and DoCalculate within one run, so two overlapping
''' runs on one instance would overwrite each other's flags and connection.
''' </summary>
Public Class SmartIntegrationTaskRun_BRAVETOR_IMPORT_SUP_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase

    ' VARIABLES
    Private myConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Header names a file must contain. DoInit_ExpectedColumnList rebuilds it at the start of
    ''' every run and IsValidExcelColumns reads it. Optional headers such as EInvoiceRefNumberCustom
    ''' are not in it, so files without them still pass the column check.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' Set by DoCalculate when a document's own data is bad: a zero Currency Rate, or a date or
    ''' number that does not convert. DoSyncData reads it right after each DoCalculate call, logs
    ''' ErrorMsg, then clears both, so the flag does not reach the next document.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' Message that goes with isHasError. DoSyncData writes it to the form log, and to SyncErrorLog
    ''' with the document number in front.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' File-level flag, set when a row fails the tax checks or a document hits isHasError. Unlike
    ''' isHasError, it is acted on only after the file's document loop ends. The file is then moved
    ''' to the Error folder and the flag is cleared for the next file.
    ''' </summary>
    Private isMoveToError As Boolean = False

    ''' <summary>
    ''' Only forwards the trigger method to the base class; the import work is in the DoSyncData
    ''' override below.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        MyBase.New()

        ' Identifies this task to the base class. Nothing else in this class changes the value.
        AcIntegrationTaskMID = IntegrationTaskEnum.SYLANOR_IMPORT_SUP_DEBIT_NOTE

    End Sub

    ''' <summary>
    ''' Runs one import pass over the import folder. For each file it cleans the header names and
    ''' text cells and checks the required columns. It then checks every Location ID and Supplier ID
    ''' against the database, and the tax fields row by row. Each distinct Document Number not yet
    ''' in the database is then calculated, saved and posted. The file ends in Error (bad columns,
    ''' bad tax rows or bad document data) or in Processed. A file that failed the location or
    ''' supplier lookup stays where it is.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base class step runs first, before any flag is reset or any file is read.
        MyBase.DoSyncData()

        ' Instance fields keep their values between runs. A leftover True in isMoveToError, for
        ' example, would send the first file of this run to the Error folder even if its data were
        ' fine.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        Dim dtNowDateTimeStamp As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim iTotalImportedDocuments As Integer = 0
        Dim myExcelFile As String = String.Empty

        ' Rebuilds the required-column list. The list is cleared first, so repeated runs do not
        ' add the same names again.
        DoInit_ExpectedColumnList()

        ' Replaces the shared field with a connection for this run. The company setting below and
        ' the AcSupplier lookups in DoCalculate both use it. The save and post methods open their
        ' own connections from the same connection string. These setup lines sit before the Try,
        ' so an exception here leaves the method instead of being written to SyncErrorLog.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        ' Built once per run and passed to every DoCalculate call. DoCalculate reads the e-invoice
        ' identity, accounts, department, job and line location from it.
        Dim myCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)

        ' DoCalculate reads only its EInvoiceVersion, to stamp each header.
        Dim mySmartEInvoiceRestApiClientManager As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try

            Dim isFoundCurrentlyLockedRecord As Boolean = False
            Dim objManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            Dim InvoiceProcessCount As Integer = 0
            Dim InvoiceTotalCount As Integer = 0
            ' The folder scanned and the wildcard pattern that picks files in it; a pattern such
            ' as *.xlsx matches every file with that extension.
            Dim filepath = ImportPath
            Dim searchPattern = FileFormatFileName

            ' Both subfolders sit inside the import folder. Each is created only when the first
            ' file is moved there.
            Dim errorfolder As String = Path.Combine(filepath, "Error")
            Dim processedfolder As String = Path.Combine(filepath, "Processed")
            ' TopDirectoryOnly keeps files already moved into Error or Processed out of later
            ' scans. A missing ImportPath throws here and ends the run through the outer Catch,
            ' with the message in SyncErrorLog.
            Dim files As String() = Directory.GetFiles(filepath, searchPattern, SearchOption.TopDirectoryOnly)
            ' Files are handled in sorted name order with the default string comparison. For
            ' example, batch10 sorts before batch2, because the character 1 sorts before 2.
            Array.Sort(Of String)(files)

            ' With no matching files the bar's maximum is zero and the loop does not run. The run
            ' then ends as Success, because no file set the run-level flag.
            InvoiceTotalCount = files.Length
            pbarMaster.Properties.Maximum = InvoiceTotalCount
            pbarMaster.Position = 0

            For Each xfile As String In files

                ' SyncStatus is tracked per file. Resetting it here stops a failure in the
                ' previous file from skipping the checks of this one.
                SyncStatus = SyncStatusEnum.Success
                ' Set only when a Document Number appears with more than one Document Date. The
                ' source file is then copied to Processed but not deleted, so it stays in the
                ' import folder.
                Dim isFileLockedRecord As Boolean = False

                ' Both counters are raised before any work on the file, so the label reads 1/N for
                ' the first file.
                InvoiceProcessCount += 1
                iTotalImportedDocuments += 1

                lblProgress.Text = $"Processing file: {xfile} [{InvoiceProcessCount.ToString("n0")}/{InvoiceTotalCount.ToString("n0")} files]"
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' Lets the form repaint the label and bar. Without it the screen would not change
                ' until the long loop returns, because the loop runs on the calling thread. The
                ' same call follows most later label and log updates for the same reason.
                Application.DoEvents()

                ' Holds the missing-column message for this file only. A new builder per file
                ' keeps earlier files' messages out of it.
                Dim sbLogForInvalidFileFormat As New System.Text.StringBuilder

                '============================================================
                Dim myExcel As New SmartExcelLib
                ' The imported sheet comes back through DatasetForProcessing, and only its first
                ' table is used below.
                Call myExcel.DoImportFile(xfile, True)

                Dim dsExcelImport As DataSet = myExcel.DatasetForProcessing

                ' With no dataset or no tables the cleanup is skipped. IsValidExcelColumns then
                ' fails the file, because its lookup of table 0 throws and is caught there.
                If Not dsExcelImport Is Nothing Then

                    If dsExcelImport.Tables.Count > 0 Then

                        Dim ofirstTable As DataTable = dsExcelImport.Tables(0)

                        ' Turning non-breaking spaces (character 160) into plain spaces matters
                        ' for ones inside a header. Document, a non-breaking space, then Number
                        ' becomes Document Number and then matches the required list. Trim removes
                        ' any left at either end.
                        For Each col As DataColumn In ofirstTable.Columns

                            col.ColumnName = col.ColumnName.Replace(ChrW(160), " ").Trim()

                        Next

                        ' Text columns whose cell values are trimmed in place before any check. A
                        ' Supplier ID with a trailing space then matches the database value and
                        ' groups with the same ID on other rows. Columns the file lacks are
                        ' skipped, and DBNull cells are left as they are.
                        Dim defaultTrimColumns() As String = {"Document Number", "Supplier ID", "Supplier Name", "Document Reference", "Match Document No", "Document Remark", "Stock ID", "Item Remark 1", "UOM ID", "Location ID", "Classification", "EInvoiceRefNumberCustom", "Tax", "Tax Type ID"}
                        ' Loop through each column name in defaultTrimColumns, trim the value and set it back into the row, if the column name exists in ofirstTable.Columns
                        For Each orow As DataRow In ofirstTable.Rows
                            For Each colName As String In defaultTrimColumns
                                If ofirstTable.Columns.Contains(colName) AndAlso Not IsDBNull(orow(colName)) Then
                                    orow(colName) = orow(colName).ToString().Trim()
                                End If
                            Next
                        Next
                    End If
                End If


                ' Collects every required header the file lacks, so the log names all of them at
                ' once, not just the first.
                Dim columnlistNotFound As New List(Of String)
                If IsValidExcelColumns(dsExcelImport, columnlistNotFound) = False Then
                    sbLogForInvalidFileFormat.AppendLine()
                    ' The same text goes to the form log and to SyncErrorLog, which holds the
                    ' error report for the whole run.
                    sbLogForInvalidFileFormat.AppendLine($"Invalid File Format: {xfile}{vbCrLf}Columns must exists for:")
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine($"Invalid File Format: {xfile}{vbCrLf}Columns must exists for:")
                    For Each colName As String In columnlistNotFound
                        sbLogForInvalidFileFormat.AppendLine($"{colName}")
                        SyncErrorLog.AppendLine($"{colName}")
                    Next
                    DoAddLog(sbLogForInvalidFileFormat.ToString)
                    ' The file is moved by a copy with overwrite, then a delete. If the copy
                    ' fails, the delete is not reached and the file stays in the import folder to
                    ' be read again next run. If only the delete fails, the file ends up in both
                    ' folders. Either way the failure is logged and the loop goes on.
                    If Not Directory.Exists(errorfolder) Then
                        Directory.CreateDirectory(errorfolder)
                    End If
                    Try
                        File.Copy(xfile, Path.Combine(errorfolder, Path.GetFileName(xfile)), True)
                        File.Delete(xfile)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine($"Failed to move file to {errorfolder}. {ex.Message}")
                    End Try
                    ' Continue For skips the status check at the end of the loop body, so the
                    ' run-level flag has to be set here directly.
                    SyncStatus = SyncStatusEnum.Failed
                    isFoundCurrentlyLockedRecord = True

                    Continue For

                End If

                '============================================================================================================================
                '== Validate Location
                dsExcelImport.Tables(0).Columns.Add("LocationTrim", GetType(String), "TRIM([Location ID])")
                ' The computed LocationTrim column added just above holds the trimmed Location ID,
                ' so this filter can drop rows with a blank location. The column is added after
                ' the required-column check has run, so it does not affect that check.
                Dim view As New DataView(dsExcelImport.Tables(0))
                view.RowFilter = "LocationTrim IS NOT NULL AND LocationTrim <> ''"

                Dim columnNames() As String = {"Location ID"}
                ' ToTable with True returns distinct values, so a location used on fifty rows is
                ' looked up once.
                Dim srcTable As DataTable = view.ToTable(True, columnNames)
                Dim slog2 As New System.Text.StringBuilder

                ' Every distinct location is checked before the file is judged, so the log lists
                ' all unknown ones. Any miss marks the file Failed, which skips the supplier
                ' check, the tax checks and the import below.
                For Each r As DataRow In srcTable.Rows

                    Dim LocationID As String = r("Location ID").ToString
                    Dim isLocationExists As Boolean = SmartIntegrationLib.IsLocationExists(LocationID, myDBConnection)
                    If isLocationExists = False Then
                        DoAddLog($"Location ID: {LocationID} not found.")
                        slog2.AppendLine($"Location ID: {LocationID} not found.")
                        SyncErrorLog.AppendLine($"Location ID: {LocationID} not found.")
                        SyncStatus = SyncStatusEnum.Failed
                    End If

                Next


                '============================================================================================================================
                '== Validate Supplier
                If SyncStatus <> SyncStatusEnum.Failed Then

                    ' Reached only when every location was found. A failed location check skips
                    ' this whole block, including the move at its end, so the file stays in the
                    ' import folder for the next run. The run is still marked Failed by the check
                    ' at the end of the loop body. The supplier check follows the same pattern: a
                    ' trimmed computed column, then distinct non-blank values, then one lookup
                    ' each.
                    dsExcelImport.Tables(0).Columns.Add("SupplierTrim", GetType(String), "TRIM([Supplier ID])")
                    Dim viewSupp As New DataView(dsExcelImport.Tables(0))
                    viewSupp.RowFilter = "SupplierTrim IS NOT NULL AND SupplierTrim <> ''"

                    Dim columnNamesSupp() As String = {"Supplier ID"}
                    Dim srcTableSupp As DataTable = viewSupp.ToTable(True, columnNamesSupp)
                    Dim slogSupp As New System.Text.StringBuilder

                    ' Every unknown supplier is logged before the file is failed. As with an
                    ' unknown location, a failure leaves the file in the import folder.
                    For Each r As DataRow In srcTableSupp.Rows

                        Dim supplierID As String = r("Supplier ID").ToString
                        Dim isSupplierExists As Boolean = SmartIntegrationLib.IsSupplierExists(supplierID, myDBConnection)
                        If isSupplierExists = False Then
                            DoAddLog($"Supplier ID: {supplierID} not found.")
                            slogSupp.AppendLine($"Supplier ID: {supplierID} not found.")
                            SyncErrorLog.AppendLine($"Supplier ID: {supplierID} not found.")
                            SyncStatus = SyncStatusEnum.Failed
                        End If

                    Next

                    ' 3. Validate that EInvoiceItemTaxTypeID must exists in AcEInvoiceItemTaxType
                    If SyncStatus <> SyncStatusEnum.Failed Then
                        ' The tax checks run only when every location and supplier was found.
                        ' Unlike those checks, a failing row does not stop the whole file. Only
                        ' the failing row's document is excluded, and the file goes to Error once
                        ' the other documents have been imported. This list holds those excluded
                        ' Document Numbers, each added once.
                        Dim uniqueInvalidTaxTypeIDExcludedDocumentList As New List(Of String)
                        ' Tax Type IDs that were looked up and not found in the database. Each
                        ' invalid ID costs one lookup, and the row checks below only have to
                        ' search this list.
                        Dim uniqueInvalidTaxTypeIDList As New List(Of String)
                        Const taxTypeHeaderName As String = "Tax Type ID"

                        If Not dsExcelImport.Tables(0).Columns.Contains(taxTypeHeaderName) Then
                            DoAddLog($"{taxTypeHeaderName} column not found. Defaulting to {"06"}.")
                        Else
                            Dim viewTaxType As New DataView(dsExcelImport.Tables(0))
                            ' Distinct raw Tax Type ID cells. Blank ones are passed over by the
                            ' IsExcelValueKeyedIn test in the loop.
                            Dim srcTableTaxType As DataTable = viewTaxType.ToTable(True, taxTypeHeaderName)

                            For Each r As DataRow In srcTableTaxType.Rows
                                If SmartIntegrationLib.IsExcelValueKeyedIn(r, taxTypeHeaderName) Then
                                    Dim itemTaxTypeIDFromExcel = SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(r, taxTypeHeaderName)
                                    ' The Contains guard avoids a second lookup when two distinct
                                    ' cells yield the same ID. IDs found in the database are not
                                    ' stored, so a valid ID can be looked up more than once.
                                    If Not uniqueInvalidTaxTypeIDList.Contains(itemTaxTypeIDFromExcel) Then
                                        Dim isExistsInDB = SmartIntegrationLib.IsExists_AcEInvoiceItemTaxTypeID(itemTaxTypeIDFromExcel, myDBConnection)
                                        If Not isExistsInDB Then uniqueInvalidTaxTypeIDList.Add(itemTaxTypeIDFromExcel)
                                    End If
                                End If
                            Next

                        End If

                        ' 4. Validation - skip processing if Tax Code exists but Tax Amount is empty
                        Dim excelRowNo = 1
                        ' excelRowNo starts at 1 for the header row and is raised before each data
                        ' row is checked, so the number reported matches the sheet row. The first
                        ' data row is reported as row 2 and the third as row 4.
                        For Each r As DataRow In dsExcelImport.Tables(0).Rows
                            excelRowNo += 1
                            ' Each flag says whether that cell has something keyed in, as judged
                            ' by IsExcelValueKeyedIn.
                            Dim hasTax = SmartIntegrationLib.IsExcelValueKeyedIn(r, "Tax")
                            Dim hasTaxTypeID = SmartIntegrationLib.IsExcelValueKeyedIn(r, "Tax Type ID")
                            Dim hasTaxAmt = SmartIntegrationLib.IsExcelValueKeyedIn(r, "TaxAmt")
                            Dim taxTypeIdFromExcel = SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(r, "Tax Type ID")
                            ' Document Number was trimmed earlier, so this value matches the ones
                            ' grouped later when the document is excluded.
                            Dim excelDocNo = r("Document Number").ToString()
                            Dim validationErrMsg = String.Empty

                            ' The checks are tried in order, and only the first one that matches
                            ' sets the row's message. Say Tax and Tax Type ID are filled and
                            ' TaxAmt is empty: the row reports the missing TaxAmt. If its Tax code
                            ' is also not accepted, only the tax code message appears.
                            If hasTax AndAlso Not SmartIntegrationLib.IsAllowedImportTaxID(r("Tax").ToString()) Then
                                validationErrMsg = $"Tax ({r("Tax").ToString().Trim()}) is not an accepted tax code. Accepted codes are {SmartIntegrationLib.GetAllowedImportTaxIDDisplayList()}."
                            ElseIf hasTaxTypeID AndAlso uniqueInvalidTaxTypeIDList.Contains(taxTypeIdFromExcel) Then
                                ' Uses the list built above, so an unknown Tax Type ID is reported
                                ' on every row that carries it, each time with its own row number.
                                validationErrMsg = $"{taxTypeHeaderName} ({taxTypeIdFromExcel}) not found."
                            ElseIf hasTax AndAlso hasTaxTypeID AndAlso Not hasTaxAmt Then
                                ' A tax code pair needs an amount. A row with both Tax and Tax
                                ' Type ID filled and TaxAmt blank fails here.
                                validationErrMsg = $"Tax ({r("Tax").ToString()}) and {taxTypeHeaderName} ({r("Tax Type ID").ToString()}) are keyed in but TaxAmt is empty."
                            ElseIf hasTaxAmt AndAlso (Not hasTax OrElse Not hasTaxTypeID) Then
                                ' A tax amount needs both codes. A row with TaxAmt 6.00 and Tax
                                ' filled but Tax Type ID blank fails here.
                                validationErrMsg = $"TaxAmt ({r("TaxAmt").ToString()}) is keyed in but Tax or {taxTypeHeaderName} is empty."
                            ElseIf hasTaxTypeID AndAlso Not hasTaxAmt AndAlso SmartIntegrationLib.IsTaxableEInvoiceItemTaxTypeID(taxTypeIdFromExcel) Then
                                ' Covers a taxable type keyed in without Tax, a case the pair
                                ' check above does not reach. The row has Tax blank, a taxable Tax
                                ' Type ID and TaxAmt blank.
                                validationErrMsg = $"{taxTypeHeaderName} ({taxTypeIdFromExcel}) is a taxable type but TaxAmt is empty."
                            End If

                            ' A failing row logs its own line but excludes its whole document.
                            ' isMoveToError makes the file end in Error after the remaining
                            ' documents are imported.
                            If validationErrMsg.Length > 0 Then

                                Dim logInvalidImportTaxMsg = $"Row {excelRowNo.ToString()}, Document Number {excelDocNo}: {validationErrMsg} Document skipped."
                                DoAddLog(logInvalidImportTaxMsg)
                                SyncErrorLog.AppendLine(logInvalidImportTaxMsg)

                                If Not uniqueInvalidTaxTypeIDExcludedDocumentList.Contains(excelDocNo) Then uniqueInvalidTaxTypeIDExcludedDocumentList.Add(excelDocNo)
                                isMoveToError = True
                                Continue For

                            End If

                        Next

                        ' Distinct Document Numbers in the order they first appear in the sheet.
                        ' Field(Of String) returns Nothing for an empty cell, and the check below
                        ' skips it.
                        Dim uniqueDocNoList As List(Of String) = dsExcelImport.Tables(0).Rows _
                        .Cast(Of DataRow).Select(Function(row) row.Field(Of String)("Document Number")).Distinct.ToList

                        Dim iT As Integer = 0
                        ' The total counts every distinct number, including blank and excluded
                        ' ones, while iT counts only documents that go on. The label can therefore
                        ' finish below the total.
                        Dim iTotalT As Integer = uniqueDocNoList.Count

                        For Each myDocNo In uniqueDocNoList

                            ' In Visual Basic a string comparison treats Nothing as empty, so this
                            ' skips both blank and missing numbers.
                            If myDocNo = String.Empty Then Continue For

                            ' An excluded document is skipped whole, so none of its rows is saved,
                            ' even rows that passed the checks.
                            If uniqueInvalidTaxTypeIDExcludedDocumentList.Contains(myDocNo) Then
                                DoAddLog($"Record skipped due to tax validation error: {myDocNo}")
                                Application.DoEvents()
                                Continue For
                            Else
                                iT += 1
                                lblProgress.Text = $"Processing document: {myDocNo} [{iT.ToString("n0")}/{iTotalT.ToString("n0")} documents]"
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()
                            End If

                            ' A number already in the database is logged and skipped, not treated
                            ' as an error. A file read a second time can therefore still go to
                            ' Processed without creating the note twice.
                            If Not SmartIntegrationLib.IsExists_AcSupDebitNoteMID(myDocNo, myDBConnection) Then

                                '==================================================================================================
                                DoAddLog($"Creating New Document: {myDocNo}")
                                Application.DoEvents()

                                'Prepare Criteria
                                Dim dvSrcMaster As New DataView(dsExcelImport.Tables(0))
                                ' The row filter is the script SymeTra generates from this
                                ' template, with the document number bound as its parameter
                                ' instead of pasted into the filter text.
                                Dim cmdFindRecord As New SymeTra("[Document Number] = @DocumentNumber#s")
                                cmdFindRecord.SetParameter("DocumentNumber", myDocNo, True)
                                dvSrcMaster.RowFilter = cmdFindRecord.GenerateScript(False)

                                'Prepare Properties to Query
                                Dim sFilteredPropertyListForMaster As New List(Of String)
                                ' Header-level columns read from the document's rows.
                                ' EInvoiceRefNumberCustom is requested only when the file has it,
                                ' because ToTable throws for a column the table lacks.
                                sFilteredPropertyListForMaster.AddRange(New String() {"Document Date", "Document Number", "Supplier ID", "Supplier Name", "Currency Rate", "Document Reference", "Match Document No", "Document Remark", "Location ID"})
                                If dsExcelImport.Tables(0).Columns.Contains("EInvoiceRefNumberCustom") Then
                                    sFilteredPropertyListForMaster.Add("EInvoiceRefNumberCustom")
                                End If
                                Dim sFilteredPropertyArrayForMaster As String() = sFilteredPropertyListForMaster.ToArray

                                Dim dtSrcMaster As DataTable = dvSrcMaster.ToTable(False, sFilteredPropertyArrayForMaster)

                                ' Collapses the rows to one per distinct pair of Document Number
                                ' and Document Date, keeping the first row of each pair. Header
                                ' values on later rows, such as a different Supplier ID or
                                ' Currency Rate, are ignored.
                                dtSrcMaster = dtSrcMaster.AsEnumerable.GroupBy(Function(row) New With {
                                Key .AcSupInvoiceMID = row("Document Number"),
                                Key .DocumentDate = row("Document Date")
                                 }).Select(Function(grp) grp.First).CopyToDataTable()

                                ' More than one row left means the same number carries different
                                ' dates. For example, five rows with date A and one with date B
                                ' leave two rows. That document is skipped instead of being
                                ' imported under one of the dates.
                                If dtSrcMaster.Rows.Count > 1 Then

                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    DoAddLog($"Record skipped due to Duplicate AcSupDebitNoteMID within the Excel: {myDocNo}")
                                    DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                    Application.DoEvents()

                                    ' The run is marked Failed at the end, and the source file
                                    ' stays in the import folder after it is copied to Processed.
                                    ' Other documents in the same file are still imported.
                                    isFoundCurrentlyLockedRecord = True
                                    isFileLockedRecord = True

                                    Continue For

                                End If

                                ' Runs at most once, because a document with more than one header
                                ' row was skipped above.
                                For Each r As DataRow In dtSrcMaster.Rows

                                    '==========================================================================================
                                    'Get Data Master from Excel
                                    Dim DocDate As String = r("Document Date").ToString
                                    Dim Supp As String = r("Supplier ID").ToString
                                    ' Logged for display only; DoCalculate sets the term on the
                                    ' header itself.
                                    Dim ImportedGrouppedTerm As String = "CASH"
                                    Dim DocRef As String = r("Document Reference").ToString
                                    Dim DocRemark As String = r("Document Remark").ToString
                                    Dim MatchDocNo As String = r("Match Document No").ToString

                                    'Display Data Master - Use for Debugging
                                    DoAddLog($"Document Date: {DocDate}")
                                    DoAddLog($"Supplier ID : {Supp}")
                                    DoAddLog($"AcTerm ID : {ImportedGrouppedTerm}")
                                    DoAddLog($"Document Reference : {DocRef}")
                                    DoAddLog($"Document Remark : {DocRemark}")
                                    DoAddLog($"Match Document No : {MatchDocNo}")
                                    Application.DoEvents()
                                    '==========================================================================================

                                    'Prepare Properties to Query
                                    Dim dvSrcDetail As New DataView(dsExcelImport.Tables(0))
                                    ' Every row of the document becomes one of its lines, in sheet
                                    ' order. The rows are picked with the same generated filter as
                                    ' the header.
                                    dvSrcDetail.RowFilter = cmdFindRecord.GenerateScript(False)

                                    Dim sFilteredPropertyListForDetail As New List(Of String)
                                    ' Only the columns DoCalculate reads for lines. Tax Type ID is
                                    ' added when the file has it, like the optional header column
                                    ' above.
                                    sFilteredPropertyListForDetail.AddRange(New String() {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "Tax", "TaxAmt", "Amount", "Classification"})

                                    If dsExcelImport.Tables(0).Columns.Contains("Tax Type ID") Then
                                        sFilteredPropertyListForDetail.Add("Tax Type ID")
                                    End If

                                    Dim sFilteredPropertyArrayForDetail As String() = sFilteredPropertyListForDetail.ToArray

                                    Dim dtSrcDetail As DataTable = dvSrcDetail.ToTable(False, sFilteredPropertyArrayForDetail)

                                    Dim iSeq As Integer = 0
                                    ' This loop only logs the lines. Convert.ToDecimal throws on
                                    ' text that is not a number; its message is logged, and
                                    ' DoCalculate fails the document on it.
                                    For Each x As DataRow In dtSrcDetail.Rows

                                        '==========================================================================================
                                        iSeq += 1
                                        ' A Stock ID of 00 is shown as blank, the same way
                                        ' DoCalculate stores it.
                                        Dim StockID As String = If(x("Stock ID").ToString = "00", String.Empty, x("Stock ID").ToString)
                                        Dim UOMID As String = x("UOM ID").ToString
                                        Dim Remark As String = x("Item Remark 1").ToString
                                        Dim Qty As Decimal = 0.0
                                        Dim Price As Decimal = 0.0
                                        Dim Discount As Decimal = 0.0
                                        Dim itemTax As String = x("Tax").ToString()
                                        Dim itemTaxAmount As Decimal = 0.0
                                        Dim itemClassification As String = x("Classification").ToString
                                        Dim TaxTypeID = SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(x, "Tax Type ID")

                                        ' One Try covers all four conversions, so the first
                                        ' failure skips the rest for that row. With an unreadable
                                        ' TaxAmt, Quantity, Unit Price and Discount are all logged
                                        ' as 0, even when they are valid.
                                        Try
                                        If Not String.IsNullOrEmpty(x("TaxAmt").ToString()) Then
                                            itemTaxAmount = Convert.ToDecimal(x("TaxAmt"))
                                        End If

                                        If Not String.IsNullOrEmpty(x("Quantity").ToString()) Then
                                            Qty = Convert.ToDecimal(x("Quantity"))
                                        End If

                                        If Not String.IsNullOrEmpty(x("Unit Price").ToString()) Then
                                            Price = Convert.ToDecimal(x("Unit Price"))
                                        End If

                                        If Not String.IsNullOrEmpty(x("Discount").ToString()) Then
                                            Discount = Convert.ToDecimal(x("Discount"))
                                        End If
                                        Catch exLog As Exception
                                            DoAddLog(exLog.Message)
                                        End Try

                                        DoAddLog($"   Item No: {iSeq.ToString}")
                                        DoAddLog($"   Stock ID: {StockID}")
                                        DoAddLog($"   UOM ID: {UOMID}")
                                        DoAddLog($"   Item Remark 1 : {Remark}")
                                        DoAddLog($"   Quantity : {Qty.ToString("N0")}")
                                        DoAddLog($"   Unit Price : {Price.ToString("N2")}")
                                        DoAddLog($"   Discount : {Discount.ToString("N2")}")

                                        DoAddLog($"   Tax : {itemTax}")
                                        DoAddLog($"   TaxAmt : {itemTaxAmount.ToString("N2")}")
                                        DoAddLog($"   Classification : {itemClassification}")
                                        DoAddLog($"   Tax Type ID : {TaxTypeID}")
                                        Application.DoEvents()

                                    Next

                                    '=====================================================================================================
                                    'Calculation
                                    Dim defAcSupDebitNoteM As New ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteM
                                    ' Empty models passed ByRef to DoCalculate. They are replaced
                                    ' with the built header and lines only when the whole document
                                    ' converts.
                                    Dim defAcSupDebitNoteD As New List(Of ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteD)
                                    Dim isCalculated As Boolean = False
                                    Dim strErr As String = String.Empty

                                    isCalculated = DoCalculate(dtSrcMaster, dtSrcDetail, defAcSupDebitNoteM, defAcSupDebitNoteD, myCompanySetting, mySmartEInvoiceRestApiClientManager, strErr)

                                    'Stop Process if Found Error
                                    If isHasError Then
                                        ' Checked before isCalculated, because DoCalculate also
                                        ' returns False for these data errors. This branch turns
                                        ' them into a move of the file to Error after its other
                                        ' documents, instead of letting the throw below end the
                                        ' run.
                                        DoAddLog("----------------------------------------------------------------------------------------------------")
                                        DoAddLog(ErrorMsg)
                                        SyncErrorLog.AppendLine($"{myDocNo}: {ErrorMsg}")
                                        DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                        isHasError = False
                                        ErrorMsg = ""
                                        isMoveToError = True

                                        ' Leaves the loop over this document's header row. The
                                        ' outer loop then goes on with the next Document Number,
                                        ' and nothing of this document is saved.
                                        Exit For

                                    End If

                                    ' Any other DoCalculate failure ends the whole run through the
                                    ' outer Catch, for example a failed query. A Document Date
                                    ' outside the accepted formats or a Currency Rate that is not
                                    ' a number took the isHasError path above.
                                    ' Later documents and files are not processed, and this file
                                    ' stays in the import folder.
                                    If isCalculated = False Then
                                        Throw New Exception(strErr)
                                    End If
                                    Application.DoEvents()

                                    '=====================================================================================================
                                    'Saving
                                    lblProgress.Text = $"Saving document: {myDocNo}..."
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    Dim isSaved As Boolean = False
                                    Dim strSaveError As String = String.Empty
                                    ' Header and lines are inserted in one transaction inside
                                    ' DoSaveToDatabase. On failure none of this document's rows is
                                    ' committed, and the throw ends the run.
                                    isSaved = DoSaveToDatabase(defAcSupDebitNoteM, defAcSupDebitNoteD, strSaveError, dtSrcMaster)

                                    If isSaved = False Then
                                        Throw New Exception(strSaveError)
                                    End If

                                    '=====================================================================================================
                                    'Posting
                                    lblProgress.Text = $"Posting document: {myDocNo}..."
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    Dim isNoExistError As Boolean = False
                                    Dim strPostError As String = String.Empty
                                    ' Posting uses its own connection after the save has
                                    ' committed. If posting fails, the saved header and lines stay
                                    ' in the database, and the run ends through the throw below.
                                    isNoExistError = DoPostingTransaction(defAcSupDebitNoteM, strPostError)

                                    If isNoExistError = False Then
                                        Throw New Exception(strPostError)
                                    End If

                                Next 'Loop Master

                            Else
                                DoAddLog($"Record skipped due to Document already exists: {myDocNo}")
                                Application.DoEvents()
                            End If

                        Next



                        ' Reached after the file's document loop ends. The run-level flag is set
                        ' here, because Continue For skips the status check at the end of the loop
                        ' body.
                        If isMoveToError Then
                            isFoundCurrentlyLockedRecord = True

                            If Not Directory.Exists(errorfolder) Then
                                Directory.CreateDirectory(errorfolder)
                            End If

                            Try
                                File.Copy(xfile, Path.Combine(errorfolder, Path.GetFileName(xfile)), True)
                                File.Delete(xfile)
                            Catch ex As Exception
                                SyncErrorLog.AppendLine($"Failed to move file to {errorfolder}. {ex.Message}")
                            End Try
                            ' Cleared so the next file starts clean; the reset at the top of
                            ' DoSyncData runs only once per run.
                            isMoveToError = False

                            Continue For

                        End If


                        ' Reached when no row failed a tax check and no document hit a data error.
                        ' Documents skipped because they already exist do not prevent this move.
                        If Not Directory.Exists(processedfolder) Then
                            Directory.CreateDirectory(processedfolder)
                        End If

                        Try

                            ' Overwrite replaces an earlier file of the same name in Processed.
                            ' When this file had a duplicate document, the source is copied but
                            ' not deleted, so it stays in the import folder.
                            File.Copy(xfile, Path.Combine(processedfolder, Path.GetFileName(xfile)), True)
                            If Not isFileLockedRecord Then File.Delete(xfile)

                        Catch ex As Exception
                            ' A copy or delete failure here is logged and fails the file.
                            DoAddLog(ex.Message)
                            SyncErrorLog.AppendLine($"Failed to move file to {processedfolder}. {ex.Message}")
                            SyncStatus = SyncStatusEnum.Failed
                            Application.DoEvents()
                        End Try

                    End If
                End If
                ' Feeds any per-file failure into the run-level flag, whether a location, a
                ' supplier or a failed move to Processed. The invalid-column and Error-folder
                ' paths skip this line, so they set the flag themselves.
                If SyncStatus = SyncStatusEnum.Failed Then isFoundCurrentlyLockedRecord = True

            Next

            ' The status set here replaces any per-file SyncStatus set above. It is Failed when a
            ' duplicate Document Number was found or any file failed its checks or went to Error.
            If isFoundCurrentlyLockedRecord = False Then
                ' Success is reported only when no file set the run-level flag during the loop.
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Also catches failures of the database lookups, the file listing and the spreadsheet
            ' import. Only the exception message is kept in SyncErrorLog, without the file name or
            ' document number.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()

        End Try

    End Sub

    ''' <summary>
    ''' Turns one document's header table and line table into an AcSupDebitNoteM and its
    ''' AcSupDebitNoteD list, returned through the ByRef parameters. Header values come from the
    ''' file, the supplier record and the company setting. Line amounts come from the file's Amount
    ''' and TaxAmt and are converted to local currency with Currency Rate, and header totals are
    ''' sums of the lines. Returns True on success. On failure paramError holds the message, and
    ''' data problems also set isHasError and ErrorMsg for the caller.
    ''' </summary>
    Private Function DoCalculate(paramSupDebitNoteM As DataTable, paramSupDebitNoteD As DataTable, ByRef paramAcSupDebitNoteM As SmartAcc.DynaMod.Models.AcSupDebitNoteM, ByRef paramAcSupDebitNoteD As List(Of SmartAcc.DynaMod.Models.AcSupDebitNoteD), paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' False is the default result, so the early exit on a zero rate returns False.
        DoCalculate = False

        Dim isSuccess As Boolean = False

        ' The same setting object the caller built once for the run.
        Dim myCompanySetting As SmartCompanySystemSetting = paramCompanySetting

        Try

            ' Every header and line this import creates carries this user in CreateBy and EditBy.
            Dim UserID As String = "SMART"
            ' One timestamp for the whole document, so the header and its lines share the same
            ' CreateDate and EditDate.
            Dim dtNow = Now
            ' Day first, with one or two digits for day and month and a four-digit year, read with
            ' the invariant culture. So 7/3 followed by a year reads as 7 March, not 3 July. Any
            ' other layout, including one with a time part, throws and fails the document.
            Dim dateformats() As String = {"d/M/yyyy", "d/MM/yyyy", "dd/M/yyyy", "dd/MM/yyyy"}

            ' The caller passes a single header row, so the body runs once. With more rows, each
            ' pass would replace the ByRef outputs and the last row would be returned.
            For Each mRow As DataRow In paramSupDebitNoteM.Rows

                '=====================================================================================================================
                'Prepare Data for Master
                Dim AcCompanyID As String = Me.AcCompanyID
                Dim DocNo As String = mRow("Document Number").ToString
                Dim DocDate As Date = Date.ParseExact(mRow("Document Date").ToString.Trim, dateformats, Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AllowWhiteSpaces)
                Dim LocationID As String = mRow("Location ID").ToString
                Dim Supp As String = mRow("Supplier ID").ToString
                Dim ImportedGrouppedTerm As String = "CASH"
                Dim DocRef As String = mRow("Document Reference").ToString
                Dim DocRemark As String = mRow("Document Remark").ToString
                ' CDec parses the text with the current culture. An empty or non-numeric cell
                ' throws and fails the document.
                Dim CurrencyRate As Decimal = CDec(mRow("Currency Rate").ToString)
                Dim eInvoiceRefNumberCustom As String = String.Empty

                ' Optional column: when it is absent or DBNull, the customs reference stays blank.
                If paramSupDebitNoteM.Columns.Contains("EInvoiceRefNumberCustom") AndAlso Not IsDBNull(mRow("EInvoiceRefNumberCustom")) Then eInvoiceRefNumberCustom = mRow("EInvoiceRefNumberCustom").ToString()

                Dim hasMoreThanOneTaxTypeID As Boolean = False
                ' Works from the line table and sets hasMoreThanOneTaxTypeID ByRef when the lines
                ' carry more than one Tax Type ID. The result becomes the header's document-level
                ' tax type.
                Dim AcEInvoiceItemTaxTypeID_Document As String = SmartIntegrationLib.GetDocumentEInvoiceItemTaxTypeID(paramSupDebitNoteD, "Tax Type ID", hasMoreThanOneTaxTypeID)

                If hasMoreThanOneTaxTypeID Then
                    DoAddLog($"Document {DocNo} has more than one {"Tax Type ID"}. Document level Tax Type set to {AcEInvoiceItemTaxTypeID_Document} from the first line.")
                End If

                '=====================================================================================================================
                'Check if Currency Rate is valid
                If CurrencyRate = 0 Then
                    ' A zero rate would make every local amount 0. Text such as 0.00 also parses
                    ' to zero and stops here. The early exit returns False with isHasError set, so
                    ' the caller sends the file to Error and goes on with the next document.
                    isHasError = True
                    ErrorMsg = $"Currency Rate cannot be 0. Import failed."
                    Exit Function
                End If

                '=====================================================================================================================
                'Prepare Data for Master
                Dim SupplierDONumber As String = DocNo
                ' The file's Document Number also serves as the header's supplier invoice number
                ' (the SupplierDONumber variable just above), while the SupplierDONumber field is
                ' stored empty.
                Dim MatchDocNo As String = mRow("Match Document No").ToString
                ' A blank Match Document No is stored as NA, both in the header's AcSupInvoiceMID
                ' and in each line's MatchDocumentNo.
                If String.IsNullOrEmpty(MatchDocNo) Then
                    MatchDocNo = "NA"
                End If
                '-------------------------------------------------------------------------------------------------------------------

                Dim defAcSupDebitNoteM As New ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteM
                ' Built locally and copied to the ByRef outputs only after the totals are done.
                Dim defAcSupDebitNoteD As New List(Of ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteD)
                Dim objSmartEInvoiceRestApiClientManager As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                ' Supplier record read through the shared run connection. It supplies the currency
                ' and, for self-billed suppliers, the supplier-side e-invoice identity.
                Dim thisSupplier As New AcSupplier(Supp, myConnection)

                ' The header fields are filled in one block. The many zero, empty, N and Nothing
                ' values mark totals not yet summed and e-invoice submission, validation and
                ' cancel steps not yet done.
                With defAcSupDebitNoteM

                    ' The document number becomes the header key; the caller checked that no note
                    ' with this number exists.
                    .AcSupDebitNoteMID = DocNo
                    .AcSupplierID = Supp
                    .AcLocationID = LocationID
                    .DocumentDate = DocDate
                    .AcTermID = ImportedGrouppedTerm
                    .SupplierDONumber = String.Empty
                    .SupplierInvoiceNumber = SupplierDONumber
                    ' Totals start at zero and are replaced by line sums after the detail loop.
                    .DocumentItemGrossTotal = 0.0
                    .DocumentItemDiscountTotal = 0.0
                    .DocumentItemTaxTotal = 0.0
                    .DocumentItemTotalPrice = 0.0
                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0.0
                    .DocumentNetAmount = 0.0
                    .DocumentCentBalance = 0.0
                    .DocumentFinalAmount = 0.0
                    ' The currency comes from the supplier record, not from the file; the file
                    ' supplies only the rate.
                    .AcCurrencyID = thisSupplier.AcCurrencyID
                    .CurrencyRate = CurrencyRate
                    .DocumentLocalItemTaxTotal = 0.0
                    .DocumentLocalItemTotalPrice = 0.0
                    .DocumentLocalDiscountAmount = 0.0
                    .DocumentLocalNetAmount = 0.0
                    .DocumentLocalCentBalance = 0.0
                    .DocumentLocalFinalAmount = 0.0
                    .AcSupInvoiceMID = MatchDocNo
                    .DocumentReason = String.Empty
                    .RefDocumentNo = DocRef
                    .DocumentRemark = DocRemark
                    .ExtraRemark1 = String.Empty
                    .ExtraRemark2 = String.Empty
                    .ExtraRemark3 = String.Empty
                    .ExtraRemark4 = String.Empty
                    .DocumentNote = String.Empty
                    ' Fixed flags for every imported note: not cancelled, no GST, no deferred GST,
                    ' and no SVT or SLT.
                    .IsCancel = "N"
                    .CreateBy = UserID
                    .CreateDate = dtNow
                    .EditBy = UserID
                    .EditDate = dtNow
                    .Stamp = 0
                    .ImportDeclarationNumber = String.Empty
                    .AcCompanyID = AcCompanyID
                    .IsEnableGST = "N"
                    .DocumentItemGrossTotalWithGST = 0.0
                    .DocumentItemGrossTotalWithoutGST = 0.0
                    .DocumentItemDiscountAmountWithGST = 0.0
                    .DocumentItemDiscountAmountWithoutGST = 0.0
                    .DocumentItemTotalPriceWithGST = 0.0
                    .DocumentItemTotalPriceWithoutGST = 0.0
                    .DocumentItemGSTAmount = 0.0
                    .DocumentItemLocalGSTAmount = 0.0
                    .DocumentLocalItemGrossTotal = 0.0
                    .DocumentLocalItemGrossTotalWithGST = 0.0
                    .DocumentLocalItemGrossTotalWithoutGST = 0.0
                    .DocumentLocalItemDiscountTotalWithGST = 0.0
                    .DocumentLocalItemDiscountTotalWithoutGST = 0.0
                    ' Posting accounts, department and job come from the company setting, not from
                    ' the file.
                    .AccountNoTrade = myCompanySetting.AccountNoTradeCreditorControl
                    .AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                    .AcAccountJobID = myCompanySetting.AcAccountJobID
                    .AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
                    .AccountNoTax = myCompanySetting.AccountNoSalesTax
                    .IsDeferredGST = "N"
                    .GSTDocumentDate = DocDate
                    .DocumentItemGSTAdjustmentAmount = 0.0
                    .DocumentItemLocalGSTAdjustmentAmount = 0.0
                    .DocumentItemGSTSystemAmount = 0.0
                    .DocumentItemLocalGSTSystemAmount = 0.0
                    .AcPurchaseGroupMID = "SYSTEM"
                    .SSTExemptionCertNumber = String.Empty
                    .IsEnableSVT = "N"
                    .IsEnableSLT = "N"

                    ' Whether e-invoicing applies is decided by the company setting for the
                    ' document's own date.
                    If myCompanySetting.IsEInvoiceMYSEffective(DocDate) = True Then
                        .IsEnableEInvoiceMYS = "Y"
                    Else
                        .IsEnableEInvoiceMYS = "N"
                    End If

                    ' New notes start in the Ready to Submit flow with empty document and overall
                    ' status.
                    .AcEInvoiceDocumentFlowID = "Ready to Submit"
                    .AcEInvoiceDocumentStatusID = String.Empty
                    .AcEInvoiceDocumentOverallStatusID = String.Empty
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
                    .IsConsolidatedEInvoice = "N"
                    .EInvoiceDocumentNumber_Consolidated = Nothing

                    '===================================================================================================================================================================================================================
                    'Supplier EInvoice Setup
                    '===================================================================================================================================================================================================================
                    If thisSupplier.EInvoiceIsSelfBilledSupplier = "N" Then

                        ' This branch runs when the supplier's self-billed flag is N, and the
                        ' company's own details fill the supplier side. Any other value, blank
                        ' included, takes the Else branch, where the supplier record supplies
                        ' them.
                        .EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName
                        .EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN
                        .EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber
                        .EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType
                        .EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                        .EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                        .EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                        .EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY
                        .EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail
                        .AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID
                        .EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription

                        ' In this branch an empty SST or tourism tax number is stored as NA. The
                        ' self-billed branch copies the supplier's values as they are.
                        If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                            .EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
                        Else
                            .EInvoiceRegSSTNumber_Supplier = "NA"
                        End If

                        If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                            .EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
                        Else
                            .EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                        End If

                        .EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0
                        .EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1
                        .EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2
                        .EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone
                        .EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName
                        .AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID
                        .AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID
                        .EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber

                    Else

                        .EInvoiceRegName_Supplier = thisSupplier.EInvoiceRegName
                        .EInvoiceRegTIN_Supplier = thisSupplier.EInvoiceRegTIN
                        .EInvoiceRegNumber_Supplier = thisSupplier.EInvoiceRegNumber
                        .EInvoiceSupplierRegType = thisSupplier.EInvoiceRegType
                        .EInvoiceSupplierRegNumber_NRIC = thisSupplier.EInvoiceRegNumber_NRIC
                        .EInvoiceSupplierRegNumber_PASSPORT = thisSupplier.EInvoiceRegNumber_PASSPORT
                        .EInvoiceSupplierRegNumber_BRN = thisSupplier.EInvoiceRegNumber_BRN
                        .EInvoiceSupplierRegNumber_ARMY = thisSupplier.EInvoiceRegNumber_ARMY
                        .EInvoiceRegEmail_Supplier = thisSupplier.EInvoiceRegEmail
                        .AcEInvoiceSupplierMSICID_Supplier = thisSupplier.AcEInvoiceSupplierMSICID
                        .EInvoiceRegBusinessActivityDescription_Supplier = thisSupplier.EInvoiceRegBusinessActivityDescription
                        .EInvoiceRegSSTNumber_Supplier = thisSupplier.EInvoiceRegSSTNumber
                        .EInvoiceRegTourismTaxRegNumber_Supplier = thisSupplier.EInvoiceRegTourismTaxRegNumber
                        .EInvoiceAddressLine0_Supplier = thisSupplier.EInvoiceAddressLine0
                        .EInvoiceAddressLine1_Supplier = thisSupplier.EInvoiceAddressLine1
                        .EInvoiceAddressLine2_Supplier = thisSupplier.EInvoiceAddressLine2
                        .EInvoiceAddressPostalZone_Supplier = thisSupplier.EInvoiceAddressPostalZone
                        .EInvoiceAddressCityName_Supplier = thisSupplier.EInvoiceAddressCityName
                        .AcEInvoiceAddressStateID_Supplier = thisSupplier.AcEInvoiceAddressStateID
                        .AcEInvoiceAddressCountryID_Supplier = thisSupplier.AcEInvoiceAddressCountryID
                        .EInvoiceRegContactNumber_Supplier = thisSupplier.EInvoiceRegContactNumber

                    End If


                    ' The buyer side is filled from the company setting whichever branch filled
                    ' the supplier side. Its SST number falls back to NA the same way.
                    .EInvoiceRegName_Buyer = myCompanySetting.EInvoiceRegName
                    .EInvoiceRegTIN_Buyer = myCompanySetting.EInvoiceRegTIN
                    .EInvoiceRegNumber_Buyer = myCompanySetting.EInvoiceRegNumber
                    .EInvoiceBuyerIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                    .EInvoiceBuyerRegType = myCompanySetting.EInvoiceRegType
                    .EInvoiceBuyerRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                    .EInvoiceBuyerRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                    .EInvoiceBuyerRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                    .EInvoiceBuyerRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY
                    If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                        .EInvoiceRegSSTNumber_Buyer = myCompanySetting.EInvoiceRegSSTNumber
                    Else
                        .EInvoiceRegSSTNumber_Buyer = "NA"
                    End If
                    .EInvoiceRegEmail_Buyer = myCompanySetting.EInvoiceRegEmail
                    .EInvoiceAddressLine0_Buyer = myCompanySetting.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Buyer = myCompanySetting.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Buyer = myCompanySetting.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Buyer = myCompanySetting.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Buyer = myCompanySetting.EInvoiceAddressCityName
                    .AcEInvoiceAddressStateID_Buyer = myCompanySetting.AcEInvoiceAddressStateID
                    .AcEInvoiceAddressCountryID_Buyer = myCompanySetting.AcEInvoiceAddressCountryID
                    .EInvoiceRegContactNumber_Buyer = myCompanySetting.EInvoiceRegContactNumber

                    .EInvoiceVersion = objSmartEInvoiceRestApiClientManager.EInvoiceVersion
                    ' Document type 13 marks a self-billed supplier, and other notes carry NA.
                    If thisSupplier.EInvoiceIsSelfBilledSupplier = "N" Then
                        .AcEInvoiceDocumentTypeID = "NA"
                    Else
                        .AcEInvoiceDocumentTypeID = "13" 'Self-Billed Supplier
                    End If
                    ' The e-invoice document number is the same as the debit note number.
                    .EInvoiceDocumentNumber = .AcSupDebitNoteMID
                    .EInvoiceValidationUUID_Original = String.Empty
                    .EInvoiceCancelReason = String.Empty
                    ' The e-invoice date is the day of the import, not the Document Date. The time
                    ' part is taken from the clock, to the second.
                    .EInvoiceDate = Date.Now.Date
                    .EInvoicedatetime = New DateTime(.EInvoiceDate.Value.Year, .EInvoiceDate.Value.Month, .EInvoiceDate.Value.Day, Now.Hour, Now.Minute, Now.Second)
                    .EInvoiceIssuerDigitalSignature = String.Empty
                    .AcEInvoiceCurrencyID = thisSupplier.AcCurrencyID
                    ' The e-invoice currency and rate repeat the supplier's currency and the
                    ' file's Currency Rate.
                    .EInvoiceCurrencyRate = CurrencyRate
                    .AcEInvoiceBillingFrequencyID = String.Empty
                    .EInvoiceBillingPeriodStartDate = Nothing
                    .EInvoiceBillingPeriodEndDate = Nothing
                    .AcEInvoiceItemTaxTypeID_Document = AcEInvoiceItemTaxTypeID_Document
                    .EInvoiceDocumentTaxAmountPerTaxType = 0.0
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0.0
                    .EInvoiceDocumentTaxExemptionDetails = Nothing
                    .EInvoiceDocumentAmountExemptedFromTax = 0.0
                    .EInvoiceTotalExcludingTax = 0.0
                    .EInvoiceTotalIncludingTax = 0.0
                    .EInvoiceTotalNetAmount = 0.0
                    .EInvoiceTotalDiscountValue = 0.0
                    .EInvoiceTotalFeeChargeAmount = 0.0
                    .EInvoiceTotalTaxAmount = 0.0
                    .EInvoiceTotalPayableAmount = 0.0
                    .EInvoiceRoundingAmount = 0.0
                    .AcEInvoicePaymentModeID = String.Empty
                    .EInvoiceSupplierBankAccountNumber = String.Empty
                    .EInvoicePaymentTerms = String.Empty
                    .EInvoicePrePaymentAmount = 0.0
                    .EInvoicePrePaymentDate = Nothing
                    .EInvoicePrePaymentdatetime = Nothing
                    .EInvoicePrePaymentReferenceNumber = Nothing
                    .EInvoiceBillReferenceNumber = Nothing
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
                    ' Filled from the optional EInvoiceRefNumberCustom column, and blank
                    ' otherwise.
                    .EInvoiceCustomsFormReferenceNumber = eInvoiceRefNumberCustom
                    .EInvoiceIncoterms = String.Empty
                    .EInvoiceFreeTradeAgreement = String.Empty
                    .EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                    .EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                    .EInvoiceAdditionalDiscountAmount = 0.0
                    .EInvoiceAdditionalFeeAmount = 0.0
                    .EInvoiceOtherChargesIsEnabled = "N"
                    .EInvoiceOtherChargesAmount = 0.0
                    .EInvoiceOtherChargesReason = String.Empty
                    .EInvoiceSubmissionUUID = String.Empty
                    .EInvoiceValidationUUID = String.Empty
                    .EInvoiceValidationdatetime = Nothing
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
                    .EInvoiceGetSubmissionOutputdatetimeReceived = Nothing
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
                    .EInvoiceGetSubmissionOutputDocumentdatetimeIssued = Nothing
                    .EInvoiceGetSubmissionOutputDocumentdatetimeReceived = Nothing
                    .EInvoiceGetSubmissionOutputDocumentdatetimeValidated = Nothing
                    .EInvoiceGetSubmissionOutputDocumentTotalSales = 0.0
                    .EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0.0
                    .EInvoiceGetSubmissionOutputDocumentNetAmount = 0.0
                    .EInvoiceGetSubmissionOutputDocumentTotal = 0.0
                    .EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                    .EInvoiceGetSubmissionOutputCanceldatetime = Nothing
                    .EInvoiceGetSubmissionOutputRejectRequestdatetime = Nothing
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
                    .DocumentItemAdvanceCostAmount = 0
                    .DocumentItemLocalAdvanceCostAmount = 0
                    .AdvanceCostCalculationMethod = String.Empty

                End With

                '=====================================================================================================================
                'Prepare Data for Detail

                Dim seqNo As Integer = 0
                ' Builds one line per detail row, numbered 1, 2, 3 in sheet order for both ItemNo
                ' and ItemDisplaySeq.
                For Each y As DataRow In paramSupDebitNoteD.Rows

                    seqNo += 1
                    ' A Stock ID of 00 is stored as blank.
                    Dim StockID As String = If(y("Stock ID").ToString() = "00", String.Empty, y("Stock ID").ToString())
                    Dim UOMID As String = y("UOM ID").ToString
                    Dim Remark As String = y("Item Remark 1").ToString
                    Dim Qty As Decimal = 0.0
                    Dim Price As Decimal = 0.0
                    Dim PriceInput As String = String.Empty
                    Dim Discount As Decimal = 0.0
                    Dim TaxInput As String = "N"
                    Dim itemClassification As String = y("Classification").ToString
                    Dim TaxTypeID = SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(y, "Tax Type ID")
                    Dim Tax As Integer = 0
                    Dim itemTaxAmount As Decimal = 0.0
                    Dim itemTax As String = y("Tax").ToString()
                    Dim itemAmount As String = y("Amount").ToString()
                    Dim Amount As Decimal = 0.0

                    ' Convert.ToDecimal reads text with the current culture, and blank cells leave
                    ' 0. A non-numeric cell throws FormatException, which the Catch at the end
                    ' turns into a document data error.
                    If Not String.IsNullOrEmpty(y("Quantity").ToString()) Then
                        Qty = Convert.ToDecimal(y("Quantity"))
                    End If

                    If Not String.IsNullOrEmpty(y("Unit Price").ToString()) Then
                        Price = Convert.ToDecimal(y("Unit Price"))
                    End If

                    If Not String.IsNullOrEmpty(y("Discount").ToString()) Then
                        Discount = Convert.ToDecimal(y("Discount"))
                    End If

                    If Tax = 0 Then
                        TaxInput = "N"
                    Else
                        TaxInput = "Y"
                    End If

                    ' TaxAmt is taken from the file as given. No tax is computed from a rate here,
                    ' and ItemGSTPercent stays 0.
                    If Not String.IsNullOrEmpty(y("TaxAmt").ToString()) Then
                        itemTaxAmount = Convert.ToDecimal(y("TaxAmt"))
                    End If

                    ' The file's Amount is the line value used for every line total; it is not
                    ' checked against Quantity times Unit Price.
                    If Not String.IsNullOrEmpty(y("Amount").ToString()) Then
                        Amount = Convert.ToDecimal(y("Amount"))
                    End If


                    Dim dNew As New ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteD
                    With dNew

                        ' Each line gets a new GUID as its key, so line keys do not depend on the
                        ' file's data.
                        .AcSupDebitNoteDID = System.Guid.NewGuid.ToString
                        .AcSupDebitNoteMID = defAcSupDebitNoteM.AcSupDebitNoteMID
                        .ItemNo = seqNo
                        .ItemDisplaySeq = seqNo
                        .AcCompanyID = AcCompanyID
                        .AcStockID = StockID
                        .AcStockUOMID = UOMID
                        .ItemUnitPrice = Price
                        .ItemQuantity = Qty
                        ' Rounded to two places with halves away from zero: 10.005 becomes 10.01
                        ' and -10.005 becomes -10.01.
                        .ItemGrossTotal = Math.Round(Amount, 2, MidpointRounding.AwayFromZero)
                        .ItemDiscountType = CType(Discount, String).ToString
                        ' Discount is stored as its own figure and is not subtracted from the
                        ' gross or the total price, which both equal the rounded Amount.
                        .ItemDiscountAmount = Discount
                        .ItemTaxInput = String.Empty
                        .ItemTaxAmount = itemTaxAmount
                        .ItemTotalPrice = Math.Round(Amount, 2, MidpointRounding.AwayFromZero)
                        .ItemCurrencyRate = CurrencyRate
                        ' Local amounts are the line amounts times the currency rate, each rounded
                        ' on its own. With Amount 100.00, TaxAmt 6.00 and a rate of 4.5, the local
                        ' gross is 450.00 and the local tax is 27.00.
                        .ItemLocalGrossTotal = Math.Round(.ItemGrossTotal * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                        .ItemLocalDiscountAmount = Math.Round(.ItemDiscountAmount * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                        .ItemLocalTaxAmount = Math.Round(.ItemTaxAmount * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                        .ItemLocalTotalPrice = Math.Round(.ItemTotalPrice * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                        .ItemRemark1 = Remark
                        .ItemRemark2 = String.Empty
                        .MatchIsActive = "N"
                        .MatchType = String.Empty
                        .MatchDocumentNo = MatchDocNo
                        .MatchItemNo = 0
                        .SupplierSKU = String.Empty
                        .CreateBy = UserID
                        .CreateDate = dtNow
                        .EditBy = UserID
                        .EditDate = dtNow
                        .Stamp = 0
                        ' The line's location comes from the company setting, while the file's
                        ' Location ID goes only on the header.
                        .AcLocationID = myCompanySetting.AcLocationID
                        ' The file's Tax code is stored on the line as given.
                        .AcTaxID = itemTax
                        .ItemIsGSTInclusive = TaxInput
                        .ItemIsCapitalGoods = "N"
                        .ItemGSTPercent = 0.0
                        ' With no GST rate, the with-GST and without-GST unit price, gross and
                        ' discount fields all equal the plain values.
                        .ItemUnitPriceInput = .ItemUnitPrice
                        .ItemUnitPriceWithGST = .ItemUnitPrice
                        .ItemUnitPriceWithoutGST = .ItemUnitPrice
                        .ItemGrossTotalWithGST = .ItemGrossTotal
                        .ItemGrossTotalWithoutGST = .ItemGrossTotal
                        .ItemDiscountAmountWithGST = .ItemDiscountAmount
                        .ItemDiscountAmountWithoutGST = .ItemDiscountAmount
                        ' The one with-GST field that differs: the line total plus TaxAmt. With
                        ' Amount 100.00 and TaxAmt 6.00 it is 106.00, and at a rate of 4.5 its
                        ' local value below is 477.00.
                        .ItemTotalPriceWithGST = Math.Round(.ItemTotalPrice + itemTaxAmount, 2, MidpointRounding.AwayFromZero)
                        .ItemTotalPriceWithoutGST = .ItemTotalPrice
                        .ItemGSTAmount = itemTaxAmount
                        ' The local GST uses the unrounded TaxAmt times the rate, rounded once, so
                        ' it matches ItemLocalTaxAmount above.
                        .ItemLocalGSTAmount = Math.Round(itemTaxAmount * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                        .ItemLocalGrossTotalWithGST = Math.Round(.ItemGrossTotalWithGST * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                        .ItemLocalGrossTotalWithoutGST = Math.Round(.ItemGrossTotalWithoutGST * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                        .ItemLocalDiscountAmountWithGST = Math.Round(.ItemDiscountAmountWithGST * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                        .ItemLocalDiscountAmountWithoutGST = Math.Round(.ItemDiscountAmountWithoutGST * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                        .ItemLocalTotalPriceWithGST = Math.Round(.ItemTotalPriceWithGST * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                        .ItemLocalTotalPriceWithoutGST = Math.Round(.ItemTotalPriceWithoutGST * .ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                        ' Line accounts, department and job also come from the company setting.
                        .AccountNoItem = myCompanySetting.AccountNoSales
                        .AccountNoGST = myCompanySetting.AccountNoGSTOutputControl
                        .AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                        .AcAccountJobID = myCompanySetting.AcAccountJobID
                        .AccountNoDeferredGST = myCompanySetting.AccountNoDeferredGSTInput
                        .ItemGSTAdjustmentAmount = 0.0
                        .ItemGSTSystemAmount = 0.0
                        .ItemLocalGSTAdjustmentAmount = 0.0
                        .ItemLocalGSTSystemAmount = 0.0
                        .AcTariffID = String.Empty
                        .StockBarcode = String.Empty
                        .ItemRemark3 = String.Empty
                        .AcEInvoiceItemClassificationID = itemClassification

                        ' The e-invoice description is Item Remark 1 cut to its first 300
                        ' characters.
                        If .ItemRemark1.Length <= 300 Then
                            .EInvoiceItemDescription = .ItemRemark1
                        Else
                            .EInvoiceItemDescription = .ItemRemark1.Substring(0, 300)
                        End If

                        .EInvoiceItemUnitPrice = .ItemUnitPriceWithoutGST
                        .AcEInvoiceItemTaxTypeID = TaxTypeID
                        ' The tax rate is 0 because no percent is set, and the tax amount is the
                        ' file's TaxAmt.
                        .EInvoiceItemTaxRate = .ItemGSTPercent
                        .EInvoiceItemTaxAmount = .ItemGSTAmount
                        .EInvoiceItemTaxExemptionDetails = String.Empty

                        ' Exemption details are set empty just above, so every line with tax type
                        ' E logs this warning. The line is still saved.
                        If .AcEInvoiceItemTaxTypeID = "E" AndAlso String.IsNullOrEmpty(.EInvoiceItemTaxExemptionDetails) Then
                            DoAddLog($"   WARNING: Item No {.ItemNo.ToString()} has Tax Type {.AcEInvoiceItemTaxTypeID} without Details of Tax Exemption. MyInvois will reject the submission.")
                        End If


                        .EInvoiceItemAmountExemptedFromTax = 0.0
                        .EInvoiceItemSubTotal = .ItemGrossTotalWithoutGST
                        .EInvoiceItemTotalExcludingTax = .ItemTotalPriceWithoutGST
                        .EInvoiceItemQuantity = .ItemQuantity

                        ' The e-invoice unit of measure keeps at most 5 characters, so PIECES
                        ' becomes PIECE.
                        If .AcStockUOMID.Length <= 5 Then
                            .EInvoiceItemMeasurement = .AcStockUOMID
                        Else
                            .EInvoiceItemMeasurement = .AcStockUOMID.Substring(0, 5)
                        End If

                        .EInvoiceItemDiscountRate = 0.0
                        .EInvoiceItemDiscountAmount = .ItemDiscountAmount
                        .EInvoiceItemFeeChargeRate = 0.0
                        .EInvoiceItemFeeChargeAmount = 0.0
                        .EInvoiceItemProductTariffCode = String.Empty
                        .AcEInvoiceItemOriginCountryID = String.Empty
                        .ItemAdvanceCostAmount = 0
                        .ItemLocalAdvanceCostAmount = 0

                    End With

                    defAcSupDebitNoteD.Add(dNew)

                Next

                'Calculate
                defAcSupDebitNoteM.DocumentItemGrossTotal = defAcSupDebitNoteD.Sum(Function(x) x.ItemGrossTotal)
                ' Header totals are plain sums of the already rounded line values. Take two lines
                ' of 100.00 and 50.00 with TaxAmt 6.00 and 3.00. Gross and total are 150.00, tax
                ' is 9.00, and net and final amount are 159.00.
                defAcSupDebitNoteM.DocumentItemDiscountTotal = defAcSupDebitNoteD.Sum(Function(x) x.ItemDiscountAmount)
                defAcSupDebitNoteM.DocumentItemTaxTotal = defAcSupDebitNoteD.Sum(Function(x) x.ItemTaxAmount)
                defAcSupDebitNoteM.DocumentItemTotalPrice = defAcSupDebitNoteD.Sum(Function(x) x.ItemTotalPrice)
                defAcSupDebitNoteM.DocumentDiscountType = String.Empty
                defAcSupDebitNoteM.DocumentDiscountAmount = 0
                defAcSupDebitNoteM.DocumentNetAmount = defAcSupDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                defAcSupDebitNoteM.DocumentCentBalance = 0
                defAcSupDebitNoteM.DocumentFinalAmount = defAcSupDebitNoteM.DocumentNetAmount
                ' Local totals sum the rounded local line values instead of converting the header
                ' totals, so they can differ by a cent or more. Two lines of 0.01 at a rate of 1.5
                ' each give 0.02 locally, a sum of 0.04, while 0.02 times 1.5 is 0.03.
                defAcSupDebitNoteM.DocumentLocalItemTaxTotal = defAcSupDebitNoteD.Sum(Function(x) x.ItemLocalTaxAmount)
                defAcSupDebitNoteM.DocumentLocalItemTotalPrice = defAcSupDebitNoteD.Sum(Function(x) x.ItemLocalTotalPrice)
                defAcSupDebitNoteM.DocumentLocalDiscountAmount = 0
                defAcSupDebitNoteM.DocumentLocalNetAmount = defAcSupDebitNoteD.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                defAcSupDebitNoteM.DocumentLocalCentBalance = 0
                defAcSupDebitNoteM.DocumentLocalFinalAmount = defAcSupDebitNoteM.DocumentLocalNetAmount
                defAcSupDebitNoteM.DocumentItemGrossTotalWithGST = defAcSupDebitNoteD.Sum(Function(x) x.ItemGrossTotalWithGST)
                defAcSupDebitNoteM.DocumentItemGrossTotalWithoutGST = defAcSupDebitNoteD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                defAcSupDebitNoteM.DocumentItemDiscountAmountWithGST = defAcSupDebitNoteD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                defAcSupDebitNoteM.DocumentItemDiscountAmountWithoutGST = defAcSupDebitNoteD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                defAcSupDebitNoteM.DocumentItemTotalPriceWithGST = defAcSupDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                defAcSupDebitNoteM.DocumentItemTotalPriceWithoutGST = defAcSupDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                defAcSupDebitNoteM.DocumentItemGSTAmount = defAcSupDebitNoteD.Sum(Function(x) x.ItemGSTAmount)
                defAcSupDebitNoteM.DocumentItemLocalGSTAmount = defAcSupDebitNoteD.Sum(Function(x) x.ItemLocalGSTAmount)
                defAcSupDebitNoteM.DocumentLocalItemGrossTotal = defAcSupDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotal)
                defAcSupDebitNoteM.DocumentLocalItemGrossTotalWithGST = defAcSupDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                defAcSupDebitNoteM.DocumentLocalItemGrossTotalWithoutGST = defAcSupDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                defAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithGST = defAcSupDebitNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                defAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST = defAcSupDebitNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)
                defAcSupDebitNoteM.DocumentItemGSTAdjustmentAmount = defAcSupDebitNoteD.Sum(Function(x) x.ItemGSTAdjustmentAmount)
                defAcSupDebitNoteM.DocumentItemLocalGSTAdjustmentAmount = defAcSupDebitNoteD.Sum(Function(x) x.ItemLocalGSTAdjustmentAmount)
                defAcSupDebitNoteM.DocumentItemGSTSystemAmount = defAcSupDebitNoteD.Sum(Function(x) x.ItemGSTSystemAmount)
                defAcSupDebitNoteM.DocumentItemLocalGSTSystemAmount = defAcSupDebitNoteD.Sum(Function(x) x.ItemLocalGSTSystemAmount)
                defAcSupDebitNoteM.SSTExemptionCertNumber = String.Empty
                defAcSupDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0.0
                defAcSupDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0.0
                defAcSupDebitNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                defAcSupDebitNoteM.EInvoiceDocumentAmountExemptedFromTax = 0.0
                ' E-invoice totals reuse the document figures. With no document discount,
                ' excluding tax equals the line total without GST, and including tax adds the GST
                ' sum. The payable amount equals the final amount, so the example above gives
                ' 150.00, 159.00 and 159.00.
                defAcSupDebitNoteM.EInvoiceTotalDiscountValue = defAcSupDebitNoteM.DocumentItemDiscountAmountWithoutGST
                defAcSupDebitNoteM.EInvoiceTotalFeeChargeAmount = 0.0
                defAcSupDebitNoteM.EInvoiceRoundingAmount = 0.0
                defAcSupDebitNoteM.EInvoiceTotalTaxAmount = defAcSupDebitNoteM.DocumentItemGSTAmount
                defAcSupDebitNoteM.EInvoiceTotalNetAmount = defAcSupDebitNoteM.DocumentItemTotalPriceWithoutGST
                defAcSupDebitNoteM.EInvoiceTotalExcludingTax = defAcSupDebitNoteM.DocumentItemTotalPriceWithoutGST - defAcSupDebitNoteM.DocumentDiscountAmount
                defAcSupDebitNoteM.EInvoiceTotalIncludingTax = defAcSupDebitNoteM.EInvoiceTotalExcludingTax + defAcSupDebitNoteM.DocumentItemGSTAmount
                defAcSupDebitNoteM.EInvoiceTotalPayableAmount = defAcSupDebitNoteM.DocumentFinalAmount
                defAcSupDebitNoteM.DocumentItemAdvanceCostAmount = defAcSupDebitNoteD.Sum(Function(x) x.ItemAdvanceCostAmount)
                defAcSupDebitNoteM.DocumentItemLocalAdvanceCostAmount = defAcSupDebitNoteD.Sum(Function(x) x.ItemLocalAdvanceCostAmount)

                ' The outputs are assigned only after the whole document is built, so a failure
                ' partway leaves the caller's empty models in place.
                paramAcSupDebitNoteM = defAcSupDebitNoteM
                paramAcSupDebitNoteD = defAcSupDebitNoteD

            Next

            isSuccess = True

        Catch ex As Exception
            ' A date or amount that does not convert fails the document like a zero currency
            ' rate, so the caller sends the file to Error. Any other exception stops the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                isHasError = True
                ErrorMsg = ex.Message
            End If
            ' paramError is set for every failure, so the caller can throw it whenever isHasError
            ' was not set.
            paramError = ex.Message
            isSuccess = False
        End Try

        DoCalculate = isSuccess

    End Function

    ''' <summary>
    ''' Inserts one header row and its lines in a single transaction, copying each model property
    ''' into the column of the same name. Returns True once committed. On any failure it returns
    ''' False with the message in paramError, and none of the document's rows is committed.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcSupDebitNoteM As SmartAcc.DynaMod.Models.AcSupDebitNoteM, ByRef paramMyAcSupDebitNoteD As List(Of SmartAcc.DynaMod.Models.AcSupDebitNoteD), ByRef paramError As String, ByRef paramAcSupDebitNoteMFromExcel As DataTable) As Boolean
        Dim isSuccess As Boolean = False

        Try

            ' The condition 1 = 2 is never true, so the queries return only each table's column
            ' layout, with no rows. Fill turns that into empty DataTables with the right columns,
            ' and the command builders work from the same queries.
            Dim strSQLM As String = "SELECT * FROM AcSupDebitNoteM WHERE 1 = 2"
            Dim strSQLD As String = "SELECT * FROM AcSupDebitNoteD WHERE 1 = 2"

            ' The Using closes the connection even when an insert throws.
            Using cn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                ' Each builder derives the INSERT command for its table from the select query when
                ' Update runs.
                Dim dpAdapterM As New SqlClient.SqlDataAdapter(strSQLM, cn)
                Dim myBuilderM As New SqlClient.SqlCommandBuilder(dpAdapterM)

                Dim dpAdapterD As New SqlClient.SqlDataAdapter(strSQLD, cn)
                Dim myBuilderD As New SqlClient.SqlCommandBuilder(dpAdapterD)

                Dim dsM As New DataTable("AcSupDebitNoteM")
                ' Fill opens and closes the connection itself when it is closed.
                Call dpAdapterM.Fill(dsM)

                Dim dsD As New DataTable("AcSupDebitNoteD")
                Call dpAdapterD.Fill(dsD)

                '== Save Master Data ===============================================================================================
                Dim nr As DataRow = dsM.NewRow
                ' A row created with NewRow and added to the table is in the Added state, so
                ' Update sends an INSERT for it.
                nr("AcSupDebitNoteMID") = paramMyAcSupDebitNoteM.AcSupDebitNoteMID
                nr("AcSupplierID") = paramMyAcSupDebitNoteM.AcSupplierID
                nr("AcLocationID") = paramMyAcSupDebitNoteM.AcLocationID
                nr("DocumentDate") = paramMyAcSupDebitNoteM.DocumentDate
                ' A blank term falls back to CASH.
                nr("AcTermID") = If(String.IsNullOrEmpty(paramMyAcSupDebitNoteM.AcTermID), "CASH", paramMyAcSupDebitNoteM.AcTermID)
                nr("SupplierDONumber") = paramMyAcSupDebitNoteM.SupplierDONumber
                nr("SupplierInvoiceNumber") = paramMyAcSupDebitNoteM.SupplierInvoiceNumber
                nr("DocumentItemGrossTotal") = paramMyAcSupDebitNoteM.DocumentItemGrossTotal
                nr("DocumentItemDiscountTotal") = paramMyAcSupDebitNoteM.DocumentItemDiscountTotal
                nr("DocumentItemTaxTotal") = paramMyAcSupDebitNoteM.DocumentItemTaxTotal
                nr("DocumentItemTotalPrice") = paramMyAcSupDebitNoteM.DocumentItemTotalPrice
                nr("DocumentDiscountType") = paramMyAcSupDebitNoteM.DocumentDiscountType
                nr("DocumentDiscountAmount") = paramMyAcSupDebitNoteM.DocumentDiscountAmount
                nr("DocumentNetAmount") = paramMyAcSupDebitNoteM.DocumentNetAmount
                nr("DocumentCentBalance") = paramMyAcSupDebitNoteM.DocumentCentBalance
                nr("DocumentFinalAmount") = paramMyAcSupDebitNoteM.DocumentFinalAmount
                nr("AcCurrencyID") = paramMyAcSupDebitNoteM.AcCurrencyID
                nr("CurrencyRate") = paramMyAcSupDebitNoteM.CurrencyRate
                nr("DocumentLocalItemTaxTotal") = paramMyAcSupDebitNoteM.DocumentLocalItemTaxTotal
                nr("DocumentLocalItemTotalPrice") = paramMyAcSupDebitNoteM.DocumentLocalItemTotalPrice
                nr("DocumentLocalDiscountAmount") = paramMyAcSupDebitNoteM.DocumentLocalDiscountAmount
                nr("DocumentLocalNetAmount") = paramMyAcSupDebitNoteM.DocumentLocalNetAmount
                nr("DocumentLocalCentBalance") = paramMyAcSupDebitNoteM.DocumentLocalCentBalance
                nr("DocumentLocalFinalAmount") = paramMyAcSupDebitNoteM.DocumentLocalFinalAmount
                nr("AcSupInvoiceMID") = paramMyAcSupDebitNoteM.AcSupInvoiceMID
                nr("DocumentReason") = paramMyAcSupDebitNoteM.DocumentReason
                nr("RefDocumentNo") = paramMyAcSupDebitNoteM.RefDocumentNo
                nr("DocumentRemark") = paramMyAcSupDebitNoteM.DocumentRemark
                nr("ExtraRemark1") = paramMyAcSupDebitNoteM.ExtraRemark1
                nr("ExtraRemark2") = paramMyAcSupDebitNoteM.ExtraRemark2
                nr("ExtraRemark3") = paramMyAcSupDebitNoteM.ExtraRemark3
                nr("ExtraRemark4") = paramMyAcSupDebitNoteM.ExtraRemark4
                nr("DocumentNote") = paramMyAcSupDebitNoteM.DocumentNote
                nr("IsCancel") = paramMyAcSupDebitNoteM.IsCancel
                nr("CreateBy") = paramMyAcSupDebitNoteM.CreateBy
                nr("CreateDate") = paramMyAcSupDebitNoteM.CreateDate
                nr("EditBy") = paramMyAcSupDebitNoteM.EditBy
                nr("EditDate") = paramMyAcSupDebitNoteM.EditDate
                nr("Stamp") = paramMyAcSupDebitNoteM.Stamp
                nr("ImportDeclarationNumber") = paramMyAcSupDebitNoteM.ImportDeclarationNumber
                nr("AcCompanyID") = paramMyAcSupDebitNoteM.AcCompanyID
                nr("IsEnableGST") = paramMyAcSupDebitNoteM.IsEnableGST
                nr("DocumentItemGrossTotalWithGST") = paramMyAcSupDebitNoteM.DocumentItemGrossTotalWithGST
                nr("DocumentItemGrossTotalWithoutGST") = paramMyAcSupDebitNoteM.DocumentItemGrossTotalWithoutGST
                nr("DocumentItemDiscountAmountWithGST") = paramMyAcSupDebitNoteM.DocumentItemDiscountAmountWithGST
                nr("DocumentItemDiscountAmountWithoutGST") = paramMyAcSupDebitNoteM.DocumentItemDiscountAmountWithoutGST
                nr("DocumentItemTotalPriceWithGST") = paramMyAcSupDebitNoteM.DocumentItemTotalPriceWithGST
                nr("DocumentItemTotalPriceWithoutGST") = paramMyAcSupDebitNoteM.DocumentItemTotalPriceWithoutGST
                nr("DocumentItemGSTAmount") = paramMyAcSupDebitNoteM.DocumentItemGSTAmount
                nr("DocumentItemLocalGSTAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalGSTAmount
                nr("DocumentLocalItemGrossTotal") = paramMyAcSupDebitNoteM.DocumentLocalItemGrossTotal
                nr("DocumentLocalItemGrossTotalWithGST") = paramMyAcSupDebitNoteM.DocumentLocalItemGrossTotalWithGST
                nr("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcSupDebitNoteM.DocumentLocalItemGrossTotalWithoutGST
                nr("DocumentLocalItemDiscountTotalWithGST") = paramMyAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithGST
                nr("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST
                nr("AccountNoTrade") = paramMyAcSupDebitNoteM.AccountNoTrade
                nr("AcAccountDepartmentID") = paramMyAcSupDebitNoteM.AcAccountDepartmentID
                nr("AcAccountJobID") = paramMyAcSupDebitNoteM.AcAccountJobID
                nr("AccountNoDiscount") = paramMyAcSupDebitNoteM.AccountNoDiscount
                nr("AccountNoTax") = paramMyAcSupDebitNoteM.AccountNoTax
                nr("IsDeferredGST") = paramMyAcSupDebitNoteM.IsDeferredGST
                nr("GSTDocumentDate") = paramMyAcSupDebitNoteM.GSTDocumentDate
                nr("DocumentItemGSTAdjustmentAmount") = paramMyAcSupDebitNoteM.DocumentItemGSTAdjustmentAmount
                nr("DocumentItemLocalGSTAdjustmentAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalGSTAdjustmentAmount
                nr("DocumentItemGSTSystemAmount") = paramMyAcSupDebitNoteM.DocumentItemGSTSystemAmount
                nr("DocumentItemLocalGSTSystemAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalGSTSystemAmount
                nr("AcPurchaseGroupMID") = paramMyAcSupDebitNoteM.AcPurchaseGroupMID
                nr("SSTExemptionCertNumber") = paramMyAcSupDebitNoteM.SSTExemptionCertNumber
                nr("IsEnableSVT") = paramMyAcSupDebitNoteM.IsEnableSVT
                nr("IsEnableSLT") = paramMyAcSupDebitNoteM.IsEnableSLT
                nr("IsEnableEInvoiceMYS") = paramMyAcSupDebitNoteM.IsEnableEInvoiceMYS
                nr("AcEInvoiceDocumentFlowID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentFlowID
                nr("AcEInvoiceDocumentStatusID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentStatusID
                nr("AcEInvoiceDocumentOverallStatusID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentOverallStatusID
                ' Nullable date properties left as Nothing are written as DBNull, so the column
                ' gets SQL NULL. The same pattern repeats for the other optional dates below.
                If paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    nr("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    nr("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If

                If paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    nr("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    nr("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If

                If paramMyAcSupDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    nr("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    nr("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcSupDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If

                If paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    nr("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    nr("EInvoiceEligibleSubmitDateFrom") = paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateFrom
                End If

                If paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    nr("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    nr("EInvoiceEligibleSubmitDateTo") = paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateTo
                End If

                If paramMyAcSupDebitNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    nr("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    nr("EInvoiceEligibleScheduledSubmitDate") = paramMyAcSupDebitNoteM.EInvoiceEligibleScheduledSubmitDate
                End If

                If paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    nr("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    nr("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If

                If paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    nr("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    nr("EInvoiceEligibleRequestRejectDateTo") = paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateTo
                End If

                If paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    nr("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    nr("EInvoiceEligibleCancelDateFrom") = paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateFrom
                End If

                If paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    nr("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    nr("EInvoiceEligibleCancelDateTo") = paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateTo
                End If

                nr("IsConsolidatedEInvoice") = paramMyAcSupDebitNoteM.IsConsolidatedEInvoice
                nr("EInvoiceDocumentNumber_Consolidated") = paramMyAcSupDebitNoteM.EInvoiceDocumentNumber_Consolidated
                nr("EInvoiceRegName_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegName_Supplier
                nr("EInvoiceRegName_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegName_Buyer
                nr("EInvoiceRegTIN_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegTIN_Supplier
                nr("EInvoiceRegNumber_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegNumber_Supplier
                nr("EInvoiceSupplierIsMalaysian") = paramMyAcSupDebitNoteM.EInvoiceSupplierIsMalaysian
                nr("EInvoiceSupplierRegType") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegType
                nr("EInvoiceSupplierRegNumber_NRIC") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_NRIC
                nr("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT
                nr("EInvoiceSupplierRegNumber_BRN") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_BRN
                nr("EInvoiceSupplierRegNumber_ARMY") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_ARMY
                nr("EInvoiceRegSSTNumber_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegSSTNumber_Supplier
                nr("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                nr("EInvoiceRegEmail_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegEmail_Supplier
                nr("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcSupDebitNoteM.AcEInvoiceSupplierMSICID_Supplier
                nr("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                nr("EInvoiceRegTIN_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegTIN_Buyer
                nr("EInvoiceRegNumber_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegNumber_Buyer
                nr("EInvoiceBuyerIsMalaysian") = paramMyAcSupDebitNoteM.EInvoiceBuyerIsMalaysian
                nr("EInvoiceBuyerRegType") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegType
                nr("EInvoiceBuyerRegNumber_NRIC") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_NRIC
                nr("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT
                nr("EInvoiceBuyerRegNumber_BRN") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_BRN
                nr("EInvoiceBuyerRegNumber_ARMY") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_ARMY
                nr("EInvoiceRegSSTNumber_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegSSTNumber_Buyer
                nr("EInvoiceRegEmail_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegEmail_Buyer
                nr("EInvoiceAddressLine0_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressLine0_Supplier
                nr("EInvoiceAddressLine1_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressLine1_Supplier
                nr("EInvoiceAddressLine2_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressLine2_Supplier
                nr("EInvoiceAddressPostalZone_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressPostalZone_Supplier
                nr("EInvoiceAddressCityName_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressCityName_Supplier
                nr("AcEInvoiceAddressStateID_Supplier") = paramMyAcSupDebitNoteM.AcEInvoiceAddressStateID_Supplier
                nr("AcEInvoiceAddressCountryID_Supplier") = paramMyAcSupDebitNoteM.AcEInvoiceAddressCountryID_Supplier
                nr("EInvoiceAddressLine0_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressLine0_Buyer
                nr("EInvoiceAddressLine1_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressLine1_Buyer
                nr("EInvoiceAddressLine2_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressLine2_Buyer
                nr("EInvoiceAddressPostalZone_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressPostalZone_Buyer
                nr("EInvoiceAddressCityName_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressCityName_Buyer
                nr("AcEInvoiceAddressStateID_Buyer") = paramMyAcSupDebitNoteM.AcEInvoiceAddressStateID_Buyer
                nr("AcEInvoiceAddressCountryID_Buyer") = paramMyAcSupDebitNoteM.AcEInvoiceAddressCountryID_Buyer
                nr("EInvoiceRegContactNumber_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegContactNumber_Supplier
                nr("EInvoiceRegContactNumber_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegContactNumber_Buyer
                nr("EInvoiceVersion") = paramMyAcSupDebitNoteM.EInvoiceVersion
                nr("AcEInvoiceDocumentTypeID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentTypeID
                nr("EInvoiceDocumentNumber") = paramMyAcSupDebitNoteM.EInvoiceDocumentNumber
                nr("EInvoiceValidationUUID_Original") = paramMyAcSupDebitNoteM.EInvoiceValidationUUID_Original
                nr("EInvoiceCancelReason") = paramMyAcSupDebitNoteM.EInvoiceCancelReason
                nr("EInvoiceDate") = paramMyAcSupDebitNoteM.EInvoiceDate
                nr("EInvoiceDateTime") = paramMyAcSupDebitNoteM.EInvoicedatetime
                nr("EInvoiceIssuerDigitalSignature") = paramMyAcSupDebitNoteM.EInvoiceIssuerDigitalSignature
                nr("AcEInvoiceCurrencyID") = paramMyAcSupDebitNoteM.AcEInvoiceCurrencyID
                nr("EInvoiceCurrencyRate") = paramMyAcSupDebitNoteM.EInvoiceCurrencyRate
                nr("AcEInvoiceBillingFrequencyID") = paramMyAcSupDebitNoteM.AcEInvoiceBillingFrequencyID
                If paramMyAcSupDebitNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    nr("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    nr("EInvoiceBillingPeriodStartDate") = paramMyAcSupDebitNoteM.EInvoiceBillingPeriodStartDate
                End If

                If paramMyAcSupDebitNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    nr("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    nr("EInvoiceBillingPeriodEndDate") = paramMyAcSupDebitNoteM.EInvoiceBillingPeriodEndDate
                End If
                nr("AcEInvoiceItemTaxTypeID_Document") = paramMyAcSupDebitNoteM.AcEInvoiceItemTaxTypeID_Document
                nr("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcSupDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType
                nr("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcSupDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                nr("EInvoiceDocumentTaxExemptionDetails") = paramMyAcSupDebitNoteM.EInvoiceDocumentTaxExemptionDetails
                nr("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcSupDebitNoteM.EInvoiceDocumentAmountExemptedFromTax
                nr("EInvoiceTotalExcludingTax") = paramMyAcSupDebitNoteM.EInvoiceTotalExcludingTax
                nr("EInvoiceTotalIncludingTax") = paramMyAcSupDebitNoteM.EInvoiceTotalIncludingTax
                nr("EInvoiceTotalNetAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalNetAmount
                nr("EInvoiceTotalDiscountValue") = paramMyAcSupDebitNoteM.EInvoiceTotalDiscountValue
                nr("EInvoiceTotalFeeChargeAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalFeeChargeAmount
                nr("EInvoiceTotalTaxAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalTaxAmount
                nr("EInvoiceTotalPayableAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalPayableAmount
                nr("EInvoiceRoundingAmount") = paramMyAcSupDebitNoteM.EInvoiceRoundingAmount
                nr("AcEInvoicePaymentModeID") = paramMyAcSupDebitNoteM.AcEInvoicePaymentModeID
                nr("EInvoiceSupplierBankAccountNumber") = paramMyAcSupDebitNoteM.EInvoiceSupplierBankAccountNumber
                nr("EInvoicePaymentTerms") = paramMyAcSupDebitNoteM.EInvoicePaymentTerms
                nr("EInvoicePrePaymentAmount") = paramMyAcSupDebitNoteM.EInvoicePrePaymentAmount
                If paramMyAcSupDebitNoteM.EInvoicePrePaymentDate Is Nothing Then
                    nr("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    nr("EInvoicePrePaymentDate") = paramMyAcSupDebitNoteM.EInvoicePrePaymentDate
                End If

                If paramMyAcSupDebitNoteM.EInvoicePrePaymentdatetime Is Nothing Then
                    nr("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    nr("EInvoicePrePaymentDateTime") = paramMyAcSupDebitNoteM.EInvoicePrePaymentdatetime
                End If
                nr("EInvoicePrePaymentReferenceNumber") = paramMyAcSupDebitNoteM.EInvoicePrePaymentReferenceNumber
                nr("EInvoiceBillReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceBillReferenceNumber
                nr("EInvoiceIsShippingRecipientApplicable") = paramMyAcSupDebitNoteM.EInvoiceIsShippingRecipientApplicable
                nr("EInvoiceIsBillingSameAsShipping") = paramMyAcSupDebitNoteM.EInvoiceIsBillingSameAsShipping
                nr("EInvoiceShippingRecipientName") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientName
                nr("EInvoiceShippingRecipientAddressLine0") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine0
                nr("EInvoiceShippingRecipientAddressLine1") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine1
                nr("EInvoiceShippingRecipientAddressLine2") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine2
                nr("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressPostalZone
                nr("EInvoiceShippingRecipientAddressCityName") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressCityName
                nr("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcSupDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                nr("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcSupDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                nr("EInvoiceShippingRecipientTIN") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientTIN
                nr("EInvoiceShippingRecipientRegNumber") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber
                nr("EInvoiceShippingRecipientIsMalaysian") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientIsMalaysian
                nr("EInvoiceShippingRecipientRegType") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegType
                nr("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                nr("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                nr("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN
                nr("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                nr("EInvoiceCustomsFormReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceCustomsFormReferenceNumber
                nr("EInvoiceIncoterms") = paramMyAcSupDebitNoteM.EInvoiceIncoterms
                nr("EInvoiceFreeTradeAgreement") = paramMyAcSupDebitNoteM.EInvoiceFreeTradeAgreement
                nr("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcSupDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                nr("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                nr("EInvoiceAdditionalDiscountAmount") = paramMyAcSupDebitNoteM.EInvoiceAdditionalDiscountAmount
                nr("EInvoiceAdditionalFeeAmount") = paramMyAcSupDebitNoteM.EInvoiceAdditionalFeeAmount
                nr("EInvoiceOtherChargesIsEnabled") = paramMyAcSupDebitNoteM.EInvoiceOtherChargesIsEnabled
                nr("EInvoiceOtherChargesAmount") = paramMyAcSupDebitNoteM.EInvoiceOtherChargesAmount
                nr("EInvoiceOtherChargesReason") = paramMyAcSupDebitNoteM.EInvoiceOtherChargesReason
                nr("EInvoiceSubmissionUUID") = paramMyAcSupDebitNoteM.EInvoiceSubmissionUUID
                nr("EInvoiceValidationUUID") = paramMyAcSupDebitNoteM.EInvoiceValidationUUID
                If paramMyAcSupDebitNoteM.EInvoiceValidationdatetime Is Nothing Then
                    nr("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    nr("EInvoiceValidationDateTime") = paramMyAcSupDebitNoteM.EInvoiceValidationdatetime
                End If

                If paramMyAcSupDebitNoteM.EInvoiceValidationDate Is Nothing Then
                    nr("EInvoiceValidationDate") = DBNull.Value
                Else
                    nr("EInvoiceValidationDate") = paramMyAcSupDebitNoteM.EInvoiceValidationDate
                End If
                nr("EInvoiceValidationLink") = paramMyAcSupDebitNoteM.EInvoiceValidationLink
                nr("EInvoiceSubmissionDocumentUUID") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentUUID
                nr("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                nr("EInvoiceSubmissionDocumentIsRejected") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentIsRejected
                nr("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                nr("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                nr("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                nr("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    nr("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    nr("EInvoiceSubmissionRequestDate") = paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestDate
                End If

                nr("EInvoiceSubmissionRequestBy") = paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestBy
                nr("EInvoiceSubmissionRequestBody") = paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestBody
                If paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    nr("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    nr("EInvoiceSubmissionResponseDate") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseDate
                End If

                nr("EInvoiceSubmissionResponseBy") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseBy
                nr("EInvoiceSubmissionResponseBody") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseBody
                nr("EInvoiceSubmissionResponseIsError") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseIsError
                nr("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                nr("EInvoiceSubmissionResponseErrorCode") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorCode
                nr("EInvoiceSubmissionResponseErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorMessage
                nr("EInvoiceSubmissionResponseErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorTarget
                nr("EInvoiceSubmissionResponseErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    nr("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    nr("EInvoiceGetSubmissionRequestDate") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestDate
                End If

                nr("EInvoiceGetSubmissionRequestBy") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestBy
                nr("EInvoiceGetSubmissionRequestBody") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestBody
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    nr("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    nr("EInvoiceGetSubmissionResponseDate") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseDate
                End If

                nr("EInvoiceGetSubmissionResponseBy") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseBy
                nr("EInvoiceGetSubmissionResponseBody") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseBody
                nr("EInvoiceGetSubmissionResponseIsError") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseIsError
                nr("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                nr("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorCode
                nr("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage
                nr("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget
                nr("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails
                nr("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                nr("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputdatetimeReceived Is Nothing Then
                    nr("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    nr("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputdatetimeReceived
                End If

                nr("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus
                nr("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                nr("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                nr("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                nr("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                nr("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                nr("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                nr("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                nr("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                nr("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                nr("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeIssued Is Nothing Then
                    nr("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    nr("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeIssued
                End If

                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeReceived Is Nothing Then
                    nr("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    nr("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeReceived
                End If

                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeValidated Is Nothing Then
                    nr("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    nr("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeValidated
                End If

                nr("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                nr("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                nr("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                nr("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                nr("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputCanceldatetime Is Nothing Then
                    nr("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    nr("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputCanceldatetime
                End If

                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestdatetime Is Nothing Then
                    nr("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    nr("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestdatetime
                End If

                nr("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                nr("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcSupDebitNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    nr("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    nr("EInvoiceCancelRequestDate") = paramMyAcSupDebitNoteM.EInvoiceCancelRequestDate
                End If

                nr("EInvoiceCancelRequestBy") = paramMyAcSupDebitNoteM.EInvoiceCancelRequestBy
                nr("EInvoiceCancelRequestBody") = paramMyAcSupDebitNoteM.EInvoiceCancelRequestBody
                If paramMyAcSupDebitNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    nr("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    nr("EInvoiceCancelResponseDate") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseDate
                End If

                nr("EInvoiceCancelResponseBy") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseBy
                nr("EInvoiceCancelResponseBody") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseBody
                nr("EInvoiceCancelResponseIsError") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseIsError
                nr("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                nr("EInvoiceCancelResponseErrorCode") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorCode
                nr("EInvoiceCancelResponseErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorMessage
                nr("EInvoiceCancelResponseErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorTarget
                nr("EInvoiceCancelResponseErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorDetails
                nr("EInvoiceProcessStamp") = paramMyAcSupDebitNoteM.EInvoiceProcessStamp
                nr("EInvoiceProcessName") = paramMyAcSupDebitNoteM.EInvoiceProcessName
                nr("EInvoiceProcessBy") = paramMyAcSupDebitNoteM.EInvoiceProcessBy
                If paramMyAcSupDebitNoteM.EInvoiceProcessStartDate Is Nothing Then
                    nr("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    nr("EInvoiceProcessStartDate") = paramMyAcSupDebitNoteM.EInvoiceProcessStartDate
                End If

                If paramMyAcSupDebitNoteM.EInvoiceProcessEndDate Is Nothing Then
                    nr("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    nr("EInvoiceProcessEndDate") = paramMyAcSupDebitNoteM.EInvoiceProcessEndDate
                End If

                nr("EInvoiceProcessLog") = paramMyAcSupDebitNoteM.EInvoiceProcessLog
                nr("EInvoiceSEPSelfServiceUrl") = paramMyAcSupDebitNoteM.EInvoiceSEPSelfServiceUrl
                nr("EInvoiceMatchType") = paramMyAcSupDebitNoteM.EInvoiceMatchType
                nr("EInvoiceMatchDocumentNo") = paramMyAcSupDebitNoteM.EInvoiceMatchDocumentNo
                nr("EInvoiceMatchReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceMatchReferenceNumber
                nr("DocumentItemAdvanceCostAmount") = paramMyAcSupDebitNoteM.DocumentItemAdvanceCostAmount
                nr("DocumentItemLocalAdvanceCostAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalAdvanceCostAmount
                nr("AdvanceCostCalculationMethod") = paramMyAcSupDebitNoteM.AdvanceCostCalculationMethod
                ' The header row is complete before any line row is built.
                dsM.Rows.Add(nr)

                ' One detail row per line model, in list order, so ItemNo follows the sheet order.
                For Each y As SmartAcc.DynaMod.Models.AcSupDebitNoteD In paramMyAcSupDebitNoteD

                    '== Save Detail Data ===============================================================================================
                    Dim nr2 As DataRow = dsD.NewRow

                    nr2("AcSupDebitNoteDID") = y.AcSupDebitNoteDID
                    nr2("AcSupDebitNoteMID") = y.AcSupDebitNoteMID
                    nr2("ItemNo") = y.ItemNo
                    nr2("ItemDisplaySeq") = y.ItemDisplaySeq
                    nr2("AcCompanyID") = y.AcCompanyID
                    nr2("AcStockID") = y.AcStockID
                    nr2("AcStockUOMID") = y.AcStockUOMID
                    nr2("ItemUnitPrice") = y.ItemUnitPrice
                    nr2("ItemQuantity") = y.ItemQuantity
                    nr2("ItemGrossTotal") = y.ItemGrossTotal
                    ' Reference values that are Nothing are written as DBNull, while String.Empty
                    ' values from DoCalculate are stored as empty text.
                    nr2("ItemDiscountType") = If(y.ItemDiscountType Is Nothing, DBNull.Value, y.ItemDiscountType)
                    nr2("ItemDiscountAmount") = y.ItemDiscountAmount
                    nr2("ItemTaxInput") = y.ItemTaxInput
                    nr2("ItemTaxAmount") = y.ItemTaxAmount
                    nr2("ItemTotalPrice") = y.ItemTotalPrice
                    nr2("ItemCurrencyRate") = y.ItemCurrencyRate
                    nr2("ItemLocalGrossTotal") = y.ItemLocalGrossTotal
                    nr2("ItemLocalDiscountAmount") = y.ItemLocalDiscountAmount
                    nr2("ItemLocalTaxAmount") = y.ItemLocalTaxAmount
                    nr2("ItemLocalTotalPrice") = y.ItemLocalTotalPrice
                    nr2("ItemRemark1") = If(y.ItemRemark1 Is Nothing, DBNull.Value, y.ItemRemark1)
                    nr2("ItemRemark2") = If(y.ItemRemark2 Is Nothing, DBNull.Value, y.ItemRemark2)
                    nr2("MatchIsActive") = y.MatchIsActive
                    nr2("MatchType") = If(y.MatchType Is Nothing, DBNull.Value, y.MatchType)
                    nr2("MatchDocumentNo") = If(y.MatchDocumentNo Is Nothing, DBNull.Value, y.MatchDocumentNo)
                    nr2("MatchItemNo") = y.MatchItemNo
                    nr2("SupplierSKU") = y.SupplierSKU
                    nr2("CreateBy") = If(y.CreateBy Is Nothing, DBNull.Value, y.CreateBy)
                    ' CreateDate and EditDate are nullable, so .Value is read only when a value is
                    ' present.
                    nr2("CreateDate") = If(y.CreateDate Is Nothing, DBNull.Value, y.CreateDate.Value)
                    nr2("EditBy") = If(y.EditBy Is Nothing, DBNull.Value, y.EditBy)
                    nr2("EditDate") = If(y.EditDate Is Nothing, DBNull.Value, y.EditDate.Value)
                    nr2("Stamp") = y.Stamp
                    nr2("AcLocationID") = y.AcLocationID
                    nr2("AcTaxID") = If(y.AcTaxID Is Nothing, DBNull.Value, y.AcTaxID)
                    nr2("ItemIsGSTInclusive") = y.ItemIsGSTInclusive
                    nr2("ItemIsCapitalGoods") = y.ItemIsCapitalGoods
                    nr2("ItemGSTPercent") = y.ItemGSTPercent
                    nr2("ItemUnitPriceInput") = y.ItemUnitPriceInput
                    nr2("ItemUnitPriceWithGST") = y.ItemUnitPriceWithGST
                    nr2("ItemUnitPriceWithoutGST") = y.ItemUnitPriceWithoutGST
                    nr2("ItemGrossTotalWithGST") = y.ItemGrossTotalWithGST
                    nr2("ItemGrossTotalWithoutGST") = y.ItemGrossTotalWithoutGST
                    nr2("ItemDiscountAmountWithGST") = y.ItemDiscountAmountWithGST
                    nr2("ItemDiscountAmountWithoutGST") = y.ItemDiscountAmountWithoutGST
                    nr2("ItemTotalPriceWithGST") = y.ItemTotalPriceWithGST
                    nr2("ItemTotalPriceWithoutGST") = y.ItemTotalPriceWithoutGST
                    nr2("ItemGSTAmount") = y.ItemGSTAmount
                    nr2("ItemLocalGSTAmount") = y.ItemLocalGSTAmount
                    nr2("ItemLocalGrossTotalWithGST") = y.ItemLocalGrossTotalWithGST
                    nr2("ItemLocalGrossTotalWithoutGST") = y.ItemLocalGrossTotalWithoutGST
                    nr2("ItemLocalDiscountAmountWithGST") = y.ItemLocalDiscountAmountWithGST
                    nr2("ItemLocalDiscountAmountWithoutGST") = y.ItemLocalDiscountAmountWithoutGST
                    nr2("ItemLocalTotalPriceWithGST") = y.ItemLocalTotalPriceWithGST
                    nr2("ItemLocalTotalPriceWithoutGST") = y.ItemLocalTotalPriceWithoutGST
                    nr2("AccountNoItem") = y.AccountNoItem
                    nr2("AccountNoGST") = y.AccountNoGST
                    nr2("AcAccountDepartmentID") = y.AcAccountDepartmentID
                    nr2("AcAccountJobID") = y.AcAccountJobID
                    nr2("AccountNoDeferredGST") = y.AccountNoDeferredGST
                    nr2("ItemGSTAdjustmentAmount") = y.ItemGSTAdjustmentAmount
                    nr2("ItemGSTSystemAmount") = y.ItemGSTSystemAmount
                    nr2("ItemLocalGSTAdjustmentAmount") = y.ItemLocalGSTAdjustmentAmount
                    nr2("ItemLocalGSTSystemAmount") = y.ItemLocalGSTSystemAmount
                    nr2("AcTariffID") = If(y.AcTariffID Is Nothing, DBNull.Value, y.AcTariffID)
                    nr2("StockBarcode") = If(y.StockBarcode Is Nothing, DBNull.Value, y.StockBarcode)
                    nr2("ItemRemark3") = If(y.ItemRemark3 Is Nothing, DBNull.Value, y.ItemRemark3)
                    nr2("AcEInvoiceItemClassificationID") = If(y.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, y.AcEInvoiceItemClassificationID)
                    nr2("EInvoiceItemDescription") = y.EInvoiceItemDescription
                    nr2("EInvoiceItemUnitPrice") = y.EInvoiceItemUnitPrice
                    nr2("AcEInvoiceItemTaxTypeID") = y.AcEInvoiceItemTaxTypeID
                    nr2("EInvoiceItemTaxRate") = y.EInvoiceItemTaxRate
                    nr2("EInvoiceItemTaxAmount") = y.EInvoiceItemTaxAmount
                    nr2("EInvoiceItemTaxExemptionDetails") = If(y.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, y.EInvoiceItemTaxExemptionDetails)
                    nr2("EInvoiceItemAmountExemptedFromTax") = y.EInvoiceItemAmountExemptedFromTax
                    nr2("EInvoiceItemSubTotal") = y.EInvoiceItemSubTotal
                    nr2("EInvoiceItemTotalExcludingTax") = y.EInvoiceItemTotalExcludingTax
                    nr2("EInvoiceItemQuantity") = y.EInvoiceItemQuantity
                    nr2("EInvoiceItemMeasurement") = If(y.EInvoiceItemMeasurement Is Nothing, DBNull.Value, y.EInvoiceItemMeasurement)
                    nr2("EInvoiceItemDiscountRate") = y.EInvoiceItemDiscountRate
                    nr2("EInvoiceItemDiscountAmount") = y.EInvoiceItemDiscountAmount
                    nr2("EInvoiceItemFeeChargeRate") = y.EInvoiceItemFeeChargeRate
                    nr2("EInvoiceItemFeeChargeAmount") = y.EInvoiceItemFeeChargeAmount
                    nr2("EInvoiceItemProductTariffCode") = If(y.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, y.EInvoiceItemProductTariffCode)
                    nr2("AcEInvoiceItemOriginCountryID") = If(y.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, y.AcEInvoiceItemOriginCountryID)
                    nr2("ItemAdvanceCostAmount") = y.ItemAdvanceCostAmount
                    nr2("ItemLocalAdvanceCostAmount") = y.ItemLocalAdvanceCostAmount

                    dsD.Rows.Add(nr2)

                Next

                '===============================================================================================

                cn.Open()
                ' BeginTransaction needs an open connection. If either Update throws, Commit is
                ' not reached, and disposing the transaction rolls back the header insert too.
                Using tx As SqlClient.SqlTransaction = cn.BeginTransaction()
                    ' The builders' generated commands take their connection and transaction from
                    ' the select commands, so setting the transaction there puts both inserts
                    ' inside it.
                    dpAdapterM.SelectCommand.Transaction = tx
                    dpAdapterD.SelectCommand.Transaction = tx
                    ' The header table is updated before the line table, so a line is never
                    ' inserted without its header, and both wait for the one commit.
                    Call dpAdapterM.Update(dsM)
                    Call dpAdapterD.Update(dsD)
                    tx.Commit()
                End Using

            End Using

            isSuccess = True

        Catch ex As Exception
            ' Only the message is returned; the caller throws it as a new exception, ending the
            ' run.
            paramError = ex.Message
            isSuccess = False
        End Try

        Return isSuccess

    End Function

    ''' <summary>
    ''' Runs the pfPostSupDebitNoteEInvoice procedure for one saved note on a new connection.
    ''' Returns True when the procedure completes without an exception, and otherwise False with the
    ''' message in paramError. It runs after the save has committed, so it is outside that
    ''' transaction.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcSupDebitNoteM As SmartAcc.DynaMod.Models.AcSupDebitNoteM, ByRef paramError As String) As Boolean
        DoPostingTransaction = False

        Dim isSuccess As Boolean = False

        Try

            Using cn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                cn.Open()

                ' A 600-second timeout gives the procedure up to ten minutes before the command
                ' fails.
                Dim cm As New SqlClient.SqlCommand("EXEC pfPostSupDebitNoteEInvoice @AcSupDebitNoteMID", cn) With {.CommandType = CommandType.Text, .CommandTimeout = 600}

                ' The note number is passed as a parameter, not pasted into the command text.
                cm.Parameters.AddWithValue("AcSupDebitNoteMID", paramMyAcSupDebitNoteM.AcSupDebitNoteMID)

                cm.ExecuteNonQuery()

                cn.Close()

            End Using


            isSuccess = True

        Catch ex As Exception
            paramError = ex.Message
            isSuccess = False
        End Try

        DoPostingTransaction = isSuccess

    End Function

    ''' <summary>
    ''' Lists the 21 header names every file must have. Missing any one of them fails the whole file
    ''' before any row is read. Names are matched after the non-breaking-space cleanup in
    ''' DoSyncData.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            ' Cleared first because the field outlives a run.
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
            .Add("Tax")
            .Add("Tax Type ID")
            .Add("Supplier Name")
            .Add("Document Reference")
            .Add("Match Document No")
            .Add("Document Remark")
            .Add("TaxAmt")
        End With
    End Sub

    ''' <summary>
    ''' Checks the first table for every expected header and adds each missing name to
    ''' paramColumnsNotFound. Returns True only when no name is missing. A missing dataset or table
    ''' throws inside the Try and returns False, possibly with an empty list, so the invalid-format
    ''' log then names no columns.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        IsValidExcelColumns = False

        Dim bValid As Boolean = False
        Try

            ' Counts the missing names; the list could be counted instead, but the caller's list
            ' may already hold entries.
            Dim j As Integer = 0
            For Each strColName As String In FExpectedColumnList
                ' IndexOf returns -1 for a missing name. DataColumnCollection matches names
                ' without regard to case, so a header written as tax type id satisfies Tax Type
                ' ID.
                If dsExcelImported.Tables(0).Columns.IndexOf(strColName) < 0 Then
                    j += 1
                    paramColumnsNotFound.Add(strColName)
                End If
            Next

            ' Any missing name makes the file invalid.
            If j = 0 Then
                bValid = True
            Else
                bValid = False
            End If

        Catch ex As Exception
            bValid = False
        End Try

        IsValidExcelColumns = bValid
    End Function

End Class
