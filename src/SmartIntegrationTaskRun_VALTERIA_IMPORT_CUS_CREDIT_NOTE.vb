Imports System.Data.SqlClient
Imports System.Text
Imports DevExpress.Utils

''' <summary>
''' Imports credit notes from spreadsheets in the task's import folder. For each file it checks the
''' headers, groups rows by document number, skips existing documents, validates the customer, tax
''' and amounts, then saves and posts each note. Finally it moves the file to Processed, or to Error
''' if any document failed.
''' </summary>
Public Class SmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' This connection is replaced at the start of each run. It is used for the company settings,
    ''' the location fallback, the customer load and the tax lookup, while saving and posting open
    ''' their own connections.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Taken from the company settings. When that is empty, the first location row of the company
    ''' is used instead.
    ''' </summary>
    Private _AcLocationID As String = ""
    ''' <summary>
    ''' Header names that every file must contain, rebuilt by DoInit_ExpectedColumnList at the start
    ''' of each run and read by IsValidExcelColumns for each file. Its entry for the document number
    ''' is always the dotted form, because the init resets colNameDocNumber before adding it. The
    ''' undotted fallback is therefore handled inside the check, not by a second entry in the list.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' The document date header. Its cell text is logged as read and only parsed in DoCalculate. It
    ''' is also one of the four values that must be identical on every line of a document, because
    ''' it forms part of the distinct key that builds the single header row.
    ''' </summary>
    Private colNameDocDate As String = "System Log Date"
    ''' <summary>
    ''' This is the one column-name field that changes at run time. IsValidExcelColumns resets it
    ''' for each file and may drop the dot, and every later lookup of the document number uses its
    ''' current value.
    ''' </summary>
    Private colNameDocNumber As String = "Doc No."
    ''' <summary>
    ''' The fee head decides each line's e-invoice classification. The cell is trimmed and
    ''' lower-cased before the comparison, so " Tuition Fee " and "TUITION FEE" both give "010". Any
    ''' other text, including an empty cell, gives "022".
    ''' </summary>
    Private colNameFeeType As String = "Fee Head Name"
    ''' <summary>
    ''' The invoice number the credit note refers to. DoCalculate looks it up in AcCusInvoiceM. When
    ''' it is found, the buyer details and the original validation UUID come from that invoice. When
    ''' it is not found, the reference is stored as "NA" and the buyer comes from the customer
    ''' master.
    ''' </summary>
    Private colNameDocRefNum As String = "Invoice Number"
    ''' <summary>
    ''' The line description. It is stored in full as ItemRemark1 and, cut to at most 300
    ''' characters, as the e-invoice item description.
    ''' </summary>
    Private colNameDocItemRemark As String = "Description"
    ''' <summary>
    ''' The matric number is used directly as the AcCustomerID.
    ''' </summary>
    Private colNameDocMatricNumber As String = "Matric Number"
    ''' <summary>
    ''' Holds an AcTaxID code. A non-empty code must exist in AcTax, or the whole document fails. An
    ''' empty cell means the line carries no tax code, and the line must then have the e-invoice tax
    ''' type "06".
    ''' </summary>
    Private colNameDocItemTaxType As String = "TaxType"
    ''' <summary>
    ''' Padded to two digits before use, so a cell value of 6 becomes "06".
    ''' </summary>
    Private colNameDocItemEInvoiceItemTaxTypeID As String = "AcEInvoiceItemTaxTypeID"
    ''' <summary>
    ''' The unit price of a line. Quantity is fixed at 1 and no discount is read, so this is also
    ''' the line's gross total and its total before tax.
    ''' </summary>
    Private colNameDocItemBaseAmount As String = "Base Amount"
    ''' <summary>
    ''' The tax stated by the sheet for a line. It must lie within one cent of the tax computed from
    ''' the AcTax percent. This sheet figure, not the computed one, is what gets stored as the
    ''' line's tax amount.
    ''' </summary>
    Private colNameDocItemTaxAmount As String = "Tax Amount"
    ''' <summary>
    ''' The tax-inclusive line amount. It is not stored directly. It only has to equal base plus tax
    ''' exactly, and the stored totals are rebuilt from the base and tax amounts.
    ''' </summary>
    Private colNameDocItemCreditAmount As String = "Credit Amount"
    ''' <summary>
    ''' Adds nothing to the base class, and the trigger method is passed through unchanged.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub
    ''' <summary>
    ''' Only the task identifier is set here. Every other field keeps its declared initial value
    ''' until DoSyncData runs.
    ''' </summary>
    Public Sub New()
        AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.VALTERIA_IMPORT_CUS_CREDIT_NOTE
    End Sub
    ''' <summary>
    ''' Runs one import pass over all matching files. The location check runs before any file, and a
    ''' save or posting failure ends the pass.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base step runs first, before the column list, the connection and the company
        ' settings are prepared for this run.
        MyBase.DoSyncData()

        ' One log time for the whole run. LogCount increases per file and is passed to
        ' AddToTaskLog with it.
        Dim LogTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Starts at 0 and becomes 1 at the first file. Task-log entries of the first file
        ' therefore carry 1, those of the second file carry 2, and so on.
        Dim LogCount As Integer = 0
        ' Declared for the whole method, it holds the last accepted customer ID. It is assigned
        ' again for each document before it is logged or stored, so a value left over from an
        ' earlier document is never written.
        Dim paramAcCustomerID As String = String.Empty

        ' Must run before any file is checked. It sets colNameDocNumber back to "Doc No." and
        ' rebuilds the list, so an undotted name switched on during a previous run does not carry
        ' into this one.
        DoInit_ExpectedColumnList()
        ' The connection is created closed. When it is closed, SqlDataAdapter.Fill opens it and
        ' closes it again afterwards, which is how the tax lookup in DoCalculate can use it
        ' without an explicit Open.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        ' One settings object serves the whole run. It supplies the location, the posting
        ' accounts, the supplier e-invoice details and the e-invoice effective-date test. The same
        ' instance is passed into DoCalculate for each document.
        Dim sys_setting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' In this class only its EInvoiceVersion is read, and DoCalculate copies that value onto
        ' each credit note it builds.
        Dim EInvoice_RestApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' May be empty. In that case the first location of the company is looked up below, but
        ' only once the folder holds at least one file.
        _AcLocationID = sys_setting.AcLocationID

        ' Holds the matric number of the header row being processed. It is declared for the whole
        ' method and overwritten for each document.
        Dim strDocumentCustomerFullName As String = ""  'MatricNumber

        Try
            Dim sil As New SmartIntegrationManager(myDBConnection.DBConnectionString)
            ' Counts files as they start, and is used only for the progress text. A file sent to
            ' Error still counts.
            Dim ProcessedCount As Integer = 0
            Dim filesToProcessCount As Integer = 0
            Dim ImportPath As String = Me.ImportPath
            ' Used as the search pattern of Directory.GetFiles, so it may contain the wildcards *
            ' and ?.
            Dim FilesToProcess As String = Me.FileFormatFileName
            ' Both destination folders are subfolders of the import folder itself, and each is
            ' created only when it is first needed.
            Dim DestErrorPath As String = IO.Path.Combine(ImportPath, "Error")
            Dim DestPath As String = IO.Path.Combine(ImportPath, "Processed")
            ' Only the top folder is scanned, so files already moved into Processed or Error are
            ' not picked up again.
            Dim files As String() = IO.Directory.GetFiles(ImportPath, FilesToProcess, IO.SearchOption.TopDirectoryOnly)
            ' Files are handled in sorted order. A document number that appears again in a later
            ' file is skipped there as existing.
            Array.Sort(files)
            ' The bar's maximum is the number of files, and its position advances by one as each
            ' file starts. It therefore reads full once the last file begins, not once that file
            ' finishes.
            filesToProcessCount = files.Length
            pbarMaster.Properties.Maximum = filesToProcessCount
            pbarMaster.Position = 0
            Dim blnCanContinue As Boolean = True
            ' Set whenever a file is moved to Error, whether for a bad header or for a failed
            ' document. It is read once after the loop to decide the status of the run.
            Dim blnHasFailedFile As Boolean = False
            ' The location is only checked when there is at least one file, so an empty folder
            ' ends as Success without touching the database.
            If filesToProcessCount > 0 Then
                ' Collects the location error, which becomes the text of the exception thrown
                ' below. Through the outer Catch, that text reaches SyncErrorLog.
                Dim errs As New StringBuilder
                ' Without a location in the settings, this takes the first row returned for the
                ' company. No row leaves the ID empty, and the existence check below then fails.
                If String.IsNullOrEmpty(_AcLocationID) Then
                    ' The company ID is bound through SetParameter instead of being joined into
                    ' the SQL text. The query has no ORDER BY, so which location comes first is up
                    ' to the server.
                    Dim sql As New SymeTra("SELECT AcLocationID FROM AcLocation WHERE AcCompanyID = @AcCompanyID#s")
                    sql.SetParameter("AcCompanyID", AcCompanyID, True)
                    Dim dt As DataTable = sql.ExecuteDataTable(myConnection)
                    If dt.Rows.Count > 0 Then
                        _AcLocationID = dt.Rows(0)("AcLocationID").ToString
                    End If
                End If
                ' A missing location fails the run before any file is read, and no file is moved.
                If Not SmartIntegrationLib.IsLocationExists(_AcLocationID, myDBConnection) Then
                    ' The message is written to the live log here. Through errs and the thrown
                    ' exception, it is also written to SyncErrorLog.
                    DoAddLog(String.Format("Location ID: {0} not found.", _AcLocationID))
                    errs.AppendLine(String.Format("Location ID: {0} not found.", _AcLocationID))
                    ' SyncStatus is set to Failed before the throw, and the outer Catch sets it
                    ' again, so the run ends as Failed either way.
                    SyncStatus = SyncStatusEnum.Failed
                    blnCanContinue = False
                End If

                If SyncStatus = SyncStatusEnum.Failed Then
                    ' The exception leaves the Try at once. No file is read, moved or counted, and
                    ' lblProgress shows the error completion text.
                    Throw New Exception(errs.ToString)
                End If
            End If
            ' With an empty files array this loop has nothing to do, and the run ends as Success.
            If blnCanContinue Then
                For Each file As String In files
                    ' Reset for each file. The final status of the run is set after the loop from
                    ' blnHasFailedFile, so this per-file value does not decide the result.
                    SyncStatus = SyncStatusEnum.Success

                    ProcessedCount = ProcessedCount + 1
                    ' LogCount moves in step with ProcessedCount. Every task-log entry for the
                    ' same file therefore carries the same number, which groups the entries of one
                    ' file together.
                    LogCount = LogCount + 1

                    ' The counts use "n0", which adds group separators, so a batch of 1234 files
                    ' shows as 1,234 under a culture that separates with commas.
                    lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", file, ProcessedCount.ToString("n0"), filesToProcessCount.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    pbarMaster.Position += 1
                    ' DoEvents lets the form handle pending messages, so the label and progress
                    ' bar repaint while the work continues on the same thread.
                    Application.DoEvents()

                    ' Filled only for a file with missing headers. Document errors go to the task
                    ' log and SyncErrorLog instead.
                    Dim msgElement As New StringBuilder 'For Each element
                    Dim excelLibrary As New SmartExcelLib
                    excelLibrary.DoImportFile(file, True)
                    ' Only the first table of this DataSet is read anywhere below, and any further
                    ' table in it is ignored.
                    Dim ds As DataSet = excelLibrary.DatasetForProcessing
                    ' Headers are trimmed so that stray spaces in the sheet still match the
                    ' expected names.
                    For Each col As DataColumn In ds.Tables(0).Columns
                        col.ColumnName = col.ColumnName.Trim
                    Next
                    ' IsValidExcelColumns fills this with the expected names that were not found,
                    ' in the order of FExpectedColumnList.
                    Dim Excel_MissingColumnNames As New List(Of String)
                    ' A file missing any expected header is moved to Error as a whole, without
                    ' reading its rows.
                    If Not IsValidExcelColumns(ds, Excel_MissingColumnNames) Then
                        msgElement.AppendLine()
                        ' The file name and the missing names, one per line, go to both the live
                        ' log and SyncErrorLog, so the error log of the run shows why the file was
                        ' rejected.
                        msgElement.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", file, vbCrLf))
                        SyncErrorLog.AppendLine()
                        SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", file, vbCrLf))
                        For Each missingColName As String In Excel_MissingColumnNames
                            msgElement.AppendLine(String.Format("{0}", missingColName))
                            SyncErrorLog.AppendLine(String.Format("{0}", missingColName))
                        Next
                        DoAddLog(msgElement.ToString)
                        ' The Error folder is created on demand. The Processed folder is not
                        ' touched on this path.
                        If Not System.IO.Directory.Exists(DestErrorPath) Then
                            System.IO.Directory.CreateDirectory(DestErrorPath)
                        End If

                        Try
                            ' Copy with overwrite and then delete, instead of File.Move. File.Move
                            ' throws when the target exists, whereas this replaces an earlier file
                            ' of the same name in the Error folder.
                            System.IO.File.Copy(file, IO.Path.Combine(DestErrorPath, IO.Path.GetFileName(file)), True)
                            ' The delete runs only after the copy has succeeded. A failed copy
                            ' therefore leaves the original in the import folder, where the next
                            ' run finds it again.
                            System.IO.File.Delete(file)
                        Catch ex As Exception
                            ' Only SyncErrorLog receives this message. The file is still counted
                            ' as failed.
                            SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", DestErrorPath, ex.Message))
                        End Try
                        ' The rows of this file are never read. Continue For also skips the move
                        ' code at the end of the loop, because this path has already moved the
                        ' file.
                        blnHasFailedFile = True
                        Continue For
                    End If

                    ' Distinct non-empty document numbers in sheet order. Rows with an empty
                    ' document number are ignored entirely.
                    Dim query = (From row As DataRow In ds.Tables(0).Rows
                                 Let docNo = row.Field(Of String)(colNameDocNumber)
                                 Where Not String.IsNullOrEmpty(docNo)
                                 Select docNo).Distinct.ToList

                    ' Counter and TotalDocCount only feed the progress text, which shows for
                    ' example "[3/10 documents]" for the third of ten distinct numbers.
                    Dim Counter As Integer = 0
                    Dim TotalDocCount As Integer = query.Count
                    ' Counts customer and validation failures in this file; any count above 0
                    ' routes the file to Error.
                    Dim ErrCounter As Integer = 0

                    ' Each distinct number is handled on its own. It is checked for existence,
                    ' split into a header row and lines, validated, saved and posted before the
                    ' next number starts.
                    For Each strDocNo As String In query
                        Counter += 1
                        lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", strDocNo, Counter.ToString("n0"), TotalDocCount.ToString("n0"))
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()
                        ' Documents already in AcCusCreditNoteM are skipped and not counted as
                        ' errors. This makes rerunning a file safe for the documents it has
                        ' already created.
                        If Not SmartIntegrationLib.IsExists_AcCusCreditNoteMID(strDocNo, myDBConnection) Then
                            ' Logged only for numbers that are not yet in the database.
                            DoAddLog(String.Format("Creating New Document: {0}", strDocNo))
                            Application.DoEvents()
                            ' The view covers the whole first table, and its row filter narrows it
                            ' to the rows of this document.
                            Dim filteredView As New DataView(ds.Tables(0))
                            ' The column name is bracketed because it contains a space and a dot.
                            ' The document number is bound as a parameter and rendered into the
                            ' filter text.
                            Dim scRowFilter As New SymeTra(String.Format("[{0}] = @DocumentNumber#s", colNameDocNumber))
                            ' The same filter script is generated again for the line view below,
                            ' so the header view and the line view select the same rows.
                            scRowFilter.SetParameter("DocumentNumber", strDocNo, True)
                            filteredView.RowFilter = scRowFilter.GenerateScript(False)
                            ' These four columns form the header key. Line-level columns are left
                            ' out, so lines with different amounts or fee heads still collapse
                            ' into one header row.
                            Dim columnsToFilter() As String = {colNameDocDate, colNameDocNumber, colNameDocRefNum, colNameDocMatricNumber}
                            ' Distinct on date, document number, reference number and matric
                            ' number. Every line of one document has to repeat the same four
                            ' values. If any of them differ, this produces more than one row, and
                            ' the document is counted as an error and not created.
                            Dim dt As DataTable = filteredView.ToTable(True, columnsToFilter)
                            ' Filled only for rows whose matric number is a known customer, and
                            ' DoCalculate reads it back.
                            dt.Columns.Add("AcCustomerID", GetType(String))
                            ' Continue For here sits outside the row loop, so it moves on to the
                            ' next document number, and nothing is created for this one.
                            If dt.Rows.Count > 1 Then
                                Dim errHeader As String = String.Format("Date, reference or matric number differ between lines of Document: {0}", strDocNo)
                                DoAddLog(errHeader)
                                ' The message goes to the task log against the current file and
                                ' LogCount. SyncErrorLog does not receive it.
                                AddToTaskLog(LogTime, LogCount, file, 0, 0, 0, errHeader, "")
                                ErrCounter += 1
                                Continue For
                            End If
                            ' After the check above, dt holds at most one row, so this body runs
                            ' at most once per document.
                            For Each row As DataRow In dt.Rows
                                ' The matric number is read as text and used unchanged, both for
                                ' the customer lookup and as the customer of the document.
                                strDocumentCustomerFullName = row(colNameDocMatricNumber).ToString()


                                Dim err As New StringBuilder
                                ' An unknown matric number is logged against the file and counted
                                ' as an error. The document is not created, and the other
                                ' documents in the file continue.
                                If Not SmartIntegrationLib.IsExists_AcCustomerID(strDocumentCustomerFullName, myDBConnection) Then
                                    err.AppendLine(String.Format("Customer record not found Matric No : {0}", strDocumentCustomerFullName))
                                    ' err already ends with a line break from AppendLine, so
                                    ' Append still keeps one message per line in SyncErrorLog.
                                    SyncErrorLog.Append(err.ToString)
                                    DoAddLog(err.ToString)
                                    AddToTaskLog(LogTime, LogCount, file, 0, 0, 0, err.ToString, "")
                                    ErrCounter += 1
                                Else
                                    ' The validated ID is written into dt. DoCalculate receives dt
                                    ' and finds the ID in the AcCustomerID column.
                                    paramAcCustomerID = strDocumentCustomerFullName
                                    row("AcCustomerID") = paramAcCustomerID
                                    ' These values are logged as raw cell text before any parsing.
                                    ' A date that later fails in DoCalculate still appears here
                                    ' exactly as it was read.
                                    Dim strExcel_DocDate As String = row(colNameDocDate).ToString
                                    Dim strExcel_DocNo As String = row(colNameDocNumber).ToString
                                    Dim strExcel_DocRefNo As String = row(colNameDocRefNum).ToString
                                    DoAddLog(String.Format("Document Date: {0}", strExcel_DocDate))
                                    DoAddLog(String.Format("Customer ID : {0}", paramAcCustomerID))
                                    DoAddLog(String.Format("Credit Note(CN) Number : {0}", strExcel_DocNo))
                                    DoAddLog(String.Format("Ref. Document Number : {0}", strExcel_DocRefNo))

                                    Application.DoEvents()

                                    Dim filteredDetailView As New DataView(ds.Tables(0))
                                    ' The filter from the header view is reused, so the line rows
                                    ' are exactly the rows that produced the header row.
                                    filteredDetailView.RowFilter = scRowFilter.GenerateScript(False)
                                    ' The line columns cover the fee head, description, credit
                                    ' amount, tax code, e-invoice tax type, and base and tax
                                    ' amounts. The header columns are not needed here.
                                    Dim columnsToFilterDetail() As String = {colNameFeeType, colNameDocItemRemark, colNameDocItemCreditAmount, colNameDocItemTaxType, colNameDocItemEInvoiceItemTaxTypeID, colNameDocItemBaseAmount, colNameDocItemTaxAmount}
                                    ' Distinct is off here, so identical spreadsheet rows stay as
                                    ' separate lines. Each row of the document becomes one
                                    ' credit-note line in sheet order.
                                    Dim dtItems As DataTable = filteredDetailView.ToTable(False, columnsToFilterDetail)

                                    ' Numbers the logged lines from 1 in sheet order, which is the
                                    ' same order DoCalculate uses for ItemNo.
                                    Dim intItemNo As Integer = 0
                                    ' This loop only logs the lines and normalises their amounts.
                                    ' The checks that can reject the document are in DoCalculate.
                                    For Each rowItem As DataRow In dtItems.Rows
                                        intItemNo += 1

                                        Dim strItemRemark1 As String = rowItem(colNameDocItemRemark).ToString
                                        ' Item Quantity
                                        Dim decItemQty As Decimal = 1
                                        ' Discount is never read from the sheet, so every line
                                        ' logs 0.00 here.
                                        Dim decItemBaseAmount As Decimal = 0
                                        Dim decItemDiscountAmount As Decimal = 0
                                        Dim decItemTaxAmount As Decimal = 0
                                        Dim decItemPackageTotalAmount As Decimal = 0

                                        If Not Decimal.TryParse(rowItem(colNameDocItemBaseAmount).ToString, decItemBaseAmount) Then
                                            ' Unparseable amounts are written back as 0 into
                                            ' dtItems, which is the same table DoCalculate reads.
                                            ' This is why Convert.ToDecimal on Credit Amount there
                                            ' does not meet non-numeric text.
                                            rowItem(colNameDocItemBaseAmount) = 0
                                            decItemBaseAmount = 0
                                        End If

                                        ' Same rule for the tax amount: text that is not a number
                                        ' is replaced with 0 in dtItems and logged as 0.00.
                                        If Not Decimal.TryParse(rowItem(colNameDocItemTaxAmount).ToString, decItemTaxAmount) Then
                                            rowItem(colNameDocItemTaxAmount) = 0
                                            decItemTaxAmount = 0
                                        End If

                                        ' The credit amount follows the same rule. The variable
                                        ' name stands as it is and holds the credit amount of the
                                        ' line.
                                        If Not Decimal.TryParse(rowItem(colNameDocItemCreditAmount).ToString, decItemPackageTotalAmount) Then
                                            rowItem(colNameDocItemCreditAmount) = 0
                                            decItemPackageTotalAmount = 0
                                        End If

                                        ' The tax code is logged as read. Whether it exists in
                                        ' AcTax is only checked in DoCalculate.
                                        Dim strItemTaxCode As String = rowItem(colNameDocItemTaxType).ToString
                                        ' Computed here only for the log, and DoCalculate derives
                                        ' the same value again.
                                        Dim strAcEInvoiceItemClassificationID As String = IIf(rowItem(colNameFeeType).ToString.Trim.ToLower.Equals("tuition fee"), "010", "022")
                                        ' Values of two or more characters are kept as they are,
                                        ' so "12" stays "12" and "123" stays "123".
                                        Dim strAcEInvoiceItemTaxTypeID As String = rowItem(colNameDocItemEInvoiceItemTaxTypeID).ToString.PadLeft(2, "0"c)

                                        DoAddLog(String.Format("   Item No: {0}", intItemNo.ToString))
                                        DoAddLog(String.Format("   Item Remark 1 : {0}", strItemRemark1))
                                        DoAddLog(String.Format("   Quantity : {0}", decItemQty.ToString("N0")))
                                        ' "N2" formats amounts with two decimals and group
                                        ' separators, so 1234.5 is logged as 1,234.50 under a
                                        ' culture that uses those separators.
                                        DoAddLog(String.Format("   Base Amount : {0}", decItemBaseAmount.ToString("N2")))
                                        DoAddLog(String.Format("   Discount : {0}", decItemDiscountAmount.ToString("N2")))
                                        DoAddLog(String.Format("   Tax : {0}", strItemTaxCode))
                                        DoAddLog(String.Format("   TaxAmt : {0}", decItemTaxAmount.ToString("N2")))
                                        DoAddLog(String.Format("   Amount : {0}", decItemPackageTotalAmount.ToString("N2")))
                                        DoAddLog(String.Format("   Item Tax Type ID : {0}", strAcEInvoiceItemTaxTypeID))
                                        DoAddLog(String.Format("   Classification : {0}", strAcEInvoiceItemClassificationID))
                                        Application.DoEvents()

                                    Next

                                    ' Create Data Model
                                    Dim ctx As New SmartAcc.DynaMod.Models.AcCusCreditNoteM
                                    Dim cdt As New List(Of SmartAcc.DynaMod.Models.AcCusCreditNoteD)
                                    ' DoCalculate sets this to the reason for a rejection, or to
                                    ' the exception message if something threw.
                                    Dim err_msg As String = String.Empty
                                    ' DoCalculate does all validation before anything is written.
                                    ' A False return means nothing was saved for this row, and
                                    ' ErrCounter sends the file to Error.
                                    If Not DoCalculate(dt, dtItems, ctx, cdt, sys_setting, EInvoice_RestApiClient, err_msg) Then
                                        ' The reason goes to the live log and the task log.
                                        ' SyncErrorLog does not receive it.
                                        DoAddLog(err_msg)
                                        AddToTaskLog(LogTime, LogCount, file, 0, 0, 0, err_msg, "")
                                        ErrCounter += 1
                                        ' This continues the row loop of the current document,
                                        ' skipping save and posting for it. Other documents in the
                                        ' file are still processed.
                                        Continue For
                                    End If

                                    'Save to Database
                                    lblProgress.Text = String.Format("Saving document: {0}...", strDocNo)
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()
                                    ' Receives the exception message from DoSaveToDatabase when
                                    ' the insert fails.
                                    Dim err_save As String = String.Empty
                                    ' A save failure throws out of the file loop into the outer
                                    ' Catch. The run ends as Failed, the current file stays in the
                                    ' watch folder, and later files are not processed in this run.
                                    If Not DoSaveToDatabase(ctx, cdt, err_save) Then
                                        Throw New Exception(err_save)
                                    End If

                                    'Posting Auto
                                    lblProgress.Text = String.Format("Posting document: {0}...", strDocNo)
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()
                                    ' Receives the exception message from DoPostingTransaction
                                    ' when the procedure call fails.
                                    Dim err_posting As String = String.Empty
                                    ' Posting runs on its own connection after the save has
                                    ' finished. If posting fails, the saved credit note stays in
                                    ' the database. On a rerun the existence check skips it, so
                                    ' this task does not post it again.
                                    If Not DoPostingTransaction(ctx, err_posting) Then
                                        Throw New Exception(err_posting)
                                    End If
                                End If
                            Next
                        Else
                            ' Skipped numbers are only written to the live log. The task log and
                            ' ErrCounter are not touched, so a file whose documents all exist
                            ' already is moved to Processed.
                            DoAddLog(String.Format("Record skipped due to Document already exists: {0}", strDocNo))
                            Application.DoEvents()
                            Continue For
                        End If
                    Next

                    ' Both folders are created up front, so either destination exists whatever the
                    ' outcome of the file.
                    If Not System.IO.Directory.Exists(DestPath) Then
                        System.IO.Directory.CreateDirectory(DestPath)
                    End If
                    If Not System.IO.Directory.Exists(DestErrorPath) Then
                        System.IO.Directory.CreateDirectory(DestErrorPath)
                    End If

                    ' Processed is the default destination. It changes only when ErrCounter shows
                    ' at least one failed document.
                    Dim strDestPath As String = DestPath
                    ' One failed document sends the whole file to Error. Documents from the same
                    ' file that were saved stay saved. If the file is put back into the watch
                    ' folder, those are skipped at the existence check and only the failed ones
                    ' are tried again.
                    If ErrCounter > 0 Then
                        strDestPath = DestErrorPath
                        blnHasFailedFile = True
                    End If
                    ' A failed copy or delete is only logged. The file then stays in the watch
                    ' folder and is picked up again on the next run, where its saved documents are
                    ' skipped.
                    Try
                        ' Copy with overwrite replaces an earlier file of the same name in the
                        ' destination, and the delete then removes the original from the import
                        ' folder.
                        System.IO.File.Copy(file, IO.Path.Combine(strDestPath, IO.Path.GetFileName(file)), True)
                        System.IO.File.Delete(file)
                    Catch ex As Exception
                        DoAddLog(ex.Message)
                        Application.DoEvents()
                    End Try
                Next
            End If 'blnCanContinue
            ' Shown even when some files went to Error. Only SyncStatus distinguishes the two
            ' outcomes.
            lblProgress.Text = "Process completed."
            Application.DoEvents()

            ' Success means the loop finished with no file moved to Error. Per-document failures
            ' are recorded in the task log and by the file's move to Error.
            SyncStatus = If(blnHasFailedFile, SyncStatusEnum.Failed, SyncStatusEnum.Success)
        Catch ex As Exception
            ' Reached for the location failure, for a save or posting failure, and for any other
            ' exception. For example, Directory.GetFiles throws when the import folder does not
            ' exist.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            ' Only the exception message is kept. The file or document being processed at the time
            ' is not added to it.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub
    ''' <summary>
    ''' Validates and builds one credit note with its lines from the header rows and item rows of a
    ''' document. It returns True with the models in the ByRef outputs, or False with the reason in
    ''' paramError. Nothing is written to the database here.
    ''' </summary>
    Private Function DoCalculate(paramCusCreditNoteM As DataTable, paramCusCreditNoteD As DataTable, ByRef paramAcCusCreditNoteM As SmartAcc.DynaMod.Models.AcCusCreditNoteM, ByRef paramAcCusCreditNoteD As List(Of SmartAcc.DynaMod.Models.AcCusCreditNoteD), paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' Starts False, so every Exit Try returns False with paramError already set. Only
        ' finishing every header row sets it to True.
        Dim blnOK As Boolean = False
        Try
            ' One user ID and one timestamp are shared by all create and edit fields of the
            ' document and its lines.
            Dim strUserID As String = "SMART"
            Dim datNow As DateTime = Now

            ' Each header row builds a fresh model and overwrites the outputs at the end of the
            ' pass. With the expected single header row, the result is that row's document.
            For Each dr As DataRow In paramCusCreditNoteM.Rows

                ' The company always comes from the task, never from the sheet.
                Dim strExcel_AcCompanyID As String = AcCompanyID
                ' The document number from the sheet becomes the credit note ID as written, with
                ' no trimming or padding.
                Dim strExcel_AcCusCreditNoteMID As String = dr(colNameDocNumber).ToString
                Dim strExcel_documentDate As String = dr(colNameDocDate).ToString
                Dim strExcel_refDocNo As String = dr(colNameDocRefNum).ToString
                ' The date text must match "d-MMM-yyyy" exactly under the invariant culture: a
                ' one- or two-digit day, an English three-letter month and a four-digit year. A
                ' mismatch throws a FormatException, which the Catch turns into the document's
                ' error message.
                Dim datDocumentDate As Date = DateTime.ParseExact(strExcel_documentDate, "d-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture)
                ' The run-level location is used for every document, whether it came from the
                ' settings or from the fallback lookup.
                Dim strExcel_AcLocationID As String = _AcLocationID
                ' Read from the column the caller fills after it has confirmed that the customer
                ' exists.
                Dim strExcel_AcCustomerID As String = dr("AcCustomerID").ToString

                ' Stays False unless the reference invoice exists and its buyer lookup returns at
                ' least one row.
                Dim blnRefDocumentExists As Boolean = False
                Dim RefDocInfo As DataTable = Nothing
                ' When the referenced invoice is not in the database, "NA" is stored as the
                ' reference, and the buyer details come from the customer master. When it is found
                ' with buyer info, the buyer is copied from the invoice and the e-invoice flow
                ' starts at "Ready To Submit".
                If Not SmartIntegrationLib.IsExists_AcCusInvoiceMID(strExcel_refDocNo, myDBConnection) Then
                    strExcel_refDocNo = "NA"  'Document not able to found
                Else
                    ' May return Nothing or an empty table. Both leave blnRefDocumentExists False,
                    ' so the buyer then comes from the customer master even though the found
                    ' reference number is kept.
                    RefDocInfo = SmartIntegrationLib.GetAcCusInvoiceM_EInvoiceBuyerInfo(strExcel_refDocNo, myDBConnection)
                    If Not RefDocInfo Is Nothing Then
                        blnRefDocumentExists = IIf(RefDocInfo.Rows.Count > 0, True, False)
                    End If
                End If

                ' ---------------------------------------------------
                ' Create Integration data
                ' ---------------------------------------------------
                Dim ctx As New SmartAcc.DynaMod.Models.AcCusCreditNoteM
                Dim cdt As New List(Of SmartAcc.DynaMod.Models.AcCusCreditNoteD)

                Dim sys_setting As SmartCompanySystemSetting = paramCompanySetting
                Dim EInvoice_RestApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                ' The customer is loaded by the matric number, which DoSyncData has already
                ' confirmed as an existing AcCustomerID.
                Dim acCustomer As New SmartAcc.DynaMod.Models.AcCustomer(strExcel_AcCustomerID, myConnection)

                ' Document Master
                ctx.AcCusCreditNoteMID = strExcel_AcCusCreditNoteMID
                ctx.AcCustomerID = strExcel_AcCustomerID
                ctx.AcLocationID = strExcel_AcLocationID
                ctx.DocumentDate = datDocumentDate
                ' Every imported note uses term CASH, salesman NA and currency MYR at rate 1.
                ctx.AcTermID = "CASH"
                ctx.AcSalesmanID = "NA"

                ' Placeholder zeros; the totals are filled from the lines after the item loop.
                ctx.DocumentItemGrossTotal = 0
                ctx.DocumentItemDiscountTotal = 0
                ctx.DocumentItemTotalPrice = 0
                ctx.DocumentDiscountType = "" ' "" mean open Dlg again
                ctx.DocumentDiscountAmount = 0
                ctx.DocumentNetAmount = 0
                ctx.DocumentCentBalance = 0
                ctx.DocumentFinalAmount = 0
                ctx.AcCurrencyID = "MYR"
                ctx.CurrencyRate = 1
                ctx.DocumentLocalItemTotalPrice = 0
                ctx.DocumentLocalDiscountAmount = 0
                ctx.DocumentLocalNetAmount = 0
                ctx.DocumentLocalCentBalance = 0
                ctx.DocumentLocalFinalAmount = 0
                ctx.DocumentItemAppliedAmount = 0
                ctx.DocumentUnappliedAmount = 0

                ' RefDocumentNo, the remarks and the note start empty, and IsCancel "N" keeps the
                ' note uncancelled.
                ctx.RefDocumentNo = ""
                ctx.DocumentRemark = ""
                ctx.ExtraRemark1 = ""
                ctx.ExtraRemark2 = ""
                ctx.ExtraRemark3 = ""
                ctx.ExtraRemark4 = ""
                ctx.DocumentNote = ""
                ctx.IsCancel = "N"
                ' The sheet's invoice number is kept in DocumentYourReference, and RefDocumentNo
                ' is left empty above.
                ctx.DocumentYourReference = strExcel_refDocNo
                ctx.ShipToRemark = ""
                ctx.ShipToShipVia = ""     ' Single line
                ' The ship-to address, phones, fax, contacts and attention are copied from the
                ' customer master.
                ctx.ShipToAddress1 = acCustomer.ShipToAddress1
                ctx.ShipToAddress2 = acCustomer.ShipToAddress2
                ctx.ShipToAddress3 = acCustomer.ShipToAddress3
                ctx.ShipToAddress4 = acCustomer.ShipToAddress4
                ctx.ShipToPhone1 = acCustomer.ShipToPhone1
                ctx.ShipToPhone2 = acCustomer.ShipToPhone2
                ctx.ShipToFax = acCustomer.ShipToFax
                ctx.ShipToContact1 = acCustomer.ShipToContact1
                ctx.ShipToContact2 = acCustomer.ShipToContact2
                ctx.ShipToAttention = acCustomer.ShipToAttention
                ' Create and edit fields share the same user and time, and Stamp starts at 0.
                ctx.CreateBy = strUserID
                ctx.CreateDate = datNow
                ctx.EditBy = strUserID
                ctx.EditDate = datNow
                ctx.Stamp = 0
                ctx.AcCountryID = ""
                ctx.AcCompanyID = strExcel_AcCompanyID
                ' GST, SVT, SLT and cent rounding are all flagged "N" for imported notes. The
                ' GST-named amount fields are still filled below from the line figures.
                ctx.IsEnableGST = "N"
                ctx.DocumentItemGrossTotalWithGST = 0
                ctx.DocumentItemGrossTotalWithoutGST = 0
                ctx.DocumentItemDiscountAmountWithGST = 0
                ctx.DocumentItemDiscountAmountWithoutGST = 0
                ctx.DocumentItemTotalPriceWithGST = 0
                ctx.DocumentItemTotalPriceWithoutGST = 0
                ctx.DocumentItemGSTAmount = 0
                ctx.DocumentItemLocalGSTAmount = 0
                ctx.DocumentLocalItemGrossTotal = 0
                ctx.DocumentLocalItemGrossTotalWithGST = 0
                ctx.DocumentLocalItemGrossTotalWithoutGST = 0
                ctx.DocumentLocalItemDiscountTotalWithGST = 0
                ctx.DocumentLocalItemDiscountTotalWithoutGST = 0

                ' Posting accounts, department and job come from the company system settings, not
                ' from the sheet.
                ctx.AccountNoTrade = sys_setting.AccountNoTradeDebtorControl
                ctx.AcAccountDepartmentID = sys_setting.AcAccountDepartmentID
                ctx.AcAccountJobID = sys_setting.AcAccountJobID
                ctx.AccountNoDiscount = sys_setting.AccountNoSalesDiscount
                ctx.AccountNoTax = sys_setting.AccountNoSalesTax
                ctx.IsRoundCent = "N"
                ctx.ExportDeclarationNumber = ""
                ctx.IsEnableSVT = "N"
                ctx.IsEnableSLT = "N"
                ctx.SSTExemptionCertNumber = ""
                ctx.AcShippingMethodID = ""

                ' The e-invoice flag is decided by the company settings for the document date, not
                ' the run date.
                If sys_setting.IsEInvoiceMYSEffective(datDocumentDate) Then
                    ctx.IsEnableEInvoiceMYS = "Y"
                Else
                    ctx.IsEnableEInvoiceMYS = "N"
                End If

                ' Notes without a found reference invoice start as "Open", so they do not enter
                ' the submission flow as ready.
                ctx.AcEInvoiceDocumentFlowID = IIf(blnRefDocumentExists, "Ready To Submit", "Open")
                ' The status fields start empty. The nullable dates below are left as Nothing,
                ' which DoSaveToDatabase stores as DBNull.
                ctx.AcEInvoiceDocumentStatusID = ""
                ctx.AcEInvoiceDocumentOverallStatusID = ""
                ctx.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                ctx.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                ctx.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                ctx.EInvoiceEligibleSubmitDateFrom = Nothing
                ctx.EInvoiceEligibleSubmitDateTo = Nothing
                ctx.EInvoiceEligibleScheduledSubmitDate = Nothing
                ctx.EInvoiceEligibleRequestRejectDateFrom = Nothing
                ctx.EInvoiceEligibleRequestRejectDateTo = Nothing
                ctx.EInvoiceEligibleCancelDateFrom = Nothing
                ctx.EInvoiceEligibleCancelDateTo = Nothing
                ' Imported notes are never marked as consolidated.
                ctx.IsConsolidatedEInvoice = "N"
                ctx.EInvoiceDocumentNumber_Consolidated = Nothing
                ' The supplier name, TIN, registration numbers and registration type come from the
                ' company settings.
                ctx.EInvoiceRegName_Supplier = sys_setting.EInvoiceRegName
                ctx.EInvoiceRegTIN_Supplier = sys_setting.EInvoiceRegTIN
                ctx.EInvoiceRegNumber_Supplier = sys_setting.EInvoiceRegNumber
                ctx.EInvoiceSupplierIsMalaysian = sys_setting.EInvoiceIsMalaysian
                ctx.EInvoiceSupplierRegType = sys_setting.EInvoiceRegType
                ctx.EInvoiceSupplierRegNumber_NRIC = sys_setting.EInvoiceRegNumber_NRIC
                ctx.EInvoiceSupplierRegNumber_PASSPORT = sys_setting.EInvoiceRegNumber_PASSPORT
                ctx.EInvoiceSupplierRegNumber_BRN = sys_setting.EInvoiceRegNumber_BRN
                ctx.EInvoiceSupplierRegNumber_ARMY = sys_setting.EInvoiceRegNumber_ARMY


                ' An empty SST number on the supplier side is stored as "NA", and the tourism tax
                ' number and the buyer SST below follow the same rule.
                If Not String.IsNullOrEmpty(sys_setting.EInvoiceRegSSTNumber) Then
                    ctx.EInvoiceRegSSTNumber_Supplier = sys_setting.EInvoiceRegSSTNumber
                Else
                    ctx.EInvoiceRegSSTNumber_Supplier = "NA"
                End If


                If Not String.IsNullOrEmpty(sys_setting.EInvoiceRegTourismTaxRegNumber) Then
                    ctx.EInvoiceRegTourismTaxRegNumber_Supplier = sys_setting.EInvoiceRegTourismTaxRegNumber
                Else
                    ctx.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If


                ' The supplier e-mail, business activity description, address and contact number
                ' are also copied from the settings.
                ctx.EInvoiceRegEmail_Supplier = sys_setting.EInvoiceRegEmail
                ctx.AcEInvoiceSupplierMSICID_Supplier = sys_setting.AcEInvoiceSupplierMSICID
                ctx.EInvoiceRegBusinessActivityDescription_Supplier = sys_setting.EInvoiceRegBusinessActivityDescription
                ctx.EInvoiceAddressLine0_Supplier = sys_setting.EInvoiceAddressLine0
                ctx.EInvoiceAddressLine1_Supplier = sys_setting.EInvoiceAddressLine1
                ctx.EInvoiceAddressLine2_Supplier = sys_setting.EInvoiceAddressLine2
                ctx.EInvoiceAddressPostalZone_Supplier = sys_setting.EInvoiceAddressPostalZone
                ctx.EInvoiceAddressCityName_Supplier = sys_setting.EInvoiceAddressCityName
                ctx.AcEInvoiceAddressStateID_Supplier = sys_setting.AcEInvoiceAddressStateID
                ctx.AcEInvoiceAddressCountryID_Supplier = sys_setting.AcEInvoiceAddressCountryID
                ctx.EInvoiceRegContactNumber_Supplier = sys_setting.EInvoiceRegContactNumber

                ' This branch covers both a missing reference invoice and a found invoice without
                ' buyer rows.
                If Not blnRefDocumentExists Then
                    ctx.EInvoiceRegName_Buyer = acCustomer.EInvoiceRegName
                    ' A customer without a TIN gets the fixed TIN value below, an empty
                    ' registration number and type NRIC. A customer with a TIN keeps its own
                    ' number and type.
                    If String.IsNullOrEmpty(acCustomer.EInvoiceRegTIN) Then
                        ctx.EInvoiceRegTIN_Buyer = "EI00000000010"
                        ctx.EInvoiceRegNumber_Buyer = ""
                        ctx.EInvoiceBuyerRegType = "NRIC"
                    Else
                        ctx.EInvoiceRegTIN_Buyer = acCustomer.EInvoiceRegTIN
                        ctx.EInvoiceRegNumber_Buyer = acCustomer.EInvoiceRegNumber
                        ctx.EInvoiceBuyerRegType = acCustomer.EInvoiceRegType
                    End If

                    ' The remaining buyer fields are copied from the customer as they are, without
                    ' defaults. The SST number, handled next, is the exception.
                    ctx.EInvoiceBuyerIsMalaysian = acCustomer.EInvoiceIsMalaysian
                    ctx.EInvoiceBuyerRegNumber_NRIC = acCustomer.EInvoiceRegNumber_NRIC
                    ctx.EInvoiceBuyerRegNumber_PASSPORT = acCustomer.EInvoiceRegNumber_PASSPORT
                    ctx.EInvoiceBuyerRegNumber_BRN = acCustomer.EInvoiceRegNumber_BRN
                    ctx.EInvoiceBuyerRegNumber_ARMY = acCustomer.EInvoiceRegNumber_ARMY
                    If Not String.IsNullOrEmpty(acCustomer.EInvoiceRegSSTNumber) Then
                        ctx.EInvoiceRegSSTNumber_Buyer = acCustomer.EInvoiceRegSSTNumber
                    Else
                        ctx.EInvoiceRegSSTNumber_Buyer = "NA"
                    End If

                    ctx.EInvoiceRegEmail_Buyer = acCustomer.EInvoiceRegEmail
                    ctx.EInvoiceAddressLine0_Buyer = acCustomer.EInvoiceAddressLine0
                    ctx.EInvoiceAddressLine1_Buyer = acCustomer.EInvoiceAddressLine1
                    ctx.EInvoiceAddressLine2_Buyer = acCustomer.EInvoiceAddressLine2
                    ctx.EInvoiceAddressPostalZone_Buyer = acCustomer.EInvoiceAddressPostalZone
                    ctx.EInvoiceAddressCityName_Buyer = acCustomer.EInvoiceAddressCityName
                    ctx.AcEInvoiceAddressStateID_Buyer = acCustomer.AcEInvoiceAddressStateID
                    ctx.AcEInvoiceAddressCountryID_Buyer = acCustomer.AcEInvoiceAddressCountryID
                    ctx.EInvoiceRegContactNumber_Buyer = acCustomer.EInvoiceRegContactNumber
                Else
                    ' The buyer fields are copied as stored on the referenced invoice, so the
                    ' credit note carries the same buyer as the document it adjusts.
                    Dim drReference As DataRow = RefDocInfo.Rows(0)
                    ctx.EInvoiceRegName_Buyer = drReference.Item("EInvoiceRegName_Buyer")
                    ctx.EInvoiceRegTIN_Buyer = drReference.Item("EInvoiceRegTIN_Buyer")
                    ctx.EInvoiceRegNumber_Buyer = drReference.Item("EInvoiceRegNumber_Buyer")
                    ctx.EInvoiceBuyerIsMalaysian = drReference.Item("EInvoiceBuyerIsMalaysian")
                    ctx.EInvoiceBuyerRegType = drReference.Item("EInvoiceBuyerRegType")
                    ctx.EInvoiceBuyerRegNumber_NRIC = drReference.Item("EInvoiceBuyerRegNumber_NRIC")
                    ctx.EInvoiceBuyerRegNumber_PASSPORT = drReference.Item("EInvoiceBuyerRegNumber_PASSPORT")
                    ctx.EInvoiceBuyerRegNumber_BRN = drReference.Item("EInvoiceBuyerRegNumber_BRN")
                    ctx.EInvoiceBuyerRegNumber_ARMY = drReference.Item("EInvoiceBuyerRegNumber_ARMY")
                    If Not String.IsNullOrEmpty(drReference.Item("EInvoiceRegSSTNumber_Buyer")) Then
                        ctx.EInvoiceRegSSTNumber_Buyer = drReference.Item("EInvoiceRegSSTNumber_Buyer")
                    Else
                        ctx.EInvoiceRegSSTNumber_Buyer = "NA"
                    End If
                    ctx.EInvoiceRegEmail_Buyer = drReference.Item("EInvoiceRegEmail_Buyer")
                    ctx.EInvoiceAddressLine0_Buyer = drReference.Item("EInvoiceAddressLine0_Buyer")
                    ctx.EInvoiceAddressLine1_Buyer = drReference.Item("EInvoiceAddressLine1_Buyer")
                    ctx.EInvoiceAddressLine2_Buyer = drReference.Item("EInvoiceAddressLine2_Buyer")
                    ctx.EInvoiceAddressPostalZone_Buyer = drReference.Item("EInvoiceAddressPostalZone_Buyer")
                    ctx.EInvoiceAddressCityName_Buyer = drReference.Item("EInvoiceAddressCityName_Buyer")
                    ctx.AcEInvoiceAddressStateID_Buyer = drReference.Item("AcEInvoiceAddressStateID_Buyer")
                    ctx.AcEInvoiceAddressCountryID_Buyer = drReference.Item("AcEInvoiceAddressCountryID_Buyer")
                    ctx.EInvoiceRegContactNumber_Buyer = drReference.Item("EInvoiceRegContactNumber_Buyer")
                End If

                ' The version comes from the e-invoice client that was created once for the run.
                ctx.EInvoiceVersion = EInvoice_RestApiClient.EInvoiceVersion
                ctx.AcEInvoiceDocumentTypeID = "02" '01:Invoice, 02:Credit Note
                ' The e-invoice document number is the credit note ID, which is the sheet's
                ' document number.
                ctx.EInvoiceDocumentNumber = ctx.AcCusCreditNoteMID
                ' The validation UUID is looked up with the reference number as it stands after
                ' the check above, which is "NA" when the invoice was not found.
                ctx.EInvoiceValidationUUID_Original = SmartIntegrationLib.GetAcCusInvoiceM_EInvoiceValidationUUID(strExcel_refDocNo, myDBConnection)
                ' Every imported note starts with an empty cancel reason.
                ctx.EInvoiceCancelReason = String.Empty

                ctx.EInvoiceDate = datDocumentDate
                ' The e-invoice date is the sheet's document date combined with the current clock
                ' time. Both are replaced with today and now when the referenced invoice exists.
                ctx.EInvoiceDateTime = New DateTime(datDocumentDate.Year, datDocumentDate.Month, datDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                If blnRefDocumentExists Then
                    ctx.EInvoiceDate = Today
                    ctx.EInvoiceDateTime = Now
                End If
                ctx.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency comes from the settings, while AcCurrencyID above is
                ' fixed. The e-invoice rate is 1, like CurrencyRate.
                ctx.AcEInvoiceCurrencyID = sys_setting.AcCurrencyID
                ctx.EInvoiceCurrencyRate = 1
                ctx.AcEInvoiceBillingFrequencyID = String.Empty
                ctx.EInvoiceBillingPeriodStartDate = Nothing
                ctx.EInvoiceBillingPeriodEndDate = Nothing
                ' The document-level tax type is always "06" here, whatever the line tax types
                ' are.
                ctx.AcEInvoiceItemTaxTypeID_Document = "06"
                ' The per-tax-type and exemption fields start at zero or Nothing, and they are
                ' reset again after the item loop.
                ctx.EInvoiceDocumentTaxAmountPerTaxType = 0
                ctx.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                ctx.EInvoiceDocumentTaxExemptionDetails = Nothing
                ctx.EInvoiceDocumentAmountExemptedFromTax = 0

                ' The totals start at zero and are overwritten from the line sums after the item
                ' loop.
                ctx.EInvoiceTotalExcludingTax = 0
                ctx.EInvoiceTotalIncludingTax = 0
                ctx.EInvoiceTotalNetAmount = 0
                ctx.EInvoiceTotalDiscountValue = 0
                ctx.EInvoiceTotalFeeChargeAmount = 0
                ctx.EInvoiceTotalTaxAmount = 0
                ctx.EInvoiceTotalPayableAmount = 0
                ctx.EInvoiceRoundingAmount = 0
                ' The payment mode, bank account, terms and prepayment fields start empty, zero or
                ' Nothing.
                ctx.AcEInvoicePaymentModeID = ""
                ctx.EInvoiceSupplierBankAccountNumber = ""
                ctx.EInvoicePaymentTerms = ""
                ctx.EInvoicePrePaymentAmount = 0
                ctx.EInvoicePrePaymentDate = Nothing
                ctx.EInvoicePrePaymentDateTime = Nothing
                ctx.EInvoicePrePaymentReferenceNumber = Nothing
                ctx.EInvoiceBillReferenceNumber = Nothing
                ' The shipping recipient is marked not applicable and billing as the same as
                ' shipping. The recipient fields therefore stay empty, with "Y" and "NRIC" as the
                ' defaults for nationality and registration type.
                ctx.EInvoiceIsShippingRecipientApplicable = "N"
                ctx.EInvoiceIsBillingSameAsShipping = "Y"
                ctx.EInvoiceShippingRecipientName = String.Empty
                ctx.EInvoiceShippingRecipientAddressLine0 = String.Empty
                ctx.EInvoiceShippingRecipientAddressLine1 = String.Empty
                ctx.EInvoiceShippingRecipientAddressLine2 = String.Empty
                ctx.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                ctx.EInvoiceShippingRecipientAddressCityName = String.Empty
                ctx.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                ctx.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                ctx.EInvoiceShippingRecipientTIN = String.Empty
                ctx.EInvoiceShippingRecipientRegNumber = String.Empty
                ctx.EInvoiceShippingRecipientIsMalaysian = "Y"
                ctx.EInvoiceShippingRecipientRegType = "NRIC"
                ctx.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                ctx.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                ctx.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                ctx.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                ' The customs, incoterms, trade agreement and exporter fields are empty.
                ' Additional discount, fee and other charges are zero, with other charges flagged
                ' "N".
                ctx.EInvoiceCustomsFormReferenceNumber = String.Empty
                ctx.EInvoiceIncoterms = String.Empty
                ctx.EInvoiceFreeTradeAgreement = String.Empty
                ctx.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                ctx.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                ctx.EInvoiceAdditionalDiscountAmount = 0
                ctx.EInvoiceAdditionalFeeAmount = 0
                ctx.EInvoiceOtherChargesIsEnabled = "N"
                ctx.EInvoiceOtherChargesAmount = 0
                ctx.EInvoiceOtherChargesReason = String.Empty
                ' Every submission, get-submission, cancel and process field starts empty, "N", 0
                ' or Nothing, and this class never sets any of them to anything else.
                ctx.EInvoiceSubmissionUUID = String.Empty
                ctx.EInvoiceValidationUUID = String.Empty
                ctx.EInvoiceValidationDateTime = Nothing
                ctx.EInvoiceValidationDate = Nothing
                ctx.EInvoiceValidationLink = String.Empty
                ctx.EInvoiceSubmissionDocumentUUID = String.Empty
                ctx.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                ctx.EInvoiceSubmissionDocumentIsRejected = "N"
                ctx.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                ctx.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                ctx.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                ctx.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                ctx.EInvoiceSubmissionRequestDate = Nothing
                ctx.EInvoiceSubmissionRequestBy = String.Empty
                ctx.EInvoiceSubmissionRequestBody = String.Empty
                ctx.EInvoiceSubmissionResponseDate = Nothing
                ctx.EInvoiceSubmissionResponseBy = String.Empty
                ctx.EInvoiceSubmissionResponseBody = String.Empty
                ctx.EInvoiceSubmissionResponseIsError = "N"
                ctx.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                ctx.EInvoiceSubmissionResponseErrorCode = String.Empty
                ctx.EInvoiceSubmissionResponseErrorMessage = String.Empty
                ctx.EInvoiceSubmissionResponseErrorTarget = String.Empty
                ctx.EInvoiceSubmissionResponseErrorDetails = String.Empty
                ctx.EInvoiceGetSubmissionRequestDate = Nothing
                ctx.EInvoiceGetSubmissionRequestBy = String.Empty
                ctx.EInvoiceGetSubmissionRequestBody = String.Empty
                ctx.EInvoiceGetSubmissionResponseDate = Nothing
                ctx.EInvoiceGetSubmissionResponseBy = String.Empty
                ctx.EInvoiceGetSubmissionResponseBody = Nothing
                ctx.EInvoiceGetSubmissionResponseIsError = "N"
                ctx.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                ctx.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                ctx.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                ctx.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                ctx.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                ctx.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                ctx.EInvoiceGetSubmissionOutputDocumentCount = 0
                ctx.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                ctx.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                ctx.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                ctx.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                ctx.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                ctx.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                ctx.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                ctx.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                ctx.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                ctx.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                ctx.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                ctx.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                ctx.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                ctx.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                ctx.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                ctx.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                ctx.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                ctx.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                ctx.EInvoiceGetSubmissionOutputDocumentTotal = 0
                ctx.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                ctx.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                ctx.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                ctx.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                ctx.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                ctx.EInvoiceCancelRequestDate = Nothing
                ctx.EInvoiceCancelRequestBy = String.Empty
                ctx.EInvoiceCancelRequestBody = String.Empty
                ctx.EInvoiceCancelResponseDate = Nothing
                ctx.EInvoiceCancelResponseBy = String.Empty
                ctx.EInvoiceCancelResponseBody = String.Empty
                ctx.EInvoiceCancelResponseIsError = "N"
                ctx.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                ctx.EInvoiceCancelResponseErrorCode = String.Empty
                ctx.EInvoiceCancelResponseErrorMessage = String.Empty
                ctx.EInvoiceCancelResponseErrorTarget = String.Empty
                ctx.EInvoiceCancelResponseErrorDetails = String.Empty
                ctx.EInvoiceProcessStamp = 0
                ctx.EInvoiceProcessName = String.Empty
                ctx.EInvoiceProcessBy = String.Empty
                ctx.EInvoiceProcessStartDate = Nothing
                ctx.EInvoiceProcessEndDate = Nothing
                ctx.EInvoiceProcessLog = String.Empty
                ctx.EInvoiceSEPSelfServiceUrl = String.Empty
                ' The match fields start empty.
                ctx.EInvoiceMatchType = String.Empty
                ctx.EInvoiceMatchDocumentNo = String.Empty
                ctx.EInvoiceMatchReferenceNumber = String.Empty

                ' Line counter starting at 1; it becomes both ItemNo and ItemDisplaySeq in sheet
                ' order.
                Dim InvoiceExc6 As Integer = 0
                ' Lines are processed in sheet order, and the first failing line ends the whole
                ' method with False.
                For Each drItem As DataRow In paramCusCreditNoteD.Rows
                    InvoiceExc6 += 1

                    ' The description is taken as read, so it may be empty.
                    Dim strItemRemark1 As String = drItem(colNameDocItemRemark).ToString
                    Dim decBaseAmount As Decimal = 0
                    ' Quantity is 1 for every line, since the sheet has no quantity column.
                    Dim decItemQty As Decimal = 1
                    ' Discount stays 0 for every line, so the discount terms in the tax check and
                    ' in the totals drop out.
                    Dim decItemDiscountAmount As Decimal = 0
                    Dim decEInvoiceItemTaxAmount As Decimal = 0
                    Dim decItemAmount As Decimal = 0
                    ' Stays 0 for a line without a tax code. The GST-named with-tax unit, gross
                    ' and discount figures then equal their base values.
                    Dim decEInvoiceItemTaxPercent As Decimal = 0
                    Dim intItemExempted As Integer = 0
                    Dim strStatusTaxable As String = "N"
                    ' The code is used as read. Unlike the headers, cell values are not trimmed
                    ' before the AcTax lookup.
                    Dim strItemTaxCode As String = drItem(colNameDocItemTaxType).ToString
                    Dim strAcEInvoiceItemTaxTypeID As String = drItem(colNameDocItemEInvoiceItemTaxTypeID).ToString.PadLeft(2, "0"c)

                    ' If TryParse fails, the value stays 0, so a blank base or tax amount counts
                    ' as zero in the checks below.
                    If Decimal.TryParse(drItem(colNameDocItemBaseAmount).ToString, decBaseAmount) Then
                        ' Item Unit Price
                        decBaseAmount = Convert.ToDecimal(drItem(colNameDocItemBaseAmount))
                    End If
                    If Decimal.TryParse(drItem(colNameDocItemTaxAmount).ToString, decEInvoiceItemTaxAmount) Then
                        'EInvoice Item Tax Amount
                        decEInvoiceItemTaxAmount = Convert.ToDecimal(drItem(colNameDocItemTaxAmount))
                    End If
                    ' A blank credit amount stays 0. Any non-numeric text was already replaced
                    ' with 0 by the caller, so the conversion does not meet it.
                    If Not String.IsNullOrEmpty(drItem(colNameDocItemCreditAmount).ToString) Then
                        'Item Amount
                        decItemAmount = Convert.ToDecimal(drItem(colNameDocItemCreditAmount))
                    End If

                    ' Branches on whether the line has a tax code. With a code, the code, its type
                    ' and the tax amount are checked. Without one, only the e-invoice tax type is
                    ' checked.
                    If Not String.IsNullOrEmpty(strItemTaxCode) Then
                        ' A separate query fills this for each taxed line, with no caching between
                        ' lines or documents.
                        Dim dtTax As New DataTable
                        ' The e-invoice tax type is derived from AcTax.TaxType: SLT gives "01",
                        ' SVT gives "02", and anything else gives "06". TaxPercent from the same
                        ' row drives the tax check and the GST fields below.
                        Dim scTax As New SymeTra("SELECT TaxPercent, CASE TaxType WHEN 'SLT' THEN '01' WHEN 'SVT' THEN '02' ELSE '06' END AS AcEInvoiceTaxTypeID FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                        scTax.SetParameter("AcTaxID", strItemTaxCode, True)
                        Dim sql As String = scTax.GenerateScript(False)
                        ' Using disposes the adapter. If myConnection is closed, Fill opens it and
                        ' closes it again afterwards.
                        Using da As New SqlDataAdapter(sql, myConnection)
                            da.Fill(dtTax)
                            Application.DoEvents()
                        End Using
                        ' An unknown tax code fails the whole document, not just the line. Exit
                        ' Try skips the remaining lines, and the False return sends the file to
                        ' the Error folder.
                        If dtTax.Rows.Count = 0 Then
                            paramError = "Tax Type not found in DB, Import failed."
                            blnOK = False
                            Exit Try
                        End If
                        ' For example, an AcTax row with TaxPercent 8 gives 8 here. That value
                        ' drives the tax check and is also stored as the line's GST percent.
                        decEInvoiceItemTaxPercent = dtTax.Rows(0)("TaxPercent")
                        ' Tax codes of type SLT or SVT (mapped to "01" or "02" by the query)
                        ' require the sheet's padded tax type to match. For example, an SVT code
                        ' with the cell value "2" becomes "02" and passes, while "6" fails. Codes
                        ' that map to "06" are not compared with the sheet value.
                        If (dtTax.Rows(0)("AcEInvoiceTaxTypeID") = "01" Or dtTax.Rows(0)("AcEInvoiceTaxTypeID") = "02") AndAlso dtTax.Rows(0)("AcEInvoiceTaxTypeID") <> strAcEInvoiceItemTaxTypeID Then
                            paramError = String.Format("AcEInvoiceItemTaxTypeID for Tax Code {0} incorrect, Import failed.", strItemTaxCode)
                            blnOK = False
                            Exit Try
                        End If
                        ' Tax check with a tolerance of one cent. The expected tax is (base ×
                        ' quantity − discount) × percent / 100, rounded to two places with
                        ' Math.Round's default banker's rounding, and compared with the sheet's
                        ' Tax Amount. For example, base 100.00 at 8 percent expects 8.00, so 8.01
                        ' passes and 8.02 fails. Base 1.25 at 10 percent gives 0.125, which rounds
                        ' to 0.12.
                        Select Case Math.Abs((Math.Round((((decBaseAmount * decItemQty) - decItemDiscountAmount) * decEInvoiceItemTaxPercent / 100), 2) - decEInvoiceItemTaxAmount))
                            ' Only a difference larger than one cent fails, so a difference of
                            ' exactly 0.01 passes.
                            Case Is > 0.01D
                                paramError = "The value of Item Tax Amount is incorrect. Import failed."
                                blnOK = False
                                Exit Try
                        End Select
                    Else
                        ' Lines without a tax code must carry tax type "06". An empty tax-type
                        ' cell has already been padded to "00" at this point, so it is rejected
                        ' here.
                        If strAcEInvoiceItemTaxTypeID <> "06" Then
                            paramError = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                            blnOK = False
                            Exit Try
                        End If
                    End If

                    ' intItemExempted is 0 here, so strStatusTaxable is "N" and every line is
                    ' stored as not GST-inclusive.
                    If intItemExempted = 0 Then
                        strStatusTaxable = "N"
                    Else
                        strStatusTaxable = "Y"
                    End If

                    ' Built only after the tax checks for this line have passed.
                    Dim cd As New SmartAcc.DynaMod.Models.AcCusCreditNoteD

                    ' Each line gets a new GUID as its ID, so reimporting never reuses line IDs.
                    cd.AcCusCreditNoteDID = System.Guid.NewGuid.ToString
                    ' Each line is tied to the master by the credit note ID and numbered from 1,
                    ' with ItemNo and ItemDisplaySeq equal.
                    cd.AcCusCreditNoteMID = ctx.AcCusCreditNoteMID
                    cd.ItemNo = InvoiceExc6
                    cd.ItemDisplaySeq = InvoiceExc6
                    cd.AcCompanyID = strExcel_AcCompanyID
                    ' Lines carry no stock item and no unit of measure.
                    cd.AcStockID = ""
                    cd.AcStockUOMID = ""
                    ' The base amount is stored as the unit price.
                    cd.ItemUnitPrice = decBaseAmount
                    cd.ItemQuantity = decItemQty
                    ' Quantity is fixed at 1, so the gross total equals the base amount.
                    cd.ItemGrossTotal = decBaseAmount * decItemQty
                    ' The discount type holds the text of the discount amount, which is "0" for
                    ' every imported line.
                    cd.ItemDiscountType = decItemDiscountAmount.ToString
                    cd.ItemDiscountAmount = decItemDiscountAmount
                    ' Total price is gross minus discount. With no discount it equals the base
                    ' amount, so a base of 100.00 gives 100.00.
                    cd.ItemTotalPrice = cd.ItemGrossTotal - cd.ItemDiscountAmount
                    ' With a currency rate of 1, every local figure equals its document figure.
                    cd.ItemCurrencyRate = 1
                    cd.ItemLocalGrossTotal = cd.ItemGrossTotal * cd.ItemCurrencyRate
                    cd.ItemLocalDiscountAmount = cd.ItemDiscountAmount * cd.ItemCurrencyRate
                    cd.ItemLocalTotalPrice = cd.ItemTotalPrice * cd.ItemCurrencyRate
                    cd.ItemRemark1 = strItemRemark1
                    cd.ItemRemark2 = ""
                    ' Lines are not matched to any other document.
                    cd.MatchIsActive = "N"
                    cd.MatchType = ""
                    cd.MatchDocumentNo = ""
                    cd.MatchItemNo = 0
                    cd.CreateBy = strUserID
                    cd.CreateDate = datNow
                    cd.EditBy = strUserID
                    cd.EditDate = datNow
                    cd.Stamp = 0
                    ' An empty tax code is stored as an empty string, not DBNull, because ToString
                    ' produced a string rather than Nothing.
                    cd.AcTaxID = strItemTaxCode
                    cd.ItemIsGSTInclusive = strStatusTaxable  'Exp: N:Exclusive
                    cd.ItemIsCapitalGoods = "N"

                    ' The stored GST percent is the AcTax percent, or 0 when the line has no tax
                    ' code.
                    cd.ItemGSTPercent = decEInvoiceItemTaxPercent
                    cd.ItemUnitPriceInput = cd.ItemUnitPrice
                    ' The with-GST unit, gross and discount figures are derived from the tax
                    ' percent. The with-GST total below uses the sheet's tax amount. For example,
                    ' base 100 at 6 percent gives a unit price with GST of 106.
                    cd.ItemUnitPriceWithGST = cd.ItemUnitPrice + (cd.ItemUnitPrice * cd.ItemGSTPercent / 100)
                    cd.ItemUnitPriceWithoutGST = cd.ItemUnitPrice
                    cd.ItemGrossTotalWithGST = cd.ItemGrossTotal + (cd.ItemGrossTotal * cd.ItemGSTPercent / 100)
                    cd.ItemGrossTotalWithoutGST = cd.ItemGrossTotal
                    cd.ItemDiscountAmountWithGST = cd.ItemDiscountAmount + (cd.ItemDiscountAmount * cd.ItemGSTPercent / 100)
                    cd.ItemDiscountAmountWithoutGST = cd.ItemDiscountAmount
                    ' Unlike the tax check above, this test has no tolerance. Base minus discount
                    ' plus tax must equal the sheet's Credit Amount exactly. For example, base
                    ' 100.00 and tax 8.00 need a credit amount of 108.00, and 107.99 rejects the
                    ' whole document.
                    If (cd.ItemTotalPrice + decEInvoiceItemTaxAmount - decItemAmount) <> 0 Then
                        paramError = "The value of Item Total Price is incorrect. Import failed."
                        blnOK = False
                        Exit Try
                    End If
                    ' The total with GST is base plus the sheet's tax, so 200.00 and 12.00 give
                    ' 212.00.
                    cd.ItemTotalPriceWithGST = cd.ItemTotalPrice + decEInvoiceItemTaxAmount
                    cd.ItemTotalPriceWithoutGST = cd.ItemTotalPrice
                    ' The stored tax amount is the sheet's figure, which may differ from the
                    ' computed tax by up to one cent.
                    cd.ItemGSTAmount = decEInvoiceItemTaxAmount
                    ' Local tax and the local with-GST and without-GST figures are multiplied by
                    ' the line rate of 1, so they equal the document figures.
                    cd.ItemLocalGSTAmount = cd.ItemGSTAmount * cd.ItemCurrencyRate
                    cd.ItemLocalGrossTotalWithGST = cd.ItemGrossTotalWithGST * cd.ItemCurrencyRate
                    cd.ItemLocalGrossTotalWithoutGST = cd.ItemGrossTotalWithoutGST * cd.ItemCurrencyRate
                    cd.ItemLocalDiscountAmountWithGST = cd.ItemDiscountAmountWithGST * cd.ItemCurrencyRate
                    cd.ItemLocalDiscountAmountWithoutGST = cd.ItemDiscountAmountWithoutGST * cd.ItemCurrencyRate
                    cd.ItemLocalTotalPriceWithGST = cd.ItemTotalPriceWithGST * cd.ItemCurrencyRate
                    cd.ItemLocalTotalPriceWithoutGST = cd.ItemTotalPriceWithoutGST * cd.ItemCurrencyRate
                    ' The sales and output-tax accounts, department and job come from the company
                    ' settings, the same for every line.
                    cd.AccountNoItem = sys_setting.AccountNoSales
                    cd.AccountNoGST = sys_setting.AccountNoGSTOutputControl
                    cd.AcAccountDepartmentID = sys_setting.AcAccountDepartmentID
                    cd.AcAccountJobID = sys_setting.AcAccountJobID
                    ' The tariff, barcode, third remark and warehouse fields are empty or zero.
                    cd.AcTariffID = ""
                    cd.StockBarcode = ""
                    cd.ItemRemark3 = ""
                    cd.WMSHostHeaderNo = Nothing
                    cd.WMSHostDetailNo = 0
                    ' A fee head named "tuition fee" (trimmed, case-insensitive) gets
                    ' classification "010", and every other fee head gets "022".
                    Dim strAcEInvoiceItemClassificationID As String = IIf(drItem(colNameFeeType).ToString.Trim.ToLower.Equals("tuition fee"), "010", "022")
                    cd.AcEInvoiceItemClassificationID = strAcEInvoiceItemClassificationID
                    ' The e-invoice description is cut to at most 300 characters of the remark.
                    cd.EInvoiceItemDescription = If(cd.ItemRemark1.Length <= 300, cd.ItemRemark1, cd.ItemRemark1.Substring(0, 300)) 'EInvoiceItemDescription
                    ' The e-invoice unit price is the price without tax.
                    cd.EInvoiceItemUnitPrice = cd.ItemUnitPriceWithoutGST ' EInvoice Unit Price
                    cd.AcEInvoiceItemTaxTypeID = IIf(String.IsNullOrEmpty(strAcEInvoiceItemTaxTypeID), "06", strAcEInvoiceItemTaxTypeID) 'EInvoice Tax Type
                    ' The e-invoice tax rate and amount mirror the GST percent and the sheet's tax
                    ' amount.
                    cd.EInvoiceItemTaxRate = cd.ItemGSTPercent 'EInvoice Tax Rate
                    cd.EInvoiceItemTaxAmount = cd.ItemGSTAmount 'EInvoice Tax Amount
                    cd.EInvoiceItemTaxExemptionDetails = String.Empty
                    cd.EInvoiceItemAmountExemptedFromTax = 0
                    ' The subtotal is the gross total without tax, and the total excluding tax is
                    ' the line total without tax. Here both equal the base amount.
                    cd.EInvoiceItemSubTotal = cd.ItemGrossTotalWithoutGST 'EInvoice Sub Total
                    cd.EInvoiceItemTotalExcludingTax = cd.ItemTotalPriceWithoutGST 'EInvoice Total Excluding Tax
                    cd.EInvoiceItemQuantity = cd.ItemQuantity 'EInvoice Item Qty
                    ' The unit of measure is always empty here. The guard only limits the value to
                    ' 5 characters.
                    cd.EInvoiceItemMeasurement = If(cd.AcStockUOMID.Length <= 5, cd.AcStockUOMID, cd.AcStockUOMID.Substring(0, 5)) 'EInvoice Item Measurement
                    ' The e-invoice discount and fee-charge rates and amounts are zero, and the
                    ' tariff code and origin country are empty.
                    cd.EInvoiceItemDiscountRate = 0
                    cd.EInvoiceItemDiscountAmount = cd.ItemDiscountAmount 'EInvoice Discount Amount
                    cd.EInvoiceItemFeeChargeRate = 0
                    cd.EInvoiceItemFeeChargeAmount = 0
                    cd.EInvoiceItemProductTariffCode = String.Empty
                    cd.AcEInvoiceItemOriginCountryID = String.Empty

                    ' A line is added only after all of its checks pass. If a later line fails,
                    ' the partly built list is dropped, because the outputs are never assigned.
                    cdt.Add(cd)
                Next

                ' Header totals are sums over the lines. The net amount includes tax, and the
                ' final, local and unapplied amounts all equal it because the rate is 1 and
                ' nothing has been applied yet.
                ctx.DocumentItemGrossTotal = cdt.Sum(Function(x) x.ItemGrossTotal)
                ctx.DocumentItemDiscountTotal = cdt.Sum(Function(x) x.ItemDiscountAmount)
                ctx.DocumentItemTotalPrice = cdt.Sum(Function(x) x.ItemTotalPrice)
                ctx.DocumentDiscountType = "" ' "" mean open Dlg again
                ctx.DocumentDiscountAmount = 0
                ' The net amount is the sum of the with-tax line totals, so lines of 54.00 and
                ' 21.60 give 75.60.
                ctx.DocumentNetAmount = cdt.Sum(Function(x) x.ItemTotalPriceWithGST)
                ctx.DocumentCentBalance = 0
                ctx.DocumentFinalAmount = ctx.DocumentNetAmount
                ctx.DocumentLocalItemTotalPrice = cdt.Sum(Function(x) x.ItemLocalTotalPrice)
                ctx.DocumentLocalDiscountAmount = 0
                ctx.DocumentLocalNetAmount = ctx.DocumentNetAmount
                ctx.DocumentLocalCentBalance = 0
                ctx.DocumentLocalFinalAmount = ctx.DocumentNetAmount
                ctx.DocumentItemAppliedAmount = 0
                ctx.DocumentUnappliedAmount = ctx.DocumentNetAmount

                'Data Summary
                ctx.DocumentItemGrossTotalWithGST = cdt.Sum(Function(x) x.ItemGrossTotalWithGST)
                ctx.DocumentItemGrossTotalWithoutGST = cdt.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                ctx.DocumentItemDiscountAmountWithGST = cdt.Sum(Function(x) x.ItemDiscountAmountWithGST)
                ctx.DocumentItemDiscountAmountWithoutGST = cdt.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                ctx.DocumentItemTotalPriceWithGST = cdt.Sum(Function(x) x.ItemTotalPriceWithGST)
                ctx.DocumentItemTotalPriceWithoutGST = cdt.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                ctx.DocumentItemGSTAmount = cdt.Sum(Function(x) x.ItemGSTAmount)
                ctx.DocumentItemLocalGSTAmount = cdt.Sum(Function(x) x.ItemLocalGSTAmount)
                ctx.DocumentLocalItemGrossTotal = cdt.Sum(Function(x) x.ItemLocalGrossTotal)
                ctx.DocumentLocalItemGrossTotalWithGST = cdt.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                ctx.DocumentLocalItemGrossTotalWithoutGST = cdt.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                ctx.DocumentLocalItemDiscountTotalWithGST = cdt.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                ctx.DocumentLocalItemDiscountTotalWithoutGST = cdt.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                'BEGIN e-invoice totals to LHDN
                ctx.EInvoiceDocumentTaxAmountPerTaxType = 0
                ctx.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                ctx.EInvoiceDocumentTaxExemptionDetails = String.Empty
                ctx.EInvoiceDocumentAmountExemptedFromTax = 0
                ' E-invoice totals. For example, lines of 100 plus tax 8 and 50 plus tax 0 give
                ' excluding tax 150, tax 8, including tax 158 and payable 158. Discount and
                ' rounding stay 0 because no discounts are imported.
                ctx.EInvoiceTotalDiscountValue = ctx.DocumentLocalItemDiscountTotalWithoutGST
                ctx.EInvoiceTotalFeeChargeAmount = 0
                ctx.EInvoiceRoundingAmount = 0
                ' Total tax is the sum of the sheet's tax amounts. The net amount and the total
                ' excluding tax both equal the line total without tax, because the document
                ' discount is 0.
                ctx.EInvoiceTotalTaxAmount = ctx.DocumentItemGSTAmount
                ctx.EInvoiceTotalNetAmount = ctx.DocumentItemTotalPriceWithoutGST
                ctx.EInvoiceTotalExcludingTax = ctx.DocumentItemTotalPriceWithoutGST - ctx.DocumentDiscountAmount
                ctx.EInvoiceTotalIncludingTax = ctx.EInvoiceTotalExcludingTax + ctx.DocumentItemGSTAmount
                ' The payable amount equals the final amount, which is the with-tax net amount.
                ctx.EInvoiceTotalPayableAmount = ctx.DocumentFinalAmount
                'END e-invoice totals to LHDN

                paramAcCusCreditNoteM = ctx
                paramAcCusCreditNoteD = cdt
            Next
            ' Set only after the loop, so a table with no header rows also returns True, with the
            ' caller's models unchanged.
            blnOK = True
        Catch ex As Exception
            ' A date that does not match the format, or a value that cannot be converted, ends
            ' here, and the exception message becomes the reason.
            paramError = ex.Message
            blnOK = False
        End Try
        Return blnOK
    End Function
    ''' <summary>
    ''' Writes one master row and its lines through schema-only adapters on a separate connection.
    ''' It returns False with the exception message on any failure.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusCreditNoteM As SmartAcc.DynaMod.Models.AcCusCreditNoteM, ByRef paramMyAcCusCreditNoteD As List(Of SmartAcc.DynaMod.Models.AcCusCreditNoteD), ByRef paramError As String) As Boolean
        Dim blnOK As Boolean = False
        Try

            ' The condition 1 = 2 returns no rows, so Fill only loads the table schema. The new
            ' rows added below are sent as INSERTs generated by the SqlCommandBuilder.
            Dim strSQL As String = "SELECT * FROM AcCusCreditNoteM WHERE 1 = 2"
            Dim strSQLDetail As String = "SELECT * FROM AcCusCreditNoteD WHERE 1 = 2"
            ' The Using closes this connection even when an exception leaves the block. The
            ' connection is separate from the run's shared connection.
            Using MyConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                ' The builder derives its INSERT from the schema of the SELECT, so the column
                ' names used below must match the table.
                Dim daC As New SqlClient.SqlDataAdapter(strSQL, MyConn)
                ' Only inserts are generated from this builder, since every row added below is
                ' new.
                Dim cb As New SqlClient.SqlCommandBuilder(daC)

                ' The detail adapter and builder follow the same pattern for the line table.
                Dim daD As New SqlClient.SqlDataAdapter(strSQLDetail, MyConn)
                Dim cbD As New SqlClient.SqlCommandBuilder(daD)

                Dim AcCusCreditNoteM As New DataTable("AcCusCreditNoteM")
                ' Fill opens the still-closed connection and closes it again. The result is an
                ' empty table with the table's columns.
                daC.Fill(AcCusCreditNoteM)

                Dim AcCusCreditNoteD As New DataTable("AcCusCreditNoteD")
                daD.Fill(AcCusCreditNoteD)


                ' Setting a column the table does not have throws an exception, and the Catch then
                ' returns False with its message.
                Dim drC As DataRow = AcCusCreditNoteM.NewRow
                ' Values are copied one by one from the model into the new master row.
                drC("AcCusCreditNoteMID") = paramMyAcCusCreditNoteM.AcCusCreditNoteMID
                drC("AcCustomerID") = paramMyAcCusCreditNoteM.AcCustomerID
                drC("AcLocationID") = paramMyAcCusCreditNoteM.AcLocationID
                drC("DocumentDate") = paramMyAcCusCreditNoteM.DocumentDate
                drC("AcTermID") = paramMyAcCusCreditNoteM.AcTermID
                drC("AcSalesmanID") = paramMyAcCusCreditNoteM.AcSalesmanID

                drC("DocumentItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentItemGrossTotal
                drC("DocumentItemDiscountTotal") = paramMyAcCusCreditNoteM.DocumentItemDiscountTotal
                drC("DocumentItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentItemTotalPrice
                drC("DocumentDiscountType") = paramMyAcCusCreditNoteM.DocumentDiscountType
                drC("DocumentDiscountAmount") = paramMyAcCusCreditNoteM.DocumentDiscountAmount
                drC("DocumentNetAmount") = paramMyAcCusCreditNoteM.DocumentNetAmount
                drC("DocumentCentBalance") = paramMyAcCusCreditNoteM.DocumentCentBalance
                drC("DocumentFinalAmount") = paramMyAcCusCreditNoteM.DocumentFinalAmount
                drC("AcCurrencyID") = paramMyAcCusCreditNoteM.AcCurrencyID
                drC("CurrencyRate") = paramMyAcCusCreditNoteM.CurrencyRate
                drC("DocumentLocalItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentLocalItemTotalPrice
                drC("DocumentLocalDiscountAmount") = paramMyAcCusCreditNoteM.DocumentLocalDiscountAmount
                drC("DocumentLocalNetAmount") = paramMyAcCusCreditNoteM.DocumentLocalNetAmount
                drC("DocumentLocalCentBalance") = paramMyAcCusCreditNoteM.DocumentLocalCentBalance
                drC("DocumentLocalFinalAmount") = paramMyAcCusCreditNoteM.DocumentLocalFinalAmount
                drC("DocumentItemAppliedAmount") = paramMyAcCusCreditNoteM.DocumentItemAppliedAmount
                drC("DocumentUnappliedAmount") = paramMyAcCusCreditNoteM.DocumentUnappliedAmount

                drC("RefDocumentNo") = paramMyAcCusCreditNoteM.RefDocumentNo
                drC("DocumentRemark") = paramMyAcCusCreditNoteM.DocumentRemark

                drC("ExtraRemark1") = paramMyAcCusCreditNoteM.ExtraRemark1
                drC("ExtraRemark2") = paramMyAcCusCreditNoteM.ExtraRemark2
                drC("ExtraRemark3") = paramMyAcCusCreditNoteM.ExtraRemark3
                drC("ExtraRemark4") = paramMyAcCusCreditNoteM.ExtraRemark4

                drC("DocumentNote") = paramMyAcCusCreditNoteM.DocumentNote
                drC("IsCancel") = paramMyAcCusCreditNoteM.IsCancel
                drC("DocumentYourReference") = paramMyAcCusCreditNoteM.DocumentYourReference
                drC("ShipToRemark") = paramMyAcCusCreditNoteM.ShipToRemark
                drC("ShipToShipVia") = paramMyAcCusCreditNoteM.ShipToShipVia
                drC("ShipToAddress1") = paramMyAcCusCreditNoteM.ShipToAddress1
                drC("ShipToAddress2") = paramMyAcCusCreditNoteM.ShipToAddress2
                drC("ShipToAddress3") = paramMyAcCusCreditNoteM.ShipToAddress3
                drC("ShipToAddress4") = paramMyAcCusCreditNoteM.ShipToAddress4
                drC("ShipToPhone1") = paramMyAcCusCreditNoteM.ShipToPhone1

                drC("ShipToPhone2") = paramMyAcCusCreditNoteM.ShipToPhone2
                drC("ShipToFax") = paramMyAcCusCreditNoteM.ShipToFax
                drC("ShipToContact1") = paramMyAcCusCreditNoteM.ShipToContact1
                drC("ShipToContact2") = paramMyAcCusCreditNoteM.ShipToContact2
                drC("ShipToAttention") = paramMyAcCusCreditNoteM.ShipToAttention
                drC("CreateBy") = paramMyAcCusCreditNoteM.CreateBy
                drC("CreateDate") = paramMyAcCusCreditNoteM.CreateDate
                drC("EditBy") = paramMyAcCusCreditNoteM.EditBy
                drC("EditDate") = paramMyAcCusCreditNoteM.EditDate
                drC("Stamp") = paramMyAcCusCreditNoteM.Stamp
                drC("AcCountryID") = paramMyAcCusCreditNoteM.AcCountryID
                drC("AcCompanyID") = paramMyAcCusCreditNoteM.AcCompanyID

                drC("IsEnableGST") = paramMyAcCusCreditNoteM.IsEnableGST
                drC("DocumentItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithGST
                drC("DocumentItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithoutGST
                drC("DocumentItemDiscountAmountWithGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithGST
                drC("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST
                drC("DocumentItemTotalPriceWithGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithGST
                drC("DocumentItemTotalPriceWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST
                drC("DocumentItemGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemGSTAmount
                drC("DocumentItemLocalGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemLocalGSTAmount

                drC("DocumentLocalItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotal
                drC("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithGST
                drC("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST
                drC("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST
                drC("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST

                drC("AccountNoTrade") = paramMyAcCusCreditNoteM.AccountNoTrade
                drC("AcAccountDepartmentID") = paramMyAcCusCreditNoteM.AcAccountDepartmentID
                drC("AcAccountJobID") = paramMyAcCusCreditNoteM.AcAccountJobID
                drC("AccountNoDiscount") = paramMyAcCusCreditNoteM.AccountNoDiscount
                drC("AccountNoTax") = paramMyAcCusCreditNoteM.AccountNoTax
                drC("IsRoundCent") = paramMyAcCusCreditNoteM.IsRoundCent
                drC("ExportDeclarationNumber") = paramMyAcCusCreditNoteM.ExportDeclarationNumber
                drC("IsEnableSVT") = paramMyAcCusCreditNoteM.IsEnableSVT
                drC("IsEnableSLT") = paramMyAcCusCreditNoteM.IsEnableSLT
                drC("SSTExemptionCertNumber") = paramMyAcCusCreditNoteM.SSTExemptionCertNumber
                drC("AcShippingMethodID") = paramMyAcCusCreditNoteM.AcShippingMethodID

                drC("IsEnableEInvoiceMYS") = paramMyAcCusCreditNoteM.IsEnableEInvoiceMYS
                drC("AcEInvoiceDocumentFlowID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentFlowID
                drC("AcEInvoiceDocumentStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentStatusID
                drC("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentOverallStatusID
                ' Date fields without a value are stored as DBNull.
                If Not paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom.HasValue Then
                    drC("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drC("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If Not paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo.HasValue Then
                    drC("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drC("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If Not paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate.HasValue Then
                    drC("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    drC("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom.HasValue Then
                    drC("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drC("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo.HasValue Then
                    drC("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drC("EInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate.HasValue Then
                    drC("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    drC("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom.HasValue Then
                    drC("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    drC("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo.HasValue Then
                    drC("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    drC("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom.HasValue Then
                    drC("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    drC("EInvoiceEligibleCancelDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo.HasValue Then
                    drC("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    drC("EInvoiceEligibleCancelDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo
                End If
                drC("IsConsolidatedEInvoice") = paramMyAcCusCreditNoteM.IsConsolidatedEInvoice
                drC("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber_Consolidated

                ' The supplier and buyer registration fields are copied as DoCalculate built them.
                drC("EInvoiceRegName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegName_Supplier
                drC("EInvoiceRegName_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegName_Buyer
                drC("EInvoiceRegTIN_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTIN_Supplier
                drC("EInvoiceRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegNumber_Supplier
                drC("EInvoiceSupplierIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceSupplierIsMalaysian
                drC("EInvoiceSupplierRegType") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegType
                drC("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_NRIC
                drC("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT
                drC("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_BRN
                drC("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_ARMY
                drC("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Supplier
                drC("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                drC("EInvoiceRegEmail_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegEmail_Supplier
                drC("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceSupplierMSICID_Supplier
                drC("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier

                drC("EInvoiceRegTIN_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegTIN_Buyer
                drC("EInvoiceRegNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegNumber_Buyer
                drC("EInvoiceBuyerIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceBuyerIsMalaysian
                drC("EInvoiceBuyerRegType") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegType
                drC("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_NRIC
                drC("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT
                drC("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_BRN
                drC("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_ARMY
                drC("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Buyer
                drC("EInvoiceRegEmail_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegEmail_Buyer

                drC("EInvoiceAddressLine0_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine0_Supplier
                drC("EInvoiceAddressLine1_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine1_Supplier
                drC("EInvoiceAddressLine2_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine2_Supplier
                drC("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressPostalZone_Supplier
                drC("EInvoiceAddressCityName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressCityName_Supplier
                drC("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_Supplier
                drC("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_Supplier

                drC("EInvoiceAddressLine0_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine0_Buyer
                drC("EInvoiceAddressLine1_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine1_Buyer
                drC("EInvoiceAddressLine2_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine2_Buyer
                drC("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressPostalZone_Buyer
                drC("EInvoiceAddressCityName_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressCityName_Buyer
                drC("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_Buyer
                drC("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_Buyer

                drC("EInvoiceRegContactNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegContactNumber_Supplier
                drC("EInvoiceRegContactNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegContactNumber_Buyer

                ' The version, document type, number and original validation UUID are copied from
                ' the model.
                drC("EInvoiceVersion") = paramMyAcCusCreditNoteM.EInvoiceVersion
                drC("AcEInvoiceDocumentTypeID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentTypeID
                drC("EInvoiceDocumentNumber") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber
                drC("EInvoiceValidationUUID_Original") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID_Original
                drC("EInvoiceCancelReason") = paramMyAcCusCreditNoteM.EInvoiceCancelReason

                ' Both the e-invoice date and the date with time are stored as DoCalculate set
                ' them.
                drC("EInvoiceDate") = paramMyAcCusCreditNoteM.EInvoiceDate
                drC("EInvoiceDateTime") = paramMyAcCusCreditNoteM.EInvoiceDateTime

                drC("EInvoiceIssuerDigitalSignature") = paramMyAcCusCreditNoteM.EInvoiceIssuerDigitalSignature
                drC("AcEInvoiceCurrencyID") = paramMyAcCusCreditNoteM.AcEInvoiceCurrencyID
                drC("EInvoiceCurrencyRate") = paramMyAcCusCreditNoteM.EInvoiceCurrencyRate
                drC("AcEInvoiceBillingFrequencyID") = paramMyAcCusCreditNoteM.AcEInvoiceBillingFrequencyID
                ' The billing period dates are always Nothing for imported notes, so they are
                ' stored as DBNull.
                If Not paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate.HasValue Then
                    drC("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    drC("EInvoiceBillingPeriodStartDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate.HasValue Then
                    drC("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    drC("EInvoiceBillingPeriodEndDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate
                End If
                ' The document tax type and the e-invoice totals are copied from the model.
                drC("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusCreditNoteM.AcEInvoiceItemTaxTypeID_Document
                drC("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType
                drC("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                drC("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails
                drC("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax
                drC("EInvoiceTotalExcludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalExcludingTax
                drC("EInvoiceTotalIncludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalIncludingTax
                drC("EInvoiceTotalNetAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalNetAmount
                drC("EInvoiceTotalDiscountValue") = paramMyAcCusCreditNoteM.EInvoiceTotalDiscountValue
                drC("EInvoiceTotalFeeChargeAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalFeeChargeAmount
                drC("EInvoiceTotalTaxAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalTaxAmount
                drC("EInvoiceTotalPayableAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalPayableAmount
                drC("EInvoiceRoundingAmount") = paramMyAcCusCreditNoteM.EInvoiceRoundingAmount
                drC("AcEInvoicePaymentModeID") = paramMyAcCusCreditNoteM.AcEInvoicePaymentModeID
                drC("EInvoiceSupplierBankAccountNumber") = paramMyAcCusCreditNoteM.EInvoiceSupplierBankAccountNumber
                drC("EInvoicePaymentTerms") = paramMyAcCusCreditNoteM.EInvoicePaymentTerms
                drC("EInvoicePrePaymentAmount") = paramMyAcCusCreditNoteM.EInvoicePrePaymentAmount
                If Not paramMyAcCusCreditNoteM.EInvoicePrePaymentDate.HasValue Then
                    drC("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    drC("EInvoicePrePaymentDate") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDate
                End If
                If Not paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime.HasValue Then
                    drC("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    drC("EInvoicePrePaymentDateTime") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime
                End If
                drC("EInvoicePrePaymentReferenceNumber") = paramMyAcCusCreditNoteM.EInvoicePrePaymentReferenceNumber
                drC("EInvoiceBillReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceBillReferenceNumber

                ' The shipping recipient, customs and additional charge fields are copied as set
                ' in DoCalculate.
                drC("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusCreditNoteM.EInvoiceIsShippingRecipientApplicable
                drC("EInvoiceIsBillingSameAsShipping") = paramMyAcCusCreditNoteM.EInvoiceIsBillingSameAsShipping
                drC("EInvoiceShippingRecipientName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientName
                drC("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine0
                drC("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine1
                drC("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine2
                drC("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressPostalZone
                drC("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressCityName
                drC("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                drC("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                drC("EInvoiceShippingRecipientTIN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientTIN
                drC("EInvoiceShippingRecipientRegNumber") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber
                drC("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientIsMalaysian
                drC("EInvoiceShippingRecipientRegType") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegType
                drC("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                drC("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                drC("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN
                drC("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                drC("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormReferenceNumber
                drC("EInvoiceIncoterms") = paramMyAcCusCreditNoteM.EInvoiceIncoterms
                drC("EInvoiceFreeTradeAgreement") = paramMyAcCusCreditNoteM.EInvoiceFreeTradeAgreement
                drC("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                drC("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                drC("EInvoiceAdditionalDiscountAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalDiscountAmount
                drC("EInvoiceAdditionalFeeAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalFeeAmount
                drC("EInvoiceOtherChargesIsEnabled") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesIsEnabled
                drC("EInvoiceOtherChargesAmount") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesAmount
                drC("EInvoiceOtherChargesReason") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesReason
                ' The submission fields are copied, and for imported notes every one of them is
                ' empty, "N" or Nothing.
                drC("EInvoiceSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionUUID
                drC("EInvoiceValidationUUID") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID
                If Not paramMyAcCusCreditNoteM.EInvoiceValidationDateTime.HasValue Then
                    drC("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    drC("EInvoiceValidationDateTime") = paramMyAcCusCreditNoteM.EInvoiceValidationDateTime
                End If

                If Not paramMyAcCusCreditNoteM.EInvoiceValidationDate.HasValue Then
                    drC("EInvoiceValidationDate") = DBNull.Value
                Else
                    drC("EInvoiceValidationDate") = paramMyAcCusCreditNoteM.EInvoiceValidationDate
                End If

                drC("EInvoiceValidationLink") = paramMyAcCusCreditNoteM.EInvoiceValidationLink
                drC("EInvoiceSubmissionDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentUUID
                drC("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                drC("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentIsRejected
                drC("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                drC("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                drC("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                drC("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If Not paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate.HasValue Then
                    drC("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    drC("EInvoiceSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate
                End If
                drC("EInvoiceSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBy
                drC("EInvoiceSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBody
                If Not paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate.HasValue Then
                    drC("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    drC("EInvoiceSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate
                End If
                drC("EInvoiceSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBy
                drC("EInvoiceSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBody
                drC("EInvoiceSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseIsError
                drC("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                drC("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorCode
                drC("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorMessage
                drC("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorTarget
                drC("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorDetails

                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate.HasValue Then
                    drC("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    drC("EInvoiceGetSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate
                End If
                drC("EInvoiceGetSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBy
                drC("EInvoiceGetSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBody
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate.HasValue Then
                    drC("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    drC("EInvoiceGetSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate
                End If
                drC("EInvoiceGetSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBy
                drC("EInvoiceGetSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBody
                drC("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseIsError
                drC("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                drC("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorCode
                drC("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage
                drC("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget
                drC("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails
                drC("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                drC("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived.HasValue Then
                    drC("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    drC("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                drC("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus
                drC("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                drC("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                drC("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                drC("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                drC("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                drC("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                drC("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                drC("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                drC("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                drC("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued.HasValue Then
                    drC("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    drC("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived.HasValue Then
                    drC("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    drC("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated.HasValue Then
                    drC("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    drC("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                drC("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                drC("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                drC("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                drC("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                drC("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime.HasValue Then
                    drC("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    drC("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime.HasValue Then
                    drC("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    drC("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                drC("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                drC("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If Not paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate.HasValue Then
                    drC("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    drC("EInvoiceCancelRequestDate") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate
                End If
                drC("EInvoiceCancelRequestBy") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBy
                drC("EInvoiceCancelRequestBody") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBody
                If Not paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate.HasValue Then
                    drC("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    drC("EInvoiceCancelResponseDate") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate
                End If
                drC("EInvoiceCancelResponseBy") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBy
                drC("EInvoiceCancelResponseBody") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBody
                drC("EInvoiceCancelResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseIsError
                drC("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                drC("EInvoiceCancelResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorCode
                drC("EInvoiceCancelResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorMessage
                drC("EInvoiceCancelResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorTarget
                drC("EInvoiceCancelResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorDetails
                drC("EInvoiceProcessStamp") = paramMyAcCusCreditNoteM.EInvoiceProcessStamp
                drC("EInvoiceProcessName") = paramMyAcCusCreditNoteM.EInvoiceProcessName
                drC("EInvoiceProcessBy") = paramMyAcCusCreditNoteM.EInvoiceProcessBy
                If Not paramMyAcCusCreditNoteM.EInvoiceProcessStartDate.HasValue Then
                    drC("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    drC("EInvoiceProcessStartDate") = paramMyAcCusCreditNoteM.EInvoiceProcessStartDate
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceProcessEndDate.HasValue Then
                    drC("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    drC("EInvoiceProcessEndDate") = paramMyAcCusCreditNoteM.EInvoiceProcessEndDate
                End If
                drC("EInvoiceProcessLog") = paramMyAcCusCreditNoteM.EInvoiceProcessLog

                drC("EInvoiceSEPSelfServiceUrl") = paramMyAcCusCreditNoteM.EInvoiceSEPSelfServiceUrl
                drC("EInvoiceMatchType") = paramMyAcCusCreditNoteM.EInvoiceMatchType
                drC("EInvoiceMatchDocumentNo") = paramMyAcCusCreditNoteM.EInvoiceMatchDocumentNo
                drC("EInvoiceMatchReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceMatchReferenceNumber

                ' The new row is in the Added state, so Update sends it as an INSERT.
                AcCusCreditNoteM.Rows.Add(drC)
                ' One detail row is built for each model line, in list order.
                For Each dd As SmartAcc.DynaMod.Models.AcCusCreditNoteD In paramMyAcCusCreditNoteD
                    Dim drD As DataRow = AcCusCreditNoteD.NewRow
                    ' The line ID is the GUID text generated in DoCalculate.
                    drD("AcCusCreditNoteDID") = dd.AcCusCreditNoteDID
                    drD("AcCusCreditNoteMID") = dd.AcCusCreditNoteMID
                    drD("ItemNo") = dd.ItemNo
                    drD("ItemDisplaySeq") = dd.ItemDisplaySeq
                    drD("AcCompanyID") = dd.AcCompanyID
                    drD("AcStockID") = dd.AcStockID
                    drD("AcStockUOMID") = dd.AcStockUOMID
                    drD("ItemUnitPrice") = dd.ItemUnitPrice
                    drD("ItemQuantity") = dd.ItemQuantity
                    drD("ItemGrossTotal") = dd.ItemGrossTotal
                    ' Null strings and dates on the lines are stored as DBNull.
                    drD("ItemDiscountType") = If(dd.ItemDiscountType Is Nothing, DBNull.Value, dd.ItemDiscountType)
                    drD("ItemDiscountAmount") = dd.ItemDiscountAmount
                    drD("ItemTotalPrice") = dd.ItemTotalPrice
                    drD("ItemCurrencyRate") = dd.ItemCurrencyRate
                    drD("ItemLocalGrossTotal") = dd.ItemLocalGrossTotal
                    drD("ItemLocalDiscountAmount") = dd.ItemLocalDiscountAmount
                    drD("ItemLocalTotalPrice") = dd.ItemLocalTotalPrice
                    drD("ItemRemark1") = If(dd.ItemRemark1 Is Nothing, DBNull.Value, dd.ItemRemark1)
                    drD("ItemRemark2") = If(dd.ItemRemark2 Is Nothing, DBNull.Value, dd.ItemRemark2)
                    drD("MatchIsActive") = dd.MatchIsActive
                    drD("MatchType") = If(dd.MatchType Is Nothing, DBNull.Value, dd.MatchType)
                    drD("MatchDocumentNo") = If(dd.MatchDocumentNo Is Nothing, DBNull.Value, dd.MatchDocumentNo)
                    drD("MatchItemNo") = dd.MatchItemNo
                    drD("CreateBy") = If(dd.CreateBy Is Nothing, DBNull.Value, dd.CreateBy)
                    ' CreateDate and EditDate are nullable on the line model, and Value is read
                    ' only when they are set.
                    drD("CreateDate") = If(dd.CreateDate Is Nothing, DBNull.Value, dd.CreateDate.Value)
                    drD("EditBy") = If(dd.EditBy Is Nothing, DBNull.Value, dd.EditBy)
                    drD("EditDate") = If(dd.EditDate Is Nothing, DBNull.Value, dd.EditDate.Value)
                    drD("Stamp") = dd.Stamp

                    drD("AcTaxID") = If(dd.AcTaxID Is Nothing, DBNull.Value, dd.AcTaxID)
                    ' The GST and e-invoice line figures are copied as DoCalculate computed them.
                    drD("ItemIsGSTInclusive") = dd.ItemIsGSTInclusive
                    drD("ItemIsCapitalGoods") = dd.ItemIsCapitalGoods
                    drD("ItemGSTPercent") = dd.ItemGSTPercent
                    drD("ItemUnitPriceInput") = dd.ItemUnitPriceInput

                    drD("ItemUnitPriceWithGST") = dd.ItemUnitPriceWithGST
                    drD("ItemUnitPriceWithoutGST") = dd.ItemUnitPriceWithoutGST
                    drD("ItemGrossTotalWithGST") = dd.ItemGrossTotalWithGST
                    drD("ItemGrossTotalWithoutGST") = dd.ItemGrossTotalWithoutGST

                    drD("ItemDiscountAmountWithGST") = dd.ItemDiscountAmountWithGST
                    drD("ItemDiscountAmountWithoutGST") = dd.ItemDiscountAmountWithoutGST
                    drD("ItemTotalPriceWithGST") = dd.ItemTotalPriceWithGST
                    drD("ItemTotalPriceWithoutGST") = dd.ItemTotalPriceWithoutGST

                    drD("ItemGSTAmount") = dd.ItemGSTAmount
                    drD("ItemLocalGSTAmount") = dd.ItemLocalGSTAmount

                    drD("ItemLocalGrossTotalWithGST") = dd.ItemLocalGrossTotalWithGST
                    drD("ItemLocalGrossTotalWithoutGST") = dd.ItemLocalGrossTotalWithoutGST
                    drD("ItemLocalDiscountAmountWithGST") = dd.ItemLocalDiscountAmountWithGST
                    drD("ItemLocalDiscountAmountWithoutGST") = dd.ItemLocalDiscountAmountWithoutGST
                    drD("ItemLocalTotalPriceWithGST") = dd.ItemLocalTotalPriceWithGST
                    drD("ItemLocalTotalPriceWithoutGST") = dd.ItemLocalTotalPriceWithoutGST

                    ' The accounts, department and job come from the settings through the line
                    ' model.
                    drD("AccountNoItem") = dd.AccountNoItem
                    drD("AccountNoGST") = dd.AccountNoGST
                    drD("AcAccountDepartmentID") = dd.AcAccountDepartmentID
                    drD("AcAccountJobID") = dd.AcAccountJobID
                    drD("AcTariffID") = If(dd.AcTariffID Is Nothing, DBNull.Value, dd.AcTariffID)

                    drD("WMSHostHeaderNo") = If(dd.WMSHostHeaderNo Is Nothing, DBNull.Value, dd.WMSHostHeaderNo)
                    drD("WMSHostDetailNo") = dd.WMSHostDetailNo

                    drD("StockBarcode") = If(dd.StockBarcode Is Nothing, DBNull.Value, dd.StockBarcode)
                    drD("ItemRemark3") = If(dd.ItemRemark3 Is Nothing, DBNull.Value, dd.ItemRemark3)
                    drD("AcEInvoiceItemClassificationID") = If(dd.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, dd.AcEInvoiceItemClassificationID)
                    ' The e-invoice line fields are copied, and the description is already cut to
                    ' 300 characters.
                    drD("EInvoiceItemDescription") = dd.EInvoiceItemDescription
                    drD("EInvoiceItemUnitPrice") = dd.EInvoiceItemUnitPrice
                    drD("AcEInvoiceItemTaxTypeID") = dd.AcEInvoiceItemTaxTypeID
                    drD("EInvoiceItemTaxRate") = dd.EInvoiceItemTaxRate
                    drD("EInvoiceItemTaxAmount") = dd.EInvoiceItemTaxAmount
                    drD("EInvoiceItemTaxExemptionDetails") = If(dd.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, dd.EInvoiceItemTaxExemptionDetails)
                    drD("EInvoiceItemAmountExemptedFromTax") = dd.EInvoiceItemAmountExemptedFromTax
                    drD("EInvoiceItemSubTotal") = dd.EInvoiceItemSubTotal
                    drD("EInvoiceItemTotalExcludingTax") = dd.EInvoiceItemTotalExcludingTax
                    drD("EInvoiceItemQuantity") = dd.EInvoiceItemQuantity
                    drD("EInvoiceItemMeasurement") = If(dd.EInvoiceItemMeasurement Is Nothing, DBNull.Value, dd.EInvoiceItemMeasurement)
                    drD("EInvoiceItemDiscountRate") = dd.EInvoiceItemDiscountRate
                    drD("EInvoiceItemDiscountAmount") = dd.EInvoiceItemDiscountAmount
                    drD("EInvoiceItemFeeChargeRate") = dd.EInvoiceItemFeeChargeRate
                    drD("EInvoiceItemFeeChargeAmount") = dd.EInvoiceItemFeeChargeAmount
                    drD("EInvoiceItemProductTariffCode") = If(dd.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, dd.EInvoiceItemProductTariffCode)
                    drD("AcEInvoiceItemOriginCountryID") = If(dd.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, dd.AcEInvoiceItemOriginCountryID)

                    ' The added rows are inserted by daD.Update below.
                    AcCusCreditNoteD.Rows.Add(drD)
                Next
                ' Master rows are written before detail rows, on a connection opened here. The two
                ' Update calls share one transaction, so a detail failure after this leaves no
                ' master row in the table.
                daC.InsertCommand = cb.GetInsertCommand()
                daD.InsertCommand = cbD.GetInsertCommand()
                ' The connection is opened explicitly here, because BeginTransaction needs an open
                ' connection.
                MyConn.Open()
                Using myTrans As SqlClient.SqlTransaction = MyConn.BeginTransaction()
                    ' Each insert command must be given the transaction. SqlClient rejects a
                    ' command on a connection that has a pending local transaction unless the
                    ' command is enlisted in it.
                    daC.InsertCommand.Transaction = myTrans
                    daD.InsertCommand.Transaction = myTrans
                    ' The master row is inserted first, then the lines.
                    daC.Update(AcCusCreditNoteM)
                    daD.Update(AcCusCreditNoteD)
                    ' Commit makes both inserts visible. Without it, disposing the transaction at
                    ' the end of the Using rolls them back.
                    myTrans.Commit()
                End Using
            End Using

            ' Reached only after Commit.
            blnOK = True
        Catch ex As Exception
            ' Any exception, whether from Fill, row building, Update or Commit, is turned into
            ' paramError.
            paramError = ex.Message
            blnOK = False
        End Try
        Return blnOK
    End Function
    ''' <summary>
    ''' Posts the saved credit note through the stored procedure pfPostCusCreditNoteEInvoice, on its
    ''' own connection. It returns False with the exception message on failure.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusCreditNoteM As SmartAcc.DynaMod.Models.AcCusCreditNoteM, ByRef paramError As String) As Boolean
        ' Starts False, and only a call that returns without an exception sets it to True.
        Dim blnOK As Boolean = False
        Try
            ' A fresh connection, separate from the one used for saving. Posting starts only after
            ' the save's transaction has committed.
            Using MyConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                MyConn.Open()
                ' What posting writes is decided inside the procedure. This method passes only the
                ' credit note ID and sees only success or an exception.
                Dim MyCmd As New SqlClient.SqlCommand("EXEC pfPostCusCreditNoteEInvoice @AcCusCreditNoteMID", MyConn)
                MyCmd.CommandType = CommandType.Text
                ' The timeout is 600 seconds, which is ten minutes, for the posting procedure.
                MyCmd.CommandTimeout = 600 'in seconds
                MyCmd.Parameters.AddWithValue("AcCusCreditNoteMID", paramMyAcCusCreditNoteM.AcCusCreditNoteMID)
                ' The row count returned by ExecuteNonQuery is not checked. Any SQL error raised
                ' by the procedure surfaces as an exception.
                MyCmd.ExecuteNonQuery()
                ' An explicit Close before the Using disposes. An exception skips this line, and
                ' the Using still closes the connection.
                MyConn.Close()
            End Using
            blnOK = True
        Catch ex As Exception
            ' The procedure's error message is passed back, and the caller throws it to end the
            ' run.
            paramError = ex.Message
            blnOK = False
        End Try
        Return blnOK
    End Function
#Region "Validation"
    ''' <summary>
    ''' The order of this list is the order in which missing headers are reported.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        ' Resetting here means the list always holds the dotted name, whatever the last file
        ' switched it to.
        colNameDocNumber = "Doc No."
        With FExpectedColumnList
            ' Clear runs first, so calling this again does not duplicate names.
            .Clear()
            ' Eleven names are expected.
            .Add(colNameDocDate)
            .Add(colNameDocNumber)
            .Add(colNameFeeType)
            .Add(colNameDocRefNum)
            .Add(colNameDocItemRemark)
            .Add(colNameDocItemCreditAmount)
            .Add(colNameDocMatricNumber)
            .Add(colNameDocItemTaxType)
            .Add(colNameDocItemEInvoiceItemTaxTypeID)
            .Add(colNameDocItemBaseAmount)
            .Add(colNameDocItemTaxAmount)
        End With
    End Sub
    ''' <summary>
    ''' Returns True when every expected header is present after trimming, and fills
    ''' paramColumnsNotFound with the absent names. Any exception during the check returns False.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        ' Starts False, so an exception during the check returns False.
        Dim blnOK As Boolean = False

        ' The field is reset for every file because the check below can switch it to the undotted
        ' form. Without the reset, a later file with "Doc No." would pass this check, but the row
        ' lookups would still use "Doc No" and fail.
        colNameDocNumber = "Doc No."

        Try
            ' Counts absent headers. The undotted document-number case is not counted.
            Dim missingColCount As Integer = 0
            ' Each expected name is looked up among the columns of the first table, whose headers
            ' the caller has already trimmed.
            For Each expectedColumnName As String In FExpectedColumnList
                ' IndexOf returns -1 for a header that is not in the first table.
                If dsExcelImported.Tables(0).Columns.IndexOf(expectedColumnName) < 0 Then

                    ' The document number column may also come without the trailing dot
                    If expectedColumnName.ToString.ToLower.Equals(colNameDocNumber.ToLower) AndAlso dsExcelImported.Tables(0).Columns.IndexOf(colNameDocNumber.Replace(".", "")) >= 0 Then
                        ' For example, a sheet headed "Doc No" passes, and colNameDocNumber
                        ' becomes "Doc No". The caller's query, both filters and DoCalculate then
                        ' use that name for this file.
                        colNameDocNumber = colNameDocNumber.Replace(".", "")
                    Else
                        ' Names are recorded exactly as expected, so when neither form is present
                        ' the message shows the dotted document-number header.
                        missingColCount = missingColCount + 1
                        paramColumnsNotFound.Add(expectedColumnName)
                    End If
                End If
            Next
            ' Any missing name makes the result False, even when only one of the eleven is absent.
            If missingColCount = 0 Then
                blnOK = True
            Else
                blnOK = False
            End If

        Catch ex As Exception
            ' An exception stops the loop. The names found missing up to that point stay in
            ' paramColumnsNotFound, and they are what the caller reports.
            blnOK = False
        End Try
        Return blnOK
    End Function
#End Region

End Class
