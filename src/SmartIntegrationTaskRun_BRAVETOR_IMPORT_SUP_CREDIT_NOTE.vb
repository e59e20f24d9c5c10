' Imports supplier credit notes from spreadsheet files in a watched folder into the accounting
' tables, then posts each one. DoSyncData reads the matching files in sorted order, cleans headers
' and text cells, and checks required columns, locations, suppliers and tax fields before grouping
' rows by Document Number. For each group, DoCalculate builds a header object and its line
' objects, DoSaveToDatabase inserts them in one transaction, and DoPostingTransaction runs the
' posting procedure. The fields isHasError, ErrorMsg and isMoveToError carry document and file
' outcomes back to the file loop, which moves each file to an Error or Processed subfolder. A save
' must succeed before posting, and a thrown save or post ends the whole pass.
Imports System.Data.SqlClient

Imports System.IO

Imports ValbeRo.EldeNix.DynaMod.Models

Imports extFunction

Imports SmartAccLibrary
Imports ValbeRo.SmartIntegrationLib

Imports SmartEInvoiceRestClient
Imports ValbeRo.EldeNix.DynaMod.DML


''' <summary>
''' Overrides DoSyncData to hold the import. The fields below are the only state shared between its
''' helper calls, and the flags are reset at the start of each pass.
''' </summary>
Public Class SmartIntegrationTaskRun_BRAVETOR_IMPORT_SUP_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase
    'Private connection string    
    Private myConnection As New SqlConnection

    ' Expected columns
    Private FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' Set only by DoCalculate, either for a zero Currency Rate or for a format, cast or overflow
    ''' exception. DoSyncData reads it right after each DoCalculate call and clears it again, so it
    ''' never carries over to the next document.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' Message paired with isHasError. It is written to the log and to SyncErrorLog under the
    ''' document number, then cleared together with the flag.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Per-file flag, set by a failed tax row or by a DoCalculate conversion failure. It is read
    ''' after all documents of the file have been tried, and reset once the file is moved to Error
    ''' so the next file starts clear.
    ''' </summary>
    Private isMoveToError As Boolean = False


    ''' <summary>
    ''' Adds nothing to the base behaviour; the trigger is passed straight through.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Sub New()
        ' Sets the inherited task identifier to the IntegrationTaskEnum member this import runs
        ' under. Nothing else is prepared in the constructor.
        AcIntegrationTaskMID = IntegrationTaskEnum.SYLANOR_IMPORT_SUP_CREDIT_NOTE
    End Sub

    ''' <summary>
    ''' Runs one import pass. Three gates can abandon a whole file: the column check, the location
    ''' check and the supplier check. Tax checks then run per row. Each remaining document goes
    ''' through an existence check, an in-file duplicate check, DoCalculate, save and post. Problems
    ''' inside a document skip only that document. A thrown save, post or unexpected calculation
    ''' error ends the whole pass in the outer Catch.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base work runs before the flags are reset and before any file is opened.
        MyBase.DoSyncData()

        ' The fields are reset because the same object can run DoSyncData again. A flag left over
        ' from an earlier pass would send the first file of this pass to the wrong place.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False
        Dim currentDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        Dim tCount As Integer = 0
        Dim errorMessage As String = String.Empty

        ' Rebuilt before any file is read; IsValidExcelColumns compares each file against this
        ' list.
        DoInit_ExpectedColumnList()

        ' A new connection object is made from the run's connection string on each pass and is not
        ' opened here. It goes to the company setting built just below and, inside DoCalculate, to
        ' every AcSupplier lookup. The company setting is loaded once per pass and reused for
        ' every document, for accounts, location, e-invoice registration and the effective-date
        ' test. The API client is passed to DoCalculate, which reads only its EInvoiceVersion.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        ' Company setting info 
        Dim SmartCompanySetting1 As New SmartCompanySystemSetting(AcCompanyID, myConnection)

        ' EInvoice API client
        Dim EInvoiceApiClient1 As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' Everything from the folder scan to the last file sits in one Try. Any exception not
        ' handled inside ends the pass as Failed, with its message appended to SyncErrorLog.
        Try
            ' Pass-level error flag. Once any file or document sets it, the pass ends as Failed,
            ' even if later files import without trouble.
            Dim hasError As Boolean = False

            ' An instance of the integration manager helper methods
            Dim manager As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            ' counter numbers the files for the progress text and rises once per file.
            Dim counter As Integer = 0
            Dim totalFiles As Integer = 0

            ' ImportPath and FileFormatFileName are inherited settings. A wildcard pattern such as
            ' *.xlsx would match every workbook directly in the folder.
            Dim parentFolder As String = ImportPath
            Dim searchPattern As String = FileFormatFileName

            ' Define the fixed subfolder names ("Error" and "Processed")
            Dim errorFolder As String = Path.Combine(parentFolder, "Error")
            ' Both subfolders sit inside the watched folder and are created only when a file first
            ' needs one of them.
            Dim processedFolder As String = Path.Combine(parentFolder, "Processed")

            ' Get all files in the parent folder that match the search pattern but exclude those in the "Error" and "Processed" folders
            Dim files() As String = Directory.GetFiles(parentFolder, searchPattern, SearchOption.TopDirectoryOnly)
            ' Files are handled in sorted path order, so CN_01.xlsx is read before CN_02.xlsx. The
            ' scan above is top-level only, which keeps files already moved into Error or
            ' Processed out of it. A missing ImportPath makes GetFiles throw into the outer Catch.
            Array.Sort(files)

            ' With no matching files the loop body never runs, hasError stays False, and the pass
            ' ends as Success with the progress bar at zero of zero.
            totalFiles = files.Length

            ' The bar counts files, not documents, and advances once per file before that file is
            ' read.
            pbarMaster.Properties.Maximum = totalFiles
            pbarMaster.Position = 0

            ' Each file ends up in one of three places. It is moved to Error, or copied to
            ' Processed (and deleted unless a duplicate was found), or left untouched in the
            ' watched folder. A file is left untouched when a location or supplier check fails,
            ' when an exception ends the pass, or when a move fails.
            For Each filePath As String In files

                ' Reset per file so the location and supplier checks below see only this file's
                ' result. The value left after the loop is overwritten by the final hasError
                ' decision.
                SyncStatus = SyncStatusEnum.Success
                ' Set when a document number appears with two different Document Date values in
                ' this file. It keeps the file in the watched folder after its Processed copy is
                ' made.
                Dim fileHasDuplicate As Boolean = False
                counter = counter + 1
                tCount = tCount + 1

                ' Counts use the n0 format, so file 1250 of 2000 shows as [1,250/2,000 files] in a
                ' culture that groups digits with commas.
                lblProgress.Text = $"Processing file: {filePath} [{counter.ToString("n0")}/{totalFiles.ToString("n0")} files]"
                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1
                ' DoEvents pumps pending window messages so the label and bar repaint before the
                ' slow spreadsheet read that follows.
                Application.DoEvents()

                ' Collects the missing-column report for this file only. SyncErrorLog gets the
                ' same lines and keeps them across files.
                Dim strbError As New System.Text.StringBuilder

                Dim SmartExcel1 As New SmartExcelLib
                With SmartExcel1
                    ' The whole file is read here. The rest of the loop works on
                    ' DatasetForProcessing and uses only its first table.
                    .DoImportFile(filePath, True)

                    Dim ds1 As DataSet = .DatasetForProcessing

                    ' With no dataset, or a dataset with no table, this cleaning is skipped.
                    ' IsValidExcelColumns then hits an exception on Tables(0) and returns False
                    ' with an empty list, so the file goes to Error with a header line but no
                    ' column names.
                    If ds1 IsNot Nothing AndAlso ds1.Tables.Count > 0 Then
                        Dim excelTable As DataTable = ds1.Tables(0)

                        ' 1. Clean column names (Only affects the column headers)
                        For Each column As DataColumn In excelTable.Columns
                            ' Header text is normalised before the column check. A header typed as
                            ' Supplier ID with a trailing non-breaking space, or with one between
                            ' the words, still matches the expected name Supplier ID.
                            column.ColumnName = column.ColumnName.Replace(ChrW(160), " ").Trim()
                        Next

                        ' 2. Clean the actual row data (Only affects the values, ignores Headers completely)
                        ' Define ONLY the columns that contain text strings you need to clean (Safe from numbers/dates)
                        Dim textColumnsToClean As String() = {
                            "Document Number", "Supplier ID", "Supplier Name",
                            "Document Reference", "Document Number Original",
                            "Document Remark", "Stock ID", "Item Remark 1",
                            "UOM ID", "Location ID", "Classification",
                            "EInvoiceRefNumberCustom", "Tax", "Tax Type ID"
                        }

                        ' Each listed column present in the sheet loses leading and trailing
                        ' spaces in every non-null cell, so " L01 " becomes "L01". This happens
                        ' before the location lookups, the tax checks and the document grouping
                        ' compare these values. DBNull cells stay null, and a listed column
                        ' missing from the sheet is skipped here and reported by the column check.
                        For Each row As DataRow In excelTable.Rows
                            For Each colName As String In textColumnsToClean
                                If excelTable.Columns.Contains(colName) Then
                                    If Not IsDBNull(row(colName)) Then
                                        row(colName) = row(colName).ToString().Trim()
                                    End If
                                End If
                            Next
                        Next
                    End If

                    'Check if it exists 
                    Dim columnNotFound As New List(Of String)
                    ' IsValidExcelColumns fills columnNotFound with every expected name the sheet
                    ' lacks, in the order of FExpectedColumnList, so one report lists all of them.
                    If Not IsValidExcelColumns(ds1, columnNotFound) Then

                        strbError.AppendLine()
                        ' The same lines go to strbError, which is logged once for this file, and
                        ' to SyncErrorLog, which collects entries across the whole pass.
                        strbError.AppendLine($"Invalid File Format: {filePath}{vbNewLine}Columns must exists for:")

                        SyncErrorLog.AppendLine()
                        SyncErrorLog.AppendLine($"Invalid File Format: {filePath}{vbNewLine}Columns must exists for:")

                        For Each errItem In columnNotFound
                            strbError.AppendLine($"{errItem}")
                            SyncErrorLog.AppendLine($"{errItem}")
                        Next

                        DoAddLog(strbError.ToString())

                        If Not Directory.Exists(errorFolder) Then
                            Directory.CreateDirectory(errorFolder)
                        End If

                        ' Copy and then delete the file into the Error folder
                        Try
                            ' Copy with overwrite and then delete works as a move that replaces
                            ' any earlier file of the same name in Error. If the copy works but
                            ' the delete fails, the file exists in both places and is read again
                            ' on the next pass.
                            File.Copy(filePath, Path.Combine(errorFolder, Path.GetFileName(filePath)), True)
                            File.Delete(filePath)
                        Catch ex As Exception
                            SyncErrorLog.AppendLine($"Failed to move file to {errorFolder}. {ex.Message}")
                        End Try

                        ' A file with a bad column set imports nothing. The pass is marked failed
                        ' and the loop moves on to the next file.
                        SyncStatus = SyncStatusEnum.Failed
                        hasError = True

                    Else
                        ' To handle if the Location ID does not exists 
                        ds1.Tables(0).Columns.Add("LocationTrim", GetType(String), "TRIM([Location ID])")

                        ' A computed column holding TRIM([Location ID]) was added to the table
                        ' just above; it is null when the cell is null. The filter on that column
                        ' drops blank IDs before the distinct query. The helper column stays on
                        ' the table, but later ToTable calls name their columns, so it never
                        ' reaches the header or line tables.
                        Dim dv As New DataView(ds1.Tables(0))
                        ' Exclude empty or null Location IDs
                        dv.RowFilter = "LocationTrim IS NOT NULL AND LocationTrim <> ''"

                        Dim columns1 As String() = {"Location ID"}
                        ' ToTable with True returns distinct Location ID values, so twenty lines
                        ' all at L01 cost one existence check.
                        Dim dtLoc As DataTable = dv.ToTable(True, columns1)

                        Dim strbLocError As New System.Text.StringBuilder

                        For Each rowLocID As DataRow In dtLoc.Rows
                            Dim locID As String = rowLocID("Location ID").ToString()
                            ' IsLocationExists receives the pass's connection settings. Every
                            ' distinct ID is checked and reported before the file is given up, so
                            ' one pass lists all missing locations.
                            If Not IsLocationExists(locID, myDBConnection) Then
                                DoAddLog($"Location ID: {locID} not found.")
                                strbLocError.AppendLine($"Location ID: {locID} not found.")
                                SyncErrorLog.AppendLine($"Location ID: {locID} not found.")
                                SyncStatus = SyncStatusEnum.Failed
                            End If
                        Next

                        ' Continue For here moves on to the next file, because the file loop is
                        ' the nearest enclosing loop. The file is neither moved to Error nor
                        ' copied to Processed, so it stays in the watched folder and is read again
                        ' on the next pass.
                        If SyncStatus = SyncStatusEnum.Failed Then
                            hasError = True
                            Continue For
                        End If

                        ' To handle if the Supplier ID does not exists 
                        ds1.Tables(0).Columns.Add("SupplierTrim", GetType(String), "TRIM([Supplier ID])")

                        ' Same pattern as the location check: a computed trimmed column, a filter
                        ' on non-blank values and one existence check per distinct Supplier ID.
                        Dim dv2 As New DataView(ds1.Tables(0))
                        ' Exclude empty or null Supplier IDs
                        dv2.RowFilter = "SupplierTrim IS NOT NULL AND SupplierTrim <> ''"

                        Dim columns2 As String() = {"Supplier ID"}
                        Dim dtCustomer As DataTable = dv2.ToTable(True, columns2)

                        Dim strbSupplierError As New System.Text.StringBuilder

                        For Each rowSupplierID As DataRow In dtCustomer.Rows
                            Dim cusID As String = rowSupplierID("Supplier ID").ToString()
                            ' This check runs only once the locations have passed, so a file with
                            ' a bad location never reaches the supplier report.
                            If Not IsSupplierExists(cusID, myDBConnection) Then
                                DoAddLog($"Supplier ID: {cusID} not found.")
                                strbSupplierError.AppendLine($"Supplier ID: {cusID} not found.")
                                SyncErrorLog.AppendLine($"Supplier ID: {cusID} not found.")
                                SyncStatus = SyncStatusEnum.Failed
                            End If
                        Next

                        ' Again moves to the next file and leaves this one in place. Both
                        ' master-data checks must pass before any document in the file is touched.
                        If SyncStatus = SyncStatusEnum.Failed Then
                            hasError = True
                            Continue For
                        End If

                        ' ==============================================================================
                        ' Validate Tax against Safe Import Whitelist (Keyed-In Rows Only)
                        ' ==============================================================================
                        Dim taxNotFoundList As New List(Of String)
                        ' taxNotFoundList, declared just above, holds Document Number values that
                        ' failed any tax rule, not tax codes. Each listed document is skipped in
                        ' the document loop while the rest of the file still imports.
                        ' taxTypeNotFoundList holds the Tax Type IDs rejected by
                        ' IsExists_AcEInvoiceItemTaxTypeID. It is gathered once from distinct
                        ' values, so the row loop tests membership without another lookup.
                        Dim taxTypeNotFoundList As New List(Of String)

                        If Not ds1.Tables(0).Columns.Contains("Tax Type ID") Then
                            DoAddLog($"{"Tax Type ID"} column not found. Defaulting to {"06"}.")
                        Else
                            Dim dvTax As New DataView(ds1.Tables(0))
                            Dim columnsTax As String() = {"Tax Type ID"}
                            ' Distinct raw Tax Type ID values. GetEInvoiceItemTaxTypeIDFromRow
                            ' turns each one into the ID that is looked up, and the Contains test
                            ' keeps the same ID from being looked up twice.
                            Dim dtTax As DataTable = dvTax.ToTable(True, columnsTax)

                            For Each rowTax As DataRow In dtTax.Rows
                                ' Only validate if the cell was actually filled in
                                If IsExcelValueKeyedIn(rowTax, "Tax Type ID") Then
                                    Dim taxTypeID As String = GetEInvoiceItemTaxTypeIDFromRow(rowTax, "Tax Type ID")
                                    If Not taxTypeNotFoundList.Contains(taxTypeID) AndAlso Not IsExists_AcEInvoiceItemTaxTypeID(taxTypeID, myDBConnection) Then
                                        taxTypeNotFoundList.Add(taxTypeID)
                                    End If
                                End If
                            Next
                        End If

                        ' rowNum starts at 1 and is raised before use, so the first data row is
                        ' reported as Row 2, the sheet row under the header line.
                        Dim rowNum As Integer = 1

                        ' Every row is tested, and the first matching rule in the chain below
                        ' decides its message. A row that breaks two rules reports only the first.
                        For Each rowCheckTax As DataRow In ds1.Tables(0).Rows
                            rowNum = rowNum + 1

                            Dim hasTaxColumnValue As Boolean = IsExcelValueKeyedIn(rowCheckTax, "Tax")
                            Dim hasTaxTypeColumnValue As Boolean = IsExcelValueKeyedIn(rowCheckTax, "Tax Type ID")
                            Dim hasTaxAmountColumnValue As Boolean = IsExcelValueKeyedIn(rowCheckTax, "TaxAmt")
                            Dim taxTypeIDValue As String = GetEInvoiceItemTaxTypeIDFromRow(rowCheckTax, "Tax Type ID")
                            ' The skip list is keyed by this text, and the grouping below reads
                            ' the same cell. A failed row therefore removes exactly the document
                            ' it belongs to.
                            Dim documentNumber As String = rowCheckTax("Document Number").ToString()

                            Dim validErrMsg As String = String.Empty

                            ' Worked cases, with Tax, Tax Type ID and TaxAmt filled or empty. An
                            ' unaccepted Tax code fails first, whatever else is filled. An unknown
                            ' Tax Type ID fails next. Tax and type filled with TaxAmt empty fails.
                            ' TaxAmt filled with Tax or type empty fails. Only a type filled, with
                            ' no TaxAmt, fails when IsTaxableEInvoiceItemTaxTypeID accepts that
                            ' type. All three empty passes.
                            If hasTaxColumnValue AndAlso Not IsAllowedImportTaxID(rowCheckTax("Tax").ToString()) Then
                                ' Whitelist user-error check
                                validErrMsg = $"Tax ({rowCheckTax("Tax").ToString().Trim()}) is not an accepted tax code. Accepted codes are {GetAllowedImportTaxIDDisplayList()}."
                            ElseIf hasTaxTypeColumnValue AndAlso taxTypeNotFoundList.Contains(taxTypeIDValue) Then
                                validErrMsg = $"{"Tax Type ID"} ({taxTypeIDValue}) not found."
                            ElseIf hasTaxColumnValue AndAlso hasTaxTypeColumnValue AndAlso hasTaxAmountColumnValue = False Then
                                validErrMsg = $"Tax ({rowCheckTax("Tax").ToString()}) and {"Tax Type ID"} ({rowCheckTax("Tax Type ID").ToString()}) are keyed in but TaxAmt is empty."
                            Else
                                ' Flag user if they type an amount but left Tax or the tax type empty. 
                                ' This allows "Exempt" (E) or "0" taxes to safely be left as empty fields.
                                If hasTaxAmountColumnValue AndAlso (Not hasTaxColumnValue OrElse Not hasTaxTypeColumnValue) Then
                                    validErrMsg = $"TaxAmt ({rowCheckTax("TaxAmt").ToString()}) is keyed in but Tax or {"Tax Type ID"} is empty."
                                ElseIf hasTaxTypeColumnValue AndAlso Not hasTaxAmountColumnValue AndAlso IsTaxableEInvoiceItemTaxTypeID(taxTypeIDValue) Then
                                    ' A taxable type must not be left without a TaxAmt
                                    validErrMsg = $"{"Tax Type ID"} ({taxTypeIDValue}) is a taxable type but TaxAmt is empty."
                                End If
                            End If

                            ' One failed row takes its whole document out of the import.
                            ' isMoveToError then sends the file to Error after the other documents
                            ' in it have still been saved and posted. If the corrected file is
                            ' imported again, those documents are skipped as existing.
                            If validErrMsg.Length > 0 Then
                                ' The row and document number go to both the live log and
                                ' SyncErrorLog, for example "Row 5, Document Number CN001: ...
                                ' Document skipped."
                                Dim valErrLogMsg As String = $"Row {rowNum.ToString()}, Document Number {documentNumber}: {validErrMsg} Document skipped."
                                DoAddLog(valErrLogMsg)
                                SyncErrorLog.AppendLine(valErrLogMsg)
                                If Not taxNotFoundList.Contains(documentNumber) Then
                                    taxNotFoundList.Add(documentNumber)
                                End If
                                isMoveToError = True
                            End If
                        Next

                        ' Get the distinct DocumentNumber values
                        Dim CNDNo_GroupArr As List(Of String) = (From row As DataRow In ds1.Tables(0).Rows
                                                                 Select row.Field(Of String)("Document Number")).Distinct.ToList

                        ' The document list holds the distinct Document Number values, read with
                        ' Field(Of String), so a blank cell becomes Nothing and is dropped at the
                        ' top of the loop. CNM_Total counts every distinct number, but CNM_Count
                        ' counts only documents that get past the tax skip. The progress text can
                        ' therefore end below its total, for example [4/5 documents] when one
                        ' document failed a tax rule.
                        Dim CNM_Count As Integer = 0
                        Dim CNM_Total As Integer = CNDNo_GroupArr.Count

                        For Each rowGroup_CNDNo As String In CNDNo_GroupArr

                            ' Rows without a Document Number are never imported and produce no log
                            ' line.
                            If rowGroup_CNDNo = String.Empty Or rowGroup_CNDNo Is Nothing Then Continue For

                            ' Documents named by the tax checks are skipped here, before the
                            ' database is queried.
                            If taxNotFoundList.Contains(rowGroup_CNDNo) Then
                                DoAddLog($"Record skipped due to tax validation error: {rowGroup_CNDNo}")
                                Application.DoEvents()
                                Continue For
                            End If

                            CNM_Count = CNM_Count + 1

                            lblProgress.Text = $"Processing document: {rowGroup_CNDNo} [{CNM_Count.ToString("n0")}/{CNM_Total.ToString("n0")} documents]"
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            ' A number already in the database is skipped, so a file can be read
                            ' again without creating a second copy of documents an earlier pass
                            ' saved. Such a skip is not an error and does not change where the
                            ' file goes.
                            If IsExists_AcSupCreditNoteMID(rowGroup_CNDNo, myDBConnection) = False Then

                                DoAddLog($"Creating New Document: {rowGroup_CNDNo}")
                                Application.DoEvents()

                                Dim dv1 As New DataView(ds1.Tables(0))
                                ' SymeTra turns the parameter into the RowFilter text, so the
                                ' number is not pasted into the filter by hand. The same filter
                                ' serves both the header view and the detail view.
                                Dim strSql As New SymeTra("[Document Number] = @DocumentNumber#s")

                                ' Document
                                strSql.SetParameter("DocumentNumber", rowGroup_CNDNo, True)

                                dv1.RowFilter = strSql.GenerateScript(False)

                                ' Header columns only. ToTable with False keeps one row per sheet
                                ' line, so a three-line document gives three header rows before
                                ' grouping.
                                Dim columns As String() = {"Document Date", "Document Number", "Supplier ID", "Supplier Name", "Currency Rate", "Document Reference", "Document Remark", "Location ID", "EInvoiceRefNumberCustom"}
                                Dim dtFiltered1 As DataTable = dv1.ToTable(False, columns)

                                ' Grouping on Document Number and Document Date keeps the first
                                ' line of each pair. Three lines all dated 05/03/2024 collapse to
                                ' one row. If one of them says 06/03/2024, two rows remain and the
                                ' document is treated as a duplicate. Supplier, location and rate
                                ' are taken from the first line of the pair; those values on other
                                ' lines are not compared.
                                dtFiltered1 = dtFiltered1.AsEnumerable.GroupBy(Function(row) New With {
                                    Key .AcSupCreditNoteMID = row("Document Number"),
                                    Key .DocumentDate = row("Document Date")}).Select(Function(grp) grp.First).CopyToDataTable

                                If dtFiltered1.Rows.Count > 1 Then
                                    ' Document existed in Excel
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    DoAddLog($"Record skipped due to Duplicate AcSupCreditNoteMID within the Excel: {rowGroup_CNDNo}")
                                    DoAddLog("----------------------------------------------------------------------------------------------------" & vbNewLine)
                                    Application.DoEvents()

                                    ' hasError makes the run end as Failed. This file is copied
                                    ' to Processed but not deleted from the watched folder.
                                    ' isMoveToError is not set, so this file does not go to Error.
                                    hasError = True
                                    fileHasDuplicate = True
                                    Continue For
                                End If

                                ' After the duplicate check this loop sees exactly one header row,
                                ' so DoCalculate, the save and the post run once per document.
                                For Each rowM As DataRow In dtFiltered1.Rows

                                    ' Document Level 
                                    Dim DocumentDate As String = rowM("Document Date").ToString
                                    Dim AcSupplierID As String = rowM("Supplier ID").ToString
                                    ' The term is fixed at CASH for every imported note, and
                                    ' DoCalculate sets it the same way.
                                    Dim AcTermID As String = "CASH"

                                    Dim DocumentReference As String = rowM("Document Reference").ToString
                                    Dim DocumentRemark As String = rowM("Document Remark").ToString

                                    DoAddLog($"Document Date: {DocumentDate}")
                                    DoAddLog($"Supplier ID : {AcSupplierID}")
                                    DoAddLog($"AcTerm ID : {AcTermID}")
                                    DoAddLog($"Document Reference : {DocumentReference}")
                                    DoAddLog($"Document Remark : {DocumentRemark}")
                                    Application.DoEvents()

                                    ' The line view reuses the same SymeTra filter, so every sheet
                                    ' line with this Document Number becomes one line of the note,
                                    ' in sheet order.
                                    Dim dvd1 As New DataView(ds1.Tables(0))

                                    dvd1.RowFilter = strSql.GenerateScript(False)

                                    Dim colDetails As New List(Of String)
                                    ' These line columns are handed to DoCalculate and are the
                                    ' only ones it can see, together with Tax Type ID when
                                    ' present.
                                    colDetails.AddRange(
                                        New String() _
                                        {
                                        "Stock ID", "Item Remark 1", "Quantity",
                                        "UOM ID", "Unit Price", "Discount", "Tax", "TaxAmt", "Amount", "Classification",
                                        "Document Number Original"
                                        })

                                    If ds1.Tables(0).Columns.Contains("Tax Type ID") Then
                                        colDetails.Add("Tax Type ID")
                                    End If

                                    Dim colDetailsArray As String() = colDetails.ToArray()
                                    ' ToTable with False keeps duplicates, so two identical sheet
                                    ' lines become two note lines.
                                    Dim dtFilteredD1 As DataTable = dvd1.ToTable(False, colDetailsArray)

                                    ' The loop below only parses and logs each line, and its
                                    ' values are then discarded. DoCalculate parses the same cells
                                    ' again to build the note.
                                    Dim ItemNo As Integer = 0
                                    ' Item Level
                                    For Each rowD As DataRow In dtFilteredD1.Rows

                                        ItemNo = ItemNo + 1

                                        ' A Stock ID of 00 is logged, and later stored, as an
                                        ' empty stock ID.
                                        Dim AcStockID As String = If(rowD("Stock ID").ToString() = "00", String.Empty, rowD("Stock ID").ToString())
                                        Dim AcStockUOMID As String = rowD("UOM ID").ToString()
                                        Dim StockDesc1 As String = rowD("Item Remark 1").ToString()
                                        ' An empty Quantity cell keeps the default of 1, so a line
                                        ' with no quantity counts as one unit.
                                        Dim StockQty As Decimal = 1

                                        Dim UnitPrice As Decimal = 0
                                        Dim Discount As Decimal = 0
                                        Dim TaxID As String = rowD("Tax").ToString()
                                        Dim TaxAmt As Decimal = 0
                                        Dim Amount As Decimal = 0
                                        Dim acEInvoiceItemClassificationID As String = rowD("Classification").ToString()
                                        ' Read through the same helper the tax checks use, so the
                                        ' logged type matches the one that was validated.
                                        Dim acEInvoiceItemTaxtTypeID As String = GetEInvoiceItemTaxTypeIDFromRow(rowD, "Tax Type ID")


                                        ' Non-numeric text makes Convert throw; its message is
                                        ' logged, and DoCalculate fails the document on it.
                                        Try
                                        If Not String.IsNullOrEmpty(rowD("TaxAmt").ToString()) Then
                                            TaxAmt = Convert.ToDecimal(rowD("TaxAmt"))
                                        End If

                                        If Not String.IsNullOrEmpty(rowD("Quantity").ToString()) Then
                                            StockQty = Convert.ToDecimal(rowD("Quantity"))
                                        End If

                                        If Not String.IsNullOrEmpty(rowD("Unit Price").ToString()) Then
                                            UnitPrice = Convert.ToDecimal(rowD("Unit Price"))
                                        End If

                                        If Not String.IsNullOrEmpty(rowD("Discount").ToString()) Then
                                            Discount = Convert.ToDecimal(rowD("Discount"))
                                        End If

                                        If Not String.IsNullOrEmpty(rowD("Amount").ToString()) Then
                                            Amount = Convert.ToDecimal(rowD("Amount"))
                                        End If
                                        Catch exLog As Exception
                                            DoAddLog(exLog.Message)
                                        End Try

                                        DoAddLog($"   Item No: {ItemNo.ToString()}")
                                        DoAddLog($"   Stock ID: {AcStockID}")
                                        DoAddLog($"   UOM ID: {AcStockUOMID}")
                                        DoAddLog($"   Item Remark 1 : {StockDesc1}")
                                        ' N0 logs a fractional quantity without decimals, so 2.5
                                        ' is shown as a whole number here while DoCalculate keeps
                                        ' 2.5.
                                        DoAddLog($"   Quantity : {StockQty.ToString("N0")}")
                                        DoAddLog($"   Unit Price : {UnitPrice.ToString("N2")}")
                                        DoAddLog($"   Discount : {Discount.ToString("N2")}")
                                        DoAddLog($"   Tax : {TaxID}")
                                        DoAddLog($"   TaxAmt : {TaxAmt.ToString("N2")}")
                                        DoAddLog($"   Amount : {Amount.ToString("N2")}")
                                        DoAddLog($"   Classification : {acEInvoiceItemClassificationID}")
                                        DoAddLog($"   Tax Type ID : {acEInvoiceItemTaxtTypeID}")
                                        Application.DoEvents()

                                    Next

                                    ' Filled through DoCalculate's ByRef parameters. They stay as
                                    ' new, empty objects when DoCalculate stops early.
                                    Dim crNote As New AcSupCreditNoteM
                                    Dim acSupCreditNoteDtlList As New List(Of AcSupCreditNoteD)

                                    Dim result As Boolean = False
                                    Dim result_ErrMsg As String = String.Empty
                                    ' DoCalculate gets the single header row and all lines of this
                                    ' document, plus the company setting and API client shared
                                    ' across the pass.
                                    result = DoCalculate(dtFiltered1, dtFilteredD1, crNote, acSupCreditNoteDtlList, SmartCompanySetting1, EInvoiceApiClient1, result_ErrMsg)

                                    ' DoCalculate sets isHasError only for a zero Currency Rate or
                                    ' a date or amount that does not convert, and then returns
                                    ' False without building the note. Checking
                                    ' the flag before result turns that case into a logged skip of
                                    ' this document plus a move to Error. Every other failure
                                    ' throws instead.
                                    If isHasError Then

                                        DoAddLog("----------------------------------------------------------------------------------------------------")
                                        DoAddLog(ErrorMsg)
                                        SyncErrorLog.AppendLine($"{rowGroup_CNDNo}: {ErrorMsg}")
                                        DoAddLog("----------------------------------------------------------------------------------------------------" & vbNewLine)

                                        ' Cleared here so the next document's DoCalculate call is
                                        ' judged on its own outcome.
                                        isHasError = False
                                        ErrorMsg = ""
                                        isMoveToError = True

                                        ' Exit For leaves the header-row loop. With one row per
                                        ' document this ends only this document, and the document
                                        ' loop continues with the next number.
                                        Exit For

                                    Else

                                        If result = False Then
                                            ' Any other calculation failure throws to the outer
                                            ' Catch. The pass ends and later files are not read.
                                            ' This file stays in the watched folder, with any
                                            ' earlier documents in it already saved.
                                            Throw New Exception(result_ErrMsg)
                                        End If

                                        lblProgress.Text = $"Saving document: {rowGroup_CNDNo}..."
                                        DoAddLog(lblProgress.Text)

                                        Application.DoEvents()

                                        ' Save to database
                                        Dim errorSavingToDB As String = String.Empty
                                        ' The header and lines are written in one transaction, so
                                        ' a failed save leaves nothing of this document behind
                                        ' before the throw below ends the pass.
                                        result = DoSaveToDatabase(crNote, acSupCreditNoteDtlList, errorSavingToDB, dtFiltered1)

                                        If result = False Then
                                            Throw New Exception(errorSavingToDB)
                                        End If

                                        lblProgress.Text = $"Posting document: {rowGroup_CNDNo}..."
                                        DoAddLog(lblProgress.Text)
                                        Application.DoEvents()

                                        Dim errorPosting As String = String.Empty
                                        ' Posting runs on its own connection after the save has
                                        ' committed. If posting throws, the saved note stays in
                                        ' the database. A later pass finds the number through
                                        ' IsExists_AcSupCreditNoteMID and skips it, so this loop
                                        ' does not retry the posting.
                                        result = DoPostingTransaction(crNote, errorPosting)

                                        If result = False Then
                                            Throw New Exception(errorPosting)
                                        End If

                                    End If

                                Next


                            Else

                                DoAddLog($"Record skipped due to Document already exists: {rowGroup_CNDNo}")
                                Application.DoEvents()

                            End If

                        Next

                        ' Checked once per file, after every document has been tried. One bad
                        ' document sends the whole file to Error, even though its good documents
                        ' were saved.
                        If isMoveToError Then
                            ' Move to Error folder
                            hasError = True

                            ' Create the subfolders if they don't exist
                            If Not Directory.Exists(errorFolder) Then
                                Directory.CreateDirectory(errorFolder)
                            End If

                            ' Copy and then delete the file into the Error folder
                            Try
                                ' Same copy-then-delete move as for a bad column set, and a
                                ' failure is logged with the file left in place. The flag is reset
                                ' afterwards because it is a field; without the reset, the next
                                ' file would also go to Error.
                                File.Copy(filePath, Path.Combine(errorFolder, Path.GetFileName(filePath)), True)
                                File.Delete(filePath)
                            Catch ex As Exception
                                SyncErrorLog.AppendLine($"Failed to move file to {errorFolder}. {ex.Message}")
                            End Try

                            ' Reset to false again after moving to error 
                            isMoveToError = False

                        Else ' ends isMoveToError

                            ' Create the subfolders if they don't exist
                            If Not Directory.Exists(processedFolder) Then
                                Directory.CreateDirectory(processedFolder)
                            End If

                            ' The file is always copied to Processed, overwriting a file of the
                            ' same name. It is deleted from the watched folder only when this
                            ' file had no duplicate document. A file left behind is read again
                            ' next run, and its saved documents are then skipped as already
                            ' existing.
                            Try

                                ' Copy and then delete the file into the Processed folder
                                File.Copy(filePath, Path.Combine(processedFolder, Path.GetFileName(filePath)), True)

                                ' Delete the file from the original folder if there were no errors
                                If fileHasDuplicate = False Then
                                    File.Delete(filePath)
                                End If

                            Catch ex As Exception
                                ' A failed copy or delete is logged and fails the run. The file
                                ' stays where it is.
                                DoAddLog(ex.Message)
                                SyncErrorLog.AppendLine($"Failed to move file to {processedFolder}. {ex.Message}")
                                SyncStatus = SyncStatusEnum.Failed
                                hasError = True
                                Application.DoEvents()
                            End Try

                        End If

                    End If

                End With

            Next

            ' The final status depends only on hasError, which is set by an in-file duplicate and
            ' by any file that fails its checks or goes to Error.
            If hasError = False Then
                ' Documents skipped only because they already exist do not count as errors. A pass
                ' that re-reads an already imported file therefore still ends as Success.
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Reached by a thrown save, post or calculation failure, or by any other exception
            ' such as a missing import folder. Only the message is kept, and the file being
            ' processed stays in the watched folder.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Builds one AcSupCreditNoteM and its AcSupCreditNoteD lines from the document's header row
    ''' and line rows, and hands them back through the ByRef parameters. It returns True only when
    ''' every value converts. A zero rate or a conversion failure also sets isHasError and ErrorMsg
    ''' for the caller.
    ''' </summary>
    Private Function DoCalculate(paramSupCreditNoteM As DataTable, paramSupCreditNoteD As DataTable, ByRef paramAcSupCreditNoteM As AcSupCreditNoteM, ByRef paramAcSupCreditNoteD As List(Of AcSupCreditNoteD), paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean

        Dim result As Boolean = False
        Dim SmartCompanySetting1 As SmartCompanySystemSetting = paramCompanySetting

        Try
            ' ---------------------------------------------------------------------------------
            ' Document Level 
            ' ---------------------------------------------------------------------------------

            Dim AppID As String = "SMART"
            ' One timestamp for the whole note, so CreateDate and EditDate are the same on the
            ' header and on every line.
            Dim Stamp As DateTime = Now

            ' Document Date must be day-first text with slashes and a four-digit year, with or
            ' without leading zeros. "5/3/2024" and "05/03/2024" both parse as 5 March 2024. Any
            ' other shape, such as "2024-03-05" or text with a time part, makes ParseExact throw,
            ' which fails the document.
            Dim DateFormat() As String = New String() {"d/M/yyyy", "d/MM/yyyy", "dd/M/yyyy", "dd/MM/yyyy"}

            ' Process each row in the data table
            For Each rowDocument As DataRow In paramSupCreditNoteM.Rows

                ' Document Level 
                Dim AcCompanyID As String = Me.AcCompanyID
                ' The header key is the sheet's Document Number as it stands after trimming. The
                ' same text becomes SupplierCreditNoteNumber and EInvoiceDocumentNumber.
                Dim AcSupCreditNoteMID As String = rowDocument("Document Number").ToString()
                ' Trim and AllowWhiteSpaces both allow padding, so " 5/3/2024 " parses the same as
                ' 5/3/2024.
                Dim DocumentDate As Date = DateTime.ParseExact(rowDocument("Document Date").ToString().Trim(), DateFormat, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AllowWhiteSpaces)
                Dim AcLocationID As String = rowDocument("Location ID").ToString()
                Dim AcSupplierID As String = rowDocument("Supplier ID").ToString()
                Dim AcTermID As String = "CASH"

                Dim DocumentReference As String = rowDocument("Document Reference").ToString()
                ' RefDocumentNo is a copy of Document Reference.
                Dim RefDocumentNo As String = DocumentReference
                Dim DocumentRemark As String = rowDocument("Document Remark").ToString()

                ' CDec works on the cell text. An empty Currency Rate throws and fails the document,
                ' while 0 parses and is caught by the check below as a skipped document.
                Dim CurrencyRate As Decimal = CDec(rowDocument("Currency Rate").ToString())

                Dim EInvoiceRefNumberCustom As String = rowDocument("EInvoiceRefNumberCustom").ToString()

                Dim IsTaxTypeIDKeyedIn As Boolean = False
                ' The helper returns the header-level tax type taken from the line table and may
                ' raise IsTaxTypeIDKeyedIn through ByRef. When the flag is raised, the log line
                ' below records which type was chosen.
                Dim DocumentTaxType As String = GetDocumentEInvoiceItemTaxTypeID(paramSupCreditNoteD, "Tax Type ID", IsTaxTypeIDKeyedIn)

                If IsTaxTypeIDKeyedIn Then
                    DoAddLog($"Document {AcSupCreditNoteMID} has more than one {"Tax Type ID"}. Document level Tax Type set to {DocumentTaxType} from the first line.")
                End If

                ' For a rate of 0, Exit Function leaves before anything is built. Nothing is
                ' assigned to the ByRef outputs, and the return value is the initial False.
                If CurrencyRate = 0 Then
                    isHasError = True
                    ErrorMsg = "Currency Rate cannot be 0. Import failed."
                    Exit Function
                End If

                Dim SupplierCreditNoteNumber As String = AcSupCreditNoteMID

                Dim crNote As New AcSupCreditNoteM
                Dim acSupCreditNoteDtlList As New List(Of AcSupCreditNoteD)
                Dim EInvoiceApiClient1 As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                ' The supplier record supplies the currency, since no currency is read from the
                ' sheet. For self-billed suppliers it also supplies every e-invoice supplier
                ' field. It is read through the shared myConnection.
                Dim Supplier1 As New AcSupplier(AcSupplierID, myConnection)

                crNote.AcSupCreditNoteMID = AcSupCreditNoteMID
                crNote.AcSupplierID = AcSupplierID
                crNote.AcLocationID = AcLocationID
                crNote.DocumentDate = DocumentDate
                crNote.AcTermID = AcTermID
                crNote.SupplierCreditNoteNumber = SupplierCreditNoteNumber
                ' Header totals start at zero here and are overwritten with the line sums after
                ' the item loop.
                crNote.DocumentItemGrossTotal = 0
                crNote.DocumentItemDiscountTotal = 0
                crNote.DocumentItemTaxTotal = 0
                crNote.DocumentItemTotalPrice = 0
                crNote.DocumentDiscountType = String.Empty
                crNote.DocumentDiscountAmount = 0
                crNote.DocumentNetAmount = 0
                crNote.DocumentCentBalance = 0
                crNote.DocumentFinalAmount = 0
                ' The currency comes from the supplier record while the rate comes from the sheet.
                ' A sheet rate of 4.2 applies to whatever currency that supplier is set to.
                crNote.AcCurrencyID = Supplier1.AcCurrencyID
                crNote.CurrencyRate = CurrencyRate
                crNote.DocumentLocalItemTaxTotal = 0
                crNote.DocumentLocalItemTotalPrice = 0
                crNote.DocumentLocalDiscountAmount = 0
                crNote.DocumentLocalNetAmount = 0
                crNote.DocumentLocalCentBalance = 0
                crNote.DocumentLocalFinalAmount = 0
                crNote.DocumentItemAppliedAmount = 0
                crNote.DocumentUnappliedAmount = 0
                crNote.RefDocumentNo = RefDocumentNo
                crNote.DocumentRemark = DocumentRemark
                crNote.ExtraRemark1 = String.Empty
                crNote.ExtraRemark2 = String.Empty
                crNote.ExtraRemark3 = String.Empty
                crNote.ExtraRemark4 = String.Empty
                crNote.DocumentNote = String.Empty
                ' Header flags are Y/N text, not Booleans. An imported note starts with IsCancel N
                ' and with GST, SVT and SLT all N.
                crNote.IsCancel = "N"
                ' CreateBy and EditBy record the fixed application ID SMART rather than a user.
                crNote.CreateBy = AppID
                crNote.CreateDate = Stamp
                crNote.EditBy = AppID
                crNote.EditDate = Stamp
                crNote.Stamp = 0
                crNote.ImportDeclarationNumber = String.Empty
                crNote.AcCompanyID = AcCompanyID
                crNote.IsEnableGST = "N"
                crNote.DocumentItemGrossTotalWithGST = 0
                crNote.DocumentItemGrossTotalWithoutGST = 0
                crNote.DocumentItemDiscountAmountWithGST = 0
                crNote.DocumentItemDiscountAmountWithoutGST = 0
                crNote.DocumentItemTotalPriceWithGST = 0
                crNote.DocumentItemTotalPriceWithoutGST = 0
                crNote.DocumentItemGSTAmount = 0
                crNote.DocumentItemLocalGSTAmount = 0
                crNote.DocumentLocalItemGrossTotal = 0
                crNote.DocumentLocalItemGrossTotalWithGST = 0
                crNote.DocumentLocalItemGrossTotalWithoutGST = 0
                crNote.DocumentLocalItemDiscountTotalWithGST = 0
                crNote.DocumentLocalItemDiscountTotalWithoutGST = 0
                ' Ledger accounts, department and job come from the company setting, not the
                ' sheet, so every imported note uses the same accounts.
                crNote.AccountNoTrade = SmartCompanySetting1.AccountNoTradeCreditorControl
                crNote.AcAccountDepartmentID = SmartCompanySetting1.AcAccountDepartmentID
                crNote.AcAccountJobID = SmartCompanySetting1.AcAccountJobID
                crNote.AccountNoDiscount = SmartCompanySetting1.AccountNoSalesDiscount
                crNote.AccountNoTax = SmartCompanySetting1.AccountNoSalesTax
                crNote.DocumentItemGSTAdjustmentAmount = 0
                crNote.DocumentItemLocalGSTAdjustmentAmount = 0
                crNote.DocumentItemGSTSystemAmount = 0
                crNote.DocumentItemLocalGSTSystemAmount = 0
                ' The document-discount tax code is the company's standard purchase rate, even
                ' though the document discount itself stays at zero.
                crNote.AcTaxIDDocumentDiscount = SmartCompanySetting1.AcTaxIDPurchaseStandardRate
                crNote.DocumentDiscountIsGSTInclusive = "Y"
                crNote.DocumentDiscountGSTPercent = 0
                crNote.DocumentDiscountGSTAmount = 0
                crNote.DocumentLocalDiscountGSTAmount = 0
                crNote.DocumentDiscountAmountWithGST = 0
                crNote.DocumentDiscountAmountWithoutGST = 0
                crNote.DocumentLocalDiscountAmountWithGST = 0
                crNote.DocumentLocalDiscountAmountWithoutGST = 0
                crNote.DocumentTotalGSTAmount = 0
                crNote.DocumentTotalLocalGSTAmount = 0
                crNote.AccountNoGSTForDiscount = SmartCompanySetting1.AccountNoGSTInputControl
                crNote.IsDeferredGST = "N"
                crNote.GSTDocumentDate = DocumentDate
                crNote.DocumentItemCurrencyAppliedAmount = 0
                crNote.DocumentUnappliedCurrencyAmount = 0
                crNote.DocumentItemExchangeGainAmount = 0
                crNote.DocumentItemExchangeLossAmount = 0
                crNote.DocumentItemExchangeGainLossAmount = 0
                ' AcPurchaseGroupMID is fixed at SYSTEM for every imported note.
                crNote.AcPurchaseGroupMID = "SYSTEM"
                crNote.AccountNoTradeBadDebt = SmartCompanySetting1.AccountNoTradeCreditorBadDebtControl
                crNote.SSTExemptionCertNumber = String.Empty
                crNote.IsEnableSVT = "N"
                crNote.IsEnableSLT = "N"

                ' EInvoice MYS 
                If SmartCompanySetting1.IsEInvoiceMYSEffective(DocumentDate) Then
                    ' IsEnableEInvoiceMYS follows the document date, not the run date. A document
                    ' date for which IsEInvoiceMYSEffective returns False gives N.
                    crNote.IsEnableEInvoiceMYS = "Y"
                Else
                    crNote.IsEnableEInvoiceMYS = "N"
                End If

                ' Imported notes start in the Ready to Submit flow with empty status fields. The
                ' submission, reject and cancel windows below start as Nothing and are saved as
                ' NULL.
                crNote.AcEInvoiceDocumentFlowID = "Ready to Submit"
                crNote.AcEInvoiceDocumentStatusID = String.Empty
                crNote.AcEInvoiceDocumentOverallStatusID = String.Empty

                crNote.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                crNote.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                crNote.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                crNote.EInvoiceEligibleSubmitDateFrom = Nothing
                crNote.EInvoiceEligibleSubmitDateTo = Nothing
                crNote.EInvoiceEligibleScheduledSubmitDate = Nothing
                crNote.EInvoiceEligibleRequestRejectDateFrom = Nothing
                crNote.EInvoiceEligibleRequestRejectDateTo = Nothing
                crNote.EInvoiceEligibleCancelDateFrom = Nothing
                crNote.EInvoiceEligibleCancelDateTo = Nothing

                ' Single Invoice (1)
                crNote.IsConsolidatedEInvoice = "N"
                ' Each note is a single e-invoice, not a consolidated one, so the consolidated
                ' document number stays Nothing.
                crNote.EInvoiceDocumentNumber_Consolidated = Nothing

                ' Supplier 1
                If Supplier1.EInvoiceIsSelfBilledSupplier = "N" Then
                    ' Get from company setting
                    crNote.EInvoiceRegName_Supplier = SmartCompanySetting1.EInvoiceRegName
                    ' Only the exact text N selects this company-setting branch. Any other value,
                    ' including an empty one, takes every supplier field from the supplier record.
                    crNote.EInvoiceRegTIN_Supplier = SmartCompanySetting1.EInvoiceRegTIN
                    crNote.EInvoiceRegNumber_Supplier = SmartCompanySetting1.EInvoiceRegNumber
                    crNote.EInvoiceSupplierRegType = SmartCompanySetting1.EInvoiceRegType
                    crNote.EInvoiceSupplierRegNumber_NRIC = SmartCompanySetting1.EInvoiceRegNumber_NRIC
                    crNote.EInvoiceSupplierRegNumber_PASSPORT = SmartCompanySetting1.EInvoiceRegNumber_PASSPORT
                    crNote.EInvoiceSupplierRegNumber_BRN = SmartCompanySetting1.EInvoiceRegNumber_BRN
                    crNote.EInvoiceSupplierRegNumber_ARMY = SmartCompanySetting1.EInvoiceRegNumber_ARMY
                    crNote.EInvoiceRegEmail_Supplier = SmartCompanySetting1.EInvoiceRegEmail
                    crNote.AcEInvoiceSupplierMSICID_Supplier = SmartCompanySetting1.AcEInvoiceSupplierMSICID
                    crNote.EInvoiceRegBusinessActivityDescription_Supplier = SmartCompanySetting1.EInvoiceRegBusinessActivityDescription
                    ' In this branch an empty SST or tourism tax number is stored as NA. The
                    ' supplier branch below copies the record's values as they are.
                    If String.IsNullOrEmpty(SmartCompanySetting1.EInvoiceRegSSTNumber) = False Then
                        crNote.EInvoiceRegSSTNumber_Supplier = SmartCompanySetting1.EInvoiceRegSSTNumber
                    Else
                        crNote.EInvoiceRegSSTNumber_Supplier = "NA"
                    End If
                    If String.IsNullOrEmpty(SmartCompanySetting1.EInvoiceRegTourismTaxRegNumber) = False Then
                        crNote.EInvoiceRegTourismTaxRegNumber_Supplier = SmartCompanySetting1.EInvoiceRegTourismTaxRegNumber
                    Else
                        crNote.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                    End If
                    crNote.EInvoiceAddressLine0_Supplier = SmartCompanySetting1.EInvoiceAddressLine0
                    crNote.EInvoiceAddressLine1_Supplier = SmartCompanySetting1.EInvoiceAddressLine1
                    crNote.EInvoiceAddressLine2_Supplier = SmartCompanySetting1.EInvoiceAddressLine2
                    crNote.EInvoiceAddressPostalZone_Supplier = SmartCompanySetting1.EInvoiceAddressPostalZone
                    crNote.EInvoiceAddressCityName_Supplier = SmartCompanySetting1.EInvoiceAddressCityName
                    crNote.AcEInvoiceAddressStateID_Supplier = SmartCompanySetting1.AcEInvoiceAddressStateID
                    crNote.AcEInvoiceAddressCountryID_Supplier = SmartCompanySetting1.AcEInvoiceAddressCountryID
                    crNote.EInvoiceRegContactNumber_Supplier = SmartCompanySetting1.EInvoiceRegContactNumber
                Else
                    ' Get from SmartAcc
                    crNote.EInvoiceRegName_Supplier = Supplier1.EInvoiceRegName
                    crNote.EInvoiceRegTIN_Supplier = Supplier1.EInvoiceRegTIN
                    crNote.EInvoiceRegNumber_Supplier = Supplier1.EInvoiceRegNumber
                    crNote.EInvoiceSupplierRegType = Supplier1.EInvoiceRegType
                    crNote.EInvoiceSupplierRegNumber_NRIC = Supplier1.EInvoiceRegNumber_NRIC
                    crNote.EInvoiceSupplierRegNumber_PASSPORT = Supplier1.EInvoiceRegNumber_PASSPORT
                    crNote.EInvoiceSupplierRegNumber_BRN = Supplier1.EInvoiceRegNumber_BRN
                    crNote.EInvoiceSupplierRegNumber_ARMY = Supplier1.EInvoiceRegNumber_ARMY
                    crNote.EInvoiceRegEmail_Supplier = Supplier1.EInvoiceRegEmail
                    crNote.AcEInvoiceSupplierMSICID_Supplier = Supplier1.AcEInvoiceSupplierMSICID
                    crNote.EInvoiceRegBusinessActivityDescription_Supplier = Supplier1.EInvoiceRegBusinessActivityDescription
                    crNote.EInvoiceRegSSTNumber_Supplier = Supplier1.EInvoiceRegSSTNumber
                    crNote.EInvoiceRegTourismTaxRegNumber_Supplier = Supplier1.EInvoiceRegTourismTaxRegNumber
                    crNote.EInvoiceAddressLine0_Supplier = Supplier1.EInvoiceAddressLine0
                    crNote.EInvoiceAddressLine1_Supplier = Supplier1.EInvoiceAddressLine1
                    crNote.EInvoiceAddressLine2_Supplier = Supplier1.EInvoiceAddressLine2
                    crNote.EInvoiceAddressPostalZone_Supplier = Supplier1.EInvoiceAddressPostalZone
                    crNote.EInvoiceAddressCityName_Supplier = Supplier1.EInvoiceAddressCityName
                    crNote.AcEInvoiceAddressStateID_Supplier = Supplier1.AcEInvoiceAddressStateID
                    crNote.AcEInvoiceAddressCountryID_Supplier = Supplier1.AcEInvoiceAddressCountryID
                    crNote.EInvoiceRegContactNumber_Supplier = Supplier1.EInvoiceRegContactNumber
                End If

                ' Buyer Information (Get from CompanySetting)
                crNote.EInvoiceRegName_Buyer = SmartCompanySetting1.EInvoiceRegName
                ' The buyer side above and below is always the company itself, filled from the
                ' company setting whatever kind of supplier this is. The supplier's residency flag
                ' follows the same test as the branch above: company setting when the supplier is
                ' not self-billed, supplier record otherwise.
                crNote.EInvoiceSupplierIsMalaysian = If(Supplier1.EInvoiceIsSelfBilledSupplier = "N", SmartCompanySetting1.EInvoiceIsMalaysian, Supplier1.EInvoiceIsMalaysian)
                crNote.EInvoiceRegTIN_Buyer = SmartCompanySetting1.EInvoiceRegTIN
                crNote.EInvoiceRegNumber_Buyer = SmartCompanySetting1.EInvoiceRegNumber
                crNote.EInvoiceBuyerIsMalaysian = SmartCompanySetting1.EInvoiceIsMalaysian
                crNote.EInvoiceBuyerRegType = SmartCompanySetting1.EInvoiceRegType
                crNote.EInvoiceBuyerRegNumber_NRIC = SmartCompanySetting1.EInvoiceRegNumber_NRIC
                crNote.EInvoiceBuyerRegNumber_PASSPORT = SmartCompanySetting1.EInvoiceRegNumber_PASSPORT
                crNote.EInvoiceBuyerRegNumber_BRN = SmartCompanySetting1.EInvoiceRegNumber_BRN
                crNote.EInvoiceBuyerRegNumber_ARMY = SmartCompanySetting1.EInvoiceRegNumber_ARMY
                ' Same NA fallback for the buyer SST number as on the supplier side.
                If String.IsNullOrEmpty(SmartCompanySetting1.EInvoiceRegSSTNumber) = False Then
                    crNote.EInvoiceRegSSTNumber_Buyer = SmartCompanySetting1.EInvoiceRegSSTNumber
                Else
                    crNote.EInvoiceRegSSTNumber_Buyer = "NA"
                End If
                crNote.EInvoiceRegEmail_Buyer = SmartCompanySetting1.EInvoiceRegEmail
                crNote.EInvoiceAddressLine0_Buyer = SmartCompanySetting1.EInvoiceAddressLine0
                crNote.EInvoiceAddressLine1_Buyer = SmartCompanySetting1.EInvoiceAddressLine1
                crNote.EInvoiceAddressLine2_Buyer = SmartCompanySetting1.EInvoiceAddressLine2
                crNote.EInvoiceAddressPostalZone_Buyer = SmartCompanySetting1.EInvoiceAddressPostalZone
                crNote.EInvoiceAddressCityName_Buyer = SmartCompanySetting1.EInvoiceAddressCityName
                crNote.AcEInvoiceAddressStateID_Buyer = SmartCompanySetting1.AcEInvoiceAddressStateID
                crNote.AcEInvoiceAddressCountryID_Buyer = SmartCompanySetting1.AcEInvoiceAddressCountryID
                crNote.EInvoiceRegContactNumber_Buyer = SmartCompanySetting1.EInvoiceRegContactNumber

                ' EInvoiceVersion is the only value DoCalculate reads from the API client.
                crNote.EInvoiceVersion = EInvoiceApiClient1.EInvoiceVersion

                ' Self-billed suppliers get document type "12", all others "NA"
                If Supplier1.EInvoiceIsSelfBilledSupplier = "N" Then
                    crNote.AcEInvoiceDocumentTypeID = "NA"
                Else
                    crNote.AcEInvoiceDocumentTypeID = "12"
                End If

                ' EInvoiceDocumentNumber is the note's own number. The original-invoice UUID and
                ' the cancel reason start empty.
                crNote.EInvoiceDocumentNumber = crNote.AcSupCreditNoteMID
                crNote.EInvoiceValidationUUID_Original = String.Empty
                crNote.EInvoiceCancelReason = String.Empty

                ' E-Invoice header 
                crNote.EInvoiceDate = DateTime.Now.Date
                ' EInvoiceDate, set just above, is the import day, not Document Date; DocumentDate
                ' and GSTDocumentDate carry the sheet's date. This line combines the import day
                ' with the current hour, minute and second. A run at 14:05:09 gives that day at
                ' 14:05:09, with no fraction of a second.
                crNote.EInvoiceDateTime = New Date(CType(crNote.EInvoiceDate, Date).Year, CType(crNote.EInvoiceDate, Date).Month, CType(crNote.EInvoiceDate, Date).Day, Now.Hour, Now.Minute, Now.Second)
                crNote.EInvoiceIssuerDigitalSignature = String.Empty

                ' Currency
                crNote.AcEInvoiceCurrencyID = Supplier1.AcCurrencyID
                ' The e-invoice currency and rate repeat the supplier's currency and the sheet
                ' rate.
                crNote.EInvoiceCurrencyRate = CurrencyRate
                crNote.AcEInvoiceBillingFrequencyID = String.Empty
                crNote.EInvoiceBillingPeriodStartDate = Nothing
                crNote.EInvoiceBillingPeriodEndDate = Nothing
                ' The document-level tax type is the value chosen by
                ' GetDocumentEInvoiceItemTaxTypeID above. The per-tax-type amounts stay zero.
                crNote.AcEInvoiceItemTaxTypeID_Document = DocumentTaxType
                crNote.EInvoiceDocumentTaxAmountPerTaxType = 0
                crNote.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                crNote.EInvoiceDocumentTaxExemptionDetails = Nothing
                crNote.EInvoiceDocumentAmountExemptedFromTax = 0
                crNote.EInvoiceTotalExcludingTax = 0
                crNote.EInvoiceTotalIncludingTax = 0
                crNote.EInvoiceTotalNetAmount = 0
                crNote.EInvoiceTotalDiscountValue = 0
                crNote.EInvoiceTotalFeeChargeAmount = 0
                crNote.EInvoiceTotalTaxAmount = 0
                crNote.EInvoiceTotalPayableAmount = 0
                crNote.EInvoiceRoundingAmount = 0
                ' Payment and prepayment details are not imported; they start empty or as Nothing.
                crNote.AcEInvoicePaymentModeID = String.Empty
                crNote.EInvoiceSupplierBankAccountNumber = String.Empty
                crNote.EInvoicePaymentTerms = String.Empty
                crNote.EInvoicePrePaymentAmount = 0
                crNote.EInvoicePrePaymentDate = Nothing
                crNote.EInvoicePrePaymentDateTime = Nothing
                crNote.EInvoicePrePaymentReferenceNumber = Nothing
                crNote.EInvoiceBillReferenceNumber = Nothing

                ' ShippingRecipient
                crNote.EInvoiceIsShippingRecipientApplicable = "N"
                ' There is no separate shipping recipient: billing is flagged the same as shipping
                ' and every recipient field is empty. The residency flag Y and registration type
                ' BRN are fixed defaults.
                crNote.EInvoiceIsBillingSameAsShipping = "Y"
                crNote.EInvoiceShippingRecipientName = String.Empty
                crNote.EInvoiceShippingRecipientAddressLine0 = String.Empty
                crNote.EInvoiceShippingRecipientAddressLine1 = String.Empty
                crNote.EInvoiceShippingRecipientAddressLine2 = String.Empty
                crNote.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                crNote.EInvoiceShippingRecipientAddressCityName = String.Empty
                crNote.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                crNote.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                crNote.EInvoiceShippingRecipientTIN = String.Empty
                crNote.EInvoiceShippingRecipientRegNumber = String.Empty
                crNote.EInvoiceShippingRecipientIsMalaysian = "Y"
                crNote.EInvoiceShippingRecipientRegType = "BRN"
                crNote.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                crNote.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                crNote.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                crNote.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty

                ' The only customs value taken from the sheet is EInvoiceRefNumberCustom; the
                ' other trade fields start empty.
                crNote.EInvoiceCustomsFormReferenceNumber = EInvoiceRefNumberCustom
                crNote.EInvoiceIncoterms = String.Empty
                crNote.EInvoiceFreeTradeAgreement = String.Empty
                crNote.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty

                crNote.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                crNote.EInvoiceAdditionalDiscountAmount = 0
                crNote.EInvoiceAdditionalFeeAmount = 0

                ' Other charges
                crNote.EInvoiceOtherChargesIsEnabled = "N"
                crNote.EInvoiceOtherChargesAmount = 0
                crNote.EInvoiceOtherChargesReason = String.Empty

                ' These fields hold the results of later submission, status and cancel steps.
                ' DoCalculate does not call the service, so they start empty, N or Nothing.
                crNote.EInvoiceSubmissionUUID = String.Empty
                crNote.EInvoiceValidationUUID = String.Empty
                crNote.EInvoiceValidationDateTime = Nothing
                crNote.EInvoiceValidationDate = Nothing
                crNote.EInvoiceValidationLink = String.Empty

                crNote.EInvoiceSubmissionDocumentUUID = String.Empty
                crNote.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                crNote.EInvoiceSubmissionDocumentIsRejected = "N"
                crNote.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                crNote.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                crNote.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                crNote.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty

                crNote.EInvoiceSubmissionRequestDate = Nothing
                crNote.EInvoiceSubmissionRequestBy = String.Empty
                crNote.EInvoiceSubmissionRequestBody = String.Empty

                crNote.EInvoiceSubmissionResponseDate = Nothing
                crNote.EInvoiceSubmissionResponseBy = String.Empty
                crNote.EInvoiceSubmissionResponseBody = String.Empty
                crNote.EInvoiceSubmissionResponseIsError = "N"
                crNote.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                crNote.EInvoiceSubmissionResponseErrorCode = String.Empty
                crNote.EInvoiceSubmissionResponseErrorMessage = String.Empty
                crNote.EInvoiceSubmissionResponseErrorTarget = String.Empty
                crNote.EInvoiceSubmissionResponseErrorDetails = String.Empty

                crNote.EInvoiceGetSubmissionRequestDate = Nothing
                crNote.EInvoiceGetSubmissionRequestBy = String.Empty
                crNote.EInvoiceGetSubmissionRequestBody = String.Empty

                crNote.EInvoiceGetSubmissionResponseDate = Nothing
                crNote.EInvoiceGetSubmissionResponseBy = String.Empty
                crNote.EInvoiceGetSubmissionResponseBody = Nothing
                crNote.EInvoiceGetSubmissionResponseIsError = "N"
                crNote.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                crNote.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                crNote.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                crNote.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                crNote.EInvoiceGetSubmissionResponseErrorDetails = String.Empty

                crNote.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                crNote.EInvoiceGetSubmissionOutputDocumentCount = 0
                crNote.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                crNote.EInvoiceGetSubmissionOutputOverallStatus = String.Empty

                crNote.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                crNote.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                crNote.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                crNote.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                crNote.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                crNote.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty

                crNote.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                crNote.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                crNote.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                crNote.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty

                crNote.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                crNote.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                crNote.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing

                crNote.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                crNote.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                crNote.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                crNote.EInvoiceGetSubmissionOutputDocumentTotal = 0

                crNote.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                crNote.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                crNote.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                crNote.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                crNote.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty

                crNote.EInvoiceCancelRequestDate = Nothing
                crNote.EInvoiceCancelRequestBy = String.Empty
                crNote.EInvoiceCancelRequestBody = String.Empty

                crNote.EInvoiceCancelResponseDate = Nothing
                crNote.EInvoiceCancelResponseBy = String.Empty
                crNote.EInvoiceCancelResponseBody = String.Empty
                crNote.EInvoiceCancelResponseIsError = "N"
                crNote.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                crNote.EInvoiceCancelResponseErrorCode = String.Empty
                crNote.EInvoiceCancelResponseErrorMessage = String.Empty
                crNote.EInvoiceCancelResponseErrorTarget = String.Empty
                crNote.EInvoiceCancelResponseErrorDetails = String.Empty

                ' Process tracking fields start empty, with EInvoiceProcessStamp at 0.
                crNote.EInvoiceProcessStamp = 0
                crNote.EInvoiceProcessName = String.Empty
                crNote.EInvoiceProcessBy = String.Empty
                crNote.EInvoiceProcessStartDate = Nothing
                crNote.EInvoiceProcessEndDate = Nothing
                crNote.EInvoiceProcessLog = String.Empty

                crNote.EInvoiceSEPSelfServiceUrl = String.Empty
                crNote.EInvoiceMatchType = String.Empty
                crNote.EInvoiceMatchDocumentNo = String.Empty
                crNote.EInvoiceMatchReferenceNumber = String.Empty

                ' Advance cost stays zero at header and line level. The header totals are later
                ' summed from the zero line values.
                crNote.DocumentItemAdvanceCostAmount = 0
                crNote.DocumentItemLocalAdvanceCostAmount = 0
                crNote.AdvanceCostCalculationMethod = String.Empty

                ' itemNo numbers the lines from 1 in the order of the line table, which follows
                ' the sheet order.
                Dim itemNo As Integer = 0
                ' Item Level
                For Each rowD As DataRow In paramSupCreditNoteD.Rows

                    itemNo = itemNo + 1
                    ' ---------------------------------------------------------------------------------
                    ' Item Level 
                    ' ---------------------------------------------------------------------------------

                    Dim AcStockID As String = If(rowD("Stock ID").ToString() = "00", String.Empty, rowD("Stock ID").ToString())
                    Dim AcStockUOMID As String = rowD("UOM ID").ToString()
                    Dim StockDesc1 As String = rowD("Item Remark 1").ToString()
                    Dim StockQty As Decimal = 1
                    Dim UnitPrice As Decimal = 0
                    Dim AccountNoSales As String = String.Empty
                    Dim Discount As Decimal = 0
                    Dim RowIsItem As String = "N"
                    Dim acEInvoiceItemClassificationID As String = rowD("Classification").ToString()
                    Dim acEInvoiceItemTaxtTypeID As String = GetEInvoiceItemTaxTypeIDFromRow(rowD, "Tax Type ID")
                    Dim TaxID As String = rowD("Tax").ToString()
                    Dim AmountText As String = rowD("Amount").ToString()
                    Dim Amount As Decimal = 0
                    Dim RowCount As Integer = 0
                    Dim TaxAmt As Decimal = 0
                    Dim DocumentNumberOriginal As String = rowD("Document Number Original").ToString()

                    ' Quantity: an empty cell gives 1, and zero or negative values are raised to
                    ' 1, so -2 and 0 both store as 1 while 2.5 stays 2.5. Text that is not a
                    ' number throws a FormatException, which the Catch turns into a skipped
                    ' document.
                    If Not String.IsNullOrEmpty(rowD("Quantity").ToString()) Then
                        StockQty = Convert.ToDecimal(rowD("Quantity"))

                        If StockQty <= 0 Then
                            StockQty = 1
                        End If
                    End If

                    ' Unit Price and Discount default to 0 when empty. Neither feeds the line
                    ' totals below, which come from Amount.
                    If Not String.IsNullOrEmpty(rowD("Unit Price").ToString()) Then
                        UnitPrice = Convert.ToDecimal(rowD("Unit Price"))
                    End If

                    If Not String.IsNullOrEmpty(rowD("Discount").ToString()) Then
                        Discount = Convert.ToDecimal(rowD("Discount"))
                    End If

                    If RowCount = 0 Then
                        RowIsItem = "N"
                    Else
                        RowIsItem = "Y"
                    End If

                    ' TaxAmt and Amount also default to 0 when empty, so a line with no Amount is
                    ' stored with zero totals.
                    If Not String.IsNullOrEmpty(rowD("TaxAmt").ToString()) Then
                        TaxAmt = Convert.ToDecimal(rowD("TaxAmt"))
                    End If

                    If Not String.IsNullOrEmpty(rowD("Amount").ToString()) Then
                        Amount = Convert.ToDecimal(rowD("Amount"))
                    End If

                    Dim crDetails As New AcSupCreditNoteD

                    ' Each line gets a fresh GUID as its own key, and the note's number as its
                    ' link to the header.
                    crDetails.AcSupCreditNoteDID = Guid.NewGuid.ToString()
                    crDetails.AcSupCreditNoteMID = crNote.AcSupCreditNoteMID
                    crDetails.ItemNo = itemNo
                    ' ItemDisplaySeq is the item number as a Decimal: 1, 2, 3 in sheet order.
                    crDetails.ItemDisplaySeq = CDec(itemNo)
                    crDetails.AcCompanyID = AcCompanyID
                    crDetails.AcStockID = AcStockID
                    crDetails.AcStockUOMID = AcStockUOMID
                    crDetails.ItemUnitPrice = UnitPrice
                    crDetails.ItemQuantity = StockQty


                    ' Gross total is the sheet Amount rounded to cents away from zero, so 10.005
                    ' becomes 10.01 and -10.005 becomes -10.01. Quantity and Unit Price are not
                    ' multiplied: Quantity 2, Unit Price 5 and Amount 9.99 give 9.99.
                    crDetails.ItemGrossTotal = Math.Round(Amount, 2, MidpointRounding.AwayFromZero)

                    ' ItemDiscountType holds the discount number as text, so a Discount of 1.5 is
                    ' stored as 1.5 in the current culture's number format.
                    crDetails.ItemDiscountType = CStr(Discount).ToString()
                    crDetails.ItemDiscountAmount = Discount
                    crDetails.ItemTaxInput = String.Empty
                    crDetails.ItemTaxAmount = TaxAmt
                    ' ItemTotalPrice is the same rounded Amount; the discount is recorded but not
                    ' subtracted from it.
                    crDetails.ItemTotalPrice = Math.Round(Amount, 2, MidpointRounding.AwayFromZero)
                    crDetails.ItemCurrencyRate = CurrencyRate
                    ' Local amounts are foreign amounts times the sheet rate, each rounded to
                    ' cents on its own. Amount 100.00 at rate 4.2 gives 420.00, and TaxAmt 8.00
                    ' gives 33.60.
                    crDetails.ItemLocalGrossTotal = Math.Round(crDetails.ItemGrossTotal * crDetails.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    crDetails.ItemLocalDiscountAmount = Math.Round(crDetails.ItemDiscountAmount * crDetails.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    crDetails.ItemLocalTaxAmount = Math.Round(crDetails.ItemTaxAmount * crDetails.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    crDetails.ItemLocalTotalPrice = Math.Round(crDetails.ItemTotalPrice * crDetails.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    crDetails.ItemRemark1 = StockDesc1
                    crDetails.ItemRemark2 = String.Empty
                    crDetails.MatchIsActive = "N"
                    crDetails.MatchType = String.Empty
                    ' Document Number Original from the sheet is kept as MatchDocumentNo, while
                    ' MatchIsActive stays N and MatchItemNo stays 0.
                    crDetails.MatchDocumentNo = DocumentNumberOriginal
                    crDetails.MatchItemNo = 0
                    crDetails.SupplierSKU = String.Empty
                    crDetails.CreateBy = AppID
                    crDetails.CreateDate = Stamp
                    crDetails.EditBy = AppID
                    crDetails.EditDate = Stamp
                    crDetails.Stamp = 0
                    ' The line location comes from the company setting. The sheet's Location ID is
                    ' stored only on the header.
                    crDetails.AcLocationID = SmartCompanySetting1.AcLocationID
                    ' AcTaxID is the sheet's Tax text, as trimmed on load.
                    crDetails.AcTaxID = TaxID
                    crDetails.ItemIsGSTInclusive = RowIsItem
                    crDetails.ItemIsCapitalGoods = "N"
                    crDetails.ItemGSTPercent = 0
                    ' With the GST percent fixed at 0, the with-GST and without-GST unit prices,
                    ' gross totals and discounts all equal the plain values.
                    crDetails.ItemUnitPriceInput = crDetails.ItemUnitPrice
                    crDetails.ItemUnitPriceWithGST = crDetails.ItemUnitPrice
                    crDetails.ItemUnitPriceWithoutGST = crDetails.ItemUnitPrice
                    crDetails.ItemGrossTotalWithGST = crDetails.ItemGrossTotal
                    crDetails.ItemGrossTotalWithoutGST = crDetails.ItemGrossTotal
                    crDetails.ItemDiscountAmountWithGST = crDetails.ItemDiscountAmount
                    crDetails.ItemDiscountAmountWithoutGST = crDetails.ItemDiscountAmount
                    ' The total is the only with-GST figure that differs. Amount 100 with TaxAmt 8
                    ' gives 108.00 with GST and 100.00 without.
                    crDetails.ItemTotalPriceWithGST = Math.Round(crDetails.ItemTotalPrice + TaxAmt, 2, MidpointRounding.AwayFromZero)
                    crDetails.ItemTotalPriceWithoutGST = crDetails.ItemTotalPrice
                    ' ItemGSTAmount repeats the sheet TaxAmt. Its local value is TaxAmt times the
                    ' rate, rounded, so 8 at 4.2 gives 33.60.
                    crDetails.ItemGSTAmount = TaxAmt
                    crDetails.ItemLocalGSTAmount = Math.Round(TaxAmt * crDetails.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    ' Each local with-GST and without-GST figure is its foreign figure times the
                    ' rate, rounded on its own, so 108.00 at 4.2 gives 453.60.
                    crDetails.ItemLocalGrossTotalWithGST = Math.Round(crDetails.ItemGrossTotalWithGST * crDetails.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    crDetails.ItemLocalGrossTotalWithoutGST = Math.Round(crDetails.ItemGrossTotalWithoutGST * crDetails.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    crDetails.ItemLocalDiscountAmountWithGST = Math.Round(crDetails.ItemDiscountAmountWithGST * crDetails.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    crDetails.ItemLocalDiscountAmountWithoutGST = Math.Round(crDetails.ItemDiscountAmountWithoutGST * crDetails.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    crDetails.ItemLocalTotalPriceWithGST = Math.Round(crDetails.ItemTotalPriceWithGST * crDetails.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)
                    crDetails.ItemLocalTotalPriceWithoutGST = Math.Round(crDetails.ItemTotalPriceWithoutGST * crDetails.ItemCurrencyRate, 2, MidpointRounding.AwayFromZero)


                    ' Accounts
                    crDetails.AccountNoItem = SmartCompanySetting1.AccountNoSales
                    ' Line accounts, department and job come from the company setting and are the
                    ' same for every line.
                    crDetails.AccountNoGST = SmartCompanySetting1.AccountNoGSTOutputControl
                    crDetails.AcAccountDepartmentID = SmartCompanySetting1.AcAccountDepartmentID
                    crDetails.AcAccountJobID = SmartCompanySetting1.AcAccountJobID

                    crDetails.ItemGSTAdjustmentAmount = 0
                    crDetails.ItemGSTSystemAmount = 0
                    crDetails.ItemLocalGSTAdjustmentAmount = 0
                    crDetails.ItemLocalGSTSystemAmount = 0

                    crDetails.AccountNoDeferredGST = SmartCompanySetting1.AccountNoDeferredGSTInput
                    crDetails.AcTariffID = String.Empty
                    crDetails.StockBarcode = String.Empty
                    crDetails.ItemRemark3 = String.Empty

                    ' -------------------------------------------------------------------------
                    ' EInvoice MYS
                    crDetails.AcEInvoiceItemClassificationID = acEInvoiceItemClassificationID

                    ' The e-invoice description is Item Remark 1 cut to its first 300 characters,
                    ' so a 350-character remark keeps 300.
                    If crDetails.ItemRemark1.Length <= 300 Then
                        crDetails.EInvoiceItemDescription = crDetails.ItemRemark1
                    Else
                        crDetails.EInvoiceItemDescription = crDetails.ItemRemark1.Substring(0, 300)
                    End If

                    ' The e-invoice unit price is the price without GST, which here equals the
                    ' sheet Unit Price.
                    crDetails.EInvoiceItemUnitPrice = crDetails.ItemUnitPriceWithoutGST

                    crDetails.AcEInvoiceItemTaxTypeID = acEInvoiceItemTaxtTypeID

                    ' The tax rate comes from ItemGSTPercent, so it is 0 for every line, while the
                    ' tax amount is the sheet TaxAmt.
                    crDetails.EInvoiceItemTaxRate = crDetails.ItemGSTPercent
                    crDetails.EInvoiceItemTaxAmount = crDetails.ItemGSTAmount

                    ' Exemption details are always empty here, so the check below logs a warning
                    ' for every line whose tax type is E.
                    crDetails.EInvoiceItemTaxExemptionDetails = String.Empty

                    'MyInvois strictly requires a Tax Exemption reason when sending an item with Tax Type 'E'
                    If crDetails.AcEInvoiceItemTaxTypeID = "E" AndAlso String.IsNullOrEmpty(crDetails.EInvoiceItemTaxExemptionDetails) Then
                        DoAddLog($"   WARNING: Item No {crDetails.ItemNo.ToString()} has Tax Type {crDetails.AcEInvoiceItemTaxTypeID} without Details of Tax Exemption. MyInvois will reject the submission.")
                    End If

                    crDetails.EInvoiceItemAmountExemptedFromTax = 0
                    ' The subtotal and the total excluding tax both equal the rounded Amount.
                    crDetails.EInvoiceItemSubTotal = crDetails.ItemGrossTotalWithoutGST
                    crDetails.EInvoiceItemTotalExcludingTax = crDetails.ItemTotalPriceWithoutGST
                    crDetails.EInvoiceItemQuantity = crDetails.ItemQuantity

                    ' UOM ID is cut to five characters for the measurement field: CARTON becomes
                    ' CARTO, while PCS stays PCS.
                    If crDetails.AcStockUOMID.Length <= 5 Then
                        crDetails.EInvoiceItemMeasurement = crDetails.AcStockUOMID
                    Else
                        crDetails.EInvoiceItemMeasurement = crDetails.AcStockUOMID.Substring(0, 5)
                    End If

                    ' Discount and fee rates stay 0; only the discount amount is carried over from
                    ' the sheet.
                    crDetails.EInvoiceItemDiscountRate = 0
                    crDetails.EInvoiceItemDiscountAmount = crDetails.ItemDiscountAmount
                    crDetails.EInvoiceItemFeeChargeRate = 0
                    crDetails.EInvoiceItemFeeChargeAmount = 0

                    crDetails.EInvoiceItemProductTariffCode = String.Empty
                    crDetails.AcEInvoiceItemOriginCountryID = String.Empty

                    ' Advance Cost 
                    crDetails.ItemAdvanceCostAmount = 0
                    crDetails.ItemLocalAdvanceCostAmount = 0

                    ' Lines are added in sheet order, and the header sums below read this list.
                    acSupCreditNoteDtlList.Add(crDetails)

                Next

                ' Header totals are plain sums of the line values. Two lines with Amount 100 and
                ' 50 and TaxAmt 8 and 0 give an item total of 150, tax of 8, and a net amount of
                ' 158.
                crNote.DocumentItemGrossTotal = acSupCreditNoteDtlList.Sum(Function(x) x.ItemGrossTotal)
                crNote.DocumentItemDiscountTotal = acSupCreditNoteDtlList.Sum(Function(x) x.ItemDiscountAmount)
                crNote.DocumentItemTaxTotal = acSupCreditNoteDtlList.Sum(Function(x) x.ItemTaxAmount)
                crNote.DocumentItemTotalPrice = acSupCreditNoteDtlList.Sum(Function(x) x.ItemTotalPrice)
                crNote.DocumentDiscountType = String.Empty
                crNote.DocumentDiscountAmount = 0
                crNote.DocumentNetAmount = acSupCreditNoteDtlList.Sum(Function(x) x.ItemTotalPriceWithGST)
                crNote.DocumentCentBalance = 0
                ' No cent rounding is applied, so the final amount equals the net amount, 158 in
                ' the example.
                crNote.DocumentFinalAmount = crNote.DocumentNetAmount
                ' Local
                crNote.DocumentLocalItemTaxTotal = acSupCreditNoteDtlList.Sum(Function(x) x.ItemLocalTaxAmount)
                ' Local totals are sums of the already rounded local line values, not the foreign
                ' total times the rate. At rate 4.2 the example lines give a local item total of
                ' 420.00 plus 210.00, or 630.00. The local net amount is 453.60 plus 210.00, or
                ' 663.60.
                crNote.DocumentLocalItemTotalPrice = acSupCreditNoteDtlList.Sum(Function(x) x.ItemLocalTotalPrice)
                crNote.DocumentLocalDiscountAmount = 0
                crNote.DocumentLocalNetAmount = acSupCreditNoteDtlList.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                crNote.DocumentLocalCentBalance = 0
                crNote.DocumentLocalFinalAmount = crNote.DocumentLocalNetAmount
                crNote.DocumentItemAppliedAmount = crNote.DocumentItemAppliedAmount
                crNote.DocumentUnappliedAmount = crNote.DocumentUnappliedAmount
                ' With GST percent 0, these with/without-GST header sums differ only in the total
                ' price with GST, which includes the line tax.
                crNote.DocumentItemGrossTotalWithGST = acSupCreditNoteDtlList.Sum(Function(x) x.ItemGrossTotalWithGST)
                crNote.DocumentItemGrossTotalWithoutGST = acSupCreditNoteDtlList.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                crNote.DocumentItemDiscountAmountWithGST = acSupCreditNoteDtlList.Sum(Function(x) x.ItemDiscountAmountWithGST)
                crNote.DocumentItemDiscountAmountWithoutGST = acSupCreditNoteDtlList.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                crNote.DocumentItemTotalPriceWithGST = acSupCreditNoteDtlList.Sum(Function(x) x.ItemTotalPriceWithGST)
                crNote.DocumentItemTotalPriceWithoutGST = acSupCreditNoteDtlList.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                crNote.DocumentItemGSTAmount = acSupCreditNoteDtlList.Sum(Function(x) x.ItemGSTAmount)
                crNote.DocumentItemLocalGSTAmount = acSupCreditNoteDtlList.Sum(Function(x) x.ItemLocalGSTAmount)
                crNote.DocumentLocalItemGrossTotal = acSupCreditNoteDtlList.Sum(Function(x) x.ItemLocalGrossTotal)
                crNote.DocumentLocalItemGrossTotalWithGST = acSupCreditNoteDtlList.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                crNote.DocumentLocalItemGrossTotalWithoutGST = acSupCreditNoteDtlList.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                crNote.DocumentLocalItemDiscountTotalWithGST = acSupCreditNoteDtlList.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                crNote.DocumentLocalItemDiscountTotalWithoutGST = acSupCreditNoteDtlList.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)
                crNote.DocumentItemGSTAdjustmentAmount = acSupCreditNoteDtlList.Sum(Function(x) x.ItemGSTAdjustmentAmount)
                crNote.DocumentItemLocalGSTAdjustmentAmount = acSupCreditNoteDtlList.Sum(Function(x) x.ItemLocalGSTAdjustmentAmount)
                crNote.DocumentItemGSTSystemAmount = acSupCreditNoteDtlList.Sum(Function(x) x.ItemGSTSystemAmount)
                crNote.DocumentItemLocalGSTSystemAmount = acSupCreditNoteDtlList.Sum(Function(x) x.ItemLocalGSTSystemAmount)
                crNote.DocumentDiscountGSTPercent = 0
                crNote.DocumentDiscountGSTAmount = 0
                crNote.DocumentLocalDiscountGSTAmount = 0
                crNote.DocumentDiscountAmountWithGST = 0
                crNote.DocumentDiscountAmountWithoutGST = 0
                crNote.DocumentLocalDiscountAmountWithGST = 0
                crNote.DocumentLocalDiscountAmountWithoutGST = 0
                crNote.DocumentTotalGSTAmount = 0
                crNote.DocumentTotalLocalGSTAmount = 0
                crNote.DocumentItemCurrencyAppliedAmount = 0
                crNote.DocumentUnappliedCurrencyAmount = 0
                crNote.DocumentItemExchangeGainAmount = 0
                crNote.DocumentItemExchangeLossAmount = 0
                crNote.DocumentItemExchangeGainLossAmount = 0
                crNote.EInvoiceDocumentTaxAmountPerTaxType = 0
                crNote.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                crNote.EInvoiceDocumentTaxExemptionDetails = String.Empty
                crNote.EInvoiceDocumentAmountExemptedFromTax = 0
                ' The e-invoice discount total is the sum of the line discounts; the fee charge
                ' and rounding amounts stay 0.
                crNote.EInvoiceTotalDiscountValue = crNote.DocumentItemDiscountAmountWithoutGST
                crNote.EInvoiceTotalFeeChargeAmount = 0
                crNote.EInvoiceRoundingAmount = 0

                ' The e-invoice tax total is the sum of the line TaxAmt values, 8 in the example.
                crNote.EInvoiceTotalTaxAmount = crNote.DocumentItemGSTAmount

                crNote.EInvoiceTotalNetAmount = crNote.DocumentItemTotalPriceWithoutGST
                ' Excluding tax is the without-GST total less the document discount, which is 0,
                ' so the example gives 150. Including tax adds the GST sum for 158. The payable
                ' amount is the final amount, also 158.
                crNote.EInvoiceTotalExcludingTax = crNote.DocumentItemTotalPriceWithoutGST - crNote.DocumentDiscountAmount

                crNote.EInvoiceTotalIncludingTax = crNote.EInvoiceTotalExcludingTax + crNote.DocumentItemGSTAmount

                crNote.EInvoiceTotalPayableAmount = crNote.DocumentFinalAmount

                crNote.DocumentItemAdvanceCostAmount = acSupCreditNoteDtlList.Sum(Function(x) x.ItemAdvanceCostAmount)
                crNote.DocumentItemLocalAdvanceCostAmount = acSupCreditNoteDtlList.Sum(Function(x) x.ItemLocalAdvanceCostAmount)

                ' The outputs are assigned only at the end of the header row, so a failure
                ' anywhere above leaves the caller's objects untouched.
                paramAcSupCreditNoteM = crNote
                paramAcSupCreditNoteD = acSupCreditNoteDtlList

            Next

            ' True is set only after the row loop finishes. An early Exit Function for a zero rate
            ' returns the initial False.
            result = True

        Catch ex As Exception
            ' A date or amount that does not convert fails the document like a zero currency
            ' rate, so the caller sends the file to Error. Any other exception stops the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                isHasError = True
                ErrorMsg = ex.Message
            End If
            ' paramError is filled for every caught exception. DoSyncData uses it only when
            ' isHasError stayed False.
            paramError = ex.Message
            result = False
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Inserts one header row and its lines through SqlDataAdapter and SqlCommandBuilder. Returns
    ''' False with the message in paramError on any exception. The header and the details are
    ''' written by two Update calls in one transaction, so a failure in the details leaves no
    ''' header row written.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcSupCreditNoteM As AcSupCreditNoteM, ByRef paramMyAcSupCreditNoteD As List(Of AcSupCreditNoteD), ByRef paramError As String, ByRef paramAcSupCreditNoteMFromExcel As DataTable) As Boolean

        Dim result As Boolean = False

        Try
            ' Define the SQL commands for the AcSupCreditNoteM and AcSupCreditNoteD tables
            Dim headerQuery As String = "SELECT * FROM AcSupCreditNoteM WHERE 1 = 2"
            ' WHERE 1 = 2 returns no rows but the full column list and types. Fill therefore
            ' builds empty tables shaped like AcSupCreditNoteM and AcSupCreditNoteD to hold the
            ' new rows.
            Dim detailsQuery As String = "SELECT * FROM AcSupCreditNoteD WHERE 1 = 2"

            ' Create a SqlDataAdapter and DataTable for each table
            Using dbConnection As New SqlConnection(myDBConnection.DBConnectionString)

                Dim headerAdapter As New SqlDataAdapter(headerQuery, dbConnection)
                ' The command builder derives the INSERT command from the adapter's SELECT when
                ' Update runs, so no insert SQL is written by hand.
                Dim headerCmdBuilder As New SqlCommandBuilder(headerAdapter)

                Dim detailsAdapter As New SqlDataAdapter(detailsQuery, dbConnection)
                Dim detailsCmdBuilder As New SqlCommandBuilder(detailsAdapter)

                Dim headerTable As New DataTable("AcSupCreditNoteM")
                ' Fill opens the closed connection itself and closes it again, so the connection
                ' is closed when the transaction is about to start.
                headerAdapter.Fill(headerTable)

                Dim detailsTable As New DataTable("AcSupCreditNoteD")
                detailsAdapter.Fill(detailsTable)

                ' Create a new DataRow
                Dim headerNewRow As DataRow = headerTable.NewRow()

                ' Each header column is named explicitly. A name that does not exist in the table
                ' throws an ArgumentException, which becomes a False return with the message.
                headerNewRow("AcSupCreditNoteMID") = paramMyAcSupCreditNoteM.AcSupCreditNoteMID
                headerNewRow("AcSupplierID") = paramMyAcSupCreditNoteM.AcSupplierID
                headerNewRow("AcLocationID") = paramMyAcSupCreditNoteM.AcLocationID
                headerNewRow("DocumentDate") = paramMyAcSupCreditNoteM.DocumentDate
                ' An empty term falls back to CASH. DoCalculate always sets CASH, so from this
                ' class the fallback is not reached.
                headerNewRow("AcTermID") = If(String.IsNullOrEmpty(paramMyAcSupCreditNoteM.AcTermID), "CASH", paramMyAcSupCreditNoteM.AcTermID)
                headerNewRow("SupplierCreditNoteNumber") = paramMyAcSupCreditNoteM.SupplierCreditNoteNumber
                ' Totals are copied exactly as DoCalculate summed them; no figure is recalculated
                ' here.
                headerNewRow("DocumentItemGrossTotal") = paramMyAcSupCreditNoteM.DocumentItemGrossTotal
                headerNewRow("DocumentItemDiscountTotal") = paramMyAcSupCreditNoteM.DocumentItemDiscountTotal
                headerNewRow("DocumentItemTaxTotal") = paramMyAcSupCreditNoteM.DocumentItemTaxTotal
                headerNewRow("DocumentItemTotalPrice") = paramMyAcSupCreditNoteM.DocumentItemTotalPrice
                headerNewRow("DocumentDiscountType") = paramMyAcSupCreditNoteM.DocumentDiscountType
                headerNewRow("DocumentDiscountAmount") = paramMyAcSupCreditNoteM.DocumentDiscountAmount
                headerNewRow("DocumentNetAmount") = paramMyAcSupCreditNoteM.DocumentNetAmount
                headerNewRow("DocumentCentBalance") = paramMyAcSupCreditNoteM.DocumentCentBalance
                headerNewRow("DocumentFinalAmount") = paramMyAcSupCreditNoteM.DocumentFinalAmount
                headerNewRow("AcCurrencyID") = paramMyAcSupCreditNoteM.AcCurrencyID
                headerNewRow("CurrencyRate") = paramMyAcSupCreditNoteM.CurrencyRate
                headerNewRow("DocumentLocalItemTaxTotal") = paramMyAcSupCreditNoteM.DocumentLocalItemTaxTotal
                headerNewRow("DocumentLocalItemTotalPrice") = paramMyAcSupCreditNoteM.DocumentLocalItemTotalPrice
                headerNewRow("DocumentLocalDiscountAmount") = paramMyAcSupCreditNoteM.DocumentLocalDiscountAmount
                headerNewRow("DocumentLocalNetAmount") = paramMyAcSupCreditNoteM.DocumentLocalNetAmount
                headerNewRow("DocumentLocalCentBalance") = paramMyAcSupCreditNoteM.DocumentLocalCentBalance
                headerNewRow("DocumentLocalFinalAmount") = paramMyAcSupCreditNoteM.DocumentLocalFinalAmount
                headerNewRow("DocumentItemAppliedAmount") = paramMyAcSupCreditNoteM.DocumentItemAppliedAmount
                headerNewRow("DocumentUnappliedAmount") = paramMyAcSupCreditNoteM.DocumentUnappliedAmount
                headerNewRow("RefDocumentNo") = paramMyAcSupCreditNoteM.RefDocumentNo
                headerNewRow("DocumentRemark") = paramMyAcSupCreditNoteM.DocumentRemark
                headerNewRow("ExtraRemark1") = paramMyAcSupCreditNoteM.ExtraRemark1
                headerNewRow("ExtraRemark2") = paramMyAcSupCreditNoteM.ExtraRemark2
                headerNewRow("ExtraRemark3") = paramMyAcSupCreditNoteM.ExtraRemark3
                headerNewRow("ExtraRemark4") = paramMyAcSupCreditNoteM.ExtraRemark4
                headerNewRow("DocumentNote") = paramMyAcSupCreditNoteM.DocumentNote
                headerNewRow("IsCancel") = paramMyAcSupCreditNoteM.IsCancel
                headerNewRow("CreateBy") = paramMyAcSupCreditNoteM.CreateBy
                headerNewRow("CreateDate") = paramMyAcSupCreditNoteM.CreateDate
                headerNewRow("EditBy") = paramMyAcSupCreditNoteM.EditBy
                headerNewRow("EditDate") = paramMyAcSupCreditNoteM.EditDate
                headerNewRow("Stamp") = paramMyAcSupCreditNoteM.Stamp
                headerNewRow("ImportDeclarationNumber") = paramMyAcSupCreditNoteM.ImportDeclarationNumber
                headerNewRow("AcCompanyID") = paramMyAcSupCreditNoteM.AcCompanyID
                headerNewRow("IsEnableGST") = paramMyAcSupCreditNoteM.IsEnableGST
                headerNewRow("DocumentItemGrossTotalWithGST") = paramMyAcSupCreditNoteM.DocumentItemGrossTotalWithGST
                headerNewRow("DocumentItemGrossTotalWithoutGST") = paramMyAcSupCreditNoteM.DocumentItemGrossTotalWithoutGST
                headerNewRow("DocumentItemDiscountAmountWithGST") = paramMyAcSupCreditNoteM.DocumentItemDiscountAmountWithGST
                headerNewRow("DocumentItemDiscountAmountWithoutGST") = paramMyAcSupCreditNoteM.DocumentItemDiscountAmountWithoutGST
                headerNewRow("DocumentItemTotalPriceWithGST") = paramMyAcSupCreditNoteM.DocumentItemTotalPriceWithGST
                headerNewRow("DocumentItemTotalPriceWithoutGST") = paramMyAcSupCreditNoteM.DocumentItemTotalPriceWithoutGST
                headerNewRow("DocumentItemGSTAmount") = paramMyAcSupCreditNoteM.DocumentItemGSTAmount
                headerNewRow("DocumentItemLocalGSTAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalGSTAmount
                headerNewRow("DocumentLocalItemGrossTotal") = paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotal
                headerNewRow("DocumentLocalItemGrossTotalWithGST") = paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotalWithGST
                headerNewRow("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotalWithoutGST
                headerNewRow("DocumentLocalItemDiscountTotalWithGST") = paramMyAcSupCreditNoteM.DocumentLocalItemDiscountTotalWithGST
                headerNewRow("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcSupCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST
                ' Account numbers, department and job IDs are the company setting values copied in
                ' DoCalculate.
                headerNewRow("AccountNoTrade") = paramMyAcSupCreditNoteM.AccountNoTrade
                headerNewRow("AcAccountDepartmentID") = paramMyAcSupCreditNoteM.AcAccountDepartmentID
                headerNewRow("AcAccountJobID") = paramMyAcSupCreditNoteM.AcAccountJobID
                headerNewRow("AccountNoDiscount") = paramMyAcSupCreditNoteM.AccountNoDiscount
                headerNewRow("AccountNoTax") = paramMyAcSupCreditNoteM.AccountNoTax
                headerNewRow("DocumentItemGSTAdjustmentAmount") = paramMyAcSupCreditNoteM.DocumentItemGSTAdjustmentAmount
                headerNewRow("DocumentItemLocalGSTAdjustmentAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalGSTAdjustmentAmount
                headerNewRow("DocumentItemGSTSystemAmount") = paramMyAcSupCreditNoteM.DocumentItemGSTSystemAmount
                headerNewRow("DocumentItemLocalGSTSystemAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalGSTSystemAmount
                headerNewRow("AcTaxIDDocumentDiscount") = paramMyAcSupCreditNoteM.AcTaxIDDocumentDiscount
                headerNewRow("DocumentDiscountIsGSTInclusive") = paramMyAcSupCreditNoteM.DocumentDiscountIsGSTInclusive
                headerNewRow("DocumentDiscountGSTPercent") = paramMyAcSupCreditNoteM.DocumentDiscountGSTPercent
                headerNewRow("DocumentDiscountGSTAmount") = paramMyAcSupCreditNoteM.DocumentDiscountGSTAmount
                headerNewRow("DocumentLocalDiscountGSTAmount") = paramMyAcSupCreditNoteM.DocumentLocalDiscountGSTAmount
                headerNewRow("DocumentDiscountAmountWithGST") = paramMyAcSupCreditNoteM.DocumentDiscountAmountWithGST
                headerNewRow("DocumentDiscountAmountWithoutGST") = paramMyAcSupCreditNoteM.DocumentDiscountAmountWithoutGST
                headerNewRow("DocumentLocalDiscountAmountWithGST") = paramMyAcSupCreditNoteM.DocumentLocalDiscountAmountWithGST
                headerNewRow("DocumentLocalDiscountAmountWithoutGST") = paramMyAcSupCreditNoteM.DocumentLocalDiscountAmountWithoutGST
                headerNewRow("DocumentTotalGSTAmount") = paramMyAcSupCreditNoteM.DocumentTotalGSTAmount
                headerNewRow("DocumentTotalLocalGSTAmount") = paramMyAcSupCreditNoteM.DocumentTotalLocalGSTAmount
                headerNewRow("AccountNoGSTForDiscount") = paramMyAcSupCreditNoteM.AccountNoGSTForDiscount
                headerNewRow("IsDeferredGST") = paramMyAcSupCreditNoteM.IsDeferredGST
                headerNewRow("GSTDocumentDate") = paramMyAcSupCreditNoteM.GSTDocumentDate
                headerNewRow("DocumentItemCurrencyAppliedAmount") = paramMyAcSupCreditNoteM.DocumentItemCurrencyAppliedAmount
                headerNewRow("DocumentUnappliedCurrencyAmount") = paramMyAcSupCreditNoteM.DocumentUnappliedCurrencyAmount
                headerNewRow("DocumentItemExchangeGainAmount") = paramMyAcSupCreditNoteM.DocumentItemExchangeGainAmount
                headerNewRow("DocumentItemExchangeLossAmount") = paramMyAcSupCreditNoteM.DocumentItemExchangeLossAmount
                headerNewRow("DocumentItemExchangeGainLossAmount") = paramMyAcSupCreditNoteM.DocumentItemExchangeGainLossAmount
                headerNewRow("AcPurchaseGroupMID") = paramMyAcSupCreditNoteM.AcPurchaseGroupMID
                headerNewRow("AccountNoTradeBadDebt") = paramMyAcSupCreditNoteM.AccountNoTradeBadDebt
                headerNewRow("SSTExemptionCertNumber") = paramMyAcSupCreditNoteM.SSTExemptionCertNumber
                headerNewRow("IsEnableSVT") = paramMyAcSupCreditNoteM.IsEnableSVT
                headerNewRow("IsEnableSLT") = paramMyAcSupCreditNoteM.IsEnableSLT
                headerNewRow("IsEnableEInvoiceMYS") = paramMyAcSupCreditNoteM.IsEnableEInvoiceMYS
                headerNewRow("AcEInvoiceDocumentFlowID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentFlowID
                headerNewRow("AcEInvoiceDocumentStatusID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentStatusID
                headerNewRow("AcEInvoiceDocumentOverallStatusID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentOverallStatusID
                ' Optional dates left as Nothing are written as DBNull.Value, so they reach the
                ' database as NULL. The same test is repeated for every nullable date below.
                If paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    headerNewRow("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    headerNewRow("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    headerNewRow("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    headerNewRow("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcSupCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    headerNewRow("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    headerNewRow("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcSupCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    headerNewRow("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    headerNewRow("EInvoiceEligibleSubmitDateFrom") = paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    headerNewRow("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    headerNewRow("EInvoiceEligibleSubmitDateTo") = paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    headerNewRow("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    headerNewRow("EInvoiceEligibleScheduledSubmitDate") = paramMyAcSupCreditNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    headerNewRow("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    headerNewRow("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    headerNewRow("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    headerNewRow("EInvoiceEligibleRequestRejectDateTo") = paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    headerNewRow("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    headerNewRow("EInvoiceEligibleCancelDateFrom") = paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    headerNewRow("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    headerNewRow("EInvoiceEligibleCancelDateTo") = paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateTo
                End If
                headerNewRow("IsConsolidatedEInvoice") = paramMyAcSupCreditNoteM.IsConsolidatedEInvoice
                headerNewRow("EInvoiceDocumentNumber_Consolidated") = paramMyAcSupCreditNoteM.EInvoiceDocumentNumber_Consolidated
                ' Supplier and buyer registration fields are copied in whatever mix of company
                ' setting and supplier record DoCalculate chose.
                headerNewRow("EInvoiceRegName_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegName_Supplier
                headerNewRow("EInvoiceRegName_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegName_Buyer
                headerNewRow("EInvoiceRegTIN_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegTIN_Supplier
                headerNewRow("EInvoiceRegNumber_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegNumber_Supplier
                headerNewRow("EInvoiceSupplierIsMalaysian") = paramMyAcSupCreditNoteM.EInvoiceSupplierIsMalaysian
                headerNewRow("EInvoiceSupplierRegType") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegType
                headerNewRow("EInvoiceSupplierRegNumber_NRIC") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_NRIC
                headerNewRow("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT
                headerNewRow("EInvoiceSupplierRegNumber_BRN") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_BRN
                headerNewRow("EInvoiceSupplierRegNumber_ARMY") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_ARMY
                headerNewRow("EInvoiceRegSSTNumber_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegSSTNumber_Supplier
                headerNewRow("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                headerNewRow("EInvoiceRegEmail_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegEmail_Supplier
                headerNewRow("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcSupCreditNoteM.AcEInvoiceSupplierMSICID_Supplier
                headerNewRow("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                headerNewRow("EInvoiceRegTIN_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegTIN_Buyer
                headerNewRow("EInvoiceRegNumber_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegNumber_Buyer
                headerNewRow("EInvoiceBuyerIsMalaysian") = paramMyAcSupCreditNoteM.EInvoiceBuyerIsMalaysian
                headerNewRow("EInvoiceBuyerRegType") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegType
                headerNewRow("EInvoiceBuyerRegNumber_NRIC") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_NRIC
                headerNewRow("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT
                headerNewRow("EInvoiceBuyerRegNumber_BRN") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_BRN
                headerNewRow("EInvoiceBuyerRegNumber_ARMY") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_ARMY
                headerNewRow("EInvoiceRegSSTNumber_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegSSTNumber_Buyer
                headerNewRow("EInvoiceRegEmail_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegEmail_Buyer
                headerNewRow("EInvoiceAddressLine0_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressLine0_Supplier
                headerNewRow("EInvoiceAddressLine1_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressLine1_Supplier
                headerNewRow("EInvoiceAddressLine2_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressLine2_Supplier
                headerNewRow("EInvoiceAddressPostalZone_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressPostalZone_Supplier
                headerNewRow("EInvoiceAddressCityName_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressCityName_Supplier
                headerNewRow("AcEInvoiceAddressStateID_Supplier") = paramMyAcSupCreditNoteM.AcEInvoiceAddressStateID_Supplier
                headerNewRow("AcEInvoiceAddressCountryID_Supplier") = paramMyAcSupCreditNoteM.AcEInvoiceAddressCountryID_Supplier
                headerNewRow("EInvoiceAddressLine0_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressLine0_Buyer
                headerNewRow("EInvoiceAddressLine1_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressLine1_Buyer
                headerNewRow("EInvoiceAddressLine2_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressLine2_Buyer
                headerNewRow("EInvoiceAddressPostalZone_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressPostalZone_Buyer
                headerNewRow("EInvoiceAddressCityName_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressCityName_Buyer
                headerNewRow("AcEInvoiceAddressStateID_Buyer") = paramMyAcSupCreditNoteM.AcEInvoiceAddressStateID_Buyer
                headerNewRow("AcEInvoiceAddressCountryID_Buyer") = paramMyAcSupCreditNoteM.AcEInvoiceAddressCountryID_Buyer
                headerNewRow("EInvoiceRegContactNumber_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegContactNumber_Supplier
                headerNewRow("EInvoiceRegContactNumber_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegContactNumber_Buyer
                headerNewRow("EInvoiceVersion") = paramMyAcSupCreditNoteM.EInvoiceVersion
                headerNewRow("AcEInvoiceDocumentTypeID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentTypeID
                headerNewRow("EInvoiceDocumentNumber") = paramMyAcSupCreditNoteM.EInvoiceDocumentNumber
                headerNewRow("EInvoiceValidationUUID_Original") = paramMyAcSupCreditNoteM.EInvoiceValidationUUID_Original
                headerNewRow("EInvoiceCancelReason") = paramMyAcSupCreditNoteM.EInvoiceCancelReason
                ' EInvoiceDate and EInvoiceDateTime hold the import day and time, not the document
                ' date.
                headerNewRow("EInvoiceDate") = paramMyAcSupCreditNoteM.EInvoiceDate
                headerNewRow("EInvoiceDateTime") = paramMyAcSupCreditNoteM.EInvoiceDateTime
                headerNewRow("EInvoiceIssuerDigitalSignature") = paramMyAcSupCreditNoteM.EInvoiceIssuerDigitalSignature
                headerNewRow("AcEInvoiceCurrencyID") = paramMyAcSupCreditNoteM.AcEInvoiceCurrencyID
                headerNewRow("EInvoiceCurrencyRate") = paramMyAcSupCreditNoteM.EInvoiceCurrencyRate
                headerNewRow("AcEInvoiceBillingFrequencyID") = paramMyAcSupCreditNoteM.AcEInvoiceBillingFrequencyID
                If paramMyAcSupCreditNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    headerNewRow("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    headerNewRow("EInvoiceBillingPeriodStartDate") = paramMyAcSupCreditNoteM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcSupCreditNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    headerNewRow("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    headerNewRow("EInvoiceBillingPeriodEndDate") = paramMyAcSupCreditNoteM.EInvoiceBillingPeriodEndDate
                End If
                ' Per-tax-type amounts and exemption fields are copied as the zero or empty values
                ' DoCalculate set.
                headerNewRow("AcEInvoiceItemTaxTypeID_Document") = paramMyAcSupCreditNoteM.AcEInvoiceItemTaxTypeID_Document
                headerNewRow("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcSupCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType
                headerNewRow("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcSupCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                headerNewRow("EInvoiceDocumentTaxExemptionDetails") = paramMyAcSupCreditNoteM.EInvoiceDocumentTaxExemptionDetails
                headerNewRow("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcSupCreditNoteM.EInvoiceDocumentAmountExemptedFromTax
                ' These e-invoice totals are the ones derived from the line sums at the end of
                ' DoCalculate.
                headerNewRow("EInvoiceTotalExcludingTax") = paramMyAcSupCreditNoteM.EInvoiceTotalExcludingTax
                headerNewRow("EInvoiceTotalIncludingTax") = paramMyAcSupCreditNoteM.EInvoiceTotalIncludingTax
                headerNewRow("EInvoiceTotalNetAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalNetAmount
                headerNewRow("EInvoiceTotalDiscountValue") = paramMyAcSupCreditNoteM.EInvoiceTotalDiscountValue
                headerNewRow("EInvoiceTotalFeeChargeAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalFeeChargeAmount
                headerNewRow("EInvoiceTotalTaxAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalTaxAmount
                headerNewRow("EInvoiceTotalPayableAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalPayableAmount
                headerNewRow("EInvoiceRoundingAmount") = paramMyAcSupCreditNoteM.EInvoiceRoundingAmount
                headerNewRow("AcEInvoicePaymentModeID") = paramMyAcSupCreditNoteM.AcEInvoicePaymentModeID
                headerNewRow("EInvoiceSupplierBankAccountNumber") = paramMyAcSupCreditNoteM.EInvoiceSupplierBankAccountNumber
                headerNewRow("EInvoicePaymentTerms") = paramMyAcSupCreditNoteM.EInvoicePaymentTerms
                headerNewRow("EInvoicePrePaymentAmount") = paramMyAcSupCreditNoteM.EInvoicePrePaymentAmount
                If paramMyAcSupCreditNoteM.EInvoicePrePaymentDate Is Nothing Then
                    headerNewRow("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    headerNewRow("EInvoicePrePaymentDate") = paramMyAcSupCreditNoteM.EInvoicePrePaymentDate
                End If
                If paramMyAcSupCreditNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    headerNewRow("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    headerNewRow("EInvoicePrePaymentDateTime") = paramMyAcSupCreditNoteM.EInvoicePrePaymentDateTime
                End If
                headerNewRow("EInvoicePrePaymentReferenceNumber") = paramMyAcSupCreditNoteM.EInvoicePrePaymentReferenceNumber
                headerNewRow("EInvoiceBillReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceBillReferenceNumber
                headerNewRow("EInvoiceIsShippingRecipientApplicable") = paramMyAcSupCreditNoteM.EInvoiceIsShippingRecipientApplicable
                headerNewRow("EInvoiceIsBillingSameAsShipping") = paramMyAcSupCreditNoteM.EInvoiceIsBillingSameAsShipping
                headerNewRow("EInvoiceShippingRecipientName") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientName
                headerNewRow("EInvoiceShippingRecipientAddressLine0") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine0
                headerNewRow("EInvoiceShippingRecipientAddressLine1") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine1
                headerNewRow("EInvoiceShippingRecipientAddressLine2") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine2
                headerNewRow("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressPostalZone
                headerNewRow("EInvoiceShippingRecipientAddressCityName") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressCityName
                headerNewRow("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcSupCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                headerNewRow("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcSupCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                headerNewRow("EInvoiceShippingRecipientTIN") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientTIN
                headerNewRow("EInvoiceShippingRecipientRegNumber") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber
                headerNewRow("EInvoiceShippingRecipientIsMalaysian") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientIsMalaysian
                headerNewRow("EInvoiceShippingRecipientRegType") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegType
                headerNewRow("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                headerNewRow("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                headerNewRow("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN
                headerNewRow("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                ' The customs reference is the sheet's EInvoiceRefNumberCustom; the other trade
                ' fields are empty.
                headerNewRow("EInvoiceCustomsFormReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceCustomsFormReferenceNumber
                headerNewRow("EInvoiceIncoterms") = paramMyAcSupCreditNoteM.EInvoiceIncoterms
                headerNewRow("EInvoiceFreeTradeAgreement") = paramMyAcSupCreditNoteM.EInvoiceFreeTradeAgreement
                headerNewRow("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcSupCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                headerNewRow("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                headerNewRow("EInvoiceAdditionalDiscountAmount") = paramMyAcSupCreditNoteM.EInvoiceAdditionalDiscountAmount
                headerNewRow("EInvoiceAdditionalFeeAmount") = paramMyAcSupCreditNoteM.EInvoiceAdditionalFeeAmount
                headerNewRow("EInvoiceOtherChargesIsEnabled") = paramMyAcSupCreditNoteM.EInvoiceOtherChargesIsEnabled
                headerNewRow("EInvoiceOtherChargesAmount") = paramMyAcSupCreditNoteM.EInvoiceOtherChargesAmount
                headerNewRow("EInvoiceOtherChargesReason") = paramMyAcSupCreditNoteM.EInvoiceOtherChargesReason
                ' Submission, status and cancel fields carry only the empty starting values set in
                ' DoCalculate.
                headerNewRow("EInvoiceSubmissionUUID") = paramMyAcSupCreditNoteM.EInvoiceSubmissionUUID
                headerNewRow("EInvoiceValidationUUID") = paramMyAcSupCreditNoteM.EInvoiceValidationUUID
                If paramMyAcSupCreditNoteM.EInvoiceValidationDateTime Is Nothing Then
                    headerNewRow("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    headerNewRow("EInvoiceValidationDateTime") = paramMyAcSupCreditNoteM.EInvoiceValidationDateTime
                End If
                If paramMyAcSupCreditNoteM.EInvoiceValidationDate Is Nothing Then
                    headerNewRow("EInvoiceValidationDate") = DBNull.Value
                Else
                    headerNewRow("EInvoiceValidationDate") = paramMyAcSupCreditNoteM.EInvoiceValidationDate
                End If
                headerNewRow("EInvoiceValidationLink") = paramMyAcSupCreditNoteM.EInvoiceValidationLink
                headerNewRow("EInvoiceSubmissionDocumentUUID") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentUUID
                headerNewRow("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                headerNewRow("EInvoiceSubmissionDocumentIsRejected") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentIsRejected
                headerNewRow("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                headerNewRow("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                headerNewRow("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                headerNewRow("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    headerNewRow("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    headerNewRow("EInvoiceSubmissionRequestDate") = paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestDate
                End If
                headerNewRow("EInvoiceSubmissionRequestBy") = paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestBy
                headerNewRow("EInvoiceSubmissionRequestBody") = paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestBody
                If paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    headerNewRow("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    headerNewRow("EInvoiceSubmissionResponseDate") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseDate
                End If
                headerNewRow("EInvoiceSubmissionResponseBy") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseBy
                headerNewRow("EInvoiceSubmissionResponseBody") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseBody
                headerNewRow("EInvoiceSubmissionResponseIsError") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseIsError
                headerNewRow("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                headerNewRow("EInvoiceSubmissionResponseErrorCode") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorCode
                headerNewRow("EInvoiceSubmissionResponseErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorMessage
                headerNewRow("EInvoiceSubmissionResponseErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorTarget
                headerNewRow("EInvoiceSubmissionResponseErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    headerNewRow("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    headerNewRow("EInvoiceGetSubmissionRequestDate") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestDate
                End If
                headerNewRow("EInvoiceGetSubmissionRequestBy") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestBy
                headerNewRow("EInvoiceGetSubmissionRequestBody") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestBody
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    headerNewRow("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    headerNewRow("EInvoiceGetSubmissionResponseDate") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseDate
                End If
                headerNewRow("EInvoiceGetSubmissionResponseBy") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseBy
                headerNewRow("EInvoiceGetSubmissionResponseBody") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseBody
                headerNewRow("EInvoiceGetSubmissionResponseIsError") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseIsError
                headerNewRow("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                headerNewRow("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorCode
                headerNewRow("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage
                headerNewRow("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget
                headerNewRow("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails
                headerNewRow("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                headerNewRow("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    headerNewRow("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    headerNewRow("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                headerNewRow("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus
                headerNewRow("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                headerNewRow("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                headerNewRow("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                headerNewRow("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                headerNewRow("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                headerNewRow("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                headerNewRow("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                headerNewRow("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                headerNewRow("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                headerNewRow("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    headerNewRow("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    headerNewRow("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    headerNewRow("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    headerNewRow("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    headerNewRow("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    headerNewRow("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                headerNewRow("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                headerNewRow("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                headerNewRow("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                headerNewRow("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                headerNewRow("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    headerNewRow("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    headerNewRow("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    headerNewRow("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    headerNewRow("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                headerNewRow("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                headerNewRow("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcSupCreditNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    headerNewRow("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    headerNewRow("EInvoiceCancelRequestDate") = paramMyAcSupCreditNoteM.EInvoiceCancelRequestDate
                End If
                headerNewRow("EInvoiceCancelRequestBy") = paramMyAcSupCreditNoteM.EInvoiceCancelRequestBy
                headerNewRow("EInvoiceCancelRequestBody") = paramMyAcSupCreditNoteM.EInvoiceCancelRequestBody
                If paramMyAcSupCreditNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    headerNewRow("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    headerNewRow("EInvoiceCancelResponseDate") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseDate
                End If
                headerNewRow("EInvoiceCancelResponseBy") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseBy
                headerNewRow("EInvoiceCancelResponseBody") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseBody
                headerNewRow("EInvoiceCancelResponseIsError") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseIsError
                headerNewRow("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                headerNewRow("EInvoiceCancelResponseErrorCode") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorCode
                headerNewRow("EInvoiceCancelResponseErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorMessage
                headerNewRow("EInvoiceCancelResponseErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorTarget
                headerNewRow("EInvoiceCancelResponseErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorDetails
                headerNewRow("EInvoiceProcessStamp") = paramMyAcSupCreditNoteM.EInvoiceProcessStamp
                headerNewRow("EInvoiceProcessName") = paramMyAcSupCreditNoteM.EInvoiceProcessName
                headerNewRow("EInvoiceProcessBy") = paramMyAcSupCreditNoteM.EInvoiceProcessBy
                If paramMyAcSupCreditNoteM.EInvoiceProcessStartDate Is Nothing Then
                    headerNewRow("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    headerNewRow("EInvoiceProcessStartDate") = paramMyAcSupCreditNoteM.EInvoiceProcessStartDate
                End If
                If paramMyAcSupCreditNoteM.EInvoiceProcessEndDate Is Nothing Then
                    headerNewRow("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    headerNewRow("EInvoiceProcessEndDate") = paramMyAcSupCreditNoteM.EInvoiceProcessEndDate
                End If
                headerNewRow("EInvoiceProcessLog") = paramMyAcSupCreditNoteM.EInvoiceProcessLog
                headerNewRow("EInvoiceSEPSelfServiceUrl") = paramMyAcSupCreditNoteM.EInvoiceSEPSelfServiceUrl
                headerNewRow("EInvoiceMatchType") = paramMyAcSupCreditNoteM.EInvoiceMatchType
                headerNewRow("EInvoiceMatchDocumentNo") = paramMyAcSupCreditNoteM.EInvoiceMatchDocumentNo
                headerNewRow("EInvoiceMatchReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceMatchReferenceNumber
                ' Advance cost totals are the zero sums of the lines.
                headerNewRow("DocumentItemAdvanceCostAmount") = paramMyAcSupCreditNoteM.DocumentItemAdvanceCostAmount
                headerNewRow("DocumentItemLocalAdvanceCostAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalAdvanceCostAmount
                headerNewRow("AdvanceCostCalculationMethod") = paramMyAcSupCreditNoteM.AdvanceCostCalculationMethod

                ' Rows.Add marks the row as Added, which is what makes Update issue an INSERT for
                ' it.
                headerTable.Rows.Add(headerNewRow)

                ' Add all details
                For Each dtl As AcSupCreditNoteD In paramMyAcSupCreditNoteD

                    '' ---------------------------------------------------------------------------------
                    '' Item Level 
                    '' ---------------------------------------------------------------------------------

                    Dim detailsNewRow As DataRow = detailsTable.NewRow()

                    ' Detail rows get the GUID key and header number set in DoCalculate, so each
                    ' line links to the header inserted in the same transaction.
                    detailsNewRow("AcSupCreditNoteDID") = dtl.AcSupCreditNoteDID
                    detailsNewRow("AcSupCreditNoteMID") = dtl.AcSupCreditNoteMID
                    detailsNewRow("ItemNo") = dtl.ItemNo
                    detailsNewRow("ItemDisplaySeq") = dtl.ItemDisplaySeq
                    detailsNewRow("AcCompanyID") = dtl.AcCompanyID
                    detailsNewRow("AcStockID") = dtl.AcStockID
                    detailsNewRow("AcStockUOMID") = dtl.AcStockUOMID
                    detailsNewRow("ItemUnitPrice") = dtl.ItemUnitPrice
                    detailsNewRow("ItemQuantity") = dtl.ItemQuantity
                    detailsNewRow("ItemGrossTotal") = dtl.ItemGrossTotal
                    ' Reference values that may be Nothing are written as DBNull.Value; amounts
                    ' and other value types are copied directly.
                    detailsNewRow("ItemDiscountType") = If(dtl.ItemDiscountType Is Nothing, DBNull.Value, dtl.ItemDiscountType)
                    detailsNewRow("ItemDiscountAmount") = dtl.ItemDiscountAmount
                    detailsNewRow("ItemTaxInput") = dtl.ItemTaxInput
                    detailsNewRow("ItemTaxAmount") = dtl.ItemTaxAmount
                    detailsNewRow("ItemTotalPrice") = dtl.ItemTotalPrice
                    detailsNewRow("ItemCurrencyRate") = dtl.ItemCurrencyRate
                    detailsNewRow("ItemLocalGrossTotal") = dtl.ItemLocalGrossTotal
                    detailsNewRow("ItemLocalDiscountAmount") = dtl.ItemLocalDiscountAmount
                    detailsNewRow("ItemLocalTaxAmount") = dtl.ItemLocalTaxAmount
                    detailsNewRow("ItemLocalTotalPrice") = dtl.ItemLocalTotalPrice
                    detailsNewRow("ItemRemark1") = If(dtl.ItemRemark1 Is Nothing, DBNull.Value, dtl.ItemRemark1)
                    detailsNewRow("ItemRemark2") = If(dtl.ItemRemark2 Is Nothing, DBNull.Value, dtl.ItemRemark2)
                    detailsNewRow("MatchIsActive") = dtl.MatchIsActive
                    detailsNewRow("MatchType") = If(dtl.MatchType Is Nothing, DBNull.Value, dtl.MatchType)
                    detailsNewRow("MatchDocumentNo") = If(dtl.MatchDocumentNo Is Nothing, DBNull.Value, dtl.MatchDocumentNo)
                    detailsNewRow("MatchItemNo") = dtl.MatchItemNo
                    detailsNewRow("SupplierSKU") = dtl.SupplierSKU
                    detailsNewRow("CreateBy") = If(dtl.CreateBy Is Nothing, DBNull.Value, dtl.CreateBy)
                    detailsNewRow("CreateDate") = If(dtl.CreateDate Is Nothing, DBNull.Value, dtl.CreateDate)
                    detailsNewRow("EditBy") = If(dtl.EditBy Is Nothing, DBNull.Value, dtl.EditBy)
                    detailsNewRow("EditDate") = If(dtl.EditDate Is Nothing, DBNull.Value, dtl.EditDate)
                    detailsNewRow("Stamp") = dtl.Stamp
                    ' AcLocationID on the line is the company setting's location, not the sheet
                    ' value stored on the header.
                    detailsNewRow("AcLocationID") = dtl.AcLocationID
                    detailsNewRow("AcTaxID") = If(dtl.AcTaxID Is Nothing, DBNull.Value, dtl.AcTaxID)
                    detailsNewRow("ItemIsGSTInclusive") = dtl.ItemIsGSTInclusive '~This is based on the document (not the stock)
                    detailsNewRow("ItemIsCapitalGoods") = dtl.ItemIsCapitalGoods
                    detailsNewRow("ItemGSTPercent") = dtl.ItemGSTPercent
                    detailsNewRow("ItemUnitPriceInput") = dtl.ItemUnitPriceInput
                    detailsNewRow("ItemUnitPriceWithGST") = dtl.ItemUnitPriceWithGST
                    detailsNewRow("ItemUnitPriceWithoutGST") = dtl.ItemUnitPriceWithoutGST
                    detailsNewRow("ItemGrossTotalWithGST") = dtl.ItemGrossTotalWithGST
                    detailsNewRow("ItemGrossTotalWithoutGST") = dtl.ItemGrossTotalWithoutGST
                    detailsNewRow("ItemDiscountAmountWithGST") = dtl.ItemDiscountAmountWithGST
                    detailsNewRow("ItemDiscountAmountWithoutGST") = dtl.ItemDiscountAmountWithoutGST
                    detailsNewRow("ItemTotalPriceWithGST") = dtl.ItemTotalPriceWithGST
                    detailsNewRow("ItemTotalPriceWithoutGST") = dtl.ItemTotalPriceWithoutGST
                    detailsNewRow("ItemGSTAmount") = dtl.ItemGSTAmount
                    detailsNewRow("ItemLocalGSTAmount") = dtl.ItemLocalGSTAmount
                    detailsNewRow("ItemLocalGrossTotalWithGST") = dtl.ItemLocalGrossTotalWithGST
                    detailsNewRow("ItemLocalGrossTotalWithoutGST") = dtl.ItemLocalGrossTotalWithoutGST
                    detailsNewRow("ItemLocalDiscountAmountWithGST") = dtl.ItemLocalDiscountAmountWithGST
                    detailsNewRow("ItemLocalDiscountAmountWithoutGST") = dtl.ItemLocalDiscountAmountWithoutGST
                    detailsNewRow("ItemLocalTotalPriceWithGST") = dtl.ItemLocalTotalPriceWithGST
                    detailsNewRow("ItemLocalTotalPriceWithoutGST") = dtl.ItemLocalTotalPriceWithoutGST
                    detailsNewRow("AccountNoItem") = dtl.AccountNoItem
                    detailsNewRow("AccountNoGST") = dtl.AccountNoGST
                    detailsNewRow("AcAccountDepartmentID") = dtl.AcAccountDepartmentID
                    detailsNewRow("AcAccountJobID") = dtl.AcAccountJobID
                    detailsNewRow("ItemGSTAdjustmentAmount") = dtl.ItemGSTAdjustmentAmount
                    detailsNewRow("ItemGSTSystemAmount") = dtl.ItemGSTSystemAmount
                    detailsNewRow("ItemLocalGSTAdjustmentAmount") = dtl.ItemLocalGSTAdjustmentAmount
                    detailsNewRow("ItemLocalGSTSystemAmount") = dtl.ItemLocalGSTSystemAmount
                    detailsNewRow("AccountNoDeferredGST") = dtl.AccountNoDeferredGST
                    detailsNewRow("AcTariffID") = If(dtl.AcTariffID Is Nothing, DBNull.Value, dtl.AcTariffID)
                    detailsNewRow("StockBarcode") = If(dtl.StockBarcode Is Nothing, DBNull.Value, dtl.StockBarcode)
                    detailsNewRow("ItemRemark3") = If(dtl.ItemRemark3 Is Nothing, DBNull.Value, dtl.ItemRemark3)
                    detailsNewRow("AcEInvoiceItemClassificationID") = If(dtl.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, dtl.AcEInvoiceItemClassificationID)
                    detailsNewRow("EInvoiceItemDescription") = dtl.EInvoiceItemDescription
                    detailsNewRow("EInvoiceItemUnitPrice") = dtl.EInvoiceItemUnitPrice
                    ' The line tax type is the value read by GetEInvoiceItemTaxTypeIDFromRow in
                    ' DoCalculate.
                    detailsNewRow("AcEInvoiceItemTaxTypeID") = dtl.AcEInvoiceItemTaxTypeID
                    detailsNewRow("EInvoiceItemTaxRate") = dtl.EInvoiceItemTaxRate
                    detailsNewRow("EInvoiceItemTaxAmount") = dtl.EInvoiceItemTaxAmount
                    detailsNewRow("EInvoiceItemTaxExemptionDetails") = If(dtl.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, dtl.EInvoiceItemTaxExemptionDetails)
                    detailsNewRow("EInvoiceItemAmountExemptedFromTax") = dtl.EInvoiceItemAmountExemptedFromTax
                    detailsNewRow("EInvoiceItemSubTotal") = dtl.EInvoiceItemSubTotal
                    detailsNewRow("EInvoiceItemTotalExcludingTax") = dtl.EInvoiceItemTotalExcludingTax
                    detailsNewRow("EInvoiceItemQuantity") = dtl.EInvoiceItemQuantity
                    detailsNewRow("EInvoiceItemMeasurement") = If(dtl.EInvoiceItemMeasurement Is Nothing, DBNull.Value, dtl.EInvoiceItemMeasurement)
                    detailsNewRow("EInvoiceItemDiscountRate") = dtl.EInvoiceItemDiscountRate
                    detailsNewRow("EInvoiceItemDiscountAmount") = dtl.EInvoiceItemDiscountAmount
                    detailsNewRow("EInvoiceItemFeeChargeRate") = dtl.EInvoiceItemFeeChargeRate
                    detailsNewRow("EInvoiceItemFeeChargeAmount") = dtl.EInvoiceItemFeeChargeAmount
                    detailsNewRow("EInvoiceItemProductTariffCode") = If(dtl.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, dtl.EInvoiceItemProductTariffCode)
                    detailsNewRow("AcEInvoiceItemOriginCountryID") = If(dtl.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, dtl.AcEInvoiceItemOriginCountryID)

                    detailsNewRow("ItemAdvanceCostAmount") = dtl.ItemAdvanceCostAmount
                    detailsNewRow("ItemLocalAdvanceCostAmount") = dtl.ItemLocalAdvanceCostAmount

                    ' One detail row is added per AcSupCreditNoteD, in list order. An empty list
                    ' inserts a header with no lines.
                    detailsTable.Rows.Add(detailsNewRow)

                Next

                ' Header and detail inserts run in one transaction, so a failed line insert
                ' leaves no header behind.
                dbConnection.Open()
                ' The connection is opened just before this because a transaction needs an open
                ' connection and Fill left it closed. Both adapters' select commands are enlisted
                ' in the transaction before either Update runs.
                Using dbTransaction As SqlTransaction = dbConnection.BeginTransaction()
                    headerAdapter.SelectCommand.Transaction = dbTransaction
                    detailsAdapter.SelectCommand.Transaction = dbTransaction

                    ' Insert the header row into the database
                    headerAdapter.Update(headerTable)

                    ' Insert the detail rows into the database
                    detailsAdapter.Update(detailsTable)
                    ' Commit runs only after both Update calls succeed. If either throws, leaving
                    ' the Using block disposes the uncommitted transaction, which rolls back the
                    ' header insert too.
                    dbTransaction.Commit()
                End Using

            End Using

            result = True

        Catch ex As Exception
            ' Any exception, whether from Fill, a bad column name or either insert, returns False
            ' with the message. DoSyncData then throws it and ends the pass.
            paramError = ex.Message
            result = False
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Runs the posting stored procedure pfPostSupCreditNoteEInvoice for one saved note on its own
    ''' connection. It returns True when the procedure finishes without an exception. An error the
    ''' procedure raises surfaces as a SqlException and becomes False, with the message in
    ''' paramError.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcSupCreditNoteM As AcSupCreditNoteM, ByRef paramError As String) As Boolean

        Dim result As Boolean = False

        Try

            Using mainConnection As New SqlConnection(myDBConnection.DBConnectionString)
                mainConnection.Open()

                ' The note number is passed as a parameter rather than pasted into the EXEC text.
                Dim sqlCmd As New SqlCommand("EXEC pfPostSupCreditNoteEInvoice @AcSupCreditNoteMID", mainConnection)
                With sqlCmd
                    .CommandType = CommandType.Text
                    ' 600 seconds gives the procedure ten minutes instead of the 30-second
                    ' SqlCommand default.
                    .CommandTimeout = 600
                    .Parameters.AddWithValue("AcSupCreditNoteMID", paramMyAcSupCreditNoteM.AcSupCreditNoteMID)
                    .ExecuteNonQuery()
                End With

                mainConnection.Close()

            End Using

            ' True means only that the procedure returned without raising an error; no result set
            ' or return value is read.
            result = True

        Catch ex As Exception
            paramError = ex.Message
            result = False
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Lists the names every file must contain, compared after headers are cleaned and trimmed,
    ''' including every column the run reads later, so a file lacking one goes to Error instead of
    ''' ending the run.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            ' Cleared first because the list is a field filled again on every pass. Without the
            ' Clear, a second pass would hold each name twice and report a missing column twice.
            .Clear()

            .Add("Document Date") 'Column1  
            .Add("Document Number")  'Column2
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
            .Add("Document Remark")
            .Add("Document Number Original")
            .Add("EInvoiceRefNumberCustom")
            .Add("TaxAmt")
        End With
    End Sub

    ''' <summary>
    ''' Returns True only when every expected name exists in the first table. A sheet lacking SEQ
    ''' and TaxAmt returns False with the list SEQ, TaxAmt, in expected-list order. A null dataset
    ''' or a missing table throws inside the Try and returns False with an empty list.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean

        Dim result As Boolean = False

        Try

            Dim tempCounter As Integer = 0

            For Each colName As String In FExpectedColumnList
                If dsExcelImported.Tables(0).Columns.IndexOf(colName) < 0 Then
                    tempCounter = tempCounter + 1
                    paramColumnsNotFound.Add(colName)
                End If
            Next

            If tempCounter = 0 Then
                result = True
            Else
                result = False
            End If

        Catch ex As Exception
            result = False
        End Try

        Return result

    End Function

End Class
