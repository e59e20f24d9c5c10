' Imports spreadsheet files of customer invoices from a folder and turns each document in them
' into a saved and posted invoice, one file at a time. Each file passes through a chain of gates:
' column format, then Location IDs, then Customer IDs, then per-row tax checks. Only after all of
' these do its documents get built by DoCalculate, written by DoSaveToDatabase and posted by
' DoPostingTransaction, in that order. The flags isHasError, ErrorMsg, isMoveToError,
' isHasTaxError and SyncStatus are shared across these steps and decide whether a file goes to the
' Processed or Error subfolder. SyncStatus also sets the status reported for the whole run.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports DevExpress.Utils.About
Imports DevExpress.Utils.DPI
Imports DevExpress.XtraEditors
Imports ValbeRo.EldeNix.DynaMod.Models
Imports Newtonsoft.Json

Partial Public Class SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase

    Protected Overrides Sub DoSyncData()
        ' The base class runs first. The flags reset below are then cleared before any file is
        ' read, so nothing from a previous run decides where a file is moved.
        MyBase.DoSyncData()

        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        Dim syncStartDateTime = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim currentRowIndex As Integer = 0
        Dim msg = String.Empty

        ' Runs once, before the file loop, so the column list is in place before any file reaches
        ' the IsValidExcelColumns check.
        DoInit_ExpectedColumnList()

        ' The company setting and e-invoice client are built once here and passed into every
        ' DoCalculate call, so all files and documents in the run share them.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        Dim companySetting = New SmartCompanySystemSetting(AcCompanyID, myConnection)
        Dim eInvoiceClient = New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' isHasTaxError is reset for each file, while isRunHasError only ever turns True during
        ' the run and decides the final status.
        Dim isHasTaxError As Boolean = False
        Dim isRunHasError As Boolean = False

        Try
            Dim myIntegrationMgr As New SmartIntegrationManager(myDBConnection.DBConnectionString)
            Dim totalFiles As Integer = 0
            Dim currentFileCount As Integer = 0

            Dim folderPath As String = ImportPath
            Dim fileFormat As String = FileFormatFileName
            Dim errorMovedFolder As String = Path.Combine(folderPath, "Error")
            Dim processedMovedFolder As String = Path.Combine(folderPath, "Processed")

            ' Get XLS files based on file format (wildcard pattern like *.txt)
            Dim allFiles() As String = Directory.GetFiles(folderPath, fileFormat, SearchOption.TopDirectoryOnly)
            ' Files are handled in sorted path order, so the same folder content is processed in
            ' the same order on every run.
            Array.Sort(allFiles)

            totalFiles = allFiles.Length

            ' The progress bar moves one step per file, not per document, so its maximum is the
            ' file count.
            pbarMaster.Properties.Maximum = totalFiles
            pbarMaster.Position = 0

            ' Process each file
            For Each filePath In allFiles
                ' reset all the global variables that will affct the detailed log.
                SyncStatus = SyncStatusEnum.Success
                isHasTaxError = False

                currentFileCount += 1
                currentRowIndex = currentRowIndex + 1


                lblProgress.Text = $"Processing file: {filePath} [{currentFileCount.ToString("n0")}/{totalFiles.ToString("n0")} files]"
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' DoEvents lets the form repaint the label and log between long steps, because all
                ' of this work runs on the UI thread.
                System.Windows.Forms.Application.DoEvents()

                Dim syncErrorLogText As New StringBuilder

                Dim myxls As New SmartExcelLib
                myxls.DoImportFile(filePath, True)
                Dim ds As DataSet = myxls.DatasetForProcessing

                If (ds IsNot Nothing) AndAlso (ds.Tables.Count > 0) Then

                    With ds.Tables(0)
                        'Trim Column names 
                        For Each col As DataColumn In .Columns
                            ' Non-breaking spaces (character 160) are turned into plain spaces
                            ' before trimming, so a header typed as "Customer ID" followed by one
                            ' matches the expected name exactly.
                            col.ColumnName = col.ColumnName.Replace(ChrW(160), " ").Trim
                        Next

                        Dim fieldList As String() = {"Document Number", "Customer ID", "CompanyName", "Salesman ID", "TERMS", "Document Reference", "Document Remark", _
                                                     "Stock ID", "Item Remark 1", "UOM ID", "Tax", "Location ID", "Classification", "Tax Type ID"}

                        ' Only the listed text columns are trimmed, and DBNull cells are left
                        ' alone. The later lookups and distinct lists then treat " C001" and
                        ' "C001" as the same value.
                        For Each row As DataRow In .Rows
                            For Each searchfield In fieldList
                                If .Columns.Contains(searchfield) _
                                AndAlso (IsDBNull(row(searchfield)) = False) Then
                                    row(searchfield) = row(searchfield).ToString.Trim
                                End If
                            Next
                        Next
                    End With
                End If

                ' Validate expected columns
                Dim missingColumns As New List(Of String)
                ' Both logs get the message: syncErrorLogText is shown once for this file, while
                ' SyncErrorLog builds up across the whole run.
                If Not IsValidExcelColumns(ds, missingColumns) Then
                    syncErrorLogText.AppendLine()
                    syncErrorLogText.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", filePath, vbCrLf))
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", filePath, vbCrLf))
                    For Each columnsValue In missingColumns
                        syncErrorLogText.AppendLine($"{columnsValue}")
                        SyncErrorLog.AppendLine($"{columnsValue}")
                    Next
                    DoAddLog(syncErrorLogText.ToString)

                    ' Move file to Error folder 
                    If Not Directory.Exists(errorMovedFolder) Then
                        Directory.CreateDirectory(errorMovedFolder)
                    End If
                    Try
                        ' The file is copied with overwrite and only then deleted, so a failed
                        ' copy leaves the original in the import folder and the error is only
                        ' logged.
                        File.Copy(filePath, Path.Combine(errorMovedFolder, Path.GetFileName(filePath)), True) ' True = overwrite if exists
                        File.Delete(filePath)

                    Catch ex As Exception
                        SyncErrorLog.AppendLine($"Failed to move file to {errorMovedFolder}. {ex.Message}")
                    End Try

                    ' A Failed status here skips every later step for this file and marks the run
                    ' as having errors once the file is done.
                    SyncStatus = SyncStatusEnum.Failed
                Else
                    'for checking location and Customer
                    ds.Tables(0).Columns.Add("LocationTrim", GetType(String), "TRIM([Location ID])")
                    Dim dv As New DataView(ds.Tables(0))
                    dv.RowFilter = "LocationTrim IS NOT NULL AND LocationTrim <> ''"
                    Dim distinctColumns() As String = {"Location ID"}
                    ' Passing True to ToTable keeps only distinct Location IDs, so each location
                    ' is looked up in the database once, however many rows use it.
                    Dim distinctDT As DataTable = dv.ToTable(True, distinctColumns)
                    Dim missingLocations As New StringBuilder
                    For Each locationRow As DataRow In distinctDT.Rows
                        Dim locationID As String = locationRow("Location ID").ToString()
                        If Not SmartIntegrationLib.IsLocationExists(locationID, myDBConnection) Then
                            DoAddLog($"Location ID: {locationID} not found.")
                            missingLocations.AppendLine($"Location ID: {locationID} not found.")
                            SyncErrorLog.AppendLine($"Location ID: {locationID} not found.")
                            ' All missing locations are reported, not just the first. A file that
                            ' fails here is neither saved nor moved, so it stays in the import
                            ' folder.
                            SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next

                    ' Customers are checked only when every location was found. Like a missing
                    ' location, a missing customer leaves the file unmoved.
                    If SyncStatus <> SyncStatusEnum.Failed Then
                        'for checking Customer
                        ds.Tables(0).Columns.Add("CustomerTrim", GetType(String), "TRIM([Customer ID])")
                        Dim dvCustomer As New DataView(ds.Tables(0))
                        dvCustomer.RowFilter = "CustomerTrim IS NOT NULL AND CustomerTrim <> ''"
                        Dim customerDistinctColumns() As String = {"Customer ID"}
                        Dim customerDistinctDT As DataTable = dvCustomer.ToTable(True, customerDistinctColumns)

                        Dim missingCustomers As New StringBuilder

                        For Each customerRow As DataRow In customerDistinctDT.Rows
                            Dim customerID As String = customerRow("Customer ID").ToString()

                            If Not SmartIntegrationLib.IsExists_AcCustomerID(customerID, myDBConnection) Then
                                DoAddLog($"Customer ID: {customerID} not found.")
                                missingCustomers.AppendLine($"Customer ID: {customerID} not found.")
                                SyncErrorLog.AppendLine($"Customer ID: {customerID} not found.")
                                SyncStatus = SyncStatusEnum.Failed
                            End If
                        Next

                        If SyncStatus <> SyncStatusEnum.Failed Then

                            Dim validTaxTypeIDList As New List(Of String)()
                            Dim invalidTaxTypeIDList As New List(Of String)()

                            If Not ds.Tables(0).Columns.Contains("Tax Type ID") Then
                                ' This only logs. The file is not rejected when the Tax Type ID
                                ' column is absent.
                                DoAddLog($"{"Tax Type ID"} column not found. Defaulting to {"06"}.")
                            Else
                                Dim taxTypeDv = New DataView(ds.Tables(0))
                                Dim taxTypeDistinctColumns() As String = {"Tax Type ID"}
                                Dim taxTypeDistinctDT As DataTable = taxTypeDv.ToTable(True, taxTypeDistinctColumns)

                                For Each taxTypeRow As DataRow In taxTypeDistinctDT.Rows
                                    If SmartIntegrationLib.IsExcelValueKeyedIn(taxTypeRow, "Tax Type ID") Then
                                        Dim taxTypeID As String = SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(taxTypeRow, "Tax Type ID")
                                        ' Distinct works on the raw cell text, and two spellings
                                        ' can map to the same ID after
                                        ' GetEInvoiceItemTaxTypeIDFromRow. The Contains check
                                        ' stops a second database lookup for an ID already known
                                        ' to be invalid.
                                        If Not invalidTaxTypeIDList.Contains(taxTypeID) AndAlso
                                            Not SmartIntegrationLib.IsExists_AcEInvoiceItemTaxTypeID(taxTypeID, myDBConnection) Then
                                            invalidTaxTypeIDList.Add(taxTypeID)
                                        End If
                                    End If
                                Next
                            End If

                            ' i starts at 1 and grows before use, so the first data row is logged
                            ' as Row 2 and the tenth as Row 11.
                            Dim i As Integer = 1
                            For Each row As DataRow In ds.Tables(0).Rows
                                i += 1
                                Dim row_IsTaxKeyedIn As Boolean = SmartIntegrationLib.IsExcelValueKeyedIn(row, "Tax")
                                Dim row_IsTaxTypeIDKeyedIn As Boolean = SmartIntegrationLib.IsExcelValueKeyedIn(row, "Tax Type ID")
                                Dim row_IsTaxAmtKeyedIn As Boolean = SmartIntegrationLib.IsExcelValueKeyedIn(row, "TaxAmt")

                                Dim cusInvoiceNo = row("Document Number").ToString
                                Dim reasonMessage As String = String.Empty
                                ' The checks are tried in order and only the first match is
                                ' reported. A row with Tax, Tax Type ID and TaxAmt all keyed in,
                                ' valid codes, and a known ID passes. A row with TaxAmt set but
                                ' Tax empty fails the fourth check. A row with Tax and Tax Type ID
                                ' set but TaxAmt empty fails the third.
                                If row_IsTaxKeyedIn = True AndAlso SmartIntegrationLib.IsAllowedImportTaxID(row("Tax").ToString) = False Then
                                    reasonMessage = $"Tax ({row("Tax").ToString().Trim}) is not an accepted tax code. Accepted codes are {SmartIntegrationLib.GetAllowedImportTaxIDDisplayList()}."
                                ElseIf row_IsTaxTypeIDKeyedIn = True AndAlso invalidTaxTypeIDList.Contains(SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(row, "Tax Type ID")) Then
                                    reasonMessage = $"Tax Type ID ({SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(row, "Tax Type ID")}) not found."
                                ElseIf row_IsTaxKeyedIn = True AndAlso row_IsTaxTypeIDKeyedIn <> False AndAlso row_IsTaxAmtKeyedIn = False Then
                                    reasonMessage = $"Tax ({row("Tax").ToString()}) and Tax Type ID ({row("Tax Type ID").ToString()}) are keyed in but TaxAmt is empty."
                                ElseIf row_IsTaxAmtKeyedIn = True Then
                                    If row_IsTaxKeyedIn = False OrElse row_IsTaxTypeIDKeyedIn = False Then
                                        reasonMessage = $"TaxAmt ({row("TaxAmt").ToString()}) is keyed in but Tax or Tax Type ID is empty."
                                    End If
                                End If

                                If (reasonMessage.Length > 0) Then
                                    Dim log As String = $"Row {i.ToString}, Document Number {cusInvoiceNo}: {reasonMessage} Document skipped."
                                    DoAddLog(log)
                                    SyncErrorLog.AppendLine(log)

                                    ' validTaxTypeIDList collects Document Numbers, not tax IDs.
                                    ' One bad row therefore skips its whole document: if INV1 has
                                    ' three rows and only the second fails, all three are skipped
                                    ' at the document loop.
                                    If Not validTaxTypeIDList.Contains(cusInvoiceNo) Then validTaxTypeIDList.Add(cusInvoiceNo)
                                    ' The file will go to the Error folder even if its other
                                    ' documents are saved and posted successfully.
                                    isMoveToError = True
                                End If
                            Next

                            ' Salesmen and terms are passed every distinct value in the file,
                            ' including those from documents that are skipped later. This happens
                            ' before any document is saved.
                            SmartIntegrationLib.DoAddSalesmans(ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(row) row.Field(Of String)("Salesman ID")).Distinct().ToList(), myDBConnection)

                            SmartIntegrationLib.DoAddTerms(ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(row) row.Field(Of String)("TERMS")).Distinct().ToList(), myDBConnection)

                            ' Each distinct Document Number becomes one invoice, built from all
                            ' rows that share it.
                            Dim uniqueInvoiceIDList = ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(row) row.Field(Of String)("Document Number")).Distinct().ToList()

                            Dim count As Integer = 0
                            ' count grows only for documents actually attempted, so the final
                            ' progress text can show fewer than totalDocs.
                            Dim totalDocs As Integer = uniqueInvoiceIDList.Count
                            For Each cusInvoiceNo In uniqueInvoiceIDList
                                ' Rows with a blank Document Number never form a document.
                                If cusInvoiceNo = String.Empty Or cusInvoiceNo Is Nothing Then
                                    Continue For
                                End If

                                If validTaxTypeIDList.Contains(cusInvoiceNo) Then
                                    DoAddLog($"Record skipped due to tax validation error: {cusInvoiceNo}")
                                    System.Windows.Forms.Application.DoEvents()
                                    Continue For
                                End If

                                count += 1
                                lblProgress.Text = $"Processing document: {cusInvoiceNo} [{count.ToString("n0")}/{totalDocs.ToString("n0")} documents]"
                                DoAddLog(lblProgress.Text)
                                System.Windows.Forms.Application.DoEvents()

                                ' A document already in the database is skipped rather than
                                ' created again, so importing the same file twice does not
                                ' duplicate invoices.
                                If SmartIntegrationLib.IsExists_AcCusInvoiceMID(cusInvoiceNo, myDBConnection) = False Then
                                    DoAddLog($"Creating New Document: {cusInvoiceNo}")
                                    System.Windows.Forms.Application.DoEvents()

                                    Dim documentDV As New DataView(ds.Tables(0))
                                    ' nx produces the RowFilter text from the template, with
                                    ' cusInvoiceNo bound as the parameter. The same filter is
                                    ' reused for itemDV below, so header and item rows select the
                                    ' same document.
                                    Dim nx As New SymeTra("[Document Number] = @DocumentNumber#s")
                                    nx.SetParameter("DocumentNumber", cusInvoiceNo, True)
                                    documentDV.RowFilter = nx.GenerateScript(False)

                                    Dim cols() As String = {"Document Date", "Document Number", "Customer ID", "CompanyName", "Salesman ID", "TERMS", "Document Reference", "Document Remark", _
                                                    "Location ID", "Currency Rate"}
                                    Dim dt As DataTable = documentDV.ToTable(False, cols)
                                    ' Grouping by date and number collapses the repeated header
                                    ' values of a document's item rows into one header row, taken
                                    ' from the first row in each group.
                                    dt = dt.AsEnumerable() _
                                        .GroupBy(Function(row) New With {Key .DocumentDate = row("Document Date"), Key .DocumentNumber = row("Document Number")}) _
                                        .Select(Function(grp) grp.First()) _
                                        .CopyToDataTable()

                                    ' More than one group means the same Document Number appears
                                    ' with different Document Date values. The document is
                                    ' skipped, and isHasTaxError keeps the file in the import
                                    ' folder and flags the run.
                                    If dt.Rows.Count > 1 Then
                                        DoAddLog(New String("-"c, 100))
                                        DoAddLog($"Record skipped due to Duplicate Document Number within the Excel: {cusInvoiceNo}")
                                        DoAddLog(New String("-"c, 100) & vbCrLf)
                                        System.Windows.Forms.Application.DoEvents()
                                        isHasTaxError = True
                                        Continue For
                                    End If

                                    ' Here dt holds exactly one row: more than one was skipped
                                    ' above, and CopyToDataTable throws on an empty source. So
                                    ' this loop body runs once per document.
                                    For Each docRow As DataRow In dt.Rows
                                        Dim docDate = docRow("Document Date").ToString
                                        Dim customerID = docRow("Customer ID").ToString
                                        Dim salesmanID = docRow("Salesman ID").ToString
                                        Dim termsID = docRow("TERMS").ToString
                                        Dim docRef = docRow("Document Reference").ToString
                                        Dim docRemark = docRow("Document Remark").ToString

                                        '' Summary Log
                                        DoAddLog($"Document Date: {docDate}")
                                        DoAddLog($"Customer ID : {customerID}")
                                        DoAddLog($"Salesman ID : {salesmanID}")
                                        DoAddLog($"AcTerm ID : {termsID}")
                                        DoAddLog($"Document Reference : {docRef}")
                                        DoAddLog($"Document Remark : {docRemark}")
                                        System.Windows.Forms.Application.DoEvents()

                                        ''items
                                        Dim itemDV As New DataView(ds.Tables(0))
                                        itemDV.RowFilter = nx.GenerateScript(False)

                                        Dim dtCols As New List(Of String)
                                        dtCols.AddRange({"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "Tax", "TaxInclusive", "TaxAmt", "Amount", "Classification"})
                                        If ds.Tables(0).Columns.Contains("Tax Type ID") Then
                                            dtCols.Add("Tax Type ID")
                                        End If

                                        Dim colsItems As String() = dtCols.ToArray()
                                        ' ToTable(False) keeps every matching row, so each
                                        ' spreadsheet row of the document becomes one item,
                                        ' including rows with identical values.
                                        Dim itemDT As DataTable = itemDV.ToTable(False, colsItems)
                                        Dim itemCount As Integer = 0
                                        For Each itemRow As DataRow In itemDT.Rows
                                            itemCount += 1
                                            ' A Stock ID of exactly "00" is logged as empty. All
                                            ' other values are logged as they stand.
                                            Dim itemGroupCode As String = If(itemRow("Stock ID").ToString() = "00", String.Empty, itemRow("Stock ID").ToString())
                                            Dim itemDescription As String = itemRow("UOM ID").ToString()
                                            Dim itemPartNo As String = itemRow("Item Remark 1").ToString()
                                            ' These values are used only for the log lines below.
                                            ' DoCalculate is given itemDT and reads the cells
                                            ' itself.
                                            Dim qty_TaxInclusive As Integer = 0
                                            Dim qty_Amount As Decimal = 0
                                            Dim qty_UnitPrice As Decimal = 0
                                            Dim qty_Quantity As Decimal = 0
                                            Dim qty_Discount As Decimal = 0
                                            Dim productItemTax As String = itemRow("Tax").ToString()
                                            Dim qty_TaxAmt As Decimal = 0
                                            Dim eInvoiceClassification As String = itemRow("Classification").ToString()
                                            Dim eInvoiceTaxTypeID As String = SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(itemRow, "Tax Type ID")

                                            ' Empty cells keep their zero default because
                                            ' DBNull.ToString gives an empty string. Non-numeric
                                            ' text makes Convert throw; its message is logged, and
                                            ' DoCalculate fails the document on the same value.
                                            Try
                                            If String.IsNullOrEmpty(itemRow("TaxInclusive").ToString()) = False Then
                                                qty_TaxInclusive = Convert.ToInt32(itemRow("TaxInclusive"))
                                            End If
                                            If String.IsNullOrEmpty(itemRow("TaxAmt").ToString()) = False Then
                                                qty_TaxAmt = Convert.ToDecimal(itemRow("TaxAmt"))
                                            End If

                                            If String.IsNullOrEmpty(itemRow("Quantity").ToString()) = False Then
                                                qty_Quantity = Convert.ToDecimal(itemRow("Quantity"))
                                            End If
                                            If String.IsNullOrEmpty(itemRow("Unit Price").ToString()) = False Then
                                                qty_UnitPrice = Convert.ToDecimal(itemRow("Unit Price"))
                                            End If
                                            If String.IsNullOrEmpty(itemRow("Discount").ToString()) = False Then
                                                qty_Discount = Convert.ToDecimal(itemRow("Discount"))
                                            End If
                                            If String.IsNullOrEmpty(itemRow("Amount").ToString()) = False Then
                                                qty_Amount = Convert.ToDecimal(itemRow("Amount"))
                                            End If
                                            Catch exLog As Exception
                                                DoAddLog(exLog.Message)
                                            End Try

                                            DoAddLog($"   Item No: {itemCount.ToString()}")
                                            DoAddLog($"   Stock ID: {itemGroupCode}")
                                            DoAddLog($"   UOM ID: {itemDescription}")
                                            DoAddLog($"   Item Remark 1 : {itemPartNo}")
                                            DoAddLog($"   Quantity : {qty_Quantity.ToString("N0")}")
                                            DoAddLog($"   Unit Price : {qty_UnitPrice.ToString("N2")}")
                                            DoAddLog($"   Discount : {qty_Discount.ToString("N2")}")
                                            DoAddLog($"   Tax : {productItemTax}")
                                            DoAddLog($"   TaxAmt : {qty_TaxAmt.ToString("N2")}")
                                            DoAddLog($"   Amount : {qty_Amount.ToString("N2")}")
                                            DoAddLog($"   Classification : {eInvoiceClassification}")
                                            DoAddLog($"   Tax Type ID : {eInvoiceTaxTypeID}")

                                            System.Windows.Forms.Application.DoEvents()
                                        Next

                                        Dim objAcCusInvoiceM = New AcCusInvoiceM
                                        Dim lstAcCusInvoiceD = New List(Of AcCusInvoiceD)

                                        Dim resultCalculate As Boolean = False
                                        Dim resultMsg = String.Empty
                                        ' DoCalculate receives the single header row and all item
                                        ' rows and fills objAcCusInvoiceM and lstAcCusInvoiceD,
                                        ' which the save and post steps then use.
                                        resultCalculate = DoCalculate(dt, itemDT, objAcCusInvoiceM, lstAcCusInvoiceD, companySetting, eInvoiceClient, resultMsg)

                                        ' isHasError and ErrorMsg are instance state read right
                                        ' after DoCalculate. When set, the error is logged, both
                                        ' are cleared so the next document starts clean, and the
                                        ' file is marked for the Error folder.
                                        If isHasError = True Then
                                            DoAddLog(New String("-"c, 100))
                                            DoAddLog(ErrorMsg)
                                            SyncErrorLog.AppendLine($"{cusInvoiceNo}: {ErrorMsg}")
                                            DoAddLog(New String("-"c, 100) & vbCrLf)
                                            isHasError = False
                                            ErrorMsg = ""
                                            isMoveToError = True
                                            ' Exit For leaves only the single-row header loop. The
                                            ' outer loop then carries on with the next document,
                                            ' so this one is neither saved nor posted.
                                            Exit For
                                        End If

                                        ' A thrown exception reaches the outer Catch. This ends
                                        ' the run: remaining documents and files are not
                                        ' processed, and this file is not moved.
                                        If resultCalculate = False Then Throw New Exception(resultMsg)

                                        '' Save 
                                        lblProgress.Text = $"Saving document: {cusInvoiceNo}..."
                                        DoAddLog(lblProgress.Text)
                                        System.Windows.Forms.Application.DoEvents()

                                        Dim resultMsg_save As String = String.Empty
                                        ' Saving must come before posting, because
                                        ' DoPostingTransaction works on the same objAcCusInvoiceM
                                        ' that DoSaveToDatabase has just stored.
                                        If DoSaveToDatabase(objAcCusInvoiceM, lstAcCusInvoiceD, resultMsg_save, dt) = False Then Throw New Exception(resultMsg_save)

                                        '' Post
                                        lblProgress.Text = $"Posting document: {cusInvoiceNo}..."
                                        DoAddLog(lblProgress.Text)
                                        System.Windows.Forms.Application.DoEvents()

                                        Dim resultData_Post As String = String.Empty
                                        ' A posting failure also goes to the outer Catch and ends
                                        ' the run, after this document's save has already taken
                                        ' place.
                                        If DoPostingTransaction(objAcCusInvoiceM, resultData_Post) = False Then Throw New Exception(resultData_Post)

                                    Next '' main import data

                                Else
                                    ' The file is still moved afterwards, to Processed unless
                                    ' another document in it set isMoveToError.
                                    DoAddLog($"Record skipped due to Document already exists: {cusInvoiceNo}")
                                    System.Windows.Forms.Application.DoEvents()
                                    Continue For
                                End If
                            Next


                            ' isMoveToError can come from a tax row check or from a DoCalculate
                            ' error. Either way the whole file goes to the Error folder, even if
                            ' some of its documents were saved and posted.
                            If isMoveToError Then
                                isRunHasError = True
                                '' Move Error File Into ErrorFolder
                                If Not Directory.Exists(errorMovedFolder) Then
                                    Directory.CreateDirectory(errorMovedFolder)
                                End If
                                Try
                                    File.Copy(filePath, Path.Combine(errorMovedFolder, Path.GetFileName(filePath)), True)

                                    File.Delete(filePath)

                                Catch ex As Exception
                                    SyncErrorLog.AppendLine($"Failed to move file to {errorMovedFolder}. {ex.Message}")
                                End Try
                                ' Cleared here, so the next file does not inherit this file's
                                ' Error-folder decision.
                                isMoveToError = False
                            Else
                                '' Move file to Processed folder
                                If Not Directory.Exists(processedMovedFolder) Then
                                    Directory.CreateDirectory(processedMovedFolder)
                                End If
                                Try
                                    ' The copy is made with overwrite, so a file with the same
                                    ' name processed earlier is replaced in Processed.
                                    File.Copy(filePath, Path.Combine(processedMovedFolder, Path.GetFileName(filePath)), True)
                                    ' isHasTaxError is set only by the duplicate Document Number
                                    ' case. Such a file is copied to Processed but also kept in
                                    ' the import folder, and the run is flagged.
                                    If isHasTaxError = False Then
                                        ' Delete processed file
                                        File.Delete(filePath)
                                    End If

                                Catch ex As Exception
                                    ' A failed move to Processed is added to SyncErrorLog as the
                                    ' Error branch does, and fails the file.
                                    DoAddLog(ex.Message)
                                    SyncErrorLog.AppendLine($"Failed to move file to {processedMovedFolder}. {ex.Message}")
                                    SyncStatus = SyncStatusEnum.Failed
                                    Application.DoEvents()
                                End Try
                            End If
                        End If
                    End If
                End If

                ' The per-file status folds into the run result here, because SyncStatus is reset
                ' to Success at the start of every file.
                If SyncStatus = SyncStatusEnum.Failed OrElse isHasTaxError Then isRunHasError = True
            Next

            ' The final status comes from isRunHasError, not from the last file. One failed file
            ' early in the run still ends it as Failed even if every later file succeeded.
            If isRunHasError = False Then
                lblProgress.Text = $"Process completed."
                System.Windows.Forms.Application.DoEvents()
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = $"Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                System.Windows.Forms.Application.DoEvents()
            End If

        Catch ex As Exception
            ' Any exception not caught inside the loop, including those thrown from the calculate,
            ' save or post results, lands here. It stops all remaining files and records the
            ' message in SyncErrorLog.
            lblProgress.Text = $"Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            System.Windows.Forms.Application.DoEvents()

        End Try


    End Sub

End Class
