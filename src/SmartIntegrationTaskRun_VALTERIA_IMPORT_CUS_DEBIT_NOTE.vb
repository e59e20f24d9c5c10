Imports System.IO
Imports System.Text
Imports SmartAccLibrary
Imports DevExpress.Spreadsheet
Imports SmartAcc = ValbeRo.EldeNix

''' <summary>
''' Imports customer debit notes from spreadsheet files in the task's import folder, turning each
''' distinct document number into one header with its fee lines. DoSyncData drives the run: it
''' resolves the location, checks each file's columns with IsValidExcelColumns against the list
''' built by DoInit_ExpectedColumnList, skips document numbers already in the database, and hands
''' each new document's rows to DoCalculate. A document that passes DoCalculate is written by
''' DoSaveToDatabase in one transaction and then posted by DoPostingTransaction, in that order, each
''' on its own connection. The column-name fields, _AcLocationID and myConnection are shared state
''' set during DoSyncData and read by the other methods, and colNameDocNumber can change from one
''' file to the next. Each file ends in the Processed or Error subfolder, and the run status records
''' whether any file failed or an exception stopped the run.
''' </summary>
Public Class SmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Replaced in DoSyncData and used by SymeTra, AcCustomer and the tax lookup in
    ''' DoCalculate. Saving and posting open their own connections instead.
    ''' </summary>
    Dim myConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Filled once per run in DoSyncData, either from company settings or from the first location
    ''' found for the company. DoCalculate copies it into every header it builds, so all documents
    ''' of one run share one location, and it is never read from the spreadsheet.
    ''' </summary>
    Dim _AcLocationID As String = ""

    ''' <summary>
    ''' Names every spreadsheet column a file must have before any of its rows is read.
    ''' DoInit_ExpectedColumnList fills it and IsValidExcelColumns walks it in order, so missing
    ''' columns are reported in the order they were added.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' Column names as they must appear in the first table once DoSyncData has trimmed surrounding
    ''' spaces from the headers; for example, a header cell written as " Invoice Number " still
    ''' matches its field here.
    ''' </summary>
    Dim colNameDocDate As String = "System Log Date"
    ''' <summary>
    ''' The only column-name field that changes at run time. IsValidExcelColumns may switch it to
    ''' the dotless form for one file, and the grouping query, both row filters and DoCalculate then
    ''' all read the switched name for that file.
    ''' </summary>
    Dim colNameDocNumber As String = "Doc No."
    ''' <summary>
    ''' The fee head text decides the e-invoice item classification, both in DoSyncData's log and in
    ''' the item DoCalculate stores; the text itself is not saved on the item.
    ''' </summary>
    Dim colNameFeeType As String = "Fee Head Name"
    ''' <summary>
    ''' The invoice number must not be blank. DoCalculate stores it as both the linked invoice ID
    ''' and the document's your-reference, and it is one of the four header columns that must agree
    ''' across all rows of a document.
    ''' </summary>
    Dim colNameDocRefNum As String = "Invoice Number"

    ''' <summary>
    ''' Item text: it becomes ItemRemark1 in full and, cut to 300 characters, the e-invoice item
    ''' description.
    ''' </summary>
    Dim colNameDocItemRemark As String = "Description"
    ''' <summary>
    ''' Used in two roles: as one of the header columns that must agree across a document's rows,
    ''' and as the customer ID itself once DoSyncData has confirmed a customer with that ID exists.
    ''' </summary>
    Dim colNameDocMatricNumber As String = "Matric Number"
    ''' <summary>
    ''' Holds a tax code that DoCalculate looks up in AcTax to get the percent and the expected
    ''' e-invoice tax type. A blank cell means the item has no tax code and must then be declared
    ''' with e-invoice tax type "06".
    ''' </summary>
    Dim colNameDocItemTaxType As String = "TaxType"
    ''' <summary>
    ''' Padded on the left with zeros to two characters before any use, so a cell holding 6 becomes
    ''' "06" and a cell holding "02" stays "02". The padded value is what DoCalculate compares
    ''' against the tax code's mapped type.
    ''' </summary>
    Dim colNameDocItemEInvoiceItemTaxTypeID As String = "AcEInvoiceItemTaxTypeID"
    ''' <summary>
    ''' The item price before tax. With quantity fixed at 1 and no discount, DoCalculate uses it
    ''' unchanged as unit price, gross total and total price.
    ''' </summary>
    Dim colNameDocItemBaseAmount As String = "Base Amount"
    ''' <summary>
    ''' The sheet's own tax figure. It is stored as the item's tax amount after DoCalculate has
    ''' checked it against the tax code's percent of the base amount.
    ''' </summary>
    Dim colNameDocItemTaxAmount As String = "Tax Amount"
    ''' <summary>
    ''' Read as the item's amount including tax; DoCalculate uses it only for the total check
    ''' against base plus tax, not as a stored value.
    ''' </summary>
    Dim colNameDocItemDebitAmount As String = "Debit Amount"

    ''' <summary>
    ''' Adds nothing of its own; the trigger method is passed straight to the base class.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' Identifies this task to the base class.
        AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.VALTERIA_IMPORT_CUS_DEBIT_NOTE
    End Sub

    ''' <summary>
    ''' Processes every matching file in the import folder for one run. Control goes file by file,
    ''' then document number by document number, then through DoCalculate, DoSaveToDatabase and
    ''' DoPostingTransaction. Validation failures are counted per file and decide where the file is
    ''' moved, while setup, save and post errors are thrown to the single Catch at the end, which
    ''' stops the whole run.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' One timestamp per run, shared by every task-log entry so they group together.
        ' myLogCounter numbers the files within it.
        Dim myLogDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myLogCounter As Integer = 0
        Dim myLocationID As String = String.Empty

        ' Must run before IsValidExcelColumns, which only walks the list built here; with the list
        ' still empty, that check would find nothing missing and accept any file.
        DoInit_ExpectedColumnList()
        ' Replaces the shared connection with one built from the task's connection string; it is
        ' not opened here. The data adapter in DoCalculate opens and closes it around each Fill,
        ' as SqlDataAdapter does with a connection it finds closed.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        'EInvoice Rest API Client 
        Dim myCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' One API client per run; DoCalculate reads only its EInvoiceVersion.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' The company setting's location is tried first; the fallback query further down runs only
        ' when this is empty and at least one file is waiting.
        _AcLocationID = myCompanySetting.AcLocationID

        Dim myMatricNumber As String = ""

        Try
            Dim myIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)
            Dim intImportCount As Integer = 0
            Dim intTotalFileToImportCount As Integer = 0

            ' The import folder itself is scanned, and Error and Processed are its subfolders.
            ' Because the scan below is top-level only, files already moved into either subfolder
            ' are not picked up again.
            Dim myFilePath As String = ImportPath
            Dim myFilePattern As String = FileFormatFileName
            Dim myErrorPath As String = Path.Combine(myFilePath, "Error")
            Dim myProcessedPath As String = Path.Combine(myFilePath, "Processed")

            ' Only files whose names match the configured pattern are taken, and the pattern may
            ' use the usual * and ? wildcards. A missing import folder makes GetFiles throw, and
            ' the outer Catch then marks the run Failed without touching any file.
            Dim lstFiles() As String = Directory.GetFiles(myFilePath, myFilePattern, SearchOption.TopDirectoryOnly)
            ' Files are processed in sorted name order, so the files' name order decides which
            ' file creates a shared document number first.
            Array.Sort(lstFiles)
            intTotalFileToImportCount = lstFiles.Length
            ' The bar counts files, not documents.
            pbarMaster.Properties.Maximum = intTotalFileToImportCount
            pbarMaster.Position = 0

            Dim blnProcessFile As Boolean = True
            ' Set for a file rejected on its columns or with any counted failure. It is never
            ' cleared within a run, so one bad file makes the run end Failed even when every later
            ' file imports cleanly.
            Dim blnHasFailedFile As Boolean = False

            ' With no files there is no location lookup, no location check and no loop, and the
            ' run ends with status Success.
            If intTotalFileToImportCount > 0 Then

                ' Collects only the location error, which becomes the message of the exception
                ' thrown a few lines below.
                Dim myLogger As New StringBuilder

                ' When the company setting has no location, the first AcLocation row for the
                ' company is used. With no ORDER BY, which row comes first is up to the database.
                If String.IsNullOrEmpty(_AcLocationID) Then
                    ' The company ID goes in as a parameter through SymeTra instead of being
                    ' joined into the SQL text.
                    Dim cmd As New SymeTra("SELECT AcLocationID FROM AcLocation WHERE AcCompanyID = @AcCompanyID#s")
                    cmd.SetParameter("AcCompanyID", AcCompanyID, True)
                    Dim dtLocation As DataTable = cmd.ExecuteDataTable(myConnection)
                    If dtLocation.Rows.Count > 0 Then
                        ' Only the first returned row is used; any further locations of the
                        ' company are ignored.
                        _AcLocationID = dtLocation.Rows(0)("AcLocationID").ToString
                    End If
                End If

                ' Checked only when there is at least one file, so an empty folder never fails on
                ' a missing location.
                If SmartIntegrationLib.IsLocationExists(_AcLocationID, myDBConnection) = False Then
                    ' The message is shown in the screen log here and reaches SyncErrorLog through
                    ' the exception thrown below, so it appears once in each.
                    DoAddLog(String.Format("Location ID: {0} not found.", _AcLocationID))

                    myLogger.AppendLine(String.Format("Location ID: {0} not found.", _AcLocationID))
                    ' The Failed status set here is exactly what the check below tests, so this
                    ' assignment is what stops the run before any file is opened.
                    SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                    blnProcessFile = False
                End If

                ' Throwing sends the message to the outer Catch, which writes it to SyncErrorLog
                ' and marks the run Failed before any file is touched.
                If SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed Then
                    Throw New Exception(myLogger.ToString)
                End If

            End If

            ' Reached only when setup passed or there were no files at all; with an empty file
            ' list the loop body never runs.
            If blnProcessFile Then
                For Each strFile As String In lstFiles
                    ' Reset per file so one file's state does not carry into the next.
                    SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
                    ' Both counters start at zero and advance together, so myLogCounter always
                    ' equals the file's position in sorted order and ties each task-log entry to
                    ' its file.
                    intImportCount = intImportCount + 1
                    myLogCounter = myLogCounter + 1

                    ' The n0 format adds group separators and no decimals, so file 1234 of 2000
                    ' shows as 1,234/2,000 in a culture that groups digits with commas.
                    lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", strFile, intImportCount.ToString("n0"), intTotalFileToImportCount.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    ' Advanced before the file is processed, so the bar reaches its maximum as the
                    ' last file starts, not when it finishes.
                    pbarMaster.Position += 1
                    ' Lets the label and progress bar repaint between steps. Other queued UI
                    ' events can also run in the middle of the import.
                    Application.DoEvents()

                    ' A fresh buffer per file holds only this file's column report, so the screen
                    ' log shows just the columns missing from the current file and not those of
                    ' earlier ones.
                    Dim xlsLogger As New StringBuilder

                    Dim myImportLib As New SmartExcelLib
                    ' The file is loaded into a DataSet, and from here on only its first table is
                    ' read, so any further tables in it are ignored.
                    myImportLib.DoImportFile(strFile, True)

                    Dim dsExcelData As DataSet = myImportLib.DatasetForProcessing

                    'trim colName spaces
                    For Each column As DataColumn In dsExcelData.Tables(0).Columns
                        ' Renaming in place means every later lookup by name, including
                        ' DataView.ToTable and the row filters, sees the trimmed names. Two
                        ' headers that trim to the same text make the rename throw a
                        ' duplicate-name error, which the outer Catch turns into a failed run with
                        ' this file left in place.
                        column.ColumnName = column.ColumnName.Trim()
                    Next

                    ' Filled by IsValidExcelColumns through ByRef; a new list per file keeps one
                    ' file's missing names out of the next file's report.
                    Dim lstColumnNotFound As New List(Of String)

                    ' Besides checking, this call can switch colNameDocNumber to the dotless form
                    ' for this file, so it has to run before the grouping query and the row
                    ' filters, which all read that name.
                    If IsValidExcelColumns(dsExcelData, lstColumnNotFound) = False Then
                        xlsLogger.AppendLine()
                        ' The same text goes both to the per-file buffer, shown on screen, and to
                        ' the run's SyncErrorLog, each followed by one line per missing column
                        ' name.
                        xlsLogger.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", strFile, vbCrLf))
                        SyncErrorLog.AppendLine()
                        SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", strFile, vbCrLf))

                        For Each colName As String In lstColumnNotFound
                            xlsLogger.AppendLine(String.Format("{0}", colName))
                            SyncErrorLog.AppendLine(String.Format("{0}", colName))
                        Next
                        DoAddLog(xlsLogger.ToString)

                        ' Created on demand, so the first invalid file in a folder that has never
                        ' had an Error subfolder can still be moved.
                        If Directory.Exists(myErrorPath) = False Then
                            Directory.CreateDirectory(myErrorPath)
                        End If

                        Try
                            ' Overwrite is on, so a same-named file already in Error is replaced.
                            ' A failed move is only logged, and the file stays in the import
                            ' folder for the next run.
                            File.Copy(strFile, Path.Combine(myErrorPath, Path.GetFileName(strFile)), True)
                            File.Delete(strFile)
                        Catch ex As Exception
                            ' Only SyncErrorLog records the failed move; the screen log shows the
                            ' column report above but not this error.
                            SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myErrorPath, ex.Message))
                        End Try
                        ' An invalid file is moved to Error and none of its rows is read.
                        blnHasFailedFile = True
                        ' Skips document grouping entirely for this file; the failed-file flag has
                        ' already been set, so the run will end Failed.
                        Continue For
                    End If

                    ' Each distinct non-blank document number becomes one document. Rows with a
                    ' blank number are ignored and are not counted as failures.
                    Dim lstDoc = (From row As DataRow In dsExcelData.Tables(0).Rows
                                  Select row, docNo = row.Field(Of String)(colNameDocNumber)
                                  Where Not String.IsNullOrEmpty(docNo)
                                  Select docNo).Distinct.ToList


                    ' intDocMax counts every distinct number in the file, including ones later
                    ' skipped as already existing, so the progress text counts documents seen
                    ' rather than documents created.
                    Dim intDocCtr As Integer = 0
                    Dim intDocMax As Integer = lstDoc.Count
                    ' Reset per file; any value above zero sends the file to Error.
                    Dim intFailedToImportCount As Integer = 0

                    ' Each document number is handled on its own: a rejection or skip of one does
                    ' not stop the next, but a save or post error is thrown and stops the whole
                    ' run in the middle of this file.
                    For Each docNo As String In lstDoc
                        intDocCtr += 1
                        ' The label is updated and logged per document, and Application.DoEvents
                        ' lets it repaint before the database checks for this document begin.
                        lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", docNo, intDocCtr.ToString("n0"), intDocMax.ToString("n0"))
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        ' A document number already in the database is skipped without counting as
                        ' a failure. A file whose documents all exist still goes to Processed, so
                        ' a re-dropped file is harmless to re-run.
                        If SmartIntegrationLib.IsExists_AcCusDebitNoteMID(docNo, myDBConnection) = False Then
                            ' Reached only when no debit note with this number exists yet; work in
                            ' this branch either creates the document, counts a failure for it, or
                            ' throws.
                            DoAddLog(String.Format("Creating New Document: {0}", docNo))
                            Application.DoEvents()
                            ' The view covers the whole first table; only the row filter set below
                            ' narrows it to this document's rows.
                            Dim dv As New DataView(dsExcelData.Tables(0))
                            ' The column name is bracketed because it contains a space and a dot.
                            ' The value goes through SetParameter, not string concatenation.
                            Dim cmd As New SymeTra(String.Format("[{0}] = @DocumentNumber#s", colNameDocNumber))
                            cmd.SetParameter("DocumentNumber", docNo, True)
                            ' GenerateScript(False) supplies the filter text with the document
                            ' number written in, since a DataView row filter takes an expression,
                            ' not parameters. The same command object is reused for the item view
                            ' further down.
                            dv.RowFilter = cmd.GenerateScript(False)


                            ' VB array bounds are upper indexes, so caseCol(3) holds four names
                            ' and dCaseCol(6) holds seven.
                            Dim caseCol(3) As String

                            ' Only these four columns are copied into dtCopy, and they are all
                            ' DoCalculate reads for the header apart from the customer column
                            ' added below.
                            caseCol(0) = colNameDocDate
                            caseCol(1) = colNameDocNumber
                            caseCol(2) = colNameDocRefNum
                            caseCol(3) = colNameDocMatricNumber

                            ' ToTable(True, ...) keeps one row per distinct combination of date,
                            ' number, reference and matric number. A document whose rows disagree
                            ' on any of these yields several header rows; it counts as a failure
                            ' and is not created.
                            Dim dtCopy As DataTable = dv.ToTable(True, caseCol)
                            ' Added empty and filled per row below with the checked matric number;
                            ' DoCalculate reads the customer ID from this column rather than from
                            ' the sheet's own columns.
                            dtCopy.Columns.Add("AcCustomerID", GetType(String))
                            If dtCopy.Rows.Count > 1 Then
                                ' Example: two rows of document DN1 with invoice numbers INV1 and
                                ' INV2 give two distinct header rows, so DN1 is rejected here with
                                ' this message and none of its rows is saved.
                                Dim errHeader As String = String.Format("Date, reference or matric number differ between lines of Document: {0}", docNo)
                                DoAddLog(errHeader)
                                SyncErrorLog.AppendLine(errHeader)
                                AddToTaskLog(myLogDateTime, myLogCounter, strFile, 0, 0, 0, errHeader, "")
                                intFailedToImportCount += 1
                                ' This Continue For belongs to the document loop, so it moves
                                ' straight on to the next document number.
                                Continue For
                            End If

                            ' Past the check above dtCopy holds at most one row, so this body runs
                            ' at most once per document, and each Continue For inside it ends the
                            ' work on the current document.
                            For Each dr As DataRow In dtCopy.Rows

                                ' Kept outside the loops, so it holds the last matric number read.
                                myMatricNumber = dr.Item(colNameDocMatricNumber).ToString()
                                ' A fresh buffer per header row keeps each customer message
                                ' separate in SyncErrorLog, the screen log and the task log.
                                Dim xlogger As New StringBuilder

                                ' Existence is checked with the matric number exactly as read;
                                ' DoCalculate later loads the customer record with the same value.
                                If SmartIntegrationLib.IsExists_AcCustomerID(myMatricNumber, myDBConnection) = False Then
                                    xlogger.AppendLine(String.Format("Customer record not found Matric No : {0}", myMatricNumber))
                                    SyncErrorLog.Append(xlogger.ToString)
                                    DoAddLog(xlogger.ToString)
                                    AddToTaskLog(myLogDateTime, myLogCounter, strFile, 0, 0, 0, xlogger.ToString(), "")
                                    ' The failure is counted and nothing is built, so this
                                    ' document is not created and the file will be moved to Error
                                    ' at the end.
                                    intFailedToImportCount += 1
                                Else

                                    ' The matric number is used directly as AcCustomerID; only its
                                    ' existence was checked above.
                                    Dim theAcCustomerID As String = myMatricNumber

                                    dr.Item("AcCustomerID") = theAcCustomerID

                                    ' These values are read as text here only for logging and for
                                    ' the reference check below; DoCalculate reads the same
                                    ' columns again from dtCopy.
                                    Dim documentDateString As String = dr.Item(colNameDocDate).ToString()
                                    Dim documentNumber As String = dr.Item(colNameDocNumber).ToString()
                                    Dim refDocumentNo As String = dr.Item(colNameDocRefNum).ToString()

                                    ' Header values are logged before any check, so a document
                                    ' rejected later still shows in the log what was read for it.
                                    DoAddLog(String.Format("Document Date: {0}", documentDateString))
                                    DoAddLog(String.Format("Customer ID : {0}", theAcCustomerID))
                                    DoAddLog(String.Format("Debit Note (DN) Number : {0}", documentNumber))
                                    DoAddLog(String.Format("Ref. Document Number : {0}", refDocumentNo))

                                    Application.DoEvents()

                                    'Validate Reference Document No
                                    lblProgress.Text = String.Format("Validate Ref. Reference: {0}...", refDocumentNo)
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    ' A blank invoice number is caught here, before DoCalculate,
                                    ' which stores the invoice number as both the linked invoice
                                    ' ID and the reference.
                                    If String.IsNullOrEmpty(refDocumentNo) Then
                                        Dim strMsg As String = String.Format("Record (Doc No.: {0}) skipped due to missing Ref. Document", documentNumber)
                                        DoAddLog(strMsg)
                                        AddToTaskLog(myLogDateTime, myLogCounter, strFile, 0, 0, 0, strMsg, "")
                                        intFailedToImportCount += 1
                                        Application.DoEvents()
                                        ' Continue For moves to the next header row of the same
                                        ' document, not to the next document number.
                                        Continue For
                                    End If

                                    ' The same document-number filter is reused, so every header
                                    ' row of this document gets all of the document's item rows.
                                    ' The items are not narrowed to the matching matric number or
                                    ' date.
                                    Dim dvDCD As New DataView(dsExcelData.Tables(0))
                                    ' Reuses the SymeTra command built for the header, so the item
                                    ' filter is identical to the header filter, including any
                                    ' dotless document-number column switched to for this file.
                                    dvDCD.RowFilter = cmd.GenerateScript(False)

                                    ' These seven item columns are copied into dtItemCopy, and
                                    ' DoCalculate reads exactly these by name, so a column it
                                    ' reads must also be listed here or the read throws.
                                    Dim dCaseCol(6) As String
                                    ' The fee head is copied along with the item values so that
                                    ' DoCalculate can derive the classification per item.
                                    dCaseCol(0) = colNameFeeType
                                    dCaseCol(1) = colNameDocItemRemark
                                    dCaseCol(2) = colNameDocItemDebitAmount
                                    dCaseCol(3) = colNameDocItemTaxType
                                    dCaseCol(4) = colNameDocItemEInvoiceItemTaxTypeID

                                    dCaseCol(5) = colNameDocItemBaseAmount
                                    dCaseCol(6) = colNameDocItemTaxAmount

                                    ' ToTable(False, ...) keeps duplicate item rows, so two
                                    ' identical fee lines stay as two items.
                                    Dim dtItemCopy As DataTable = dvDCD.ToTable(False, dCaseCol)

                                    'Detail: Loop through each row for each document
                                    Dim intItemNo As Integer = 0
                                    ' This loop only logs and normalises amounts. The document
                                    ' itself is built from dtItemCopy in DoCalculate.
                                    For Each drItem As DataRow In dtItemCopy.Rows
                                        ' Numbers the items from 1 in sheet order for the log;
                                        ' DoCalculate numbers them again the same way when it
                                        ' builds the stored items.
                                        intItemNo += 1

                                        Dim Remark As String = drItem.Item(colNameDocItemRemark).ToString()
                                        ' These are fixed values; they appear in the log only so
                                        ' it matches what DoCalculate stores.
                                        Dim Qty As Decimal = 1
                                        Dim Disc As Decimal = 0
                                        Dim Baseamount As Decimal = 0
                                        Dim Taxamount As Decimal = 0
                                        Dim Amount As Decimal = 0

                                        ' Blank or unparseable amounts are written back as 0 into
                                        ' dtItemCopy, which DoCalculate reads. DoCalculate
                                        ' converts the debit amount with Convert.ToDecimal, so
                                        ' without this write-back text there would throw.
                                        If Decimal.TryParse(drItem.Item(colNameDocItemBaseAmount).ToString, Baseamount) = False Then
                                            ' Parsing follows the current culture. Example: a cell
                                            ' holding abc or nothing fails TryParse and becomes 0
                                            ' both here and in dtItemCopy, while 1,250.00 parses
                                            ' to 1250 in a culture that uses commas for grouping.
                                            drItem.Item(colNameDocItemBaseAmount) = 0
                                            Baseamount = 0
                                        End If

                                        If Decimal.TryParse(drItem.Item(colNameDocItemTaxAmount).ToString, Taxamount) = False Then
                                            ' Same write-back as the base amount; a zeroed tax
                                            ' then still has to pass DoCalculate's tax check
                                            ' against the tax code's percent, so it passes only
                                            ' when the percent of the base rounds to within 0.01
                                            ' of zero.
                                            drItem.Item(colNameDocItemTaxAmount) = 0
                                            Taxamount = 0
                                        End If

                                        If Decimal.TryParse(drItem.Item(colNameDocItemDebitAmount).ToString, Amount) = False Then
                                            ' A zeroed debit amount still has to equal base plus
                                            ' tax in DoCalculate, so a blank or unreadable debit
                                            ' cell passes only when base and tax are also zero.
                                            drItem.Item(colNameDocItemDebitAmount) = 0
                                            Amount = 0
                                        End If

                                        ' Logged as read; the tax code is resolved against AcTax
                                        ' only inside DoCalculate.
                                        Dim theTaxType As String = drItem.Item(colNameDocItemTaxType).ToString()
                                        ' Trimmed, case-insensitive "tuition fee" gives "010"; any
                                        ' other fee head, including blank, gives "022".
                                        ' DoCalculate repeats the same rule for the stored item.
                                        Dim theClassification As String = IIf(drItem.Item(colNameFeeType).ToString().Trim.ToLower.Equals("tuition fee"), "010", "022")

                                        'E-Invoice Item Tax Type ID
                                        Dim theEInvoiceItemTaxTypeID As String = drItem.Item(colNameDocItemEInvoiceItemTaxTypeID).ToString().PadLeft(2, "0"c)
                                        '--

                                        DoAddLog(String.Format("   Item No: {0}", intItemNo.ToString))
                                        ' The log lines format with N0 and N2, so 1234.5 prints as
                                        ' 1,234.50 in a culture with comma grouping; the stored
                                        ' values are not rounded by this formatting.
                                        DoAddLog(String.Format("   Item Remark 1 : {0}", Remark))
                                        DoAddLog(String.Format("   Quantity : {0}", Qty.ToString("N0")))
                                        DoAddLog(String.Format("   Base Amount : {0}", Baseamount.ToString("N2")))
                                        DoAddLog(String.Format("   Discount : {0}", Disc.ToString("N2")))
                                        DoAddLog(String.Format("   Tax : {0}", theTaxType))
                                        DoAddLog(String.Format("   TaxAmt : {0}", Taxamount.ToString("N2")))
                                        DoAddLog(String.Format("   Amount : {0}", Amount.ToString("N2")))
                                        DoAddLog(String.Format("   Item Tax Type ID : {0}", theEInvoiceItemTaxTypeID))
                                        DoAddLog(String.Format("   Classification : {0}", theClassification))
                                        Application.DoEvents()

                                    Next

                                    'End for Loop each row for each document (Details)

                                    Dim myMyAcCusDebitNoteM As New SmartAcc.DynaMod.Models.AcCusDebitNoteM
                                    Dim myMyAcCusDebitNoteD As New List(Of SmartAcc.DynaMod.Models.AcCusDebitNoteD)
                                    Dim errMsg As String = String.Empty
                                    ' A validation failure counts against the file and skips only
                                    ' this header row. The file then ends in the Error folder, but
                                    ' other documents in it that passed are still saved and
                                    ' posted.
                                    If DoCalculate(dtCopy, dtItemCopy, myMyAcCusDebitNoteM, myMyAcCusDebitNoteD, myCompanySetting, myEInvoiceApiClient, errMsg) = False Then
                                        ' The same error text goes to the screen log, to
                                        ' SyncErrorLog prefixed with the document number, and to
                                        ' the task log under this file's counter.
                                        DoAddLog(errMsg)
                                        SyncErrorLog.AppendLine(String.Format("{0}: {1}", docNo, errMsg))
                                        AddToTaskLog(myLogDateTime, myLogCounter, strFile, 0, 0, 0, errMsg, "")
                                        intFailedToImportCount += 1
                                        Continue For
                                    End If

                                    lblProgress.Text = String.Format("Saving document: {0}...", docNo)
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    ' The save is reached only after DoCalculate has returned
                                    ' True, so the models passed here are complete, with item
                                    ' totals already summed into the header.
                                    Dim errSaveMsg As String = String.Empty
                                    ' Save and post failures are thrown, not counted. The outer
                                    ' Catch ends the whole run, leaves this file in the import
                                    ' folder, and leaves later files untouched.
                                    If DoSaveToDatabase(myMyAcCusDebitNoteM, myMyAcCusDebitNoteD, errSaveMsg) = False Then
                                        Throw New Exception(errSaveMsg)
                                    End If

                                    ' Posting is reached only when the save returned True, and it
                                    ' passes just the document number, so it works on the row the
                                    ' save has just committed.
                                    lblProgress.Text = String.Format("Posting document: {0}...", docNo)
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    Dim errPostMsg As String = String.Empty
                                    ' Posting runs on its own connection after the save has
                                    ' committed, with no shared transaction. A posting failure
                                    ' therefore leaves the saved document in the database.
                                    If DoPostingTransaction(myMyAcCusDebitNoteM, errPostMsg) = False Then
                                        Throw New Exception(errPostMsg)
                                    End If
                                End If
                            Next
                            'End of Document group
                        Else
                            'Document Already exists. Skipped
                            DoAddLog(String.Format("Record skipped due to Document already exists: {0}", docNo))
                            Application.DoEvents()
                        End If
                    Next

                    ' Both folders are created after every file that got past the column check,
                    ' whichever of them the file goes to.
                    If Directory.Exists(myProcessedPath) = False Then
                        Directory.CreateDirectory(myProcessedPath)
                    End If

                    If Directory.Exists(myErrorPath) = False Then
                        Directory.CreateDirectory(myErrorPath)
                    End If

                    ' Processed is the default destination; only a counted failure in this file
                    ' changes it.
                    Dim myDestinationFolder As String = myProcessedPath

                    ' A single failed header row sends the whole file to Error, including
                    ' documents from it that were imported.
                    If intFailedToImportCount > 0 Then
                        ' Any counted failure, whether a missing customer, a blank invoice number,
                        ' header rows that disagree or a DoCalculate rejection, sends the whole
                        ' file here.
                        myDestinationFolder = myErrorPath
                        blnHasFailedFile = True
                    End If

                    ' Copy-then-delete with overwrite replaces any same-named file in the
                    ' destination. If Delete fails after the Copy, the file stays in the import
                    ' folder as well and is picked up again next run. Its already imported
                    ' documents are then skipped as existing.
                    Try
                        File.Copy(strFile, Path.Combine(myDestinationFolder, Path.GetFileName(strFile)), True)
                        File.Delete(strFile)
                    Catch ex As Exception
                        ' A failed move is only logged on screen; the counted failures and the
                        ' failed-file flag for the run stay as they were.
                        DoAddLog(ex.Message)
                        Application.DoEvents()
                    End Try
                Next

            End If
            lblProgress.Text = "Process completed."
            Application.DoEvents()
            ' Success means the loop finished with no file moved to Error. An exception reaching
            ' the Catch below also marks the run as Failed.
            SyncStatus = If(blnHasFailedFile, SmartIntegrationTaskBase.SyncStatusEnum.Failed, SmartIntegrationTaskBase.SyncStatusEnum.Success)

        Catch ex As Exception
            ' Reached for setup errors, thrown save or post errors and any unexpected exception,
            ' such as a missing item column when DataView.ToTable builds the item table.
            lblProgress.Text = "Process completed with errors."
            ' Any exception ends processing of the current and all remaining files; none of them
            ' is moved.
            SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
            ' Only the exception message is kept, without a stack trace; the per-document messages
            ' already written to SyncErrorLog stay above it.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the header and item models from one document's rows and checks the amounts. It
    ''' returns False with paramError set on the first rule broken; any exception is also turned
    ''' into False with its message. Each header row overwrites the ByRef outputs, so the caller
    ''' receives the result of the last row.
    ''' </summary>
    Private Function DoCalculate(paramCusDebitNoteM As DataTable, paramCusDebitNoteD As DataTable,
                          ByRef paramAcCusDebitNoteM As SmartAcc.DynaMod.Models.AcCusDebitNoteM,
                          ByRef paramAcCusDebitNoteD As List(Of SmartAcc.DynaMod.Models.AcCusDebitNoteD),
                          ByVal paramCompanySetting As SmartCompanySystemSetting,
                          ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                          ByRef paramError As String) As Boolean

        ' Starts False so that any exception, caught at the end, leaves the method returning
        ' False.
        Dim blnResult As Boolean = False

        Try

            ' Every header and item created by this import records this fixed user name as both
            ' creator and editor.
            Dim MyUserName As String = "SMART"
            ' Read once, so the header and all its items carry identical create and edit times.
            Dim myCurrentDateTime As Date = Now

            ' One pass per header row; DoSyncData rejects a document before this call when it has
            ' more than one, so in practice one header is built per call.
            For Each dcRow As DataRow In paramCusDebitNoteM.Rows

                Dim theAcCompanyID As String = Me.AcCompanyID
                ' Document number, date and invoice number come from dtCopy, which holds only the
                ' four header columns plus the customer column.
                Dim theAcCusDebitNoteMID As String = dcRow.Item(colNameDocNumber).ToString()
                Dim theDocNoDocDate As String = dcRow.Item(colNameDocDate).ToString()
                Dim theDocNoRef As String = dcRow.Item(colNameDocRefNum).ToString()
                ' The date text must be a one- or two-digit day, an English three-letter month and
                ' a four-digit year, separated by hyphens. Any other text makes ParseExact throw,
                ' and the Catch returns False with that message.
                Dim theDocumentDate As Date = Date.ParseExact(theDocNoDocDate, "d-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture)
                Dim theAcLocationID As String = _AcLocationID
                ' This column is added by DoSyncData; a table without it makes this read throw,
                ' and the method then returns False with that message.
                Dim theAcCusCustomerID As String = dcRow.Item("AcCustomerID").ToString()

                ' Built fresh for each header row and handed to the caller only at the end, after
                ' every item has passed its checks.
                Dim myMyAcCusDebitNoteM As New SmartAcc.DynaMod.Models.AcCusDebitNoteM
                Dim myMyAcCusDebitNoteD As New List(Of SmartAcc.DynaMod.Models.AcCusDebitNoteD)

                ' Local aliases only: the same company setting and API client objects serve every
                ' header and item built in this call.
                Dim myCompanySetting As SmartCompanySystemSetting = paramCompanySetting
                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                ' The customer record is loaded on the shared myConnection using the matric number
                ' as its ID; its ship-to and e-invoice buyer fields are copied onto the header
                ' below.
                Dim myCustomer As New SmartAcc.DynaMod.Models.AcCustomer(theAcCusCustomerID, myConnection)

                With myMyAcCusDebitNoteM
                    ' The header key is the sheet's document number, the same value DoSyncData
                    ' checked for existence before calling.
                    .AcCusDebitNoteMID = theAcCusDebitNoteMID
                    .AcCustomerID = theAcCusCustomerID
                    .AcLocationID = theAcLocationID
                    .DocumentDate = theDocumentDate

                    ' Fixed term and salesman IDs; no spreadsheet column feeds them.
                    .AcTermID = "CASH"
                    .AcSalesmanID = "NA"

                    ' The header totals start at zero and are replaced by sums over the items once
                    ' the item loop has finished.
                    .DocumentItemGrossTotal = 0
                    .DocumentItemDiscountTotal = 0
                    .DocumentItemTotalPrice = 0
                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0
                    .DocumentNetAmount = 0
                    .DocumentCentBalance = 0
                    .DocumentFinalAmount = 0

                    .AcCurrencyID = "MYR"
                    .CurrencyRate = 1
                    .DocumentLocalItemTotalPrice = 0
                    .DocumentLocalDiscountAmount = 0
                    .DocumentLocalNetAmount = 0
                    .DocumentLocalCentBalance = 0
                    .DocumentLocalFinalAmount = 0
                    ' The sheet's invoice number is stored both as the linked invoice and as "your
                    ' reference"; RefDocumentNo stays empty.
                    .AcCusInvoiceMID = theDocNoRef
                    .DocumentReason = String.Empty
                    .RefDocumentNo = String.Empty
                    .DocumentRemark = String.Empty
                    .ExtraRemark1 = String.Empty
                    .ExtraRemark2 = String.Empty
                    .ExtraRemark3 = String.Empty
                    .ExtraRemark4 = String.Empty
                    .DocumentNote = String.Empty
                    ' Each imported note starts uncancelled.
                    .IsCancel = "N"

                    .DocumentYourReference = theDocNoRef

                    .ShipToRemark = String.Empty
                    .ShipToShipVia = String.Empty
                    ' Ship-to details come from the customer record, not from the sheet; the
                    ' ship-to remark and ship-via stay empty.
                    .ShipToAddress1 = myCustomer.ShipToAddress1
                    .ShipToAddress2 = myCustomer.ShipToAddress2
                    .ShipToAddress3 = myCustomer.ShipToAddress3
                    .ShipToAddress4 = myCustomer.ShipToAddress4
                    .ShipToPhone1 = myCustomer.ShipToPhone1
                    .ShipToPhone2 = myCustomer.ShipToPhone2
                    .ShipToFax = myCustomer.ShipToFax
                    .ShipToContact1 = myCustomer.ShipToContact1
                    .ShipToContact2 = myCustomer.ShipToContact2
                    .ShipToAttention = myCustomer.ShipToAttention
                    ' Create and edit stamps are identical, which is how a newly created note
                    ' looks in this table.
                    .CreateBy = MyUserName
                    .CreateDate = myCurrentDateTime
                    .EditBy = MyUserName
                    .EditDate = myCurrentDateTime
                    .Stamp = 0
                    .AcCountryID = String.Empty
                    .AcCompanyID = theAcCompanyID

                    ' GST is off at header level, and SVT and SLT are also set off below, even
                    ' when an item's tax code maps to one of those types; item tax is carried by
                    ' the tax code, percent and amount on each item.
                    .IsEnableGST = "N"

                    ' The GST breakdown totals start at zero and are overwritten by item sums
                    ' after the item loop.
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

                    ' Header accounts come from company settings, so every imported document posts
                    ' to the same debtor control, discount and tax accounts.
                    .AccountNoTrade = myCompanySetting.AccountNoTradeDebtorControl
                    .AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                    .AcAccountJobID = myCompanySetting.AcAccountJobID
                    .AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
                    .AccountNoTax = myCompanySetting.AccountNoSalesTax
                    ' Cent rounding is off, and the cent balance stays 0 when the totals are
                    ' filled in after the items.
                    .IsRoundCent = "N"

                    .ExportDeclarationNumber = String.Empty

                    .IsEnableSVT = "N"
                    .IsEnableSLT = "N"
                    .SSTExemptionCertNumber = String.Empty

                    .AcShippingMethodID = String.Empty

                    'E-Invoice MYS
                    If myCompanySetting.IsEInvoiceMYSEffective(theDocumentDate) = True Then
                        ' The flag follows the company setting's effective-date test applied to
                        ' the document date, so one file can yield Y for later-dated notes and N
                        ' for earlier ones.
                        .IsEnableEInvoiceMYS = "Y"
                    Else
                        .IsEnableEInvoiceMYS = "N"
                    End If
                    ' Each note enters the e-invoice flow as Open with empty status fields; the
                    ' submission itself is not part of this import.
                    .AcEInvoiceDocumentFlowID = "Open"
                    .AcEInvoiceDocumentStatusID = String.Empty
                    .AcEInvoiceDocumentOverallStatusID = String.Empty
                    ' These schedule dates start as Nothing, which DoSaveToDatabase writes as
                    ' NULL.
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

                    ' Supplier e-invoice details come from company settings and buyer details from
                    ' the customer record loaded above; none of them is read from the sheet.
                    .EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName

                    ' The buyer's registered name is the customer record's, not anything in the
                    ' spreadsheet.
                    .EInvoiceRegName_Buyer = myCustomer.EInvoiceRegName
                    .EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN

                    .EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber
                    .EInvoiceSupplierIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                    .EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType
                    .EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                    .EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                    .EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                    .EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY
                    ' A blank SST or tourism tax number is stored as "NA" rather than left empty,
                    ' for both supplier and buyer.
                    If String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) = False Then
                        .EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
                    Else
                        .EInvoiceRegSSTNumber_Supplier = "NA"
                    End If

                    If String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) = False Then
                        .EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
                    Else
                        .EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                    End If

                    .EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail
                    .AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID
                    .EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription

                    ' A customer without a TIN gets a fixed TIN and the NRIC type, with the
                    ' registration number left blank. A customer with a TIN uses its own TIN,
                    ' number and type.
                    If String.IsNullOrEmpty(myCustomer.EInvoiceRegTIN) = True Then
                        .EInvoiceRegTIN_Buyer = "EI00000000010"
                        .EInvoiceRegNumber_Buyer = ""
                        .EInvoiceBuyerRegType = "NRIC"
                    Else
                        .EInvoiceRegTIN_Buyer = myCustomer.EInvoiceRegTIN
                        .EInvoiceRegNumber_Buyer = myCustomer.EInvoiceRegNumber
                        .EInvoiceBuyerRegType = myCustomer.EInvoiceRegType
                    End If
                    ' The Malaysian flag and the per-type registration numbers are copied from the
                    ' customer whichever TIN branch was taken above.
                    .EInvoiceBuyerIsMalaysian = myCustomer.EInvoiceIsMalaysian

                    .EInvoiceBuyerRegNumber_NRIC = myCustomer.EInvoiceRegNumber_NRIC
                    .EInvoiceBuyerRegNumber_PASSPORT = myCustomer.EInvoiceRegNumber_PASSPORT
                    .EInvoiceBuyerRegNumber_BRN = myCustomer.EInvoiceRegNumber_BRN
                    .EInvoiceBuyerRegNumber_ARMY = myCustomer.EInvoiceRegNumber_ARMY
                    If String.IsNullOrEmpty(myCustomer.EInvoiceRegSSTNumber) = False Then
                        .EInvoiceRegSSTNumber_Buyer = myCustomer.EInvoiceRegSSTNumber
                    Else
                        .EInvoiceRegSSTNumber_Buyer = "NA"
                    End If
                    .EInvoiceRegEmail_Buyer = myCustomer.EInvoiceRegEmail

                    ' Supplier address and contact lines come from company settings and buyer
                    ' lines from the customer record, so a wrong address has to be corrected in
                    ' those records, not in the sheet.
                    .EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName
                    .AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID
                    .AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID

                    .EInvoiceAddressLine0_Buyer = myCustomer.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Buyer = myCustomer.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Buyer = myCustomer.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Buyer = myCustomer.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Buyer = myCustomer.EInvoiceAddressCityName
                    .AcEInvoiceAddressStateID_Buyer = myCustomer.AcEInvoiceAddressStateID
                    .AcEInvoiceAddressCountryID_Buyer = myCustomer.AcEInvoiceAddressCountryID

                    .EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber
                    .EInvoiceRegContactNumber_Buyer = myCustomer.EInvoiceRegContactNumber

                    ' The e-invoice version is the only member of the API client this method
                    ' reads.
                    .EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion

                    .AcEInvoiceDocumentTypeID = "03"  'Debit Note

                    ' The e-invoice number is the debit note number itself.
                    .EInvoiceDocumentNumber = .AcCusDebitNoteMID

                    ' A newly imported note has no original validation ID and no cancel reason.
                    .EInvoiceValidationUUID_Original = String.Empty
                    .EInvoiceCancelReason = String.Empty
                    ' The e-invoice date is the sheet date at midnight, as ParseExact returns it
                    ' with no time part.
                    .EInvoiceDate = theDocumentDate
                    ' Uses the document's date with the current clock time.
                    .EInvoiceDateTime = New Date(theDocumentDate.Year, theDocumentDate.Month, theDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                    ' No digital signature is produced by this import.
                    .EInvoiceIssuerDigitalSignature = String.Empty

                    ' The e-invoice currency comes from company settings, while AcCurrencyID above
                    ' is fixed to "MYR" at rate 1.
                    .AcEInvoiceCurrencyID = myCompanySetting.AcCurrencyID
                    .EInvoiceCurrencyRate = 1
                    ' No billing frequency or period is set, so both period dates are written as
                    ' NULL by the save.
                    .AcEInvoiceBillingFrequencyID = String.Empty
                    .EInvoiceBillingPeriodStartDate = Nothing
                    .EInvoiceBillingPeriodEndDate = Nothing

                    .AcEInvoiceItemTaxTypeID_Document = "06"  'Not Applicable
                    ' These e-invoice amounts start at zero; the totals are recomputed after the
                    ' item loop, while the per-tax-type fields stay zero.
                    .EInvoiceDocumentTaxAmountPerTaxType = 0
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    .EInvoiceDocumentTaxExemptionDetails = Nothing
                    .EInvoiceDocumentAmountExemptedFromTax = 0
                    .EInvoiceTotalExcludingTax = 0
                    .EInvoiceTotalIncludingTax = 0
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

                    ' No separate shipping recipient is used: billing is marked the same as
                    ' shipping, and every recipient field is blank apart from fixed defaults for
                    ' the Malaysian flag and registration type.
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
                    .EInvoiceShippingRecipientRegType = "NRIC"
                    .EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                    .EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                    .EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                    .EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                    .EInvoiceCustomsFormReferenceNumber = String.Empty
                    .EInvoiceIncoterms = String.Empty
                    .EInvoiceFreeTradeAgreement = String.Empty
                    .EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                    .EInvoiceCustomsFormNo2ReferenceNumber = String.Empty

                    ' No additional discount, fee or other charges are carried from the sheet.
                    .EInvoiceAdditionalDiscountAmount = 0
                    .EInvoiceAdditionalFeeAmount = 0

                    .EInvoiceOtherChargesIsEnabled = "N"
                    .EInvoiceOtherChargesAmount = 0
                    .EInvoiceOtherChargesReason = String.Empty

                    ' Submission, retrieval, cancellation and process-tracking fields all start
                    ' empty, Nothing, N or zero; they hold results of later e-invoice steps that
                    ' this import does not perform.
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

                ' Item numbers restart at 1 for each header row.
                Dim intItemNo As Integer = 0
                'Assign details value
                For Each dItem As DataRow In paramCusDebitNoteD.Rows

                    intItemNo += 1

                    Dim Remark As String = dItem.Item(colNameDocItemRemark).ToString()
                    ' Quantity is fixed at 1 and discount at 0, since the sheet has no columns for
                    ' them.
                    Dim Qty As Decimal = 1
                    Dim Disc As Decimal = 0
                    Dim Baseamount As Decimal = 0
                    Dim Taxamount As Decimal = 0
                    Dim Amount As Decimal = 0

                    ' intCalcTaxType decides the inclusive flag further down, and
                    ' decCalcTaxPercent stays 0 when the item has no tax code.
                    Dim intCalcTaxType As Integer = 0
                    Dim decCalcTaxPercent As Decimal = 0
                    Dim theIsGSTInclusive As String = "N"

                    Dim theTaxType As String = dItem.Item(colNameDocItemTaxType).ToString()
                    ' The same two-character zero padding as in DoSyncData's log, so the stored
                    ' value and the logged value agree.
                    Dim theEInvoiceItemTaxTypeID As String = dItem.Item(colNameDocItemEInvoiceItemTaxTypeID).ToString().PadLeft(2, "0"c)

                    If Decimal.TryParse(dItem.Item(colNameDocItemBaseAmount).ToString, Baseamount) Then
                        ' When the text parses, the cell value itself is converted again;
                        ' DoSyncData has already written 0 into any cell that did not parse, so in
                        ' that flow both steps succeed.
                        Baseamount = Convert.ToDecimal(dItem.Item(colNameDocItemBaseAmount))
                    End If

                    If Decimal.TryParse(dItem.Item(colNameDocItemTaxAmount).ToString, Taxamount) Then
                        Taxamount = Convert.ToDecimal(dItem.Item(colNameDocItemTaxAmount))
                    End If

                    'Check item amount structure
                    If String.IsNullOrEmpty(dItem.Item(colNameDocItemDebitAmount).ToString) = False Then
                        ' A non-empty cell that is not a number makes Convert.ToDecimal throw, and
                        ' the Catch turns that into a False return carrying the exception's
                        ' message.
                        Amount = Convert.ToDecimal(dItem.Item(colNameDocItemDebitAmount))
                    End If
                    '--

                    If String.IsNullOrEmpty(theTaxType) = False Then

                        ' Looked up once per item that has a tax code, even when several items
                        ' share the same code.
                        Dim dt2 As New DataTable
                        ' The tax code's own type decides the e-invoice type: SLT maps to "01",
                        ' SVT maps to "02", and anything else maps to "06".
                        Dim cmd As New SymeTra("SELECT TaxPercent, CASE TaxType WHEN 'SLT' THEN '01' WHEN 'SVT' THEN '02' ELSE '06' END AS AcEInvoiceTaxTypeID FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                        cmd.SetParameter("AcTaxID", theTaxType, True)
                        ' The SQL text with the tax code written in is run through a
                        ' SqlDataAdapter on the shared connection, which the adapter opens and
                        ' closes around Fill.
                        Dim query As String = cmd.GenerateScript(False)
                        Using da2 As New SqlClient.SqlDataAdapter(query, myConnection)
                            da2.Fill(dt2)
                            Application.DoEvents()
                        End Using

                        ' An unknown tax code fails the whole document, not just the item.
                        If dt2.Rows.Count = 0 Then
                            paramError = "Tax Type not found in DB, Import failed."
                            Return False
                        End If
                        ' A NULL percent in AcTax would make CDec throw, and the Catch would turn
                        ' it into a False return for the whole document.
                        decCalcTaxPercent = CDec(dt2.Rows(0)("TaxPercent"))

                        ' Only codes that map to "01" or "02" must match the spreadsheet's
                        ' AcEInvoiceItemTaxTypeID. A code mapping to "06" accepts any value there.
                        If (dt2.Rows(0)("AcEInvoiceTaxTypeID") = "01" Or dt2.Rows(0)("AcEInvoiceTaxTypeID") = "02") AndAlso dt2.Rows(0)("AcEInvoiceTaxTypeID") <> theEInvoiceItemTaxTypeID Then
                            ' Example: a tax code whose type maps to "01" with a sheet value of 2,
                            ' padded to "02", fails here; a sheet value of 1 or 01 passes.
                            paramError = String.Format("AcEInvoiceItemTaxTypeID for Tax Code {0} incorrect, Import failed.", theTaxType)
                            Return False
                        End If

                        ' Quantity is 1 and discount is 0, so this compares round(base × percent /
                        ' 100, 2) with the sheet's tax, allowing up to 0.01 difference. For
                        ' example, base 100.00 at 6% gives 6.00, so 6.01 passes and 6.02 fails.
                        If Math.Abs(Math.Round(((((Baseamount * Qty) - Disc) * decCalcTaxPercent) / 100), 2) - Taxamount) > 0.01D Then
                            ' Math.Round uses banker's rounding here: base 2.50 at 5% gives 0.125,
                            ' which rounds to 0.12, so a sheet tax of 0.13 still passes at a
                            ' difference of exactly 0.01.
                            paramError = "The value of Item Tax Amount is incorrect. Import failed."
                            Return False
                        End If

                    Else
                        ' With no tax code, the item must be declared as "06"; a blank cell padded
                        ' to "00" fails here.
                        If theEInvoiceItemTaxTypeID <> "06" Then
                            ' Example: no tax code with a sheet value of 6, padded to "06",
                            ' passes; a sheet value of 01 fails and rejects the whole document.
                            paramError = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                            Return False
                        End If
                    End If


                    ' intCalcTaxType is never changed in this method, so every item is stored as
                    ' tax-exclusive ("N").
                    If intCalcTaxType = 0 Then
                        theIsGSTInclusive = "N"
                    Else
                        theIsGSTInclusive = "Y"
                    End If

                    ' One item model per row of dtItemCopy, so duplicate rows in the sheet stay
                    ' separate items.
                    Dim myMyAcCusDeboteD As New SmartAcc.DynaMod.Models.AcCusDebitNoteD
                    With myMyAcCusDeboteD

                        ' A new GUID per item per call, so each calculation produces fresh item
                        ' IDs.
                        .AcCusDebitNoteDID = Guid.NewGuid.ToString
                        ' Links the item to this header's document number, which DoSaveToDatabase
                        ' writes into the item row's AcCusDebitNoteMID column.
                        .AcCusDebitNoteMID = myMyAcCusDebitNoteM.AcCusDebitNoteMID
                        ' Item number and display order both follow the row order of dtItemCopy,
                        ' starting at 1.
                        .ItemNo = intItemNo
                        .ItemDisplaySeq = intItemNo
                        .AcCompanyID = theAcCompanyID

                        ' No stock item and no unit of measure is set on any imported item.
                        .AcStockID = ""
                        .AcStockUOMID = ""

                        .ItemUnitPrice = Baseamount
                        .ItemQuantity = Qty
                        ' Quantity is always 1 and discount is always 0, so gross, total and unit
                        ' price all equal the base amount. For example, base 250.00 gives gross
                        ' 250.00 and total 250.00.
                        .ItemGrossTotal = Baseamount * Qty
                        ' The discount type is the text of Disc, which is 0 throughout this
                        ' method, so it is stored as "0".
                        .ItemDiscountType = Disc.ToString
                        .ItemDiscountAmount = Disc
                        .ItemTotalPrice = .ItemGrossTotal - .ItemDiscountAmount
                        ' With the rate at 1, each Local item amount below equals its plain
                        ' amount; for example, a gross of 250.00 gives a local gross of 250.00.
                        .ItemCurrencyRate = 1
                        .ItemLocalGrossTotal = .ItemGrossTotal * .ItemCurrencyRate
                        .ItemLocalDiscountAmount = .ItemDiscountAmount * .ItemCurrencyRate
                        .ItemLocalTotalPrice = .ItemTotalPrice * .ItemCurrencyRate
                        .ItemRemark1 = Remark
                        .ItemRemark2 = String.Empty
                        ' Imported items are not matched to lines of any other document.
                        .MatchIsActive = "N"
                        .MatchType = String.Empty
                        .MatchDocumentNo = String.Empty
                        .MatchItemNo = 0
                        .CreateBy = MyUserName
                        .CreateDate = myCurrentDateTime
                        .EditBy = MyUserName
                        .EditDate = myCurrentDateTime
                        .Stamp = 0
                        ' The tax code is stored as typed in the sheet, and stays blank when the
                        ' item has no tax.
                        .AcTaxID = theTaxType
                        .ItemIsGSTInclusive = theIsGSTInclusive
                        .ItemIsCapitalGoods = "N"

                        ' The percent comes from AcTax, or 0 without a tax code, and is also
                        ' reused as the e-invoice tax rate below.
                        .ItemGSTPercent = decCalcTaxPercent
                        .ItemUnitPriceInput = .ItemUnitPrice
                        ' The "WithGST" unit, gross and discount values are derived from the
                        ' percent, not from the sheet's tax amount, so they can differ by
                        ' rounding. For example, 33.33 at 6% gives a gross with GST of 35.3298,
                        ' while ItemTotalPriceWithGST uses a sheet tax of 2.00 and gives 35.33.
                        .ItemUnitPriceWithGST = .ItemUnitPrice + (.ItemUnitPrice * decCalcTaxPercent / 100)
                        ' The without-GST values equal the plain amounts because every item price
                        ' here is tax-exclusive.
                        .ItemUnitPriceWithoutGST = .ItemUnitPrice
                        .ItemGrossTotalWithGST = .ItemGrossTotal + (.ItemGrossTotal * decCalcTaxPercent / 100)
                        .ItemGrossTotalWithoutGST = .ItemGrossTotal
                        .ItemDiscountAmountWithGST = .ItemDiscountAmount + (.ItemDiscountAmount * decCalcTaxPercent / 100)
                        .ItemDiscountAmountWithoutGST = .ItemDiscountAmount

                        ' Unlike the tax check, this has no tolerance: base plus tax must equal
                        ' the debit amount exactly. For example, 100.00 + 6.00 must be 106.00, and
                        ' 106.01 fails.
                        If (.ItemTotalPrice + Taxamount) - Amount <> 0 Then
                            paramError = "The value of Item Total Price is incorrect. Import failed."
                            Return False
                        End If

                        ' Totals including tax use the sheet's tax amount, which passed the checks
                        ' above.
                        .ItemTotalPriceWithGST = .ItemTotalPrice + Taxamount
                        .ItemTotalPriceWithoutGST = .ItemTotalPrice

                        ' The item's GST amount is the sheet tax, not a recomputed percent, so a
                        ' tax accepted within the 0.01 tolerance is stored exactly as given.
                        .ItemGSTAmount = Taxamount
                        .ItemLocalGSTAmount = Taxamount * .ItemCurrencyRate
                        .ItemLocalGrossTotalWithGST = .ItemGrossTotalWithGST * .ItemCurrencyRate
                        .ItemLocalGrossTotalWithoutGST = .ItemGrossTotalWithoutGST * .ItemCurrencyRate
                        .ItemLocalDiscountAmountWithGST = .ItemDiscountAmountWithGST * .ItemCurrencyRate
                        .ItemLocalDiscountAmountWithoutGST = .ItemDiscountAmountWithoutGST * .ItemCurrencyRate
                        .ItemLocalTotalPriceWithGST = .ItemTotalPriceWithGST * .ItemCurrencyRate
                        .ItemLocalTotalPriceWithoutGST = .ItemTotalPriceWithoutGST * .ItemCurrencyRate
                        ' Every item posts to the company's sales and output tax accounts; the fee
                        ' head affects only the classification.
                        .AccountNoItem = myCompanySetting.AccountNoSales
                        .AccountNoGST = myCompanySetting.AccountNoGSTOutputControl
                        .AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                        .AcAccountJobID = myCompanySetting.AcAccountJobID
                        .AcTariffID = String.Empty
                        .StockBarcode = String.Empty
                        .ItemRemark3 = String.Empty
                        'E-Invoice MYS
                        Dim theAcEInvoiceItemClassificationID As String = IIf(dItem.Item(colNameFeeType).ToString().Trim.ToLower.Equals("tuition fee"), "010", "022")
                        ' Example: a fee head of " Tuition Fee " trims and lower-cases to tuition
                        ' fee and gives "010", while Hostel Fee gives "022".
                        .AcEInvoiceItemClassificationID = theAcEInvoiceItemClassificationID
                        ' The e-invoice description is capped at 300 characters; the longer text
                        ' stays in ItemRemark1.
                        If .ItemRemark1.Length <= 300 Then
                            .EInvoiceItemDescription = .ItemRemark1
                        Else
                            ' Example: a 350-character remark keeps its first 300 characters here
                            ' and all 350 in ItemRemark1.
                            .EInvoiceItemDescription = .ItemRemark1.Substring(0, 300)
                        End If

                        ' The e-invoice unit price is the tax-exclusive base amount.
                        .EInvoiceItemUnitPrice = .ItemUnitPriceWithoutGST

                        .AcEInvoiceItemTaxTypeID = IIf(String.IsNullOrEmpty(theEInvoiceItemTaxTypeID), "06", theEInvoiceItemTaxTypeID)
                        ' The e-invoice tax rate and tax amount mirror the GST percent from AcTax
                        ' and the sheet's tax amount.
                        .EInvoiceItemTaxRate = .ItemGSTPercent
                        .EInvoiceItemTaxAmount = .ItemGSTAmount

                        .EInvoiceItemTaxExemptionDetails = String.Empty
                        .EInvoiceItemAmountExemptedFromTax = 0
                        ' Subtotal and total excluding tax are both the base amount, and the
                        ' e-invoice quantity is 1, because quantity is fixed at 1 and discount at
                        ' 0.
                        .EInvoiceItemSubTotal = .ItemGrossTotalWithoutGST
                        .EInvoiceItemTotalExcludingTax = .ItemTotalPriceWithoutGST
                        .EInvoiceItemQuantity = .ItemQuantity

                        ' AcStockUOMID is empty here, so the measurement is empty. The 5-character
                        ' cap only matters if a unit is ever set.
                        If .AcStockUOMID.Length <= 5 Then
                            .EInvoiceItemMeasurement = .AcStockUOMID
                        Else
                            .EInvoiceItemMeasurement = .AcStockUOMID.Substring(0, 5)
                        End If

                        ' No discount rate, fee or charge, tariff code or origin country is set on
                        ' imported items.
                        .EInvoiceItemDiscountRate = 0
                        .EInvoiceItemDiscountAmount = .ItemDiscountAmount
                        .EInvoiceItemFeeChargeRate = 0
                        .EInvoiceItemFeeChargeAmount = 0
                        .EInvoiceItemProductTariffCode = String.Empty
                        .AcEInvoiceItemOriginCountryID = String.Empty

                    End With
                    ' Items are added in sheet order; an item that fails a check returns before it
                    ' is added, and the whole list is then dropped because the outputs are never
                    ' assigned.
                    myMyAcCusDebitNoteD.Add(myMyAcCusDeboteD)
                Next

                'Assigning the M value
                With myMyAcCusDebitNoteM

                    ' Header totals are sums over the items. For example, items of 100 + 6 tax and
                    ' 50 + 3 tax give item total 150, GST 9 and net 159.
                    .DocumentItemGrossTotal = myMyAcCusDebitNoteD.Sum(Function(x) x.ItemGrossTotal)
                    ' The discount totals are sums of zero discounts, so they stay 0.
                    .DocumentItemDiscountTotal = myMyAcCusDebitNoteD.Sum(Function(x) x.ItemDiscountAmount)
                    .DocumentItemTotalPrice = myMyAcCusDebitNoteD.Sum(Function(x) x.ItemTotalPrice)
                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0
                    ' Net and final amounts include the sheet's tax, so they match the sum of the
                    ' debit amounts.
                    .DocumentNetAmount = myMyAcCusDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentCentBalance = 0
                    ' Final equals net because the cent balance and document discount are both 0.
                    .DocumentFinalAmount = .DocumentNetAmount
                    ' The local item total sums the item totals at rate 1, so it equals
                    ' DocumentItemTotalPrice.
                    .DocumentLocalItemTotalPrice = myMyAcCusDebitNoteD.Sum(Function(x) x.ItemLocalTotalPrice)
                    .DocumentLocalDiscountAmount = 0
                    ' With the currency rate fixed at 1, the local amounts equal the document
                    ' amounts.
                    .DocumentLocalNetAmount = .DocumentNetAmount
                    .DocumentLocalCentBalance = 0
                    .DocumentLocalFinalAmount = .DocumentNetAmount


                    ' The with-GST gross and discount totals sum the percent-derived item values,
                    ' while the GST totals below sum the sheet's tax amounts, so the two kinds of
                    ' total can differ by rounding.
                    .DocumentItemGrossTotalWithGST = myMyAcCusDebitNoteD.Sum(Function(x) x.ItemGrossTotalWithGST)
                    .DocumentItemGrossTotalWithoutGST = myMyAcCusDebitNoteD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                    .DocumentItemDiscountAmountWithGST = myMyAcCusDebitNoteD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                    .DocumentItemDiscountAmountWithoutGST = myMyAcCusDebitNoteD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                    .DocumentItemTotalPriceWithGST = myMyAcCusDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentItemTotalPriceWithoutGST = myMyAcCusDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                    .DocumentItemGSTAmount = myMyAcCusDebitNoteD.Sum(Function(x) x.ItemGSTAmount)
                    .DocumentItemLocalGSTAmount = myMyAcCusDebitNoteD.Sum(Function(x) x.ItemLocalGSTAmount)

                    .DocumentLocalItemGrossTotal = myMyAcCusDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotal)
                    .DocumentLocalItemGrossTotalWithGST = myMyAcCusDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                    .DocumentLocalItemGrossTotalWithoutGST = myMyAcCusDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                    .DocumentLocalItemDiscountTotalWithGST = myMyAcCusDebitNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                    .DocumentLocalItemDiscountTotalWithoutGST = myMyAcCusDebitNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                    ' The per-tax-type fields stay zero even after the item totals are summed.
                    .EInvoiceDocumentTaxAmountPerTaxType = 0
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    ' Replaces the Nothing set earlier with an empty string before saving.
                    .EInvoiceDocumentTaxExemptionDetails = String.Empty
                    .EInvoiceDocumentAmountExemptedFromTax = 0

                    ' The e-invoice discount total is the local without-GST discount sum, which is
                    ' 0 for these items.
                    .EInvoiceTotalDiscountValue = .DocumentLocalItemDiscountTotalWithoutGST
                    .EInvoiceTotalFeeChargeAmount = 0
                    .EInvoiceRoundingAmount = 0
                    ' Total tax is the sum of the sheet's tax amounts over all items.
                    .EInvoiceTotalTaxAmount = .DocumentItemGSTAmount

                    ' The e-invoice net amount is the tax-exclusive item total.
                    .EInvoiceTotalNetAmount = .DocumentItemTotalPriceWithoutGST
                    ' The document discount is 0, so the amount excluding tax equals the item
                    ' total without GST. In the 150 / 9 example this gives 150 excluding tax, 159
                    ' including tax and 159 payable.
                    .EInvoiceTotalExcludingTax = .DocumentItemTotalPriceWithoutGST - .DocumentDiscountAmount
                    .EInvoiceTotalIncludingTax = .EInvoiceTotalExcludingTax + .DocumentItemGSTAmount
                    ' Payable equals the final amount, which already includes tax.
                    .EInvoiceTotalPayableAmount = .DocumentFinalAmount

                End With

                ' Assigned only when every item passed. On a False return, the caller's objects
                ' are left as it created them.
                paramAcCusDebitNoteM = myMyAcCusDebitNoteM
                paramAcCusDebitNoteD = myMyAcCusDebitNoteD

            Next

            ' Reached once every header row is done; an empty header table also gets here and
            ' returns True without changing the caller's outputs.
            blnResult = True
        Catch ex As Exception
            ' The exception text, such as a date-format error from ParseExact, becomes the error
            ' message the caller logs.
            paramError = ex.Message
            blnResult = False
        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Inserts one header row and its item rows through two command-builder adapters on a fresh
    ''' connection. It returns False with the exception message on any error.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusDebitNoteM As SmartAcc.DynaMod.Models.AcCusDebitNoteM,
         ByRef paramMyAcCusDebitNoteD As List(Of SmartAcc.DynaMod.Models.AcCusDebitNoteD),
         ByRef paramError As String) As Boolean

        Dim blnResult As Boolean = False

        Try
            ' "1 = 2" returns no rows, so Fill only loads the column schema. The command builders
            ' then generate INSERT statements for the new rows.
            Dim strSQLM As String = "SELECT * FROM AcCusDebitNoteM WHERE 1 = 2"
            Dim strSQLD As String = "SELECT * FROM AcCusDebitNoteD WHERE 1 = 2"

            ' A connection separate from the shared myConnection, closed by Using when the save
            ' ends, whether or not an error occurs.
            Using conSave As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                ' Each adapter's SELECT covers a single table, which is what SqlCommandBuilder
                ' needs to build its INSERT statement.
                Dim adpM As New SqlClient.SqlDataAdapter(strSQLM, conSave)
                Dim cmdM As New SqlClient.SqlCommandBuilder(adpM)
                Dim adpD As New SqlClient.SqlDataAdapter(strSQLD, conSave)
                Dim cmdD As New SqlClient.SqlCommandBuilder(adpD)

                ' Table names match the database tables; only the column schema loaded by Fill
                ' matters for building the insert rows.
                Dim dtM As New DataTable("AcCusDebitNoteM")
                ' Fill opens and closes the still-closed connection itself and leaves empty tables
                ' carrying the database's columns.
                adpM.Fill(dtM)
                Dim dtD As New DataTable("AcCusDebitNoteD")
                adpD.Fill(dtD)

                ' One header row per call; its columns are set by name from the model, and a name
                ' missing from the table makes the assignment throw, which returns False.
                Dim drM1 As DataRow = dtM.NewRow

                With paramMyAcCusDebitNoteM
                    drM1("AcCusDebitNoteMID") = .AcCusDebitNoteMID
                    drM1("AcCustomerID") = .AcCustomerID
                    drM1("AcLocationID") = .AcLocationID
                    drM1("DocumentDate") = .DocumentDate
                    drM1("AcTermID") = .AcTermID
                    drM1("AcSalesmanID") = .AcSalesmanID

                    ' Totals are written exactly as DoCalculate summed them; no amount is
                    ' recalculated here.
                    drM1("DocumentItemGrossTotal") = .DocumentItemGrossTotal
                    drM1("DocumentItemDiscountTotal") = .DocumentItemDiscountTotal
                    drM1("DocumentItemTotalPrice") = .DocumentItemTotalPrice
                    drM1("DocumentDiscountType") = .DocumentDiscountType
                    drM1("DocumentDiscountAmount") = .DocumentDiscountAmount
                    drM1("DocumentNetAmount") = .DocumentNetAmount
                    drM1("DocumentCentBalance") = .DocumentCentBalance
                    drM1("DocumentFinalAmount") = .DocumentFinalAmount

                    drM1("AcCurrencyID") = .AcCurrencyID
                    drM1("CurrencyRate") = .CurrencyRate
                    drM1("DocumentLocalItemTotalPrice") = .DocumentLocalItemTotalPrice
                    drM1("DocumentLocalDiscountAmount") = .DocumentLocalDiscountAmount
                    drM1("DocumentLocalNetAmount") = .DocumentLocalNetAmount
                    drM1("DocumentLocalCentBalance") = .DocumentLocalCentBalance
                    drM1("DocumentLocalFinalAmount") = .DocumentLocalFinalAmount
                    drM1("AcCusInvoiceMID") = .AcCusInvoiceMID
                    drM1("DocumentReason") = .DocumentReason
                    drM1("RefDocumentNo") = .RefDocumentNo
                    drM1("DocumentRemark") = .DocumentRemark
                    drM1("ExtraRemark1") = .ExtraRemark1
                    drM1("ExtraRemark2") = .ExtraRemark2
                    drM1("ExtraRemark3") = .ExtraRemark3
                    drM1("ExtraRemark4") = .ExtraRemark4
                    drM1("DocumentNote") = .DocumentNote
                    drM1("IsCancel") = .IsCancel

                    drM1("DocumentYourReference") = .DocumentYourReference

                    drM1("ShipToRemark") = .ShipToRemark
                    drM1("ShipToShipVia") = .ShipToShipVia
                    drM1("ShipToAddress1") = .ShipToAddress1
                    drM1("ShipToAddress2") = .ShipToAddress2
                    drM1("ShipToAddress3") = .ShipToAddress3
                    drM1("ShipToAddress4") = .ShipToAddress4
                    drM1("ShipToPhone1") = .ShipToPhone1
                    drM1("ShipToPhone2") = .ShipToPhone2
                    drM1("ShipToFax") = .ShipToFax
                    drM1("ShipToContact1") = .ShipToContact1
                    drM1("ShipToContact2") = .ShipToContact2
                    drM1("ShipToAttention") = .ShipToAttention
                    drM1("CreateBy") = .CreateBy
                    drM1("CreateDate") = .CreateDate
                    drM1("EditBy") = .EditBy
                    drM1("EditDate") = .EditDate
                    drM1("Stamp") = .Stamp
                    drM1("AcCountryID") = .AcCountryID
                    drM1("AcCompanyID") = .AcCompanyID

                    drM1("IsEnableGST") = .IsEnableGST
                    drM1("DocumentItemGrossTotalWithGST") = .DocumentItemGrossTotalWithGST
                    drM1("DocumentItemGrossTotalWithoutGST") = .DocumentItemGrossTotalWithoutGST
                    drM1("DocumentItemDiscountAmountWithGST") = .DocumentItemDiscountAmountWithGST
                    drM1("DocumentItemDiscountAmountWithoutGST") = .DocumentItemDiscountAmountWithoutGST
                    drM1("DocumentItemTotalPriceWithGST") = .DocumentItemTotalPriceWithGST
                    drM1("DocumentItemTotalPriceWithoutGST") = .DocumentItemTotalPriceWithoutGST
                    drM1("DocumentItemGSTAmount") = .DocumentItemGSTAmount
                    drM1("DocumentItemLocalGSTAmount") = .DocumentItemLocalGSTAmount

                    drM1("DocumentLocalItemGrossTotal") = .DocumentLocalItemGrossTotal
                    drM1("DocumentLocalItemGrossTotalWithGST") = .DocumentLocalItemGrossTotalWithGST
                    drM1("DocumentLocalItemGrossTotalWithoutGST") = .DocumentLocalItemGrossTotalWithoutGST
                    drM1("DocumentLocalItemDiscountTotalWithGST") = .DocumentLocalItemDiscountTotalWithGST
                    drM1("DocumentLocalItemDiscountTotalWithoutGST") = .DocumentLocalItemDiscountTotalWithoutGST

                    drM1("AccountNoTrade") = .AccountNoTrade
                    drM1("AcAccountDepartmentID") = .AcAccountDepartmentID
                    drM1("AcAccountJobID") = .AcAccountJobID
                    drM1("AccountNoDiscount") = .AccountNoDiscount
                    drM1("AccountNoTax") = .AccountNoTax
                    drM1("IsRoundCent") = .IsRoundCent
                    drM1("ExportDeclarationNumber") = .ExportDeclarationNumber
                    drM1("IsEnableSVT") = .IsEnableSVT
                    drM1("IsEnableSLT") = .IsEnableSLT
                    drM1("SSTExemptionCertNumber") = .SSTExemptionCertNumber
                    drM1("AcShippingMethodID") = .AcShippingMethodID

                    'E-Invoice MYS
                    drM1("IsEnableEInvoiceMYS") = .IsEnableEInvoiceMYS
                    drM1("AcEInvoiceDocumentFlowID") = .AcEInvoiceDocumentFlowID
                    drM1("AcEInvoiceDocumentStatusID") = .AcEInvoiceDocumentStatusID
                    drM1("AcEInvoiceDocumentOverallStatusID") = .AcEInvoiceDocumentOverallStatusID
                    ' Unset dates are stored as DBNull.Value so the column gets NULL instead of a
                    ' default date.
                    If Not .ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                        drM1("ConsolidatedEInvoiceEligibleSubmitDateFrom") = .ConsolidatedEInvoiceEligibleSubmitDateFrom
                    Else
                        drM1("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                    End If
                    If Not .ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                        drM1("ConsolidatedEInvoiceEligibleSubmitDateTo") = .ConsolidatedEInvoiceEligibleSubmitDateTo
                    Else
                        drM1("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                    End If
                    If Not .ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                        drM1("ConsolidatedEInvoiceScheduledSubmitDate") = .ConsolidatedEInvoiceScheduledSubmitDate
                    Else
                        drM1("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                    End If
                    If Not .EInvoiceEligibleSubmitDateFrom Is Nothing Then
                        drM1("EInvoiceEligibleSubmitDateFrom") = .EInvoiceEligibleSubmitDateFrom
                    Else
                        drM1("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                    End If
                    If Not .EInvoiceEligibleSubmitDateTo Is Nothing Then
                        drM1("EInvoiceEligibleSubmitDateTo") = .EInvoiceEligibleSubmitDateTo
                    Else
                        drM1("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                    End If
                    If Not .EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                        drM1("EInvoiceEligibleScheduledSubmitDate") = .EInvoiceEligibleScheduledSubmitDate
                    Else
                        drM1("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                    End If
                    If Not .EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                        drM1("EInvoiceEligibleRequestRejectDateFrom") = .EInvoiceEligibleRequestRejectDateFrom
                    Else
                        drM1("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                    End If
                    If Not .EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                        drM1("EInvoiceEligibleRequestRejectDateTo") = .EInvoiceEligibleRequestRejectDateTo
                    Else
                        drM1("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                    End If
                    If Not .EInvoiceEligibleCancelDateFrom Is Nothing Then
                        drM1("EInvoiceEligibleCancelDateFrom") = .EInvoiceEligibleCancelDateFrom
                    Else
                        drM1("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                    End If
                    If Not .EInvoiceEligibleCancelDateTo Is Nothing Then
                        drM1("EInvoiceEligibleCancelDateTo") = .EInvoiceEligibleCancelDateTo
                    Else
                        drM1("EInvoiceEligibleCancelDateTo") = DBNull.Value
                    End If
                    drM1("IsConsolidatedEInvoice") = .IsConsolidatedEInvoice
                    drM1("EInvoiceDocumentNumber_Consolidated") = .EInvoiceDocumentNumber_Consolidated
                    drM1("EInvoiceRegName_Supplier") = .EInvoiceRegName_Supplier
                    drM1("EInvoiceRegName_Buyer") = .EInvoiceRegName_Buyer
                    drM1("EInvoiceRegTIN_Supplier") = .EInvoiceRegTIN_Supplier
                    drM1("EInvoiceRegNumber_Supplier") = .EInvoiceRegNumber_Supplier
                    drM1("EInvoiceSupplierIsMalaysian") = .EInvoiceSupplierIsMalaysian
                    drM1("EInvoiceSupplierRegType") = .EInvoiceSupplierRegType
                    drM1("EInvoiceSupplierRegNumber_NRIC") = .EInvoiceSupplierRegNumber_NRIC
                    drM1("EInvoiceSupplierRegNumber_PASSPORT") = .EInvoiceSupplierRegNumber_PASSPORT
                    drM1("EInvoiceSupplierRegNumber_BRN") = .EInvoiceSupplierRegNumber_BRN
                    drM1("EInvoiceSupplierRegNumber_ARMY") = .EInvoiceSupplierRegNumber_ARMY
                    drM1("EInvoiceRegSSTNumber_Supplier") = .EInvoiceRegSSTNumber_Supplier
                    drM1("EInvoiceRegTourismTaxRegNumber_Supplier") = .EInvoiceRegTourismTaxRegNumber_Supplier
                    drM1("EInvoiceRegEmail_Supplier") = .EInvoiceRegEmail_Supplier
                    drM1("AcEInvoiceSupplierMSICID_Supplier") = .AcEInvoiceSupplierMSICID_Supplier
                    drM1("EInvoiceRegBusinessActivityDescription_Supplier") = .EInvoiceRegBusinessActivityDescription_Supplier
                    drM1("EInvoiceRegTIN_Buyer") = .EInvoiceRegTIN_Buyer
                    drM1("EInvoiceRegNumber_Buyer") = .EInvoiceRegNumber_Buyer
                    drM1("EInvoiceBuyerIsMalaysian") = .EInvoiceBuyerIsMalaysian
                    drM1("EInvoiceBuyerRegType") = .EInvoiceBuyerRegType
                    drM1("EInvoiceBuyerRegNumber_NRIC") = .EInvoiceBuyerRegNumber_NRIC
                    drM1("EInvoiceBuyerRegNumber_PASSPORT") = .EInvoiceBuyerRegNumber_PASSPORT
                    drM1("EInvoiceBuyerRegNumber_BRN") = .EInvoiceBuyerRegNumber_BRN
                    drM1("EInvoiceBuyerRegNumber_ARMY") = .EInvoiceBuyerRegNumber_ARMY
                    drM1("EInvoiceRegSSTNumber_Buyer") = .EInvoiceRegSSTNumber_Buyer
                    drM1("EInvoiceRegEmail_Buyer") = .EInvoiceRegEmail_Buyer
                    drM1("EInvoiceAddressLine0_Supplier") = .EInvoiceAddressLine0_Supplier
                    drM1("EInvoiceAddressLine1_Supplier") = .EInvoiceAddressLine1_Supplier
                    drM1("EInvoiceAddressLine2_Supplier") = .EInvoiceAddressLine2_Supplier
                    drM1("EInvoiceAddressPostalZone_Supplier") = .EInvoiceAddressPostalZone_Supplier
                    drM1("EInvoiceAddressCityName_Supplier") = .EInvoiceAddressCityName_Supplier
                    drM1("AcEInvoiceAddressStateID_Supplier") = .AcEInvoiceAddressStateID_Supplier
                    drM1("AcEInvoiceAddressCountryID_Supplier") = .AcEInvoiceAddressCountryID_Supplier
                    drM1("EInvoiceAddressLine0_Buyer") = .EInvoiceAddressLine0_Buyer
                    drM1("EInvoiceAddressLine1_Buyer") = .EInvoiceAddressLine1_Buyer
                    drM1("EInvoiceAddressLine2_Buyer") = .EInvoiceAddressLine2_Buyer
                    drM1("EInvoiceAddressPostalZone_Buyer") = .EInvoiceAddressPostalZone_Buyer
                    drM1("EInvoiceAddressCityName_Buyer") = .EInvoiceAddressCityName_Buyer
                    drM1("AcEInvoiceAddressStateID_Buyer") = .AcEInvoiceAddressStateID_Buyer
                    drM1("AcEInvoiceAddressCountryID_Buyer") = .AcEInvoiceAddressCountryID_Buyer
                    drM1("EInvoiceRegContactNumber_Supplier") = .EInvoiceRegContactNumber_Supplier
                    drM1("EInvoiceRegContactNumber_Buyer") = .EInvoiceRegContactNumber_Buyer
                    drM1("EInvoiceVersion") = .EInvoiceVersion
                    drM1("AcEInvoiceDocumentTypeID") = .AcEInvoiceDocumentTypeID
                    drM1("EInvoiceDocumentNumber") = .EInvoiceDocumentNumber
                    drM1("EInvoiceValidationUUID_Original") = .EInvoiceValidationUUID_Original
                    drM1("EInvoiceCancelReason") = .EInvoiceCancelReason
                    drM1("EInvoiceDate") = .EInvoiceDate
                    ' Carries the document date combined with the clock time taken in DoCalculate.
                    drM1("EInvoiceDateTime") = .EInvoiceDateTime
                    drM1("EInvoiceIssuerDigitalSignature") = .EInvoiceIssuerDigitalSignature
                    drM1("AcEInvoiceCurrencyID") = .AcEInvoiceCurrencyID
                    drM1("EInvoiceCurrencyRate") = .EInvoiceCurrencyRate
                    drM1("AcEInvoiceBillingFrequencyID") = .AcEInvoiceBillingFrequencyID
                    If Not .EInvoiceBillingPeriodStartDate Is Nothing Then
                        drM1("EInvoiceBillingPeriodStartDate") = .EInvoiceBillingPeriodStartDate
                    Else
                        drM1("EInvoiceBillingPeriodStartDate") = DBNull.Value
                    End If
                    If Not .EInvoiceBillingPeriodEndDate Is Nothing Then
                        drM1("EInvoiceBillingPeriodEndDate") = .EInvoiceBillingPeriodEndDate
                    Else
                        drM1("EInvoiceBillingPeriodEndDate") = DBNull.Value
                    End If
                    drM1("AcEInvoiceItemTaxTypeID_Document") = .AcEInvoiceItemTaxTypeID_Document
                    drM1("EInvoiceDocumentTaxAmountPerTaxType") = .EInvoiceDocumentTaxAmountPerTaxType
                    drM1("EInvoiceDocumentTotalTaxableAmountPerTaxType") = .EInvoiceDocumentTotalTaxableAmountPerTaxType
                    ' DoCalculate replaced the earlier Nothing with an empty string, so this
                    ' column receives an empty string, not NULL.
                    drM1("EInvoiceDocumentTaxExemptionDetails") = .EInvoiceDocumentTaxExemptionDetails
                    drM1("EInvoiceDocumentAmountExemptedFromTax") = .EInvoiceDocumentAmountExemptedFromTax
                    drM1("EInvoiceTotalExcludingTax") = .EInvoiceTotalExcludingTax
                    drM1("EInvoiceTotalIncludingTax") = .EInvoiceTotalIncludingTax
                    drM1("EInvoiceTotalNetAmount") = .EInvoiceTotalNetAmount
                    drM1("EInvoiceTotalDiscountValue") = .EInvoiceTotalDiscountValue
                    drM1("EInvoiceTotalFeeChargeAmount") = .EInvoiceTotalFeeChargeAmount
                    drM1("EInvoiceTotalTaxAmount") = .EInvoiceTotalTaxAmount
                    drM1("EInvoiceTotalPayableAmount") = .EInvoiceTotalPayableAmount
                    drM1("EInvoiceRoundingAmount") = .EInvoiceRoundingAmount
                    drM1("AcEInvoicePaymentModeID") = .AcEInvoicePaymentModeID
                    drM1("EInvoiceSupplierBankAccountNumber") = .EInvoiceSupplierBankAccountNumber
                    drM1("EInvoicePaymentTerms") = .EInvoicePaymentTerms
                    drM1("EInvoicePrePaymentAmount") = .EInvoicePrePaymentAmount
                    If Not .EInvoicePrePaymentDate Is Nothing Then
                        drM1("EInvoicePrePaymentDate") = .EInvoicePrePaymentDate
                    Else
                        drM1("EInvoicePrePaymentDate") = DBNull.Value
                    End If
                    If Not .EInvoicePrePaymentDateTime Is Nothing Then
                        drM1("EInvoicePrePaymentDateTime") = .EInvoicePrePaymentDateTime
                    Else
                        drM1("EInvoicePrePaymentDateTime") = DBNull.Value
                    End If
                    drM1("EInvoicePrePaymentReferenceNumber") = .EInvoicePrePaymentReferenceNumber
                    drM1("EInvoiceBillReferenceNumber") = .EInvoiceBillReferenceNumber
                    drM1("EInvoiceIsShippingRecipientApplicable") = .EInvoiceIsShippingRecipientApplicable
                    drM1("EInvoiceIsBillingSameAsShipping") = .EInvoiceIsBillingSameAsShipping
                    drM1("EInvoiceShippingRecipientName") = .EInvoiceShippingRecipientName
                    drM1("EInvoiceShippingRecipientAddressLine0") = .EInvoiceShippingRecipientAddressLine0
                    drM1("EInvoiceShippingRecipientAddressLine1") = .EInvoiceShippingRecipientAddressLine1
                    drM1("EInvoiceShippingRecipientAddressLine2") = .EInvoiceShippingRecipientAddressLine2
                    drM1("EInvoiceShippingRecipientAddressPostalZone") = .EInvoiceShippingRecipientAddressPostalZone
                    drM1("EInvoiceShippingRecipientAddressCityName") = .EInvoiceShippingRecipientAddressCityName
                    drM1("AcEInvoiceAddressStateID_ShippingRecipient") = .AcEInvoiceAddressStateID_ShippingRecipient
                    drM1("AcEInvoiceAddressCountryID_ShippingRecipient") = .AcEInvoiceAddressCountryID_ShippingRecipient
                    drM1("EInvoiceShippingRecipientTIN") = .EInvoiceShippingRecipientTIN
                    drM1("EInvoiceShippingRecipientRegNumber") = .EInvoiceShippingRecipientRegNumber
                    drM1("EInvoiceShippingRecipientIsMalaysian") = .EInvoiceShippingRecipientIsMalaysian
                    drM1("EInvoiceShippingRecipientRegType") = .EInvoiceShippingRecipientRegType
                    drM1("EInvoiceShippingRecipientRegNumber_NRIC") = .EInvoiceShippingRecipientRegNumber_NRIC
                    drM1("EInvoiceShippingRecipientRegNumber_PASSPORT") = .EInvoiceShippingRecipientRegNumber_PASSPORT
                    drM1("EInvoiceShippingRecipientRegNumber_BRN") = .EInvoiceShippingRecipientRegNumber_BRN
                    drM1("EInvoiceShippingRecipientRegNumber_ARMY") = .EInvoiceShippingRecipientRegNumber_ARMY
                    drM1("EInvoiceCustomsFormReferenceNumber") = .EInvoiceCustomsFormReferenceNumber
                    drM1("EInvoiceIncoterms") = .EInvoiceIncoterms
                    drM1("EInvoiceFreeTradeAgreement") = .EInvoiceFreeTradeAgreement
                    drM1("EInvoiceAuthorisationNumberForCertifiedExporter") = .EInvoiceAuthorisationNumberForCertifiedExporter
                    drM1("EInvoiceCustomsFormNo2ReferenceNumber") = .EInvoiceCustomsFormNo2ReferenceNumber
                    drM1("EInvoiceAdditionalDiscountAmount") = .EInvoiceAdditionalDiscountAmount
                    drM1("EInvoiceAdditionalFeeAmount") = .EInvoiceAdditionalFeeAmount
                    drM1("EInvoiceOtherChargesIsEnabled") = .EInvoiceOtherChargesIsEnabled
                    drM1("EInvoiceOtherChargesAmount") = .EInvoiceOtherChargesAmount
                    drM1("EInvoiceOtherChargesReason") = .EInvoiceOtherChargesReason
                    drM1("EInvoiceSubmissionUUID") = .EInvoiceSubmissionUUID
                    drM1("EInvoiceValidationUUID") = .EInvoiceValidationUUID
                    If Not .EInvoiceValidationDateTime Is Nothing Then
                        drM1("EInvoiceValidationDateTime") = .EInvoiceValidationDateTime
                    Else
                        drM1("EInvoiceValidationDateTime") = DBNull.Value
                    End If
                    If Not .EInvoiceValidationDate Is Nothing Then
                        drM1("EInvoiceValidationDate") = .EInvoiceValidationDate
                    Else
                        drM1("EInvoiceValidationDate") = DBNull.Value
                    End If
                    drM1("EInvoiceValidationLink") = .EInvoiceValidationLink
                    drM1("EInvoiceSubmissionDocumentUUID") = .EInvoiceSubmissionDocumentUUID
                    drM1("EInvoiceSubmissionDocumentInvoiceCodeNumber") = .EInvoiceSubmissionDocumentInvoiceCodeNumber
                    drM1("EInvoiceSubmissionDocumentIsRejected") = .EInvoiceSubmissionDocumentIsRejected
                    drM1("EInvoiceSubmissionDocumentRejectedErrorCode") = .EInvoiceSubmissionDocumentRejectedErrorCode
                    drM1("EInvoiceSubmissionDocumentRejectedErrorMessage") = .EInvoiceSubmissionDocumentRejectedErrorMessage
                    drM1("EInvoiceSubmissionDocumentRejectedErrorTarget") = .EInvoiceSubmissionDocumentRejectedErrorTarget
                    drM1("EInvoiceSubmissionDocumentRejectedErrorDetails") = .EInvoiceSubmissionDocumentRejectedErrorDetails
                    If Not .EInvoiceSubmissionRequestDate Is Nothing Then
                        drM1("EInvoiceSubmissionRequestDate") = .EInvoiceSubmissionRequestDate
                    Else
                        drM1("EInvoiceSubmissionRequestDate") = DBNull.Value
                    End If
                    drM1("EInvoiceSubmissionRequestBy") = .EInvoiceSubmissionRequestBy
                    drM1("EInvoiceSubmissionRequestBody") = .EInvoiceSubmissionRequestBody
                    If Not .EInvoiceSubmissionResponseDate Is Nothing Then
                        drM1("EInvoiceSubmissionResponseDate") = .EInvoiceSubmissionResponseDate
                    Else
                        drM1("EInvoiceSubmissionResponseDate") = DBNull.Value
                    End If
                    drM1("EInvoiceSubmissionResponseBy") = .EInvoiceSubmissionResponseBy
                    drM1("EInvoiceSubmissionResponseBody") = .EInvoiceSubmissionResponseBody
                    drM1("EInvoiceSubmissionResponseIsError") = .EInvoiceSubmissionResponseIsError
                    drM1("EInvoiceSubmissionResponseErrorHttpStatusCode") = .EInvoiceSubmissionResponseErrorHttpStatusCode
                    drM1("EInvoiceSubmissionResponseErrorCode") = .EInvoiceSubmissionResponseErrorCode
                    drM1("EInvoiceSubmissionResponseErrorMessage") = .EInvoiceSubmissionResponseErrorMessage
                    drM1("EInvoiceSubmissionResponseErrorTarget") = .EInvoiceSubmissionResponseErrorTarget
                    drM1("EInvoiceSubmissionResponseErrorDetails") = .EInvoiceSubmissionResponseErrorDetails
                    If Not .EInvoiceGetSubmissionRequestDate Is Nothing Then
                        drM1("EInvoiceGetSubmissionRequestDate") = .EInvoiceGetSubmissionRequestDate
                    Else
                        drM1("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                    End If
                    drM1("EInvoiceGetSubmissionRequestBy") = .EInvoiceGetSubmissionRequestBy
                    drM1("EInvoiceGetSubmissionRequestBody") = .EInvoiceGetSubmissionRequestBody
                    If Not .EInvoiceGetSubmissionResponseDate Is Nothing Then
                        drM1("EInvoiceGetSubmissionResponseDate") = .EInvoiceGetSubmissionResponseDate
                    Else
                        drM1("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                    End If
                    drM1("EInvoiceGetSubmissionResponseBy") = .EInvoiceGetSubmissionResponseBy
                    drM1("EInvoiceGetSubmissionResponseBody") = .EInvoiceGetSubmissionResponseBody
                    drM1("EInvoiceGetSubmissionResponseIsError") = .EInvoiceGetSubmissionResponseIsError
                    drM1("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = .EInvoiceGetSubmissionResponseErrorHttpStatusCode
                    drM1("EInvoiceGetSubmissionResponseErrorCode") = .EInvoiceGetSubmissionResponseErrorCode
                    drM1("EInvoiceGetSubmissionResponseErrorMessage") = .EInvoiceGetSubmissionResponseErrorMessage
                    drM1("EInvoiceGetSubmissionResponseErrorTarget") = .EInvoiceGetSubmissionResponseErrorTarget
                    drM1("EInvoiceGetSubmissionResponseErrorDetails") = .EInvoiceGetSubmissionResponseErrorDetails
                    drM1("EInvoiceGetSubmissionOutputSubmissionUUID") = .EInvoiceGetSubmissionOutputSubmissionUUID
                    drM1("EInvoiceGetSubmissionOutputDocumentCount") = .EInvoiceGetSubmissionOutputDocumentCount
                    If Not .EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                        drM1("EInvoiceGetSubmissionOutputDateTimeReceived") = .EInvoiceGetSubmissionOutputDateTimeReceived
                    Else
                        drM1("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                    End If
                    drM1("EInvoiceGetSubmissionOutputOverallStatus") = .EInvoiceGetSubmissionOutputOverallStatus
                    drM1("EInvoiceGetSubmissionOutputDocumentUUID") = .EInvoiceGetSubmissionOutputDocumentUUID
                    drM1("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = .EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                    drM1("EInvoiceGetSubmissionOutputDocumentLongID") = .EInvoiceGetSubmissionOutputDocumentLongID
                    drM1("EInvoiceGetSubmissionOutputDocumentInternalID") = .EInvoiceGetSubmissionOutputDocumentInternalID
                    drM1("EInvoiceGetSubmissionOutputDocumentTypeName") = .EInvoiceGetSubmissionOutputDocumentTypeName
                    drM1("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = .EInvoiceGetSubmissionOutputDocumentTypeVersionName
                    drM1("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = .EInvoiceGetSubmissionOutputDocumentIssuerTIN
                    drM1("EInvoiceGetSubmissionOutputDocumentIssuerName") = .EInvoiceGetSubmissionOutputDocumentIssuerName
                    drM1("EInvoiceGetSubmissionOutputDocumentReceiverID") = .EInvoiceGetSubmissionOutputDocumentReceiverID
                    drM1("EInvoiceGetSubmissionOutputDocumentReceiverName") = .EInvoiceGetSubmissionOutputDocumentReceiverName
                    If Not .EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                        drM1("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = .EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                    Else
                        drM1("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                    End If
                    If Not .EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                        drM1("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = .EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                    Else
                        drM1("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                    End If
                    If Not .EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                        drM1("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = .EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                    Else
                        drM1("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                    End If
                    drM1("EInvoiceGetSubmissionOutputDocumentTotalSales") = .EInvoiceGetSubmissionOutputDocumentTotalSales
                    drM1("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = .EInvoiceGetSubmissionOutputDocumentTotalDiscount
                    drM1("EInvoiceGetSubmissionOutputDocumentNetAmount") = .EInvoiceGetSubmissionOutputDocumentNetAmount
                    drM1("EInvoiceGetSubmissionOutputDocumentTotal") = .EInvoiceGetSubmissionOutputDocumentTotal
                    drM1("EInvoiceGetSubmissionOutputDocumentStatus") = .EInvoiceGetSubmissionOutputDocumentStatus
                    If Not .EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                        drM1("EInvoiceGetSubmissionOutputCancelDateTime") = .EInvoiceGetSubmissionOutputCancelDateTime
                    Else
                        drM1("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                    End If
                    If Not .EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                        drM1("EInvoiceGetSubmissionOutputRejectRequestDateTime") = .EInvoiceGetSubmissionOutputRejectRequestDateTime
                    Else
                        drM1("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                    End If
                    drM1("EInvoiceGetSubmissionOutputDocumentStatusReason") = .EInvoiceGetSubmissionOutputDocumentStatusReason
                    drM1("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = .EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                    If Not .EInvoiceCancelRequestDate Is Nothing Then
                        drM1("EInvoiceCancelRequestDate") = .EInvoiceCancelRequestDate
                    Else
                        drM1("EInvoiceCancelRequestDate") = DBNull.Value
                    End If
                    drM1("EInvoiceCancelRequestBy") = .EInvoiceCancelRequestBy
                    drM1("EInvoiceCancelRequestBody") = .EInvoiceCancelRequestBody
                    If Not .EInvoiceCancelResponseDate Is Nothing Then
                        drM1("EInvoiceCancelResponseDate") = .EInvoiceCancelResponseDate
                    Else
                        drM1("EInvoiceCancelResponseDate") = DBNull.Value
                    End If
                    drM1("EInvoiceCancelResponseBy") = .EInvoiceCancelResponseBy
                    drM1("EInvoiceCancelResponseBody") = .EInvoiceCancelResponseBody
                    drM1("EInvoiceCancelResponseIsError") = .EInvoiceCancelResponseIsError
                    drM1("EInvoiceCancelResponseErrorHttpStatusCode") = .EInvoiceCancelResponseErrorHttpStatusCode
                    drM1("EInvoiceCancelResponseErrorCode") = .EInvoiceCancelResponseErrorCode
                    drM1("EInvoiceCancelResponseErrorMessage") = .EInvoiceCancelResponseErrorMessage
                    drM1("EInvoiceCancelResponseErrorTarget") = .EInvoiceCancelResponseErrorTarget
                    drM1("EInvoiceCancelResponseErrorDetails") = .EInvoiceCancelResponseErrorDetails
                    drM1("EInvoiceProcessStamp") = .EInvoiceProcessStamp
                    drM1("EInvoiceProcessName") = .EInvoiceProcessName
                    drM1("EInvoiceProcessBy") = .EInvoiceProcessBy
                    If Not .EInvoiceProcessStartDate Is Nothing Then
                        drM1("EInvoiceProcessStartDate") = .EInvoiceProcessStartDate
                    Else
                        drM1("EInvoiceProcessStartDate") = DBNull.Value
                    End If
                    If Not .EInvoiceProcessEndDate Is Nothing Then
                        drM1("EInvoiceProcessEndDate") = .EInvoiceProcessEndDate
                    Else
                        drM1("EInvoiceProcessEndDate") = DBNull.Value
                    End If
                    drM1("EInvoiceProcessLog") = .EInvoiceProcessLog
                    drM1("EInvoiceSEPSelfServiceUrl") = .EInvoiceSEPSelfServiceUrl
                    drM1("EInvoiceMatchType") = .EInvoiceMatchType
                    drM1("EInvoiceMatchDocumentNo") = .EInvoiceMatchDocumentNo
                    drM1("EInvoiceMatchReferenceNumber") = .EInvoiceMatchReferenceNumber

                End With

                ' The row joins the table only after every column is set, and Update later inserts
                ' it as a new row.
                dtM.Rows.Add(drM1)

                ' Each item model becomes one row of dtD, in list order.
                For Each mItem As SmartAcc.DynaMod.Models.AcCusDebitNoteD In paramMyAcCusDebitNoteD

                    Dim drD1 As DataRow = dtD.NewRow

                    With mItem
                        ' The item ID is the GUID created in DoCalculate, and the header link is
                        ' the document number.
                        drD1("AcCusDebitNoteDID") = .AcCusDebitNoteDID
                        drD1("AcCusDebitNoteMID") = .AcCusDebitNoteMID
                        drD1("ItemNo") = .ItemNo
                        drD1("ItemDisplaySeq") = .ItemDisplaySeq
                        drD1("AcCompanyID") = .AcCompanyID
                        drD1("AcStockID") = .AcStockID
                        drD1("AcStockUOMID") = .AcStockUOMID
                        drD1("ItemUnitPrice") = .ItemUnitPrice
                        drD1("ItemQuantity") = .ItemQuantity
                        drD1("ItemGrossTotal") = .ItemGrossTotal
                        ' A Nothing string is stored as DBNull.Value so the column gets NULL.
                        drD1("ItemDiscountType") = If(.ItemDiscountType Is Nothing, DBNull.Value, .ItemDiscountType)
                        drD1("ItemDiscountAmount") = .ItemDiscountAmount
                        drD1("ItemTotalPrice") = .ItemTotalPrice
                        drD1("ItemCurrencyRate") = .ItemCurrencyRate
                        drD1("ItemLocalGrossTotal") = .ItemLocalGrossTotal
                        drD1("ItemLocalDiscountAmount") = .ItemLocalDiscountAmount
                        drD1("ItemLocalTotalPrice") = .ItemLocalTotalPrice
                        drD1("ItemRemark1") = If(.ItemRemark1 Is Nothing, DBNull.Value, .ItemRemark1)
                        drD1("ItemRemark2") = If(.ItemRemark2 Is Nothing, DBNull.Value, .ItemRemark2)
                        drD1("MatchIsActive") = .MatchIsActive
                        drD1("MatchType") = If(.MatchType Is Nothing, DBNull.Value, .MatchType)
                        drD1("MatchDocumentNo") = If(.MatchDocumentNo Is Nothing, DBNull.Value, .MatchDocumentNo)
                        drD1("MatchItemNo") = .MatchItemNo
                        drD1("CreateBy") = If(.CreateBy Is Nothing, DBNull.Value, .CreateBy)
                        drD1("CreateDate") = If(.CreateDate Is Nothing, DBNull.Value, .CreateDate)
                        drD1("EditBy") = If(.EditBy Is Nothing, DBNull.Value, .EditBy)
                        drD1("EditDate") = If(.EditDate Is Nothing, DBNull.Value, .EditDate)
                        drD1("Stamp") = .Stamp
                        drD1("AcTaxID") = If(.AcTaxID Is Nothing, DBNull.Value, .AcTaxID)
                        drD1("ItemIsGSTInclusive") = .ItemIsGSTInclusive
                        drD1("ItemIsCapitalGoods") = .ItemIsCapitalGoods
                        drD1("ItemGSTPercent") = .ItemGSTPercent
                        drD1("ItemUnitPriceInput") = .ItemUnitPriceInput
                        drD1("ItemUnitPriceWithGST") = .ItemUnitPriceWithGST
                        drD1("ItemUnitPriceWithoutGST") = .ItemUnitPriceWithoutGST
                        drD1("ItemGrossTotalWithGST") = .ItemGrossTotalWithGST
                        drD1("ItemGrossTotalWithoutGST") = .ItemGrossTotalWithoutGST
                        drD1("ItemDiscountAmountWithGST") = .ItemDiscountAmountWithGST
                        drD1("ItemDiscountAmountWithoutGST") = .ItemDiscountAmountWithoutGST
                        drD1("ItemTotalPriceWithGST") = .ItemTotalPriceWithGST
                        drD1("ItemTotalPriceWithoutGST") = .ItemTotalPriceWithoutGST
                        drD1("ItemGSTAmount") = .ItemGSTAmount
                        drD1("ItemLocalGSTAmount") = .ItemLocalGSTAmount
                        drD1("ItemLocalGrossTotalWithGST") = .ItemLocalGrossTotalWithGST
                        drD1("ItemLocalGrossTotalWithoutGST") = .ItemLocalGrossTotalWithoutGST
                        drD1("ItemLocalDiscountAmountWithGST") = .ItemLocalDiscountAmountWithGST
                        drD1("ItemLocalDiscountAmountWithoutGST") = .ItemLocalDiscountAmountWithoutGST
                        drD1("ItemLocalTotalPriceWithGST") = .ItemLocalTotalPriceWithGST
                        drD1("ItemLocalTotalPriceWithoutGST") = .ItemLocalTotalPriceWithoutGST
                        drD1("AccountNoItem") = .AccountNoItem
                        drD1("AccountNoGST") = .AccountNoGST
                        drD1("AcAccountDepartmentID") = .AcAccountDepartmentID
                        drD1("AcAccountJobID") = .AcAccountJobID
                        drD1("AcTariffID") = If(.AcTariffID Is Nothing, DBNull.Value, .AcTariffID)
                        drD1("StockBarcode") = If(.StockBarcode Is Nothing, DBNull.Value, .StockBarcode)
                        drD1("ItemRemark3") = If(.ItemRemark3 Is Nothing, DBNull.Value, .ItemRemark3)
                        drD1("AcEInvoiceItemClassificationID") = If(.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, .AcEInvoiceItemClassificationID)
                        drD1("EInvoiceItemDescription") = .EInvoiceItemDescription
                        drD1("EInvoiceItemUnitPrice") = .EInvoiceItemUnitPrice
                        drD1("AcEInvoiceItemTaxTypeID") = .AcEInvoiceItemTaxTypeID
                        drD1("EInvoiceItemTaxRate") = .EInvoiceItemTaxRate
                        drD1("EInvoiceItemTaxAmount") = .EInvoiceItemTaxAmount
                        drD1("EInvoiceItemTaxExemptionDetails") = If(.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, .EInvoiceItemTaxExemptionDetails)
                        drD1("EInvoiceItemAmountExemptedFromTax") = .EInvoiceItemAmountExemptedFromTax
                        drD1("EInvoiceItemSubTotal") = .EInvoiceItemSubTotal
                        drD1("EInvoiceItemTotalExcludingTax") = .EInvoiceItemTotalExcludingTax
                        drD1("EInvoiceItemQuantity") = .EInvoiceItemQuantity
                        drD1("EInvoiceItemMeasurement") = If(.EInvoiceItemMeasurement Is Nothing, DBNull.Value, .EInvoiceItemMeasurement)
                        drD1("EInvoiceItemDiscountRate") = .EInvoiceItemDiscountRate
                        drD1("EInvoiceItemDiscountAmount") = .EInvoiceItemDiscountAmount
                        drD1("EInvoiceItemFeeChargeRate") = .EInvoiceItemFeeChargeRate
                        drD1("EInvoiceItemFeeChargeAmount") = .EInvoiceItemFeeChargeAmount
                        drD1("EInvoiceItemProductTariffCode") = If(.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, .EInvoiceItemProductTariffCode)
                        drD1("AcEInvoiceItemOriginCountryID") = If(.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, .AcEInvoiceItemOriginCountryID)
                    End With

                    dtD.Rows.Add(drD1)
                Next

                ' The header is written before the items in one enclosing transaction. If the
                ' item insert fails, the header row is not saved either and the caller then throws.
                adpM.InsertCommand = cmdM.GetInsertCommand()
                ' Both INSERT commands are generated from the loaded schema before the connection
                ' is opened.
                adpD.InsertCommand = cmdD.GetInsertCommand()
                ' Opened explicitly so the transaction can begin; Update then leaves the
                ' already-open connection open.
                conSave.Open()
                ' The Using block ends the transaction on every exit; leaving it without Commit
                ' rolls back whatever the two Update calls sent.
                Using myTrans As SqlClient.SqlTransaction = conSave.BeginTransaction()
                    ' Both commands must carry the transaction, because SqlClient refuses to run a
                    ' command on a connection with a pending local transaction unless that
                    ' transaction is attached.
                    adpM.InsertCommand.Transaction = myTrans
                    adpD.InsertCommand.Transaction = myTrans
                    adpM.Update(dtM)
                    adpD.Update(dtD)
                    myTrans.Commit()
                End Using

            End Using

            ' True only after Commit has returned.
            blnResult = True
        Catch ex As Exception
            ' Any failure, from a missing column name to a rejected insert, is reported with the
            ' exception's message, which DoSyncData then throws to end the run.
            paramError = ex.Message
            blnResult = False
        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Runs the pfPostCusDebitNoteEInvoice procedure for one saved debit note on its own
    ''' connection. It returns False with the exception message on any error.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcCusDebitNoteM As SmartAcc.DynaMod.Models.AcCusDebitNoteM,
         ByRef paramError As String) As Boolean

        Dim blnResult As Boolean = False

        Try
            ' A fresh connection per document, separate from both the shared connection and the
            ' save connection.
            Using cnPosting As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                cnPosting.Open()
                ' The procedure is named in a text command, and its document-number argument is
                ' passed as a parameter rather than written into the SQL text.
                Dim cmd As New SqlClient.SqlCommand("EXEC pfPostCusDebitNoteEInvoice @AcCusDebitNoteMID", cnPosting)
                cmd.CommandType = CommandType.Text
                ' Allows up to 600 seconds (10 minutes) before the command times out.
                cmd.CommandTimeout = 600
                ' AddWithValue infers the parameter type from the .NET string, so it is sent as
                ' nvarchar.
                cmd.Parameters.AddWithValue("AcCusDebitNoteMID", paramMyAcCusDebitNoteM.AcCusDebitNoteMID)
                ' Only an exception marks the posting as failed; the affected-row count returned
                ' here is ignored.
                cmd.ExecuteNonQuery()
                cnPosting.Close()
            End Using
            blnResult = True
        Catch ex As Exception
            ' The message goes back to DoSyncData, which throws it and stops the run after the
            ' document has already been saved.
            paramError = ex.Message
            blnResult = False
        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Only these six columns are checked up front. Matric Number, TaxType,
    ''' AcEInvoiceItemTaxTypeID, Base Amount and Tax Amount are not checked here. If one of those is
    ''' missing, DataView.ToTable raises an error later, and the outer Catch ends the whole run.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        ' The list is rebuilt on each DoSyncData call from the dotted document-number name, so
        ' names from an earlier call on the same instance do not remain.
        colNameDocNumber = "Doc No."
        With FExpectedColumnList
            .Clear()
            ' Missing columns are reported in this order: date, document number, fee head, invoice
            ' number, remark, debit amount.
            .Add(colNameDocDate)
            .Add(colNameDocNumber)
            .Add(colNameFeeType)
            .Add(colNameDocRefNum)

            .Add(colNameDocItemRemark)
            .Add(colNameDocItemDebitAmount)
        End With
    End Sub

    ''' <summary>
    ''' Returns True only when every expected column is present. Missing names are added to
    ''' paramColumnsNotFound, and any exception yields False.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim blnResult As Boolean = False
        ' Reset at every call, so a dotless "Doc No" accepted for one file does not carry over to
        ' the next file.
        colNameDocNumber = "Doc No."

        Try
            ' Counts only names that are truly missing; the dotless document-number case adds
            ' nothing to it.
            Dim intColNotFound As Integer = 0
            For Each col As String In FExpectedColumnList
                ' IndexOf returns -1 when no column has this name.
                If dsExcelImported.Tables(0).Columns.IndexOf(col) < 0 Then

                    'Prevent users from missing "Doc No."
                    If col.ToString.ToLower.Equals(colNameDocNumber.ToLower) AndAlso dsExcelImported.Tables(0).Columns.IndexOf(colNameDocNumber.Replace(".", "")) >= 0 Then
                        ' Example: a sheet headed Doc No has no Doc No. column, so the dotless
                        ' name is switched in for this file and the check carries on.
                        colNameDocNumber = colNameDocNumber.Replace(".", "")
                    Else
                        intColNotFound += 1
                        ' Missing names are appended to the caller's list, which DoSyncData prints
                        ' one per line.
                        paramColumnsNotFound.Add(col)
                    End If
                End If
            Next
            ' An alternate "Doc No" column is not counted as missing.
            If intColNotFound = 0 Then
                blnResult = True
            Else
                blnResult = False
            End If

        Catch ex As Exception
            ' An exception here yields False with no names added, so the caller reports an invalid
            ' format with an empty column list.
            blnResult = False
        End Try

        Return blnResult
    End Function

End Class
