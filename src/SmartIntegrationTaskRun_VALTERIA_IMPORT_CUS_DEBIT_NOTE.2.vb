Imports System.Data.SqlClient
Imports ValbeRo.EldeNix.GalsaRo

''' <summary>
''' Turns the rows of imported spreadsheet files into customer debit notes. DoSyncData drives each
''' run. It finds the files, checks their headers and groups rows by document number. For each new
''' number it hands the header rows and line rows to DoCalculate, passes the built objects to
''' DoSaveToDatabase, and then passes the saved number to DoPostingTransaction. The column-name
''' fields, the expected column list, the resolved location and the class-level connection are
''' shared state. DoSyncData sets them up before the other methods read them, so those methods only
''' work when called from inside a run.
''' </summary>
Public Class SmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' DoSyncData replaces this with a connection built from the task's connection string. The
    ''' company settings, the location query and the customer lookup in DoCalculate all use it,
    ''' while saving and posting open their own connections.
    ''' </summary>
    Dim myConnection As New SqlConnection
    ''' <summary>
    ''' Taken from the company setting. When that is empty, it falls back to the first AcLocation
    ''' row of the company. Every note of the run uses the same location.
    ''' </summary>
    Private _AcLocationID As String = ""

    ''' <summary>
    ''' Filled by DoInit_ExpectedColumnList at the start of each DoSyncData. IsValidExcelColumns
    ''' checks the trimmed sheet headers against it.
    ''' </summary>
    Dim FExpectedColumnList As New List(Of String)

    'Excel column name
    Private colNameDocDate As String = "System Log Date"
    ''' <summary>
    ''' Rows sharing this value form one note. It becomes AcCusDebitNoteMID, EInvoiceDocumentNumber
    ''' and the key of the existence check.
    ''' </summary>
    Private colNameDocNumber As String = "Doc No."
    ''' <summary>
    ''' Decides the e-invoice classification of each line: "010" for tuition fee and "022" for
    ''' everything else.
    ''' </summary>
    Private colNameFeeType As String = "Fee Head Name"
    ''' <summary>
    ''' Copied into AcCusInvoiceMID and DocumentYourReference. A blank value skips the note.
    ''' </summary>
    Private colNameDocRefNum As String = "Invoice Number"
    ''' <summary>
    ''' Read into ItemRemark1 of each line. DoCalculate also copies it into the e-invoice item
    ''' description, cut to its first 300 characters. A blank cell gives an empty remark rather than
    ''' Nothing.
    ''' </summary>
    Private colNameDocItemRemark As String = "Description"
    ''' <summary>
    ''' Becomes the unit price with quantity 1, so it is also the line total.
    ''' </summary>
    Private colNameDocItemDebitAmount As String = "Debit Amount"

    ''' <summary>
    ''' Passes the trigger method straight to the base class and adds nothing before or after it.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Setting the task ID here tells the base class which integration task this instance runs.
    ''' </summary>
    Public Sub New()
        Me.AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.VALTERIA_IMPORT_CUS_DEBIT_NOTE
    End Sub

    ''' <summary>
    ''' Runs one import pass in a fixed order. First it resolves and checks the location and the
    ''' CASH customer, once per run and only when files are waiting. Then, for each file in name
    ''' order, it reads the sheet, trims the headers, checks the columns and groups rows by Doc No.
    ''' It creates, saves and posts each note not yet in the database, then moves the file to
    ''' Processed.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base class step runs first, before the expected column list, the connection and this
        ' run's company settings are prepared.
        MyBase.DoSyncData()

        Dim dtStartProcess As String
        ' Taken once, with milliseconds, so every task log entry of this run carries the same
        ' start stamp.
        dtStartProcess = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        ' Counts files across the whole run and is never reset. Task log entries carry the file's
        ' position in the run.
        Dim runCounter As Integer = 0

        Dim reportFileName As String = String.Empty

        'Init FExpectedColumnList
        DoInit_ExpectedColumnList()

        ' A new connection object is made for each run from the same connection string that
        ' saving, posting and the lookup helpers use. It must be assigned before the settings
        ' object below is built, because that object receives it.
        myConnection = New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)

        ' Company settings are read once per run and reused for every note. A setting changed
        ' while the run is going on is not seen until the next run.
        Dim mySmartCompanySystemSetting As New SmartCompanySystemSetting(Me.AcCompanyID, myConnection)
        ' Created once per run. DoCalculate reads only EInvoiceVersion from it.
        Dim eInvoiceApiClient As New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, Me.myDBConnection)
        ' Reassigned on every run, so a location found by the fallback lookup in an earlier run is
        ' not kept. When the setting is empty, the lookup runs again on the next run that finds
        ' files.
        _AcLocationID = mySmartCompanySystemSetting.AcLocationID

        ' The same customer code is hard-coded again in DoCalculate. The validation here and the
        ' customer written on the note come from two separate literals.
        Dim inAcCustomerID As String = "CASH"

        ' Only work from here on is caught. The column list, the settings object and the e-invoice
        ' client above are created outside this Try. An exception from them leaves DoSyncData
        ' without the Failed status and the error log entry that the Catch below writes.
        Try
            Dim mySmartIntegrationManager As New SmartIntegrationManager(Me.myDBConnection.DBConnectionString)
            ' j is the 1-based position of the file being handled, and f holds the number of files
            ' found. f feeds the progress bar maximum and the "[j/f files]" part of the progress
            ' text.
            Dim j As Integer = 0
            Dim hasFailedFile As Boolean = False
            Dim f As Integer = 0

            'Parameter setting
            Dim paramFolderPath As String
            ' The folder that is scanned. The Error and Processed folders are built below it.
            paramFolderPath = Me.ImportPath

            Dim paramFileFormatFileName As String
            ' Passed to GetFiles as the search pattern, so it can hold wildcards. It decides which
            ' files in the folder count as imports.
            paramFileFormatFileName = Me.FileFormatFileName

            Dim paramErrorFolderPath As String
            ' Error and Processed sit inside the import folder. The top-only search keeps them out
            ' of the scan.
            paramErrorFolderPath = System.IO.Path.Combine(paramFolderPath, "Error")

            Dim paramProcessedFolderPath As String
            paramProcessedFolderPath = System.IO.Path.Combine(paramFolderPath, "Processed")
            '-------------------------------------------------------------------------------

            Dim fileList() As String
            ' Only the top folder is searched, so files already moved into the Error and Processed
            ' subfolders are not picked up again. A missing ImportPath throws here and fails the
            ' run. As with any Directory.GetFiles pattern, a three-letter extension also matches
            ' longer extensions that start with it.
            fileList = System.IO.Directory.GetFiles(paramFolderPath, paramFileFormatFileName, System.IO.SearchOption.TopDirectoryOnly)
            ' Files are handled in sorted name order, so how the files are named decides which
            ' notes are created first.
            Array.Sort(fileList)
            f = fileList.Length

            ' One step per file. The maximum is the file count, and the position advances once at
            ' the top of each file, including files later sent to Error.
            Me.pbarMaster.Properties.Maximum = f
            Me.pbarMaster.Position = 0

            ' Both failing checks below also throw, so the file loop is reached only while this is
            ' still True.
            Dim toValidate As Boolean = True

            ' The checks run only when at least one file is waiting. An empty import folder ends
            ' the run as Success without touching the location or the customer.
            If f > 0 Then
                ' Collects the location message. It becomes the exception text only when the
                ' location check fails.
                Dim sbErrorLog As New System.Text.StringBuilder
                ' Fallback when the company setting has no location: take the first AcLocation row
                ' of the company. Without an ORDER BY, SQL Server decides which of several
                ' locations comes first.
                If String.IsNullOrEmpty(_AcLocationID) Then
                    ' The company ID goes in through SetParameter rather than being joined into
                    ' the query text.
                    Dim cmd = New SymeTra("SELECT AcLocationID FROM AcLocation WHERE AcCompanyID = @AcCompanyID#s")
                    cmd.SetParameter("AcCompanyID", Me.AcCompanyID, True)
                    ' Runs on the class-level connection created earlier in this run, not on a
                    ' connection of its own.
                    Dim dt2 = cmd.ExecuteDataTable(myConnection)
                    ' With no location row, _AcLocationID stays empty and the existence check
                    ' below fails the run.
                    If dt2.Rows.Count > 0 Then
                        ' The first row's value becomes the location for every note of this run.
                        ' ToString turns a database NULL into empty text, which the existence
                        ' check then rejects.
                        _AcLocationID = dt2.Rows(0)("AcLocationID").ToString
                    End If
                End If

                ' The check takes the shared database settings rather than the class-level
                ' connection. An empty ID reaches it unchanged.
                If SmartIntegrationLib.IsLocationExists(_AcLocationID, Me.myDBConnection) = False Then
                    ' The message goes to the task log at once and into the builder that becomes
                    ' the exception text.
                    Me.DoAddLog(String.Format("Location ID: {0} not found.", _AcLocationID))
                    sbErrorLog.AppendLine(String.Format("Location ID: {0} not found.", _AcLocationID))
                    ' Setting Failed is what makes the throw below fire. The Catch sets Failed
                    ' again and adds the builder text to SyncErrorLog.
                    Me.SyncStatus = SyncStatusEnum.Failed
                    toValidate = False
                End If

                ' Throwing here skips the whole file loop. No file is read or moved, and the
                ' message lands in SyncErrorLog through the outer Catch.
                If Me.SyncStatus = SyncStatusEnum.Failed Then Throw New Exception(sbErrorLog.ToString)
                ' A separate builder means only the customer message is thrown. The location
                ' message was already handled above.
                Dim sbErrorLogForCustomer As New System.Text.StringBuilder

                'Validate CustomerID
                If SmartIntegrationLib.IsExists_AcCustomerID(inAcCustomerID, Me.myDBConnection) = False Then
                    ' Same pattern as the location check: a log line, a builder line, the Failed
                    ' status, and then the throw below.
                    Me.DoAddLog(String.Format("Customer ID: {0} not found.", inAcCustomerID))
                    sbErrorLogForCustomer.AppendLine(String.Format("Customer ID: {0} not found.", inAcCustomerID))
                    Me.SyncStatus = SyncStatusEnum.Failed
                    toValidate = False
                End If

                If Me.SyncStatus = SyncStatusEnum.Failed Then Throw New Exception(sbErrorLogForCustomer.ToString)
            End If

            ' When f is 0 this is still True, and the loop below has nothing to go through.
            If toValidate Then
                'fileList
                For Each fileImport As String In fileList
                    ' The status is reset for each file. Only the final value set after the loop,
                    ' or by the Catch, survives the run.
                    Me.SyncStatus = SyncStatusEnum.Success
                    ' j and runCounter grow together here. j feeds the progress text and
                    ' runCounter feeds the task log entries. For the third of five files the text
                    ' reads "Processing file: <path> [3/5 files]", with the numbers formatted with
                    ' group separators and no decimals.
                    j = j + 1
                    runCounter = runCounter + 1
                    Me.lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", fileImport, j.ToString("n0"), f.ToString("n0"))
                    Me.DoAddLog(Me.lblProgress.Text)

                    ' DoEvents lets the form repaint the progress bar and label while this loop
                    ' runs on the same thread. It is called after most status updates below for
                    ' the same reason.
                    Me.pbarMaster.Position += 1
                    Windows.Forms.Application.DoEvents()
                    ' Holds the messages for this file only. It is written to the task log when
                    ' the columns do not match.
                    Dim sbDocumentMessage = New System.Text.StringBuilder

                    ' A new reader per file, so nothing read from an earlier file carries over
                    ' into this one.
                    Dim excelLib As New SmartExcelLib
                    ' Only the first table of DatasetForProcessing is used from here on.
                    excelLib.DoImportFile(fileImport, True)
                    ' Despite its name, dt is the whole DataSet. Every step below reaches the
                    ' sheet through Tables(0).
                    Dim dt As DataSet = excelLib.DatasetForProcessing

                    'Step 1: Trim Env for Column Header
                    For Each column As DataColumn In dt.Tables(0).Columns
                        ' Headers are trimmed so a name with stray spaces still matches the
                        ' expected list and the DataView filters. If two headers trim to the same
                        ' name, setting ColumnName throws DuplicateNameException and the run ends.
                        column.ColumnName = column.ColumnName.Trim()
                    Next

                    'Step 2: Validate Columns
                    Dim listColumnNotFound As New List(Of String)
                    ' Each missing column name is written both to the file's own message and to
                    ' SyncErrorLog.
                    If IsValidExcelColumns(dt, listColumnNotFound) = False Then
                        ' The message names the file and then lists one missing column per line.
                        ' For example, a sheet lacking both "Doc No." and "Debit Amount" gets
                        ' those two names on separate lines under the heading.
                        sbDocumentMessage.AppendLine()
                        sbDocumentMessage.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", fileImport, ControlChars.NewLine))
                        SyncErrorLog.AppendLine()
                        SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", fileImport, ControlChars.NewLine))
                        For Each itemNotFound As String In listColumnNotFound
                            sbDocumentMessage.AppendLine(String.Format("{0}", itemNotFound))
                            SyncErrorLog.AppendLine(String.Format("{0}", itemNotFound))
                        Next
                        ' The whole file message goes to the task log as a single entry.
                        Me.DoAddLog(sbDocumentMessage.ToString)

                        ' The file goes to Error by copy then delete, and the copy overwrites a
                        ' file of the same name already there. If the delete fails, the file
                        ' exists in both places and the failure is only written to SyncErrorLog.
                        If Not System.IO.Directory.Exists(paramErrorFolderPath) Then System.IO.Directory.CreateDirectory(paramErrorFolderPath)
                        ' Any error from the copy or the delete is caught here, so one file that
                        ' cannot be moved does not end the run.
                        Try
                            System.IO.File.Copy(fileImport, System.IO.Path.Combine(paramErrorFolderPath, System.IO.Path.GetFileName(fileImport)), True)
                            System.IO.File.Delete(fileImport)
                        Catch ex As Exception
                            Me.SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", paramErrorFolderPath, ex.Message))
                        End Try
                        ' Remembered until the end of the run, so the run finishes as Failed even
                        ' if every other file imports cleanly.
                        hasFailedFile = True
                        ' Skips grouping and saving for this file, so no note is ever created from
                        ' a file with missing columns.
                        Continue For
                    End If


                    'Step 3: Gather document list by groupping DocNumber
                    Dim objDocumentList As List(Of String)
                    ' Distinct keeps the order in which each Doc No. first appears, so notes are
                    ' created in sheet order. Field(Of String) turns an empty cell into Nothing,
                    ' and all blank Doc No. cells together count as one key. It throws if the
                    ' import typed the column as anything other than text.
                    objDocumentList = dt.Tables(0).Rows.Cast(Of DataRow)().[Select](Function(row) row.Field(Of String)(colNameDocNumber)).Distinct().ToList()

                    'Step 4: Process Each Document
                    Dim iCount As Integer = 0
                    ' Used only in the progress text.
                    Dim iCountAll As Integer = objDocumentList.Count
                    'log DocumentNumber
                    For Each keyDocNumber As String In objDocumentList
                        ' iCount is the 1-based position of the document within this file. It
                        ' starts again at 0 for each file, unlike j and runCounter.
                        iCount += 1
                        Me.lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", keyDocNumber, iCount.ToString("n0"), iCountAll.ToString("n0"))
                        Me.DoAddLog(Me.lblProgress.Text)
                        Windows.Forms.Application.DoEvents()

                        'Check if AcCusDebitNoteMID exists in database
                        If (Not SmartIntegrationLib.IsExists_AcCusDebitNoteMID(keyDocNumber, Me.myDBConnection)) Then
                            'Perform Insert
                            Me.DoAddLog(String.Format("Creating New Document: {0}", keyDocNumber))

                            ' Keeps the form responsive before the filtering and building steps
                            ' for a new document.
                            Windows.Forms.Application.DoEvents()

                            '----------------------------------------------------------------------------------------
                            'insert main table here ------------------------------------------------------------------
                            '----------------------------------------------------------------------------------------
                            Dim dv As New DataView(dt.Tables(0))
                            ' DataView.RowFilter takes no parameters, so the value has to be
                            ' written into the filter text. The brackets are needed because the
                            ' column name has a space and a dot in it.
                            Dim tmpCmd1 As New SymeTra(String.Format("[{0}] = @DocumentNumber#s", colNameDocNumber))
                            ' One command object serves both the header view and the line view
                            ' below, so both select exactly the rows of this Doc No.
                            tmpCmd1.SetParameter("DocumentNumber", keyDocNumber, True)
                            ' GenerateScript(False) returns the filter text with the value already
                            ' written in, and that text becomes the RowFilter.
                            dv.RowFilter = tmpCmd1.GenerateScript(False)

                            ' Only the header fields are kept. The distinct step below therefore
                            ' compares date, number and invoice number and ignores the line
                            ' columns, so a Doc No. with ten lines but one date and one invoice
                            ' number gives a single header row.
                            Dim columnListDT1 As String() = {colNameDocDate, colNameDocNumber,
                                                             colNameDocRefNum
                                                             }
                            ' Date and Invoice Number must be the same on every row of one Doc No.
                            ' If they differ, this distinct table holds more than one row, and the
                            ' loop below still builds, saves and posts the note only once.
                            ' DoCalculate also receives the whole table each time, and the last
                            ' row it reads sets the header.
                            Dim dtDocument As DataTable = dv.ToTable(True, columnListDT1)
                            ' Normally a single pass. The loop ends at Exit For once a note is
                            ' posted, and moves to another row only when a row is skipped for a
                            ' blank Invoice Number.
                            For Each row As DataRow In dtDocument.Rows
                                ' The cell is taken as text here and parsed later in DoCalculate
                                ' against a fixed day-month-year pattern. A reader that hands the
                                ' cell over as a date value would turn it into locale text that
                                ' the pattern does not accept.
                                Dim DocumentDate As String = row.Item(colNameDocDate).ToString()
                                ' Taken from the literal checked at the start of the run. It is
                                ' used here only for the log lines, because DoCalculate sets the
                                ' customer itself.
                                Dim AcCustomerID As String = inAcCustomerID
                                Dim DocumentNumber As String = row.Item(colNameDocNumber).ToString
                                Dim RefDocumentNumber As String = row.Item(colNameDocRefNum).ToString

                                'Debug Only - Check Column(s) Value
                                Me.DoAddLog(String.Format("Document Date: {0}", DocumentDate))
                                ' The log shows the values as read, before any parsing. A date
                                ' that DoCalculate later rejects can be seen here first.
                                Me.DoAddLog(String.Format("Customer ID : {0}", AcCustomerID))
                                Me.DoAddLog(String.Format("Debit Note (DN) Number : {0}", DocumentNumber))
                                Me.DoAddLog(String.Format("Ref. Document Number : {0}", RefDocumentNumber))
                                Windows.Forms.Application.DoEvents()

                                'Validate RefDocumentNumber
                                Me.lblProgress.Text = String.Format("Validate Ref. Reference: {0}...", RefDocumentNumber)
                                ' The label and log name the invoice number being checked. The
                                ' check below looks only for blank text and does not look the
                                ' number up.
                                Me.DoAddLog(Me.lblProgress.Text)
                                Windows.Forms.Application.DoEvents()

                                ' A blank Invoice Number skips only this note. The skip is written
                                ' to the task log, and the file is still moved to Processed when
                                ' the loop ends.
                                If String.IsNullOrEmpty(RefDocumentNumber) Then
                                    'Skip the record, record it in log
                                    Dim str As String = String.Format("Record (Doc No.: {0}) skipped due to missing Ref. Document", DocumentNumber)
                                    ' Written to the live log here, and to the task log on the
                                    ' next call.
                                    Me.DoAddLog(str)
                                    ' The file path and the run counter tie the skip entry to this
                                    ' file within the run.
                                    Me.AddToTaskLog(dtStartProcess, runCounter, fileImport, 0, 0, 0, str, "")
                                    Windows.Forms.Application.DoEvents()
                                    ' Moves on to the next distinct header row of the same Doc No.
                                    ' If another row carries a non-blank Invoice Number, the note
                                    ' is still built, saved and posted from that pass.
                                    Continue For
                                End If

                                ' The lines use the same Doc No. filter without the distinct step.
                                ' Every sheet row of the document becomes a line, whatever its
                                ' date or invoice number.
                                Dim dvDetail As New DataView(dt.Tables(0))
                                ' Reuses the filter text generated for the header view, so the
                                ' lines and the header cover the same rows.
                                dvDetail.RowFilter = tmpCmd1.GenerateScript(False)

                                ' Only the three line columns are kept. The Doc No. is not needed
                                ' because the filter already limits the rows.
                                Dim columnList As String() = {colNameFeeType, colNameDocItemRemark, colNameDocItemDebitAmount
                                                              }
                                ' ToTable(False, ...) keeps duplicate rows, so two identical lines
                                ' in the sheet become two items. Sheet order is kept, and ItemNo
                                ' follows it.
                                Dim dtDetail As DataTable = dvDetail.ToTable(False, columnList)
                                ' Counts lines for the log only. DoCalculate numbers the saved
                                ' lines itself, in the same order.
                                Dim ItemNo As Integer = 0
                                For Each rowItem As DataRow In dtDetail.Rows
                                    ItemNo = ItemNo + 1

                                    Dim ItemRemark1 As String
                                    ' ToString turns an empty cell into empty text, so a blank
                                    ' description is logged and saved as empty text.
                                    ItemRemark1 = rowItem(colNameDocItemRemark).ToString
                                    ' Every line has quantity 1, so the debit amount is both the
                                    ' unit price and the line total.
                                    Dim ItemQuantity As Decimal = 1
                                    Dim ItemUnitPrice As Decimal
                                    ' This loop only writes log lines and its values are not
                                    ' saved. A blank amount is logged as zero, matching the
                                    ' default that DoCalculate applies.
                                    If Not String.IsNullOrEmpty(rowItem(colNameDocItemDebitAmount).ToString) Then
                                        ' The cell is turned into text and parsed under the
                                        ' current culture. Text that is not a number throws here,
                                        ' and the run ends through the outer Catch before
                                        ' DoCalculate is called.
                                        ItemUnitPrice = System.Convert.ToDecimal(rowItem(colNameDocItemDebitAmount).ToString)
                                    End If
                                    ' Fixed zeros and an empty tax code, shown in the log only.
                                    Dim ItemDiscountAmount As Decimal = 0
                                    Dim ItemTaxCode As String = String.Empty
                                    Dim ItemTaxAmount As Decimal = 0

                                    Dim ItemGrossTotal As Decimal
                                    ' For a debit amount of 75.50 this gives 1 × 75.50 = 75.50,
                                    ' logged with two decimals.
                                    ItemGrossTotal = ItemQuantity * ItemUnitPrice

                                    ' Classification rule: Fee Head Name is trimmed and
                                    ' lower-cased. "tuition fee" gives "010" and any other value,
                                    ' including blank, gives "022". The same rule is repeated in
                                    ' DoCalculate where the saved value is set, so both must
                                    ' change together.
                                    Dim Classcode As String = CStr(IIf(rowItem(colNameFeeType).ToString.Trim.ToLower.Equals("tuition fee"), "010", "022"))

                                    'Debug Only - Check Line Item Column(s) Value
                                    Me.DoAddLog(String.Format("   Item No: {0}", ItemNo.ToString))
                                    ' Each line's values are logged indented under the document's
                                    ' header values.
                                    Me.DoAddLog(String.Format("   Item Remark 1 : {0}", ItemRemark1))
                                    Me.DoAddLog(String.Format("   Quantity : {0}", ItemQuantity.ToString("N0")))
                                    Me.DoAddLog(String.Format("   Unit Price : {0}", ItemUnitPrice.ToString("N2")))
                                    Me.DoAddLog(String.Format("   Discount : {0}", ItemDiscountAmount.ToString("N2")))
                                    Me.DoAddLog(String.Format("   Tax : {0}", ItemTaxCode))
                                    Me.DoAddLog(String.Format("   TaxAmt : {0}", ItemTaxAmount.ToString("N2")))
                                    Me.DoAddLog(String.Format("   Amount : {0}", ItemGrossTotal.ToString("N2")))
                                    Me.DoAddLog(String.Format("   Classification : {0}", Classcode))
                                    Windows.Forms.Application.DoEvents()
                                Next

                                'Insert Data
                                Dim myMainData As New Models.AcCusDebitNoteM
                                ' Both objects are replaced by DoCalculate through its ByRef
                                ' parameters.
                                Dim myDetailData As New List(Of Models.AcCusDebitNoteD)

                                ' Despite the prefix this is a plain String. DoCalculate fills it
                                ' through its ByRef parameter only when it fails.
                                Dim sbErrorCalculateMessage = String.Empty
                                ' The distinct header table goes in whole, not just the current
                                ' row, and the line table holds every row of this Doc No. The
                                ' settings and e-invoice client are the ones created once at the
                                ' start of the run.
                                If Me.DoCalculate(dtDocument, dtDetail, myMainData, myDetailData, mySmartCompanySystemSetting, eInvoiceApiClient, sbErrorCalculateMessage) = False Then
                                    ' A calculation failure ends the whole run through the outer
                                    ' Catch. The current file stays in the import folder, and
                                    ' notes already saved and posted from it remain in the
                                    ' database, so a later run reads the file again and relies on
                                    ' the existence check to pass over them.
                                    Throw New Exception(sbErrorCalculateMessage)
                                End If

                                'Save to Database
                                Me.lblProgress.Text = String.Format("Saving document: {0}...", keyDocNumber)
                                ' The label and log name the grouping key, which is the same Doc
                                ' No. the header was built from.
                                Me.DoAddLog(Me.lblProgress.Text)
                                Windows.Forms.Application.DoEvents()

                                Dim sbErrorSaveToDatabaseMessage = String.Empty
                                ' The objects built by DoCalculate are saved as they are. Saving
                                ' opens its own connection, so the class-level connection plays no
                                ' part in the insert.
                                If Me.DoSaveToDatabase(myMainData, myDetailData, sbErrorSaveToDatabaseMessage) = False Then
                                    ' A save failure ends the run in the same way. The file is not
                                    ' moved, and notes saved earlier in this run are kept.
                                    Throw New Exception(sbErrorSaveToDatabaseMessage)
                                End If

                                'Posting Transaction
                                Me.lblProgress.Text = String.Format("Posting document: {0}...", keyDocNumber)
                                Me.DoAddLog(Me.lblProgress.Text)
                                Windows.Forms.Application.DoEvents()

                                ' Filled by DoPostingTransaction only when posting fails.
                                Dim sbPostingStatusMessage As String = String.Empty

                                ' Posting needs only the document number from the header object.
                                If Me.DoPostingTransaction(myMainData, sbPostingStatusMessage) = False Then
                                    ' Posting runs on its own connection after the save's adapters
                                    ' have closed theirs, so the procedure sees the inserted
                                    ' header and lines. If posting fails, the note stays saved but
                                    ' unposted and the run ends here.
                                    Throw New Exception(sbPostingStatusMessage)
                                End If

                                ' Leaves the header-row loop as soon as one row has produced a
                                ' posted note. Rows skipped earlier for a blank Invoice Number do
                                ' not count toward this.
                                Exit For
                            Next
                        Else
                            'Skip, record it in log
                            Me.DoAddLog(String.Format("Record skipped due to Document already exists: {0}", keyDocNumber))
                            ' An existing number is passed over without comparing its contents.
                            ' Changed amounts in a file sent again do not update the saved note.
                            Windows.Forms.Application.DoEvents()
                        End If
                    Next

                    'Move to Processed Folder
                    If Not System.IO.Directory.Exists(paramProcessedFolderPath) Then System.IO.Directory.CreateDirectory(paramProcessedFolderPath)
                    ' A failed move here is written only to the live log. It goes neither to
                    ' SyncErrorLog nor into the final status. The file then stays in the import
                    ' folder and is read again on the next run, where the existence check passes
                    ' over the notes already saved.
                    Try
                        System.IO.File.Copy(fileImport, System.IO.Path.Combine(paramProcessedFolderPath, System.IO.Path.GetFileName(fileImport)), True)
                        System.IO.File.Delete(fileImport)
                    Catch ex As Exception
                        Me.DoAddLog(ex.Message)
                        Windows.Forms.Application.DoEvents()
                    End Try
                Next
            End If


            ' Reached only when no exception escaped the file loop.
            Me.lblProgress.Text = "Process completed."
            Windows.Forms.Application.DoEvents()
            ' Set only after every file has been handled: Failed if a file was rejected for missing
            ' columns. The per-file status set at the top of the loop is always overwritten.
            Me.SyncStatus = If(hasFailedFile, SmartIntegrationTaskBase.SyncStatusEnum.Failed, SmartIntegrationTaskBase.SyncStatusEnum.Success)
        Catch ex As Exception
            ' Any exception anywhere in the pass ends here. Only ex.Message is kept, the stack is
            ' lost, and the file being handled is not moved.
            Me.lblProgress.Text = "Process completed with errors."
            ' Failed is set whatever happened before, including when earlier files were already
            ' moved to Processed and their notes posted.
            Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
            ' Only the message text is added. Which step failed shows only through that text, such
            ' as a parse error from DoCalculate or a SQL error from saving or posting.
            Me.SyncErrorLog.AppendLine(ex.Message)
            ' Lets the label change show before control returns to the caller.
            Windows.Forms.Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Builds one debit note header and its lines from the rows already filtered for a single Doc
    ''' No. Every note is for the CASH customer in MYR at rate 1, with no tax, no discount, no stock
    ''' item and quantity 1. Any exception is caught and comes back as False with its message, so
    ''' the caller decides whether to stop.
    ''' </summary>
    Private Function DoCalculate(ByVal paramCusDebitNoteM As DataTable,
                             ByVal paramCusDebitNoteD As DataTable,
                             ByRef paramAcCusDebitNoteM As Models.AcCusDebitNoteM,
                             ByRef paramAcCusDebitNoteD As List(Of Models.AcCusDebitNoteD),
                             ByVal paramCompanySetting As SmartCompanySystemSetting,
                             ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                             ByRef paramError As String) As Boolean

        ' Stays False unless the end of the Try is reached. The Catch also returns False
        ' explicitly.
        DoCalculate = False
        Try
            '-------------------------------------------------------------------------------
            Dim SubmittedByUserID As String = "SMART"
            ' One timestamp is used for the create and edit fields of the header and every line.
            Dim SubmittedDate As Date = Now
            '-------------------------------------------------------------------------------
            'Build Master
            '-------------------------------------------------------------------------------
            For Each row As DataRow In paramCusDebitNoteM.Rows
                ' The company ID comes from the task, not from the sheet.
                Dim AcCompanyID As String = Me.AcCompanyID
                ' The Doc No. as text becomes the note's main number and, further down, the parent
                ' number of every line.
                Dim AcCusDebitNoteMID As String = row.Item(colNameDocNumber).ToString
                ' Read as plain text. The parse just below is the only check the date gets.
                Dim DocumentDate As String = row.Item(colNameDocDate).ToString
                ' Can be empty here when the header table mixes blank and filled Invoice Numbers,
                ' because this method does not skip blank values itself.
                Dim AcCusInvoiceMID As String = row.Item(colNameDocRefNum).ToString

                ' The date must arrive as text of the form day, English three-letter month and
                ' four-digit year, joined by hyphens. The invariant culture makes the month names
                ' independent of the machine's locale. Any other text throws, and DoCalculate
                ' returns False with the parse message.
                Dim d As Date = Date.ParseExact(DocumentDate, "d-MMM-yyyy", Globalization.CultureInfo.InvariantCulture)
                ' The location resolved once by DoSyncData. This method reads it and never changes
                ' it.
                Dim AcLocationID As String = Me._AcLocationID
                ' This is a separate literal from the customer checked in DoSyncData. Changing one
                ' does not change the other.
                Dim AcCustomerID As String = "CASH"

                ' A fresh header and line list for each header row, so no field set from an
                ' earlier row carries into the next one.
                Dim myData As New Models.AcCusDebitNoteM
                Dim myDetail As New List(Of Models.AcCusDebitNoteD)

                'Prepare Master Field
                Dim mySmartCompanySystemSetting = paramCompanySetting
                Dim myEInvoiceApiClient = paramEInvoiceApiClient
                ' Loaded through the class-level connection, so DoSyncData must have set it first.
                ' The ship-to and buyer e-invoice fields come from this record.
                Dim myCustomerDetail = New Models.AcCustomer(AcCustomerID, myConnection)

                myData.AcCusDebitNoteMID = AcCusDebitNoteMID
                myData.AcCustomerID = AcCustomerID
                myData.AcLocationID = AcLocationID
                myData.DocumentDate = d
                ' Term CASH and salesman NA are fixed for every note, whatever the sheet holds.
                myData.AcTermID = "CASH"
                myData.AcSalesmanID = "NA"
                ' The amounts are zeroed here and filled from the line sums after the detail loop.
                myData.DocumentItemGrossTotal = 0
                myData.DocumentItemDiscountTotal = 0
                myData.DocumentItemTotalPrice = 0
                myData.DocumentDiscountType = String.Empty
                myData.DocumentDiscountAmount = 0
                myData.DocumentNetAmount = 0
                myData.DocumentCentBalance = 0
                myData.DocumentFinalAmount = 0
                ' With rate 1, every local amount below equals its document amount.
                myData.AcCurrencyID = "MYR"
                myData.CurrencyRate = 1
                ' Placeholders, replaced from the line sums after the detail loop.
                myData.DocumentLocalItemTotalPrice = 0
                myData.DocumentLocalDiscountAmount = 0
                myData.DocumentLocalNetAmount = 0
                myData.DocumentLocalCentBalance = 0
                myData.DocumentLocalFinalAmount = 0
                ' The Invoice Number goes into both AcCusInvoiceMID and DocumentYourReference.
                ' RefDocumentNo stays empty.
                myData.AcCusInvoiceMID = AcCusInvoiceMID
                ' Reason, reference number, remarks and note have no source column and are saved
                ' as empty text.
                myData.DocumentReason = String.Empty
                myData.RefDocumentNo = String.Empty
                myData.DocumentRemark = String.Empty
                myData.ExtraRemark1 = String.Empty
                myData.ExtraRemark2 = String.Empty
                myData.ExtraRemark3 = String.Empty
                myData.ExtraRemark4 = String.Empty
                myData.DocumentNote = String.Empty
                ' "N" marks the note as not cancelled when it is saved.
                myData.IsCancel = "N"
                myData.DocumentYourReference = AcCusInvoiceMID
                myData.ShipToRemark = String.Empty
                myData.ShipToShipVia = String.Empty
                ' The ship-to block is copied field by field from the CASH customer record, so
                ' every note of the run carries the same ship-to details.
                myData.ShipToAddress1 = myCustomerDetail.ShipToAddress1
                myData.ShipToAddress2 = myCustomerDetail.ShipToAddress2
                myData.ShipToAddress3 = myCustomerDetail.ShipToAddress3
                myData.ShipToAddress4 = myCustomerDetail.ShipToAddress4
                myData.ShipToPhone1 = myCustomerDetail.ShipToPhone1
                myData.ShipToPhone2 = myCustomerDetail.ShipToPhone2
                myData.ShipToFax = myCustomerDetail.ShipToFax
                myData.ShipToContact1 = myCustomerDetail.ShipToContact1
                myData.ShipToContact2 = myCustomerDetail.ShipToContact2
                myData.ShipToAttention = myCustomerDetail.ShipToAttention
                ' The fixed user ID SMART is used for both creator and editor.
                myData.CreateBy = SubmittedByUserID
                myData.CreateDate = SubmittedDate
                myData.EditBy = SubmittedByUserID
                myData.EditDate = SubmittedDate
                ' Stamp starts at 0 for a new note.
                myData.Stamp = 0
                myData.AcCountryID = String.Empty
                myData.AcCompanyID = AcCompanyID
                ' GST, SVT, SLT, cent rounding and consolidation are all switched off with "N" for
                ' every note.
                myData.IsEnableGST = "N"
                myData.DocumentItemGrossTotalWithGST = 0
                myData.DocumentItemGrossTotalWithoutGST = 0
                myData.DocumentItemDiscountAmountWithGST = 0
                myData.DocumentItemDiscountAmountWithoutGST = 0
                myData.DocumentItemTotalPriceWithGST = 0
                myData.DocumentItemTotalPriceWithoutGST = 0
                myData.DocumentItemGSTAmount = 0
                myData.DocumentItemLocalGSTAmount = 0
                myData.DocumentLocalItemGrossTotal = 0
                myData.DocumentLocalItemGrossTotalWithGST = 0
                myData.DocumentLocalItemGrossTotalWithoutGST = 0
                myData.DocumentLocalItemDiscountTotalWithGST = 0
                myData.DocumentLocalItemDiscountTotalWithoutGST = 0
                ' Account numbers, department and job come from the company settings, so every
                ' note of a run posts to the same accounts.
                myData.AccountNoTrade = mySmartCompanySystemSetting.AccountNoTradeDebtorControl
                myData.AcAccountDepartmentID = mySmartCompanySystemSetting.AcAccountDepartmentID
                myData.AcAccountJobID = mySmartCompanySystemSetting.AcAccountJobID
                myData.AccountNoDiscount = mySmartCompanySystemSetting.AccountNoSalesDiscount
                myData.AccountNoTax = mySmartCompanySystemSetting.AccountNoSalesTax
                myData.IsRoundCent = "N"
                myData.ExportDeclarationNumber = String.Empty
                myData.IsEnableSVT = "N"
                myData.IsEnableSLT = "N"
                myData.SSTExemptionCertNumber = String.Empty
                myData.AcShippingMethodID = String.Empty
                ' E-invoicing is switched on according to the document date, not the run date. Two
                ' notes in the same file can therefore get different flags.
                If mySmartCompanySystemSetting.IsEInvoiceMYSEffective(d) = True Then
                    ' Stored as "Y" or "N" text, in the same style as the other flag fields.
                    myData.IsEnableEInvoiceMYS = "Y"
                Else
                    myData.IsEnableEInvoiceMYS = "N"
                End If
                ' Fixed start values for the e-invoice workflow: flow "Open" and empty status
                ' fields.
                myData.AcEInvoiceDocumentFlowID = "Open"
                myData.AcEInvoiceDocumentStatusID = String.Empty
                myData.AcEInvoiceDocumentOverallStatusID = String.Empty
                ' Nothing for each optional date. DoSaveToDatabase turns these into NULL.
                myData.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myData.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myData.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                myData.EInvoiceEligibleSubmitDateFrom = Nothing
                myData.EInvoiceEligibleSubmitDateTo = Nothing
                myData.EInvoiceEligibleScheduledSubmitDate = Nothing
                myData.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myData.EInvoiceEligibleRequestRejectDateTo = Nothing
                myData.EInvoiceEligibleCancelDateFrom = Nothing
                myData.EInvoiceEligibleCancelDateTo = Nothing
                myData.IsConsolidatedEInvoice = "N"
                myData.EInvoiceDocumentNumber_Consolidated = Nothing
                ' Supplier registration details come from the company settings. The matching buyer
                ' fields below come from the CASH customer record.
                myData.EInvoiceRegName_Supplier = mySmartCompanySystemSetting.EInvoiceRegName
                myData.EInvoiceRegName_Buyer = myCustomerDetail.EInvoiceRegName
                myData.EInvoiceRegTIN_Supplier = mySmartCompanySystemSetting.EInvoiceRegTIN
                myData.EInvoiceRegNumber_Supplier = mySmartCompanySystemSetting.EInvoiceRegNumber
                myData.EInvoiceSupplierIsMalaysian = mySmartCompanySystemSetting.EInvoiceIsMalaysian
                myData.EInvoiceSupplierRegType = mySmartCompanySystemSetting.EInvoiceRegType
                myData.EInvoiceSupplierRegNumber_NRIC = mySmartCompanySystemSetting.EInvoiceRegNumber_NRIC
                myData.EInvoiceSupplierRegNumber_PASSPORT = mySmartCompanySystemSetting.EInvoiceRegNumber_PASSPORT
                myData.EInvoiceSupplierRegNumber_BRN = mySmartCompanySystemSetting.EInvoiceRegNumber_BRN
                myData.EInvoiceSupplierRegNumber_ARMY = mySmartCompanySystemSetting.EInvoiceRegNumber_ARMY
                ' A blank supplier SST number is stored as "NA" rather than empty. The tourism tax
                ' number and the buyer SST number follow the same rule.
                If String.IsNullOrEmpty(mySmartCompanySystemSetting.EInvoiceRegSSTNumber) = False Then
                    ' An empty company SST number is saved as "NA", while a filled one is copied
                    ' as it is.
                    myData.EInvoiceRegSSTNumber_Supplier = mySmartCompanySystemSetting.EInvoiceRegSSTNumber
                Else
                    myData.EInvoiceRegSSTNumber_Supplier = "NA"
                End If
                If String.IsNullOrEmpty(mySmartCompanySystemSetting.EInvoiceRegTourismTaxRegNumber) = False Then
                    myData.EInvoiceRegTourismTaxRegNumber_Supplier = mySmartCompanySystemSetting.EInvoiceRegTourismTaxRegNumber
                Else
                    myData.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If
                ' Email, industry code and activity description are copied without the "NA"
                ' fallback, so empty settings stay empty.
                myData.EInvoiceRegEmail_Supplier = mySmartCompanySystemSetting.EInvoiceRegEmail
                myData.AcEInvoiceSupplierMSICID_Supplier = mySmartCompanySystemSetting.AcEInvoiceSupplierMSICID
                myData.EInvoiceRegBusinessActivityDescription_Supplier = mySmartCompanySystemSetting.EInvoiceRegBusinessActivityDescription
                ' When the customer has no TIN, the buyer gets the fixed TIN below with reg type
                ' NRIC and an empty reg number. Otherwise all three come from the customer record.
                If String.IsNullOrEmpty(myCustomerDetail.EInvoiceRegTIN) Then
                    myData.EInvoiceRegTIN_Buyer = "EI00000000010"
                    myData.EInvoiceRegNumber_Buyer = ""
                    myData.EInvoiceBuyerRegType = "NRIC"
                Else
                    myData.EInvoiceRegTIN_Buyer = myCustomerDetail.EInvoiceRegTIN
                    myData.EInvoiceRegNumber_Buyer = myCustomerDetail.EInvoiceRegNumber
                    myData.EInvoiceBuyerRegType = myCustomerDetail.EInvoiceRegType
                End If
                ' These buyer fields come from the customer record even when the fixed TIN was
                ' used above.
                myData.EInvoiceBuyerIsMalaysian = myCustomerDetail.EInvoiceIsMalaysian
                myData.EInvoiceBuyerRegNumber_NRIC = myCustomerDetail.EInvoiceRegNumber_NRIC
                myData.EInvoiceBuyerRegNumber_PASSPORT = myCustomerDetail.EInvoiceRegNumber_PASSPORT
                myData.EInvoiceBuyerRegNumber_BRN = myCustomerDetail.EInvoiceRegNumber_BRN
                myData.EInvoiceBuyerRegNumber_ARMY = myCustomerDetail.EInvoiceRegNumber_ARMY
                If String.IsNullOrEmpty(myCustomerDetail.EInvoiceRegSSTNumber) = False Then
                    myData.EInvoiceRegSSTNumber_Buyer = myCustomerDetail.EInvoiceRegSSTNumber
                Else
                    myData.EInvoiceRegSSTNumber_Buyer = "NA"
                End If
                myData.EInvoiceRegEmail_Buyer = myCustomerDetail.EInvoiceRegEmail
                ' Address lines, postal zone, city, state and country follow the same split:
                ' supplier from the settings and buyer from the customer.
                myData.EInvoiceAddressLine0_Supplier = mySmartCompanySystemSetting.EInvoiceAddressLine0
                myData.EInvoiceAddressLine1_Supplier = mySmartCompanySystemSetting.EInvoiceAddressLine1
                myData.EInvoiceAddressLine2_Supplier = mySmartCompanySystemSetting.EInvoiceAddressLine2
                myData.EInvoiceAddressPostalZone_Supplier = mySmartCompanySystemSetting.EInvoiceAddressPostalZone
                myData.EInvoiceAddressCityName_Supplier = mySmartCompanySystemSetting.EInvoiceAddressCityName
                myData.AcEInvoiceAddressStateID_Supplier = mySmartCompanySystemSetting.AcEInvoiceAddressStateID
                myData.AcEInvoiceAddressCountryID_Supplier = mySmartCompanySystemSetting.AcEInvoiceAddressCountryID
                myData.EInvoiceAddressLine0_Buyer = myCustomerDetail.EInvoiceAddressLine0
                myData.EInvoiceAddressLine1_Buyer = myCustomerDetail.EInvoiceAddressLine1
                myData.EInvoiceAddressLine2_Buyer = myCustomerDetail.EInvoiceAddressLine2
                myData.EInvoiceAddressPostalZone_Buyer = myCustomerDetail.EInvoiceAddressPostalZone
                myData.EInvoiceAddressCityName_Buyer = myCustomerDetail.EInvoiceAddressCityName
                myData.AcEInvoiceAddressStateID_Buyer = myCustomerDetail.AcEInvoiceAddressStateID
                myData.AcEInvoiceAddressCountryID_Buyer = myCustomerDetail.AcEInvoiceAddressCountryID
                ' Contact numbers follow the same split.
                myData.EInvoiceRegContactNumber_Supplier = mySmartCompanySystemSetting.EInvoiceRegContactNumber
                myData.EInvoiceRegContactNumber_Buyer = myCustomerDetail.EInvoiceRegContactNumber
                ' The only value this method reads from the e-invoice client.
                myData.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion
                ' A fixed document type code, the same for every note of this import.
                myData.AcEInvoiceDocumentTypeID = "03"
                ' The e-invoice number is always the same as the debit note number.
                myData.EInvoiceDocumentNumber = myData.AcCusDebitNoteMID
                ' No original validation UUID and no cancel reason are linked when the note is
                ' created.
                myData.EInvoiceValidationUUID_Original = String.Empty
                myData.EInvoiceCancelReason = String.Empty
                ' The e-invoice date is the parsed document date, with no time part.
                myData.EInvoiceDate = d
                ' The date part comes from the document date and the time part from the clock at
                ' calculation.
                myData.EInvoiceDateTime = New DateTime(d.Year, d.Month, d.Day, Now().Hour, Now.Minute, Now.Second)
                ' The signature, billing frequency and billing period are left empty.
                myData.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency comes from the company setting, while the note's own
                ' currency is the fixed MYR set above. Both use rate 1.
                myData.AcEInvoiceCurrencyID = mySmartCompanySystemSetting.AcCurrencyID
                myData.EInvoiceCurrencyRate = 1
                myData.AcEInvoiceBillingFrequencyID = String.Empty
                myData.EInvoiceBillingPeriodStartDate = Nothing
                myData.EInvoiceBillingPeriodEndDate = Nothing
                ' The header tax type must match the one set on each line further down.
                myData.AcEInvoiceItemTaxTypeID_Document = "06"
                ' These e-invoice totals are placeholders. They are recalculated from the line
                ' sums after the detail loop.
                myData.EInvoiceDocumentTaxAmountPerTaxType = 0
                ' Part of the same placeholder block. Each of these values is set again after the
                ' lines are summed.
                myData.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myData.EInvoiceDocumentTaxExemptionDetails = Nothing
                myData.EInvoiceDocumentAmountExemptedFromTax = 0
                myData.EInvoiceTotalExcludingTax = 0
                myData.EInvoiceTotalIncludingTax = 0
                myData.EInvoiceTotalNetAmount = 0
                myData.EInvoiceTotalDiscountValue = 0
                myData.EInvoiceTotalFeeChargeAmount = 0
                myData.EInvoiceTotalTaxAmount = 0
                myData.EInvoiceTotalPayableAmount = 0
                myData.EInvoiceRoundingAmount = 0
                ' Payment mode, bank account, payment terms and the prepayment fields have no
                ' source column and are saved as empty, zero or Nothing.
                myData.AcEInvoicePaymentModeID = String.Empty
                myData.EInvoiceSupplierBankAccountNumber = String.Empty
                myData.EInvoicePaymentTerms = String.Empty
                myData.EInvoicePrePaymentAmount = 0
                myData.EInvoicePrePaymentDate = Nothing
                myData.EInvoicePrePaymentDateTime = Nothing
                myData.EInvoicePrePaymentReferenceNumber = Nothing
                myData.EInvoiceBillReferenceNumber = Nothing
                ' The shipping recipient is marked not applicable and billing the same as
                ' shipping. The recipient fields below are empty apart from the fixed type values.
                myData.EInvoiceIsShippingRecipientApplicable = "N"
                myData.EInvoiceIsBillingSameAsShipping = "Y"
                myData.EInvoiceShippingRecipientName = String.Empty
                myData.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myData.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myData.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myData.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myData.EInvoiceShippingRecipientAddressCityName = String.Empty
                myData.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myData.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                myData.EInvoiceShippingRecipientTIN = String.Empty
                myData.EInvoiceShippingRecipientRegNumber = String.Empty
                ' Fixed defaults "Y" and "NRIC", even though no shipping recipient is given.
                myData.EInvoiceShippingRecipientIsMalaysian = "Y"
                myData.EInvoiceShippingRecipientRegType = "NRIC"
                myData.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myData.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myData.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myData.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                ' The customs, incoterms, free trade and additional charge fields are empty or
                ' zero for every note.
                myData.EInvoiceCustomsFormReferenceNumber = String.Empty
                myData.EInvoiceIncoterms = String.Empty
                myData.EInvoiceFreeTradeAgreement = String.Empty
                myData.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myData.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                myData.EInvoiceAdditionalDiscountAmount = 0
                myData.EInvoiceAdditionalFeeAmount = 0
                myData.EInvoiceOtherChargesIsEnabled = "N"
                myData.EInvoiceOtherChargesAmount = 0
                myData.EInvoiceOtherChargesReason = String.Empty
                ' The submission, validation, status query and cancel fields all start as empty
                ' text, Nothing, 0 or "N". This method fills none of them from the sheet.
                myData.EInvoiceSubmissionUUID = String.Empty
                myData.EInvoiceValidationUUID = String.Empty
                myData.EInvoiceValidationDateTime = Nothing
                myData.EInvoiceValidationDate = Nothing
                myData.EInvoiceValidationLink = String.Empty
                myData.EInvoiceSubmissionDocumentUUID = String.Empty
                myData.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                myData.EInvoiceSubmissionDocumentIsRejected = "N"
                myData.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myData.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myData.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myData.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                myData.EInvoiceSubmissionRequestDate = Nothing
                myData.EInvoiceSubmissionRequestBy = String.Empty
                myData.EInvoiceSubmissionRequestBody = String.Empty
                myData.EInvoiceSubmissionResponseDate = Nothing
                myData.EInvoiceSubmissionResponseBy = String.Empty
                myData.EInvoiceSubmissionResponseBody = String.Empty
                myData.EInvoiceSubmissionResponseIsError = "N"
                myData.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myData.EInvoiceSubmissionResponseErrorCode = String.Empty
                myData.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myData.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myData.EInvoiceSubmissionResponseErrorDetails = String.Empty
                myData.EInvoiceGetSubmissionRequestDate = Nothing
                myData.EInvoiceGetSubmissionRequestBy = String.Empty
                myData.EInvoiceGetSubmissionRequestBody = String.Empty
                myData.EInvoiceGetSubmissionResponseDate = Nothing
                myData.EInvoiceGetSubmissionResponseBy = String.Empty
                myData.EInvoiceGetSubmissionResponseBody = Nothing
                myData.EInvoiceGetSubmissionResponseIsError = "N"
                myData.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myData.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myData.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myData.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myData.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                myData.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                myData.EInvoiceGetSubmissionOutputDocumentCount = 0
                myData.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                myData.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                myData.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myData.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myData.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myData.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myData.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myData.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myData.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myData.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myData.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myData.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                myData.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                myData.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                myData.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                myData.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                myData.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                myData.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                myData.EInvoiceGetSubmissionOutputDocumentTotal = 0
                myData.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myData.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                myData.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                myData.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myData.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                myData.EInvoiceCancelRequestDate = Nothing
                myData.EInvoiceCancelRequestBy = String.Empty
                myData.EInvoiceCancelRequestBody = String.Empty
                myData.EInvoiceCancelResponseDate = Nothing
                myData.EInvoiceCancelResponseBy = String.Empty
                myData.EInvoiceCancelResponseBody = String.Empty
                myData.EInvoiceCancelResponseIsError = "N"
                myData.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myData.EInvoiceCancelResponseErrorCode = String.Empty
                myData.EInvoiceCancelResponseErrorMessage = String.Empty
                myData.EInvoiceCancelResponseErrorTarget = String.Empty
                myData.EInvoiceCancelResponseErrorDetails = String.Empty
                ' The process tracking fields start at 0, empty text or Nothing.
                myData.EInvoiceProcessStamp = 0
                myData.EInvoiceProcessName = String.Empty
                myData.EInvoiceProcessBy = String.Empty
                myData.EInvoiceProcessStartDate = Nothing
                myData.EInvoiceProcessEndDate = Nothing
                myData.EInvoiceProcessLog = String.Empty
                ' The self-service link and the match fields are saved empty.
                myData.EInvoiceSEPSelfServiceUrl = String.Empty
                myData.EInvoiceMatchType = String.Empty
                myData.EInvoiceMatchDocumentNo = String.Empty
                myData.EInvoiceMatchReferenceNumber = String.Empty

                '-------------------------------------------------------------------------------
                'Build Detail
                '-------------------------------------------------------------------------------
                Dim iItem As Integer = 0
                ' One line per row of the detail table, in the table's order. The table has at
                ' least one row, because the same filter found the header row being built.
                For Each rowItem As DataRow In paramCusDebitNoteD.Rows
                    ' iItem starts at 1 and sets both ItemNo and ItemDisplaySeq, so the display
                    ' order matches the sheet order.
                    iItem = iItem + 1

                    Dim ItemRemark1 As String
                    ' An empty cell gives empty text, never Nothing, so the length check on the
                    ' remark further down always has text to measure.
                    ItemRemark1 = rowItem(colNameDocItemRemark).ToString
                    ' Quantity is fixed at 1 for every line.
                    Dim ItemQuantity As Decimal = 1

                    Dim ItemUnitPrice As Decimal = 0
                    ' A blank amount gives a zero-priced line. Text that is not a number throws,
                    ' and DoCalculate returns False.
                    If Not String.IsNullOrEmpty(rowItem(colNameDocItemDebitAmount).ToString) Then
                        ' The cell goes to Convert.ToDecimal as it is. A number cell is converted
                        ' directly, while text is parsed under the current culture.
                        ItemUnitPrice = System.Convert.ToDecimal(rowItem(colNameDocItemDebitAmount))
                    End If

                    ' No discount is read from the sheet, so it is always 0.
                    Dim ItemDiscountAmount As Decimal = 0
                    Dim ItemIsGSTInclusive As String = "N"
                    ' The tax code is always 0 here, so ItemIsGSTInclusive is always "N".
                    Dim ItemTaxCode As Integer = 0
                    Dim ItemTaxAmount As Decimal = 0

                    If ItemTaxCode = 0 Then
                        ItemIsGSTInclusive = "N"
                    Else
                        ItemIsGSTInclusive = "Y"
                    End If

                    ' A fresh line object for each row.
                    Dim myItem As New Models.AcCusDebitNoteD
                    ' A new GUID per line, so the same sheet row gets a different line ID every
                    ' time it is imported.
                    myItem.AcCusDebitNoteDID = Guid.NewGuid.ToString
                    ' The link to the header: every line carries the header's document number.
                    myItem.AcCusDebitNoteMID = myData.AcCusDebitNoteMID
                    myItem.ItemNo = iItem
                    myItem.ItemDisplaySeq = iItem
                    myItem.AcCompanyID = AcCompanyID
                    ' No stock item and no unit of measure, so each line is an amount only.
                    myItem.AcStockID = ""
                    myItem.AcStockUOMID = ""
                    myItem.ItemUnitPrice = ItemUnitPrice
                    myItem.ItemQuantity = ItemQuantity
                    ' Worked example: a Debit Amount of 150.00 gives unit price 150.00, quantity 1
                    ' and gross 150.00. Discount 0 leaves a total of 150.00, and at rate 1 the
                    ' local amounts are also 150.00.
                    myItem.ItemGrossTotal = ItemUnitPrice * ItemQuantity
                    ' The discount type is the text of the zero discount amount.
                    myItem.ItemDiscountType = ItemDiscountAmount.ToString
                    ' With a zero discount the total price equals the gross. At rate 1 the local
                    ' figures below equal the document figures.
                    myItem.ItemDiscountAmount = ItemDiscountAmount
                    myItem.ItemTotalPrice = myItem.ItemGrossTotal - myItem.ItemDiscountAmount
                    myItem.ItemCurrencyRate = 1
                    myItem.ItemLocalGrossTotal = myItem.ItemGrossTotal * myItem.ItemCurrencyRate
                    myItem.ItemLocalDiscountAmount = myItem.ItemDiscountAmount * myItem.ItemCurrencyRate
                    myItem.ItemLocalTotalPrice = myItem.ItemTotalPrice * myItem.ItemCurrencyRate
                    ' Remark 1 keeps the full sheet text. Only the e-invoice description further
                    ' down is shortened.
                    myItem.ItemRemark1 = ItemRemark1
                    myItem.ItemRemark2 = String.Empty
                    ' Matching is off: "N", an empty match type and number, and item 0.
                    myItem.MatchIsActive = "N"
                    myItem.MatchType = String.Empty
                    myItem.MatchDocumentNo = String.Empty
                    myItem.MatchItemNo = 0
                    ' The same user and timestamp as the header.
                    myItem.CreateBy = SubmittedByUserID
                    myItem.CreateDate = SubmittedDate
                    myItem.EditBy = SubmittedByUserID
                    myItem.EditDate = SubmittedDate
                    myItem.Stamp = 0
                    ' No tax ID, not capital goods, and a GST percent of 0.
                    myItem.AcTaxID = String.Empty
                    myItem.ItemIsGSTInclusive = ItemIsGSTInclusive
                    myItem.ItemIsCapitalGoods = "N"
                    myItem.ItemGSTPercent = 0
                    ' The input price is the same as the unit price read from the sheet.
                    myItem.ItemUnitPriceInput = myItem.ItemUnitPrice
                    ' Without tax, the with-GST and without-GST figures below are all the same as
                    ' the plain ones.
                    myItem.ItemUnitPriceWithGST = myItem.ItemUnitPrice
                    myItem.ItemUnitPriceWithoutGST = myItem.ItemUnitPrice
                    myItem.ItemGrossTotalWithGST = myItem.ItemGrossTotal
                    myItem.ItemGrossTotalWithoutGST = myItem.ItemGrossTotal
                    myItem.ItemDiscountAmountWithGST = myItem.ItemDiscountAmount
                    myItem.ItemDiscountAmountWithoutGST = myItem.ItemDiscountAmount
                    myItem.ItemTotalPriceWithGST = myItem.ItemTotalPrice
                    myItem.ItemTotalPriceWithoutGST = myItem.ItemTotalPrice
                    myItem.ItemGSTAmount = ItemTaxAmount
                    ' A tax amount of 0 at rate 1 stays 0.
                    myItem.ItemLocalGSTAmount = ItemTaxAmount * myItem.ItemCurrencyRate
                    myItem.ItemLocalGrossTotalWithGST = myItem.ItemGrossTotalWithGST * myItem.ItemCurrencyRate
                    myItem.ItemLocalGrossTotalWithoutGST = myItem.ItemGrossTotalWithoutGST * myItem.ItemCurrencyRate
                    myItem.ItemLocalDiscountAmountWithGST = myItem.ItemDiscountAmountWithGST * myItem.ItemCurrencyRate
                    myItem.ItemLocalDiscountAmountWithoutGST = myItem.ItemDiscountAmountWithoutGST * myItem.ItemCurrencyRate
                    myItem.ItemLocalTotalPriceWithGST = myItem.ItemTotalPriceWithGST * myItem.ItemCurrencyRate
                    myItem.ItemLocalTotalPriceWithoutGST = myItem.ItemTotalPriceWithoutGST * myItem.ItemCurrencyRate
                    ' The sales account and the GST output account come from the company settings.
                    ' Department and job are the same as on the header.
                    myItem.AccountNoItem = mySmartCompanySystemSetting.AccountNoSales
                    myItem.AccountNoGST = mySmartCompanySystemSetting.AccountNoGSTOutputControl
                    myItem.AcAccountDepartmentID = mySmartCompanySystemSetting.AcAccountDepartmentID
                    myItem.AcAccountJobID = mySmartCompanySystemSetting.AcAccountJobID
                    ' Tariff, barcode and third remark are left empty.
                    myItem.AcTariffID = String.Empty
                    myItem.StockBarcode = String.Empty
                    myItem.ItemRemark3 = String.Empty

                    ' This is the classification that is actually saved. It must match the rule
                    ' logged in DoSyncData: trimmed, lower-case "tuition fee" gives "010", and
                    ' anything else gives "022".
                    Dim cusclasscode As String = CStr(IIf(rowItem(colNameFeeType).ToString.Trim.ToLower.Equals("tuition fee"), "010", "022"))

                    ' The classification computed just above, either "010" or "022".
                    myItem.AcEInvoiceItemClassificationID = cusclasscode
                    ' The e-invoice description holds at most 300 characters. For example, a
                    ' 350-character remark keeps its first 300.
                    If myItem.ItemRemark1.Length <= 300 Then
                        ' A remark of 300 characters or fewer is copied unchanged.
                        myItem.EInvoiceItemDescription = myItem.ItemRemark1
                    Else
                        'Trim the string length to 300
                        myItem.EInvoiceItemDescription = myItem.ItemRemark1.Substring(0, 300)
                    End If
                    ' The e-invoice unit price, subtotal and total excluding tax use the
                    ' without-GST figures, which equal the plain ones here.
                    myItem.EInvoiceItemUnitPrice = myItem.ItemUnitPriceWithoutGST
                    ' The line tax type matches the header's "06". The rate and tax amount copied
                    ' after it are both 0.
                    myItem.AcEInvoiceItemTaxTypeID = "06"
                    myItem.EInvoiceItemTaxRate = myItem.ItemGSTPercent
                    myItem.EInvoiceItemTaxAmount = myItem.ItemGSTAmount
                    ' No exemption details and no exempted amount.
                    myItem.EInvoiceItemTaxExemptionDetails = String.Empty
                    myItem.EInvoiceItemAmountExemptedFromTax = 0
                    myItem.EInvoiceItemSubTotal = myItem.ItemGrossTotalWithoutGST
                    myItem.EInvoiceItemTotalExcludingTax = myItem.ItemTotalPriceWithoutGST
                    ' Quantity 1, the same as the line.
                    myItem.EInvoiceItemQuantity = myItem.ItemQuantity
                    ' The stock UOM is always empty here, so the measurement is empty too. The
                    ' 5-character cap only matters if a UOM is ever set.
                    If myItem.AcStockUOMID.Length <= 5 Then
                        myItem.EInvoiceItemMeasurement = myItem.AcStockUOMID
                    Else
                        'Trim the string length to 5
                        myItem.EInvoiceItemMeasurement = myItem.AcStockUOMID.Substring(0, 5)
                    End If
                    ' Discount rate and the fee or charge fields are 0. The discount amount is the
                    ' line's own, also 0.
                    myItem.EInvoiceItemDiscountRate = 0
                    myItem.EInvoiceItemDiscountAmount = myItem.ItemDiscountAmount
                    myItem.EInvoiceItemFeeChargeRate = 0
                    myItem.EInvoiceItemFeeChargeAmount = 0
                    ' No tariff code and no origin country.
                    myItem.EInvoiceItemProductTariffCode = String.Empty
                    myItem.AcEInvoiceItemOriginCountryID = String.Empty

                    '-------------------------------------------------------------------------------
                    'Add Detail
                    '-------------------------------------------------------------------------------
                    myDetail.Add(myItem)
                Next

                '-------------------------------------------------------------------------------
                'Update SUM
                '-------------------------------------------------------------------------------

                '1. Master: DocumentItemGrossTotal, DocumentItemDiscountTotal, DocumentItemTotalPrice
                '2. Master: DocumentDiscountType, DocumentDiscountAmount, DocumentNetAmount, DocumentFinalAmount
                '3. Master: DocumentLocalItemTotalPrice, 4. DocumentLocalDiscountAmount, 5. DocumentLocalNetAmount, 6. DocumentLocalFinalAmount
                myData.DocumentItemGrossTotal = myDetail.Sum(Function(x) x.ItemGrossTotal)
                ' Sums over all the lines. With one line of 150.00 and one of 50.00, the gross
                ' total and total price both come to 200.00 and the discount total to 0.
                myData.DocumentItemDiscountTotal = myDetail.Sum(Function(x) x.ItemDiscountAmount)
                myData.DocumentItemTotalPrice = myDetail.Sum(Function(x) x.ItemTotalPrice)
                ' No document-level discount: an empty type and an amount of 0.
                myData.DocumentDiscountType = String.Empty
                myData.DocumentDiscountAmount = 0
                ' The net amount is taken from the with-GST totals. With no tax these equal the
                ' plain totals, so net, final and local amounts all come to the same figure.
                myData.DocumentNetAmount = myDetail.Sum(Function(x) x.ItemTotalPriceWithGST)
                ' The cent balance is 0 because rounding is off, so the final amount equals the
                ' net amount.
                myData.DocumentCentBalance = 0
                myData.DocumentFinalAmount = myData.DocumentNetAmount
                ' Taken from the local line totals. At rate 1 this equals the document total.
                myData.DocumentLocalItemTotalPrice = myDetail.Sum(Function(x) x.ItemLocalTotalPrice)
                myData.DocumentLocalDiscountAmount = 0
                myData.DocumentLocalNetAmount = myData.DocumentNetAmount
                myData.DocumentLocalCentBalance = 0
                myData.DocumentLocalFinalAmount = myData.DocumentNetAmount

                '-------------------------------------------------------------------------------
                '1. Master: DocumentItemGrossTotalWithGST, 2. DocumentItemGrossTotalWithoutGST
                '3. Master: DocumentItemDiscountAmountWithGST, 4. DocumentItemDiscountAmountWithoutGST
                '5. Master: DocumentItemTotalPriceWithGST, 6. DocumentItemTotalPriceWithoutGST
                '7. Master: DocumentItemGSTAmount
                myData.DocumentItemGrossTotalWithGST = myDetail.Sum(Function(x) x.ItemGrossTotalWithGST)
                ' The with-GST and without-GST sums fill separate fields, even though with no tax
                ' both come to the same totals.
                myData.DocumentItemGrossTotalWithoutGST = myDetail.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                myData.DocumentItemDiscountAmountWithGST = myDetail.Sum(Function(x) x.ItemDiscountAmountWithGST)
                myData.DocumentItemDiscountAmountWithoutGST = myDetail.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                myData.DocumentItemTotalPriceWithGST = myDetail.Sum(Function(x) x.ItemTotalPriceWithGST)
                myData.DocumentItemTotalPriceWithoutGST = myDetail.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                myData.DocumentItemGSTAmount = myDetail.Sum(Function(x) x.ItemGSTAmount)
                ' The local GST sum, which is 0 with no tax.
                myData.DocumentItemLocalGSTAmount = myDetail.Sum(Function(x) x.ItemLocalGSTAmount)
                myData.DocumentLocalItemGrossTotal = myDetail.Sum(Function(x) x.ItemLocalGrossTotal)
                myData.DocumentLocalItemGrossTotalWithGST = myDetail.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                myData.DocumentLocalItemGrossTotalWithoutGST = myDetail.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                myData.DocumentLocalItemDiscountTotalWithGST = myDetail.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                myData.DocumentLocalItemDiscountTotalWithoutGST = myDetail.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                '-------------------------------------------------------------------------------
                'UPDATE EINVOICE FIELDS
                '-------------------------------------------------------------------------------
                myData.EInvoiceDocumentTaxAmountPerTaxType = 0
                ' Tax per type, taxable amount per type and the exemption fields stay at 0 or
                ' empty.
                myData.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                ' Set to Nothing in the placeholder block above, and set to empty text here.
                myData.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myData.EInvoiceDocumentAmountExemptedFromTax = 0
                ' This is the sum of the local line discounts, which is always 0 here.
                myData.EInvoiceTotalDiscountValue = myData.DocumentLocalItemDiscountTotalWithoutGST
                ' No fee or charge and no rounding amount.
                myData.EInvoiceTotalFeeChargeAmount = 0
                myData.EInvoiceRoundingAmount = 0
                ' The e-invoice tax total is the summed GST, which is 0.
                myData.EInvoiceTotalTaxAmount = myData.DocumentItemGSTAmount
                ' The e-invoice net amount is the without-GST total of the lines.
                myData.EInvoiceTotalNetAmount = myData.DocumentItemTotalPriceWithoutGST
                ' Worked example: total without GST 200.50, minus document discount 0, gives
                ' 200.50 excluding tax. Adding GST of 0 gives 200.50 including tax, and the
                ' payable amount is the final amount, also 200.50.
                myData.EInvoiceTotalExcludingTax = myData.DocumentItemTotalPriceWithoutGST - myData.DocumentDiscountAmount
                myData.EInvoiceTotalIncludingTax = myData.EInvoiceTotalExcludingTax + myData.DocumentItemGSTAmount
                myData.EInvoiceTotalPayableAmount = myData.DocumentFinalAmount

                '-------------------------------------------------------------------------------
                'Return Result
                '-------------------------------------------------------------------------------
                paramAcCusDebitNoteM = myData
                ' Assigned only after the header and its lines are complete. If a later header row
                ' throws, the caller keeps the objects from the earlier row, but DoCalculate still
                ' returns False.
                paramAcCusDebitNoteD = myDetail
            Next

            'Is Successfully
            DoCalculate = True
        Catch ex As Exception
            ' Only the message text is kept. The caller turns it into an exception that ends the
            ' run.
            paramError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one header row into AcCusDebitNoteM and one row per line into AcCusDebitNoteD. Any
    ''' exception comes back as False with its message.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusDebitNoteM As Models.AcCusDebitNoteM,
                              ByRef paramMyAcCusDebitNoteD As List(Of Models.AcCusDebitNoteD),
                              ByRef paramError As String) As Boolean
        ' Becomes True only after the commit below.
        DoSaveToDatabase = False
        Try
            '-------------------------------------------------------------------------------
            'Preparing the Fields for AcCusDebitNoteM
            '-------------------------------------------------------------------------------
            'AcCusDebitNoteM
            Dim tmpCommand1 As String = "SELECT * FROM AcCusDebitNoteM WHERE 1 = 2"

            'AcCusDebitNoteD
            Dim tmpCommand2 As String = "SELECT * FROM AcCusDebitNoteD WHERE 1 = 2"

            ' Fill opens the connection itself and closes it again when it is done. It is opened
            ' here for the Updates, which share one transaction.
            Using cn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
                ' The command builder reads the table layout from this SELECT and builds the
                ' INSERT statement from it. The INSERT therefore follows the table's columns as
                ' the SELECT returns them.
                Dim myDataAdapter1 As New SqlClient.SqlDataAdapter(tmpCommand1, cn)
                Dim myDataCBuilder1 As New SqlCommandBuilder(myDataAdapter1)

                ' The same arrangement for the line table.
                Dim myDataAdapter2 As New SqlClient.SqlDataAdapter(tmpCommand2, cn)
                Dim myDataCBuilder2 As New SqlCommandBuilder(myDataAdapter2)

                'Retrieve data to datatable
                Dim myAcCusInvoiceMTable As New DataTable("AcCusDebitNoteM")
                ' WHERE 1 = 2 matches no row, so Fill brings back the column layout and no data.
                myDataAdapter1.Fill(myAcCusInvoiceMTable)

                Dim myAcCusInvoiceDTable As New DataTable("AcCusDebitNoteD")
                myDataAdapter2.Fill(myAcCusInvoiceDTable)

                ''Save to Database
                ''-------------------------------------------------------------------------------
                'save values to 1 Row
                Dim myNewData1 As DataRow = myAcCusInvoiceMTable.NewRow

                ' Values are set by column name. A name that is not a column of the table throws,
                ' and the method returns False before anything is written.
                myNewData1.Item("AcCusDebitNoteMID") = paramMyAcCusDebitNoteM.AcCusDebitNoteMID
                myNewData1.Item("AcCustomerID") = paramMyAcCusDebitNoteM.AcCustomerID
                myNewData1.Item("AcLocationID") = paramMyAcCusDebitNoteM.AcLocationID
                ' The document date has no time part, as parsed in DoCalculate.
                myNewData1.Item("DocumentDate") = paramMyAcCusDebitNoteM.DocumentDate
                myNewData1.Item("AcTermID") = paramMyAcCusDebitNoteM.AcTermID
                myNewData1.Item("AcSalesmanID") = paramMyAcCusDebitNoteM.AcSalesmanID
                myNewData1.Item("DocumentItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentItemGrossTotal
                myNewData1.Item("DocumentItemDiscountTotal") = paramMyAcCusDebitNoteM.DocumentItemDiscountTotal
                myNewData1.Item("DocumentItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentItemTotalPrice
                myNewData1.Item("DocumentDiscountType") = paramMyAcCusDebitNoteM.DocumentDiscountType
                myNewData1.Item("DocumentDiscountAmount") = paramMyAcCusDebitNoteM.DocumentDiscountAmount
                myNewData1.Item("DocumentNetAmount") = paramMyAcCusDebitNoteM.DocumentNetAmount
                myNewData1.Item("DocumentCentBalance") = paramMyAcCusDebitNoteM.DocumentCentBalance
                myNewData1.Item("DocumentFinalAmount") = paramMyAcCusDebitNoteM.DocumentFinalAmount
                myNewData1.Item("AcCurrencyID") = paramMyAcCusDebitNoteM.AcCurrencyID
                myNewData1.Item("CurrencyRate") = paramMyAcCusDebitNoteM.CurrencyRate
                myNewData1.Item("DocumentLocalItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentLocalItemTotalPrice
                myNewData1.Item("DocumentLocalDiscountAmount") = paramMyAcCusDebitNoteM.DocumentLocalDiscountAmount
                myNewData1.Item("DocumentLocalNetAmount") = paramMyAcCusDebitNoteM.DocumentLocalNetAmount
                myNewData1.Item("DocumentLocalCentBalance") = paramMyAcCusDebitNoteM.DocumentLocalCentBalance
                myNewData1.Item("DocumentLocalFinalAmount") = paramMyAcCusDebitNoteM.DocumentLocalFinalAmount
                ' The sheet's Invoice Number, which also fills DocumentYourReference further down.
                myNewData1.Item("AcCusInvoiceMID") = paramMyAcCusDebitNoteM.AcCusInvoiceMID
                myNewData1.Item("DocumentReason") = paramMyAcCusDebitNoteM.DocumentReason
                myNewData1.Item("RefDocumentNo") = paramMyAcCusDebitNoteM.RefDocumentNo
                myNewData1.Item("DocumentRemark") = paramMyAcCusDebitNoteM.DocumentRemark
                myNewData1.Item("ExtraRemark1") = paramMyAcCusDebitNoteM.ExtraRemark1
                myNewData1.Item("ExtraRemark2") = paramMyAcCusDebitNoteM.ExtraRemark2
                myNewData1.Item("ExtraRemark3") = paramMyAcCusDebitNoteM.ExtraRemark3
                myNewData1.Item("ExtraRemark4") = paramMyAcCusDebitNoteM.ExtraRemark4
                myNewData1.Item("DocumentNote") = paramMyAcCusDebitNoteM.DocumentNote
                myNewData1.Item("IsCancel") = paramMyAcCusDebitNoteM.IsCancel
                myNewData1.Item("DocumentYourReference") = paramMyAcCusDebitNoteM.DocumentYourReference
                myNewData1.Item("ShipToRemark") = paramMyAcCusDebitNoteM.ShipToRemark
                myNewData1.Item("ShipToShipVia") = paramMyAcCusDebitNoteM.ShipToShipVia
                myNewData1.Item("ShipToAddress1") = paramMyAcCusDebitNoteM.ShipToAddress1
                myNewData1.Item("ShipToAddress2") = paramMyAcCusDebitNoteM.ShipToAddress2
                myNewData1.Item("ShipToAddress3") = paramMyAcCusDebitNoteM.ShipToAddress3
                myNewData1.Item("ShipToAddress4") = paramMyAcCusDebitNoteM.ShipToAddress4
                myNewData1.Item("ShipToPhone1") = paramMyAcCusDebitNoteM.ShipToPhone1
                myNewData1.Item("ShipToPhone2") = paramMyAcCusDebitNoteM.ShipToPhone2
                myNewData1.Item("ShipToFax") = paramMyAcCusDebitNoteM.ShipToFax
                myNewData1.Item("ShipToContact1") = paramMyAcCusDebitNoteM.ShipToContact1
                myNewData1.Item("ShipToContact2") = paramMyAcCusDebitNoteM.ShipToContact2
                myNewData1.Item("ShipToAttention") = paramMyAcCusDebitNoteM.ShipToAttention
                ' Create and edit values are the same, because DoCalculate sets them from one
                ' timestamp.
                myNewData1.Item("CreateBy") = paramMyAcCusDebitNoteM.CreateBy
                myNewData1.Item("CreateDate") = paramMyAcCusDebitNoteM.CreateDate
                myNewData1.Item("EditBy") = paramMyAcCusDebitNoteM.EditBy
                myNewData1.Item("EditDate") = paramMyAcCusDebitNoteM.EditDate
                myNewData1.Item("Stamp") = paramMyAcCusDebitNoteM.Stamp
                myNewData1.Item("AcCountryID") = paramMyAcCusDebitNoteM.AcCountryID
                myNewData1.Item("AcCompanyID") = paramMyAcCusDebitNoteM.AcCompanyID
                myNewData1.Item("IsEnableGST") = paramMyAcCusDebitNoteM.IsEnableGST
                myNewData1.Item("DocumentItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithGST
                myNewData1.Item("DocumentItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithoutGST
                myNewData1.Item("DocumentItemDiscountAmountWithGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithGST
                myNewData1.Item("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithoutGST
                myNewData1.Item("DocumentItemTotalPriceWithGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithGST
                myNewData1.Item("DocumentItemTotalPriceWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST
                myNewData1.Item("DocumentItemGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemGSTAmount
                myNewData1.Item("DocumentItemLocalGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemLocalGSTAmount
                myNewData1.Item("DocumentLocalItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotal
                myNewData1.Item("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithGST
                myNewData1.Item("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithoutGST
                myNewData1.Item("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithGST
                myNewData1.Item("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST
                myNewData1.Item("AccountNoTrade") = paramMyAcCusDebitNoteM.AccountNoTrade
                myNewData1.Item("AcAccountDepartmentID") = paramMyAcCusDebitNoteM.AcAccountDepartmentID
                myNewData1.Item("AcAccountJobID") = paramMyAcCusDebitNoteM.AcAccountJobID
                myNewData1.Item("AccountNoDiscount") = paramMyAcCusDebitNoteM.AccountNoDiscount
                myNewData1.Item("AccountNoTax") = paramMyAcCusDebitNoteM.AccountNoTax
                myNewData1.Item("IsRoundCent") = paramMyAcCusDebitNoteM.IsRoundCent
                myNewData1.Item("ExportDeclarationNumber") = paramMyAcCusDebitNoteM.ExportDeclarationNumber
                myNewData1.Item("IsEnableSVT") = paramMyAcCusDebitNoteM.IsEnableSVT
                myNewData1.Item("IsEnableSLT") = paramMyAcCusDebitNoteM.IsEnableSLT
                myNewData1.Item("SSTExemptionCertNumber") = paramMyAcCusDebitNoteM.SSTExemptionCertNumber
                myNewData1.Item("AcShippingMethodID") = paramMyAcCusDebitNoteM.AcShippingMethodID
                ' The e-invoice flag, as decided from the document date.
                myNewData1.Item("IsEnableEInvoiceMYS") = paramMyAcCusDebitNoteM.IsEnableEInvoiceMYS
                myNewData1.Item("AcEInvoiceDocumentFlowID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentFlowID
                myNewData1.Item("AcEInvoiceDocumentStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentStatusID
                myNewData1.Item("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentOverallStatusID
                ' Unset nullable dates are written as DBNull so the column is stored as NULL. The
                ' same pattern repeats for every optional date below.
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    myNewData1.Item("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    myNewData1.Item("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    myNewData1.Item("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    myNewData1.Item("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    myNewData1.Item("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    myNewData1.Item("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    myNewData1.Item("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    myNewData1.Item("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    myNewData1.Item("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    myNewData1.Item("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    myNewData1.Item("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    myNewData1.Item("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceEligibleCancelDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    myNewData1.Item("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceEligibleCancelDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo
                End If
                myNewData1.Item("IsConsolidatedEInvoice") = paramMyAcCusDebitNoteM.IsConsolidatedEInvoice
                myNewData1.Item("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber_Consolidated
                myNewData1.Item("EInvoiceRegName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegName_Supplier
                myNewData1.Item("EInvoiceRegName_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegName_Buyer
                myNewData1.Item("EInvoiceRegTIN_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTIN_Supplier
                myNewData1.Item("EInvoiceRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegNumber_Supplier
                myNewData1.Item("EInvoiceSupplierIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceSupplierIsMalaysian
                myNewData1.Item("EInvoiceSupplierRegType") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegType
                myNewData1.Item("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_NRIC
                myNewData1.Item("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT
                myNewData1.Item("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_BRN
                myNewData1.Item("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_ARMY
                myNewData1.Item("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegSSTNumber_Supplier
                myNewData1.Item("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                myNewData1.Item("EInvoiceRegEmail_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegEmail_Supplier
                myNewData1.Item("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceSupplierMSICID_Supplier
                myNewData1.Item("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                myNewData1.Item("EInvoiceRegTIN_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegTIN_Buyer
                myNewData1.Item("EInvoiceRegNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegNumber_Buyer
                myNewData1.Item("EInvoiceBuyerIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceBuyerIsMalaysian
                myNewData1.Item("EInvoiceBuyerRegType") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegType
                myNewData1.Item("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_NRIC
                myNewData1.Item("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT
                myNewData1.Item("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_BRN
                myNewData1.Item("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_ARMY
                myNewData1.Item("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegSSTNumber_Buyer
                myNewData1.Item("EInvoiceRegEmail_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegEmail_Buyer
                myNewData1.Item("EInvoiceAddressLine0_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine0_Supplier
                myNewData1.Item("EInvoiceAddressLine1_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine1_Supplier
                myNewData1.Item("EInvoiceAddressLine2_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine2_Supplier
                myNewData1.Item("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressPostalZone_Supplier
                myNewData1.Item("EInvoiceAddressCityName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressCityName_Supplier
                myNewData1.Item("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_Supplier
                myNewData1.Item("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_Supplier
                myNewData1.Item("EInvoiceAddressLine0_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine0_Buyer
                myNewData1.Item("EInvoiceAddressLine1_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine1_Buyer
                myNewData1.Item("EInvoiceAddressLine2_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine2_Buyer
                myNewData1.Item("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressPostalZone_Buyer
                myNewData1.Item("EInvoiceAddressCityName_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressCityName_Buyer
                myNewData1.Item("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_Buyer
                myNewData1.Item("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_Buyer
                myNewData1.Item("EInvoiceRegContactNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegContactNumber_Supplier
                myNewData1.Item("EInvoiceRegContactNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegContactNumber_Buyer
                ' The version as read from the e-invoice client.
                myNewData1.Item("EInvoiceVersion") = paramMyAcCusDebitNoteM.EInvoiceVersion
                myNewData1.Item("AcEInvoiceDocumentTypeID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentTypeID
                myNewData1.Item("EInvoiceDocumentNumber") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber
                myNewData1.Item("EInvoiceValidationUUID_Original") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID_Original
                myNewData1.Item("EInvoiceCancelReason") = paramMyAcCusDebitNoteM.EInvoiceCancelReason
                ' The e-invoice date and date-time, built in DoCalculate from the document date.
                myNewData1.Item("EInvoiceDate") = paramMyAcCusDebitNoteM.EInvoiceDate
                myNewData1.Item("EInvoiceDateTime") = paramMyAcCusDebitNoteM.EInvoiceDateTime
                myNewData1.Item("EInvoiceIssuerDigitalSignature") = paramMyAcCusDebitNoteM.EInvoiceIssuerDigitalSignature
                myNewData1.Item("AcEInvoiceCurrencyID") = paramMyAcCusDebitNoteM.AcEInvoiceCurrencyID
                myNewData1.Item("EInvoiceCurrencyRate") = paramMyAcCusDebitNoteM.EInvoiceCurrencyRate
                myNewData1.Item("AcEInvoiceBillingFrequencyID") = paramMyAcCusDebitNoteM.AcEInvoiceBillingFrequencyID
                If paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    myNewData1.Item("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceBillingPeriodStartDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    myNewData1.Item("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceBillingPeriodEndDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate
                End If
                myNewData1.Item("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusDebitNoteM.AcEInvoiceItemTaxTypeID_Document
                myNewData1.Item("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType
                myNewData1.Item("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                myNewData1.Item("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails
                myNewData1.Item("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax
                ' The totals as calculated after the line sums.
                myNewData1.Item("EInvoiceTotalExcludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalExcludingTax
                myNewData1.Item("EInvoiceTotalIncludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalIncludingTax
                myNewData1.Item("EInvoiceTotalNetAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalNetAmount
                myNewData1.Item("EInvoiceTotalDiscountValue") = paramMyAcCusDebitNoteM.EInvoiceTotalDiscountValue
                myNewData1.Item("EInvoiceTotalFeeChargeAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalFeeChargeAmount
                myNewData1.Item("EInvoiceTotalTaxAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalTaxAmount
                myNewData1.Item("EInvoiceTotalPayableAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalPayableAmount
                myNewData1.Item("EInvoiceRoundingAmount") = paramMyAcCusDebitNoteM.EInvoiceRoundingAmount
                myNewData1.Item("AcEInvoicePaymentModeID") = paramMyAcCusDebitNoteM.AcEInvoicePaymentModeID
                myNewData1.Item("EInvoiceSupplierBankAccountNumber") = paramMyAcCusDebitNoteM.EInvoiceSupplierBankAccountNumber
                myNewData1.Item("EInvoicePaymentTerms") = paramMyAcCusDebitNoteM.EInvoicePaymentTerms
                myNewData1.Item("EInvoicePrePaymentAmount") = paramMyAcCusDebitNoteM.EInvoicePrePaymentAmount
                If paramMyAcCusDebitNoteM.EInvoicePrePaymentDate Is Nothing Then
                    myNewData1.Item("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    myNewData1.Item("EInvoicePrePaymentDate") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDate
                End If
                If paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    myNewData1.Item("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    myNewData1.Item("EInvoicePrePaymentDateTime") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime
                End If
                myNewData1.Item("EInvoicePrePaymentReferenceNumber") = paramMyAcCusDebitNoteM.EInvoicePrePaymentReferenceNumber
                myNewData1.Item("EInvoiceBillReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceBillReferenceNumber
                myNewData1.Item("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusDebitNoteM.EInvoiceIsShippingRecipientApplicable
                myNewData1.Item("EInvoiceIsBillingSameAsShipping") = paramMyAcCusDebitNoteM.EInvoiceIsBillingSameAsShipping
                myNewData1.Item("EInvoiceShippingRecipientName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientName
                myNewData1.Item("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine0
                myNewData1.Item("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine1
                myNewData1.Item("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine2
                myNewData1.Item("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressPostalZone
                myNewData1.Item("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressCityName
                myNewData1.Item("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                myNewData1.Item("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                myNewData1.Item("EInvoiceShippingRecipientTIN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientTIN
                myNewData1.Item("EInvoiceShippingRecipientRegNumber") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber
                myNewData1.Item("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientIsMalaysian
                myNewData1.Item("EInvoiceShippingRecipientRegType") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegType
                myNewData1.Item("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                myNewData1.Item("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                myNewData1.Item("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN
                myNewData1.Item("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                myNewData1.Item("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormReferenceNumber
                myNewData1.Item("EInvoiceIncoterms") = paramMyAcCusDebitNoteM.EInvoiceIncoterms
                myNewData1.Item("EInvoiceFreeTradeAgreement") = paramMyAcCusDebitNoteM.EInvoiceFreeTradeAgreement
                myNewData1.Item("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                myNewData1.Item("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                myNewData1.Item("EInvoiceAdditionalDiscountAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalDiscountAmount
                myNewData1.Item("EInvoiceAdditionalFeeAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalFeeAmount
                myNewData1.Item("EInvoiceOtherChargesIsEnabled") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesIsEnabled
                myNewData1.Item("EInvoiceOtherChargesAmount") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesAmount
                myNewData1.Item("EInvoiceOtherChargesReason") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesReason
                ' Submission and validation fields go in as DoCalculate left them, as empty text.
                myNewData1.Item("EInvoiceSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionUUID
                myNewData1.Item("EInvoiceValidationUUID") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID
                If paramMyAcCusDebitNoteM.EInvoiceValidationDateTime Is Nothing Then
                    myNewData1.Item("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceValidationDateTime") = paramMyAcCusDebitNoteM.EInvoiceValidationDateTime
                End If
                If paramMyAcCusDebitNoteM.EInvoiceValidationDate Is Nothing Then
                    myNewData1.Item("EInvoiceValidationDate") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceValidationDate") = paramMyAcCusDebitNoteM.EInvoiceValidationDate
                End If
                myNewData1.Item("EInvoiceValidationLink") = paramMyAcCusDebitNoteM.EInvoiceValidationLink
                myNewData1.Item("EInvoiceSubmissionDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentUUID
                myNewData1.Item("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                myNewData1.Item("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentIsRejected
                myNewData1.Item("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                myNewData1.Item("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                myNewData1.Item("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                myNewData1.Item("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    myNewData1.Item("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate
                End If
                myNewData1.Item("EInvoiceSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBy
                myNewData1.Item("EInvoiceSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBody
                If paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    myNewData1.Item("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate
                End If
                myNewData1.Item("EInvoiceSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBy
                myNewData1.Item("EInvoiceSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBody
                myNewData1.Item("EInvoiceSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseIsError
                myNewData1.Item("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                myNewData1.Item("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorCode
                myNewData1.Item("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorMessage
                myNewData1.Item("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorTarget
                myNewData1.Item("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    myNewData1.Item("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceGetSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate
                End If
                myNewData1.Item("EInvoiceGetSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBy
                myNewData1.Item("EInvoiceGetSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    myNewData1.Item("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceGetSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate
                End If
                myNewData1.Item("EInvoiceGetSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBy
                myNewData1.Item("EInvoiceGetSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBody
                myNewData1.Item("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseIsError
                myNewData1.Item("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                myNewData1.Item("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorCode
                myNewData1.Item("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage
                myNewData1.Item("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget
                myNewData1.Item("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails
                myNewData1.Item("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                myNewData1.Item("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    myNewData1.Item("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                myNewData1.Item("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus
                myNewData1.Item("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                myNewData1.Item("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                myNewData1.Item("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                myNewData1.Item("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                myNewData1.Item("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                myNewData1.Item("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                myNewData1.Item("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                myNewData1.Item("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                myNewData1.Item("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                myNewData1.Item("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    myNewData1.Item("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    myNewData1.Item("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    myNewData1.Item("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                myNewData1.Item("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                myNewData1.Item("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                myNewData1.Item("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                myNewData1.Item("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                myNewData1.Item("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    myNewData1.Item("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    myNewData1.Item("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                myNewData1.Item("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                myNewData1.Item("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    myNewData1.Item("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceCancelRequestDate") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate
                End If
                myNewData1.Item("EInvoiceCancelRequestBy") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBy
                myNewData1.Item("EInvoiceCancelRequestBody") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBody
                If paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    myNewData1.Item("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceCancelResponseDate") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate
                End If
                myNewData1.Item("EInvoiceCancelResponseBy") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBy
                myNewData1.Item("EInvoiceCancelResponseBody") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBody
                myNewData1.Item("EInvoiceCancelResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseIsError
                myNewData1.Item("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                myNewData1.Item("EInvoiceCancelResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorCode
                myNewData1.Item("EInvoiceCancelResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorMessage
                myNewData1.Item("EInvoiceCancelResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorTarget
                myNewData1.Item("EInvoiceCancelResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorDetails
                myNewData1.Item("EInvoiceProcessStamp") = paramMyAcCusDebitNoteM.EInvoiceProcessStamp
                myNewData1.Item("EInvoiceProcessName") = paramMyAcCusDebitNoteM.EInvoiceProcessName
                myNewData1.Item("EInvoiceProcessBy") = paramMyAcCusDebitNoteM.EInvoiceProcessBy
                If paramMyAcCusDebitNoteM.EInvoiceProcessStartDate Is Nothing Then
                    myNewData1.Item("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceProcessStartDate") = paramMyAcCusDebitNoteM.EInvoiceProcessStartDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceProcessEndDate Is Nothing Then
                    myNewData1.Item("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    myNewData1.Item("EInvoiceProcessEndDate") = paramMyAcCusDebitNoteM.EInvoiceProcessEndDate
                End If
                myNewData1.Item("EInvoiceProcessLog") = paramMyAcCusDebitNoteM.EInvoiceProcessLog
                myNewData1.Item("EInvoiceSEPSelfServiceUrl") = paramMyAcCusDebitNoteM.EInvoiceSEPSelfServiceUrl
                myNewData1.Item("EInvoiceMatchType") = paramMyAcCusDebitNoteM.EInvoiceMatchType
                myNewData1.Item("EInvoiceMatchDocumentNo") = paramMyAcCusDebitNoteM.EInvoiceMatchDocumentNo
                myNewData1.Item("EInvoiceMatchReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceMatchReferenceNumber
                ' Rows.Add marks the row as Added, which is what makes the adapter's Update issue
                ' an INSERT for it.
                myAcCusInvoiceMTable.Rows.Add(myNewData1)

                ' One row per line object, in list order.
                For Each rowItem In paramMyAcCusDebitNoteD

                    Dim myNewData2 As DataRow = myAcCusInvoiceDTable.NewRow

                    ' The line's own GUID as its key, and the header's number as its parent.
                    myNewData2.Item("AcCusDebitNoteDID") = rowItem.AcCusDebitNoteDID
                    myNewData2.Item("AcCusDebitNoteMID") = rowItem.AcCusDebitNoteMID
                    myNewData2.Item("ItemNo") = rowItem.ItemNo
                    myNewData2.Item("ItemDisplaySeq") = rowItem.ItemDisplaySeq
                    myNewData2.Item("AcCompanyID") = rowItem.AcCompanyID
                    myNewData2.Item("AcStockID") = rowItem.AcStockID
                    myNewData2.Item("AcStockUOMID") = rowItem.AcStockUOMID
                    ' Price, quantity and totals as computed in DoCalculate.
                    myNewData2.Item("ItemUnitPrice") = rowItem.ItemUnitPrice
                    myNewData2.Item("ItemQuantity") = rowItem.ItemQuantity
                    myNewData2.Item("ItemGrossTotal") = rowItem.ItemGrossTotal
                    ' Text fields that may be Nothing are written as DBNull, so they are stored as
                    ' NULL rather than empty text.
                    myNewData2.Item("ItemDiscountType") = If(rowItem.ItemDiscountType Is Nothing, DBNull.Value, rowItem.ItemDiscountType)
                    myNewData2.Item("ItemDiscountAmount") = rowItem.ItemDiscountAmount
                    myNewData2.Item("ItemTotalPrice") = rowItem.ItemTotalPrice
                    myNewData2.Item("ItemCurrencyRate") = rowItem.ItemCurrencyRate
                    myNewData2.Item("ItemLocalGrossTotal") = rowItem.ItemLocalGrossTotal
                    myNewData2.Item("ItemLocalDiscountAmount") = rowItem.ItemLocalDiscountAmount
                    myNewData2.Item("ItemLocalTotalPrice") = rowItem.ItemLocalTotalPrice
                    myNewData2.Item("ItemRemark1") = If(rowItem.ItemRemark1 Is Nothing, DBNull.Value, rowItem.ItemRemark1)
                    myNewData2.Item("ItemRemark2") = If(rowItem.ItemRemark2 Is Nothing, DBNull.Value, rowItem.ItemRemark2)
                    myNewData2.Item("MatchIsActive") = rowItem.MatchIsActive
                    myNewData2.Item("MatchType") = If(rowItem.MatchType Is Nothing, DBNull.Value, rowItem.MatchType)
                    myNewData2.Item("MatchDocumentNo") = If(rowItem.MatchDocumentNo Is Nothing, DBNull.Value, rowItem.MatchDocumentNo)
                    myNewData2.Item("MatchItemNo") = rowItem.MatchItemNo
                    myNewData2.Item("CreateBy") = If(rowItem.CreateBy Is Nothing, DBNull.Value, rowItem.CreateBy)
                    myNewData2.Item("CreateDate") = If(rowItem.CreateDate Is Nothing, DBNull.Value, rowItem.CreateDate)
                    myNewData2.Item("EditBy") = If(rowItem.EditBy Is Nothing, DBNull.Value, rowItem.EditBy)
                    myNewData2.Item("EditDate") = If(rowItem.EditDate Is Nothing, DBNull.Value, rowItem.EditDate)
                    myNewData2.Item("Stamp") = rowItem.Stamp
                    myNewData2.Item("AcTaxID") = If(rowItem.AcTaxID Is Nothing, DBNull.Value, rowItem.AcTaxID)
                    myNewData2.Item("ItemIsGSTInclusive") = rowItem.ItemIsGSTInclusive
                    myNewData2.Item("ItemIsCapitalGoods") = rowItem.ItemIsCapitalGoods
                    myNewData2.Item("ItemGSTPercent") = rowItem.ItemGSTPercent
                    myNewData2.Item("ItemUnitPriceInput") = rowItem.ItemUnitPriceInput
                    myNewData2.Item("ItemUnitPriceWithGST") = rowItem.ItemUnitPriceWithGST
                    myNewData2.Item("ItemUnitPriceWithoutGST") = rowItem.ItemUnitPriceWithoutGST
                    myNewData2.Item("ItemGrossTotalWithGST") = rowItem.ItemGrossTotalWithGST
                    myNewData2.Item("ItemGrossTotalWithoutGST") = rowItem.ItemGrossTotalWithoutGST
                    myNewData2.Item("ItemDiscountAmountWithGST") = rowItem.ItemDiscountAmountWithGST
                    myNewData2.Item("ItemDiscountAmountWithoutGST") = rowItem.ItemDiscountAmountWithoutGST
                    myNewData2.Item("ItemTotalPriceWithGST") = rowItem.ItemTotalPriceWithGST
                    myNewData2.Item("ItemTotalPriceWithoutGST") = rowItem.ItemTotalPriceWithoutGST
                    myNewData2.Item("ItemGSTAmount") = rowItem.ItemGSTAmount
                    myNewData2.Item("ItemLocalGSTAmount") = rowItem.ItemLocalGSTAmount
                    myNewData2.Item("ItemLocalGrossTotalWithGST") = rowItem.ItemLocalGrossTotalWithGST
                    myNewData2.Item("ItemLocalGrossTotalWithoutGST") = rowItem.ItemLocalGrossTotalWithoutGST
                    myNewData2.Item("ItemLocalDiscountAmountWithGST") = rowItem.ItemLocalDiscountAmountWithGST
                    myNewData2.Item("ItemLocalDiscountAmountWithoutGST") = rowItem.ItemLocalDiscountAmountWithoutGST
                    myNewData2.Item("ItemLocalTotalPriceWithGST") = rowItem.ItemLocalTotalPriceWithGST
                    myNewData2.Item("ItemLocalTotalPriceWithoutGST") = rowItem.ItemLocalTotalPriceWithoutGST
                    myNewData2.Item("AccountNoItem") = rowItem.AccountNoItem
                    myNewData2.Item("AccountNoGST") = rowItem.AccountNoGST
                    myNewData2.Item("AcAccountDepartmentID") = rowItem.AcAccountDepartmentID
                    myNewData2.Item("AcAccountJobID") = rowItem.AcAccountJobID
                    myNewData2.Item("AcTariffID") = If(rowItem.AcTariffID Is Nothing, DBNull.Value, rowItem.AcTariffID)
                    myNewData2.Item("StockBarcode") = If(rowItem.StockBarcode Is Nothing, DBNull.Value, rowItem.StockBarcode)
                    myNewData2.Item("ItemRemark3") = If(rowItem.ItemRemark3 Is Nothing, DBNull.Value, rowItem.ItemRemark3)
                    myNewData2.Item("AcEInvoiceItemClassificationID") = If(rowItem.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, rowItem.AcEInvoiceItemClassificationID)
                    myNewData2.Item("EInvoiceItemDescription") = rowItem.EInvoiceItemDescription
                    myNewData2.Item("EInvoiceItemUnitPrice") = rowItem.EInvoiceItemUnitPrice
                    myNewData2.Item("AcEInvoiceItemTaxTypeID") = rowItem.AcEInvoiceItemTaxTypeID
                    myNewData2.Item("EInvoiceItemTaxRate") = rowItem.EInvoiceItemTaxRate
                    myNewData2.Item("EInvoiceItemTaxAmount") = rowItem.EInvoiceItemTaxAmount
                    myNewData2.Item("EInvoiceItemTaxExemptionDetails") = If(rowItem.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, rowItem.EInvoiceItemTaxExemptionDetails)
                    myNewData2.Item("EInvoiceItemAmountExemptedFromTax") = rowItem.EInvoiceItemAmountExemptedFromTax
                    myNewData2.Item("EInvoiceItemSubTotal") = rowItem.EInvoiceItemSubTotal
                    myNewData2.Item("EInvoiceItemTotalExcludingTax") = rowItem.EInvoiceItemTotalExcludingTax
                    myNewData2.Item("EInvoiceItemQuantity") = rowItem.EInvoiceItemQuantity
                    myNewData2.Item("EInvoiceItemMeasurement") = If(rowItem.EInvoiceItemMeasurement Is Nothing, DBNull.Value, rowItem.EInvoiceItemMeasurement)
                    myNewData2.Item("EInvoiceItemDiscountRate") = rowItem.EInvoiceItemDiscountRate
                    myNewData2.Item("EInvoiceItemDiscountAmount") = rowItem.EInvoiceItemDiscountAmount
                    myNewData2.Item("EInvoiceItemFeeChargeRate") = rowItem.EInvoiceItemFeeChargeRate
                    myNewData2.Item("EInvoiceItemFeeChargeAmount") = rowItem.EInvoiceItemFeeChargeAmount
                    myNewData2.Item("EInvoiceItemProductTariffCode") = If(rowItem.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, rowItem.EInvoiceItemProductTariffCode)
                    myNewData2.Item("AcEInvoiceItemOriginCountryID") = If(rowItem.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, rowItem.AcEInvoiceItemOriginCountryID)

                    ' Added in the same way as the header, so each line becomes one INSERT.
                    myAcCusInvoiceDTable.Rows.Add(myNewData2)

                Next

                'Update DB
                myDataAdapter1.InsertCommand = myDataCBuilder1.GetInsertCommand()
                ' The insert commands are taken from the builders before the connection is opened.
                ' Only inserts are needed, since every row in both tables is new.
                myDataAdapter2.InsertCommand = myDataCBuilder2.GetInsertCommand()
                ' Opened explicitly so both Updates can share one transaction on this connection.
                cn.Open()
                ' If either Update throws, the Using ends without a Commit and disposing the
                ' transaction rolls it back. No header is then left in the table without its
                ' lines.
                Using myTrans As SqlTransaction = cn.BeginTransaction()
                    ' A command on a connection with an open transaction must be enlisted in it.
                    ' Without these two assignments, Update throws.
                    myDataAdapter1.InsertCommand.Transaction = myTrans
                    myDataAdapter2.InsertCommand.Transaction = myTrans
                    ' The header is inserted before its lines.
                    myDataAdapter1.Update(myAcCusInvoiceMTable)
                    myDataAdapter2.Update(myAcCusInvoiceDTable)
                    ' Both tables are written for good only once this succeeds.
                    myTrans.Commit()
                End Using
            End Using

            'Is Successfully
            DoSaveToDatabase = True
        Catch ex As Exception
            paramError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Posts the saved note by running pfPostCusDebitNoteEInvoice with its document number. It uses
    ''' its own connection with a 600-second (10-minute) command timeout. Any error comes back as
    ''' False with its message.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusDebitNoteM As Models.AcCusDebitNoteM,
                                      ByRef paramError As String) As Boolean

        ' Set to True only after the procedure has run without error.
        DoPostingTransaction = False

        Try
            ' A separate connection from the one used for saving. The save has already committed
            ' by the time this runs.
            Using cn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
                cn.Open()
                ' A text command that runs EXEC with one named parameter, rather than a command of
                ' the stored-procedure type.
                Dim cmd As New SqlClient.SqlCommand("EXEC pfPostCusDebitNoteEInvoice @AcCusDebitNoteMID", cn) With {
                    .CommandType = CommandType.Text,
                    .CommandTimeout = 600
                }
                ' AddWithValue takes the parameter type from the .NET String, so the value is sent
                ' as nvarchar.
                cmd.Parameters.AddWithValue("AcCusDebitNoteMID", paramMyAcCusDebitNoteM.AcCusDebitNoteMID)
                ' The procedure's results are not read. Only an error makes posting count as
                ' failed.
                cmd.ExecuteNonQuery()
                ' The Using block would also close it.
                cn.Close()
            End Using

            'Is Successfully
            DoPostingTransaction = True
        Catch ex As Exception
            ' Errors raised inside the procedure arrive here as exceptions and come back as their
            ' message text.
            paramError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Adds the six required headers. Their text must match the sheet headers after trimming.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        ' Appends the current values of the column-name fields. The sheet reads and row filters
        ' use the same fields, so changing a header name there changes both the check and the
        ' reads.
        With Me.FExpectedColumnList
            .Add(colNameDocDate)
            .Add(colNameDocNumber)
            .Add(colNameFeeType)
            .Add(colNameDocRefNum)
            .Add(colNameDocItemRemark)
            .Add(colNameDocItemDebitAmount)
        End With
    End Sub

    ''' <summary>
    ''' Returns True only when every expected name is a column of the first table. Each missing name
    ''' is added to the caller's list. DataColumnCollection lookups ignore case, so a header that
    ''' differs only in case still passes. A dataset with no tables throws inside the Try, and the
    ''' function returns False with the list left empty.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As System.Data.DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Try
            ' Counts the missing names. It always equals the number of names added to the list by
            ' this call.
            Dim ErrorCount As Integer = 0
            ' Every expected name is checked rather than stopping at the first miss, so the list
            ' reports all missing columns at once.
            For Each item As String In FExpectedColumnList
                ' IndexOf returns -1 when no column has that name. A sheet headed "Doc No" without
                ' the dot fails here, and "Doc No." goes to the list.
                If dsExcelImported.Tables(0).Columns.IndexOf(item) < 0 Then
                    ErrorCount = ErrorCount + 1
                    paramColumnsNotFound.Add(item)
                End If
            Next

            ' True only when nothing was missing.
            If ErrorCount = 0 Then
                IsValidExcelColumns = True
            Else
                IsValidExcelColumns = False
            End If

        Catch ex As Exception
            ' The exception text is dropped. The caller sees only False.
            Return False
        End Try
    End Function

End Class
