Imports System.IO
Imports System.Text
Imports ValbeRo.EldeNix.DynaMod.Models
Imports SmartAccLibrary.SmartAcc.DynaMod.Library
Imports SmartEInvoiceRestClient


''' <summary>
''' Integration task that reads each spreadsheet in ImportPath and checks its locations and
''' customers. Each new document number becomes one AcCusDebitNoteM header with AcCusDebitNoteD
''' items, which are inserted and then posted through a stored procedure. Files are copied to a
''' Processed subfolder, or to an Error subfolder when required columns are missing.
''' </summary>
Public Class SmartIntegrationTaskRun_SYLANOR_IMPORT_CUS_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' The field starts as an empty connection, and DoSyncData replaces it with one built from
    ''' myDBConnection before any lookup runs. DoCalculate loads AcCustomer and queries AcTax on it.
    ''' DoSaveToDatabase and DoPostingTransaction each declare a local connection with the same
    ''' name, which hides this field inside those two methods, so they never use it.
    ''' </summary>
    Private myConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection
    Private colNameDocNumOri As String = "Document Number Original"
    ''' <summary>
    ''' DoInit_ExpectedColumnList fills this list and IsValidExcelColumns reads it. Every name in it
    ''' must appear as a column of the first sheet table, or the whole file is sent to the Error
    ''' folder before any document in it is looked at.
    ''' </summary>
    Private FExpectedColumnList As List(Of String) = New List(Of String)
    ''' <summary>
    ''' isHasError and ErrorMsg carry data problems out of DoCalculate that skip a document without
    ''' stopping the run. The caller logs ErrorMsg, skips the document and clears both.
    ''' </summary>
    Private isHasError As Boolean = False
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' This is set when DoCalculate rejects a document in the current file. At the end of that file
    ''' it selects the Error folder instead of Processed. DoSyncData clears it at the start of the
    ''' run and again before each file, so it only ever describes the file being handled.
    ''' </summary>
    Private isMoveToError As Boolean = False


    ''' <summary>
    ''' The constructor does no other setup than the task identifier on the inherited
    ''' AcIntegrationTaskMID. The connection, the expected columns and the folders are all prepared
    ''' later, inside DoSyncData.
    ''' </summary>
    Sub New()
        Me.AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.SYLANOR_IMPORT_CUS_DEBIT_NOTE
    End Sub

    ''' <summary>
    ''' This override only forwards the trigger method to the base class unchanged and adds no
    ''' behaviour of its own.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Runs one import pass over ImportPath. Files are handled one after another. Within a file,
    ''' each document is built, saved and posted before the next one starts, so a stop leaves the
    ''' documents already posted in place.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base step runs first. The resets below then make sure nothing left from an earlier
        ' run on the same instance carries into this one.
        MyBase.DoSyncData()
        ' isHasError, ErrorMsg and isMoveToError are fields, so they outlive a run. They are
        ' cleared here before any file is read, because a leftover isHasError would turn the first
        ' document's DoCalculate result into a rejection.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False
        Dim startDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim xTotal As Integer = 0
        Dim errMsg As String = String.Empty

        ' This has to run before the file loop, because IsValidExcelColumns reads the list when it
        ' checks the first file.
        DoInit_ExpectedColumnList()

        ' This replaces the connection created with the field. AcCustomer,
        ' SmartCompanySystemSetting and the tax lookups in DoCalculate use this connection, while
        ' saving and posting open their own connections from the same string.
        Me.myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        ' Company settings and the e-invoice client are built once per run and shared by every
        ' document in every file.
        Dim myCompanySetting As New SmartCompanySystemSetting(Me.AcCompanyID, Me.myConnection)
        ' In the shown code the client is read once per document, inside DoCalculate, for its
        ' EInvoiceVersion. Building it here means one instance serves the whole run.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, myDBConnection)

        Try
            ' isError collects failures that do not stop the loop. Together with SyncStatus it
            ' decides whether the run ends as Success or Failed after the last file.
            Dim isError As Boolean = False

            Dim myIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            ' indexFile counts the files already started and feeds the progress label. On the
            ' second of five files it shows "[2/5 files]".
            Dim indexFile As Integer = 0
            Dim totalFile As Integer = 0
            Dim myImportPath As String = Me.ImportPath
            Dim FileFormat As String = Me.FileFormatFileName
            ' Both folders sit inside the import folder. Each one is created only when a file is
            ' first sent there.
            Dim errorFolder As String = Path.Combine(myImportPath, "Error")
            Dim processedFolder As String = Path.Combine(myImportPath, "Processed")
            ' Only the top folder is searched, so the Error and Processed subfolders are never
            ' picked up again. The files are then sorted by full path. When the same document
            ' number appears in two files, the file that sorts first creates it, and the later
            ' file finds it through IsExists_AcCusDebitNoteMID.
            Dim fFiles As String() = System.IO.Directory.GetFiles(myImportPath, FileFormat, SearchOption.TopDirectoryOnly)

            ' sort file before process
            System.Array.Sort(fFiles)

            totalFile = fFiles.Length
            ' The progress bar moves one step per file, and the label shows the file and document
            ' being handled.
            Me.pbarMaster.Properties.Maximum = totalFile
            Me.pbarMaster.Position = 0

            For Each fFile As String In fFiles
                ' SyncStatus still holds whatever was set before this file, which from the second
                ' file onward is the previous file's result. When that file was skipped for an
                ' unknown location or customer, this line copies the failure into isError before
                ' the reset below wipes it. The last file's failure is read from SyncStatus itself
                ' after the loop.
                If SyncStatus = SyncStatusEnum.Failed Then isError = True
                ' isFileError belongs to this file only. It decides whether the original is
                ' deleted from the import folder after its copy is made.
                Dim isFileError As Boolean = False
                ' This is reset for each file, so an unknown location or customer in an earlier
                ' file does not make later files skip at the checks below.
                SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
                ' A document rejected in an earlier file must not send this file to the Error
                ' folder, so the flag is cleared for each file.
                Me.isMoveToError = False

                indexFile += 1
                xTotal += 1

                Me.lblProgress.Text = $"Processing file: {fFile} [{indexFile.ToString("n0")}/{totalFile.ToString("n0")} files]"
                ' The same text goes to the log, so each file's log entries start with its full
                ' path and position in the run.
                DoAddLog(Me.lblProgress.Text)

                ' The bar moves on when a file starts, not when it finishes. It therefore shows
                ' full while the last file is still being processed.
                Me.pbarMaster.Position += 1
                ' DoEvents lets the form repaint and handle input during the long loop, so other
                ' UI events can run between files and documents.
                Application.DoEvents()

                ' strbMain gathers the missing-column report so that it reaches the log as a
                ' single entry.
                Dim strbMain As New StringBuilder
                Dim myExcel As New SmartExcelLib
                ' The whole sheet is loaded before anything is checked. Only the first table of
                ' the resulting dataset is used from here on, by trimming, the checks and every
                ' document view.
                myExcel.DoImportFile(fFile, True)

                Dim newDS As DataSet = myExcel.DatasetForProcessing
                ' When the reader gives no dataset or no table, trimming is skipped, and the
                ' column check below reports the file as invalid.
                If newDS IsNot Nothing Then
                    If newDS.Tables.Count > 0 Then
                        Dim dtImported As DataTable = newDS.Tables(0)

                        ' The listed names are the text columns that serve as keys, lookup values
                        ' or copied text. Number columns are not trimmed here and are parsed later
                        ' with Convert.
                        Dim columnsToTrim As String() = {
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

                        ' Trimming happens before any lookup or grouping. Without it, a trailing
                        ' space would make a location or customer look missing and would split one
                        ' document number into two distinct values. Names in this list that the
                        ' sheet does not have are skipped, and DBNull cells stay DBNull.
                        For Each dtRow As DataRow In dtImported.Rows
                            For Each myColName As String In columnsToTrim
                                If dtImported.Columns.Contains(myColName) Then
                                    If Not IsDBNull(dtRow(myColName)) Then
                                        ' The trimmed text is written back into the table itself.
                                        ' Every later view, distinct list, lookup and grouping
                                        ' therefore sees the trimmed value, and the column's own
                                        ' data type decides how it is stored.
                                        dtRow(myColName) = dtRow(myColName).ToString.Trim
                                    End If
                                End If
                            Next
                        Next

                    End If
                End If

                ' IsValidExcelColumns adds each missing name to this list. The list stays empty
                ' when the check fails because the dataset or its first table is missing.
                Dim listExpectedColumnNotFound As New List(Of String)
                ' A failed column check copies the file to the Error folder, overwriting any file
                ' of the same name there, and then deletes the original. If the copy succeeds but
                ' the delete fails, the file exists in both places and only the failure is logged.
                If Not Me.IsValidExcelColumns(newDS, listExpectedColumnNotFound) Then
                    strbMain.AppendLine()
                    ' The report names the file and then lists each missing column on its own
                    ' line, both in the log and in SyncErrorLog.
                    strbMain.AppendLine($"Invalid File Format: {fFile}{vbCrLf}Columns must exists for:")
                    Me.SyncErrorLog.AppendLine()
                    Me.SyncErrorLog.AppendLine($"Invalid File Format: {fFile}{vbCrLf}Columns must exists for:")
                    For Each colName As String In listExpectedColumnNotFound
                        strbMain.AppendLine($"{colName}")
                        Me.SyncErrorLog.AppendLine($"{colName}")
                    Next
                    DoAddLog(strbMain.ToString)

                    If Not Directory.Exists(errorFolder) Then
                        Directory.CreateDirectory(errorFolder)
                    End If
                    Try
                        Dim errorFile As String = Path.Combine(errorFolder, Path.GetFileName(fFile))
                        ' The third argument allows overwriting, so a file with the same name
                        ' already in the Error folder is replaced by this one.
                        File.Copy(fFile, errorFile, True)
                        File.Delete(fFile)
                    Catch ex As Exception
                        Me.SyncErrorLog.AppendLine($"Failed to move file to {errorFolder}. {ex.Message}")
                    End Try
                    ' isError makes the run end as Failed, but the loop still goes on with the
                    ' next file.
                    isError = True
                    Continue For
                End If

                ' Each distinct Location ID is checked once, however many rows use it.
                Dim dtViewLoc As New DataView(newDS.Tables(0))
                Dim TextColumns As String() = {"Location ID"}
                ' ToTable with True returns one row per distinct Location ID. A sheet with 40 rows
                ' over 2 locations gives 2 rows here, so only 2 database lookups.
                Dim tbLoc As DataTable = dtViewLoc.ToTable(True, TextColumns)
                Dim strbLoc As StringBuilder = New StringBuilder
                For Each colLoc As DataRow In tbLoc.Rows
                    ' A blank cell gives an empty string here, which is then looked up like any
                    ' other value.
                    Dim paramLocationID As String = colLoc("Location ID").ToString
                    If Not SmartIntegrationLib.IsLocationExists(paramLocationID, Me.myDBConnection) Then
                        DoAddLog($"Location ID: {paramLocationID} not found.")
                        strbLoc.AppendLine($"Location ID: {paramLocationID} not found.")
                        Me.SyncErrorLog.AppendLine($"{fFile}: Location ID: {paramLocationID} not found.")
                        ' SyncStatus serves as the per-file failure flag here. It is not set back
                        ' to Success until the next file begins.
                        SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                    End If
                Next

                ' Every unknown location is logged before the file is skipped. A skipped file is
                ' neither moved nor copied, so it stays in the import folder and is read again on
                ' the next run.
                If SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed Then
                    Continue For
                End If

                Dim dtView As New DataView(newDS.Tables(0))
                Dim myTextColumns As String() = {"Customer ID"}
                ' Each distinct Customer ID is checked once, however many rows use it.
                Dim TableForProcessing As DataTable = dtView.ToTable(True, myTextColumns)

                Dim StrbCustomer As StringBuilder = New StringBuilder
                For Each ColCusInv As DataRow In TableForProcessing.Rows
                    Dim paramCustomerID As String = ColCusInv("Customer ID").ToString
                    If Not SmartIntegrationLib.IsExists_AcCustomerID(paramCustomerID, myDBConnection) Then
                        DoAddLog($"Customer ID: {paramCustomerID} not found.")
                        StrbCustomer.AppendLine($"Customer ID: {paramCustomerID} not found.")
                        ' Each SyncErrorLog line carries the file path, so every unknown customer
                        ' can be traced back to the file that used it.
                        Me.SyncErrorLog.AppendLine($"{fFile}: Customer ID: {paramCustomerID} not found.")
                        SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                    End If
                Next

                ' The same rule applies as for locations. All unknown customers are logged first,
                ' then the whole file is left where it is and no document in it is created.
                If SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed Then
                    Continue For
                End If

                ' Field(Of String) needs the column typed as String in the imported table. Blank
                ' cells give Nothing, and a column read as numbers throws an InvalidCastException
                ' that ends the run. Salesmen and terms are passed on for every file that passed
                ' the location and customer checks, even when all its documents are later skipped
                ' as existing or duplicate.
                Dim listSalesmans As List(Of String) = (From row In newDS.Tables(0).Rows Select (DirectCast(row, DataRow)).Field(Of String)("Salesman ID")).Distinct.ToList
                SmartIntegrationLib.DoAddSalesmans(listSalesmans, myDBConnection)

                Dim listTerms As List(Of String) = (From row In newDS.Tables(0).Rows Select (DirectCast(row, DataRow)).Field(Of String)("TERMS")).Distinct.ToList
                SmartIntegrationLib.DoAddTerms(listTerms, myDBConnection)

                ' Distinct keeps the order of first appearance in the sheet, so documents are
                ' created in that order. The cells were trimmed above, so a number with and
                ' without a trailing space counts once.
                Dim listDocNo As List(Of String) = (From row In newDS.Tables(0).Rows Select (DirectCast(row, DataRow)).Field(Of String)("Document Number")).Distinct.ToList
                Dim pbMaxDoc As Integer = 0
                Dim pbPosDoc As Integer = 0
                ' The document count is the number of distinct numbers, not rows. A sheet of 12
                ' item rows over 3 numbers shows "[1/3 documents]" for the first one.
                pbMaxDoc = listDocNo.Count

                For Each docNo As String In listDocNo
                    pbPosDoc += 1

                    lblProgress.Text = $"Processing document: {docNo} [{pbPosDoc.ToString("n0")}/{pbMaxDoc.ToString("n0")} documents]"
                    DoAddLog(lblProgress.Text)
                    ' DoEvents here and at the other steps keeps the label and the log repainting
                    ' while each document is handled.
                    Application.DoEvents()

                    ' When IsExists_AcCusDebitNoteMID reports the number, the document is only
                    ' logged and skipped. Nothing in the existing document is updated from the
                    ' sheet.
                    Dim DocNoAlreadyExists As Boolean = SmartIntegrationLib.IsExists_AcCusDebitNoteMID(docNo, myDBConnection)

                    ' Only numbers that IsExists_AcCusDebitNoteMID does not report go through
                    ' building, saving and posting. The check is made for each number just before
                    ' it is built, not once for the whole file.
                    If DocNoAlreadyExists = False Then

                        DoAddLog($"Creating New Document: {docNo}")
                        Application.DoEvents()

                        ' Each document gets its own view over the full sheet table. The view's
                        ' filter narrows it to this number's rows and does not change the table.
                        Dim dtViewDoc As New DataView(newDS.Tables(0))
                        ' The filter text comes from SymeTra.GenerateScript with the number
                        ' set as a parameter, not from pasting docNo into the expression. The same
                        ' QRowFilter is reused for the item rows below.
                        Dim QRowFilter As New SymeTra("[Document Number] = @DocumentNumber#s")
                        QRowFilter.SetParameter("DocumentNumber", docNo, True)
                        ' GenerateScript(False) produces the filter text that the DataView
                        ' evaluates. The same call is repeated for the item view, so the header
                        ' and item views select the same rows.
                        dtViewDoc.RowFilter = QRowFilter.GenerateScript(False)

                        ' These are the header fields. Every item row of a document repeats them,
                        ' so one row's values are enough once grouping has collapsed the rows.
                        Dim headerColumns As String() = {
                            "Document Date",
                            "Document Number",
                            "Customer ID",
                            "CompanyName",
                            "Salesman ID",
                            "TERMS",
                            "Document Reference",
                            "Document Remark",
                            "Location ID",
                            "Document Number Orig",
                            "Currency Rate"
                        }

                        ' ToTable throws if any listed column is missing. All of them are in
                        ' FExpectedColumnList, so a sheet without one has already gone to Error.
                        Dim TableBind As DataTable = dtViewDoc.ToTable(False, headerColumns)

                        ' The group key holds the raw Document Date and Document Number cell
                        ' values. Group.First keeps the first sheet row of each date and number
                        ' pair, and that row supplies the header values.
                        Dim groupedData = From row In TableBind.AsEnumerable
                                          Group By Key = New With {
                                          Key .DocumentDate = row("Document Date"),
                                          Key .DocumentNumber = row("Document Number")
                                          } Into Group
                                          Select Group.First

                        ' CopyToDataTable replaces TableBind with one row per date and number pair
                        ' and keeps the header column schema.
                        TableBind = groupedData.CopyToDataTable()


                        ' Rows were collapsed on Document Date plus Document Number only, so the
                        ' several item rows of one document become one header row. More than one
                        ' row therefore means the same number appears with different dates. Rows
                        ' that share date and number but differ in customer, location or rate are
                        ' not detected, and the first row's values are used.
                        If TableBind.Rows.Count > 1 Then

                            Dim strDuplicateFound As String = $"Record skipped due to Duplicate Document Number within the Excel: {docNo}"

                            DoAddLog($"----------------------------------------------------------------------------------------------------")
                            DoAddLog(strDuplicateFound)
                            DoAddLog($"----------------------------------------------------------------------------------------------------{vbCrLf}")
                            Application.DoEvents()

                            ' isFileError leaves this file in the import folder after its copy
                            ' to Processed; isError ends the run as Failed.
                            isError = True
                            isFileError = True
                        Else
                            ' This loop runs once, over the single header row left after grouping.
                            For Each itmCusDebitNoteM As DataRow In TableBind.Rows
                                Dim paramAcCusDebitNoteMID As String = docNo
                                Dim paramDocumentDate As String = itmCusDebitNoteM("Document Date").ToString
                                Dim paramCustomerID As String = itmCusDebitNoteM("Customer ID").ToString
                                Dim paramSalesmanID As String = itmCusDebitNoteM("Salesman ID").ToString
                                Dim paramAcTermID As String = itmCusDebitNoteM("TERMS").ToString
                                Dim paramDocumentReference As String = itmCusDebitNoteM("Document Reference").ToString
                                Dim paramDocumentRemark As String = itmCusDebitNoteM("Document Remark").ToString
                                ' These values are read here only for the log. DoCalculate reads
                                ' the same header row again itself.
                                Dim paramColNameDocNumOri As String = itmCusDebitNoteM("Document Number Orig").ToString

                                DoAddLog($"Document Date: {paramDocumentDate}")
                                DoAddLog($"Customer ID : {paramCustomerID}")
                                DoAddLog($"Salesman ID : {paramSalesmanID}")
                                DoAddLog($"AcTerm ID : {paramAcTermID}")
                                DoAddLog($"Document Reference : {paramDocumentReference}")
                                DoAddLog($"Document Remark : {paramDocumentRemark}")
                                DoAddLog($"Document Number Original : {paramColNameDocNumOri}")
                                Application.DoEvents()

                                ' A fresh view with the same filter gives this document's item
                                ' rows, one per sheet row, in sheet order. That order becomes
                                ' ItemNo in DoCalculate.
                                Dim dtViewDocItem As New DataView(newDS.Tables(0))
                                dtViewDocItem.RowFilter = QRowFilter.GenerateScript(False)

                                ' Each item row keeps these eleven values in sheet order. The
                                ' header fields are not repeated in the item table.
                                Dim detailColumns As String() = {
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

                                ' The same rule applies to the detail columns, all of which are
                                ' checked by IsValidExcelColumns.
                                Dim TableBindItem As DataTable = dtViewDocItem.ToTable(False, detailColumns)

                                ' This pass parses the item values only to write them to the log,
                                ' and DoCalculate reads the same cells again. A blank cell reads
                                ' as empty text and stays 0. Text that is not a number throws from
                                ' Convert and stops the run before anything of this document is
                                ' saved.
                                Dim iCount As Integer = 0
                                For Each itmCusDebitNoteD As DataRow In TableBindItem.Rows
                                    ' iCount numbers the items in the log 1, 2, 3. This is the
                                    ' same order in which DoCalculate later assigns ItemNo.
                                    iCount += 1
                                    Dim paramStockID As String = itmCusDebitNoteD("Stock ID").ToString
                                    Dim paramUOMID As String = itmCusDebitNoteD("UOM ID").ToString
                                    Dim paramItemRemark1 As String = itmCusDebitNoteD("Item Remark 1").ToString
                                    Dim paramQuantity As Decimal = 0
                                    Dim paramUnitPrice As Decimal = 0
                                    Dim paramDiscountAmount As Decimal = 0
                                    Dim paramTax As String = itmCusDebitNoteD("Tax").ToString
                                    ' Left unassigned, paramTaxInclusive keeps the Integer default
                                    ' 0 when the cell is blank.
                                    Dim paramTaxInclusive As Integer
                                    Dim paramTaxAmt As Decimal = 0
                                    Dim paramAmount As Decimal = 0

                                    Dim paramItemClassificationID As String = itmCusDebitNoteD("Classification").ToString

                                    If Not String.IsNullOrEmpty(itmCusDebitNoteD("TaxInclusive").ToString) Then
                                        ' Convert.ToInt32 accepts whole-number text such as "1" or
                                        ' a numeric cell value. Text such as "1.5" throws a
                                        ' FormatException, which ends the run through the outer
                                        ' Catch.
                                        paramTaxInclusive = Convert.ToInt32(itmCusDebitNoteD("TaxInclusive"))
                                    End If

                                    If Not String.IsNullOrEmpty(itmCusDebitNoteD("TaxAmt").ToString) Then
                                        ' TaxAmt is the item's tax amount exactly as the sheet
                                        ' gives it. The same cell later becomes ItemGSTAmount in
                                        ' DoCalculate.
                                        paramTaxAmt = Convert.ToDecimal(itmCusDebitNoteD("TaxAmt"))
                                    End If

                                    If Not String.IsNullOrEmpty(itmCusDebitNoteD("Quantity").ToString) Then
                                        paramQuantity = Convert.ToDecimal(itmCusDebitNoteD("Quantity"))
                                    End If

                                    If Not String.IsNullOrEmpty(itmCusDebitNoteD("Unit Price").ToString) Then
                                        paramUnitPrice = Convert.ToDecimal(itmCusDebitNoteD("Unit Price"))
                                    End If

                                    If Not String.IsNullOrEmpty(itmCusDebitNoteD("Discount").ToString) Then
                                        paramDiscountAmount = Convert.ToDecimal(itmCusDebitNoteD("Discount"))
                                    End If

                                    If Not String.IsNullOrEmpty(itmCusDebitNoteD("Amount").ToString) Then
                                        paramAmount = Convert.ToDecimal(itmCusDebitNoteD("Amount"))
                                    End If

                                    DoAddLog($"   Item No: {iCount.ToString}")
                                    DoAddLog($"   Stock ID: {paramStockID}")
                                    DoAddLog($"   UOM ID: {paramUOMID}")
                                    DoAddLog($"   Item Remark 1 : {paramItemRemark1}")
                                    ' N0 rounds for display only. A quantity of 1.25 is logged as
                                    ' 1, while DoCalculate keeps 1.25 on the item.
                                    DoAddLog($"   Quantity : {paramQuantity.ToString("N0")}")
                                    ' Amounts are shown with two decimals, so 12.346 appears as
                                    ' 12.35, but only in the log.
                                    DoAddLog($"   Unit Price : {paramUnitPrice.ToString("N2")}")
                                    DoAddLog($"   Discount : {paramDiscountAmount.ToString("N2")}")
                                    DoAddLog($"   Tax : {paramTax}")
                                    DoAddLog($"   TaxAmt : {paramTaxAmt.ToString("N2")}")
                                    DoAddLog($"   Amount : {paramAmount.ToString("N2")}")
                                    DoAddLog($"   Classification : {paramItemClassificationID}")
                                    Application.DoEvents()

                                Next

                                Dim myAcCusDebitNoteM As New ValbeRo.EldeNix.DynaMod.Models.AcCusDebitNoteM
                                ' Both start empty and are filled only through the ByRef arguments
                                ' once DoCalculate has built every item. After a rejected document
                                ' they stay empty and are never passed to DoSaveToDatabase.
                                Dim myAcCusDebitNoteD As New List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusDebitNoteD)

                                Dim myCalculate As Boolean = False
                                Dim myCalculateError As String = String.Empty
                                ' TableBind holds exactly one row here, so DoCalculate builds one
                                ' header with its items and hands them back through the ByRef
                                ' arguments.
                                myCalculate = DoCalculate(TableBind, TableBindItem, myAcCusDebitNoteM, myAcCusDebitNoteD, myCompanySetting, myEInvoiceApiClient, myCalculateError)

                                ' The order of these checks matters. DoCalculate reports a zero
                                ' currency rate or an unknown tax code by setting isHasError and
                                ' leaving its Try early, which also makes it return False with an
                                ' empty error text. Testing isHasError first turns that case into
                                ' a logged skip of this one document. If the False return were
                                ' tested first, the empty message would be thrown and the whole
                                ' run would stop.
                                If Me.isHasError Then
                                    DoAddLog($"----------------------------------------------------------------------------------------------------")
                                    DoAddLog(Me.ErrorMsg)
                                    ' SyncErrorLog gets the document number together with the
                                    ' reason, so the rejected note can be found in the sheet.
                                    Me.SyncErrorLog.AppendLine($"{docNo}: {Me.ErrorMsg}")
                                    isError = True
                                    DoAddLog($"----------------------------------------------------------------------------------------------------{vbCrLf}")

                                    ' Clearing the two fields here stops the next document's
                                    ' DoCalculate call from being treated as a rejection too.
                                    Me.isHasError = False
                                    Me.ErrorMsg = ""
                                    ' isMoveToError stays set until the end of the file loop,
                                    ' where it selects the Error folder for this file.
                                    Me.isMoveToError = True

                                    ' This leaves only the single-row header loop. The next
                                    ' document number in the same file is still processed, and the
                                    ' file then goes to the Error folder instead of Processed.
                                    Exit For
                                End If

                                If Not myCalculate Then
                                    ' Any other calculation failure is rethrown here, such as a
                                    ' date or number that cannot be parsed. The outer Catch then
                                    ' marks the run Failed and stops, so later documents and later
                                    ' files are not touched, and the current file stays in the
                                    ' import folder.
                                    Throw New Exception(myCalculateError)
                                End If

                                lblProgress.Text = $"Saving document: {docNo}..."
                                ' The log gets a "Saving" line and then a "Posting" line for each
                                ' document, so a stop can be traced to the step where it happened.
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim mySaveToDatabase As Boolean = False
                                Dim mySaveToDatabaseError As String = String.Empty
                                ' Saving and posting are separate steps on separate connections. A
                                ' save failure is rethrown and stops the run, and nothing for this
                                ' document has been posted at that point.
                                mySaveToDatabase = DoSaveToDatabase(myAcCusDebitNoteM, myAcCusDebitNoteD, mySaveToDatabaseError, TableBind)

                                If Not mySaveToDatabase Then
                                    ' Throwing with the returned message lets the outer Catch
                                    ' write it to SyncErrorLog and end the run as Failed.
                                    Throw New Exception(mySaveToDatabaseError)
                                End If

                                lblProgress.Text = $"Posting document: {docNo}..."
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim myPostingTransaction As Boolean = False
                                Dim myPostingTransactionError As String = String.Empty
                                ' Posting runs only after both inserts succeeded. If it fails, the
                                ' document stays saved but unposted and the run stops. If
                                ' IsExists_AcCusDebitNoteMID then reports that number, a later run
                                ' skips the document, so this importer does not retry the posting.
                                myPostingTransaction = DoPostingTransaction(myAcCusDebitNoteM, myPostingTransactionError)
                                If Not myPostingTransaction Then
                                    ' The posting message takes the same route. The note itself
                                    ' stays saved in both tables.
                                    Throw New Exception(myPostingTransactionError)
                                End If
                            Next
                        End If
                    Else
                        DoAddLog($"Record skipped due to Document already exists: {docNo}")
                        Application.DoEvents()
                    End If
                Next

                ' This is reached for every file that passed the location and customer checks,
                ' including files where some documents were skipped. A Processed copy therefore
                ' does not mean every document in it was imported. A file with a document
                ' rejected by DoCalculate goes to the Error folder instead.
                Dim targetFolder As String = If(Me.isMoveToError, errorFolder, processedFolder)
                ' The target folder is created on first use, for Processed as well as for Error.
                If Not Directory.Exists(targetFolder) Then
                    Directory.CreateDirectory(targetFolder)
                End If

                Try
                    ' The copy keeps the original file name in the target folder, whichever folder
                    ' was chosen.
                    Dim processedFile As String = Path.Combine(targetFolder, Path.GetFileName(fFile))
                    ' The copy always overwrites a file of the same name in Processed. The
                    ' original is deleted only while isFileError is still False. After a duplicate
                    ' number in this file, the original also stays in the import folder and is
                    ' read again on the next run.
                    File.Copy(fFile, processedFile, True)

                    If isFileError = False Then
                        File.Delete(fFile)
                    End If
                Catch ex As Exception
                    ' A failed copy or delete is logged, and the loop goes on with the next file.
                    DoAddLog(ex.Message)
                    Application.DoEvents()
                End Try

            Next

            ' The run fails when a file had missing columns, a duplicate number or a document
            ' rejected by DoCalculate, or failed its location or customer check.
            If isError = False AndAlso SyncStatus <> SmartIntegrationTaskBase.SyncStatusEnum.Failed Then
                ' Success needs both conditions: no file set isError, and the last file did not
                ' leave SyncStatus at Failed.
                Me.lblProgress.Text = "Process completed."
                Application.DoEvents()

                SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
            Else
                Me.lblProgress.Text = "Process completed with errors."
                ' Failed is set explicitly here, so the overall result does not depend on what the
                ' last file left in SyncStatus.
                SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Any exception not handled inside the loop lands here. The remaining files are not
            ' processed, and only the message is written to SyncErrorLog.
            Me.lblProgress.Text = "Process completed with errors."
            SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed

            ' Only the message is kept. The log lines written just before the failure show which
            ' file and document were being handled.
            Me.SyncErrorLog.AppendLine(ex.Message)

            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Builds the header and item models for one document from its single header row and its item
    ''' rows. On a zero currency rate or an unknown tax code, it sets isHasError and ErrorMsg and
    ''' returns False without setting paramError. On any exception, it returns False with the
    ''' message. The ByRef outputs are assigned only at the end, so a failed call leaves the
    ''' caller's empty objects in place.
    ''' </summary>
    Private Function DoCalculate(paramCusDebitNoteM As DataTable,
                                    paramCusDebitNoteD As DataTable,
                                    ByRef paramAcCusDebitNoteM As AcCusDebitNoteM,
                                    ByRef paramAcCusDebitNoteD As List(Of AcCusDebitNoteD),
                                    paramCompanySetting As SmartCompanySystemSetting,
                                    paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                                    ByRef paramError As String) As Boolean

        ' isSuccess becomes True only after the header loop finishes. Every early exit, by Exit
        ' Try or by exception, leaves it False.
        Dim isSuccess As Boolean = False


        Try
            ' "SMART" is written to CreateBy and EditBy. The company key on the rows comes from
            ' Me.AcCompanyID instead.
            Dim paramCompanyID As String = "SMART"
            ' One timestamp is used for the header and all its items, so they share create and
            ' edit times.
            Dim paramSaveDate As Date = Now

            ' Each pass builds a complete note. With more than one header row, the ByRef outputs
            ' would keep only the last note built.
            For Each dtRow As DataRow In paramCusDebitNoteM.Rows
                Dim paramMyCompanyID As String = Me.AcCompanyID
                ' The header number is taken from the row as text. It becomes both the note's key
                ' and EInvoiceDocumentNumber.
                Dim paramAcCusDebitNoteMID As String = dtRow("Document Number").ToString
                ' The cell text must be exactly yyyy-MM-dd. If the reader returns a cell as a date
                ' value, it becomes culture-formatted text with a time part and fails here with a
                ' FormatException. The call then returns False and the caller stops the run.
                Dim paramDocumentDate As Date = Date.ParseExact(dtRow("Document Date").ToString, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                Dim paramAcLocationID As String = dtRow("Location ID").ToString
                Dim paramAcCustomerID As String = dtRow("Customer ID").ToString
                Dim paramAcSalesmanID As String = dtRow("Salesman ID").ToString
                Dim paramAcTermID As String = dtRow("TERMS").ToString
                Dim paramDocumentReference As String = dtRow("Document Reference").ToString
                Dim paramDocRemark As String = dtRow("Document Remark").ToString
                ' The original invoice number can be replaced by "NA" further down. That replaced
                ' value is what DocumentRemark, AcCusInvoiceMID, the UUID lookup and the match
                ' fields receive.
                Dim paramColNameDocNumOri As String = dtRow("Document Number Orig").ToString
                ' The cell text is converted implicitly to Decimal. A blank cell cannot be
                ' converted and throws before the zero check, so only an explicit 0 is reported as
                ' a skipped document. Every local amount below is the foreign amount times this
                ' rate.
                Dim paramCurrRate As Decimal = dtRow("Currency Rate").ToString


                ' A rate of 0 would turn every local figure below into 0. Exit Try leaves the
                ' method with isSuccess still False and paramError unchanged.
                If paramCurrRate = 0 Then
                    Me.isHasError = True
                    Me.ErrorMsg = "Currency Rate cannot be 0. Import failed."

                    Exit Try
                End If

                Dim isHasEInvoiceBuyerInfo As Boolean = False
                ' dtAcCusInvoiceM stays Nothing when no original invoice matched. The buyer branch
                ' below reads it only when isHasEInvoiceBuyerInfo is True.
                Dim dtAcCusInvoiceM As DataTable = Nothing

                ' The original invoice number decides where the buyer e-invoice data comes from.
                ' If no customer invoice has that number, the number becomes "NA" and the buyer
                ' data is taken from the customer master instead.
                If Not SmartIntegrationLib.IsExists_AcCusInvoiceMID(paramColNameDocNumOri, myDBConnection) Then
                    ' Once it is set to "NA", the number no longer names a real invoice, and the
                    ' match fields near the end of the header are left empty.
                    paramColNameDocNumOri = "NA"
                Else
                    ' The buyer row is looked up only when the invoice exists. A Nothing result
                    ' leaves isHasEInvoiceBuyerInfo False, so the customer master is used.
                    dtAcCusInvoiceM = SmartIntegrationLib.GetAcCusInvoiceM_EInvoiceBuyerInfo(paramColNameDocNumOri, myDBConnection)
                    If dtAcCusInvoiceM IsNot Nothing Then
                        ' An existing invoice with no buyer-info row also falls back to the
                        ' customer master below.
                        isHasEInvoiceBuyerInfo = IIf(dtAcCusInvoiceM.Rows.Count > 0, True, False)
                    End If
                End If

                ' A fresh header and item list are built on every pass, so nothing from a previous
                ' call or pass ends up in this note.
                Dim myAcCusDebitNoteM As New AcCusDebitNoteM
                Dim listAcCusDebitNoteD As New List(Of AcCusDebitNoteD)

                ' These locals refer to the shared settings and client created once in DoSyncData.
                Dim myAcCompanyEInvoiceSetting As SmartCompanySystemSetting = paramCompanySetting
                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                ' The customer is loaded on the field connection. It supplies the currency, the
                ' ship-to address and, when no original invoice data is used, all buyer e-invoice
                ' fields.
                Dim myAcCustomer As New AcCustomer(paramAcCustomerID, Me.myConnection)

                myAcCusDebitNoteM.AcCusDebitNoteMID = paramAcCusDebitNoteMID
                myAcCusDebitNoteM.AcCustomerID = paramAcCustomerID
                myAcCusDebitNoteM.AcLocationID = paramAcLocationID
                myAcCusDebitNoteM.DocumentDate = paramDocumentDate
                myAcCusDebitNoteM.AcTermID = paramAcTermID
                myAcCusDebitNoteM.AcSalesmanID = paramAcSalesmanID
                ' The totals start at 0 and are replaced by item sums once every item is built. A
                ' note that never gets that far is not handed back to the caller.
                myAcCusDebitNoteM.DocumentItemGrossTotal = 0
                myAcCusDebitNoteM.DocumentItemDiscountTotal = 0
                myAcCusDebitNoteM.DocumentItemTotalPrice = 0
                myAcCusDebitNoteM.DocumentDiscountType = String.Empty
                myAcCusDebitNoteM.DocumentDiscountAmount = 0
                myAcCusDebitNoteM.DocumentNetAmount = 0
                myAcCusDebitNoteM.DocumentCentBalance = 0
                myAcCusDebitNoteM.DocumentFinalAmount = 0
                ' The currency comes from the customer record, and the sheet supplies only the
                ' rate.
                myAcCusDebitNoteM.AcCurrencyID = myAcCustomer.AcCurrencyID
                ' The header's CurrencyRate and every item's ItemCurrencyRate hold the same sheet
                ' rate.
                myAcCusDebitNoteM.CurrencyRate = paramCurrRate
                myAcCusDebitNoteM.DocumentLocalItemTotalPrice = 0
                myAcCusDebitNoteM.DocumentLocalDiscountAmount = 0
                myAcCusDebitNoteM.DocumentLocalNetAmount = 0
                myAcCusDebitNoteM.DocumentLocalCentBalance = 0
                myAcCusDebitNoteM.DocumentLocalFinalAmount = 0

                ' A blank original number maps to "NA" as well, so AcCusInvoiceMID is never empty.
                If Not String.IsNullOrEmpty(paramColNameDocNumOri) Then
                    myAcCusDebitNoteM.AcCusInvoiceMID = paramColNameDocNumOri
                Else
                    myAcCusDebitNoteM.AcCusInvoiceMID = "NA"
                End If

                myAcCusDebitNoteM.DocumentReason = String.Empty
                ' RefDocumentNo is filled from the sheet's Document Reference column.
                myAcCusDebitNoteM.RefDocumentNo = paramDocumentReference
                ' DocumentRemark receives the original invoice number, or "NA", not the sheet's
                ' Document Remark column.
                myAcCusDebitNoteM.DocumentRemark = paramColNameDocNumOri
                myAcCusDebitNoteM.ExtraRemark1 = String.Empty
                myAcCusDebitNoteM.ExtraRemark2 = String.Empty
                myAcCusDebitNoteM.ExtraRemark3 = String.Empty
                myAcCusDebitNoteM.ExtraRemark4 = String.Empty
                myAcCusDebitNoteM.DocumentNote = String.Empty
                ' Flag fields on this table use the text "Y" and "N". Every imported note starts
                ' as not cancelled.
                myAcCusDebitNoteM.IsCancel = "N"
                myAcCusDebitNoteM.DocumentYourReference = String.Empty
                myAcCusDebitNoteM.ShipToRemark = String.Empty
                myAcCusDebitNoteM.ShipToShipVia = String.Empty
                ' The ship-to fields are copied from the customer record, not from the sheet.
                myAcCusDebitNoteM.ShipToAddress1 = myAcCustomer.ShipToAddress1
                myAcCusDebitNoteM.ShipToAddress2 = myAcCustomer.ShipToAddress2
                myAcCusDebitNoteM.ShipToAddress3 = myAcCustomer.ShipToAddress3
                myAcCusDebitNoteM.ShipToAddress4 = myAcCustomer.ShipToAddress4
                myAcCusDebitNoteM.ShipToPhone1 = myAcCustomer.ShipToPhone1
                myAcCusDebitNoteM.ShipToPhone2 = myAcCustomer.ShipToPhone2
                myAcCusDebitNoteM.ShipToFax = myAcCustomer.ShipToFax
                myAcCusDebitNoteM.ShipToContact1 = myAcCustomer.ShipToContact1
                myAcCusDebitNoteM.ShipToContact2 = myAcCustomer.ShipToContact2
                myAcCusDebitNoteM.ShipToAttention = myAcCustomer.ShipToAttention
                ' Create and edit values are the same for a new note and use the timestamp taken
                ' at the top of the method.
                myAcCusDebitNoteM.CreateBy = paramCompanyID
                myAcCusDebitNoteM.CreateDate = paramSaveDate
                myAcCusDebitNoteM.EditBy = paramCompanyID
                myAcCusDebitNoteM.EditDate = paramSaveDate
                myAcCusDebitNoteM.Stamp = 0
                myAcCusDebitNoteM.AcCountryID = String.Empty
                ' AcCompanyID on the header and on every item takes Me.AcCompanyID.
                myAcCusDebitNoteM.AcCompanyID = paramMyCompanyID
                ' GST is switched off on the header. The with-GST and without-GST totals below are
                ' 0 only until the item sums replace them.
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
                ' The ledger accounts, department and job come from the company settings and are
                ' the same for every imported note.
                myAcCusDebitNoteM.AccountNoTrade = myAcCompanyEInvoiceSetting.AccountNoTradeDebtorControl
                myAcCusDebitNoteM.AcAccountDepartmentID = myAcCompanyEInvoiceSetting.AcAccountDepartmentID
                myAcCusDebitNoteM.AcAccountJobID = myAcCompanyEInvoiceSetting.AcAccountJobID
                myAcCusDebitNoteM.AccountNoDiscount = myAcCompanyEInvoiceSetting.AccountNoSalesDiscount
                myAcCusDebitNoteM.AccountNoTax = myAcCompanyEInvoiceSetting.AccountNoSalesTax
                ' Cents are not rounded, and DocumentCentBalance stays 0 in the totals set after
                ' the items.
                myAcCusDebitNoteM.IsRoundCent = "N"

                myAcCusDebitNoteM.ExportDeclarationNumber = String.Empty
                myAcCusDebitNoteM.IsEnableSVT = "N"
                myAcCusDebitNoteM.IsEnableSLT = "N"
                myAcCusDebitNoteM.SSTExemptionCertNumber = String.Empty
                myAcCusDebitNoteM.AcShippingMethodID = ""
                ' This is decided by the document date, not by the import date.
                If myAcCompanyEInvoiceSetting.IsEInvoiceMYSEffective(paramDocumentDate) Then
                    myAcCusDebitNoteM.IsEnableEInvoiceMYS = "Y"
                Else
                    myAcCusDebitNoteM.IsEnableEInvoiceMYS = "N"
                End If
                ' Every imported note starts in the "Ready to Submit" flow with empty status
                ' fields. All submission, validation and cancel fields below are set to empty,
                ' zero or Nothing for a new document.
                myAcCusDebitNoteM.AcEInvoiceDocumentFlowID = "Ready to Submit"
                myAcCusDebitNoteM.AcEInvoiceDocumentStatusID = String.Empty
                myAcCusDebitNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty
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
                ' The note is not part of a consolidated e-invoice, so the consolidated number
                ' stays Nothing.
                myAcCusDebitNoteM.IsConsolidatedEInvoice = "N"
                myAcCusDebitNoteM.EInvoiceDocumentNumber_Consolidated = Nothing
                ' The supplier fields all come from the company settings, so every note in the run
                ' carries the same supplier details.
                myAcCusDebitNoteM.EInvoiceRegName_Supplier = myAcCompanyEInvoiceSetting.EInvoiceRegName
                ' This is set again in both buyer branches below, so the saved value always comes
                ' from there.
                myAcCusDebitNoteM.EInvoiceRegName_Buyer = myAcCustomer.EInvoiceRegName
                myAcCusDebitNoteM.EInvoiceRegTIN_Supplier = myAcCompanyEInvoiceSetting.EInvoiceRegTIN
                myAcCusDebitNoteM.EInvoiceRegNumber_Supplier = myAcCompanyEInvoiceSetting.EInvoiceRegNumber
                myAcCusDebitNoteM.EInvoiceSupplierIsMalaysian = myAcCompanyEInvoiceSetting.EInvoiceIsMalaysian
                myAcCusDebitNoteM.EInvoiceSupplierRegType = myAcCompanyEInvoiceSetting.EInvoiceRegType
                myAcCusDebitNoteM.EInvoiceSupplierRegNumber_NRIC = myAcCompanyEInvoiceSetting.EInvoiceRegNumber_NRIC
                myAcCusDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT = myAcCompanyEInvoiceSetting.EInvoiceRegNumber_PASSPORT
                myAcCusDebitNoteM.EInvoiceSupplierRegNumber_BRN = myAcCompanyEInvoiceSetting.EInvoiceRegNumber_BRN
                myAcCusDebitNoteM.EInvoiceSupplierRegNumber_ARMY = myAcCompanyEInvoiceSetting.EInvoiceRegNumber_ARMY
                ' Missing supplier SST and tourism tax numbers are stored as "NA" rather than left
                ' empty. The buyer SST number below follows the same rule.
                If Not String.IsNullOrEmpty(myAcCompanyEInvoiceSetting.EInvoiceRegSSTNumber) Then
                    myAcCusDebitNoteM.EInvoiceRegSSTNumber_Supplier = myAcCompanyEInvoiceSetting.EInvoiceRegSSTNumber
                Else
                    myAcCusDebitNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If

                If Not String.IsNullOrEmpty(myAcCompanyEInvoiceSetting.EInvoiceRegTourismTaxRegNumber) Then
                    myAcCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = myAcCompanyEInvoiceSetting.EInvoiceRegTourismTaxRegNumber
                Else
                    myAcCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If

                myAcCusDebitNoteM.EInvoiceRegEmail_Supplier = myAcCompanyEInvoiceSetting.EInvoiceRegEmail
                myAcCusDebitNoteM.AcEInvoiceSupplierMSICID_Supplier = myAcCompanyEInvoiceSetting.AcEInvoiceSupplierMSICID
                myAcCusDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier = myAcCompanyEInvoiceSetting.EInvoiceRegBusinessActivityDescription
                myAcCusDebitNoteM.EInvoiceAddressLine0_Supplier = myAcCompanyEInvoiceSetting.EInvoiceAddressLine0
                myAcCusDebitNoteM.EInvoiceAddressLine1_Supplier = myAcCompanyEInvoiceSetting.EInvoiceAddressLine1
                myAcCusDebitNoteM.EInvoiceAddressLine2_Supplier = myAcCompanyEInvoiceSetting.EInvoiceAddressLine2
                myAcCusDebitNoteM.EInvoiceAddressPostalZone_Supplier = myAcCompanyEInvoiceSetting.EInvoiceAddressPostalZone
                myAcCusDebitNoteM.EInvoiceAddressCityName_Supplier = myAcCompanyEInvoiceSetting.EInvoiceAddressCityName
                myAcCusDebitNoteM.AcEInvoiceAddressStateID_Supplier = myAcCompanyEInvoiceSetting.AcEInvoiceAddressStateID
                myAcCusDebitNoteM.AcEInvoiceAddressCountryID_Supplier = myAcCompanyEInvoiceSetting.AcEInvoiceAddressCountryID

                ' Buyer fields come from the customer master whenever no buyer row from an
                ' original invoice is available.
                If isHasEInvoiceBuyerInfo = False Then
                    myAcCusDebitNoteM.EInvoiceRegName_Buyer = myAcCustomer.EInvoiceRegName
                    ' When the customer has no TIN, a fixed TIN is used, with registration type
                    ' NRIC and an empty registration number.
                    If String.IsNullOrEmpty(myAcCustomer.EInvoiceRegTIN) Then
                        ' All three fields are set together, so a customer without a TIN never
                        ' keeps its own registration number or type on the note.
                        myAcCusDebitNoteM.EInvoiceRegTIN_Buyer = "EI00000000010"
                        myAcCusDebitNoteM.EInvoiceRegNumber_Buyer = ""
                        myAcCusDebitNoteM.EInvoiceBuyerRegType = "NRIC"
                    Else
                        myAcCusDebitNoteM.EInvoiceRegTIN_Buyer = myAcCustomer.EInvoiceRegTIN
                        myAcCusDebitNoteM.EInvoiceRegNumber_Buyer = myAcCustomer.EInvoiceRegNumber
                        myAcCusDebitNoteM.EInvoiceBuyerRegType = myAcCustomer.EInvoiceRegType
                    End If

                    If Not String.IsNullOrEmpty(myAcCustomer.EInvoiceRegSSTNumber) Then
                        myAcCusDebitNoteM.EInvoiceRegSSTNumber_Buyer = myAcCustomer.EInvoiceRegSSTNumber
                    Else
                        myAcCusDebitNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                    End If

                    ' The remaining buyer details come straight from the customer master,
                    ' whichever way the TIN branch went.
                    myAcCusDebitNoteM.EInvoiceBuyerIsMalaysian = myAcCustomer.EInvoiceIsMalaysian
                    myAcCusDebitNoteM.EInvoiceBuyerRegNumber_NRIC = myAcCustomer.EInvoiceRegNumber_NRIC
                    myAcCusDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT = myAcCustomer.EInvoiceRegNumber_PASSPORT
                    myAcCusDebitNoteM.EInvoiceBuyerRegNumber_BRN = myAcCustomer.EInvoiceRegNumber_BRN
                    myAcCusDebitNoteM.EInvoiceBuyerRegNumber_ARMY = myAcCustomer.EInvoiceRegNumber_ARMY

                    myAcCusDebitNoteM.EInvoiceRegEmail_Buyer = myAcCustomer.EInvoiceRegEmail
                    myAcCusDebitNoteM.EInvoiceAddressLine0_Buyer = myAcCustomer.EInvoiceAddressLine0
                    myAcCusDebitNoteM.EInvoiceAddressLine1_Buyer = myAcCustomer.EInvoiceAddressLine1
                    myAcCusDebitNoteM.EInvoiceAddressLine2_Buyer = myAcCustomer.EInvoiceAddressLine2
                    myAcCusDebitNoteM.EInvoiceAddressPostalZone_Buyer = myAcCustomer.EInvoiceAddressPostalZone
                    myAcCusDebitNoteM.EInvoiceAddressCityName_Buyer = myAcCustomer.EInvoiceAddressCityName
                    myAcCusDebitNoteM.AcEInvoiceAddressStateID_Buyer = myAcCustomer.AcEInvoiceAddressStateID
                    myAcCusDebitNoteM.AcEInvoiceAddressCountryID_Buyer = myAcCustomer.AcEInvoiceAddressCountryID

                    myAcCusDebitNoteM.EInvoiceRegContactNumber_Buyer = myAcCustomer.EInvoiceRegContactNumber
                Else
                    ' Buyer data is copied from the original invoice, so the note carries the same
                    ' buyer fields as that invoice. Only the four registration-number columns
                    ' tolerate NULL. A NULL in any other buyer column makes its assignment throw,
                    ' and the caller then stops the run.
                    Dim myAcCusInvoiceM As DataRow = dtAcCusInvoiceM.Rows(0)

                    ' Each value is assigned from the row object, and Visual Basic converts it to
                    ' the property's type at assignment.
                    myAcCusDebitNoteM.EInvoiceRegName_Buyer = myAcCusInvoiceM("EInvoiceRegName_Buyer")
                    myAcCusDebitNoteM.EInvoiceRegTIN_Buyer = myAcCusInvoiceM("EInvoiceRegTIN_Buyer")
                    myAcCusDebitNoteM.EInvoiceRegNumber_Buyer = myAcCusInvoiceM("EInvoiceRegNumber_Buyer")
                    myAcCusDebitNoteM.EInvoiceBuyerIsMalaysian = myAcCusInvoiceM("EInvoiceBuyerIsMalaysian")
                    myAcCusDebitNoteM.EInvoiceBuyerRegType = myAcCusInvoiceM("EInvoiceBuyerRegType")
                    myAcCusDebitNoteM.EInvoiceBuyerRegNumber_NRIC = If(IsDBNull(myAcCusInvoiceM("EInvoiceBuyerRegNumber_NRIC")), Nothing, myAcCusInvoiceM("EInvoiceBuyerRegNumber_NRIC").ToString())
                    myAcCusDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT = If(IsDBNull(myAcCusInvoiceM("EInvoiceBuyerRegNumber_PASSPORT")), Nothing, myAcCusInvoiceM("EInvoiceBuyerRegNumber_PASSPORT").ToString())
                    myAcCusDebitNoteM.EInvoiceBuyerRegNumber_BRN = If(IsDBNull(myAcCusInvoiceM("EInvoiceBuyerRegNumber_BRN")), Nothing, myAcCusInvoiceM("EInvoiceBuyerRegNumber_BRN").ToString())
                    myAcCusDebitNoteM.EInvoiceBuyerRegNumber_ARMY = If(IsDBNull(myAcCusInvoiceM("EInvoiceBuyerRegNumber_ARMY")), Nothing, myAcCusInvoiceM("EInvoiceBuyerRegNumber_ARMY").ToString())

                    If Not String.IsNullOrEmpty(myAcCusInvoiceM("EInvoiceRegSSTNumber_Buyer")) Then
                        myAcCusDebitNoteM.EInvoiceRegSSTNumber_Buyer = myAcCusInvoiceM("EInvoiceRegSSTNumber_Buyer")
                    Else
                        myAcCusDebitNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                    End If

                    myAcCusDebitNoteM.EInvoiceRegEmail_Buyer = myAcCusInvoiceM("EInvoiceRegEmail_Buyer")
                    myAcCusDebitNoteM.EInvoiceAddressLine0_Buyer = myAcCusInvoiceM("EInvoiceAddressLine0_Buyer")
                    myAcCusDebitNoteM.EInvoiceAddressLine1_Buyer = myAcCusInvoiceM("EInvoiceAddressLine1_Buyer")
                    myAcCusDebitNoteM.EInvoiceAddressLine2_Buyer = myAcCusInvoiceM("EInvoiceAddressLine2_Buyer")
                    myAcCusDebitNoteM.EInvoiceAddressPostalZone_Buyer = myAcCusInvoiceM("EInvoiceAddressPostalZone_Buyer")
                    myAcCusDebitNoteM.EInvoiceAddressCityName_Buyer = myAcCusInvoiceM("EInvoiceAddressCityName_Buyer")
                    myAcCusDebitNoteM.AcEInvoiceAddressStateID_Buyer = myAcCusInvoiceM("AcEInvoiceAddressStateID_Buyer")
                    myAcCusDebitNoteM.AcEInvoiceAddressCountryID_Buyer = myAcCusInvoiceM("AcEInvoiceAddressCountryID_Buyer")
                    myAcCusDebitNoteM.EInvoiceRegContactNumber_Buyer = myAcCusInvoiceM("EInvoiceRegContactNumber_Buyer")
                End If

                ' The e-invoice version is read from the client built once in DoSyncData.
                myAcCusDebitNoteM.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion
                ' The type code is fixed for every imported debit note. EInvoiceDocumentNumber
                ' repeats the note's own number.
                myAcCusDebitNoteM.AcEInvoiceDocumentTypeID = "03"
                myAcCusDebitNoteM.EInvoiceDocumentNumber = myAcCusDebitNoteM.AcCusDebitNoteMID
                ' This is looked up with paramColNameDocNumOri, which is "NA" when no original
                ' invoice was found.
                myAcCusDebitNoteM.EInvoiceValidationUUID_Original = SmartIntegrationLib.GetAcCusInvoiceM_EInvoiceValidationUUID(paramColNameDocNumOri, myDBConnection)
                myAcCusDebitNoteM.EInvoiceCancelReason = String.Empty
                ' EInvoiceDate repeats the document date.
                myAcCusDebitNoteM.EInvoiceDate = paramDocumentDate
                ' The date part comes from the document and the time part from the clock at
                ' import.
                myAcCusDebitNoteM.EInvoiceDateTime = New Date(paramDocumentDate.Year, paramDocumentDate.Month, paramDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                myAcCusDebitNoteM.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency and rate repeat the header's customer currency and sheet
                ' rate.
                myAcCusDebitNoteM.AcEInvoiceCurrencyID = myAcCustomer.AcCurrencyID
                myAcCusDebitNoteM.EInvoiceCurrencyRate = paramCurrRate
                myAcCusDebitNoteM.AcEInvoiceBillingFrequencyID = String.Empty
                myAcCusDebitNoteM.EInvoiceBillingPeriodStartDate = Nothing
                myAcCusDebitNoteM.EInvoiceBillingPeriodEndDate = Nothing
                ' The document-level tax type is fixed and matches the item-level code set below.
                myAcCusDebitNoteM.AcEInvoiceItemTaxTypeID_Document = "06"
                ' The per-tax-type figures stay 0 here and are set again, still to 0, after the
                ' items are built.
                myAcCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myAcCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing
                myAcCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' These e-invoice totals are placeholders. After the items are summed, the tax,
                ' net, excluding-tax, including-tax, discount and payable totals are replaced,
                ' while the fee charge and rounding amounts are set to 0 again.
                myAcCusDebitNoteM.EInvoiceTotalExcludingTax = 0
                myAcCusDebitNoteM.EInvoiceTotalIncludingTax = 0
                myAcCusDebitNoteM.EInvoiceTotalNetAmount = 0
                myAcCusDebitNoteM.EInvoiceTotalDiscountValue = 0
                myAcCusDebitNoteM.EInvoiceTotalFeeChargeAmount = 0
                myAcCusDebitNoteM.EInvoiceTotalTaxAmount = 0
                myAcCusDebitNoteM.EInvoiceTotalPayableAmount = 0
                myAcCusDebitNoteM.EInvoiceRoundingAmount = 0
                myAcCusDebitNoteM.AcEInvoicePaymentModeID = String.Empty
                myAcCusDebitNoteM.EInvoiceSupplierBankAccountNumber = String.Empty
                myAcCusDebitNoteM.EInvoicePaymentTerms = String.Empty
                myAcCusDebitNoteM.EInvoicePrePaymentAmount = 0
                myAcCusDebitNoteM.EInvoicePrePaymentDate = Nothing
                myAcCusDebitNoteM.EInvoicePrePaymentDateTime = Nothing
                myAcCusDebitNoteM.EInvoicePrePaymentReferenceNumber = Nothing
                myAcCusDebitNoteM.EInvoiceBillReferenceNumber = Nothing
                ' No separate shipping recipient is recorded. Billing is marked the same as
                ' shipping, and every recipient field is empty apart from the fixed "Y" and "BRN"
                ' defaults.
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
                myAcCusDebitNoteM.EInvoiceCustomsFormReferenceNumber = String.Empty
                myAcCusDebitNoteM.EInvoiceIncoterms = String.Empty
                myAcCusDebitNoteM.EInvoiceFreeTradeAgreement = String.Empty
                myAcCusDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myAcCusDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                ' No additional discount, fee or other charges are added, so none of them enter
                ' the totals.
                myAcCusDebitNoteM.EInvoiceAdditionalDiscountAmount = 0
                myAcCusDebitNoteM.EInvoiceAdditionalFeeAmount = 0
                myAcCusDebitNoteM.EInvoiceOtherChargesIsEnabled = "N"
                myAcCusDebitNoteM.EInvoiceOtherChargesAmount = 0
                myAcCusDebitNoteM.EInvoiceOtherChargesReason = String.Empty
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
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal = 0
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
                ' The process fields are blank as well, and EInvoiceProcessStamp starts at 0.
                myAcCusDebitNoteM.EInvoiceProcessStamp = 0
                myAcCusDebitNoteM.EInvoiceProcessName = String.Empty
                myAcCusDebitNoteM.EInvoiceProcessBy = String.Empty
                myAcCusDebitNoteM.EInvoiceProcessStartDate = Nothing
                myAcCusDebitNoteM.EInvoiceProcessEndDate = Nothing
                myAcCusDebitNoteM.EInvoiceProcessLog = String.Empty
                myAcCusDebitNoteM.EInvoiceSEPSelfServiceUrl = String.Empty
                ' Matching to the customer invoice is filled only when an original invoice was
                ' found. Otherwise the three match fields stay empty.
                If paramColNameDocNumOri.ToString = "NA" Then
                    myAcCusDebitNoteM.EInvoiceMatchType = String.Empty
                    myAcCusDebitNoteM.EInvoiceMatchDocumentNo = String.Empty
                    myAcCusDebitNoteM.EInvoiceMatchReferenceNumber = String.Empty
                Else
                    ' The match fields name the original invoice, with type "Customer Invoice" and
                    ' its number in both the document and reference fields.
                    myAcCusDebitNoteM.EInvoiceMatchType = "Customer Invoice"
                    myAcCusDebitNoteM.EInvoiceMatchDocumentNo = paramColNameDocNumOri.ToString
                    myAcCusDebitNoteM.EInvoiceMatchReferenceNumber = paramColNameDocNumOri.ToString
                End If

                Dim myItemNo As Integer = 0
                ' Items are numbered 1, 2, 3 in sheet order, and ItemNo and ItemDisplaySeq always
                ' hold the same value.
                For Each dtDetailRow As DataRow In paramCusDebitNoteD.Rows
                    myItemNo = myItemNo + 1

                    ' ToString on each cell turns DBNull into an empty string, so these text
                    ' values are never Nothing. That is why the length checks further down can run
                    ' without a Nothing check.
                    Dim paramStockID As String = dtDetailRow("Stock ID").ToString
                    Dim paramStockUOMID As String = dtDetailRow("UOM ID").ToString
                    Dim paramItemRemark1 As String = dtDetailRow("Item Remark 1").ToString
                    Dim paramItemQuantity As Decimal = 0
                    Dim paramItemUnitPrice As Decimal = 0
                    Dim paramItemDiscountAmount As Decimal = 0
                    Dim paramItemDiscountPercent As String = dtDetailRow("Discount").ToString
                    Dim paramIsGSTInclusive As String = "N"

                    Dim paramClassification As String = dtDetailRow("Classification").ToString
                    ' The Tax cell is used as the AcTax lookup key and is later stored unchanged
                    ' as AcTaxID.
                    Dim paramTaxAcTaxID As String = dtDetailRow("Tax").ToString

                    Dim paramTaxInclusive As Integer = 0
                    Dim paramTaxAmt As Decimal = 0
                    Dim paramItemGSTPercent As Decimal = 0

                    ' There is one AcTax lookup per item row, on the field connection. The data
                    ' adapter opens and closes the connection itself.
                    Dim dtTax As New DataTable
                    ' The tax code enters the query through SymeTra.SetParameter rather than being
                    ' pasted into the SQL text.
                    Dim SQLcode As String = "SELECT TaxPercent FROM AcTax WHERE AcTaxID=@AcTaxID#s"
                    Dim SQLCommand As New SymeTra(SQLcode)
                    SQLCommand.SetParameter("AcTaxID", paramTaxAcTaxID, True)
                    ' The Using block disposes the adapter after each lookup, and a new adapter is
                    ' built for each item row.
                    Using da As New SqlClient.SqlDataAdapter(SQLCommand.GenerateScript(False), myConnection)
                        da.Fill(dtTax)
                        Application.DoEvents()
                    End Using

                    ' An unknown tax code abandons the whole document, not just this item. Items
                    ' already built are discarded, because the lists are handed back only after
                    ' the loop finishes.
                    If dtTax.Rows.Count = 0 Then
                        Me.isHasError = True
                        Me.ErrorMsg = "Tax Type not found in DB, Import failed."

                        ' Exit Try jumps past the header loop as well, straight to the Return with
                        ' isSuccess still False.
                        Exit Try
                    Else
                        ' The percent feeds only the unit, gross and discount figures with tax.
                        ' The tax amount itself comes from the sheet's TaxAmt.
                        paramItemGSTPercent = dtTax.Rows(0)("TaxPercent")
                    End If

                    If Not String.IsNullOrEmpty(dtDetailRow("Quantity").ToString) Then
                        ' Quantity, unit price and discount follow the same blank-means-0 rule as
                        ' the logging pass in DoSyncData.
                        paramItemQuantity = Convert.ToDecimal(dtDetailRow("Quantity"))
                    End If

                    If Not String.IsNullOrEmpty(dtDetailRow("Unit Price").ToString) Then
                        paramItemUnitPrice = Convert.ToDecimal(dtDetailRow("Unit Price"))
                    End If

                    ' The Discount column is an amount, not a percent. Its text is also stored in
                    ' ItemDiscountType.
                    If Not String.IsNullOrEmpty(dtDetailRow("Discount").ToString) Then
                        paramItemDiscountAmount = Convert.ToDecimal(dtDetailRow("Discount"))
                    End If

                    If Not String.IsNullOrEmpty(dtDetailRow("TaxInclusive").ToString) Then
                        paramTaxInclusive = Convert.ToInt32(dtDetailRow("TaxInclusive"))
                    End If

                    ' Only 0 or a blank cell means exclusive, and any other number gives "Y". The
                    ' flag is stored as given, and no price is adjusted for it.
                    If paramTaxInclusive = 0 Then
                        paramIsGSTInclusive = "N"
                    Else
                        paramIsGSTInclusive = "Y"
                    End If


                    If Not String.IsNullOrEmpty(dtDetailRow("TaxAmt").ToString) Then
                        paramTaxAmt = Convert.ToDecimal(dtDetailRow("TaxAmt"))
                    End If

                    Dim myAcCusDebitNoteD As New AcCusDebitNoteD
                    ' Each item gets a new GUID key, so the key differs on every import of the
                    ' same row.
                    myAcCusDebitNoteD.AcCusDebitNoteDID = Guid.NewGuid.ToString
                    ' Each item points to its header through the header number.
                    myAcCusDebitNoteD.AcCusDebitNoteMID = myAcCusDebitNoteM.AcCusDebitNoteMID
                    myAcCusDebitNoteD.ItemNo = myItemNo
                    myAcCusDebitNoteD.ItemDisplaySeq = myItemNo
                    myAcCusDebitNoteD.AcCompanyID = paramMyCompanyID
                    myAcCusDebitNoteD.AcStockID = paramStockID
                    myAcCusDebitNoteD.AcStockUOMID = paramStockUOMID
                    myAcCusDebitNoteD.ItemUnitPrice = paramItemUnitPrice
                    myAcCusDebitNoteD.ItemQuantity = paramItemQuantity
                    ' Worked figures for one item with quantity 2, unit price 50, discount 10 and
                    ' currency rate 4.5: gross 100, total price 90, local gross 450, local
                    ' discount 45, local total 405.
                    myAcCusDebitNoteD.ItemGrossTotal = paramItemUnitPrice * paramItemQuantity
                    ' ItemDiscountType holds the discount amount as text, for example "10" for a
                    ' discount read as 10.
                    myAcCusDebitNoteD.ItemDiscountType = paramItemDiscountAmount.ToString
                    myAcCusDebitNoteD.ItemDiscountAmount = paramItemDiscountAmount
                    ' The total price is the gross minus the discount amount. A discount larger
                    ' than the gross gives a negative total, and nothing here stops it.
                    myAcCusDebitNoteD.ItemTotalPrice = myAcCusDebitNoteD.ItemGrossTotal - myAcCusDebitNoteD.ItemDiscountAmount
                    myAcCusDebitNoteD.ItemCurrencyRate = paramCurrRate
                    myAcCusDebitNoteD.ItemLocalGrossTotal = myAcCusDebitNoteD.ItemGrossTotal * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalDiscountAmount = myAcCusDebitNoteD.ItemDiscountAmount * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalTotalPrice = myAcCusDebitNoteD.ItemTotalPrice * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemRemark1 = paramItemRemark1
                    myAcCusDebitNoteD.ItemRemark2 = String.Empty
                    ' Item-level matching is not used here. The header carries the link to the
                    ' original invoice.
                    myAcCusDebitNoteD.MatchIsActive = "N"

                    myAcCusDebitNoteD.MatchType = String.Empty
                    myAcCusDebitNoteD.MatchDocumentNo = String.Empty
                    myAcCusDebitNoteD.MatchItemNo = 0
                    myAcCusDebitNoteD.CreateBy = paramCompanyID
                    myAcCusDebitNoteD.CreateDate = paramSaveDate
                    myAcCusDebitNoteD.EditBy = paramCompanyID
                    myAcCusDebitNoteD.EditDate = paramSaveDate
                    myAcCusDebitNoteD.Stamp = 0

                    myAcCusDebitNoteD.AcTaxID = paramTaxAcTaxID
                    myAcCusDebitNoteD.ItemIsGSTInclusive = paramIsGSTInclusive
                    myAcCusDebitNoteD.ItemIsCapitalGoods = "N"
                    ' ItemGSTPercent is stored as 0 whatever percent AcTax returned, and
                    ' EInvoiceItemTaxRate copies that 0 below.
                    myAcCusDebitNoteD.ItemGSTPercent = 0

                    ' The price as entered equals the sheet's unit price.
                    myAcCusDebitNoteD.ItemUnitPriceInput = myAcCusDebitNoteD.ItemUnitPrice
                    ' With a 6 percent tax code: unit price with tax 53, gross with tax 106,
                    ' discount with tax 10.6. These three use the AcTax percent, while the totals
                    ' with tax below use the sheet's TaxAmt.
                    myAcCusDebitNoteD.ItemUnitPriceWithGST = myAcCusDebitNoteD.ItemUnitPrice + (paramItemUnitPrice * paramItemGSTPercent / 100)
                    myAcCusDebitNoteD.ItemUnitPriceWithoutGST = myAcCusDebitNoteD.ItemUnitPrice

                    myAcCusDebitNoteD.ItemGrossTotalWithGST = myAcCusDebitNoteD.ItemGrossTotal + (myAcCusDebitNoteD.ItemGrossTotal * paramItemGSTPercent / 100)
                    myAcCusDebitNoteD.ItemGrossTotalWithoutGST = myAcCusDebitNoteD.ItemGrossTotal
                    myAcCusDebitNoteD.ItemDiscountAmountWithGST = myAcCusDebitNoteD.ItemDiscountAmount + (myAcCusDebitNoteD.ItemDiscountAmount * paramItemGSTPercent / 100)
                    myAcCusDebitNoteD.ItemDiscountAmountWithoutGST = myAcCusDebitNoteD.ItemDiscountAmount
                    ' With TaxAmt 5.40 from the sheet: total with tax 95.40, local tax 24.30,
                    ' local total with tax 429.30. The sheet's Amount column is only logged. Item
                    ' totals are recomputed from quantity, unit price and discount.
                    myAcCusDebitNoteD.ItemTotalPriceWithGST = myAcCusDebitNoteD.ItemTotalPrice + paramTaxAmt
                    myAcCusDebitNoteD.ItemTotalPriceWithoutGST = myAcCusDebitNoteD.ItemTotalPrice
                    myAcCusDebitNoteD.ItemGSTAmount = paramTaxAmt
                    myAcCusDebitNoteD.ItemLocalGSTAmount = paramTaxAmt * myAcCusDebitNoteD.ItemCurrencyRate
                    ' Local figures with tax in the running example: gross 106 × 4.5 = 477,
                    ' discount 10.6 × 4.5 = 47.7, and total without tax 90 × 4.5 = 405.
                    myAcCusDebitNoteD.ItemLocalGrossTotalWithGST = myAcCusDebitNoteD.ItemGrossTotalWithGST * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalGrossTotalWithoutGST = myAcCusDebitNoteD.ItemGrossTotalWithoutGST * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalDiscountAmountWithGST = myAcCusDebitNoteD.ItemDiscountAmountWithGST * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalDiscountAmountWithoutGST = myAcCusDebitNoteD.ItemDiscountAmountWithoutGST * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalTotalPriceWithGST = myAcCusDebitNoteD.ItemTotalPriceWithGST * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalTotalPriceWithoutGST = myAcCusDebitNoteD.ItemTotalPriceWithoutGST * myAcCusDebitNoteD.ItemCurrencyRate

                    ' The item sales and tax accounts come from the company settings, not from the
                    ' stock item.
                    myAcCusDebitNoteD.AccountNoItem = myAcCompanyEInvoiceSetting.AccountNoSales
                    myAcCusDebitNoteD.AccountNoGST = myAcCompanyEInvoiceSetting.AccountNoGSTOutputControl

                    myAcCusDebitNoteD.AcAccountDepartmentID = myAcCompanyEInvoiceSetting.AcAccountDepartmentID
                    myAcCusDebitNoteD.AcAccountJobID = myAcCompanyEInvoiceSetting.AcAccountJobID
                    myAcCusDebitNoteD.AcTariffID = String.Empty
                    myAcCusDebitNoteD.StockBarcode = String.Empty
                    myAcCusDebitNoteD.ItemRemark3 = String.Empty
                    ' The Classification cell is stored unchanged as the item's e-invoice
                    ' classification.
                    myAcCusDebitNoteD.AcEInvoiceItemClassificationID = paramClassification
                    ' Descriptions longer than 300 characters are cut to the first 300 rather than
                    ' rejected.
                    If myAcCusDebitNoteD.ItemRemark1.Length <= 300 Then
                        myAcCusDebitNoteD.EInvoiceItemDescription = myAcCusDebitNoteD.ItemRemark1
                    Else
                        myAcCusDebitNoteD.EInvoiceItemDescription = myAcCusDebitNoteD.ItemRemark1.Substring(0, 300)
                    End If
                    ' The e-invoice unit price is the price before tax, 50 in the example.
                    myAcCusDebitNoteD.EInvoiceItemUnitPrice = myAcCusDebitNoteD.ItemUnitPriceWithoutGST
                    myAcCusDebitNoteD.AcEInvoiceItemTaxTypeID = "06"
                    myAcCusDebitNoteD.EInvoiceItemTaxRate = myAcCusDebitNoteD.ItemGSTPercent
                    ' The e-invoice tax amount is the sheet's TaxAmt again, 5.40 in the example.
                    myAcCusDebitNoteD.EInvoiceItemTaxAmount = myAcCusDebitNoteD.ItemGSTAmount
                    myAcCusDebitNoteD.EInvoiceItemTaxExemptionDetails = String.Empty
                    myAcCusDebitNoteD.EInvoiceItemAmountExemptedFromTax = 0
                    ' The subtotal is the gross before discount, 100 in the example. The total
                    ' excluding tax is after discount, 90.
                    myAcCusDebitNoteD.EInvoiceItemSubTotal = myAcCusDebitNoteD.ItemGrossTotalWithoutGST
                    myAcCusDebitNoteD.EInvoiceItemTotalExcludingTax = myAcCusDebitNoteD.ItemTotalPriceWithoutGST
                    myAcCusDebitNoteD.EInvoiceItemQuantity = myAcCusDebitNoteD.ItemQuantity
                    ' Units longer than 5 characters are cut to the first 5.
                    If myAcCusDebitNoteD.AcStockUOMID.Length <= 5 Then
                        myAcCusDebitNoteD.EInvoiceItemMeasurement = myAcCusDebitNoteD.AcStockUOMID
                    Else
                        myAcCusDebitNoteD.EInvoiceItemMeasurement = myAcCusDebitNoteD.AcStockUOMID.Substring(0, 5)
                    End If
                    myAcCusDebitNoteD.EInvoiceItemDiscountRate = 0
                    ' The discount is passed as an amount with a 0 rate.
                    myAcCusDebitNoteD.EInvoiceItemDiscountAmount = myAcCusDebitNoteD.ItemDiscountAmount
                    myAcCusDebitNoteD.EInvoiceItemFeeChargeRate = 0
                    myAcCusDebitNoteD.EInvoiceItemFeeChargeAmount = 0
                    myAcCusDebitNoteD.EInvoiceItemProductTariffCode = String.Empty
                    myAcCusDebitNoteD.AcEInvoiceItemOriginCountryID = String.Empty

                    ' Only fully built items reach the list. An Exit Try on a later item drops the
                    ' list with the items already in it.
                    listAcCusDebitNoteD.Add(myAcCusDebitNoteD)
                Next

                ' Header totals are plain sums of the item figures. With two items at total price
                ' 90 and 60 and tax 5.40 and 3.60: item total price 150, net and final amount 159,
                ' tax 9.
                myAcCusDebitNoteM.DocumentItemGrossTotal = listAcCusDebitNoteD.Sum(Function(x) x.ItemGrossTotal)
                myAcCusDebitNoteM.DocumentItemDiscountTotal = listAcCusDebitNoteD.Sum(Function(x) x.ItemDiscountAmount)
                myAcCusDebitNoteM.DocumentItemTotalPrice = listAcCusDebitNoteD.Sum(Function(x) x.ItemTotalPrice)
                myAcCusDebitNoteM.DocumentDiscountType = String.Empty
                ' There is no document-level discount. DocumentDiscountAmount stays 0, so
                ' EInvoiceTotalExcludingTax equals the item total without tax.
                myAcCusDebitNoteM.DocumentDiscountAmount = 0
                ' The net amount sums the item totals with tax. Those come from the sheet's
                ' TaxAmt, not from the AcTax percent.
                myAcCusDebitNoteM.DocumentNetAmount = listAcCusDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcCusDebitNoteM.DocumentCentBalance = 0
                ' With no cent balance, the final amount equals the net amount.
                myAcCusDebitNoteM.DocumentFinalAmount = myAcCusDebitNoteM.DocumentNetAmount
                ' In the two-item example at rate 4.5, the local item total price is 150 × 4.5 =
                ' 675.
                myAcCusDebitNoteM.DocumentLocalItemTotalPrice = listAcCusDebitNoteD.Sum(Function(x) x.ItemLocalTotalPrice)
                myAcCusDebitNoteM.DocumentLocalDiscountAmount = 0
                ' The local net is the foreign net times the rate, 159 × 4.5 = 715.5, rather than
                ' a sum of the items' local figures.
                myAcCusDebitNoteM.DocumentLocalNetAmount = myAcCusDebitNoteM.DocumentNetAmount * paramCurrRate
                myAcCusDebitNoteM.DocumentLocalCentBalance = 0
                myAcCusDebitNoteM.DocumentLocalFinalAmount = myAcCusDebitNoteM.DocumentLocalNetAmount
                ' The remaining with-GST and without-GST header totals are plain sums of the
                ' matching item fields.
                myAcCusDebitNoteM.DocumentItemGrossTotalWithGST = listAcCusDebitNoteD.Sum(Function(x) x.ItemGrossTotalWithGST)
                myAcCusDebitNoteM.DocumentItemGrossTotalWithoutGST = listAcCusDebitNoteD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                myAcCusDebitNoteM.DocumentItemDiscountAmountWithGST = listAcCusDebitNoteD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                myAcCusDebitNoteM.DocumentItemDiscountAmountWithoutGST = listAcCusDebitNoteD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                myAcCusDebitNoteM.DocumentItemTotalPriceWithGST = listAcCusDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST = listAcCusDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                myAcCusDebitNoteM.DocumentItemGSTAmount = listAcCusDebitNoteD.Sum(Function(x) x.ItemGSTAmount)
                myAcCusDebitNoteM.DocumentItemLocalGSTAmount = listAcCusDebitNoteD.Sum(Function(x) x.ItemLocalGSTAmount)
                myAcCusDebitNoteM.DocumentLocalItemGrossTotal = listAcCusDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotal)
                myAcCusDebitNoteM.DocumentLocalItemGrossTotalWithGST = listAcCusDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                myAcCusDebitNoteM.DocumentLocalItemGrossTotalWithoutGST = listAcCusDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                myAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithGST = listAcCusDebitNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                myAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST = listAcCusDebitNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                myAcCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myAcCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myAcCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' The e-invoice total discount is the summed item discount, 10 in the one-item
                ' example.
                myAcCusDebitNoteM.EInvoiceTotalDiscountValue = myAcCusDebitNoteM.DocumentItemDiscountAmountWithoutGST
                myAcCusDebitNoteM.EInvoiceTotalFeeChargeAmount = 0
                myAcCusDebitNoteM.EInvoiceRoundingAmount = 0
                ' The e-invoice totals follow the same sums. In the example above: excluding tax
                ' 150, including tax 159, payable 159.
                myAcCusDebitNoteM.EInvoiceTotalTaxAmount = myAcCusDebitNoteM.DocumentItemGSTAmount
                ' The net and excluding-tax totals both equal the item total without tax, 150 in
                ' the two-item example.
                myAcCusDebitNoteM.EInvoiceTotalNetAmount = myAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST
                myAcCusDebitNoteM.EInvoiceTotalExcludingTax = myAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST - myAcCusDebitNoteM.DocumentDiscountAmount
                myAcCusDebitNoteM.EInvoiceTotalIncludingTax = myAcCusDebitNoteM.EInvoiceTotalExcludingTax + myAcCusDebitNoteM.DocumentItemGSTAmount
                myAcCusDebitNoteM.EInvoiceTotalPayableAmount = myAcCusDebitNoteM.DocumentFinalAmount

                ' This is reached only when every item found its tax code, and it is the only
                ' place the ByRef outputs change.
                paramAcCusDebitNoteM = myAcCusDebitNoteM

                paramAcCusDebitNoteD = listAcCusDebitNoteD

            Next

            ' When the header table has no rows, the loop does not run and True comes back with
            ' the caller's objects unchanged.
            isSuccess = True
        Catch ex As Exception

            ' Only the message is returned. DoSyncData throws it again, which ends the run.
            paramError = ex.Message
            isSuccess = False
        End Try

        Return isSuccess


    End Function

    ''' <summary>
    ''' Inserts one header row and its item rows. Returns False with the exception message on any
    ''' failure.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusDebitNoteM As AcCusDebitNoteM,
                                      ByRef paramMyAcCusDebitNoteD As List(Of AcCusDebitNoteD),
                                      ByRef paramError As String,
                                      ByRef paramAcCusDebitNoteMFromExcel As DataTable) As Boolean
        Dim isSuccess As Boolean = False

        Try
            ' "WHERE 1 = 2" returns no rows but loads the table schema. NewRow then has every
            ' column, and SqlCommandBuilder can build the INSERT commands that Update uses.
            Dim myCusDebitNoteM As String = "SELECT * FROM AcCusDebitNoteM WHERE 1 = 2"
            Dim myCusDebitNoteD As String = "SELECT * FROM AcCusDebitNoteD WHERE 1 = 2"

            ' This local connection hides the field of the same name. The inserts therefore run on
            ' a connection made only for this note, which is closed when the block ends.
            Using myConnection As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
                Dim mySQLAdapterM As New SqlClient.SqlDataAdapter(myCusDebitNoteM, myConnection)
                ' Each builder is tied to its adapter and supplies the INSERT command that is
                ' fetched just before Update.
                Dim mySQLDoCmdA1 As New SqlClient.SqlCommandBuilder(mySQLAdapterM)

                Dim mySQLAdapterD As New SqlClient.SqlDataAdapter(myCusDebitNoteD, myConnection)
                Dim mySQLDoCmdA2 As New SqlClient.SqlCommandBuilder(mySQLAdapterD)

                Dim dtCusDebitNoteM As New DataTable("AcCusDebitNoteM")
                Dim dtCusDebitNoteD As New DataTable("AcCusDebitNoteD")

                ' Fill opens and closes the connection itself, so no explicit Open is needed here.
                mySQLAdapterM.Fill(dtCusDebitNoteM)
                mySQLAdapterD.Fill(dtCusDebitNoteD)

                ' NewRow gives a row with the table's columns but does not add it to the table. It
                ' is added only after every field is set.
                Dim rowCusDebitNoteM As DataRow = dtCusDebitNoteM.NewRow
                ' Columns are set by name. A name the table lacks throws an ArgumentException,
                ' which makes the method return False and stops the run.
                rowCusDebitNoteM("AcCusDebitNoteMID") = paramMyAcCusDebitNoteM.AcCusDebitNoteMID
                rowCusDebitNoteM("AcCustomerID") = paramMyAcCusDebitNoteM.AcCustomerID
                rowCusDebitNoteM("AcLocationID") = paramMyAcCusDebitNoteM.AcLocationID
                rowCusDebitNoteM("DocumentDate") = paramMyAcCusDebitNoteM.DocumentDate
                ' An empty term is stored as "CASH" and an empty salesman as "NA".
                rowCusDebitNoteM("AcTermID") = IIf(String.IsNullOrEmpty(paramMyAcCusDebitNoteM.AcTermID), "CASH", paramMyAcCusDebitNoteM.AcTermID)
                rowCusDebitNoteM("AcSalesmanID") = IIf(String.IsNullOrEmpty(paramMyAcCusDebitNoteM.AcSalesmanID), "NA", paramMyAcCusDebitNoteM.AcSalesmanID)
                ' The totals are copied exactly as DoCalculate computed them; nothing is
                ' recalculated here.
                rowCusDebitNoteM("DocumentItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentItemGrossTotal
                rowCusDebitNoteM("DocumentItemDiscountTotal") = paramMyAcCusDebitNoteM.DocumentItemDiscountTotal
                rowCusDebitNoteM("DocumentItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentItemTotalPrice
                rowCusDebitNoteM("DocumentDiscountType") = paramMyAcCusDebitNoteM.DocumentDiscountType
                rowCusDebitNoteM("DocumentDiscountAmount") = paramMyAcCusDebitNoteM.DocumentDiscountAmount
                rowCusDebitNoteM("DocumentNetAmount") = paramMyAcCusDebitNoteM.DocumentNetAmount
                rowCusDebitNoteM("DocumentCentBalance") = paramMyAcCusDebitNoteM.DocumentCentBalance
                rowCusDebitNoteM("DocumentFinalAmount") = paramMyAcCusDebitNoteM.DocumentFinalAmount
                rowCusDebitNoteM("AcCurrencyID") = paramMyAcCusDebitNoteM.AcCurrencyID
                rowCusDebitNoteM("CurrencyRate") = paramMyAcCusDebitNoteM.CurrencyRate
                rowCusDebitNoteM("DocumentLocalItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentLocalItemTotalPrice
                rowCusDebitNoteM("DocumentLocalDiscountAmount") = paramMyAcCusDebitNoteM.DocumentLocalDiscountAmount
                rowCusDebitNoteM("DocumentLocalNetAmount") = paramMyAcCusDebitNoteM.DocumentLocalNetAmount
                rowCusDebitNoteM("DocumentLocalCentBalance") = paramMyAcCusDebitNoteM.DocumentLocalCentBalance
                rowCusDebitNoteM("DocumentLocalFinalAmount") = paramMyAcCusDebitNoteM.DocumentLocalFinalAmount
                ' AcCusInvoiceMID holds either the original invoice number or "NA".
                rowCusDebitNoteM("AcCusInvoiceMID") = paramMyAcCusDebitNoteM.AcCusInvoiceMID
                rowCusDebitNoteM("DocumentReason") = paramMyAcCusDebitNoteM.DocumentReason
                rowCusDebitNoteM("RefDocumentNo") = paramMyAcCusDebitNoteM.RefDocumentNo
                rowCusDebitNoteM("DocumentRemark") = paramMyAcCusDebitNoteM.DocumentRemark
                rowCusDebitNoteM("ExtraRemark1") = paramMyAcCusDebitNoteM.ExtraRemark1
                rowCusDebitNoteM("ExtraRemark2") = paramMyAcCusDebitNoteM.ExtraRemark2
                rowCusDebitNoteM("ExtraRemark3") = paramMyAcCusDebitNoteM.ExtraRemark3
                rowCusDebitNoteM("ExtraRemark4") = paramMyAcCusDebitNoteM.ExtraRemark4
                rowCusDebitNoteM("DocumentNote") = paramMyAcCusDebitNoteM.DocumentNote
                rowCusDebitNoteM("IsCancel") = paramMyAcCusDebitNoteM.IsCancel
                rowCusDebitNoteM("DocumentYourReference") = paramMyAcCusDebitNoteM.DocumentYourReference
                rowCusDebitNoteM("ShipToRemark") = paramMyAcCusDebitNoteM.ShipToRemark
                rowCusDebitNoteM("ShipToShipVia") = paramMyAcCusDebitNoteM.ShipToShipVia
                rowCusDebitNoteM("ShipToAddress1") = paramMyAcCusDebitNoteM.ShipToAddress1
                rowCusDebitNoteM("ShipToAddress2") = paramMyAcCusDebitNoteM.ShipToAddress2
                rowCusDebitNoteM("ShipToAddress3") = paramMyAcCusDebitNoteM.ShipToAddress3
                rowCusDebitNoteM("ShipToAddress4") = paramMyAcCusDebitNoteM.ShipToAddress4
                rowCusDebitNoteM("ShipToPhone1") = paramMyAcCusDebitNoteM.ShipToPhone1
                rowCusDebitNoteM("ShipToPhone2") = paramMyAcCusDebitNoteM.ShipToPhone2
                rowCusDebitNoteM("ShipToFax") = paramMyAcCusDebitNoteM.ShipToFax
                rowCusDebitNoteM("ShipToContact1") = paramMyAcCusDebitNoteM.ShipToContact1
                rowCusDebitNoteM("ShipToContact2") = paramMyAcCusDebitNoteM.ShipToContact2
                rowCusDebitNoteM("ShipToAttention") = paramMyAcCusDebitNoteM.ShipToAttention
                rowCusDebitNoteM("CreateBy") = paramMyAcCusDebitNoteM.CreateBy
                rowCusDebitNoteM("CreateDate") = paramMyAcCusDebitNoteM.CreateDate
                rowCusDebitNoteM("EditBy") = paramMyAcCusDebitNoteM.EditBy
                rowCusDebitNoteM("EditDate") = paramMyAcCusDebitNoteM.EditDate
                rowCusDebitNoteM("Stamp") = paramMyAcCusDebitNoteM.Stamp
                rowCusDebitNoteM("AcCountryID") = paramMyAcCusDebitNoteM.AcCountryID
                rowCusDebitNoteM("AcCompanyID") = paramMyAcCusDebitNoteM.AcCompanyID
                rowCusDebitNoteM("IsEnableGST") = paramMyAcCusDebitNoteM.IsEnableGST
                rowCusDebitNoteM("DocumentItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithGST
                rowCusDebitNoteM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithoutGST
                rowCusDebitNoteM("DocumentItemDiscountAmountWithGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithGST
                rowCusDebitNoteM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithoutGST
                rowCusDebitNoteM("DocumentItemTotalPriceWithGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithGST
                rowCusDebitNoteM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST
                rowCusDebitNoteM("DocumentItemGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemGSTAmount
                rowCusDebitNoteM("DocumentItemLocalGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemLocalGSTAmount
                rowCusDebitNoteM("DocumentLocalItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotal
                rowCusDebitNoteM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithGST
                rowCusDebitNoteM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithoutGST
                rowCusDebitNoteM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithGST
                rowCusDebitNoteM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST
                ' The ledger accounts, department and job are copied from the model, which took
                ' them from the company settings.
                rowCusDebitNoteM("AccountNoTrade") = paramMyAcCusDebitNoteM.AccountNoTrade
                rowCusDebitNoteM("AcAccountDepartmentID") = paramMyAcCusDebitNoteM.AcAccountDepartmentID
                rowCusDebitNoteM("AcAccountJobID") = paramMyAcCusDebitNoteM.AcAccountJobID
                rowCusDebitNoteM("AccountNoDiscount") = paramMyAcCusDebitNoteM.AccountNoDiscount
                rowCusDebitNoteM("AccountNoTax") = paramMyAcCusDebitNoteM.AccountNoTax
                rowCusDebitNoteM("IsRoundCent") = paramMyAcCusDebitNoteM.IsRoundCent
                rowCusDebitNoteM("ExportDeclarationNumber") = paramMyAcCusDebitNoteM.ExportDeclarationNumber
                rowCusDebitNoteM("IsEnableSVT") = paramMyAcCusDebitNoteM.IsEnableSVT
                rowCusDebitNoteM("IsEnableSLT") = paramMyAcCusDebitNoteM.IsEnableSLT
                rowCusDebitNoteM("SSTExemptionCertNumber") = paramMyAcCusDebitNoteM.SSTExemptionCertNumber
                rowCusDebitNoteM("AcShippingMethodID") = paramMyAcCusDebitNoteM.AcShippingMethodID
                rowCusDebitNoteM("IsEnableEInvoiceMYS") = paramMyAcCusDebitNoteM.IsEnableEInvoiceMYS
                rowCusDebitNoteM("AcEInvoiceDocumentFlowID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentFlowID
                rowCusDebitNoteM("AcEInvoiceDocumentStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentStatusID
                rowCusDebitNoteM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentOverallStatusID
                ' A DataRow does not accept Nothing for a date column. Unset dates are written as
                ' DBNull.Value so the column is inserted as NULL.
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    rowCusDebitNoteM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    rowCusDebitNoteM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    rowCusDebitNoteM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    rowCusDebitNoteM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    rowCusDebitNoteM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    rowCusDebitNoteM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    rowCusDebitNoteM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    rowCusDebitNoteM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    rowCusDebitNoteM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    rowCusDebitNoteM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    rowCusDebitNoteM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    rowCusDebitNoteM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    rowCusDebitNoteM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceEligibleCancelDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo
                End If
                rowCusDebitNoteM("IsConsolidatedEInvoice") = paramMyAcCusDebitNoteM.IsConsolidatedEInvoice
                rowCusDebitNoteM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber_Consolidated
                rowCusDebitNoteM("EInvoiceRegName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegName_Supplier
                rowCusDebitNoteM("EInvoiceRegName_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegName_Buyer
                rowCusDebitNoteM("EInvoiceRegTIN_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTIN_Supplier
                rowCusDebitNoteM("EInvoiceRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegNumber_Supplier
                rowCusDebitNoteM("EInvoiceSupplierIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceSupplierIsMalaysian
                rowCusDebitNoteM("EInvoiceSupplierRegType") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegType
                rowCusDebitNoteM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_NRIC
                rowCusDebitNoteM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT
                rowCusDebitNoteM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_BRN
                rowCusDebitNoteM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_ARMY
                rowCusDebitNoteM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegSSTNumber_Supplier
                rowCusDebitNoteM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                rowCusDebitNoteM("EInvoiceRegEmail_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegEmail_Supplier
                rowCusDebitNoteM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceSupplierMSICID_Supplier
                rowCusDebitNoteM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                ' The buyer values were chosen in DoCalculate, from the original invoice or from
                ' the customer master. This method does not depend on which source was used.
                rowCusDebitNoteM("EInvoiceRegTIN_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegTIN_Buyer
                rowCusDebitNoteM("EInvoiceRegNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegNumber_Buyer
                rowCusDebitNoteM("EInvoiceBuyerIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceBuyerIsMalaysian
                rowCusDebitNoteM("EInvoiceBuyerRegType") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegType
                rowCusDebitNoteM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_NRIC
                rowCusDebitNoteM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT
                rowCusDebitNoteM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_BRN
                rowCusDebitNoteM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_ARMY
                rowCusDebitNoteM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegSSTNumber_Buyer
                rowCusDebitNoteM("EInvoiceRegEmail_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegEmail_Buyer
                rowCusDebitNoteM("EInvoiceAddressLine0_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine0_Supplier
                rowCusDebitNoteM("EInvoiceAddressLine1_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine1_Supplier
                rowCusDebitNoteM("EInvoiceAddressLine2_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine2_Supplier
                rowCusDebitNoteM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressPostalZone_Supplier
                rowCusDebitNoteM("EInvoiceAddressCityName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressCityName_Supplier
                rowCusDebitNoteM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_Supplier
                rowCusDebitNoteM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_Supplier
                rowCusDebitNoteM("EInvoiceAddressLine0_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine0_Buyer
                rowCusDebitNoteM("EInvoiceAddressLine1_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine1_Buyer
                rowCusDebitNoteM("EInvoiceAddressLine2_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine2_Buyer
                rowCusDebitNoteM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressPostalZone_Buyer
                rowCusDebitNoteM("EInvoiceAddressCityName_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressCityName_Buyer
                rowCusDebitNoteM("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_Buyer
                rowCusDebitNoteM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_Buyer
                rowCusDebitNoteM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegContactNumber_Supplier
                rowCusDebitNoteM("EInvoiceRegContactNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegContactNumber_Buyer
                rowCusDebitNoteM("EInvoiceVersion") = paramMyAcCusDebitNoteM.EInvoiceVersion
                rowCusDebitNoteM("AcEInvoiceDocumentTypeID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentTypeID
                rowCusDebitNoteM("EInvoiceDocumentNumber") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber
                ' The UUID of the original invoice, looked up in DoCalculate, is stored with the
                ' note.
                rowCusDebitNoteM("EInvoiceValidationUUID_Original") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID_Original
                rowCusDebitNoteM("EInvoiceCancelReason") = paramMyAcCusDebitNoteM.EInvoiceCancelReason
                rowCusDebitNoteM("EInvoiceDate") = paramMyAcCusDebitNoteM.EInvoiceDate
                ' EInvoiceDateTime holds the document's day with the time of day at import.
                rowCusDebitNoteM("EInvoiceDateTime") = paramMyAcCusDebitNoteM.EInvoiceDateTime
                rowCusDebitNoteM("EInvoiceIssuerDigitalSignature") = paramMyAcCusDebitNoteM.EInvoiceIssuerDigitalSignature
                rowCusDebitNoteM("AcEInvoiceCurrencyID") = paramMyAcCusDebitNoteM.AcEInvoiceCurrencyID
                rowCusDebitNoteM("EInvoiceCurrencyRate") = paramMyAcCusDebitNoteM.EInvoiceCurrencyRate
                rowCusDebitNoteM("AcEInvoiceBillingFrequencyID") = paramMyAcCusDebitNoteM.AcEInvoiceBillingFrequencyID
                If paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    rowCusDebitNoteM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceBillingPeriodStartDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    rowCusDebitNoteM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceBillingPeriodEndDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate
                End If
                rowCusDebitNoteM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusDebitNoteM.AcEInvoiceItemTaxTypeID_Document
                rowCusDebitNoteM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType
                rowCusDebitNoteM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                rowCusDebitNoteM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails
                rowCusDebitNoteM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax
                ' The payable amount and the other e-invoice totals are saved as they were set at
                ' the end of DoCalculate.
                rowCusDebitNoteM("EInvoiceTotalExcludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalExcludingTax
                rowCusDebitNoteM("EInvoiceTotalIncludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalIncludingTax
                rowCusDebitNoteM("EInvoiceTotalNetAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalNetAmount
                rowCusDebitNoteM("EInvoiceTotalDiscountValue") = paramMyAcCusDebitNoteM.EInvoiceTotalDiscountValue
                rowCusDebitNoteM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalFeeChargeAmount
                rowCusDebitNoteM("EInvoiceTotalTaxAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalTaxAmount
                rowCusDebitNoteM("EInvoiceTotalPayableAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalPayableAmount
                rowCusDebitNoteM("EInvoiceRoundingAmount") = paramMyAcCusDebitNoteM.EInvoiceRoundingAmount
                rowCusDebitNoteM("AcEInvoicePaymentModeID") = paramMyAcCusDebitNoteM.AcEInvoicePaymentModeID
                rowCusDebitNoteM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusDebitNoteM.EInvoiceSupplierBankAccountNumber
                rowCusDebitNoteM("EInvoicePaymentTerms") = paramMyAcCusDebitNoteM.EInvoicePaymentTerms
                rowCusDebitNoteM("EInvoicePrePaymentAmount") = paramMyAcCusDebitNoteM.EInvoicePrePaymentAmount
                If paramMyAcCusDebitNoteM.EInvoicePrePaymentDate Is Nothing Then
                    rowCusDebitNoteM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoicePrePaymentDate") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDate
                End If
                If paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    rowCusDebitNoteM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoicePrePaymentDateTime") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime
                End If
                rowCusDebitNoteM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusDebitNoteM.EInvoicePrePaymentReferenceNumber
                rowCusDebitNoteM("EInvoiceBillReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceBillReferenceNumber
                rowCusDebitNoteM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusDebitNoteM.EInvoiceIsShippingRecipientApplicable
                rowCusDebitNoteM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusDebitNoteM.EInvoiceIsBillingSameAsShipping
                rowCusDebitNoteM("EInvoiceShippingRecipientName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientName
                rowCusDebitNoteM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine0
                rowCusDebitNoteM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine1
                rowCusDebitNoteM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine2
                rowCusDebitNoteM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressPostalZone
                rowCusDebitNoteM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressCityName
                rowCusDebitNoteM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                rowCusDebitNoteM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                rowCusDebitNoteM("EInvoiceShippingRecipientTIN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientTIN
                rowCusDebitNoteM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber
                rowCusDebitNoteM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientIsMalaysian
                rowCusDebitNoteM("EInvoiceShippingRecipientRegType") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegType
                rowCusDebitNoteM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                rowCusDebitNoteM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                rowCusDebitNoteM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN
                rowCusDebitNoteM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                rowCusDebitNoteM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormReferenceNumber
                rowCusDebitNoteM("EInvoiceIncoterms") = paramMyAcCusDebitNoteM.EInvoiceIncoterms
                rowCusDebitNoteM("EInvoiceFreeTradeAgreement") = paramMyAcCusDebitNoteM.EInvoiceFreeTradeAgreement
                rowCusDebitNoteM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                rowCusDebitNoteM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                rowCusDebitNoteM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalDiscountAmount
                rowCusDebitNoteM("EInvoiceAdditionalFeeAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalFeeAmount
                rowCusDebitNoteM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesIsEnabled
                rowCusDebitNoteM("EInvoiceOtherChargesAmount") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesAmount
                rowCusDebitNoteM("EInvoiceOtherChargesReason") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesReason
                rowCusDebitNoteM("EInvoiceSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionUUID
                rowCusDebitNoteM("EInvoiceValidationUUID") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID
                If paramMyAcCusDebitNoteM.EInvoiceValidationDateTime Is Nothing Then
                    rowCusDebitNoteM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceValidationDateTime") = paramMyAcCusDebitNoteM.EInvoiceValidationDateTime
                End If
                If paramMyAcCusDebitNoteM.EInvoiceValidationDate Is Nothing Then
                    rowCusDebitNoteM("EInvoiceValidationDate") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceValidationDate") = paramMyAcCusDebitNoteM.EInvoiceValidationDate
                End If
                rowCusDebitNoteM("EInvoiceValidationLink") = paramMyAcCusDebitNoteM.EInvoiceValidationLink
                rowCusDebitNoteM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentUUID
                rowCusDebitNoteM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                rowCusDebitNoteM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentIsRejected
                rowCusDebitNoteM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                rowCusDebitNoteM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                rowCusDebitNoteM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                rowCusDebitNoteM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    rowCusDebitNoteM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate
                End If
                rowCusDebitNoteM("EInvoiceSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBy
                rowCusDebitNoteM("EInvoiceSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBody
                If paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    rowCusDebitNoteM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate
                End If
                rowCusDebitNoteM("EInvoiceSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBy
                rowCusDebitNoteM("EInvoiceSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBody
                rowCusDebitNoteM("EInvoiceSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseIsError
                rowCusDebitNoteM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                rowCusDebitNoteM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorCode
                rowCusDebitNoteM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorMessage
                rowCusDebitNoteM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorTarget
                rowCusDebitNoteM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    rowCusDebitNoteM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate
                End If
                rowCusDebitNoteM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBy
                rowCusDebitNoteM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    rowCusDebitNoteM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate
                End If
                rowCusDebitNoteM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBy
                rowCusDebitNoteM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBody
                rowCusDebitNoteM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseIsError
                rowCusDebitNoteM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                rowCusDebitNoteM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorCode
                rowCusDebitNoteM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage
                rowCusDebitNoteM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget
                rowCusDebitNoteM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    rowCusDebitNoteM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    rowCusDebitNoteM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    rowCusDebitNoteM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                rowCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    rowCusDebitNoteM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceCancelRequestDate") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate
                End If
                rowCusDebitNoteM("EInvoiceCancelRequestBy") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBy
                rowCusDebitNoteM("EInvoiceCancelRequestBody") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBody
                If paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    rowCusDebitNoteM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceCancelResponseDate") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate
                End If
                rowCusDebitNoteM("EInvoiceCancelResponseBy") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBy
                rowCusDebitNoteM("EInvoiceCancelResponseBody") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBody
                rowCusDebitNoteM("EInvoiceCancelResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseIsError
                rowCusDebitNoteM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                rowCusDebitNoteM("EInvoiceCancelResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorCode
                rowCusDebitNoteM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorMessage
                rowCusDebitNoteM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorTarget
                rowCusDebitNoteM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorDetails
                rowCusDebitNoteM("EInvoiceProcessStamp") = paramMyAcCusDebitNoteM.EInvoiceProcessStamp
                rowCusDebitNoteM("EInvoiceProcessName") = paramMyAcCusDebitNoteM.EInvoiceProcessName
                rowCusDebitNoteM("EInvoiceProcessBy") = paramMyAcCusDebitNoteM.EInvoiceProcessBy
                If paramMyAcCusDebitNoteM.EInvoiceProcessStartDate Is Nothing Then
                    rowCusDebitNoteM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceProcessStartDate") = paramMyAcCusDebitNoteM.EInvoiceProcessStartDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceProcessEndDate Is Nothing Then
                    rowCusDebitNoteM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    rowCusDebitNoteM("EInvoiceProcessEndDate") = paramMyAcCusDebitNoteM.EInvoiceProcessEndDate
                End If
                rowCusDebitNoteM("EInvoiceProcessLog") = paramMyAcCusDebitNoteM.EInvoiceProcessLog
                rowCusDebitNoteM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusDebitNoteM.EInvoiceSEPSelfServiceUrl
                ' The match fields carry the link to the original invoice, or are empty when the
                ' number became "NA".
                rowCusDebitNoteM("EInvoiceMatchType") = paramMyAcCusDebitNoteM.EInvoiceMatchType
                rowCusDebitNoteM("EInvoiceMatchDocumentNo") = paramMyAcCusDebitNoteM.EInvoiceMatchDocumentNo
                rowCusDebitNoteM("EInvoiceMatchReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceMatchReferenceNumber

                ' Every added row has the state Added, so Update issues one INSERT per row.
                dtCusDebitNoteM.Rows.Add(rowCusDebitNoteM)

                ' Each item becomes one Added row in the item table, in ItemNo order.
                For Each itmMyAcCusDebitNoteD As AcCusDebitNoteD In paramMyAcCusDebitNoteD
                    Dim rowCusDebitNoteD As DataRow = dtCusDebitNoteD.NewRow

                    ' The GUID created in DoCalculate is the item's key.
                    rowCusDebitNoteD("AcCusDebitNoteDID") = itmMyAcCusDebitNoteD.AcCusDebitNoteDID
                    ' The header number ties each item row to the header row inserted in the same
                    ' transaction.
                    rowCusDebitNoteD("AcCusDebitNoteMID") = itmMyAcCusDebitNoteD.AcCusDebitNoteMID
                    rowCusDebitNoteD("ItemNo") = itmMyAcCusDebitNoteD.ItemNo
                    rowCusDebitNoteD("ItemDisplaySeq") = itmMyAcCusDebitNoteD.ItemDisplaySeq
                    rowCusDebitNoteD("AcCompanyID") = itmMyAcCusDebitNoteD.AcCompanyID
                    rowCusDebitNoteD("AcStockID") = itmMyAcCusDebitNoteD.AcStockID
                    rowCusDebitNoteD("AcStockUOMID") = itmMyAcCusDebitNoteD.AcStockUOMID
                    rowCusDebitNoteD("ItemUnitPrice") = itmMyAcCusDebitNoteD.ItemUnitPrice
                    rowCusDebitNoteD("ItemQuantity") = itmMyAcCusDebitNoteD.ItemQuantity
                    rowCusDebitNoteD("ItemGrossTotal") = itmMyAcCusDebitNoteD.ItemGrossTotal
                    ' Item strings that may be Nothing are turned into DBNull.Value the same way
                    ' before insert.
                    rowCusDebitNoteD("ItemDiscountType") = IIf(itmMyAcCusDebitNoteD.ItemDiscountType Is Nothing, DBNull.Value, itmMyAcCusDebitNoteD.ItemDiscountType)
                    rowCusDebitNoteD("ItemDiscountAmount") = itmMyAcCusDebitNoteD.ItemDiscountAmount
                    rowCusDebitNoteD("ItemTotalPrice") = itmMyAcCusDebitNoteD.ItemTotalPrice
                    rowCusDebitNoteD("ItemCurrencyRate") = itmMyAcCusDebitNoteD.ItemCurrencyRate
                    rowCusDebitNoteD("ItemLocalGrossTotal") = itmMyAcCusDebitNoteD.ItemLocalGrossTotal
                    rowCusDebitNoteD("ItemLocalDiscountAmount") = itmMyAcCusDebitNoteD.ItemLocalDiscountAmount
                    rowCusDebitNoteD("ItemLocalTotalPrice") = itmMyAcCusDebitNoteD.ItemLocalTotalPrice
                    rowCusDebitNoteD("ItemRemark1") = IIf(itmMyAcCusDebitNoteD.ItemRemark1 Is Nothing, DBNull.Value, itmMyAcCusDebitNoteD.ItemRemark1)
                    rowCusDebitNoteD("ItemRemark2") = IIf(itmMyAcCusDebitNoteD.ItemRemark2 Is Nothing, DBNull.Value, itmMyAcCusDebitNoteD.ItemRemark2)
                    rowCusDebitNoteD("MatchIsActive") = itmMyAcCusDebitNoteD.MatchIsActive
                    rowCusDebitNoteD("MatchType") = IIf(itmMyAcCusDebitNoteD.MatchType Is Nothing, DBNull.Value, itmMyAcCusDebitNoteD.MatchType)
                    rowCusDebitNoteD("MatchDocumentNo") = IIf(itmMyAcCusDebitNoteD.MatchDocumentNo Is Nothing, DBNull.Value, itmMyAcCusDebitNoteD.MatchDocumentNo)
                    rowCusDebitNoteD("MatchItemNo") = itmMyAcCusDebitNoteD.MatchItemNo
                    rowCusDebitNoteD("CreateBy") = IIf(itmMyAcCusDebitNoteD.CreateBy Is Nothing, DBNull.Value, itmMyAcCusDebitNoteD.CreateBy)
                    rowCusDebitNoteD("CreateDate") = IIf(itmMyAcCusDebitNoteD.CreateDate Is Nothing, DBNull.Value, itmMyAcCusDebitNoteD.CreateDate)
                    rowCusDebitNoteD("EditBy") = IIf(itmMyAcCusDebitNoteD.EditBy Is Nothing, DBNull.Value, itmMyAcCusDebitNoteD.EditBy)
                    rowCusDebitNoteD("EditDate") = IIf(itmMyAcCusDebitNoteD.EditDate Is Nothing, DBNull.Value, itmMyAcCusDebitNoteD.EditDate)
                    rowCusDebitNoteD("Stamp") = itmMyAcCusDebitNoteD.Stamp
                    rowCusDebitNoteD("AcTaxID") = IIf(itmMyAcCusDebitNoteD.AcTaxID Is Nothing, DBNull.Value, itmMyAcCusDebitNoteD.AcTaxID)
                    rowCusDebitNoteD("ItemIsGSTInclusive") = itmMyAcCusDebitNoteD.ItemIsGSTInclusive
                    rowCusDebitNoteD("ItemIsCapitalGoods") = itmMyAcCusDebitNoteD.ItemIsCapitalGoods
                    ' ItemGSTPercent is 0 here for every item, as set in DoCalculate.
                    rowCusDebitNoteD("ItemGSTPercent") = itmMyAcCusDebitNoteD.ItemGSTPercent
                    rowCusDebitNoteD("ItemUnitPriceInput") = itmMyAcCusDebitNoteD.ItemUnitPriceInput
                    rowCusDebitNoteD("ItemUnitPriceWithGST") = itmMyAcCusDebitNoteD.ItemUnitPriceWithGST
                    rowCusDebitNoteD("ItemUnitPriceWithoutGST") = itmMyAcCusDebitNoteD.ItemUnitPriceWithoutGST
                    rowCusDebitNoteD("ItemGrossTotalWithGST") = itmMyAcCusDebitNoteD.ItemGrossTotalWithGST
                    rowCusDebitNoteD("ItemGrossTotalWithoutGST") = itmMyAcCusDebitNoteD.ItemGrossTotalWithoutGST
                    rowCusDebitNoteD("ItemDiscountAmountWithGST") = itmMyAcCusDebitNoteD.ItemDiscountAmountWithGST
                    rowCusDebitNoteD("ItemDiscountAmountWithoutGST") = itmMyAcCusDebitNoteD.ItemDiscountAmountWithoutGST
                    rowCusDebitNoteD("ItemTotalPriceWithGST") = itmMyAcCusDebitNoteD.ItemTotalPriceWithGST
                    rowCusDebitNoteD("ItemTotalPriceWithoutGST") = itmMyAcCusDebitNoteD.ItemTotalPriceWithoutGST
                    rowCusDebitNoteD("ItemGSTAmount") = itmMyAcCusDebitNoteD.ItemGSTAmount
                    rowCusDebitNoteD("ItemLocalGSTAmount") = itmMyAcCusDebitNoteD.ItemLocalGSTAmount
                    rowCusDebitNoteD("ItemLocalGrossTotalWithGST") = itmMyAcCusDebitNoteD.ItemLocalGrossTotalWithGST
                    rowCusDebitNoteD("ItemLocalGrossTotalWithoutGST") = itmMyAcCusDebitNoteD.ItemLocalGrossTotalWithoutGST
                    rowCusDebitNoteD("ItemLocalDiscountAmountWithGST") = itmMyAcCusDebitNoteD.ItemLocalDiscountAmountWithGST
                    rowCusDebitNoteD("ItemLocalDiscountAmountWithoutGST") = itmMyAcCusDebitNoteD.ItemLocalDiscountAmountWithoutGST
                    rowCusDebitNoteD("ItemLocalTotalPriceWithGST") = itmMyAcCusDebitNoteD.ItemLocalTotalPriceWithGST
                    rowCusDebitNoteD("ItemLocalTotalPriceWithoutGST") = itmMyAcCusDebitNoteD.ItemLocalTotalPriceWithoutGST
                    rowCusDebitNoteD("AccountNoItem") = itmMyAcCusDebitNoteD.AccountNoItem
                    rowCusDebitNoteD("AccountNoGST") = itmMyAcCusDebitNoteD.AccountNoGST
                    rowCusDebitNoteD("AcAccountDepartmentID") = itmMyAcCusDebitNoteD.AcAccountDepartmentID
                    rowCusDebitNoteD("AcAccountJobID") = itmMyAcCusDebitNoteD.AcAccountJobID
                    rowCusDebitNoteD("AcTariffID") = IIf(itmMyAcCusDebitNoteD.AcTariffID Is Nothing, DBNull.Value, itmMyAcCusDebitNoteD.AcTariffID)
                    rowCusDebitNoteD("StockBarcode") = IIf(itmMyAcCusDebitNoteD.StockBarcode Is Nothing, DBNull.Value, itmMyAcCusDebitNoteD.StockBarcode)
                    rowCusDebitNoteD("ItemRemark3") = IIf(itmMyAcCusDebitNoteD.ItemRemark3 Is Nothing, DBNull.Value, itmMyAcCusDebitNoteD.ItemRemark3)
                    rowCusDebitNoteD("AcEInvoiceItemClassificationID") = IIf(itmMyAcCusDebitNoteD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, itmMyAcCusDebitNoteD.AcEInvoiceItemClassificationID)
                    ' The description was already limited to 300 characters in DoCalculate.
                    rowCusDebitNoteD("EInvoiceItemDescription") = itmMyAcCusDebitNoteD.EInvoiceItemDescription
                    rowCusDebitNoteD("EInvoiceItemUnitPrice") = itmMyAcCusDebitNoteD.EInvoiceItemUnitPrice
                    rowCusDebitNoteD("AcEInvoiceItemTaxTypeID") = itmMyAcCusDebitNoteD.AcEInvoiceItemTaxTypeID
                    rowCusDebitNoteD("EInvoiceItemTaxRate") = itmMyAcCusDebitNoteD.EInvoiceItemTaxRate
                    rowCusDebitNoteD("EInvoiceItemTaxAmount") = itmMyAcCusDebitNoteD.EInvoiceItemTaxAmount
                    rowCusDebitNoteD("EInvoiceItemTaxExemptionDetails") = IIf(itmMyAcCusDebitNoteD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, itmMyAcCusDebitNoteD.EInvoiceItemTaxExemptionDetails)
                    rowCusDebitNoteD("EInvoiceItemAmountExemptedFromTax") = itmMyAcCusDebitNoteD.EInvoiceItemAmountExemptedFromTax
                    rowCusDebitNoteD("EInvoiceItemSubTotal") = itmMyAcCusDebitNoteD.EInvoiceItemSubTotal
                    rowCusDebitNoteD("EInvoiceItemTotalExcludingTax") = itmMyAcCusDebitNoteD.EInvoiceItemTotalExcludingTax
                    rowCusDebitNoteD("EInvoiceItemQuantity") = itmMyAcCusDebitNoteD.EInvoiceItemQuantity
                    ' The measurement was already cut to 5 characters in DoCalculate.
                    rowCusDebitNoteD("EInvoiceItemMeasurement") = IIf(itmMyAcCusDebitNoteD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, itmMyAcCusDebitNoteD.EInvoiceItemMeasurement)
                    rowCusDebitNoteD("EInvoiceItemDiscountRate") = itmMyAcCusDebitNoteD.EInvoiceItemDiscountRate
                    rowCusDebitNoteD("EInvoiceItemDiscountAmount") = itmMyAcCusDebitNoteD.EInvoiceItemDiscountAmount
                    rowCusDebitNoteD("EInvoiceItemFeeChargeRate") = itmMyAcCusDebitNoteD.EInvoiceItemFeeChargeRate
                    rowCusDebitNoteD("EInvoiceItemFeeChargeAmount") = itmMyAcCusDebitNoteD.EInvoiceItemFeeChargeAmount
                    rowCusDebitNoteD("EInvoiceItemProductTariffCode") = IIf(itmMyAcCusDebitNoteD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, itmMyAcCusDebitNoteD.EInvoiceItemProductTariffCode)
                    rowCusDebitNoteD("AcEInvoiceItemOriginCountryID") = IIf(itmMyAcCusDebitNoteD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, itmMyAcCusDebitNoteD.AcEInvoiceItemOriginCountryID)

                    dtCusDebitNoteD.Rows.Add(rowCusDebitNoteD)


                Next

                'Save To DB
                mySQLAdapterM.InsertCommand = mySQLDoCmdA1.GetInsertCommand()
                mySQLAdapterD.InsertCommand = mySQLDoCmdA2.GetInsertCommand()
                ' BeginTransaction needs an open connection, so the connection is opened
                ' explicitly here, unlike for Fill.
                myConnection.Open()
                ' Leaving the Using block without Commit disposes the transaction, which rolls
                ' back everything inserted on it.
                Using myTrans As SqlClient.SqlTransaction = myConnection.BeginTransaction()
                    ' SqlClient requires every command run on a connection with an active local
                    ' transaction to carry that transaction, so both insert commands are bound to
                    ' it before Update.
                    mySQLAdapterM.InsertCommand.Transaction = myTrans
                    mySQLAdapterD.InsertCommand.Transaction = myTrans
                    mySQLAdapterM.Update(dtCusDebitNoteM)
                    ' The header is inserted before its items. The two Update calls share one
                    ' transaction, so if the items fail, the header row is not kept either and
                    ' only the error is returned.
                    mySQLAdapterD.Update(dtCusDebitNoteD)
                    ' Commit is the last step, and only after it do the header and its items
                    ' become visible together.
                    myTrans.Commit()
                End Using
            End Using

            isSuccess = True
        Catch ex As Exception
            ' The message goes back to DoSyncData, which throws it and ends the run.
            paramError = ex.Message
            isSuccess = False
        End Try

        Return isSuccess
    End Function

    ''' <summary>
    ''' Runs the posting procedure for one saved note on its own connection. Returns False with the
    ''' message on failure, and the note already saved is left as it is.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusDebitNoteM As AcCusDebitNoteM,
                                          ByRef paramError As String) As Boolean
        Dim isSuccess As Boolean = False

        Try
            ' Posting uses its own connection, separate from both the field connection and the one
            ' used for the inserts.
            Using myConnection As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
                ' ExecuteNonQuery needs an open connection. The Using block closes it even when
                ' the procedure throws.
                myConnection.Open()

                ' The parameter name in this command text must match the one added below.
                Dim mySQLCmd As New SqlClient.SqlCommand("EXEC pfPostCusDebitNoteEInvoice @AcCusDebitNoteMID", myConnection)
                ' With CommandType.Text, the EXEC line runs as a batch that calls the procedure
                ' with the named parameter.
                mySQLCmd.CommandType = CommandType.Text
                ' The command waits up to 600 seconds, ten minutes, instead of the default
                ' timeout.
                mySQLCmd.CommandTimeout = 600

                ' The procedure receives only the note number, and AddWithValue types it from the
                ' .NET string.
                mySQLCmd.Parameters.AddWithValue("AcCusDebitNoteMID", paramMyAcCusDebitNoteM.AcCusDebitNoteMID)
                ' The returned row count is not checked. Only an exception marks the posting as
                ' failed.
                mySQLCmd.ExecuteNonQuery()
                ' The Using block's disposal closes the connection as well, so Close here is not
                ' the only close.
                myConnection.Close()
            End Using

            isSuccess = True
        Catch ex As Exception
            paramError = ex.Message
            isSuccess = False
        End Try

        Return isSuccess
    End Function

    ''' <summary>
    ''' These are the columns whose absence sends a file to the Error folder: every column the
    ''' run reads later.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            ' Document Date must hold yyyy-MM-dd text for DoCalculate to parse it.
            .Add("Document Date")
            .Add("Document Number")
            .Add("Customer ID")
            ' Currency Rate must be a number other than 0. A 0 rejects the document, and a blank
            ' cell stops the run.
            .Add("Currency Rate")
            .Add("CompanyName")
            .Add("SEQ")
            .Add("Stock ID")
            .Add("Item Remark 1")
            .Add("Quantity")
            .Add("UOM ID")
            .Add("Unit Price")
            .Add("Discount")
            .Add("Amount")
            ' Location ID and Customer ID values are checked against the database before any
            ' document in the file is built.
            .Add("Location ID")
            .Add("Classification")
            .Add("Salesman ID")
            .Add("TERMS")
            .Add("Document Reference")
            .Add("Document Remark")
            ' Document Number Orig names the original customer invoice, when there is one.
            .Add("Document Number Orig")
            ' Tax must be an AcTaxID found in AcTax, or the document is rejected.
            .Add("Tax")
            ' TaxInclusive is read as a whole number, where 0 or a blank cell means exclusive.
            .Add("TaxInclusive")
            .Add("TaxAmt")
        End With

    End Sub

    ''' <summary>
    ''' Checks only that each expected name exists in the first table, not its type or content.
    ''' DataColumnCollection lookups ignore letter case when there is no exact match, so a name that
    ''' differs only in case also counts as found.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim isValid As Boolean = False
        Try
            Dim iTotalErrorColumn As Integer = 0
            ' The list is filled by DoInit_ExpectedColumnList at the start of DoSyncData. If it is
            ' empty, every sheet passes.
            For Each strExpectedColumn As String In FExpectedColumnList
                ' IndexOf returns -1 for a name the table does not have.
                If dsExcelImported.Tables(0).Columns.IndexOf(strExpectedColumn) < 0 Then
                    iTotalErrorColumn += 1
                    ' Missing names are added to the caller's list in the order of
                    ' FExpectedColumnList.
                    paramColumnsNotFound.Add(strExpectedColumn)
                End If
            Next
            ' All missing names are collected before returning, so the log lists every one of them
            ' at once.
            If iTotalErrorColumn = 0 Then
                isValid = True
            Else
                isValid = False
            End If
        Catch ex As Exception
            ' A missing dataset, or one without tables, throws on Tables(0) and is reported as
            ' invalid with no column names listed.
            isValid = False
        End Try

        Return isValid
    End Function

End Class
